' Renders sound-intensity and two-channel transfer-function results into three picture boxes,
' writes the intensity spectrum to a table, and runs one timer step of transfer-function
' measurement with optional averaging. The routines share form-level arrays indexed by FFT bin
' from 1 to FFTWaveSize / 2. Column 1 of Abs_FFT and Ang_FFT is overwritten with results, while
' column 2 of Abs_FFT keeps channel 2's magnitude. The transfer-function path runs in a fixed
' order: FFT2048 for channel 1 and then channel 2, then cal_Tranfer_function, then a display
' routine chosen by Log_sw. The display routines here build fresh bitmaps, dispose each image they
' replace and release their Graphics objects at the end.
Imports System.Drawing.Drawing2D
Imports System.Math

Partial Public Class Form1
    Inherits System.Windows.Forms.Form


    '  averaging_status = 2   平均化開始ボタンを押して、タイマー１の次の実行を待っている。 averaging_status = 3　起動中だけど開始ボタンを押した後、シーケンス更新中


    Sub Display_Sound_intensity(ByVal isw As Integer, ByVal ave_staus As Integer)
        ' Draws three things: the momentary sound-intensity spectrum in PictureBox2, a 20-bar
        ' history of cos_theta in PictureBox3 and a horizontal cos_theta needle in PictureBox4.
        ' With isw = 1 it draws from the signed values in Abs_FFT column 1; isw = 2 only writes a
        ' skipped notice. An ave_staus of 1 or 3 adds an averaging caption, and other values add
        ' none.
        Dim myImage2 As Bitmap = New Bitmap(PictureBox2.Width, PictureBox2.Height)
        Dim g2 As Graphics = Graphics.FromImage(myImage2)

        Dim myImage3 As Bitmap = New Bitmap(PictureBox3.Width, PictureBox3.Height)
        Dim g3 As Graphics = Graphics.FromImage(myImage3)

        Dim myImage4 As Bitmap = New Bitmap(PictureBox4.Width, PictureBox4.Height)
        Dim g4 As Graphics = Graphics.FromImage(myImage4)

        Dim myPoint_i(20) As Point

        Dim Momentary_SI As Double
        Dim max_X As Double
        Dim min_X As Double
        Dim max_j As Long
        Dim min_j As Long
        Dim max_freq As Double
        Dim array_i As Long
        Dim j As Long
        Dim X1 As Long
        Dim Y1 As Long
        Dim X2 As Long
        Dim Y2 As Long
        Dim label_str As String
        Dim y_scale As Double
        Dim plus_or_minus As Integer
        Dim max_Y As Double
        Dim min_Y As Double
        Dim delta_y As Double
        Dim zeroline As Integer
        Dim half_height As Double
        Dim zeroline3 As Long
        Dim bar_width As Long
        Dim center_x As Long

            ' Only 1 and 2 are valid for isw; any other value reports an error and calls the Exit
            ' menu handler.
            If (isw <> 1) And (isw <> 2) Then
                MsgBox("Unexpected isw, isw = " & CStr(isw), vbCritical, "Error at Display_Sound_intensity")
                ExitToolStripMenuItem_Click(ExitToolStripMenuItem, New System.EventArgs())
            End If


            If isw = 2 Then
                g2.Clear(myCol12)
                g3.Clear(myCol12)
                myBrush.Color = myCol2
                g2.DrawString("Sound intensity skipped.", Me.Font, myBrush, 1, 10)
                g3.DrawString("Sound intensity skipped.", Me.Font, myBrush, 1, 10)
                If PictureBox2.Image IsNot Nothing Then PictureBox2.Image.Dispose()
                PictureBox2.Image = myImage2
                If PictureBox3.Image IsNot Nothing Then PictureBox3.Image.Dispose()
                PictureBox3.Image = myImage3
            Else
                j = 2
                ' The peak search starts at bin 2, so bin 1 never sets the peak. Both the largest
                ' and the smallest signed value are tracked with their bins.
                max_X = Abs_FFT(j, 1)
                max_j = j
                min_X = Abs_FFT(j, 1)
                min_j = j
                For j = 3 To FFTWaveSize / 2
                    If max_X < Abs_FFT(j, 1) Then
                        max_X = Abs_FFT(j, 1)
                        max_j = j
                    End If
                    If min_X > Abs_FFT(j, 1) Then
                        min_X = Abs_FFT(j, 1)
                        min_j = j
                    End If
                Next j
                ' The extreme with the larger magnitude wins, and a tie goes to the minimum.
                ' Example: max 0.3 and min -0.8 give Momentary_SI = -0.8 at the minimum's
                ' frequency and plus_or_minus = -1.
                If Abs(max_X) > Abs(min_X) Then
                    max_freq = Freq_FFT(max_j)
                    Momentary_SI = max_X
                Else
                    max_freq = Freq_FFT(min_j)
                    Momentary_SI = min_X
                End If
                ' Zero counts as negative here, so a flat spectrum puts the peak label at the
                ' bottom.
                If Momentary_SI > 0 Then
                    plus_or_minus = 1
                Else
                    plus_or_minus = -1
                End If
                ' The scale is built from plus and minus |Momentary_SI|, so the axis range is
                ' chosen around zero. delta_y is then used below to map values to pixels.
                max_X = Abs(Momentary_SI)
                min_X = -1 * Abs(Momentary_SI)
                Call set_linear_scale_val(max_X, min_X, max_Y, min_Y)   ' calculate max_y and min_y
                delta_y = max_Y - min_Y
                Label3.Text = Format(max_Y, "0.00") + " [EU]"
                Label4.Text = Format(min_Y, "0.00") + " [EU]"
                ' Label8 shows the frequency at the right edge of the plot: the bin spacing
                ' s_rate_R / FFTWaveSize times WaveSize - 1.
                Label8.Text = Format(s_rate_R / FFTWaveSize * (WaveSize - 1), "0") + " [Hz]"
                ' Values down to -zero are shown with a plus sign, so tiny negative values near
                ' zero read as positive.
                If SI_overall > -zero Then
                    Label14.Text = "SI +" + Format(Abs(SI_overall), "0.000") + " [EU]"
                Else
                    Label14.Text = "SI -" + Format(Abs(SI_overall), "0.000") + " [EU]"
                End If

                g2.Clear(myCol12)
                If ave_staus = 1 Then
                    myBrush.Color = myCol2
                    g2.DrawString("Averaging " + CStr(averaging_count), Me.Font, myBrush, 1, 12)
                ElseIf ave_staus = 3 Then
                    myBrush.Color = myCol2
                    g2.DrawString("Averaging finished.", Me.Font, myBrush, 1, 12)
                End If
                myBrush.Color = myCol7
                label_str = Format(max_freq, "0") + " [Hz]" + "   SI(OA) = " + Format(SI_overall, "0.000") + " [EU]"
                ' The label is placed at the peak's share of the full frequency span plus 10 px,
                ' then held at least 75 px from the right edge. Example: a span of 10000 Hz, a
                ' peak at 2500 Hz and p2_Lx 400 give 100 + 10 = 110.
                X2 = CInt(p2_Lx * max_freq / (s_rate_R / FFTWaveSize * (WaveSize - 1))) + 10
                If X2 > p2_Lx - 75 Then
                    X2 = p2_Lx - 75
                End If
                ' A negative peak puts the label at the bottom edge and a positive one at the top,
                ' on the side where the curve peaks.
                If plus_or_minus = -1 Then
                    Y2 = p2_Ly - 12
                Else
                    Y2 = 1
                End If
                g2.DrawString(label_str, Me.Font, myBrush, X2, Y2)

                y_scale = p2_Ly
                zeroline = p2_Ly / 2
                j = 1
                X2 = j * p2_Lx / WaveSize
                ' Y maps min_Y to the bottom row p2_Ly and max_Y to row 0; bin j sits at j /
                ' WaveSize of the width.
                Y2 = p2_Ly - CLng(y_scale * (Abs_FFT(j, 1) - min_Y) / delta_y)
                For j = 2 To FFTWaveSize / 2
                    X1 = X2
                    Y1 = Y2
                    X2 = j * p2_Lx / WaveSize
                    Y2 = p2_Ly - CLng(y_scale * (Abs_FFT(j, 1) - min_Y) / delta_y)
                    ' Each segment takes the colour of its right-hand bin: myCol11 for values
                    ' above -zero, myCol10 otherwise.
                    If Abs_FFT(j, 1) > -zero Then
                        myPen.Color = myCol11
                    Else
                        myPen.Color = myCol10
                    End If
                    g2.DrawLine(myPen, X1, Y1, X2, Y2)
                Next j
                myPen.Color = myCol15
                g2.DrawLine(myPen, 0, zeroline, p2_Lx, zeroline)
                If PictureBox2.Image IsNot Nothing Then PictureBox2.Image.Dispose()
                PictureBox2.Image = myImage2

                g3.Clear(myCol12)
                ' Each of the 20 bars grows up from mid-height when cos_theta_history is at least
                ' 0 and down from it when negative, with its height scaled by indicator_scale.
                ' Example: half_height 50, value 0.5 and indicator_scale 1 give a bar from y = 25
                ' with height 25; -0.5 gives y = 50 with height 25.
                half_height = p3_Ly / 2
                zeroline3 = p3_Ly / 2
                bar_width = p3_Lx / 20
                For j = 1 To 20
                    X1 = (j - 1) * bar_width
                    X2 = bar_width
                    If cos_theta_history(j) >= 0 Then
                        myBrush.Color = myCol11
                        Y1 = half_height - half_height * cos_theta_history(j) / indicator_scale
                        Y2 = half_height * cos_theta_history(j) / indicator_scale
                    Else
                        myBrush.Color = myCol10
                        Y1 = zeroline3
                        Y2 = half_height * Abs(cos_theta_history(j)) / indicator_scale
                    End If
                    g3.FillRectangle(myBrush, X1, Y1, X2, Y2)
                Next j
                myPen.Color = myCol15
                g3.DrawLine(myPen, 0, zeroline3, p3_Lx, zeroline3)
                If PictureBox3.Image IsNot Nothing Then PictureBox3.Image.Dispose()
                PictureBox3.Image = myImage3

                g4.Clear(myCol12)
                If cos_theta >= 0 Then
                    myPen.Color = myCol11
                Else
                    myPen.Color = myCol10
                End If
                center_x = p4_Lx / 2
                ' The needle runs from the centre to X2, going left for negative cos_theta and
                ' right for positive. Example: p4_Lx 200, cos_theta 0.5 and indicator_scale 1 give
                ' X2 = 150.
                X2 = center_x + CLng(cos_theta * center_x / indicator_scale)
                ' The polyline zigzags between the centre and X2 on rows 0 to 9 so it reads as a
                ' bar 10 px tall. It fills all 21 points of myPoint_i: index 0 plus 10 pairs.
                array_i = 0
                myPoint_i(array_i).X = center_x
                myPoint_i(array_i).Y = 0
                For j = 1 To 10
                    array_i = array_i + 1
                    myPoint_i(array_i).X = X2
                    myPoint_i(array_i).Y = j - 1
                    array_i = array_i + 1
                    myPoint_i(array_i).X = center_x
                    myPoint_i(array_i).Y = j - 1
                Next j
                g4.DrawLines(myPen, myPoint_i)
                If PictureBox4.Image IsNot Nothing Then PictureBox4.Image.Dispose()
                PictureBox4.Image = myImage4
            End If
        ' Only the Graphics objects are released here; the bitmaps assigned above stay in use by
        ' their picture boxes.
        g2.Dispose() : g3.Dispose() : g4.Dispose()
    End Sub

    ''' <summary>
    ''' Writes a table of sound-intensity results through pr: a header row, then one row per bin
    ''' from 1 to FFTWaveSize / 2 with frequency, Abs_FFT, Ang_FFT and SI_costh. The rows for bins 1
    ''' to 8 also carry one summary label and value each in their first two columns, and later rows
    ''' leave those columns empty. The first four calls pass 1 as pr's first argument and the rest
    ''' pass 0. A final pr(0, "Fileout") follows the rows.
    ''' </summary>
    Private Sub Fileout_Sound_Intensity_Data_Click(sender As Object, e As EventArgs) Handles Fileout_Sound_Intensity_Data.Click
        Dim i As Long
        i = 1
        pr(1, "Re-sampling rate [Hz]", s_rate_R, "i", "Frequency [Hz]", "sound intensity [EU]", "theta [deg]", "costh")
        pr(1, "Re-sampling delta-T [s]", s_dt_R, i, Freq_FFT(i), Abs_FFT(i, 1), Ang_FFT(i, 1), SI_costh(i))
        i = 2
        pr(1, "Window", window_str, i, Freq_FFT(i), Abs_FFT(i, 1), Ang_FFT(i, 1), SI_costh(i))
        i = 3
        pr(1, "SI overall", SI_overall, i, Freq_FFT(i), Abs_FFT(i, 1), Ang_FFT(i, 1), SI_costh(i))

        i = 4
        pr(0, "Frequency of max SI", max_FFT_freq(1), i, Freq_FFT(i), Abs_FFT(i, 1), Ang_FFT(i, 1), SI_costh(i))
        i = 5
        pr(0, "Max SI", max_FFT(1), i, Freq_FFT(i), Abs_FFT(i, 1), Ang_FFT(i, 1), SI_costh(i))
        i = 6
        pr(0, "cos(theta)", cos_theta, i, Freq_FFT(i), Abs_FFT(i, 1), Ang_FFT(i, 1), SI_costh(i))

        i = 7
        pr(0, "A weight ch1", A_weigh_str(1), i, Freq_FFT(i), Abs_FFT(i, 1), Ang_FFT(i, 1), SI_costh(i))
        i = 8
        pr(0, "A weight ch2", A_weigh_str(2), i, Freq_FFT(i), Abs_FFT(i, 1), Ang_FFT(i, 1), SI_costh(i))

        For i = 9 To FFTWaveSize / 2
            pr(0, "", "", i, Freq_FFT(i), Abs_FFT(i, 1), Ang_FFT(i, 1), SI_costh(i))
        Next i
        pr(0, "Fileout")
    End Sub

    ''' <summary>
    ''' Runs one timer step of transfer-function measurement starting at trigger_point. A full frame
    ''' needs more than FFTWaveSize samples after the trigger; with fewer, only the skipped notice
    ''' is drawn. averaging_finished returns 1 only on the step that completes averaging.
    ''' </summary>
    Sub Timer1_transfer_function(ByVal trigger_point As Long, ByRef averaging_finished As Integer)
        Dim j As Long
        Dim ave_count As Double
        averaging_finished = 0

        If n_of_data_R - trigger_point > FFTWaveSize Then
            ' Status 2 measures and shows a single frame without accumulating anything.
            If averaging_status = 2 Then  '平均化開始ボタンを押して、タイマー１の次の実行
                FFT2048(trigger_point, 1)
                FFT2048(trigger_point, 2)
                cal_Tranfer_function()
                If Log_sw = 1 Then
                    Display_Tranfer_function(1, averaging_status)
                ElseIf Log_sw = 2 Then
                    Display_Tranfer_function_Log(1, averaging_status)
                Else
                    MsgBox("Unexpected Log_sw, Log_sw = " & CStr(Log_sw), vbCritical, "Error at Timer1_Sound_intensity")
                    ExitToolStripMenuItem_Click(ExitToolStripMenuItem, New System.EventArgs())
                End If

            ElseIf averaging_status = 1 Then '平均化中 
                ' The count is raised before the comparison. If it starts at 0, ave_count equals the
                ' number of frames summed so far, and the first pass divides by 1.
                averaging_count = averaging_count + 1
                ' Frames before the last one add their magnitude ratio and their transfer real and
                ' imaginary parts to running sums, then show the mean so far. The sums must be
                ' zero when averaging starts, or older frames leak into the mean. Example:
                ' averaging_n = 4 gives counts 1, 2 and 3 here and count 4 in the final branch. A
                ' count above averaging_n matches neither branch, and that frame is ignored.
                If averaging_count < averaging_n Then
                    FFT2048(trigger_point, 1)
                    FFT2048(trigger_point, 2)
                    cal_Tranfer_function()
                    For j = 1 To FFTWaveSize / 2
                        Abs_FFT_ave(j, 1) = Abs_FFT_ave(j, 1) + Abs_FFT(j, 1)
                        Tra_Re_sum(j) = Tra_Re_sum(j) + Tra_Re(j)
                        Tra_Im_sum(j) = Tra_Im_sum(j) + Tra_Im(j)
                    Next j
                    ave_count = averaging_count
                    For j = 1 To FFTWaveSize / 2
                        Abs_FFT(j, 1) = Abs_FFT_ave(j, 1) / ave_count
                        Tra_Re(j) = Tra_Re_sum(j) / ave_count
                        Tra_Im(j) = Tra_Im_sum(j) / ave_count
                        ' The phase is rebuilt from the averaged real and imaginary parts instead
                        ' of averaging angles, so angles on either side of the wrap point do not
                        ' mix into a false mean.
                        Ang_FFT(j, 1) = ang_comp(Tra_Re(j), Tra_Im(j))
                    Next j
                    ' TF_overall itself stays the current frame's value until the final branch
                    ' divides the sum.
                    TF_overall_sum = TF_overall_sum + TF_overall
                    If Log_sw = 1 Then
                        Display_Tranfer_function(1, averaging_status)
                    ElseIf Log_sw = 2 Then
                        Display_Tranfer_function_Log(1, averaging_status)
                    Else
                        MsgBox("Unexpected Log_sw, Log_sw = " & CStr(Log_sw), vbCritical, "Error at Timer1_Sound_intensity")
                        ExitToolStripMenuItem_Click(ExitToolStripMenuItem, New System.EventArgs())
                    End If
                ElseIf averaging_count = averaging_n Then
                    FFT2048(trigger_point, 1)
                    FFT2048(trigger_point, 2)
                    cal_Tranfer_function()
                    For j = 1 To FFTWaveSize / 2
                        Abs_FFT_ave(j, 1) = Abs_FFT_ave(j, 1) + Abs_FFT(j, 1)
                        Tra_Re_sum(j) = Tra_Re_sum(j) + Tra_Re(j)
                        Tra_Im_sum(j) = Tra_Im_sum(j) + Tra_Im(j)
                    Next j
                    ave_count = averaging_count
                    For j = 1 To FFTWaveSize / 2
                        Abs_FFT(j, 1) = Abs_FFT_ave(j, 1) / ave_count
                        Tra_Re(j) = Tra_Re_sum(j) / ave_count
                        Tra_Im(j) = Tra_Im_sum(j) / ave_count
                        Ang_FFT(j, 1) = ang_comp(Tra_Re(j), Tra_Im(j))
                    Next j
                    TF_overall_sum = TF_overall_sum + TF_overall
                    ' Only the last frame turns the summed TF_overall into a mean.
                    TF_overall = TF_overall_sum / ave_count
                    ' Status 3 is set before Measure_Click and the display call, so the plot shows
                    ' the finished caption. It is then reset to 2 before Averaging_Click runs.
                    averaging_status = 3
                    Call Measure_Click(Measure, New System.EventArgs())
                    If Log_sw = 1 Then
                        Display_Tranfer_function(1, averaging_status)
                    ElseIf Log_sw = 2 Then
                        Display_Tranfer_function_Log(1, averaging_status)
                    Else
                        MsgBox("Unexpected Log_sw, Log_sw = " & CStr(Log_sw), vbCritical, "Error at Timer1_Sound_intensity")
                        ExitToolStripMenuItem_Click(ExitToolStripMenuItem, New System.EventArgs())
                    End If
                    averaging_status = 2
                    Call Averaging_Click(Averaging, New System.EventArgs())
                    averaging_finished = 1
                End If

            Else
                ' Any status other than 1 or 2 reports an error and calls the Exit menu handler.
                MsgBox("Unexpected averaging_status, averaging_status = " & CStr(averaging_status), vbCritical, "Error at Timer1_Sound_intensity")
                ExitToolStripMenuItem_Click(ExitToolStripMenuItem, New System.EventArgs())
            End If
        Else '  If n_of_data_R - trigger_point > FFTWaveSize Then
            ' There are too few samples after the trigger, so only the skipped notice is drawn,
            ' using isw = 2.
            If Log_sw = 1 Then
                Display_Tranfer_function(2, averaging_status)
            ElseIf Log_sw = 2 Then
                Display_Tranfer_function_Log(2, averaging_status)
            Else
                MsgBox("Unexpected Log_sw, Log_sw = " & CStr(Log_sw), vbCritical, "Error at Timer1_Sound_intensity")
                ExitToolStripMenuItem_Click(ExitToolStripMenuItem, New System.EventArgs())
            End If
        End If

    End Sub

    ''' <summary>
    ''' Turns the two channels' spectra into a bin-by-bin transfer function from channel 1 to
    ''' channel 2. Results are written over column 1 of Abs_FFT and Ang_FFT and into Tra_Re and
    ''' Tra_Im. FFT2048 must have filled both channels first; calling again without a new FFT would
    ''' divide values that were already overwritten. The routine also finds the peak magnitude ratio
    ''' with its frequency and angle, and sums the ratios into TF_overall.
    ''' </summary>
    Sub cal_Tranfer_function()
        Dim j As Long
        Dim power_ch1 As Double

        ' 伝達関数を計算
        j = 1
        ' The peak starts at 0 with bin 1's frequency and angle, so those defaults remain if no
        ' bin above the limit exceeds 0.
        max_FFT_freq(1) = Freq_FFT(j)
        max_FFT(1) = 0
        max_FFT_ang(1) = Ang_FFT(j, 1)
        TF_overall = 0
        For j = 1 To FFTWaveSize / 2
            ' Bins at or below Freq_limit_TF get placeholder values of 1 and add nothing to
            ' TF_overall or to the peak search.
            If Freq_FFT(j) > Freq_limit_TF Then
                ' This is the magnitude ratio |ch2| / |ch1|. A channel-1 magnitude within zero
                ' gives 1 instead of dividing.
                If Abs(Abs_FFT(j, 1)) > zero Then
                    Abs_FFT(j, 1) = Abs_FFT(j, 2) / Abs_FFT(j, 1)
                Else
                    Abs_FFT(j, 1) = 1
                End If
                ' This is the cross spectrum conj(ch1) × ch2; divided below by |ch1|², it equals
                ' ch2 / ch1. Example: ch1 = 1 + 1i and ch2 = 2 give Re 2, Im -2 and power 2, so 1
                ' - 1i, which is 2 / (1 + 1i).
                Tra_Re(j) = Re_FFT(j, 1) * Re_FFT(j, 2) + Im_FFT(j, 1) * Im_FFT(j, 2)
                Tra_Im(j) = Re_FFT(j, 1) * Im_FFT(j, 2) - Re_FFT(j, 2) * Im_FFT(j, 1)
                ' The phase is taken from the cross spectrum before the division. Dividing by the
                ' real, positive power_ch1 (|ch1|²) does not change the angle.
                Ang_FFT(j, 1) = ang_comp(Tra_Re(j), Tra_Im(j))
                power_ch1 = Re_FFT(j, 1) ^ 2 + Im_FFT(j, 1) ^ 2
                ' A channel-1 power within zero gives 1 + 1i as a placeholder.
                If power_ch1 > zero Then
                    Tra_Re(j) = Tra_Re(j) / power_ch1
                    Tra_Im(j) = Tra_Im(j) / power_ch1
                Else
                    Tra_Re(j) = 1
                    Tra_Im(j) = 1
                End If
                ' Magnitudes are compared with a strict test, so the first of equal peaks is kept.
                If Abs(max_FFT(1)) < Abs(Abs_FFT(j, 1)) Then
                    max_FFT(1) = Abs_FFT(j, 1)
                    max_FFT_freq(1) = Freq_FFT(j)
                    max_FFT_ang(1) = Ang_FFT(j, 1)
                End If
                TF_overall = TF_overall + Abs_FFT(j, 1)
            Else
                Abs_FFT(j, 1) = 1
                Tra_Re(j) = 1
                Tra_Im(j) = 1
                Ang_FFT(j, 1) = 1
                TF_overall = TF_overall
            End If
        Next j
    End Sub


    ''' <summary>
    ''' Draws the transfer-function magnitude on a linear scale in PictureBox2, its phase in
    ''' PictureBox3 and a bar for the largest magnitude in PictureBox4. The labels mark the bin
    ''' where channel 2's own magnitude peaks, read from Abs_FFT column 2, which
    ''' cal_Tranfer_function leaves untouched. With isw = 2 it only writes the skipped notice.
    ''' </summary>
    Sub Display_Tranfer_function(ByVal isw As Integer, ByVal ave_staus As Integer)
        Dim myImage2 As Bitmap = New Bitmap(PictureBox2.Width, PictureBox2.Height)
        Dim g2 As Graphics = Graphics.FromImage(myImage2)

        Dim myImage3 As Bitmap = New Bitmap(PictureBox3.Width, PictureBox3.Height)
        Dim g3 As Graphics = Graphics.FromImage(myImage3)

        Dim myImage4 As Bitmap = New Bitmap(PictureBox4.Width, PictureBox4.Height)
        Dim g4 As Graphics = Graphics.FromImage(myImage4)

        Dim TF_points(WaveSize - 1) As Point
        Dim TF_ang_points(WaveSize - 1) As Point

        Dim myPoint_i(20) As Point

        Dim max_FFT_freq_2 As Double
        Dim max_FFT_1 As Double
        Dim min_FFT_1 As Double
        Dim LC As Long
        Dim j, F As Long
        Dim X1 As Long
        Dim Y1 As Long
        Dim label_str As String
        Dim y_scale As Double
        Dim max_Y As Double
        Dim min_Y As Double
        Dim zerolinef As Long

        If (isw <> 1) And (isw <> 2) Then
            MsgBox("Unexpected isw, isw = " & CStr(isw), vbCritical, "Error at Display_Sound_intensity")
            ExitToolStripMenuItem_Click(ExitToolStripMenuItem, New System.EventArgs())
        End If


        If isw = 2 Then
            g2.Clear(myCol12)
            myBrush.Color = myCol2
            g2.DrawString("Transfer function skipped.", Me.Font, myBrush, 1, 10)
            g3.DrawString("Transfer function skipped.", Me.Font, myBrush, 1, 10)
            If PictureBox2.Image IsNot Nothing Then PictureBox2.Image.Dispose()
            PictureBox2.Image = myImage2
            If PictureBox3.Image IsNot Nothing Then PictureBox3.Image.Dispose()
            PictureBox3.Image = myImage3
        Else

            j = 1
            ' The strict comparison keeps the first bin among equal peaks; F is that bin.
            max_FFT(2) = Abs_FFT(j, 2)
            F = j
            For j = 2 To FFTWaveSize / 2
                If Abs(max_FFT(2)) < Abs(Abs_FFT(j, 2)) Then
                    max_FFT(2) = Abs_FFT(j, 2)
                    F = j
                End If
            Next j
            max_FFT_freq_2 = Freq_FFT(F)

            ' The range covers every bin from 1, including the placeholder 1 values at or below
            ' Freq_limit_TF.
            max_FFT_1 = Abs_FFT(1, 1)
            min_FFT_1 = Abs_FFT(1, 1)

            For j = 2 To FFTWaveSize / 2
                If max_FFT_1 < Abs_FFT(j, 1) Then max_FFT_1 = Abs_FFT(j, 1)
                If min_FFT_1 > Abs_FFT(j, 1) Then min_FFT_1 = Abs_FFT(j, 1)
            Next j

            ' If the largest ratio is below the threshold zero, drawing is skipped and only a note
            ' is sent to pr.
            If max_FFT_1 < zero Then
                g2.Clear(myCol12)
                g3.Clear(myCol12)
                myBrush.Color = myCol2
                label_str = "Max value =0, Transfer function skipped."
                pr(0, label_str)
            Else
                Call set_linear_scale_val(max_FFT_1, min_FFT_1, max_Y, min_Y)   ' calculate max_y and min_y
                ' Scientific format is used because ratios can span many orders of magnitude.
                Label3.Text = Format(max_Y, "0.00E+00") + " [EU]"
                Label4.Text = Format(min_Y, "0.00E+00") + " [EU]"
                Label8.Text = Format(s_rate_R / FFTWaveSize * (WaveSize - 1), "0") + " [Hz]"
                Label15.Text = Label8.Text

                g2.Clear(myCol12)   ' 背景色を２で塗りなおし
                If ave_staus = 1 Then
                    myBrush.Color = myCol2
                    g2.DrawString("Averaging " + CStr(averaging_count), Me.Font, myBrush, 1, 12)
                ElseIf ave_staus = 3 Then
                    myBrush.Color = myCol2
                    g2.DrawString("Averaging finished.", Me.Font, myBrush, 1, 12)
                End If
                myBrush.Color = myCol7
                ' Uses the same placement rule as the intensity label, but keeps the text at least
                ' 175 px from the right edge because it is longer.
                X1 = CInt(p2_Lx * max_FFT_freq_2 / (s_rate_R / FFTWaveSize * (WaveSize - 1))) + 10
                If X1 > p2_Lx - 175 Then
                    X1 = p2_Lx - 175
                End If
                Y1 = 1
                label_str = Format(max_FFT_freq_2, "0") + " [Hz]" + "   TF = " + Format(Abs_FFT(F, 1), "0.000E+00") + " [EU]"
                g2.DrawString(label_str, Me.Font, myBrush, X1, Y1)

                ' y_scale is pixels per unit here.
                y_scale = p2_Ly / (max_Y - min_Y)
                myPen.Color = myCol7
                LC = 0
                X1 = p2_Lx * 1 / WaveSize
                ' min_Y lands on the bottom row p2_Ly - 1, and each unit above it rises y_scale
                ' px.
                Y1 = p2_Ly - CLng(y_scale * (Abs_FFT(1, 1) - min_Y)) - 1
                TF_points(0).X = X1
                TF_points(0).Y = Y1


                ' Adds one point per bin from 2 to FFTWaveSize / 2, placed at j / WaveSize of the
                ' width.
                For j = 2 To FFTWaveSize / 2
                    X1 = p2_Lx * j / WaveSize
                    Y1 = p2_Ly - CLng(y_scale * (Abs_FFT(j, 1) - min_Y)) - 1
                    LC = LC + 1
                    TF_points(LC).X = X1
                    TF_points(LC).Y = Y1
                Next j
                ' TF_points holds exactly 1024 points, indices 0 to 1023, one per bin 1 to 1024.
                g2.DrawLines(myPen, TF_points)
                If PictureBox2.Image IsNot Nothing Then PictureBox2.Image.Dispose()
                PictureBox2.Image = myImage2

                g3.Clear(myCol12)   ' 背景色を２で塗りなおし
                myBrush.Color = myCol7
                X1 = CInt(p2_Lx * max_FFT_freq_2 / (s_rate_R / FFTWaveSize * (WaveSize - 1))) + 10
                If X1 > p2_Lx - 175 Then
                    X1 = p2_Lx - 175
                End If
                Y1 = 1
                label_str = Format(max_FFT_freq_2, "0") + " [Hz]" + "   ang(TF) = " + Format(Ang_FFT(F, 1), "0") + " [deg]"
                g3.DrawString(label_str, Me.Font, myBrush, X1, Y1)

                myPen.Color = myCol7
                zerolinef = p3_Ly / 2
                LC = 0
                X1 = p3_Lx * 1 / WaveSize
                ' The phase is first rounded to whole degrees by CLng, then plus or minus 200
                ' degrees maps to the full half-height around the centre line. Example: zerolinef
                ' 100 and 90 degrees give 100 - 9000 / 200 = 55.
                Y1 = zerolinef - (zerolinef * CLng(Ang_FFT(1, 1))) / 200
                TF_ang_points(0).X = X1
                TF_ang_points(0).Y = Y1

                For j = 2 To FFTWaveSize / 2
                    X1 = p3_Lx * j / WaveSize
                    Y1 = zerolinef - (zerolinef * CLng(Ang_FFT(j, 1))) / 200

                    LC = LC + 1
                    TF_ang_points(LC).X = X1
                    TF_ang_points(LC).Y = Y1
                Next j
                g3.DrawLines(myPen, TF_ang_points)
                myPen.Color = myCol15
                g3.DrawLine(myPen, 0, zerolinef, p3_Lx, zerolinef)
                If PictureBox3.Image IsNot Nothing Then PictureBox3.Image.Dispose()
                PictureBox3.Image = myImage3

                g4.Clear(myCol12)
                myPen.Color = myCol11
                ' The bar starts at the left edge, since a magnitude ratio is not negative. Its
                ' length is max_FFT_1 over indicator_scale of the width, capped at p4_Lx.
                X1 = max_FFT_1 * p4_Lx / indicator_scale
                If X1 > p4_Lx Then
                    X1 = p4_Lx
                End If
                LC = 0
                myPoint_i(LC).X = 0
                myPoint_i(LC).Y = 0


                ' Uses the same 10-row zigzag as the intensity needle, filling all 21 points of
                ' myPoint_i.
                For j = 1 To 10
                    LC = LC + 1
                    myPoint_i(LC).X = X1
                    myPoint_i(LC).Y = j - 1
                    LC = LC + 1
                    myPoint_i(LC).X = 0
                    myPoint_i(LC).Y = j - 1

                Next j
                g4.DrawLines(myPen, myPoint_i)
                If PictureBox4.Image IsNot Nothing Then PictureBox4.Image.Dispose()
                PictureBox4.Image = myImage4
            End If
        End If
        ' Releases the Graphics objects; the assigned bitmaps stay with their picture boxes.
        g2.Dispose() : g3.Dispose() : g4.Dispose()
    End Sub

End Class
