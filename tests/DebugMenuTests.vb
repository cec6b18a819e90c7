''' <summary>
''' Exercises the debug menu items through the form. A generated wave file is written, read back and
''' dumped as rows, and wave files at other rates are read by both readers. The low-pass test, the
''' range check and the message-log output are then checked through the rows and fields they leave.
''' Fields are read after each click, so each check follows the step that fills them.
''' </summary>
Public Class DebugMenuTests
    <Fact>
    Public Sub Generated_wave_file_is_read_and_its_rows_written_out()
        Sta(Sub()
                Dim form = StartForm()
                Dim wave = Path.Combine(Folder, "burst.wav")
                Click(form, "GenerateWaveFile", wave)
                Dim bytes = File.ReadAllBytes(wave)
                ' 44 header bytes plus 44100 stereo frames of 4 bytes each give 176444.
                Assert.Equal(176444, bytes.Length)
                Assert.Contains(MessageRows(), Function(r) r.Take(5).SequenceEqual({"Wave data generated", "filesize", "176444", "n_of_sampling", "44100"}))

                Click(form, "Read_Wave_File_MenuItem", wave)
                Assert.Equal(44100.0, GetField(form, "s_rate"))
                Assert.Equal(2, GetField(form, "mono_ste"))
                ' One second at 44100 Hz with two channels gives 44100 frames.
                Assert.Equal(44100L, GetField(form, "n_of_data"))
                Dim rows = MessageRows()
                ' The reader writes rows that repeat the 12-byte RIFF header and the 8 bytes from
                ' offset 36, where a 44-byte header keeps the data chunk's id and size.
                Assert.Contains(rows, Function(r) r.Take(12).SequenceEqual(bytes.Take(12).Select(Function(b) CStr(b))))
                Assert.Contains(rows, Function(r) r.Take(8).SequenceEqual(bytes.Skip(36).Take(8).Select(Function(b) CStr(b))))
                Dim wave_d = Array2(form, "wave_d")
                ' Frame rows give the index in column 0 and ch1 and ch2 in columns 2 and 3.
                Assert.Contains(rows, Function(r) r(0) = "500" AndAlso r(2) = CStr(wave_d(500, 1)) AndAlso r(3) = CStr(wave_d(500, 2)))

                Click(form, "FileoutWaveData", "20")
                rows = MessageRows()
                Dim top = Array.FindLastIndex(rows, Function(r) r(0) = "Sampling rate [Hz]")
                ' The rows, then the "Fileout" line that wrote them.
                Assert.Equal(22, rows.Length - top)
                ' Column 5 of row 20 holds ch2 of frame 20, and the fourth row below the header
                ' also carries max ch1.
                Assert.Equal(CStr(wave_d(20, 2)), rows(top + 20)(5))
                Dim max = CType(GetField(form, "wave_d_max"), Double())
                Assert.Equal({"max ch1 [EU]", CStr(max(1))}, rows(top + 4).Take(2))

                Click(form, "FileoutResumpledWaveData")
                rows = MessageRows()
                top = Array.FindLastIndex(rows, Function(r) r(0) = "Re-sampling rate [Hz]")
                Dim n As Long = GetField(form, "n_of_data_R")
                ' The default request gives a ratio of 5, so 44100 frames become 8820.
                Assert.Equal(8820L, n)
                ' The count is the header row, n data rows and the Fileout line.
                Assert.Equal(n + 2, rows.Length - top)
                Dim resampled = Array2(form, "wave_d_R")
                Assert.Equal(CStr(resampled(n, 1)), rows(top + n)(4))
                Assert.Equal({"max ch1", CStr(CType(GetField(form, "wave_d_R_max"), Double())(1))}, rows(top + 4).Take(2))
            End Sub)
    End Sub

    <Fact>
    Public Sub Wave_files_are_read_from_their_data_chunk_at_their_own_rate()
        Sta(Sub()
                Dim form = StartForm()
                Dim fast = Path.Combine(Folder, "fast.wav"), slow = Path.Combine(Folder, "slow.wav")
                ' Ramps of i and -i show frame order and channel order. The fast file's other
                ' chunks make the reader find its samples by the data chunk.
                WriteWave(fast, 96000, Function(i) i, Function(i) -i, 9600, otherChunks:=True)
                WriteWave(slow, 4000, Function(i) i, Function(i) -i, 400)
                ' The Degug menu's reader, then the one that reads each recording.
                For Each read As Action(Of String) In {
                        Sub(file) Click(form, "Read_Wave_File_MenuItem", file),
                        Sub(file)
                            SetField(form, "PathWaveFile", file)
                            Dim ierr As Integer
                            form.Read_Wave_File_auto(ierr)
                            ' ierr 0 marks a read that reached its end without error.
                            Assert.Equal(0, ierr)
                        End Sub}
                    For Each wave In {fast, slow}
                        read(wave)
                        Dim frames = If(wave = fast, 9600, 400)
                        Assert.Equal(If(wave = fast, 96000.0, 4000.0), GetField(form, "s_rate"))
                        Assert.Equal(CLng(frames), GetField(form, "n_of_data"))
                        Dim data = Array2(form, "wave_d")
                        ' Taking differences cancels the DC offset the reader subtracts, so each
                        ' ramp spans exactly frames - 1.
                        Assert.Equal(frames - 1.0, data(frames, 1) - data(1, 1))
                        Assert.Equal(1.0 - frames, data(frames, 2) - data(1, 2))
                        ' 96000 Hz gives a ratio of 12, so 8000 Hz and 9600/12 = 800 frames. 4000
                        ' Hz is below the request and keeps its own rate with ratio 1.
                        Assert.Equal(If(wave = fast, 8000.0, 4000.0), GetField(form, "s_rate_R"))
                        Assert.Equal(If(wave = fast, 800L, 400L), GetField(form, "n_of_data_R"))
                    Next
                Next

                ' A missing file is refused, and the program goes on.
                Click(form, "Read_Wave_File_MenuItem", Path.Combine(Folder, "none.wav"))
                Assert.Contains(Said, Function(t) t.Contains("none.wav"))
            End Sub)
    End Sub

    <Fact>
    Public Sub Test_LPF_fills_the_resampled_data()
        Sta(Sub()
                Dim form = StartForm()
                Click(form, "Test_LPF")
                ' The first 2348 resampled values must peak just under 10000 in both directions,
                ' and both channels must be identical.
                Assert.Equal(2349L, GetField(form, "n_of_data_R"))
                Dim wave = Array2(form, "wave_d_R")
                Dim values = Enumerable.Range(1, 2348).Select(Function(i) wave(i, 1)).ToArray()
                Assert.InRange(values.Max(), 9900, 10000)
                Assert.InRange(values.Min(), -10000, -9900)
                Assert.Equal(values, Enumerable.Range(1, 2348).Select(Function(i) wave(i, 2)))
            End Sub)
    End Sub

    <Fact>
    Public Sub Range_check_writes_its_table()
        Sta(Sub()
                Dim form = StartForm()
                Click(form, "RangeCheckToolStripMenuItem")
                Dim rows = MessageRows()
                Dim top = Array.FindLastIndex(rows, Function(r) r(0) = " max_y")
                ' The table spans 102 rows, counted from its " max_y" header to the end of the
                ' log.
                Assert.Equal(102, rows.Length - top)
                Assert.Equal({"10", "20", "30", "O", "1", "0", "-10", "O"}, rows(top + 1).Take(8))
            End Sub)
    End Sub

    <Fact>
    Public Sub Fileout_writes_the_message_log_to_the_file_and_the_clipboard()
        Sta(Sub()
                Dim form = StartForm()
                form.pr(0, "log line", 7)
                ' pr with 0 keeps the line out of the message rows until Fileout_Click writes the
                ' log, which also puts tab-separated text on the clipboard.
                Assert.DoesNotContain(MessageRows(), Function(r) r(0) = "log line")
                Click(form, "Fileout_Click")
                Assert.Contains(MessageRows(), Function(r) r(0) = "log line" AndAlso r(1) = "7")
                Assert.Contains("log line" & vbTab & "7", Clipboard.GetText())
            End Sub)
    End Sub
End Class
