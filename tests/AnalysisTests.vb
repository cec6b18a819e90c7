''' <summary>
''' Drives the form through its menus, feeds it input, runs one measurement and reads its fields
''' back. The checks cover spectrum peaks, transfer ratio and phase, A-weighting, windows, sampling
''' rates and the pointer readout. Each test runs its body through Sta and finds controls and fields
''' by name, so a renamed control or field fails the test, not the build. Test frequencies sit on or
''' between the 2048-point bins of the resampled rate, and that placement sets how tight each
''' tolerance can be.
''' </summary>
Public Class AnalysisTests
    ' Frequencies that fall on a bin at the default 8820 Hz rate.
    Private Const Bin116 As Double = 116 * 8820 / 2048
    Private Const Bin232 As Double = 232 * 8820 / 2048

    ''' <summary>
    ''' Passes when actual lies within tolerance of expected on either side, both ends included.
    ''' </summary>
    Private Shared Sub Near(expected As Double, actual As Double, tolerance As Double)
        Assert.InRange(actual, expected - tolerance, expected + tolerance)
    End Sub

    <Fact>
    Public Sub FFT_gives_a_tone_its_frequency_and_amplitude_and_Log_scale_shows_dB()
        Sta(Sub()
                Dim form = StartLicensed()
                Click(form, "Transfer_Function_mode")
                Click(form, "FFT_mode")
                ' The later click must win, leaving analysis_sw at 1 rather than the 3 that
                ' Transfer_Function_mode sets in the transfer test.
                Assert.Equal(1, GetField(form, "analysis_sw"))
                RecorderInput(Tone(Bin232, 8000), Tone(Bin232, 2000), 88200)
                MeasureOnce(form)
                ' The resampler takes the mean of five samples, which lowers the tone a little.
                Dim gain = Math.Sin(5 * Math.PI * Bin232 / 44100) / (5 * Math.Sin(Math.PI * Bin232 / 44100))
                ' With Bin232 near 999.1 Hz the gain works out to about 0.980, so peak(1) is
                ' expected near 7840 and peak(2) near 1960, each within 1%.
                Dim peak = CType(GetField(form, "max_FFT"), Double())
                Dim freq = CType(GetField(form, "max_FFT_freq"), Double())
                ' The tone sits exactly on bin 232, so the peak frequency must match it to within
                ' 0.001 Hz.
                Near(Bin232, freq(1), 0.001)
                Near(8000 * gain, peak(1), 8000 * 0.01)
                Near(2000 * gain, peak(2), 2000 * 0.01)
                Dim label = Item(Of Label)(form, "Label3").Text
                Assert.EndsWith(" [EU]", label)
                ' The label gives the vertical scale, which must reach at least the ch1 peak.
                Assert.True(CDbl(label.Replace(" [EU]", "")) >= peak(1))

                ' A tone between bins, so that no bin is exactly zero on the dB scale.
                RecorderInput(Tone(1000, 8000), Tone(1000, 2000), 88200)
                Click(form, "LogScale")
                MeasureOnce(form)
                Assert.EndsWith(" [dB]", Item(Of Label)(form, "Label3").Text)
                ' The 4.31 Hz tolerance is one bin spacing, 8820/2048 = 4.307 Hz, because 1000 Hz
                ' falls between bins.
                Near(1000, CType(GetField(form, "max_FFT_freq"), Double())(1), 4.31)

                ' A silent channel has bins of exactly zero, below the dB scale: the spectrum is still drawn.
                Dim shown = Item(Of PictureBox)(form, "PictureBox2").Image
                RecorderInput(Tone(1000, 8000), Function(i) 0, 88200)
                MeasureOnce(form)
                ' A new Image object shows that the spectrum was redrawn, and ch1's peak is still
                ' found.
                Assert.NotSame(shown, Item(Of PictureBox)(form, "PictureBox2").Image)
                Near(1000, CType(GetField(form, "max_FFT_freq"), Double())(1), 4.31)
            End Sub)
    End Sub

    <Fact>
    Public Sub Sound_intensity_finds_the_direction_of_the_test_sound()
        Sta(Sub()
                Dim form = StartLicensed()
                Click(form, "Sound_Intensity_mode")
                Assert.Equal(2, GetField(form, "analysis_sw"))
                Click(form, "Test_Sound_Intensity")
                Dim finished As Integer
                form.Timer1_Sound_intensity(200, finished)
                ' The test sound is expected at 1100 Hz within one bin, arriving at 30 degrees,
                ' whose cosine is 0.866.
                Near(1100, CType(GetField(form, "max_FFT_freq"), Double())(1), 4.31)
                Near(30, GetField(form, "theta"), 0.5)
                Near(0.866, GetField(form, "cos_theta"), 0.01)
                Dim label = Item(Of Label)(form, "Label14").Text
                ' The four-character "SI +" prefix is cut off before parsing, and the intensity
                ' after it must be positive.
                Assert.StartsWith("SI +", label)
                Assert.True(CDbl(label.Substring(4).Replace(" [EU]", "")) > 0)
            End Sub)
    End Sub

    <Fact>
    Public Sub Transfer_function_gives_the_ratio_and_the_phase_of_ch2_to_ch1()
        Sta(Sub()
                Dim form = StartLicensed()
                Click(form, "Transfer_Function_mode")
                Assert.Equal(3, GetField(form, "analysis_sw"))
                ' At Bin116 ch2 is twice ch1; at Bin232 ch2 leads ch1 by 60 degrees.
                RecorderInput(Function(i) Tone(Bin116, 3000)(i) + Tone(Bin232, 3000)(i),
                              Function(i) Tone(Bin116, 6000)(i) + 3000 * Math.Sin(2 * Math.PI * Bin232 * i / 44100 + Math.PI / 3), 88200)
                MeasureOnce(form)
                ' In this mode Abs_FFT and Ang_FFT hold the ratio and phase of ch2 to ch1. Index
                ' 117 is bin 116 and index 233 is bin 232, because the spectrum is stored from
                ' index 1.
                Dim tf = Array2(form, "Abs_FFT")
                Dim phase = Array2(form, "Ang_FFT")
                ' At bin 116 the ratio is 6000/3000 = 2 with no phase shift. At bin 232 both
                ' amplitudes are 3000, so the ratio is 1 and the phase is the π/3 lead, 60
                ' degrees.
                Near(2, tf(117, 1), 0.02)
                Near(0, phase(117, 1), 1)
                Near(1, tf(233, 1), 0.02)
                Near(60, phase(233, 1), 1)
            End Sub)
    End Sub

    <Fact>
    Public Sub A_weight_weighs_each_bin_of_its_channel_with_its_own_frequency()
        Sta(Sub()
                Dim form = StartLicensed()
                Click(form, "Test_Sound_Intensity")
                Dim finished As Integer
                form.Timer1_FFT(200, finished)
                ' Cloned so that the weighted run that follows cannot overwrite the reference
                ' spectrum.
                Dim plain = CType(Array2(form, "Abs_FFT").Clone(), Double(,))
                Dim plainOverall As Double = CType(GetField(form, "Overall_FFT"), Object())(1)

                Click(form, "A_Weight_Ch1")
                ' A click sets the channel's A_weight_sw to 2, the value at which FFT2048
                ' multiplies by A_weight. A second click returns it to 1, the plain spectrum.
                Assert.Equal(2, CType(GetField(form, "A_weight_sw"), Integer())(1))
                Assert.True(Item(Of ToolStripMenuItem)(form, "A_Weight_Ch1").Checked)
                form.Timer1_FFT(200, finished)
                Dim weight = CType(GetField(form, "A_weight"), Double())
                Dim weighted = Array2(form, "Abs_FFT")
                ' From index 6 on, each weighted ch1 bin must be the plain bin times its own
                ' weight, to a relative 1e-9, while ch2 stays exactly unchanged. Bins at or below
                ' Freq_limit_FFT hold a fixed 1 that no weight scales.
                For i = 6 To 1024
                    Near(plain(i, 1) * weight(i), weighted(i, 1), 1.0E-09 * plain(i, 1))
                    Assert.Equal(plain(i, 2), weighted(i, 2))
                Next
                ' The overall is a sum of bin amplitudes, so weighting is expected to lower ch1's
                ' total.
                Assert.True(CDbl(CType(GetField(form, "Overall_FFT"), Object())(1)) < plainOverall)

                Click(form, "A_Weight_Ch1")
                Assert.Equal(1, CType(GetField(form, "A_weight_sw"), Integer())(1))
                Assert.False(Item(Of ToolStripMenuItem)(form, "A_Weight_Ch1").Checked)
                Click(form, "A_Weight_Ch2")
                Assert.Equal(2, CType(GetField(form, "A_weight_sw"), Integer())(2))
                Assert.True(Item(Of ToolStripMenuItem)(form, "A_Weight_Ch2").Checked)
                Click(form, "A_Weight_Ch2")
                Assert.Equal(1, CType(GetField(form, "A_weight_sw"), Integer())(2))
                Assert.False(Item(Of ToolStripMenuItem)(form, "A_Weight_Ch2").Checked)
            End Sub)
    End Sub

    <Fact>
    Public Sub Windows_fill_window_func_with_a_mean_of_one()
        Sta(Sub()
                Dim form = StartForm()
                ' Each window must leave the entries from index 1 with a mean near 1, which keeps
                ' tone amplitudes unchanged in FFT2048. Index 0 is skipped because the transform
                ' reads window_func from 1.
                For Each w In {"Hanning", "Hamming", "FlatTop", "Rectagular"}
                    Click(form, w)
                    ' The menu title shows the spelling Rectangular although the item keeps its
                    ' own name, and exactly one item stays checked.
                    Assert.Equal("Window(" & If(w = "Rectagular", "Rectangular", w) & ")", Item(Of ToolStripMenuItem)(form, "Window_menu").Text)
                    Assert.Single({"Hanning", "Hamming", "FlatTop", "Rectagular"}.Where(Function(x) Item(Of ToolStripMenuItem)(form, x).Checked))
                    Dim values = CType(GetField(form, "window_func"), Double()).Skip(1).ToArray()
                    Near(1, values.Average(), 0.01)
                Next
                ' The last window clicked is the rectangular one, so every entry must then be
                ' exactly 1.
                Assert.All(CType(GetField(form, "window_func"), Double()).Skip(1), Sub(v) Assert.Equal(1.0, v))
            End Sub)
    End Sub

    <Fact>
    Public Sub Sampling_rate_items_set_the_rate_its_menu_text_and_the_bins()
        Sta(Sub()
                Dim form = StartForm()
                Dim items = New Dictionary(Of String, Double) From {
                    {"Set_44100_Hz", 44100}, {"Set_22050_Hz", 16000}, {"Set_14700_Hz", 12000}, {"Set_8820_Hz", 8000},
                    {"Set_4009_Hz", 4000}, {"Set_2005_Hz", 2000}, {"Set_1002_Hz", 1000}, {"Set_501_Hz", 500}}
                For Each request In items
                    Click(form, request.Key)
                    ' The rate is 44100 over the truncated ratio. For example, 16000 gives
                    ' Int(2.76) = 2 and 22050 Hz, and 4000 gives 11 and about 4009 Hz, which is
                    ' why each item's name differs from its request.
                    Dim expected = 44100 / Int(44100 / request.Value)
                    Near(expected, GetField(form, "s_rate_R"), 0.000001)
                    Dim text = Item(Of ToolStripMenuItem)(form, "SamplingRateToolStripMenuItem").Text
                    Assert.StartsWith("Sampling rate (", text)
                    ' The characters after the 15-character "Sampling rate (" prefix hold the
                    ' rate, checked to within 1 Hz.
                    Near(expected, CDbl(text.Substring(15).Replace(" [Hz])", "")), 1)
                    Assert.Equal({request.Key}, items.Keys.Where(Function(x) Item(Of ToolStripMenuItem)(form, x).Checked))
                    Dim freq = CType(GetField(form, "Freq_FFT"), Double())
                    ' Bins are expected at a spacing of rate/2048 starting from 0, so index 1024
                    ' holds 1023 spacings.
                    Near(expected / 2048, freq(2) - freq(1), 0.000001)
                    Near(1023 * expected / 2048, freq(1024), 0.0001)
                    Assert.Equal("Measure", Item(Of Button)(form, "Measure").Text)
                Next
            End Sub)
    End Sub

    <Fact>
    Public Sub A_click_on_the_spectrum_box_reports_the_frequency_under_the_pointer()
        Sta(Sub()
                Dim form = StartForm()
                Dim box = Item(Of PictureBox)(form, "PictureBox2")
                GetType(Control).GetMethod("OnMouseDown", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).
                    Invoke(box, {New MouseEventArgs(MouseButtons.Left, 1, 225, 50, 0)})
                ' The test expects x over 450 of 1023 bin spacings: 225/450 × 1023 × 8820/2048 is
                ' about 2202.85, reported as 2203 [Hz].
                Assert.Contains(CInt(225 * 8820 / 2048 * 1023 / 450) & " [Hz]", Said)
            End Sub)
    End Sub
End Class
