' Reads a stereo 16-bit wave file into wave_d, removes each channel's mean, records peaks, and
' then either copies or block-averages the samples into wave_d_R at a reduced rate. FFT2048 takes
' 2048 windowed samples of one channel of wave_d_R, transforms them, and fills the per-bin arrays
' Re_FFT, Im_FFT, Abs_FFT and Ang_FFT, optionally A-weighted. FileoutFFTData_Click passes both
' channels' bins, with a few header values, to pr row by row. Read_Wave_File_auto must therefore
' run before FFT2048, and FFT2048 must run for channels 1 and 2 before output. Most input errors
' end up calling ExitToolStripMenuItem_Click.
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    '2015.11.4 A特性補正

    'Overall

    'File names

    '2015.11.2 wavファイルの読み込み
    Sub Read_Wave_File_auto(ByRef ierr As Integer)
        Dim buf() As Byte
        Dim fs As System.IO.FileStream

        Dim flen As Long, data As Long, d_end As Long
        Dim rn1 As Long, rn2 As Long, i_op As Long
        Dim read_Nf As Long
        Dim i_reduc_ratio As Long
        Dim sum1 As Double, sum2 As Double
        Dim msg As String

        Dim averange(2) As Double

        ' ierr stays 1 on every path except a complete read and resample, where it becomes 0 just
        ' before Exit Sub.
        ierr = 1

        ' Any runtime error from here on jumps to L1, such as an unreadable file or a frame index
        ' beyond the bounds of wave_d or wave_d_R.
        On Error GoTo L1

        flen = FileLen(PathWaveFile)
        ' An empty file ends the program immediately through End, without going through the exit
        ' handler.
        If flen = 0 Then
            End
        End If

        fs = New System.IO.FileStream(PathWaveFile, _
            System.IO.FileMode.Open, _
            System.IO.FileAccess.Read)
        ReDim buf(fs.Length - 1)

        fs.Read(buf, 0, buf.Length)
        fs.Close()

        ' In the standard wave header, byte 22 is the low byte of the channel count, so only
        ' two-channel files pass this check.
        If buf(22) <> 2 Then
            MsgBox("Monoural data is not acceptable.", MsgBoxStyle.Critical, "Error at Read_Wave_File_auto")
            ExitToolStripMenuItem_Click(ExitToolStripMenuItem, New System.EventArgs)
        End If
        mono_ste = 2
        'Read wav data and calculate sampling rate
        data = 0
        ' The 4 is subtracted so that the first +4 in the loop lands exactly on the first sample
        ' byte.
        i_op = Wave_data_chunk(buf, d_end) - 4
        averange(1) = 0
        averange(2) = 0
        Do
            ' Samples start at the data chunk's first byte, and a frame cut short at its end is
            ' dropped. Each frame is left then right, each a 16-bit little-endian value.
            i_op = i_op + 4
            If i_op + 3 > d_end - 1 Then Exit Do
            data = data + 1
            ' Two bytes are combined as an unsigned value from 0 to 65535 and then mapped to a
            ' signed value below, e.g. bytes 0xFF, 0xFF give 65535 and then -1.
            rn1 = buf(i_op + 1) * 256 + buf(i_op)
            rn2 = buf(i_op + 3) * 256 + buf(i_op + 2)
            If rn1 >= 32768 Then
                rn1 = rn1 - 65536
            Else
                rn1 = rn1
            End If
            If rn2 >= 32768 Then
                rn2 = rn2 - 65536
            Else
                rn2 = rn2
            End If

            ' wave_d is indexed from frame 1. Column 1 holds left and column 2 holds right.
            wave_d(data, 1) = rn1
            wave_d(data, 2) = rn2
            averange(1) = averange(1) + wave_d(data, 1) '直流成分を消去
            averange(2) = averange(2) + wave_d(data, 2) '直流成分を消去
        Loop

        n_of_data = data

        ' With zero frames this is 0/0, which is NaN in Double arithmetic, and the loop below does
        ' not run.
        averange(1) = averange(1) / n_of_data   '直流成分を消去
        averange(2) = averange(2) / n_of_data   '直流成分を消去

        'Calculate max and min
        For data = 1 To n_of_data
            ' The mean is subtracted before the peak search, so the peaks and the overrange test
            ' are measured around zero rather than around any DC offset.
            wave_d(data, 1) = wave_d(data, 1) - averange(1) '直流成分を消去
            wave_d(data, 2) = wave_d(data, 2) - averange(2) '直流成分を消去

            If data = 1 Then
                wave_d_max(1) = wave_d(data, 1)
                wave_d_max(2) = wave_d(data, 2)
                wave_d_min(1) = wave_d(data, 1)
                wave_d_min(2) = wave_d(data, 2)
            Else
                '最大値の判定
                If wave_d_max(1) < wave_d(data, 1) Then  'Lch
                    wave_d_max(1) = wave_d(data, 1)
                End If
                If wave_d_max(2) < wave_d(data, 2) Then  'Rch
                    wave_d_max(2) = wave_d(data, 2)
                End If
                '最小値の判定
                If wave_d_min(1) > wave_d(data, 1) Then  'Lch
                    wave_d_min(1) = wave_d(data, 1)
                End If
                If wave_d_min(2) > wave_d(data, 2) Then  'Rch
                    wave_d_min(2) = wave_d(data, 2)
                End If
            End If
        Next
        ' Any centred peak whose magnitude exceeds 32000 sets the flag, which is close to the
        ' 16-bit limit of 32767.
        If Math.Abs(wave_d_max(1)) > 32000 Or Math.Abs(wave_d_max(2)) > 32000 Or Math.Abs(wave_d_min(1)) > 32000 Or Math.Abs(wave_d_min(2)) > 32000 Then
            overrange_sw = 1
        Else
            overrange_sw = 0
        End If

        ' The rate is built from header bytes 24 to 27, little-endian, e.g. bytes 0x44, 0xAC, 0
        ' and 0 give 172*256+68 = 44100 Hz.
        s_rate = BitConverter.ToUInt32(buf, 24) 'Hz
        s_dt = 1 / s_rate   'Hz

        '20150422
        'リサンプリングのルーチン   
        If Math.Abs(Request_sumpling_ratio - 44100) < zero Then
            i_reduc_ratio = 1
            s_rate_R = s_rate / i_reduc_ratio
            s_dt_R = 1 / s_rate_R
            sum1 = 0
            sum2 = 0
            i_op = 0
            data = 0

            ' This is a one-to-one copy, so n_of_data_R and the peaks are taken over unchanged.
            For read_Nf = 1 To n_of_data
                data = data + 1
                wave_d_R(data, 1) = wave_d(data, 1)
                wave_d_R(data, 2) = wave_d(data, 2)
            Next
            wave_d_R_max(1) = wave_d_max(1)
            wave_d_R_max(2) = wave_d_max(2)
            wave_d_R_min(1) = wave_d_min(1)
            wave_d_R_min(2) = wave_d_min(2)

            n_of_data_R = n_of_data
        Else
            ' The ratio is truncated to an integer, so the achieved rate can differ from the
            ' request, e.g. 44100/8000 gives 5 and a rate of 8820 Hz. A recording slower than the
            ' request keeps its own rate (ratio 1).
            i_reduc_ratio = Math.Max(1, Int(s_rate / Request_sumpling_ratio))
            s_rate_R = s_rate / i_reduc_ratio 'Hz'
            s_dt_R = 1 / s_rate_R   'Hz'
            sum1 = 0
            sum2 = 0
            i_op = 0
            data = 0

            Do
                sum1 = 0
                sum2 = 0
                For rn1 = 1 To i_reduc_ratio
                    i_op = i_op + 1
                    ' Exit Do leaves the outer loop from inside the For, so a partial last block
                    ' is dropped. For example, 12 frames at ratio 5 give 2 output samples, and
                    ' frames 11 and 12 are discarded.
                    If i_op > n_of_data Then Exit Do
                    sum1 = sum1 + wave_d(i_op, 1)
                    sum2 = sum2 + wave_d(i_op, 2)
                Next

                data = data + 1
                ' Each output sample is the mean of one block.
                wave_d_R(data, 1) = sum1 / i_reduc_ratio
                wave_d_R(data, 2) = sum2 / i_reduc_ratio

                'Calculate max and min
                If data = 1 Then
                    wave_d_R_max(1) = wave_d_R(data, 1)
                    wave_d_R_max(2) = wave_d_R(data, 2)
                    wave_d_R_min(1) = wave_d_R(data, 1)
                    wave_d_R_min(2) = wave_d_R(data, 2)
                Else
                    '最大値の判定
                    If wave_d_R_max(1) < wave_d_R(data, 1) Then  'Lch
                        wave_d_R_max(1) = wave_d_R(data, 1)
                    End If
                    If wave_d_R_max(2) < wave_d_R(data, 2) Then  'Rch
                        wave_d_R_max(2) = wave_d_R(data, 2)
                    End If
                    '最小値の判定
                    If wave_d_R_min(1) > wave_d_R(data, 1) Then  'Lch
                        wave_d_R_min(1) = wave_d_R(data, 1)
                    End If
                    If wave_d_R_min(2) > wave_d_R(data, 2) Then  'Rch
                        wave_d_R_min(2) = wave_d_R(data, 2)
                    End If
                End If
            Loop

            n_of_data_R = data

        End If
        '#############################################################################

        ierr = 0
        Exit Sub
L1:
        ' On error the timer is stopped first so nothing else runs, then the message is shown and
        ' logged before exiting.
        Timer1.Enabled = False
        msg = Err.Description + vbNewLine
        msg = msg + "Error at Read_Wave_File_auto"
        MsgBox(msg, MsgBoxStyle.Critical, "Error at Read_Wave_File_auto")
        pr(1, "Error at Read_Wave_File_auto", Err.Description)
        ExitToolStripMenuItem_Click(ExitToolStripMenuItem, New System.EventArgs)
    End Sub

    ' Byte offset of the first sample of a wave file; data_end gets the offset just past the last.
    ' The chunks after the 12-byte RIFF header, each padded to an even size, are skipped up to the
    ' data chunk.
    Function Wave_data_chunk(ByVal buf() As Byte, ByRef data_end As Long) As Long
        Dim pos As Long = 12
        ' The scan stops either at a chunk whose ID is "data" or when fewer than 8 bytes remain
        ' for another chunk header.
        Do While pos + 8 <= buf.Length AndAlso System.Text.Encoding.ASCII.GetString(buf, pos, 4) <> "data"
            ' Adding 1 and masking with -2 rounds an odd size up to even. For example, a 5-byte
            ' chunk at pos advances pos by 8 + 6.
            pos = pos + 8 + ((BitConverter.ToUInt32(buf, pos + 4) + 1) And -2)
        Loop
        ' If no data chunk is found, data_end stays at pos + 8. The reader's first bounds check
        ' then fails, and no frames are read.
        data_end = pos + 8
        ' The declared data size is clamped to the file length, so a truncated file yields only
        ' the frames actually present.
        If data_end <= buf.Length Then data_end = Math.Min(buf.Length, data_end + BitConverter.ToUInt32(buf, pos + 4))
        Return pos + 8
    End Function

    '2015.11.2 FFT ver.1
    Sub FFT2048(ByVal st_point As Long, ByVal ich As Integer)
        ' st_point : start point for FFT
        ' wave_d_R : Data to be FFTed
        ' window_func : window function
        ' n : 2048
        ' The result is put on Re_FFT, Im_FFT, Abs_FFT, and Ang_FFT
        ' as a spectrum
        ' ang_comp : Angle computed from Re and Im
        '   Re_FFT & Im_FFT will be manipiled to be A-weighted continuously
        Dim i As Long
        Dim j As Long
        Dim k1 As Long, k2 As Long
        Dim Re_wave(FFTWaveSize) As Double   'FFT real
        Dim Im_wave(FFTWaveSize) As Double   'FFT imag
        Dim ND(FFTWaveSize) As Long   'dummy
        Dim L As Long, L1 As Long, n As Long, N_log As Long, m As Long, ii As Long, jj As Long, LE As Long
        Dim ur As Double, st As Double, t As Double, tr As Double, ti As Double
        Dim W_f As Double, AN As Double
        Dim wo_f As Double

        Dim msg As String   'For error message

        Dim A_weigh_Re As Double, A_weigh_Im As Double


        'check
        If n_of_data_R - st_point < 2047 Then
            msg = "Wrong start point" + vbNewLine + vbNewLine
            msg = msg + "n_of_data_R = " + CStr(n_of_data_R) + vbNewLine
            msg = msg + "st_point = " + CStr(st_point)
            MsgBox(msg, MsgBoxStyle.Critical, "Error at FFT2048")
            ExitToolStripMenuItem_Click(ExitToolStripMenuItem, New System.EventArgs)
        End If
        If ich <> 1 And ich <> 2 Then
            MsgBox("Unexpected ich, ich = " + CStr(ich), MsgBoxStyle.Critical, "Error at FFT2048")
            ExitToolStripMenuItem_Click(ExitToolStripMenuItem, New System.EventArgs)
        End If

        ' k1 starts one below st_point because it is incremented before each read.
        k1 = st_point - 1
        N_log = 11
        ' A negative W_f flips the sine sign for the forward transform, and it also enables the
        ' 1/n scaling after the butterflies.
        W_f = -1.0#

        n = 2 ^ N_log
        AN = n

        For i = 0 To n - 1
            k1 = k1 + 1
            ' window_func is indexed from 1 while the work arrays start at 0, hence the i + 1.
            Re_wave(i) = wave_d_R(k1, ich) * window_func(i + 1)                'applsying window 
            Im_wave(i) = 0
            ND(i) = 0
        Next i

        m = n / 2
        LE = n / 2
        wo_f = 2 * Math.PI / n

        ' The butterfly span LE halves from 1024 down to 1, giving 11 stages. Groups start every 2
        ' * LE points, and each pair is ii and ii + LE.
        Do While LE >= 1
            For jj = 0 To n - 1 Step 2 * LE
                ' ND carries each position's partial bit-reversed index, and L is the twiddle
                ' index for the group. After the last stage, ND(j) is the bit reversal of j; for n
                ' = 4 this gives 0, 2, 1, 3.
                L = ND(jj) / 2    'At the begining of FFT, ND(jj) is equal to zero.
                k2 = L + m
                ur = Math.Cos(wo_f * L)
                st = Math.Sin(W_f * wo_f * L)
                For ii = jj To jj + LE - 1
                    L1 = ii + LE

                    tr = Re_wave(L1) * ur - Im_wave(L1) * st
                    ti = Im_wave(L1) * ur + Re_wave(L1) * st

                    Re_wave(L1) = Re_wave(ii) - tr
                    Im_wave(L1) = Im_wave(ii) - ti

                    Re_wave(ii) = Re_wave(ii) + tr
                    Im_wave(ii) = Im_wave(ii) + ti

                    ND(ii) = L
                    ND(L1) = k2

                Next ii
            Next jj

            LE = LE / 2
        Loop

        ' After this division, an unwindowed cosine of amplitude A that lies exactly on a bin
        ' gives a magnitude of A/2 there. Doubling it at Abs_FFT restores A.
        If W_f < 0 Then
            For i = 0 To n - 1
                Re_wave(i) = Re_wave(i) / AN
                Im_wave(i) = Im_wave(i) / AN
            Next
        End If

        ' The swap is done only when j < ND(j), so each bit-reversed pair is exchanged once and
        ' not swapped back.
        For j = 0 To n - 1
            If j < ND(j) Then
                k1 = ND(j)
                t = Re_wave(j)
                Re_wave(j) = Re_wave(k1)
                Re_wave(k1) = t
                t = Im_wave(j)
                Im_wave(j) = Im_wave(k1)
                Im_wave(k1) = t
            End If
        Next j

        ' Overall_FFT is the sum of single-sided magnitudes over bins above Freq_limit_FFT. Only
        ' bins 0 to 1023 are kept, stored from index 1.
        Overall_FFT(ich) = 0.0
        For j = 0 To n / 2 - 1
            ' Bins at or below the limit are given magnitude 1, angle 0 and Re 1, and they add
            ' nothing to the overall sum.
            If Freq_FFT(j + 1) > Freq_limit_FFT Then
                If A_weight_sw(ich) = 1 Then
                    Re_FFT(j + 1, ich) = Re_wave(j)
                    A_weigh_Re = Re_wave(j)
                    Im_FFT(j + 1, ich) = Im_wave(j)
                    A_weigh_Im = Im_wave(j)
                ElseIf A_weight_sw(ich) = 2 Then
                    ' With weighting on, the real and imaginary parts are scaled by the same
                    ' factor A_weight(j + 1) before the magnitude and angle are computed.
                    Re_FFT(j + 1, ich) = Re_wave(j) * A_weight(j + 1)
                    A_weigh_Re = Re_FFT(j + 1, ich)
                    Im_FFT(j + 1, ich) = Im_wave(j) * A_weight(j + 1)
                    A_weigh_Im = Im_FFT(j + 1, ich)
                Else
                    ' A_weight_sw must be 1 (unweighted) or 2 (A-weighted). Any other value is
                    ' reported, and the exit handler is called.
                    msg = "Unexpected A_weight_sw(ich)" + vbNewLine + vbNewLine
                    msg = msg + "ich = " + CStr(ich) + vbNewLine
                    msg = msg + "A_weight_sw(ich)t = " + CStr(A_weight_sw(ich))
                    MsgBox(msg, MsgBoxStyle.Critical, "Error at FFT2048")
                    ExitToolStripMenuItem_Click(ExitToolStripMenuItem, New System.EventArgs)
                End If
                Abs_FFT(j + 1, ich) = 2 * Math.Sqrt(A_weigh_Re * A_weigh_Re + A_weigh_Im * A_weigh_Im)
                Ang_FFT(j + 1, ich) = ang_comp(A_weigh_Re, A_weigh_Im)
                Overall_FFT(ich) = Overall_FFT(ich) + Abs_FFT(j + 1, ich)

            Else
                Re_FFT(j + 1, ich) = 1
                Im_FFT(j + 1, ich) = 0
                Abs_FFT(j + 1, ich) = 1
                Ang_FFT(j + 1, ich) = 0
                Overall_FFT(ich) = Overall_FFT(ich)

            End If
        Next j
    End Sub

    '2015.11.2　ファイル出力
    Private Sub FileoutFFTData_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FileoutFFTData.Click

        Dim FFT_time_step As Double
        Dim i As Long, time As Double

        ' This value is the bin spacing in Hz: the resampled rate divided by FFTWaveSize.
        FFT_time_step = s_rate_R / FFTWaveSize

        ' The first row is a header. It is followed by six rows that each pair a label and value
        ' (rate, time step, window, the two overall sums and the two weighting strings) with bins
        ' 1 to 6.
        pr(1, "Re-sampling rate [Hz]", s_rate_R, "i", "Freqency [Hz]", "Re ch1", "Im ch1", "|ch1| [EU]", "Ang(ch1) [deg]", "Re ch2", "Im ch2", "|ch2| [EU]", "Ang(ch2) [deg]")
        i = 1
        time = 0

        pr(1, "Re-sampling delta-T [s]", s_dt_R, i, Freq_FFT(i), Re_FFT(i, 1), Im_FFT(i, 1), Abs_FFT(i, 1), Ang_FFT(i, 1), Re_FFT(i, 2), Im_FFT(i, 2), Abs_FFT(i, 2), Ang_FFT(i, 2))

        i = 2
        time = time + FFT_time_step
        pr(1, "Window", window_str, i, Freq_FFT(i), Re_FFT(i, 1), Im_FFT(i, 1), Abs_FFT(i, 1), Ang_FFT(i, 1), Re_FFT(i, 2), Im_FFT(i, 2), Abs_FFT(i, 2), Ang_FFT(i, 2))

        i = 3 'overall value
        time = time + FFT_time_step
        pr(1, "Overall ch1", Overall_FFT(1), i, Freq_FFT(i), Re_FFT(i, 1), Im_FFT(i, 1), Abs_FFT(i, 1), Ang_FFT(i, 1), Re_FFT(i, 2), Im_FFT(i, 2), Abs_FFT(i, 2), Ang_FFT(i, 2))

        i = 4 'overall value
        time = time + FFT_time_step
        pr(1, "Overall ch2", Overall_FFT(2), i, Freq_FFT(i), Re_FFT(i, 1), Im_FFT(i, 1), Abs_FFT(i, 1), Ang_FFT(i, 1), Re_FFT(i, 2), Im_FFT(i, 2), Abs_FFT(i, 2), Ang_FFT(i, 2))

        'A weight
        i = 5
        time = time + FFT_time_step
        pr(0, "A weight ch1", A_weigh_str(1), i, Freq_FFT(i), Re_FFT(i, 1), Im_FFT(i, 1), Abs_FFT(i, 1), Ang_FFT(i, 1), Re_FFT(i, 2), Im_FFT(i, 2), Abs_FFT(i, 2), Ang_FFT(i, 2))

        i = 6
        time = time + FFT_time_step
        pr(0, "A weight ch2", A_weigh_str(2), i, Freq_FFT(i), Re_FFT(i, 1), Im_FFT(i, 1), Abs_FFT(i, 1), Ang_FFT(i, 1), Re_FFT(i, 2), Im_FFT(i, 2), Abs_FFT(i, 2), Ang_FFT(i, 2))

        ' The remaining bins are written with empty label columns so that every row keeps the same
        ' column layout.
        For i = 7 To WaveSize
            time = time + FFT_time_step
            pr(0, "", "", i, Freq_FFT(i), Re_FFT(i, 1), Im_FFT(i, 1), Abs_FFT(i, 1), Ang_FFT(i, 1), Re_FFT(i, 2), Im_FFT(i, 2), Abs_FFT(i, 2), Ang_FFT(i, 2))
        Next
        ' pr is called once more with "Fileout" after the last row.
        pr(0, "Fileout")
    End Sub

End Class
