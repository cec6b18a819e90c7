' Draws two-channel measurement data on the form and handles the buttons and menu item that steer
' it. Display_freq turns the shared spectrum arrays (Abs_FFT, Ang_FFT, Freq_FFT) into a magnitude
' plot, a phase plot and a level bar. Trigger_detection finds where the absolute value of the
' chosen channel first rises through the set level. Display_all_trangent_data draws the whole
' record and recolours the FFTWaveSize-sample window that starts at the trigger point.
' Set_44100_Hz must fill Freq_FFT and A_weight before the spectrum is drawn, because peak
' frequencies and axis labels are read from them. The trigger and averaging buttons flip the
' trigger_switch and averaging_status flags that the drawing code reads.
Option Explicit On


Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Redraws PictureBox2 (magnitude), PictureBox3 (phase) and PictureBox4 (level bar) from the
    ''' current FFT arrays. With isw = 2, or when the larger channel peak is below 1, both plots
    ''' show a text notice instead and PictureBox4 keeps its old image. Each call builds new bitmaps
    ''' and disposes the old image of each picture box before replacing it, so earlier frames do not
    ''' pile up.
    ''' </summary>
    Public Sub Display_freq(ByVal isw As Integer, ByVal ave_staus As Integer)
        '----------------------------------------------------------------
        'ave_staus : 1 -> Averaging,  2 -> Averaging on going, 3 -> Averaging finished
        'isw : 1->Display FFT,  2->Do not display FFT
        '------------------------------------------------------------------
        Dim FFT_Bmp, Phase_Bmp, Indicator_Bmp As Bitmap
        Dim i As Long
        Dim j As Integer
        Dim px As Long
        Dim py, k As Long
        Dim max_abs_wfft, min_abs_wfft As Double
        Dim FFT_Grh, Phase_Grh, Indicator_Grh As Graphics
        Dim amp_scale_ratio As Double
        Dim pz_center As Long 'Vertical center position of the wave data graph
        ' p1 and p2 hold exactly one point per bin, so each DrawLines call draws the full spectrum
        ' of one channel. p3 holds 21 points: an origin plus ten out-and-back pairs.
        Dim p1(WaveSize - 1), p2(WaveSize - 1), p3(20) As Point
        Dim max, min As Double
        Dim oa_string As String

        ' Any isw other than 1 or 2 shows a message and calls the exit handler before any drawing
        ' starts.
        If (isw <> 1) And (isw <> 2) Then
            MsgBox("Unexpected isw, isw = " & CStr(isw), MsgBoxStyle.Critical, "Error at Display_freq")
            Call ExitToolStripMenuItem_Click(ExitToolStripMenuItem, New System.EventArgs())
        End If

        FFT_Bmp = New Bitmap(PictureBox2.Width, PictureBox2.Height)
        Phase_Bmp = New Bitmap(PictureBox3.Width, PictureBox3.Height)
        Indicator_Bmp = New Bitmap(PictureBox4.Width, PictureBox4.Height)

        FFT_Grh = Graphics.FromImage(FFT_Bmp)
        Phase_Grh = Graphics.FromImage(Phase_Bmp)
        Indicator_Grh = Graphics.FromImage(Indicator_Bmp)

        '------------------------------------------------------------------
        'Display FFT when isw = 1
        '------------------------------------------------------------------
        If isw = 2 Then
            ' With isw = 2 only the two spectrum plots are replaced. The indicator bitmap is never
            ' assigned, so the level bar stays as it was.
            Call FFT_Grh.Clear(myCol12)
            Call Phase_Grh.Clear(myCol12)
            myBrush.Color = myCol2
            Call FFT_Grh.DrawString("FFT skipped.", Font, myBrush, 1, 10)
            Call Phase_Grh.DrawString("FFT skipped.", Font, myBrush, 1, 10)
            If PictureBox2.Image IsNot Nothing Then PictureBox2.Image.Dispose()
            PictureBox2.Image = FFT_Bmp
            If PictureBox3.Image IsNot Nothing Then PictureBox3.Image.Dispose()
            PictureBox3.Image = Phase_Bmp
        Else
            '------------------------------------------------------------------
            'Get max FFT amplitude of all channel
            '------------------------------------------------------------------
            max_FFT(1) = Abs_FFT(1, 1)
            ' Both peak searches start from bin 1, whose frequency is 0 after Set_44100_Hz. The
            ' test uses a strict "<", so on a tie the lowest-frequency bin keeps the peak.
            ' min_abs_wfft takes the smallest magnitude over both channels together.
            max_FFT(2) = Abs_FFT(1, 2)
            max_FFT_freq(1) = Freq_FFT(1)
            max_FFT_freq(2) = Freq_FFT(1)
            min_abs_wfft = Abs_FFT(1, 1)
            For i = 1 To WaveSize Step 1
                If max_FFT(1) < Abs_FFT(i, 1) Then
                    max_FFT(1) = Abs_FFT(i, 1)
                    max_FFT_freq(1) = Freq_FFT(i)
                End If
                If max_FFT(2) < Abs_FFT(i, 2) Then
                    max_FFT(2) = Abs_FFT(i, 2)
                    max_FFT_freq(2) = Freq_FFT(i)
                End If

                If min_abs_wfft > Abs_FFT(i, 1) Then
                    min_abs_wfft = Abs_FFT(i, 1)
                End If
                If min_abs_wfft > Abs_FFT(i, 2) Then
                    min_abs_wfft = Abs_FFT(i, 2)
                End If
            Next i

            'max_FFT() of 1024*2048 trangent data
            If max_FFT(1) > max_FFT(2) Then
                ' max_abs_wfft is the larger of the two channel peaks. It sets the shared vertical
                ' scale of both traces and the length of the level bar.
                max_abs_wfft = max_FFT(1)
            Else
                max_abs_wfft = max_FFT(2)
            End If

            ' Below 1 nothing is scaled, so amp_scale_ratio is never computed from a tiny span.
            ' PictureBox4 keeps its previous bar.
            If max_abs_wfft < 1 Then
                Call FFT_Grh.Clear(myCol12)
                Call Phase_Grh.Clear(myCol12)
                myBrush.Color = myCol2
                Call FFT_Grh.DrawString("Max value < 1, FFT skipped.", Font, myBrush, 1, 10)
                Call Phase_Grh.DrawString("Max value < 1, FFT skipped.", Font, myBrush, 1, 10)
                If PictureBox2.Image IsNot Nothing Then PictureBox2.Image.Dispose()
                PictureBox2.Image = FFT_Bmp
                If PictureBox3.Image IsNot Nothing Then PictureBox3.Image.Dispose()
                PictureBox3.Image = Phase_Bmp
            Else
                ' set_linear_scale_val fills max and min from the peak and the floor. min is then
                ' forced to 0, so the amplitude axis always starts at zero and amp_scale_ratio is
                ' pixels per unit of magnitude.
                Call set_linear_scale_val(max_abs_wfft, min_abs_wfft, max, min)
                min = 0

                amp_scale_ratio = p2_Ly / (max - min)
                Label3.Text = Format(max, "0") & " [EU]"
                ' The frequency label gives the frequency of the last drawn bin, (WaveSize - 1)
                ' bins of s_rate_R / FFTWaveSize. At 44100 Hz with 1024 bins this is 1023 * 21.53,
                ' about 22028 Hz.
                Label8.Text = Format(s_rate_R / FFTWaveSize * (WaveSize - 1), "0") & " [Hz]"
                Label15.Text = Label8.Text
                Label4.Text = Format(min, "0") & " [EU]"

                '------------------------------------------------------
                ' Display max FFT value and frequency   (Display_freq)
                '------------------------------------------------------
                FFT_Grh.Clear(myCol12)
                j = 1
                myBrush.Color = myCol7
                py = 1
                ' The peak label is placed at the peak frequency's share of the full axis width,
                ' plus 2 px. It is clamped to p2_Lx - 160 so the text still fits. Example: with
                ' p2_Lx = 600, a peak at half of full scale gives px = 302. A peak near the top
                ' end gives more than 440, so px becomes 440.
                px = CInt(p2_Lx * max_FFT_freq(j) / ((s_rate_R / FFTWaveSize) * (WaveSize - 1))) + 2
                If px > (p2_Lx - 160) Then px = p2_Lx - 160
                oa_string = Format(max_FFT_freq(j), "0") & " [Hz]   OA" & CStr(j) & " " & Format(Overall_FFT(j), "0") & " [EU]"
                Call FFT_Grh.DrawString(oa_string, Font, myBrush, px, py)

                j = 2
                myBrush.Color = myCol9
                ' The channel 2 label sits 10 px below channel 1, so the two labels do not overlap
                ' even when the peaks share a frequency.
                py = py + 10
                px = CInt(p2_Lx * max_FFT_freq(j) / ((s_rate_R / FFTWaveSize) * (WaveSize - 1))) + 2
                If px > (p2_Lx - 160) Then px = p2_Lx - 160
                oa_string = Format(max_FFT_freq(j), "0") & " [Hz]   OA" & CStr(j) & " " & Format(Overall_FFT(j), "0") & " [EU]"
                Call FFT_Grh.DrawString(oa_string, Font, myBrush, px, py)

                '------------------------------------------------------
                '   FFT graph   (Display_freq)
                '------------------------------------------------------
                myPen.Color = myCol7
                i = 1
                k = 0
                ' Bin i is drawn at x = i * p2_Lx / WaveSize, so the last bin lands on the right
                ' edge.
                px = CLng(i * p2_Lx / WaveSize)
                ' Magnitude 0 maps to p2_Ly - 1, the bottom row, and magnitude max maps to -1, the
                ' top edge. Example: with p2_Ly = 200 and max = 1000 the ratio is 0.2, and a bin
                ' of 500 lands at 200 - 100 - 1 = 99.
                py = p2_Ly - CLng(amp_scale_ratio * (Abs_FFT(i, 1) - min)) - 1
                p1(k).X = px
                p1(k).Y = py

                For i = 2 To WaveSize Step 1
                    px = CLng(i * p2_Lx / WaveSize)
                    py = p2_Ly - CLng(amp_scale_ratio * (Abs_FFT(i, 1) - min)) - 1
                    k = k + 1
                    p1(k).X = px
                    p1(k).Y = py
                Next i
                Call FFT_Grh.DrawLines(myPen, p1)
                ' p1 is reused for channel 2. Every one of its WaveSize points is overwritten, so
                ' no point is left over from channel 1.
                myPen.Color = myCol9
                i = 1
                k = 0
                px = CLng(i * p2_Lx / WaveSize)
                py = p2_Ly - CLng(amp_scale_ratio * (Abs_FFT(i, 2) - min)) - 1
                p1(k).X = px
                p1(k).Y = py

                For i = 2 To WaveSize Step 1
                    px = CLng(i * p2_Lx / WaveSize)
                    py = p2_Ly - CLng(amp_scale_ratio * (Abs_FFT(i, 2) - min)) - 1
                    k = k + 1
                    p1(k).X = px
                    p1(k).Y = py
                Next i
                Call FFT_Grh.DrawLines(myPen, p1)

                '------------------------------------------------------
                '   Phase graph   (Display_freq)
                '------------------------------------------------------
                Call Phase_Grh.Clear(myCol12)
                ' When ave_staus is 2 no averaging text is drawn. Text on the magnitude plot goes
                ' at y = 21, below the two peak labels at y = 1 and y = 11.
                If ave_staus = 1 Then  'Method enter 1 when Averaging switch is ON.
                    myBrush.Color = myCol2
                    Call FFT_Grh.DrawString("Averaging " & averaging_count, Font, myBrush, 1, 21)
                    Call Phase_Grh.DrawString("Averaging " & averaging_count, Font, myBrush, 1, 1)
                ElseIf ave_staus = 3 Then 'Method enter 3 when Averaging switch is ON. Data is averaged and get fineshed.
                    myBrush.Color = myCol2
                    Call FFT_Grh.DrawString("Averaging finished.", Font, myBrush, 1, 21)
                    Call Phase_Grh.DrawString("Averaging finished", Font, myBrush, 1, 1)
                End If

                ' The magnitude bitmap is assigned only after the averaging text, so the text
                ' shows in the same frame.
                If PictureBox2.Image IsNot Nothing Then PictureBox2.Image.Dispose()
                PictureBox2.Image = FFT_Bmp

                myPen.Color = myCol7
                ' pz_center is half of p3_Ly, but x still uses p2_Lx. The phase and magnitude
                ' traces line up only while both boxes have the same width.
                pz_center = CLng(p3_Ly / 2)
                i = 1
                k = 0
                px = CLng(i * p2_Lx / WaveSize)
                ' CLng rounds the angle to a whole number before scaling, and a value of ±200
                ' reaches the top or bottom edge. Example: with p3_Ly = 200 the centre is 100, and
                ' an angle of 90 gives 100 - 100 * 90 / 200 = 55.
                py = CLng(pz_center - pz_center * CLng(Ang_FFT(i, 1)) / 200)
                p2(k).X = px
                p2(k).Y = py

                For i = 2 To WaveSize Step 1
                    px = CLng(i * p2_Lx / WaveSize)
                    py = CLng(pz_center - pz_center * CLng(Ang_FFT(i, 1)) / 200)
                    k = k + 1
                    p2(k).X = px
                    p2(k).Y = py
                Next i
                Call Phase_Grh.DrawLines(myPen, p2)
                myPen.Color = myCol9
                i = 1
                k = 0
                px = CLng(i * p2_Lx / WaveSize)
                py = CLng(pz_center - pz_center * CLng(Ang_FFT(i, 2)) / 200)
                p2(k).X = px
                p2(k).Y = py

                For i = 2 To WaveSize Step 1
                    px = CLng(i * p2_Lx / WaveSize)
                    py = CLng(pz_center - pz_center * CLng(Ang_FFT(i, 2)) / 200)
                    k = k + 1
                    p2(k).X = px
                    p2(k).Y = py
                Next i
                Call Phase_Grh.DrawLines(myPen, p2)
                If PictureBox3.Image IsNot Nothing Then PictureBox3.Image.Dispose()
                PictureBox3.Image = Phase_Bmp

                '------------------------------------------------------
                '   Lines of status indicator   (Display_freq)
                '------------------------------------------------------
                Call Indicator_Grh.Clear(myCol12)
                myPen.Color = myCol11
                ' The bar length is max_abs_wfft as a share of indicator_scale, clamped to the box
                ' width. Example: a peak of half of indicator_scale fills half of p4_Lx.
                px = CLng(max_abs_wfft * p4_Lx / indicator_scale)
                If px > p4_Lx Then px = p4_Lx
                k = 0
                p3(k).X = 0
                p3(k).Y = 0
                ' Each pair of points runs from x = 0 out to px and back on rows 0 to 9, so one
                ' polyline fills a bar 10 px tall.
                For i = 1 To 10
                    k = k + 1
                    p3(k).X = px
                    p3(k).Y = i - 1
                    k = k + 1
                    p3(k).X = 0
                    p3(k).Y = i - 1
                Next i
                Call Indicator_Grh.DrawLines(myPen, p3)
                If PictureBox4.Image IsNot Nothing Then PictureBox4.Image.Dispose()
                PictureBox4.Image = Indicator_Bmp
            End If    'max_abs_wfft < 1
        End If
        ' Only the Graphics objects are disposed here. The bitmaps handed to the picture boxes now
        ' belong to those boxes and are disposed on the next redraw.
        FFT_Grh.Dispose()
        Phase_Grh.Dispose()
        Indicator_Grh.Dispose()
    End Sub


    ''' <summary>
    ''' Toggles trigger_switch between 2 (RUN) and 1 (STOP) and updates the button text and colour.
    ''' Stopping makes Timer1 three times slower and running makes it three times faster, so the two
    ''' steps undo each other, for example 100 -&gt; 300 -&gt; 100 ms. Timer1.Interval is an
    ''' Integer, so dividing it by 3 rounds the result. Any other value of trigger_switch leaves
    ''' everything unchanged.
    ''' </summary>
    Private Sub Trigger_SW_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Trigger_SW.Click
        If trigger_switch = 2 Then  'Transition from 2 (RUN) to 1 (STOP)
            trigger_switch = 1
            Trigger_SW.Text = "Trigger OFF"
            Trigger_SW.ForeColor = myCol0
            Timer1.Interval = Timer1.Interval * 3
        ElseIf trigger_switch = 1 Then 'Transition from 1 (STOP) to 2 (RUN)
            trigger_switch = 2
            Trigger_SW.Text = "Trigger ON"
            Trigger_SW.ForeColor = myCol16
            Timer1.Interval = Timer1.Interval / 3
        End If
    End Sub

    ''' <summary>
    ''' Returns in Tri_p the last sample before the absolute value of the chosen channel rises from
    ''' below Trigger_Level to at or above it. If no such crossing occurs, Tri_p stays past the end
    ''' of the record.
    ''' </summary>
    Public Sub Trigger_detection(ByRef Tri_p As Long)
        'Detect trigger point. If at i, wave_d_R(i,ch) < Trigger_Level, Trigger_Level <= wave_d_R(i+1,ch),
        'wave_d_R(i+2,ch), wave_d_R(i+3,ch), wave_d_R(i+4,ch), ----, wave_d_R(n_of_data_R-1,ch)
        'i is trigger point.
        'where n_of_data_R is now 4096 and  trigger point should be i <= (4096 - 2048 - 1)
        'Assume trigger point is end point of data +1000 
        '
        Dim i As Long
        Dim now, pre As Double
        Dim Trigger_Level As Double
        Dim ch As Integer

        ' Channel 1 or 2 follows the radio buttons. In any other case only a message is shown and
        ' ch keeps its default of 0.
        If RadioButton1.Checked = True And RadioButton2.Checked = False Then
            ch = 1
        ElseIf RadioButton1.Checked = False And RadioButton2.Checked = True Then
            ch = 2
        Else
            MsgBox("Unexpected RadioButton value", MsgBoxStyle.Critical, "Error at Trigger_detection")
        End If

        Trigger_Level = CDbl(NumericUpDown1.Value)
        '
        '   Case 1) Trigger_LEvel <= wave_d_R(199,ch)
        '       In this case, trigger point does not detect.
        '   Case 2) wave_d_R(199,ch) < Trigger_LEvel
        '       In this case, trigger point should be between 200 and  n_of_data_R-2048-1
        '
        Tri_p = n_of_data_R + 1000 'Set trangent data end point + 1000 to Tri_p as an initial values
        ' Both samples are compared by absolute value, so a negative swing also triggers. If the
        ' signal already starts at or above the level, a trigger can only come after it first
        ' falls below the level and rises again.
        now = Math.Abs(wave_d_R(199, ch))
        ' The scan stops at n_of_data_R - FFTWaveSize, so an FFTWaveSize-sample window that starts
        ' at the trigger point still lies inside the record.
        For i = 200 To n_of_data_R - FFTWaveSize
            pre = now
            now = Math.Abs(wave_d_R(i, ch))
            If (pre < Trigger_Level) And (now >= Trigger_Level) Then
                ' Tri_p is the sample before the crossing. Example: with a level of 100, |w(299)|
                ' = 80 and |w(300)| = 120, Tri_p = 299.
                Tri_p = i - 1
                Exit Sub
            End If
        Next i

    End Sub



    ''' <summary>
    ''' Draws both channels of the whole record in PictureBox1, scaled to a common range. Each trace
    ''' is split at trigger_point and at trigger_point + FFTWaveSize into three polylines, so the
    ''' window is drawn in a second colour. If every extreme is below zero, the user may continue
    ''' without a redraw or exit.
    ''' </summary>
    Public Sub Display_all_trangent_data(ByVal trigger_point As Long)

        Dim i As Long
        Dim px As Int32
        Dim py As Int32
        Dim px_pre As Int32
        Dim py_pre As Int32
        Dim phase As Integer
        '-------------------------------------------------------------------------------------------------------
        Dim data_bmp As Bitmap
        Dim max, min As Double
        Dim max_val, min_val, delta_val As Double
        Dim abs_max As Double
        Dim grh As Graphics
        Dim p(n_of_data_R) As Point
        Dim k0, k1 As Long
        Dim alert_message As String
        Dim answer As Integer

        data_bmp = New Bitmap(PictureBox1.Width, PictureBox1.Height)
        grh = Graphics.FromImage(data_bmp)

        '---------------------------------------------------------
        '  Get max absolute value of all data
        '---------------------------------------------------------
        abs_max = Math.Abs(wave_d_R_max(1))
        If abs_max < Math.Abs(wave_d_R_min(1)) Then abs_max = Math.Abs(wave_d_R_min(1))
        If abs_max < Math.Abs(wave_d_R_max(2)) Then abs_max = Math.Abs(wave_d_R_max(2))
        If abs_max < Math.Abs(wave_d_R_min(2)) Then abs_max = Math.Abs(wave_d_R_min(2))

        If abs_max < zero Then  'wave_d_R is stil empty
            alert_message = "Trangent data have not values." & vbCrLf & vbCrLf
            alert_message = alert_message & "Press OK to continue program." & vbCrLf
            alert_message = alert_message & "Press Cancel to stop program." & vbCrLf
            answer = MsgBox(alert_message, MsgBoxStyle.OkCancel, "Error at Display_trangent_data")
            ' A MsgBox result of 2 is Cancel. OK returns without touching PictureBox1.
            If answer = 2 Then
                Call ExitToolStripMenuItem_Click(ExitToolStripMenuItem, New System.EventArgs())
            End If
        Else
            'Get max and min data value of all data
            If wave_d_R_max(1) > wave_d_R_max(2) Then
                max = wave_d_R_max(1)
            Else
                max = wave_d_R_max(2)
            End If
            If wave_d_R_min(1) < wave_d_R_min(2) Then
                min = wave_d_R_min(1)
            Else
                min = wave_d_R_min(2)
            End If

            '----------------------------------------------------------------
            ' Get upper and lower fine numbers of data level
            '----------------------------------------------------------------
            Call set_linear_scale_val(max, min, max_val, min_val)
            ' If the rounded scale passes either bound, both bounds are set to ±32000 together, so
            ' the range stays symmetric.
            If max_val > 32000 Or min_val < -32000 Then
                max_val = 32000
                min_val = -32000
            End If
            ' Only delta_val sets the vertical scale, and zero is always at mid-height even when
            ' min_val and max_val are not symmetric. Example: with p2_Ly = 200 and delta_val =
            ' 64000, a sample of 16000 is drawn 50 px above the centre.
            delta_val = max_val - min_val
            grh.Clear(myCol12)
            If averaging_status = 1 Then  'Method enter 1 when Averaging switch is ON.
                myBrush.Color = myCol2
                ' This label shows averaging_count + 1, one more than the label in Display_freq.
                grh.DrawString("Averaging  " & CStr(averaging_count + 1), Font, myBrush, 1, 10)
            ElseIf averaging_status = 3 Then 'Method enter 3 when Averaging switch is ON. Data is averaged and get fineshed.
                ' No brush colour is set here, so the text uses whatever colour myBrush was last
                ' given.
                grh.DrawString("Averaging fineshed.", Font, myBrush, 1, 10)
            End If

            Label1.Text = Format(max_val, "0") & "[EU]"
            Label2.Text = Format(min_val, "0") & "[EU]"
            ' Record length in seconds is the sample count times the sample interval. Example:
            ' 4096 samples at 44100 Hz give about 0.093 s.
            Label13.Text = Format(n_of_data_R * s_dt_R, "0.000") & " [s]"

            ' Revised mono and stereo mode (2016,7,1)
            If mono_ste = 2 Then  '2->Stereo.   Now data_mono_ste_sw is always 2 (stereo)
                'Draw wave data of both channels
                i = 1
                ' Phase 1 gathers samples before trigger_point. Phase 2 gathers the window up to
                ' trigger_point + FFTWaveSize. Phase 3 gathers the rest. points_x and points_y are
                ' shared buffers that must hold n_of_data_R points.
                px_pre = CInt(i * p1_Lx / n_of_data_R)
                py_pre = CInt(p1_Ly / 2 - CLng(p2_Ly * wave_d_R(i, 1) / delta_val))
                k0 = 0   'Number of points to draw
                phase = 1   'Trigger phase
                points_x(k0) = px_pre  'Initial value
                points_y(k0) = py_pre  'Initial value

                For i = 2 To n_of_data_R
                    px = CInt(i * p1_Lx / n_of_data_R)
                    py = CInt(p1_Ly / 2 - CLng(p2_Ly * wave_d_R(i, 1) / delta_val))
                    If i < trigger_point And phase = 1 Then
                        k0 = k0 + 1
                        points_x(k0) = px
                        points_y(k0) = py
                        px_pre = px
                        py_pre = py
                    ElseIf i < trigger_point + FFTWaveSize And phase = 1 Then
                        ReDim p(k0)
                        For k1 = 0 To k0 Step 1
                            p(k1).X = points_x(k1)
                            p(k1).Y = points_y(k1)
                        Next k1
                        myPen.Color = myCol6
                        Call grh.DrawLines(myPen, p)
                        phase = 2
                        k0 = 0
                        points_x(k0) = px_pre
                        points_y(k0) = py_pre
                        k0 = k0 + 1
                        points_x(k0) = px
                        points_y(k0) = py
                    ElseIf i < trigger_point + FFTWaveSize And phase = 2 Then
                        k0 = k0 + 1
                        points_x(k0) = px
                        points_y(k0) = py
                        px_pre = px
                        py_pre = py
                    ElseIf i >= trigger_point + FFTWaveSize And phase = 2 Then
                        ReDim p(k0)
                        For k1 = 0 To k0 Step 1
                            p(k1).X = points_x(k1)
                            p(k1).Y = points_y(k1)
                        Next k1
                        myPen.Color = myCol7
                        Call grh.DrawLines(myPen, p)
                        phase = 3
                        k0 = 0
                        points_x(k0) = px_pre
                        points_y(k0) = py_pre
                        k0 = k0 + 1
                        points_x(k0) = px
                        points_y(k0) = py
                    ElseIf i >= trigger_point + FFTWaveSize And phase = 3 Then
                        k0 = k0 + 1
                        points_x(k0) = px
                        points_y(k0) = py
                    Else
                        alert_message = "Unexpected phase." & vbCrLf & vbCrLf
                        alert_message = alert_message & " phase       = " & CStr(phase) & vbCrLf
                        alert_message = alert_message & " i           = " & CStr(i) & vbCrLf
                        alert_message = alert_message & " n_of_data_R = " & CStr(n_of_data_R)
                        MsgBox(alert_message, MsgBoxStyle.Critical, "Error at Display_all_trangent_data")
                        Stop
                        Call ExitToolStripMenuItem_Click(ExitToolStripMenuItem, New System.EventArgs())
                    End If
                Next i
                ' Whatever polyline is still open after the loop is drawn in myCol6. That is the
                ' tail in phase 3, or the whole trace when no trigger was found.
                ReDim p(k0)
                For k1 = 0 To k0 Step 1
                    p(k1).X = points_x(k1)
                    p(k1).Y = points_y(k1)
                Next k1
                myPen.Color = myCol6
                Call grh.DrawLines(myPen, p)
                'A-channel data end

                'Start B-channel
                i = 1
                px_pre = CInt(i * p1_Lx / n_of_data_R)
                py_pre = CInt(p1_Ly / 2 - CLng(p2_Ly * wave_d_R(i, 2) / delta_val))
                k0 = 0
                phase = 1
                points_x(k0) = px_pre
                points_y(k0) = py_pre
                For i = 2 To n_of_data_R
                    px = CInt(i * p1_Lx / n_of_data_R)
                    py = CInt(p1_Ly / 2 - CLng(p2_Ly * wave_d_R(i, 2) / delta_val))
                    If i < trigger_point And phase = 1 Then
                        k0 = k0 + 1
                        points_x(k0) = px
                        points_y(k0) = py
                        px_pre = px
                        py_pre = py
                    ElseIf i < trigger_point + FFTWaveSize And phase = 1 Then
                        ReDim p(k0)
                        For k1 = 0 To k0 Step 1
                            p(k1).X = points_x(k1)
                            p(k1).Y = points_y(k1)
                        Next k1
                        myPen.Color = myCol8
                        Call grh.DrawLines(myPen, p)
                        phase = 2
                        k0 = 0
                        points_x(k0) = px_pre
                        points_y(k0) = py_pre
                        k0 = k0 + 1
                        points_x(k0) = px
                        points_y(k0) = py
                    ElseIf i < trigger_point + FFTWaveSize And phase = 2 Then
                        k0 = k0 + 1
                        points_x(k0) = px
                        points_y(k0) = py
                        px_pre = px
                        py_pre = py
                    ElseIf i >= trigger_point + FFTWaveSize And phase = 2 Then
                        ReDim p(k0)
                        For k1 = 0 To k0 Step 1
                            p(k1).X = points_x(k1)
                            p(k1).Y = points_y(k1)
                        Next k1
                        myPen.Color = myCol9
                        Call grh.DrawLines(myPen, p)
                        phase = 3
                        k0 = 0
                        points_x(k0) = px_pre
                        points_y(k0) = py_pre
                        k0 = k0 + 1
                        points_x(k0) = px
                        points_y(k0) = py
                    ElseIf i >= trigger_point + FFTWaveSize And phase = 3 Then
                        k0 = k0 + 1
                        points_x(k0) = px
                        points_y(k0) = py
                    Else
                        alert_message = "Unexpected phase." & vbCrLf & vbCrLf
                        alert_message = alert_message & " phase       = " & CStr(phase) & vbCrLf
                        alert_message = alert_message & " i           = " & CStr(i) & vbCrLf
                        alert_message = alert_message & " n_of_data_R = " & CStr(n_of_data_R)
                        MsgBox(alert_message, MsgBoxStyle.Critical, "Error at Display_all_trangent_data")
                        Stop
                        Call ExitToolStripMenuItem_Click(ExitToolStripMenuItem, New System.EventArgs())
                    End If
                Next i
                ReDim p(k0)
                For k1 = 0 To k0 Step 1
                    p(k1).X = points_x(k1)
                    p(k1).Y = points_y(k1)
                Next k1
                myPen.Color = myCol8
                Call grh.DrawLines(myPen, p)
            Else
                ' Any mode other than stereo is reported, logged through pr, and stops Timer1 so
                ' that the periodic updates end. The empty plot is still shown.
                MsgBox("Unexpected mono_ste, mono_ste = " & CStr(mono_ste), MsgBoxStyle.Critical, "Error at display_trangent_data")
                Call pr(1, "Unexpected mono_ste", "mono_ste", mono_ste)
                Call pr(0, "Fileout")
                Timer1.Enabled = False
            End If

            '------------------------------------------------------------------------------------------
            ' Display Alert message when data is over range
            '------------------------------------------------------------------------------------------
            If overrange_sw = 1 Then
                myBrush.Color = myCol0
                grh.DrawString("Overrange!" & vbCrLf & "Turn down the volume!", Alert_font, myBrush, 1, 10)
            End If
            If PictureBox1.Image IsNot Nothing Then PictureBox1.Image.Dispose()
            PictureBox1.Image = data_bmp
        End If
        grh.Dispose()
    End Sub

    ''' <summary>
    ''' Starting (status 2 -&gt; 1) resets the count, reads the target count averaging_n, and zeroes
    ''' every per-bin and overall accumulator, so a new run never mixes with old sums. Stopping (1
    ''' -&gt; 2) keeps the accumulated results. Any other status, including 3, shows an error and
    ''' calls the exit handler.
    ''' </summary>
    Private Sub Averaging_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Averaging.Click
        Dim i As Long
        If averaging_status = 2 Then  ' 2 ->  Display graph only 
            averaging_status = 1      ' 1 -> Start average
            averaging_count = 0
            Averaging.ForeColor = myCol0
            Averaging.Text = "Stop averaging"
            averaging_n = CInt(Averaging_NumericUpDown2.Value)
            'Clear previous averaging result
            For i = 1 To WaveSize Step 1
                Abs_FFT_ave(i, 1) = 0.0#  'Initialization of averaging
                Ang_FFT_ave(i, 1) = 0.0#
                Abs_FFT_ave(i, 2) = 0.0#
                Ang_FFT_ave(i, 2) = 0.0#
                Re_FFT_ave(i, 1) = 0.0#
                Re_FFT_ave(i, 2) = 0.0#
                Im_FFT_ave(i, 1) = 0.0#
                Im_FFT_ave(i, 2) = 0.0#
                Tra_Re_sum(i) = 0.0#
                Tra_Im_sum(i) = 0.0#
                SI_costh_ave(i) = 0.0#
            Next i
            theta_sum = 0.0#  '2016.11.24
            cos_theta_sum = 0.0#  '2016.11.24
            SI_overall_sum = 0.0#  '2016.11.24
            TF_overall_sum = 0.0#  '2016.11.24
            Overall_FFT_sum(1) = 0.0#  '2016.11.27
            Overall_FFT_sum(2) = 0.0#  '2016.11.27
        ElseIf averaging_status = 1 Then  '1 ->  Averaging
            averaging_status = 2      '2 -> Display graph only 
            Averaging.ForeColor = myCol16
            Averaging.Text = "Start averaging"
        Else
            MsgBox("Unexpected averaging_status, averaging_status = " & CStr(averaging_status), MsgBoxStyle.Critical, "Error at Averaging_Click")
            Call ExitToolStripMenuItem_Click(ExitToolStripMenuItem, New System.EventArgs())
        End If
    End Sub

    ''' <summary>
    ''' Picks a whole-number divisor of the source rate s_rate to get as close to 44100 Hz as
    ''' possible without going over. It then rebuilds the bin frequency table and the per-bin weight
    ''' table. After that it starts a new measurement.
    ''' </summary>
    Private Sub Set_44100_Hz_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Set_44100_Hz.Click
        Dim d_freq_R, a_w As Double
        Dim i As Long
        Dim r1 As Long

        Request_sumpling_ratio = 44100.0#

        ' Int truncates the ratio, so s_rate_R is never above the requested rate. Example: s_rate
        ' = 88200 gives r1 = 2 and s_rate_R = 44100, while s_rate = 48000 gives r1 = 1 and
        ' s_rate_R = 48000.
        r1 = Int(s_rate / Request_sumpling_ratio)
        s_rate_R = s_rate / r1
        s_dt_R = 1.0# / s_rate_R

        ' Bin spacing of a 2048-point FFT. Bin i has frequency (i - 1) * d_freq_R, so 1024 bins reach
        ' just under half the rate. Example: 44100 / 2048 ≈ 21.53 Hz per bin.
        d_freq_R = s_rate_R / FFTWaveSize  '2048/2  =1024
        For i = 1 To WaveSize Step 1
            Freq_FFT(i) = (i - 1) * d_freq_R
            ' Bin 1 is 0 Hz, where log10 is undefined, so it gets a fixed weight of 1.
            If (i = 1) Then
                a_w = 0.0#
                A_weight(i) = 1.0#
            Else
                a_w = Math.Log10(Freq_FFT(i))
                ' The sixth-order polynomial in log10 of the bin frequency gives a gain in dB.
                ' Dividing by 20 and raising 10 to that power turns it into an amplitude factor.
                ' For example, 0 dB gives 1 and -20 dB gives 0.1.
                a_w = _
                    -0.1708724 * (a_w ^ 6) + _
                     2.504486 * (a_w ^ 5) + _
                    -15.35088 * (a_w ^ 4) + _
                     52.34528 * (a_w ^ 3) + _
                    -120.4648 * (a_w ^ 2) + _
                     209.7638 * (a_w) + _
                    -199.1525
                A_weight(i) = 10.0# ^ (a_w / 20.0#)
            End If
        Next i
        ' Exactly one of the eight rate items stays checked, and the menu caption shows the chosen
        ' rate.
        Set_44100_Hz.Checked = True
        Set_22050_Hz.Checked = False
        Set_14700_Hz.Checked = False
        Set_8820_Hz.Checked = False
        Set_4009_Hz.Checked = False
        Set_2005_Hz.Checked = False
        Set_1002_Hz.Checked = False
        Set_501_Hz.Checked = False
        SamplingRateToolStripMenuItem.Text = "Sampling rate (44100 [Hz])"

        If trigger_switch = 1 Then  '1 -> Trigger switch ON
        Else    '2 -> Trigger switch OFF
        End If
        'New data obtained with Measure_Click
        measure_mode = 1  'Start New data
        Call Measure_Click(Measure, New System.EventArgs())
        stop_request = 1
    End Sub
 End Class
