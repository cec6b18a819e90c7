' Handles the sampling-rate menu, the log-scale spectrum display and a few related menu actions of
' the main form. Each rate handler picks a whole-number decimation of s_rate and rebuilds the
' shared Freq_FFT and A_weight tables for the resulting bin spacing. It then checks its own rate
' item, sets Timer1's interval and restarts measurement through Measure_Click. Display_freq_Log
' reads the shared Abs_FFT, Ang_FFT, Overall_FFT and Freq_FFT arrays to draw magnitude in dB,
' phase and a peak bar into three picture boxes, and it stores the per-channel peaks in max_FFT
' and max_FFT_freq. The print routines send the same arrays to pr row by row, and the remaining
' handlers change indicator_scale and toggle Log_sw.
Imports System.IO.Ports
Imports System.Math

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private Sub Set_22050_Hz_Click(sender As Object, e As EventArgs) Handles Set_22050_Hz.Click
        ' The requested rate is only a target. The divisor below is the whole number of times it
        ' fits into s_rate, truncated, so the real rate s_rate_R is at or above it. With s_rate
        ' 44100, 44100 / 16000 = 2.76 truncates to 2, giving 22050 Hz, the rate named by this
        ' item.
        Request_sumpling_ratio = 16000

        Dim f0, amp, A_weight_dB As Double
        Dim i As Long

        s_rate_R = s_rate / CLng(Int(s_rate / Request_sumpling_ratio))
        s_dt_R = 1 / s_rate_R

        ' Bin spacing. For example, 22050 Hz over 2048 points gives about 10.8 Hz per bin.
        f0 = s_rate_R / FFTWaveSize

        ' Only the lower half of the bins is filled, and index 1 is 0 Hz, so index i holds (i - 1)
        ' bin spacings.
        For i = 1 To FFTWaveSize / 2
            Freq_FFT(i) = (i - 1) * f0

            ' Log10 of 0 Hz would be minus infinity, so the DC bin gets a fixed gain of 1 (0 dB).
            If i = 1 Then

                A_weight_dB = 0
                A_weight(i) = 1

            Else

                amp = Log10(Freq_FFT(i))
                ' A sixth-order polynomial in log10 of frequency gives the weight in dB, and
                ' 10^(dB/20) turns it into an amplitude factor. At 1000 Hz, log10 is 3 and the
                ' polynomial sums to about -0.12 dB, a factor of about 0.986.
                A_weight_dB = -0.1708724 * (amp ^ 6) + 2.504486 * (amp ^ 5) - 15.35088 * (amp ^ 4) + 52.34528 * (amp ^ 3) - 120.4648 * (amp ^ 2) + 209.7638 * amp - 199.1525
                A_weight(i) = 10 ^ (A_weight_dB / 20)

            End If

        Next i

        ' Each rate handler sets all eight items, so only its own item stays checked.
        Set_44100_Hz.Checked = False
        Set_22050_Hz.Checked = True
        Set_14700_Hz.Checked = False
        Set_8820_Hz.Checked = False
        Set_4009_Hz.Checked = False
        Set_2005_Hz.Checked = False
        Set_1002_Hz.Checked = False
        Set_501_Hz.Checked = False
        SamplingRateToolStripMenuItem.Text = "Sampling rate (22050 [Hz])"

        If trigger_switch = 1 Then
            Timer1.Interval = 330
        Else
            Timer1.Interval = 160
        End If
        ' The new tables and timer interval are set before Measure_Click is called, so that call
        ' already sees the new rate; stop_request is raised only after it returns.
        measure_mode = 1
        Measure_Click(Measure, New System.EventArgs())
        stop_request = 1 'Request from this function to stop
    End Sub

    Private Sub Set_14700_Hz_Click(sender As Object, e As EventArgs) Handles Set_14700_Hz.Click
        ' With s_rate 44100, 44100 / 12000 = 3.675 truncates to 3, giving 14700 Hz.
        Request_sumpling_ratio = 12000

        Dim f0, amp, A_weight_dB As Double
        Dim i As Long

        s_rate_R = s_rate / CLng(Int(s_rate / Request_sumpling_ratio))
        s_dt_R = 1 / s_rate_R

        f0 = s_rate_R / FFTWaveSize

        For i = 1 To FFTWaveSize / 2
            Freq_FFT(i) = (i - 1) * f0

            If i = 1 Then

                A_weight_dB = 0
                A_weight(i) = 1

            Else

                amp = Log10(Freq_FFT(i))
                A_weight_dB = -0.1708724 * (amp ^ 6) + 2.504486 * (amp ^ 5) - 15.35088 * (amp ^ 4) + 52.34528 * (amp ^ 3) - 120.4648 * (amp ^ 2) + 209.7638 * amp - 199.1525
                A_weight(i) = 10 ^ (A_weight_dB / 20)

            End If

        Next i
        Set_44100_Hz.Checked = False
        Set_22050_Hz.Checked = False
        Set_14700_Hz.Checked = True
        Set_8820_Hz.Checked = False
        Set_4009_Hz.Checked = False
        Set_2005_Hz.Checked = False
        Set_1002_Hz.Checked = False
        Set_501_Hz.Checked = False
        SamplingRateToolStripMenuItem.Text = "Sampling rate (14700 [Hz])"
        If trigger_switch = 1 Then
            Timer1.Interval = 250
        Else
            Timer1.Interval = 220
        End If
        measure_mode = 1
        Measure_Click(Measure, New System.EventArgs())
        stop_request = 1 'Request from this function to stop
    End Sub

    Private Sub Set_8820_Hz_Click(sender As Object, e As EventArgs) Handles Set_8820_Hz.Click
        ' With s_rate 44100, 44100 / 8000 = 5.51 truncates to 5, giving 8820 Hz.
        Request_sumpling_ratio = 8000

        Dim f0, amp, A_weight_dB As Double
        Dim i As Long

        s_rate_R = s_rate / CLng(Int(s_rate / Request_sumpling_ratio))
        s_dt_R = 1 / s_rate_R

        f0 = s_rate_R / FFTWaveSize

        For i = 1 To FFTWaveSize / 2
            Freq_FFT(i) = (i - 1) * f0

            If i = 1 Then

                A_weight_dB = 0
                A_weight(i) = 1

            Else

                amp = Log10(Freq_FFT(i))
                A_weight_dB = -0.1708724 * (amp ^ 6) + 2.504486 * (amp ^ 5) - 15.35088 * (amp ^ 4) + 52.34528 * (amp ^ 3) - 120.4648 * (amp ^ 2) + 209.7638 * amp - 199.1525
                A_weight(i) = 10 ^ (A_weight_dB / 20)

            End If

        Next i
        Set_44100_Hz.Checked = False
        Set_22050_Hz.Checked = False
        Set_14700_Hz.Checked = False
        Set_8820_Hz.Checked = True
        Set_4009_Hz.Checked = False
        Set_2005_Hz.Checked = False
        Set_1002_Hz.Checked = False
        Set_501_Hz.Checked = False
        SamplingRateToolStripMenuItem.Text = "Sampling rate (8820 [Hz])"
        If trigger_switch = 1 Then
            ' The interval is the time one FFT frame takes at the decimated rate, times
            ' measurement_period, in ms. With 2048 points at 8820 Hz and a period of 1, that is
            ' about 232 ms, or 696 ms in trigger mode. The two highest rates use fixed intervals
            ' instead.
            Timer1.Interval = 3 * CInt(s_dt_R * FFTWaveSize * measurement_period * 1000)
        Else
            Timer1.Interval = CInt(s_dt_R * FFTWaveSize * measurement_period * 1000)
        End If
        measure_mode = 1
        Measure_Click(Measure, New System.EventArgs())
        stop_request = 1 'Request from this function to stop
    End Sub


    Private Sub Set_4009_Hz_Click(sender As Object, e As EventArgs) Handles Set_4009_Hz.Click
        ' With s_rate 44100, 44100 / 4000 = 11.025 truncates to 11, so s_rate_R is about 4009.1
        ' Hz; the menu text below rounds it to 4010.
        Request_sumpling_ratio = 4000

        Dim f0, amp, A_weight_dB As Double
        Dim i As Long

        s_rate_R = s_rate / CLng(Int(s_rate / Request_sumpling_ratio))
        s_dt_R = 1 / s_rate_R

        f0 = s_rate_R / FFTWaveSize

        For i = 1 To FFTWaveSize / 2
            Freq_FFT(i) = (i - 1) * f0

            If i = 1 Then

                A_weight_dB = 0
                A_weight(i) = 1

            Else

                amp = Log10(Freq_FFT(i))
                A_weight_dB = -0.1708724 * (amp ^ 6) + 2.504486 * (amp ^ 5) - 15.35088 * (amp ^ 4) + 52.34528 * (amp ^ 3) - 120.4648 * (amp ^ 2) + 209.7638 * amp - 199.1525
                A_weight(i) = 10 ^ (A_weight_dB / 20)

            End If

        Next i
        Set_44100_Hz.Checked = False
        Set_22050_Hz.Checked = False
        Set_14700_Hz.Checked = False
        Set_8820_Hz.Checked = False
        Set_4009_Hz.Checked = True
        Set_2005_Hz.Checked = False
        Set_1002_Hz.Checked = False
        Set_501_Hz.Checked = False
        SamplingRateToolStripMenuItem.Text = "Sampling rate (4010 [Hz])"
        If trigger_switch = 1 Then
            ' With 2048 points at about 4009 Hz and measurement_period 1, one frame is about 511
            ' ms. CInt rounds before the factor 3 is applied, so trigger mode gives 1533 ms.
            Timer1.Interval = 3 * CInt(s_dt_R * FFTWaveSize * measurement_period * 1000)
        Else
            Timer1.Interval = CInt(s_dt_R * FFTWaveSize * measurement_period * 1000)
        End If
        measure_mode = 1
        Measure_Click(Measure, New System.EventArgs())
        stop_request = 1 'Request from this function to stop
    End Sub

    Private Sub Set_2005_Hz_Click(sender As Object, e As EventArgs) Handles Set_2005_Hz.Click
        ' With s_rate 44100, 44100 / 2000 = 22.05 truncates to 22, so s_rate_R is about 2004.5 Hz.
        Request_sumpling_ratio = 2000

        Dim f0, amp, A_weight_dB As Double
        Dim i As Long

        s_rate_R = s_rate / CLng(Int(s_rate / Request_sumpling_ratio))
        s_dt_R = 1 / s_rate_R

        f0 = s_rate_R / FFTWaveSize

        For i = 1 To FFTWaveSize / 2
            Freq_FFT(i) = (i - 1) * f0

            If i = 1 Then

                A_weight_dB = 0
                A_weight(i) = 1

            Else

                amp = Log10(Freq_FFT(i))
                A_weight_dB = -0.1708724 * (amp ^ 6) + 2.504486 * (amp ^ 5) - 15.35088 * (amp ^ 4) + 52.34528 * (amp ^ 3) - 120.4648 * (amp ^ 2) + 209.7638 * amp - 199.1525
                A_weight(i) = 10 ^ (A_weight_dB / 20)

            End If

        Next i
        Set_44100_Hz.Checked = False
        Set_22050_Hz.Checked = False
        Set_14700_Hz.Checked = False
        Set_8820_Hz.Checked = False
        Set_4009_Hz.Checked = False
        Set_2005_Hz.Checked = True
        Set_1002_Hz.Checked = False
        Set_501_Hz.Checked = False
        SamplingRateToolStripMenuItem.Text = "Sampling rate (2005 [Hz])"
        If trigger_switch = 1 Then
            Timer1.Interval = 3 * CInt(s_dt_R * FFTWaveSize * measurement_period * 1000)
        Else
            Timer1.Interval = CInt(s_dt_R * FFTWaveSize * measurement_period * 1000)
        End If

        measure_mode = 1
        Measure_Click(Measure, New System.EventArgs())
        stop_request = 1 'Request from this function to stop
    End Sub


    Private Sub Set_1002_Hz_Click(sender As Object, e As EventArgs) Handles Set_1002_Hz.Click
        ' With s_rate 44100, 44100 / 1000 = 44.1 truncates to 44, so s_rate_R is about 1002.3 Hz.
        Request_sumpling_ratio = 1000

        Dim f0, amp, A_weight_dB As Double
        Dim i As Long

        s_rate_R = s_rate / CLng(Int(s_rate / Request_sumpling_ratio))
        s_dt_R = 1 / s_rate_R

        f0 = s_rate_R / FFTWaveSize

        For i = 1 To FFTWaveSize / 2
            Freq_FFT(i) = (i - 1) * f0

            If i = 1 Then

                A_weight_dB = 0
                A_weight(i) = 1

            Else

                amp = Log10(Freq_FFT(i))
                A_weight_dB = -0.1708724 * (amp ^ 6) + 2.504486 * (amp ^ 5) - 15.35088 * (amp ^ 4) + 52.34528 * (amp ^ 3) - 120.4648 * (amp ^ 2) + 209.7638 * amp - 199.1525
                A_weight(i) = 10 ^ (A_weight_dB / 20)

            End If

        Next i
        Set_44100_Hz.Checked = False
        Set_22050_Hz.Checked = False
        Set_14700_Hz.Checked = False
        Set_8820_Hz.Checked = False
        Set_4009_Hz.Checked = False
        Set_2005_Hz.Checked = False
        Set_1002_Hz.Checked = True
        Set_501_Hz.Checked = False
        SamplingRateToolStripMenuItem.Text = "Sampling rate (1002 [Hz])"
        If trigger_switch = 1 Then
            Timer1.Interval = 3 * CInt(s_dt_R * FFTWaveSize * measurement_period * 1000)
        Else
            Timer1.Interval = CInt(s_dt_R * FFTWaveSize * measurement_period * 1000)
        End If
        measure_mode = 1
        Measure_Click(Measure, New System.EventArgs())
        stop_request = 1 'Request from this function to stop
    End Sub

    Private Sub Set_501_Hz_Click(sender As Object, e As EventArgs) Handles Set_501_Hz.Click
        ' With s_rate 44100, 44100 / 500 = 88.2 truncates to 88, so s_rate_R is about 501.1 Hz.
        Request_sumpling_ratio = 500

        Dim f0, amp, A_weight_dB As Double
        Dim i As Long

        s_rate_R = s_rate / CLng(Int(s_rate / Request_sumpling_ratio))
        s_dt_R = 1 / s_rate_R

        f0 = s_rate_R / FFTWaveSize

        For i = 1 To FFTWaveSize / 2
            Freq_FFT(i) = (i - 1) * f0

            If i = 1 Then

                A_weight_dB = 0
                A_weight(i) = 1

            Else

                amp = Log10(Freq_FFT(i))
                A_weight_dB = -0.1708724 * (amp ^ 6) + 2.504486 * (amp ^ 5) - 15.35088 * (amp ^ 4) + 52.34528 * (amp ^ 3) - 120.4648 * (amp ^ 2) + 209.7638 * amp - 199.1525
                A_weight(i) = 10 ^ (A_weight_dB / 20)

            End If

        Next i
        Set_44100_Hz.Checked = False
        Set_22050_Hz.Checked = False
        Set_14700_Hz.Checked = False
        Set_8820_Hz.Checked = False
        Set_4009_Hz.Checked = False
        Set_2005_Hz.Checked = False
        Set_1002_Hz.Checked = False
        Set_501_Hz.Checked = True
        SamplingRateToolStripMenuItem.Text = "Sampling rate (501 [Hz])"
        If trigger_switch = 1 Then
            ' At this lowest rate, one 2048-point frame lasts about 4.09 s. With
            ' measurement_period 1 the timer fires about every 4087 ms, or 12261 ms in trigger
            ' mode.
            Timer1.Interval = 3 * CInt(s_dt_R * FFTWaveSize * measurement_period * 1000)
        Else
            Timer1.Interval = CInt(s_dt_R * FFTWaveSize * measurement_period * 1000)
        End If
        measure_mode = 1
        Measure_Click(Measure, New System.EventArgs())
        stop_request = 1 'Request from this function to stop
    End Sub

    Private Sub Fileout_Click_Click(sender As Object, e As EventArgs) Handles Fileout_Click.Click
        ' Passes 1 as pr's first argument, where the print routines below pass 0.
        pr(1, "Fileout")
    End Sub


    Public Sub print_FFTdata(a1 As Object)

        ' Writes a line of the two overall values, then a column header with a1 appended as its
        ' last field; rows follow for bins 1 to FFTWaveSize / 2.
        pr(0, "Overall_FFT(1)", Overall_FFT(1), "Overall_FFT(2)", Overall_FFT(2))

        pr(0, "i", "Freq [Hz]", "Re ch1", "Im ch1", "Abs ch1 [EU]", "Ang ch1 [deg]", "Re ch2", "Im ch2", "Abs ch2 [EU]", "Ang ch2 [deg]", a1)

        Dim i As Integer
        For i = 1 To FFTWaveSize / 2
            pr(0, i, Freq_FFT(i), Re_FFT(i, 1), Im_FFT(i, 1), Abs_FFT(i, 1), Ang_FFT(i, 1), Re_FFT(i, 2), Im_FFT(i, 2), Abs_FFT(i, 2), Ang_FFT(i, 2))
        Next i
        ' A single-space row closes the table; print_SI_data does not add one.
        pr(0, " ")
    End Sub

    Public Sub print_SI_data(a1 As Object)

        ' Same layout as print_FFTdata with theta and SI_overall added as the last two columns,
        ' but with no overall line before it and no closing row.
        pr(0, "i", "Freq [Hz]", "Re ch1", "Im ch1", "Abs ch1 [EU]", "Ang ch1 [deg]", "Re ch2", "Im ch2", "Abs ch2 [EU]", "Ang ch2 [deg]", "theta", "SI_overall", a1)

        Dim i As Integer
        For i = 1 To FFTWaveSize / 2
            ' theta and SI_overall are single values, so every row repeats them.
            pr(0, i, Freq_FFT(i), Re_FFT(i, 1), Im_FFT(i, 1), Abs_FFT(i, 1), Ang_FFT(i, 1), Re_FFT(i, 2), Im_FFT(i, 2), Abs_FFT(i, 2), Ang_FFT(i, 2), theta, SI_overall)
        Next i

    End Sub


    Private Sub ChangeIndicatorScale_Click(sender As Object, e As EventArgs) Handles ChangeIndicatorScale.Click
        Dim s, w As String

        ' The current scale is offered as the default, so accepting the box unchanged writes back
        ' the same value.
        w = indicator_scale
        s = InputBox("New value of indicator maximun", "Change indicator scale", w)

        ' InputBox returns an empty string on Cancel, so Cancel and any non-numeric entry leave
        ' the scale and its backup as they were.
        If s = "" OrElse Not IsNumeric(s) Then

            Exit Sub

        Else

            indicator_scale = s
            ' The backup is updated along with the live value, so both hold the new scale.
            indicator_scale_BK = indicator_scale ' updating backup value
            ChangeIndicatorScale.Text = "Change indicator scale " & indicator_scale & " [-]"

        End If
    End Sub


    ''' <summary>
    ''' isw 1 draws the spectrum, and isw 2 only writes a notice into PictureBox2 and PictureBox3.
    ''' ave_staus 1 adds the averaging count and 3 adds a finished note; other values add neither.
    ''' </summary>
    Public Sub Display_freq_Log(isw As Integer, ave_staus As Integer)

        'Log scale display
        If (isw <> 1) And (isw <> 2) Then
            ' An isw other than 1 or 2 shows an error and calls the exit menu handler.
            MsgBox("Unexpected isw, isw = " & isw, MsgBoxStyle.Critical, "Error at Display_freq_Log")
            ExitToolStripMenuItem_Click(ExitToolStripMenuItem, New System.EventArgs())
        End If

        ' All drawing goes to off-screen bitmaps, and each one replaces its picture box image in
        ' one step after the old image is disposed.
        Dim bmp2 As New Bitmap(PictureBox2.Width, PictureBox2.Height)
        Dim bmp3 As New Bitmap(PictureBox3.Width, PictureBox3.Height)
        Dim bmp4 As New Bitmap(PictureBox4.Width, PictureBox4.Height)
        Dim grp2 As Graphics = Graphics.FromImage(bmp2)
        Dim grp3 As Graphics = Graphics.FromImage(bmp3)
        Dim grp4 As Graphics = Graphics.FromImage(bmp4)
        ' Each point array holds exactly FFTWaveSize / 2 points, indices 0 to FFTWaveSize / 2 - 1,
        ' one per plotted bin, and the same array is reused for channel 2.
        Dim freq_Pts(FFTWaveSize / 2 - 1) As System.Drawing.Point
        Dim ang_Pts(FFTWaveSize / 2 - 1) As System.Drawing.Point
        ' The 21 points are a start at the origin plus ten back-and-forth pairs for the peak bar.
        Dim max_bar(20) As System.Drawing.Point
        Dim max_val, min_val As Double
        Dim Log_scale_max_val, Log_scale_range, Log_scale_min_val As Double
        Dim count_Pts As Long

        ' On this path PictureBox4 keeps its previous image.
        If (isw = 2) Then
            grp2.Clear(myCol12)
            grp3.Clear(myCol12)
            myBrush.Color = myCol2
            grp2.DrawString("FFT skipped Log scale.", Font, myBrush, 1, 10)
            grp3.DrawString("FFT skipped Log scale.", Font, myBrush, 1, 10)
            If PictureBox2.Image IsNot Nothing Then PictureBox2.Image.Dispose()
            PictureBox2.Image = bmp2
            If PictureBox3.Image IsNot Nothing Then PictureBox3.Image.Dispose()
            PictureBox3.Image = bmp3
            grp2.Dispose() : grp3.Dispose() : grp4.Dispose()
            Exit Sub
        End If


        ' Peaks start at bin 1 and are replaced only by strictly larger values, so on a tie the
        ' lowest-frequency bin wins. max_FFT and max_FFT_freq are form fields, so they keep these
        ' results after the call.
        max_FFT(1) = Abs_FFT(1, 1)
        max_FFT(2) = Abs_FFT(1, 2)
        max_FFT_freq(1) = Freq_FFT(1)
        max_FFT_freq(2) = Freq_FFT(1)

        min_val = Abs_FFT(1, 1)

        Dim search_i As Long
        For search_i = 1 To FFTWaveSize / 2
            If max_FFT(1) < Abs_FFT(search_i, 1) Then
                max_FFT(1) = Abs_FFT(search_i, 1)
                max_FFT_freq(1) = Freq_FFT(search_i)
            End If

            If max_FFT(2) < Abs_FFT(search_i, 2) Then
                max_FFT(2) = Abs_FFT(search_i, 2)
                max_FFT_freq(2) = Freq_FFT(search_i)
            End If

            ' min_val is a single floor over both channels, so both curves share one dB scale.
            If min_val > Abs_FFT(search_i, 1) Then min_val = Abs_FFT(search_i, 1)
            If min_val > Abs_FFT(search_i, 2) Then min_val = Abs_FFT(search_i, 2)

        Next search_i


        ' The larger channel peak sets the top of the shared scale and the length of the SI bar.
        If max_FFT(1) > max_FFT(2) Then
            max_val = max_FFT(1)
        Else
            max_val = max_FFT(2)
        End If

        If (max_val < zero) Then
            grp2.Clear(myCol12)
            grp3.Clear(myCol12)
            myBrush.Color = myCol2
            grp2.DrawString("Max value is zero, FFT skipped Log scale.", Font, myBrush, 1, 10)
            grp3.DrawString("Max value is zero, FFT skipped Log scale.", Font, myBrush, 1, 10)
            If PictureBox2.Image IsNot Nothing Then PictureBox2.Image.Dispose()
            PictureBox2.Image = bmp2
            If PictureBox3.Image IsNot Nothing Then PictureBox3.Image.Dispose()
            PictureBox3.Image = bmp3
            grp2.Dispose() : grp3.Dispose() : grp4.Dispose()
            Exit Sub
        End If

        ' The dB bounds used below come from set_log_scale_val, given the linear peak and floor.
        Call set_log_scale_val(max_val, min_val, Log_scale_max_val, Log_scale_min_val)

        Log_scale_range = Log_scale_max_val - Log_scale_min_val
        Label3.Text = Format(Log_scale_max_val, "0") & " [dB]"
        Label4.Text = Format(Log_scale_min_val, "0") & " [dB]"


        ' This is the frequency at the right edge of the plot. At 22050 Hz with 2048 points and a
        ' WaveSize of 2048, it is 22050 / 2048 * 2047, about 22039 Hz.
        Label8.Text = Format(s_rate_R / FFTWaveSize * (WaveSize - 1), "0") & " [Hz]"
        Label15.Text = Label8.Text

        grp2.Clear(myCol12)

        Dim i_max_amp As Integer
        Dim y, x As Long

        ' print max values of ch1 and ch2
        i_max_amp = 1
        myBrush.Color = myCol7
        y = 1
        ' Each peak label is placed at the peak's share of the full-scale frequency plus 2 px. It
        ' is held at least 160 px from the right edge so the text fits, and channel 2 goes one 10
        ' px row lower.
        x = CInt(p2_Lx * max_FFT_freq(i_max_amp) / (s_rate_R / FFTWaveSize * (WaveSize - 1))) + 2
        If x > p2_Lx - 160 Then x = p2_Lx - 160
        grp2.DrawString(Format(max_FFT_freq(i_max_amp), "0") & " [Hz]   OA" & i_max_amp & " " & Format(20 * Log10(Overall_FFT(i_max_amp)), "0") & " [dB]", Font, myBrush, x, y)

        i_max_amp = 2
        myBrush.Color = myCol9
        y = y + 10
        x = CInt(p2_Lx * max_FFT_freq(i_max_amp) / (s_rate_R / FFTWaveSize * (WaveSize - 1))) + 2
        If x > p2_Lx - 160 Then x = p2_Lx - 160
        grp2.DrawString(Format(max_FFT_freq(i_max_amp), "0") & " [Hz]   OA" & i_max_amp & " " & Format(20 * Log10(Overall_FFT(i_max_amp)), "0") & " [dB]", Font, myBrush, x, y)

        Dim i, sc_x, sc_y As Long
        Dim sc_dy As Double

        '' Absolute value, ch 1 
        myPen.Color = myCol7

        sc_dy = p2_Ly


        ' CH 1
        i = 1 ' first point
        count_Pts = 0
        ' Bin i sits at i * p2_Lx / WaveSize px; for example, bin 100 with a WaveSize of 2048 on
        ' an 800 px plot lands at x 39.
        sc_x = CLng(i * p2_Lx / WaveSize)
        ' Log_scale_min_val maps to the bottom (p2_Ly + 1) and Log_scale_max_val to the top (1).
        ' With min -20 dB, range 60 and a bin at 10 dB, the point sits at mid-height. A bin
        ' under zero (1e-11) is drawn at -220 dB, below the bottom.
        sc_y = p2_Ly - CLng(sc_dy * (20 * Log10(Math.Max(Abs_FFT(i, 1), zero)) - Log_scale_min_val) / Log_scale_range) + 1
        freq_Pts(count_Pts).X = sc_x
        freq_Pts(count_Pts).Y = sc_y

        For i = 2 To FFTWaveSize / 2
            sc_x = CLng(i * p2_Lx / WaveSize)
            sc_y = p2_Ly - CLng(sc_dy * (20 * Log10(Math.Max(Abs_FFT(i, 1), zero)) - Log_scale_min_val) / Log_scale_range) + 1
            count_Pts = count_Pts + 1
            freq_Pts(count_Pts).X = sc_x
            freq_Pts(count_Pts).Y = sc_y
        Next i
        ' DrawLines joins every entry of the array, which is why the array is sized to exactly the
        ' number of bins filled.
        grp2.DrawLines(myPen, freq_Pts)

        ' CH 2
        myPen.Color = myCol9
        i = 1 ' first point
        count_Pts = 0
        sc_x = CLng(i * p2_Lx / WaveSize)
        sc_y = p2_Ly - CLng(sc_dy * (20 * Log10(Math.Max(Abs_FFT(i, 2), zero)) - Log_scale_min_val) / Log_scale_range) + 1
        freq_Pts(count_Pts).X = sc_x
        freq_Pts(count_Pts).Y = sc_y

        For i = 2 To FFTWaveSize / 2
            sc_x = CLng(i * p2_Lx / WaveSize)
            sc_y = p2_Ly - CLng(sc_dy * (20 * Log10(Math.Max(Abs_FFT(i, 2), zero)) - Log_scale_min_val) / Log_scale_range) + 1
            count_Pts = count_Pts + 1
            freq_Pts(count_Pts).X = sc_x
            freq_Pts(count_Pts).Y = sc_y
        Next i
        grp2.DrawLines(myPen, freq_Pts)

        grp3.Clear(myCol12)

        ' The status text goes on both plots, below the two peak labels on the magnitude plot and
        ' at the top of the phase plot.
        If ave_staus = 1 Then
            myBrush.Color = myCol2
            grp2.DrawString("Averaging " & averaging_count, Font, myBrush, 1, 21)
            grp3.DrawString("Averaging " & averaging_count, Font, myBrush, 1, 1)
        ElseIf ave_staus = 3 Then
            myBrush.Color = myCol2
            grp2.DrawString("Averaging finished.", Font, myBrush, 1, 21)
            grp3.DrawString("Averaging finished.", Font, myBrush, 1, 1)

        End If

        If PictureBox2.Image IsNot Nothing Then PictureBox2.Image.Dispose()
        PictureBox2.Image = bmp2


        '' angle, ch 1
        myPen.Color = myCol7

        ' 0 degrees is the vertical middle and each degree moves h / 200 px, after rounding the
        ' angle to whole degrees. With p3_Ly 200, h is 100, so +180 degrees draws at y 10 and -180
        ' at y 190, leaving a margin at top and bottom.
        Dim h As Long = CLng(p3_Ly / 2)

        ' CH 1
        i = 1 ' first point
        count_Pts = 0
        sc_x = CLng(i * p2_Lx / WaveSize)
        sc_y = h - (h * CLng(Ang_FFT(i, 1))) / 200
        ang_Pts(count_Pts).X = sc_x
        ang_Pts(count_Pts).Y = sc_y

        For i = 2 To FFTWaveSize / 2
            sc_x = CLng(i * p2_Lx / WaveSize)
            sc_y = h - (h * CLng(Ang_FFT(i, 1))) / 200
            count_Pts = count_Pts + 1
            ang_Pts(count_Pts).X = sc_x
            ang_Pts(count_Pts).Y = sc_y
        Next i
        grp3.DrawLines(myPen, ang_Pts)

        myPen.Color = myCol9
        ' CH 2

        i = 1 ' first point
        count_Pts = 0
        sc_x = CLng(i * p2_Lx / WaveSize)
        sc_y = h - (h * CLng(Ang_FFT(i, 2))) / 200
        ang_Pts(count_Pts).X = sc_x
        ang_Pts(count_Pts).Y = sc_y
        For i = 2 To FFTWaveSize / 2
            sc_x = CLng(i * p2_Lx / WaveSize)
            sc_y = h - (h * CLng(Ang_FFT(i, 2))) / 200
            count_Pts = count_Pts + 1
            ang_Pts(count_Pts).X = sc_x
            ang_Pts(count_Pts).Y = sc_y
        Next i
        grp3.DrawLines(myPen, ang_Pts)
        If PictureBox3.Image IsNot Nothing Then PictureBox3.Image.Dispose()
        PictureBox3.Image = bmp3

        ' Draw SI indicator ----
        grp4.Clear(myCol12)

        myPen.Color = myCol11 ' set SI indicator color

        ' The bar length is linear in the larger peak, not in dB. A peak of half indicator_scale
        ' fills half of p4_Lx, and anything at or above indicator_scale is clamped to full width.
        sc_x = CLng(max_val * p4_Lx / indicator_scale) ' maximun sound intensity draw on each fft

        If sc_x > p4_Lx Then
            sc_x = p4_Lx
        End If

        'Draw bars
        Dim dd As Long
        count_Pts = 0
        max_bar(count_Pts).X = 0
        max_bar(count_Pts).Y = 0
        ' Ten horizontal strokes, out to sc_x and back on rows 0 to 9, make a solid bar 10 px high
        ' from a single DrawLines call.
        For dd = 1 To 10  ' draw bars
            count_Pts = count_Pts + 1
            max_bar(count_Pts).X = sc_x
            max_bar(count_Pts).Y = dd - 1
            count_Pts = count_Pts + 1
            max_bar(count_Pts).X = 0
            max_bar(count_Pts).Y = dd - 1
        Next dd

        grp4.DrawLines(myPen, max_bar)
        If PictureBox4.Image IsNot Nothing Then PictureBox4.Image.Dispose()
        PictureBox4.Image = bmp4
        ' The bitmaps now belong to the picture boxes, so only the Graphics objects are disposed
        ' here.
        grp2.Dispose() : grp3.Dispose() : grp4.Dispose()
    End Sub

    Private Sub LogScale_Click(sender As Object, e As EventArgs) Handles LogScale.Click

        ' Log_sw alternates between 1 and 2, and the menu text alternates with it; any other value
        ' is treated as fatal and the exit menu handler is called.
        If Log_sw = 1 Then
            Log_sw = 2
            LogScale.Text = "Linear scale"
        ElseIf Log_sw = 2 Then
            Log_sw = 1
            LogScale.Text = "Log scale"
        Else
            MsgBox("Unexpected Log_sw, Log_sw = " & Log_sw, MsgBoxStyle.Critical, "LogScale_Click")
            ExitToolStripMenuItem_Click(ExitToolStripMenuItem, New System.EventArgs())

        End If
    End Sub

End Class
