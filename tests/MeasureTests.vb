''' <summary>
''' Drives Form1's measuring loop with a wave file set up by RecorderInput as the recorded input.
''' Measure starts Timer1, and the tests wait on measure_first to tell how far a cycle has gone.
''' They check decimation to 8820 Hz, the peak frequency, the trigger search, averaging and the save
''' on close. Several steps call Timer1_FFT, Display_freq and similar methods directly, so the test
''' alone decides when analysis runs.
''' </summary>
Public Class MeasureTests
    <Fact>
    Public Sub Measure_records_reads_analyses_and_stops()
        Sta(Sub()
                Dim form = StartLicensed()
                RecorderInput(Tone(1000, 8000), Tone(1000, 4000), 88200)
                Click(form, "Measure")
                WaitFor(Function() GetField(form, "measure_first") = 2)
                ' The recorder saved the real time between the two ticks; every fifth sample is kept.
                Dim frames = (New FileInfo(Path.Combine(Folder, "sound_intensity_temp.wav")).Length - 44) \ 4
                Assert.True(frames >= 0.3 * 44100)
                Dim n As Long = GetField(form, "n_of_data_R")
                ' 44100 / 5 = 8820 Hz, so n_of_data_R is frames \ 5 and the label shows n / 8820
                ' seconds. For example, 13230 kept samples show 1.500 [s].
                Assert.Equal(frames \ 5, n)
                Assert.Equal(Format(n / 8820, "0.000") & " [s]", Item(Of Label)(form, "Label13").Text)
                Dim peak = CType(GetField(form, "max_FFT_freq"), Double())
                ' Both channels carry a 1000 Hz tone. The 4.31 Hz tolerance is about 8820 / 2048.
                Assert.InRange(peak(1), 1000 - 4.31, 1000 + 4.31)
                Assert.InRange(peak(2), 1000 - 4.31, 1000 + 4.31)
                ' Each redraw frees the pictures it replaces.
                Dim shown = {"PictureBox1", "PictureBox2"}.Select(Function(b) Item(Of PictureBox)(form, b).Image).ToArray()
                form.Display_all_trangent_data(GetField(form, "trigger_point"))
                form.Display_freq(1, 2)
                ' A disposed Image throws ArgumentException on Width, which shows that the redraw
                ' disposed the earlier pictures.
                Assert.All(shown, Sub(image) Assert.Throws(Of ArgumentException)(Function() image.Width))
                Assert.Equal("Stop", Item(Of Button)(form, "Measure").Text)
                Click(form, "Measure")
                Assert.False(Item(Of Timer)(form, "Timer1").Enabled)
                Assert.Equal("Measure", Item(Of Button)(form, "Measure").Text)
            End Sub)
    End Sub

    <Fact>
    Public Sub Trigger_finds_the_crossing_on_the_chosen_channel()
        Sta(Sub()
                Dim form = StartLicensed()
                Dim timer = Item(Of Timer)(form, "Timer1")
                Click(form, "Trigger_SW")
                Assert.Equal(1, GetField(form, "trigger_switch"))
                Assert.Equal("Trigger OFF", Item(Of Button)(form, "Trigger_SW").Text)
                ' Turning the trigger on triples the interval: 975 = 3 × 325.
                Assert.Equal(975, timer.Interval)

                ' Channel 1 is silent, channel 2 carries the tone: channel 2 triggers.
                RecorderInput(Function(i) 0, Tone(1000, 8000), 88200)
                Item(Of RadioButton)(form, "RadioButton2").Checked = True
                MeasureOnce(form)
                Dim wave = Array2(form, "wave_d_R")
                Dim level = 1000.0
                ' The expected crossing is the first index from 200 on where channel 2's magnitude
                ' goes from below 1000 to 1000 or more. trigger_point must sit 191 samples before
                ' it.
                Dim crossing = Enumerable.Range(200, 5000).First(Function(i) Math.Abs(wave(i - 1, 2)) < level AndAlso Math.Abs(wave(i, 2)) >= level)
                Assert.Equal(CLng(crossing - 1 - 190), GetField(form, "trigger_point"))
                Assert.InRange(CType(GetField(form, "max_FFT_freq"), Double())(2), 1000 - 4.31, 1000 + 4.31)

                ' On channel 1 nothing crosses: the FFT is skipped and the spectrum stays as it was.
                Dim before = CType(Array2(form, "Re_FFT").Clone(), Double(,))
                Item(Of RadioButton)(form, "RadioButton1").Checked = True
                MeasureOnce(form)
                ' With nothing crossing, trigger_point ends within 2048 samples of the data's end.
                ' That leaves no room for a full window, so Re_FFT must equal its earlier copy.
                Assert.True(GetField(form, "trigger_point") > GetField(form, "n_of_data_R") - 2048)
                Assert.Equal(before, Array2(form, "Re_FFT"))

                Click(form, "Trigger_SW")
                Assert.Equal(2, GetField(form, "trigger_switch"))
                Assert.Equal("Trigger ON", Item(Of Button)(form, "Trigger_SW").Text)
                ' Turning the trigger off puts the interval back to 325.
                Assert.Equal(325, timer.Interval)
            End Sub)
    End Sub

    <Fact>
    Public Sub Averaging_finishes_after_its_number_and_starts_each_run_from_zero()
        Sta(Sub()
                Dim form = StartLicensed()
                Click(form, "Test_Sound_Intensity")
                Item(Of NumericUpDown)(form, "Averaging_NumericUpDown2").Value = 2
                Click(form, "Averaging")
                Assert.Equal("Stop averaging", Item(Of Button)(form, "Averaging").Text)
                Dim runs As New List(Of Double(,))
                For run = 1 To 2
                    Click(form, "Measure")
                    ' Timer1 is stopped so that only the two direct calls run the analysis.
                    Item(Of Timer)(form, "Timer1").Enabled = False
                    Dim finished As Integer = -1
                    form.Timer1_FFT(200, finished)
                    ' With an average count of 2, the first call leaves finished at 0 and Measure
                    ' still reads Stop. The second call sets finished to 1 and ends the run.
                    Assert.Equal(0, finished)
                    Assert.Equal("Stop", Item(Of Button)(form, "Measure").Text)
                    form.Timer1_FFT(200, finished)
                    Assert.Equal(1, finished)
                    Assert.Equal("Measure", Item(Of Button)(form, "Measure").Text)
                    runs.Add(CType(Array2(form, "Re_FFT").Clone(), Double(,)))
                Next
                ' Equal spectra from both runs show that the second run did not carry sums over
                ' from the first.
                Assert.Equal(runs(0), runs(1))
            End Sub)
    End Sub

    <Fact>
    Public Sub Closing_the_window_stops_saves_and_closes_the_recorder()
        Sta(Sub()
                Dim form = StartForm()
                RecorderInput(Tone(500, 1000), Tone(500, 1000), 44100)
                Click(form, "Measure")
                ' StartForm leaves i_license at 0. This wait ends once measure_first reaches 1,
                ' while recording is still running.
                WaitFor(Function() GetField(form, "measure_first") = 1)
                Threading.Thread.Sleep(100)
                Dim wave As String = Path.Combine(Folder, "sound_intensity_temp.wav")
                ' The wave file appears only after recording stops, which happens here by closing
                ' the form.
                Assert.False(File.Exists(wave))
                form.Close()
                ' The file must hold between 4410 and 44100 stereo frames, that is 0.1 s to 1 s at
                ' 44100 Hz, after the 44-byte header.
                Assert.InRange(New FileInfo(wave).Length, 44 + 4 * 4410, 44 + 4 * 44100)
            End Sub)
    End Sub
End Class
