' Draws the transfer-function magnitude in dB, its phase and a level bar into three picture boxes.
' It writes the spectrum table through pr, computes rounded axis limits for log and linear scales,
' and fills the shared window_func array for four window types. Display_Tranfer_function_Log reads
' Abs_FFT, Ang_FFT and Freq_FFT, which must already hold bins 1 to WaveSize, and gets its dB range
' from set_log_scale_val. The window menu handlers set window_sw, window_str, the check marks and
' window_func over FFTWaveSize samples; the file-out handler later prints window_str. The
' range-check handler repeats set_log_scale_val's rounding over a growing range to tabulate
' whether the limits enclose the values.
Partial Public Class Form1
    Inherits System.Windows.Forms.Form







    Sub Display_Tranfer_function_Log(ByVal isw As Integer, ByVal ave_staus As Integer)
        ' isw=1  : draw TF
        ' isw=2  : No draw TF

        If isw <> 1 And isw <> 2 Then
            ' An isw other than 1 or 2 is treated as fatal: a critical message is shown and the
            ' exit menu handler is invoked.
            MsgBox("Unexpected isw, isw = " & isw, MsgBoxStyle.Critical, "Error at Display_Sound_intensity")
            Me.ExitToolStripMenuItem_Click(Me.ExitToolStripMenuItem, New EventArgs())

        End If

        ' isw = 1 : draw TF
        '       2 : No draw TF

        Dim myBM1 As New Bitmap(PictureBox2.Width, PictureBox2.Height)
        ' Each bitmap matches its picture box size. The bitmaps are handed to the picture boxes,
        ' which then own them; only the Graphics objects are disposed here.
        Dim myBM2 As New Bitmap(PictureBox3.Width, PictureBox3.Height)
        Dim myBM3 As New Bitmap(PictureBox4.Width, PictureBox4.Height)
        Dim g1 As Graphics = Graphics.FromImage(myBM1)
        Dim g2 As Graphics = Graphics.FromImage(myBM2)
        Dim g3 As Graphics = Graphics.FromImage(myBM3)
        ' Ps1 and Ps2 hold one point per bin, with bin ii at index ii-1. Ps3 needs 21 points: the
        ' origin plus two per pass of the 10-row loop.
        Dim Ps1(WaveSize - 1) As Point
        Dim Ps2(WaveSize - 1) As Point
        Dim Ps3(20) As Point
        Dim p_Lx As Long
        Dim p_Ly As Long
        Dim ii As Long
        Dim max_data As Double
        Dim min_data As Double
        Dim ki As Long
        Dim max_index As Long
        Dim max_freq As Double
        Dim scale_max As Double
        Dim scale_min As Double
        Dim delta As Double
        Dim p As Long
        Dim myStr As String

        ' In the skip branch only PictureBox2 is cleared to the background colour, and PictureBox4
        ' keeps whatever image it already had.
        If isw = 2 Then
            ' draw TF skip

            g1.Clear(myCol12)
            myBrush.Color = myCol2
            g1.DrawString("Transfer function skipped.", Me.Font, myBrush, 1, 10)
            g2.DrawString("Transfer function skipped.", Me.Font, myBrush, 1, 10)
            If PictureBox2.Image IsNot Nothing Then PictureBox2.Image.Dispose()
            PictureBox2.Image = myBM1
            If PictureBox3.Image IsNot Nothing Then PictureBox3.Image.Dispose()
            PictureBox3.Image = myBM2


        Else
            ' draw TF

            ' up TF ---------------------------------------
            ' calculate max of TF and corrsp index

            ii = 1 : max_FFT(2) = Abs_FFT(ii, 2) : max_index = ii
            ' The peak is searched by absolute value in column 2 of Abs_FFT. The strict less-than
            ' keeps the first bin when several are equal. The result also stays in the shared
            ' max_FFT(2).
            For ii = 2 To WaveSize
                If Math.Abs(max_FFT(2)) < Math.Abs(Abs_FFT(ii, 2)) Then max_FFT(2) = Abs_FFT(ii, 2) : max_index = ii
            Next

            ' max_freq is the frequency of the peak bin. The peak search uses
            ' column 2 of Abs_FFT, and the labels then print column 1 and the phase at that index.
            max_freq = Freq_FFT(max_index)


            ' calculate maximum and minimum
            max_data = Abs_FFT(1, 1)
            ' The range of column 1 drives the dB axis, so every value must be positive for Log10
            ' to be finite.
            min_data = Abs_FFT(1, 1)
            For ii = 2 To WaveSize
                If max_data < Abs_FFT(ii, 1) Then max_data = Abs_FFT(ii, 1)
                If min_data > Abs_FFT(ii, 1) Then min_data = Abs_FFT(ii, 1)
            Next

            ' Negative magnitudes cannot be shown in dB, so both picture boxes get a message and
            ' the method returns early. It disposes all three Graphics first, because the common
            ' disposal at the end is skipped.
            If max_data < zero Or min_data < zero Then
                g1.Clear(myCol12)
                g2.Clear(myCol12)
                myBrush.Color = myCol2
                g1.DrawString("Max value < 0, Transfer function skipped Log scale.", Me.Font, myBrush, 1, 10)
                g2.DrawString("Max value < 0, Transfer function skipped Log scale.", Me.Font, myBrush, 1, 10)
                If PictureBox2.Image IsNot Nothing Then PictureBox2.Image.Dispose()
                PictureBox2.Image = myBM1
                If PictureBox3.Image IsNot Nothing Then PictureBox3.Image.Dispose()
                PictureBox3.Image = myBM2
                g1.Dispose() : g2.Dispose() : g3.Dispose()
                Exit Sub

            End If

            ' find scale_max and scale_min, delta
            Call set_log_scale_val(max_data, min_data, scale_max, scale_min)
            ' delta is the dB span of the axis. set_log_scale_val rounds to 10 dB steps, so delta
            ' is normally a positive multiple of 10.
            delta = scale_max - scale_min

            Label3.Text = Format(scale_max, "0") & " [dB]"
            Label4.Text = Format(scale_min, "0") & " [dB]"

            ' up span
            Label8.Text = Format(s_rate_R / FFTWaveSize * (WaveSize - 1), "0") & " [Hz]"
            Label15.Text = Label8.Text

            ' draw frame   Range-check OK
            ' clear background 
            g1.Clear(myCol12)

            ' up averaging
            If ave_staus = 1 Then
                ' ave_staus 1 shows the running averaging count and 3 shows completion; any other
                ' value draws no averaging text.
                myBrush.Color = myCol2          ' averaging color
                g1.DrawString("Averaging " & averaging_count, Me.Font, myBrush, 1, 12)
            ElseIf ave_staus = 3 Then
                myBrush.Color = myCol2          ' averaging color
                g1.DrawString("Averaging finished.", Me.Font, myBrush, 1, 12)
            End If


            ' TF 
            ' text-write  ※文字書き込み  Transfer function
            myBrush.Color = myCol7
            ' The label's x position is proportional to the peak frequency within the span plus 10
            ' px. It is clamped 175 px from the right edge so the text stays inside. For example,
            ' with p2_Lx 600 and the peak at half span, x = 310.
            p_Lx = CInt(p2_Lx * max_freq / (s_rate_R / FFTWaveSize * (WaveSize - 1))) + 10 : If p_Lx > (p2_Lx - 175) Then p_Lx = (p2_Lx - 175)
            p_Ly = 1
            ' The dB value is taken from column 1 at the bin found by the column-2 peak search.
            myStr = Format(max_freq, "0") & " [Hz]   TF = " & Format(20 * Math.Log10(Abs_FFT(max_index, 1)), "0") & " [dB]"
            g1.DrawString(myStr, Me.Font, myBrush, p_Lx, p_Ly)

            ' up draw lines
            ' calcalte the conversion that the pixel coordinates correspond to the data values from minimum to maximum.

            myPen.Color = myCol7                'pen color for draw lines
            ' The mapping puts scale_min at the bottom (p2_Ly) and scale_max at the top (0). For
            ' example, with scale_min -40, scale_max 20 and p2_Ly 300, a value of -10 dB gives y =
            ' 300 - 300*30/60 = 150.
            Dim cof As Double = p2_Ly
            ii = 1 : p = 0
            ' Bin ii sits at ii/WaveSize of the width, so the last bin lands on the right edge and
            ' the first bin one step in from the left.
            p_Lx = ii * p2_Lx / WaveSize
            p_Ly = p2_Ly - CLng(cof * (20 * Math.Log10(Abs_FFT(ii, 1)) - scale_min) / delta)
            Ps1(p).X = CInt(p_Lx) : Ps1(p).Y = CInt(p_Ly)
            For ii = 2 To WaveSize
                p_Lx = ii * p2_Lx / WaveSize
                p_Ly = p2_Ly - CLng(cof * (20 * Math.Log10(Abs_FFT(ii, 1)) - scale_min) / delta)
                p = p + 1 : Ps1(p).X = CInt(p_Lx) : Ps1(p).Y = CInt(p_Ly)
            Next
            g1.DrawLines(myPen, Ps1)

            ' The previous image is disposed before being replaced, so each redraw releases the
            ' old bitmap.
            If PictureBox2.Image IsNot Nothing Then PictureBox2.Image.Dispose()
            PictureBox2.Image = myBM1

            ' Transfer funciton - phase

            g2.Clear(myCol12)

            ' text-write  ※文字書き込み
            myBrush.Color = myCol7
            p_Lx = CInt(p2_Lx * max_freq / (s_rate_R / FFTWaveSize * (WaveSize - 1))) + 10 : If p_Lx > (p2_Lx - 175) Then p_Lx = (p2_Lx - 175)
            p_Ly = 1
            myStr = Format(max_freq, "0") & " [Hz]" & "   ang(TF) = " & Format(Ang_FFT(max_index, 1), "0") & " [deg]"
            g2.DrawString(myStr, Me.Font, myBrush, p_Lx, p_Ly)

            ' draw lines
            myPen.Color = myCol7                'pen color for draw lines
            ' p is reused here as the vertical centre in pixels, where 0 degrees is drawn. The
            ' angle is rounded to a whole degree by CLng and scaled so that ±200 degrees would
            ' reach the edges. For example, with p3_Ly 200, 90 degrees gives 100 - 100*90/200 =
            ' 55.
            p = p3_Ly / 2                       ' half-size of p3_Ly
            ii = 1 : ki = 0
            p_Lx = ii * p3_Lx / WaveSize
            p_Ly = p - p * CLng(Ang_FFT(ii, 1)) / 200
            Ps2(ki).X = CInt(p_Lx) : Ps2(ki).Y = CInt(p_Ly)

            For ii = 2 To WaveSize
                p_Lx = ii * p3_Lx / WaveSize
                p_Ly = p - p * CLng(Ang_FFT(ii, 1)) / 200
                ki = ki + 1 : Ps2(ki).X = CInt(p_Lx) : Ps2(ki).Y = CInt(p_Ly)
            Next
            g2.DrawLines(myPen, Ps2)

            ' A horizontal reference line is drawn at 0 degrees across the full width.
            myPen.Color = myCol15
            g2.DrawLine(myPen, 0, CSng(p), CSng(p3_Lx), CSng(p))

            If PictureBox3.Image IsNot Nothing Then PictureBox3.Image.Dispose()
            PictureBox3.Image = myBM2

            ' A4 picturebox
            g3.Clear(myCol12)
            myPen.Color = myCol11
            ' The bar length is max_data as a fraction of indicator_scale times the box width,
            ' clamped to the width.
            p_Lx = max_data * p4_Lx / indicator_scale : If p_Lx > p4_Lx Then p_Lx = p4_Lx
            ' The path zigzags between x = 0 and the bar end on rows 0 to 9, which fills a
            ' 10-pixel-tall bar with horizontal strokes.
            p = 0 : Ps3(p).X = 0 : Ps3(p).Y = 0
            For ii = 1 To 10
                p = p + 1 : Ps3(p).X = CInt(p_Lx) : Ps3(p).Y = CInt(ii - 1)
                p = p + 1 : Ps3(p).X = 0 : Ps3(p).Y = CInt(ii - 1)

            Next
            g3.DrawLines(myPen, Ps3)

            If PictureBox4.Image IsNot Nothing Then PictureBox4.Image.Dispose()
            PictureBox4.Image = myBM3

        End If
        ' Only the Graphics objects are released; the bitmaps remain owned by the picture boxes.
        g1.Dispose() : g2.Dispose() : g3.Dispose()
    End Sub

    ''' <summary>
    ''' Unlike the display, this handler finds the peak in column 1 of Abs_FFT by absolute value. It
    ''' stores the level, frequency and angle of that peak in max_FFT(1), max_FFT_freq(1) and
    ''' max_FFT_ang(1).
    ''' </summary>
    Private Sub Fileout_Transfer_Function_Data_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Fileout_Transfer_Function_Data.Click
        ' file out for display  
        Dim ii As Long
        Dim c1 As Double
        Dim c2 As Double

        ' find max of TF

        ii = 1 : max_FFT_freq(1) = Freq_FFT(ii) : max_FFT(1) = Abs_FFT(ii, 1) : max_FFT_ang(1) = Ang_FFT(ii, 1)
        For ii = 2 To WaveSize
            If Math.Abs(max_FFT(1)) < Math.Abs(Abs_FFT(ii, 1)) Then max_FFT(1) = Abs_FFT(ii, 1) : max_FFT_freq(1) = Freq_FFT(ii) : max_FFT_ang(1) = Ang_FFT(ii, 1)
        Next


        ' c2 is the bin spacing and c1 the frequency of the current row, so bin ii is written at
        ' (ii-1)*c2 Hz, starting from 0 Hz at bin 1.
        c2 = s_rate_R / FFTWaveSize : ii = 1 : c1 = 0
        ' This first call writes the column headings. Rows for bins 1 to 8 then also carry a
        ' setting name and value in their first two columns.
        Call pr(1, "Re-sampling rate [Hz]", s_rate_R, "i", "Frequency [Hz]", "|TF| [EU]", "Ang(TF) [deg]", "Re(TF) [EU]", "Im(TF) [EU]")
        Call pr(1, "Re-sampling delta-T [s]", s_dt_R, ii, c1, Abs_FFT(ii, 1), Ang_FFT(ii, 1), Tra_Re(ii), Tra_Im(ii))
        ii = 2 : c1 = c1 + c2
        Call pr(1, "Window", window_str, ii, c1, Abs_FFT(ii, 1), Ang_FFT(ii, 1), Tra_Re(ii), Tra_Im(ii))
        ii = 3 : c1 = c1 + c2
        Call pr(1, "Overall", TF_overall, ii, c1, Abs_FFT(ii, 1), Ang_FFT(ii, 1), Tra_Re(ii), Tra_Im(ii))
        ii = 4 : c1 = c1 + c2
        Call pr(0, "Frequency of max TF", max_FFT_freq(1), ii, c1, Abs_FFT(ii, 1), Ang_FFT(ii, 1), Tra_Re(ii), Tra_Im(ii))
        ii = 5 : c1 = c1 + c2
        Call pr(0, "Max TF", max_FFT(1), ii, c1, Abs_FFT(ii, 1), Ang_FFT(ii, 1), Tra_Re(ii), Tra_Im(ii))
        ii = 6 : c1 = c1 + c2
        Call pr(0, "Angle of max TF", max_FFT_ang(1), ii, c1, Abs_FFT(ii, 1), Ang_FFT(ii, 1), Tra_Re(ii), Tra_Im(ii))
        ii = 7 : c1 = c1 + c2
        Call pr(0, "A weight ch1", A_weigh_str(1), ii, c1, Abs_FFT(ii, 1), Ang_FFT(ii, 1), Tra_Re(ii), Tra_Im(ii))
        ii = 8 : c1 = c1 + c2
        Call pr(0, "A weight ch2", A_weigh_str(2), ii, c1, Abs_FFT(ii, 1), Ang_FFT(ii, 1), Tra_Re(ii), Tra_Im(ii))


        ii = 9
        ' Bins 9 to WaveSize are written with the two leading columns left empty, continuing the
        ' frequency count from bin 8.
        Do While ii <= WaveSize
            c1 = c1 + c2
            Call pr(0, "", "", ii, c1, Abs_FFT(ii, 1), Ang_FFT(ii, 1), Tra_Re(ii), Tra_Im(ii))
            ii = ii + 1
        Loop

        ' The final "Fileout" call comes after all the rows for this table.
        Call pr(0, "Fileout")

    End Sub

    ''' <summary>
    ''' Returns the angle of the point (a, b) in degrees, taking components below zero in magnitude
    ''' as zero. The result lies from -180 up to, but not including, 180. For example, a = -1, b = 1
    ''' gives (pi - pi/4)*180/pi = 135, and a = -1, b = -1 gives -135.
    ''' </summary>
    Function ang_comp(ByVal a As Double, ByVal b As Double) As Double
        ' 2016/7/22

        Dim c As Double

        If Math.Abs(a) < zero And Math.Abs(b) < zero Then
            ang_comp = 0

        ElseIf Math.Abs(a) < zero And b > 0 Then
            ang_comp = 90

        ElseIf Math.Abs(a) < zero And b < 0 Then
            ang_comp = -90

        ElseIf a < 0 And Math.Abs(b) < zero Then
            ang_comp = -180

        Else
            c = b / a
            If a > 0 Then
                ang_comp = Math.Atan(c) * 180 / pi

            Else

                ' For negative a, Atan of |b/a| is measured back from ±180 so the result lands in
                ' the correct left-hand quadrant.
                If b > 0 Then
                    ' 90 to 180, 
                    ang_comp = (pi - Math.Atan(Math.Abs(c))) * 180 / pi

                Else
                    ' -90 to -180
                    ang_comp = (-pi + Math.Atan(Math.Abs(c))) * 180 / pi

                End If

            End If

        End If


    End Function

    ''' <summary>
    ''' Builds a diagnostic table over 100 rows, starting from max_y 10 and min_y 1 and multiplying
    ''' both by 1.1 each row. Each row shows the dB values, the rounded limits and "O" when the
    ''' value lies strictly inside its limit.
    ''' </summary>
    Private Sub RangeCheckToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RangeCheckToolStripMenuItem.Click
        ' up for log scale  2016/7/23 

        Dim max_y As Double = 10.0

        Dim h_10 As Double
        Dim h_1 As Double
        Dim int_h_10 As Double
        Dim fix_h_10 As Double
        Dim min_y As Double = 1.0
        Dim min_y_dB As Double
        Dim min_y_10 As Double
        Dim int_min_y_10 As Double
        Dim fix_min_y_10 As Double
        Dim delta As Double = max_y - min_y
        Dim status1 As String
        Dim status2 As String
        Dim i As Long

        Dim str1 As String


        If delta < 0.0 Then
            str1 = "(max_y - min_y)<0" & vbCrLf
            MsgBox(str1 & "max_y = " & max_y & ",  min_y = " & min_y, MsgBoxStyle.Critical, "Error at RangeCheckToolStripMenuItem_Click")
            Me.ExitToolStripMenuItem_Click(Me.ExitToolStripMenuItem, New EventArgs())

        End If

        If delta < zero Then min_y = max_y - 0.9

        If min_y < -zero Then

            str1 = "min_y < 0" & vbCrLf
            MsgBox(str1 & "max_y = " & max_y & ",  min_y = " & min_y, MsgBoxStyle.Critical, "Error at ****")
            Me.ExitToolStripMenuItem_Click(Me.ExitToolStripMenuItem, New EventArgs())

        End If


        If min_y < zero Then fix_min_y_10 = -90


        Call pr(0, " max_y", " max_y_dB", " scale_ymax", " smax", " min_y", " min_y_dB", " scale_ymin", " smin", " max_y_db_10", " int_max_y_db_10", " min_y_db_10", " fix_min_y_db_10")

        For i = 1 To 100

            ' fix_h_10 is the next 10 dB step above the floor of h_1, so it exceeds h_1 by more
            ' than 0 and at most 10 dB. For example, max_y 10 gives 20 dB and a limit of 30.
            h_1 = 20 * Math.Log10(max_y)
            h_10 = h_1 / 10
            int_h_10 = Int(h_10)
            fix_h_10 = int_h_10 * 10 + 10

            If min_y < zero Then
                fix_min_y_10 = -90
            Else
                min_y_dB = 20 * Math.Log10(min_y)
                min_y_10 = min_y_dB / 10
                ' Adding 0.9999999 before Int acts as a ceiling, and subtracting 10 drops one
                ' step. For example, min_y 2 gives 6.02 dB, Int(1.602) = 1 and a limit of 0 dB.
                int_min_y_10 = Int(min_y_10 + 0.9999999)
                fix_min_y_10 = int_min_y_10 * 10 - 10
            End If


            If h_1 < fix_h_10 Then
                status1 = "O"
            Else
                status1 = "X"
            End If

            If min_y_dB > fix_min_y_10 Then
                status2 = "O"
            Else
                status2 = "X"
            End If

            Call pr(0, max_y, h_1, fix_h_10, status1, min_y, min_y_dB, fix_min_y_10, status2, h_10, int_h_10, min_y_10, int_min_y_10)
            max_y = max_y * 1.1
            min_y = min_y * 1.1

        Next

        Call pr(0, "Fileout")

    End Sub
    ''' <summary>
    ''' Rounds the bounds outward to multiples of the power of ten below the span. For example, 12
    ''' to 37 has a span of 25 and a step of 10, so scale_max = 10*(Int(3.7)+1) = 40 and scale_min =
    ''' 10*(Int(2.19999999)-1) = 10.
    ''' </summary>
    Public Sub set_linear_scale_val(ByVal max_y As Double, ByVal min_y As Double,
                             ByRef scale_max As Double, ByRef scale_min As Double)
        ' 2016/7/23

        Dim delta As Double
        Dim y_a As Double
        Dim y_a_p10 As Double
        Dim y_b As Double
        Dim y_b_p10 As Double
        Dim y_c As Double
        Dim y_c_p10 As Double
        Dim str1 As String

        delta = max_y - min_y

        If delta < 0.0 Then
            str1 = "(max_y - min_y)<0" & vbCrLf
            MsgBox(str1 & "max_y = " & max_y & ",  min_y = " & min_y, MsgBoxStyle.Critical, "Error at set_linear_scale_val")
            Me.ExitToolStripMenuItem_Click(Me.ExitToolStripMenuItem, New EventArgs())

        End If

        ' A zero span becomes 0 to 1 when max_y is zero. Otherwise min_y moves 10% of |max_y|
        ' below max_y; for example, 5 gives 4.5. The absolute value keeps min below max for
        ' negative values too.
        If delta < zero Then
            If Math.Abs(max_y) < zero Then
                ' max_y=0
                max_y = 1.0
                min_y = 0.0
            Else
                ' max_y<>0
                min_y = max_y - Math.Abs(max_y) * 0.1
            End If

        End If


        ' scale_max
        delta = max_y - min_y
        ' Int floors toward negative infinity, so a span below 1 gives a fractional step; for
        ' example, a span of 0.25 gives a step of 0.1.
        y_a = Math.Log10(delta)
        y_a_p10 = 10 ^ Int(y_a)

        y_b = max_y / y_a_p10
        y_b_p10 = Int(y_b) + 1
        scale_max = y_a_p10 * y_b_p10


        ' scale_min
        y_c = min_y / y_a_p10
        ' The near-1 constant makes Int act as a ceiling for non-integers, then one step is
        ' subtracted, so scale_min is below min_y by up to one step.
        y_c_p10 = Int(y_c + 0.99999999) - 1

        scale_min = y_a_p10 * y_c_p10
        ' scale_max = scale_min
        If Math.Abs(scale_max - scale_min) < zero Then
            str1 = "scale_max = scale_min" & vbCrLf
            str1 = str1 & "max_y = " & max_y & ", scale_max = " & scale_max & vbCrLf
            str1 = str1 & "min_y = " & min_y & ", scale_min = " & scale_min & vbCrLf
            MsgBox(str1, MsgBoxStyle.Critical, "Error at set_linear_scale_val")
            Me.ExitToolStripMenuItem_Click(Me.ExitToolStripMenuItem, New EventArgs())
            Exit Sub

        End If


    End Sub
    ''' <summary>
    ''' Produces dB axis limits in 10 dB steps from linear values. scale_max is the next step above
    ''' max_y's level. For example, 0.5 gives -6.02 dB, Int(-0.602) = -1 and scale_max 0.
    ''' </summary>
    Public Sub set_log_scale_val(ByVal max_y As Double, ByVal min_y As Double,
                             ByRef scale_max As Double, ByRef scale_min As Double)

        ' 2016/7/22

        ' input: max_y  max value
        '        min_y  min value

        ' output: scale_max
        '         scale_min

        Dim a_1 As Double
        Dim a_10 As Double
        Dim a_10_int As Double
        Dim min_y_10 As Double
        Dim min_y_10_int As Double
        Dim min_y_10_fix As Double
        Dim delta As Double
        Dim str1 As String

        delta = max_y - min_y


        If delta < 0.0 Then
            str1 = "(max_y - min_y)<0" & vbCrLf
            MsgBox(str1 & "max_y = " & max_y & ",  min_y = " & min_y, MsgBoxStyle.Critical, "Error at set_log_scale_val")
            Me.ExitToolStripMenuItem_Click(Me.ExitToolStripMenuItem, New EventArgs())

        End If


        ' A zero span moves min_y 0.9 below max_y in linear units. If max_y is below 0.9, this
        ' makes min_y negative, which the following check reports.
        If delta < zero Then min_y = max_y - 0.9


        If min_y < -zero Then
            str1 = "min_y < 0" & vbCrLf
            MsgBox(str1 & "max_y = " & max_y & ",  min_y = " & min_y, MsgBoxStyle.Critical, "Error at set_log_scale_val")
            Me.ExitToolStripMenuItem_Click(Me.ExitToolStripMenuItem, New EventArgs())
        End If


        a_1 = 20 * Math.Log10(max_y)
        a_10 = a_1 / 10
        a_10_int = Int(a_10)
        scale_max = a_10_int * 10 + 10


        ' A minimum at or near zero has no finite dB value, so a fixed -90 dB floor is used.
        If min_y < zero Then
            scale_min = -90
        Else
            min_y_10 = 20 * Math.Log10(min_y)
            min_y_10_int = min_y_10 / 10

            ' find min_y_10_fix as follows
            ' -30 dB < min_y_10_int dB < =  -20 dB   => min_y_10_fix = -30 dB
            ' -50 dB < min_y_10_int dB < =  -40 dB   => min_y_10_fix = -50 dB
            ' Example :  min_y_10_int = int(-34.xx) = -35 dB, -35 < =  min_y_10_int < -30 => min_y_10_fix = -40 

            min_y_10_fix = Int(min_y_10_int + 0.9999999)
            ' For example, min_y 0.02 gives -33.98 dB, Int(-3.398 + 0.9999999) = -3, and scale_min
            ' = -30 - 10 = -40.
            scale_min = min_y_10_fix * 10 - 10
        End If

    End Sub


    ''' <summary>
    ''' Each window handler sets window_sw, window_str, the menu caption and the exclusive check
    ''' marks. It then refills window_func for indices 1 to FFTWaveSize, which the transform is
    ''' expected to apply.
    ''' </summary>
    Private Sub Rectagular_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Rectagular.Click
        window_sw = 1
        Rectagular.Checked = True
        Hanning.Checked = False
        Hamming.Checked = False
        FlatTop.Checked = False
        Window_menu.Text = "Window(Rectangular)"
        window_str = "Rectangular"

        For j As Long = 1 To FFTWaveSize
            window_func(j) = 1
        Next

    End Sub

    Private Sub Hanning_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Hanning.Click
        window_sw = 2
        Rectagular.Checked = False
        Hanning.Checked = True
        Hamming.Checked = False
        FlatTop.Checked = False
        Window_menu.Text = "Window(Hanning)"
        window_str = "Hanning"
        ' The Hann term is periodic, dividing by FFTWaveSize rather than FFTWaveSize-1, so sample
        ' 1 is 0 and the peak falls at j-1 = FFTWaveSize/2. Its mean over a period is 0.5, so the
        ' factor 2 makes the average gain 1.
        Dim A_0 As Double = 2
        Dim rr As Double = 2 * pi / FFTWaveSize

        For j As Long = 1 To FFTWaveSize
            window_func(j) = A_0 * (0.5 - 0.5 * Math.Cos(rr * (j - 1)))
        Next

    End Sub


    Private Sub Hamming_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Hamming.Click
        window_sw = 3
        Rectagular.Checked = False
        Hanning.Checked = False
        Hamming.Checked = True
        FlatTop.Checked = False
        Window_menu.Text = "Window(Hamming)"
        window_str = "Hamming"

        ' The term a - (1-a)cos averages a = 0.5435 over a period, and A_0 is about 1.83993, so
        ' the product A_0*a is about 1.0. Window amplitude is therefore normalised the same way as
        ' the Hann case.
        Dim A_0 As Double = 2 * 0.91996320147194
        Dim a As Double = 0.5435
        Dim rr As Double = 2 * pi / FFTWaveSize

        For j As Long = 1 To FFTWaveSize
            window_func(j) = A_0 * (a - (1 - a) * Math.Cos(rr * (j - 1)))
        Next

    End Sub

    Private Sub FlatTop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FlatTop.Click
        window_sw = 4
        Rectagular.Checked = False
        Hanning.Checked = False
        Hamming.Checked = False
        FlatTop.Checked = True
        Window_menu.Text = "Window(FlatTop)"
        window_str = "FlatTop"
        Dim A0 As Double = 2 * 2.014733690709015

        Dim rr As Double = 2 * pi / FFTWaveSize
        Dim sinc As Double

        For j As Long = 1 To FFTWaveSize
            ' The sinc argument runs from 2*pi at sample 1 down toward -2*pi, crossing zero at j-1
            ' = FFTWaveSize/2.
            sinc = 2 * pi * (1 - 2 * (j - 1) / FFTWaveSize)

            ' At a zero argument, sin(x)/x is replaced by its limit of 1, so the middle sample
            ' uses the cosine term alone and avoids dividing by zero.
            If Math.Abs(sinc) > zero Then
                window_func(j) = A0 * (0.54 - 0.45 * Math.Cos(rr * (j - 1))) * Math.Sin(sinc) / sinc
            Else
                window_func(j) = A0 * (0.54 - 0.45 * Math.Cos(rr * (j - 1))) ' don't divide by sinc()/sinc() if zero
            End If
        Next

    End Sub

End Class
