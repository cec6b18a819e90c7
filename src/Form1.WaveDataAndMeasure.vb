' Reads a 16-bit PCM wave file into the form's shared sample arrays, averages it down to a lower
' rate, and writes both sample sets out through pr; it also starts and stops a measurement driven
' by Timer1 and MCI commands. Read_Wave_File_MenuItem_Click must run first. It fills wave_d,
' wave_d_R, their max/min arrays, n_of_data, n_of_data_R, s_rate, s_dt, s_rate_R, s_dt_R and
' mono_ste, and the two file-out handlers only read those values. Measure_Click flips measure_mode
' between 2 and 1. On stop it disables Timer1 before it stops, saves and closes the MCI device
' aliased "file" into PathWaveFile.
Imports System
Imports Microsoft.VisualBasic
Imports System.IO
Imports System.Threading

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    '   1 : monoural
    '   2 : stereo

    '   1 : measuring 
    '   2 : stop

    '   0 : first time
    '   1 : not first time

    Private Sub Read_Wave_File_MenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Read_Wave_File_MenuItem.Click
        Dim WaveFile As String
        Dim bs() As Byte
        Dim fs As FileStream
        ' An empty result, which is also what a cancelled InputBox returns, ends the handler and
        ' leaves the previously read data unchanged.
        WaveFile = InputBox("Wave file data", "Read wave file", "C:\e_SI\white_noise_10-4000_step_100_Hz_L.wav")
        If WaveFile = "" Then
            Exit Sub
        Else
            Dim fileName As String = WaveFile
            ' A missing or empty file is rejected, and the program goes on.
            If Not File.Exists(fileName) Then
                MsgBox("No such file: " + fileName, MsgBoxStyle.Critical, "Read wave file")
                Exit Sub
            End If
            ' FileLen gives the byte count; a zero-length file exits silently, without the message
            ' a missing file gets.
            Dim FileSize As Long = FileLen(fileName)
            If FileSize = 0 Then
                Exit Sub
            End If

            ' The whole file is read into bs in one call. Because the array bound goes through
            ' CInt, a file longer than the Int32 range makes CInt throw before any read.
            fs = New FileStream(fileName, FileMode.Open, FileAccess.Read)
            ' ReDim takes an upper bound, so Length - 1 gives exactly Length elements.
            ReDim bs(CInt(fs.Length - 1))
            fs.Read(bs, 0, bs.Length)

            ' The stream's Length is logged before Close, since a closed FileStream no longer
            ' reports its length.
            pr(0, WaveFile, "fs.Length", fs.Length, "bs.Length", bs.Length)
            fs.Close()

            Dim i As Long
            i = 0
            ' These four rows list bytes 0 to 43 (12 + 12 + 12 + 8), which is the whole header
            ' of a plain wave file.
            pr(0, bs(i), bs(i + 1), bs(i + 2), bs(i + 3), bs(i + 4), bs(i + 5), bs(i + 6), bs(i + 7), bs(i + 8), bs(i + 9), bs(i + 10), bs(i + 11))
            i = 12
            pr(0, bs(i), bs(i + 1), bs(i + 2), bs(i + 3), bs(i + 4), bs(i + 5), bs(i + 6), bs(i + 7), bs(i + 8), bs(i + 9), bs(i + 10), bs(i + 11))
            i = 24
            pr(0, bs(i), bs(i + 1), bs(i + 2), bs(i + 3), bs(i + 4), bs(i + 5), bs(i + 6), bs(i + 7), bs(i + 8), bs(i + 9), bs(i + 10), bs(i + 11))
            i = 36
            pr(0, bs(i), bs(i + 1), bs(i + 2), bs(i + 3), bs(i + 4), bs(i + 5), bs(i + 6), bs(i + 7))
            ' Bytes 24 to 27 form the sample rate, little-endian; for example bytes 68, 172, 0
            ' and 0 give 172*256+68 = 44100.
            s_rate = BitConverter.ToUInt32(bs, 24)
            ' s_dt is the spacing between original samples in seconds, e.g. 1 / 44100 ≈ 22.7 µs.
            s_dt = 1 / s_rate
            Dim k_Request_sumpling_ratio As Long
            ' Int truncates the ratio: 44100 / 4000 = 11.025 gives 11, and s_rate_R becomes
            ' 44100 / 11 = 4009.09 Hz rather than exactly the requested rate. A file slower than
            ' the request keeps its own rate (ratio 1).
            k_Request_sumpling_ratio = Math.Max(1, CLng(Int(s_rate / Request_sumpling_ratio))) ' resampling ratio
            s_rate_R = s_rate / k_Request_sumpling_ratio ' sampling rate of resampled
            s_dt_R = 1 / s_rate_R                         ' dt of resampled
            Dim st As String
            ' Byte 22 is the low byte of the channel-count field. Only 1 and 2 are accepted; any
            ' other value stops before a sample is read, so wave_d keeps whatever the last
            ' successful read left there.
            If bs(22) = 1 Then
                st = "monaural"
                mono_ste = 1
            ElseIf bs(22) = 2 Then
                st = "stereo"
                mono_ste = 2
            Else
                MsgBox("Channel number = " + CStr(bs(22)), MsgBoxStyle.Critical, "Channel number error")
                Exit Sub
            End If
            ' Byte 34 is the bits per sample; only 16-bit samples are read.
            If bs(34) <> 16 Then
                MsgBox("Bits per sample = " + CStr(bs(34)), MsgBoxStyle.Critical, "Bits per sample error")
                Exit Sub
            End If
            ' The samples are those of the data chunk, which ends at byte d_end.
            Dim d_end As Long
            ' m counts frames and is the 1-based row index into wave_d; m1 and m2 hold one decoded
            ' 16-bit value per channel.
            Dim m As Long
            m = 0
            Dim m1 As Long
            Dim m2 As Long
            If bs(22) = 1 Then ' mono
                ' Starting 2 bytes before the data and stepping by 2 before each read makes the
                ' first sample the data chunk's first byte. Each mono frame is 2 bytes.
                i = Wave_data_chunk(bs, d_end) - 2
                Do
                    i = i + 2
                    ' A frame is read only while its last byte lies below d_end (as left by the
                    ' Wave_data_chunk call), so a trailing byte too short for a whole frame is
                    ' ignored.
                    If i + 1 <= d_end - 1 Then
                    Else
                        Exit Do
                    End If
                    m = m + 1
                    ' Samples are little-endian two's complement: low byte first, and values of
                    ' 32768 or more wrap negative. For example, bytes 0 and 128 give 32768, which
                    ' becomes -32768, and bytes 255 and 255 give 65535, which becomes -1.
                    m1 = CLng(bs(i + 1)) * 256 + CLng(bs(i))
                    If m1 >= 32768 Then
                        m1 = m1 - 65536
                    Else
                        m1 = m1
                    End If
                    wave_d(m, 1) = CDbl(m1)
                    ' The first frame seeds both max and min, so the running comparisons need no
                    ' sentinel start value.
                    If m = 1 Then
                        wave_d_max(1) = wave_d(m, 1)
                        wave_d_min(1) = wave_d(m, 1)
                    Else
                        If wave_d_max(1) < wave_d(m, 1) Then
                            wave_d_max(1) = wave_d(m, 1)
                        End If
                        If wave_d_min(1) > wave_d(m, 1) Then
                            wave_d_min(1) = wave_d(m, 1)
                        End If
                    End If
                    ' i is a byte offset, so this progress line appears every 10000 bytes. With
                    ' the data at byte 44, both step sizes of 2 and 4 land on these multiples.
                    If i Mod 10000 = 0 Then pr(1, "Data reading...", "i", i)
                Loop
                ' n_of_data is the number of whole frames read, not a byte count.
                n_of_data = m
            Else ' stereo
                ' Starting 4 bytes before the data and stepping by 4 makes the first frame begin
                ' at the data chunk's first byte. Each stereo frame is 4 bytes, with the first
                ' channel in bytes i and i+1 and the second in i+2 and i+3.
                i = Wave_data_chunk(bs, d_end) - 4
                Do
                    i = i + 4
                    If i + 3 <= d_end - 1 Then
                    Else
                        Exit Do
                    End If
                    m = m + 1
                    ' Both channels use the same decoding as the mono branch, read from the first
                    ' and second halves of the 4-byte frame.
                    m1 = CLng(bs(i + 1)) * 256 + CLng(bs(i))
                    m2 = CLng(bs(i + 3)) * 256 + CLng(bs(i + 2))
                    If m1 >= 32768 Then
                        m1 = m1 - 65536
                    Else
                        m1 = m1
                    End If
                    If m2 >= 32768 Then
                        m2 = m2 - 65536
                    Else
                        m2 = m2
                    End If
                    ' Column 1 of wave_d always holds the first channel and column 2 the second,
                    ' and the max/min arrays follow the same index.
                    wave_d(m, 1) = CDbl(m1)
                    wave_d(m, 2) = CDbl(m2)
                    If m = 1 Then
                        wave_d_max(1) = wave_d(m, 1)
                        wave_d_max(2) = wave_d(m, 2)
                        wave_d_min(1) = wave_d(m, 1)
                        wave_d_min(2) = wave_d(m, 2)
                    Else
                        If wave_d_max(1) < wave_d(m, 1) Then
                            wave_d_max(1) = wave_d(m, 1)
                        End If
                        If wave_d_max(2) < wave_d(m, 2) Then
                            wave_d_max(2) = wave_d(m, 2)
                        End If
                        If wave_d_min(1) > wave_d(m, 1) Then
                            wave_d_min(1) = wave_d(m, 1)
                        End If
                        If wave_d_min(2) > wave_d(m, 2) Then
                            wave_d_min(2) = wave_d(m, 2)
                        End If
                    End If
                    If i Mod 10000 = 0 Then pr(1, "Data reading...", "i", i)
                Loop
                n_of_data = m
            End If

            ' ii walks the original frames and iR counts resampled values. Both carry over across
            ' passes of the Do loop, so each block starts where the previous one ended.
            Dim ii As Long, iR As Long, wav_sum As Double
            Dim w1_sum As Double, w2_sum As Double
            Dim tR As Double
            Dim tt As Double
            ii = 0
            iR = 0
            tt = -1 * s_dt_R
            If bs(22) = 1 Then ' monoural
                ' Each pass averages k_Request_sumpling_ratio consecutive frames into one value.
                ' Exit Do inside the For leaves the whole Do, so an incomplete last block is
                ' dropped. For example, n_of_data = 100 with a ratio of 11 yields 9 values from
                ' frames 1 to 99, and frame 100 is discarded.
                Do
                    wav_sum = 0

                    For m = 1 To k_Request_sumpling_ratio
                        ii = ii + 1
                        If ii <= n_of_data Then
                        Else
                            Exit Do
                        End If
                        wav_sum = wav_sum + wave_d(ii, 1)
                    Next m
                    iR = iR + 1
                    ' The sum is divided by the full ratio, which is correct because only complete
                    ' blocks reach this line. With a ratio of 1 the resampled data equals the
                    ' original.
                    wave_d_R(iR, 1) = wav_sum / k_Request_sumpling_ratio
                    If iR = 1 Then
                        wave_d_R_max(1) = wave_d_R(iR, 1)
                        wave_d_R_min(1) = wave_d_R(iR, 1)
                    Else
                        If wave_d_R_max(1) < wave_d_R(iR, 1) Then
                            wave_d_R_max(1) = wave_d_R(iR, 1)
                        End If
                        If wave_d_R_min(1) > wave_d_R(iR, 1) Then
                            wave_d_R_min(1) = wave_d_R(iR, 1)
                        End If
                    End If
                Loop
                ' n_of_data_R ends up as the whole-number part of n_of_data divided by the ratio.
                n_of_data_R = iR
            Else ' stereo
                Do
                    w1_sum = 0
                    w2_sum = 0
                    For m = 1 To k_Request_sumpling_ratio
                        ii = ii + 1
                        If ii <= n_of_data Then
                        Else
                            Exit Do
                        End If
                        w1_sum = w1_sum + wave_d(ii, 1)
                        w2_sum = w2_sum + wave_d(ii, 2)
                    Next m
                    iR = iR + 1
                    wave_d_R(iR, 1) = w1_sum / k_Request_sumpling_ratio
                    wave_d_R(iR, 2) = w2_sum / k_Request_sumpling_ratio
                    If iR = 1 Then
                        wave_d_R_max(1) = wave_d_R(iR, 1)
                        wave_d_R_max(2) = wave_d_R(iR, 2)
                        wave_d_R_min(1) = wave_d_R(iR, 1)
                        wave_d_R_min(2) = wave_d_R(iR, 2)
                    Else
                        If wave_d_R_max(1) < wave_d_R(iR, 1) Then
                            wave_d_R_max(1) = wave_d_R(iR, 1)
                        End If
                        If wave_d_R_max(2) < wave_d_R(iR, 2) Then
                            wave_d_R_max(2) = wave_d_R(iR, 2)
                        End If
                        If wave_d_R_min(1) > wave_d_R(iR, 1) Then
                            wave_d_R_min(1) = wave_d_R(iR, 1)
                        End If
                        If wave_d_R_min(2) > wave_d_R(iR, 2) Then
                            wave_d_R_min(2) = wave_d_R(iR, 2)
                        End If
                    End If
                Loop
                n_of_data_R = iR
            End If
            pr(1, "Wave data reading finished.", "Resumpling_ratio [Hz]", s_rate_R)

            ' Both clocks start one step below zero, so the first printed row shows time 0 for
            ' each.
            tt = -1 * s_dt
            tR = -1 * s_dt_R
            If bs(22) = 1 Then
                pr(0, "i", "time [s]", "data", "j", "time [s]", "Resampled data")
                ' The first 500 rows print side by side, but the two column groups share a row
                ' index, not a time. At row 2 with 44100 Hz and a ratio of 11, the original time
                ' is 22.7 µs while the resampled time is 11 / 44100 ≈ 249 µs.
                For ii = 1 To 500
                    iR = ii
                    tt = tt + s_dt
                    ' Once iR passes n_of_data_R, only the original columns are printed for the
                    ' remaining rows.
                    If iR <= n_of_data_R Then
                        tR = tR + s_dt_R
                        pr(0, ii, tt, wave_d(ii, 1), iR, tR, wave_d_R(iR, 1))
                    Else
                        pr(0, ii, tt, wave_d(ii, 1))
                    End If
                Next ii
                pr(0, "moroural", "Max,min of sampled data", wave_d_max(1), wave_d_min(1))
                pr(0, "moroural", "Max,min of resampled data", wave_d_R_max(1), wave_d_R_min(1))
            Else
                ' Stereo rows carry both original channels followed by both resampled channels.
                pr(0, "i", "time [s]", "L data", "R data", "j", "time [s]", "Resampled data L", "Resampled data R")
                For ii = 1 To 500
                    iR = ii
                    tt = tt + s_dt
                    If iR <= n_of_data_R Then
                        tR = tR + s_dt_R
                        pr(0, ii, tt, wave_d(ii, 1), wave_d(ii, 2), iR, tR, wave_d_R(iR, 1), wave_d_R(iR, 2))
                    Else
                        pr(0, ii, tt, wave_d(ii, 1), wave_d(ii, 2))
                    End If
                Next ii
                pr(0, "stereo R", "Max,min of sampled data", wave_d_max(1), wave_d_min(1), "stereo L", "Max,min of sampled data", wave_d_max(2), wave_d_min(2))
                pr(0, "stereo R", "Max,min of resampled data", wave_d_R_max(1), wave_d_R_min(1), "stereo R", "Max,min of resampled data", wave_d_R_max(2), wave_d_R_min(2))
            End If
            pr(1, "Fileout", "Wave data reading finished.")
        End If
    End Sub

    ''' <summary>
    ''' Writes the first nFile original frames as a table. The sampling metadata rides in the two
    ''' leading columns of the first seven rows. The time column is (i - 1) * s_dt, built up by
    ''' repeated addition of s_dt.
    ''' </summary>
    Private Sub FileoutWaveData_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FileoutWaveData.Click
        Dim nFilePrint As String
        Dim nFile As Long
        Dim idOtp As Long
        ' The reply is kept only if IsNumeric accepts it; anything else, including an empty reply,
        ' ends the handler with no output.
        nFilePrint = InputBox("N of output data", "Fileout wave data", "2048")
        If Not IsNumeric(nFilePrint) Then
            Exit Sub
        Else
            ' nFile should not exceed n_of_data.
            nFile = CLng(nFilePrint)
            ' mono_ste chooses the column layout. It comes from the channel check of the last
            ' successful wave read.
            If mono_ste = 2 Then
                pr(1, "Sampling rate [Hz]", s_rate, "i", "Time [s]", "ch1 [EU]", "ch2 [EU]")
                idOtp = 1
                Dim t As Double
                t = 0
                pr(1, "Sampling delta-T [s]", s_dt, idOtp, t, wave_d(idOtp, 1), wave_d(idOtp, 2))
                idOtp = idOtp + 1
                t = t + s_dt
                pr(1, "Number of wave data [-]", n_of_data, idOtp, t, wave_d(idOtp, 1), wave_d(idOtp, 2))
                idOtp = idOtp + 1
                t = t + s_dt
                pr(1, "Channel number [-]", "stereo", idOtp, t, wave_d(idOtp, 1), wave_d(idOtp, 2))
                idOtp = idOtp + 1
                t = t + s_dt
                pr(0, "max ch1 [EU]", wave_d_max(1), idOtp, t, wave_d(idOtp, 1), wave_d(idOtp, 2))
                idOtp = idOtp + 1
                t = t + s_dt
                pr(0, "min ch1 [EU]", wave_d_min(1), idOtp, t, wave_d(idOtp, 1), wave_d(idOtp, 2))
                idOtp = idOtp + 1
                t = t + s_dt
                pr(0, "max ch2 [EU]", wave_d_max(2), idOtp, t, wave_d(idOtp, 1), wave_d(idOtp, 2))
                idOtp = idOtp + 1
                t = t + s_dt
                pr(0, "min ch2 [EU]", wave_d_min(2), idOtp, t, wave_d(idOtp, 1), wave_d(idOtp, 2))
                ' Rows 1 to 7 are always written one by one and the loop continues at row 8. If
                ' nFile is below 8, only those seven rows appear.
                For idOtp = 8 To nFile
                    t = t + s_dt
                    pr(0, "", "", idOtp, t, wave_d(idOtp, 1), wave_d(idOtp, 2))
                Next idOtp
            ElseIf mono_ste = 1 Then
                pr(1, "Sampling rate [Hz]", s_rate, "i", "Time [s]", "ch1 [EU]")
                idOtp = 1
                Dim t As Double
                t = 0
                pr(1, "Sampling delta-T [s]", s_dt, idOtp, t, wave_d(idOtp, 1))
                idOtp = idOtp + 1
                t = t + s_dt
                pr(1, "Number of wave data [-]", n_of_data, idOtp, t, wave_d(idOtp, 1))
                idOtp = idOtp + 1
                t = t + s_dt
                pr(1, "Channel number [-]", "monoural", idOtp, t, wave_d(idOtp, 1))
                idOtp = idOtp + 1
                t = t + s_dt
                pr(0, "max ch1 [EU]", wave_d_max(1), idOtp, t, wave_d(idOtp, 1))
                idOtp = idOtp + 1
                t = t + s_dt
                pr(0, "min ch1 [EU]", wave_d_min(1), idOtp, t, wave_d(idOtp, 1))
                idOtp = idOtp + 1
                t = t + s_dt
                ' Mono has no second-channel extremes, so rows 6 and 7 get blank labels; this lets
                ' the loop start at row 8 in both branches.
                pr(0, "", "", idOtp, t, wave_d(idOtp, 1))
                idOtp = idOtp + 1
                t = t + s_dt
                pr(0, "", "", idOtp, t, wave_d(idOtp, 1))
                For idOtp = 8 To nFile
                    t = t + s_dt
                    pr(0, "", "", idOtp, t, wave_d(idOtp, 1))
                Next idOtp
            Else
                MsgBox("Unexpected mono_ste, mono_ste = " + CStr(mono_ste), MsgBoxStyle.Critical, "Error at FileoutWaveData_Click")
                pr(1, "Unexpected mono_ste""mono_ste", mono_ste)
                pr(0, "Fileout")
            End If
            pr(0, "Fileout")
        End If
    End Sub

    ''' <summary>
    ''' Writes the resampled data with the same seven-row metadata layout, using s_rate_R, s_dt_R
    ''' and the resampled extremes. Every one of the n_of_data_R rows is written; there is no
    ''' user-chosen count.
    ''' </summary>
    Private Sub FileoutResumpledWaveData_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FileoutResumpledWaveData.Click

        If mono_ste = 2 Then
            pr(1, "Re-sampling rate [Hz]", s_rate_R, "i", "Time [s]", "ch1 [EU]", "ch2 [EU]")
            Dim idOtp As Long
            idOtp = 1
            Dim t As Double
            t = 0
            pr(1, "Re-sampling delta-T [s]", s_dt_R, idOtp, t, wave_d_R(idOtp, 1), wave_d_R(idOtp, 2))
            idOtp = idOtp + 1
            t = t + s_dt_R
            pr(1, "Number of data", n_of_data_R, idOtp, t, wave_d_R(idOtp, 1), wave_d_R(idOtp, 2))
            idOtp = idOtp + 1
            t = t + s_dt_R
            pr(1, "Channel number [-]", "stereo", idOtp, t, wave_d_R(idOtp, 1), wave_d_R(idOtp, 2))
            idOtp = idOtp + 1
            t = t + s_dt_R
            pr(0, "max ch1", wave_d_R_max(1), idOtp, t, wave_d_R(idOtp, 1), wave_d_R(idOtp, 2))
            idOtp = idOtp + 1
            t = t + s_dt_R
            pr(0, "min ch1", wave_d_R_min(1), idOtp, t, wave_d_R(idOtp, 1), wave_d_R(idOtp, 2))
            idOtp = idOtp + 1
            t = t + s_dt_R
            pr(0, "max ch2", wave_d_R_max(2), idOtp, t, wave_d_R(idOtp, 1), wave_d_R(idOtp, 2))
            idOtp = idOtp + 1
            t = t + s_dt_R
            pr(0, "min ch2", wave_d_R_min(2), idOtp, t, wave_d_R(idOtp, 1), wave_d_R(idOtp, 2))
            ' Row 200 is marked with "i=200" in its second column and is otherwise written like
            ' every other row.
            For idOtp = 8 To n_of_data_R
                If idOtp = 200 Then
                    t = t + s_dt_R
                    pr(0, "", "i=200", idOtp, t, wave_d_R(idOtp, 1), wave_d_R(idOtp, 2))
                Else
                    t = t + s_dt_R
                    pr(0, "", "", idOtp, t, wave_d_R(idOtp, 1), wave_d_R(idOtp, 2))
                End If
            Next idOtp
        ElseIf mono_ste = 1 Then
            pr(1, "Re-sampling rate [Hz]", s_rate_R, "i", "Time [s]", "ch1 [EU]", "ch2 [EU]")
            Dim idOtp As Long
            idOtp = 1
            Dim t As Double
            t = 0
            pr(1, "Re-sampling delta-T [s]", s_dt_R, idOtp, t, wave_d_R(idOtp, 1))
            idOtp = idOtp + 1
            t = t + s_dt_R
            pr(1, "Number of data", n_of_data_R, idOtp, t, wave_d_R(idOtp, 1))
            idOtp = idOtp + 1
            t = t + s_dt_R
            pr(1, "Channel number [-]", "monoural", idOtp, t, wave_d_R(idOtp, 1))
            idOtp = idOtp + 1
            t = t + s_dt_R
            pr(0, "max ch1", wave_d_R_max(1), idOtp, t, wave_d_R(idOtp, 1))
            idOtp = idOtp + 1
            t = t + s_dt_R
            pr(0, "min ch1", wave_d_R_min(1), idOtp, t, wave_d_R(idOtp, 1))
            idOtp = idOtp + 1
            t = t + s_dt_R
            pr(0, "", "", idOtp, t, wave_d_R(idOtp, 1))
            idOtp = idOtp + 1
            t = t + s_dt_R
            pr(0, "", "", idOtp, t, wave_d_R(idOtp, 1))
            ' Time keeps advancing by s_dt_R, so row i sits at (i - 1) * s_dt_R on the resampled
            ' clock.
            For idOtp = 8 To n_of_data_R
                If idOtp = 200 Then
                    t = t + s_dt_R
                    pr(0, "", "i=200", idOtp, t, wave_d_R(idOtp, 1))
                Else
                    t = t + s_dt_R
                    pr(0, "", "", idOtp, t, wave_d_R(idOtp, 1))
                End If
            Next idOtp
        Else
            MsgBox("Unexpected mono_ste, mono_ste = " + CStr(mono_ste), MsgBoxStyle.Critical, "Error at ")
            pr(1, "Unexpected mono_ste""mono_ste", mono_ste)
            pr(0, "Fileout")
        End If
        pr(0, "Fileout")
    End Sub

    ''' <summary>
    ''' Toggles the measurement on each click, using the codes listed at the top of the class:
    ''' measure_mode 2 is stopped and 1 is measuring.
    ''' </summary>
    Private Sub Measure_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Measure.Click
        Dim COM_cmd As String
        Dim reply As String
        ' A click while stopped starts measuring. The button then reads "Stop" so the next click
        ' takes the other branch.
        If measure_mode = 2 Then 'measure_mode = 2 stop
            measure_mode = 1
            Measure.Text = "Stop"
            Measure.ForeColor = myCol0
            ' measure_first is reset to 0 ("first time") before the timer is enabled, so the first
            ' run after a start sees it.
            measure_first = 0
            Timer1.Enabled = True ' Enable timer
            stop_request = 0
        ElseIf measure_mode = 1 Then
            ' A click while measuring stops. The button goes back to "Measure" in its other
            ' colour.
            measure_mode = 2
            Measure.Text = "Measure"
            Measure.ForeColor = myCol16
            ' Disable timer
            Timer1.Enabled = False
            ' Stop recording
            COM_cmd = "stop file"
            ' mciSendString takes MCI command strings; the empty reply with length 0 asks for no
            ' returned text. Recording is stopped first, then saved, then the device is closed,
            ' because saving needs the device still open.
            reply = ""
            mciSendString(COM_cmd, reply, 0, 0)
            ' The path is wrapped in double quotes so that MCI reads a path containing spaces as
            ' one argument.
            COM_cmd = "save file " + """" + PathWaveFile + """"
            reply = ""
            mciSendString(COM_cmd, reply, 0, 0)
            COM_cmd = "close file"
            reply = ""
            mciSendString(COM_cmd, reply, 0, 0)
            ' stop_request is set to 1 only after the stop, save and close commands have all been
            ' sent.
            stop_request = 1
        End If

    End Sub

End Class
