' Runs the sound-measurement form's lifecycle: loading sets up plot sizes, control states, the
' reduced sampling rate, a per-bin weighting table, timer period and an MCI recording command
' string. Timer1 then repeatedly stops and saves the recording and analyses it, and starts the
' next one. The first tick only opens and starts recording; every later tick consumes the
' recording started by the tick before. Closing disables the timer and then stops, saves and
' closes the MCI device aliased "file". pr collects up to 15 values per call into shared buffers
' that are shown in TextBox1 and periodically appended to the message file and clipboard.
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Dim strAlias As String

        ' The timer is disabled before the MCI calls so a tick cannot reopen or save the recording
        ' while the form is shutting down.
        Timer1.Enabled = False

        strAlias = "stop file"
        mciSendString(strAlias, "", 0, 0)

        strAlias = "save file " & Chr(34) & PathWaveFile & Chr(34)
        mciSendString(strAlias, "", 0, 0)

        strAlias = "close file"
        mciSendString(strAlias, "", 0, 0)
    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Any error jumps to Error1 and skips the rest of the setup, so later settings such as
        ' CommandString and the license check never run.
        On Error GoTo Error1

        Timer1.Enabled = False
        PathWaveFile = Working_dir & "\sound_intensity_temp.wav"

        Message_f = Working_dir & "\message_sound_intensity.txt"     'Message file for test purpose
        stop_request = 0
        ' Opening for Output and closing at once empties the message file, so pr's appends start
        ' from a fresh file on each run.
        FileOpen(1, Message_f, OpenMode.Output)                 'Open TXT File(Output) without share to other processes
        FileClose(1)

        p1_Lx = 450
        p1_Ly = 125

        p2_Lx = 450
        p2_Ly = 125

        p3_Lx = 450
        p3_Ly = 100

        p4_Lx = 450
        p4_Ly = 10

        Me.PictureBox1.Width = p1_Lx
        Me.PictureBox1.Height = p1_Ly
        Me.PictureBox2.Width = p2_Lx
        Me.PictureBox2.Height = p2_Ly
        Me.PictureBox3.Width = p3_Lx
        Me.PictureBox3.Height = p3_Ly
        Me.PictureBox4.Width = p4_Lx
        Me.PictureBox4.Height = p4_Ly

        measure_mode = 2
        Measure.Text = "Measure"
        Measure.ForeColor = myCol16


        trigger_switch = 2
        Trigger_SW.Text = "Trigger ON"
        Trigger_SW.ForeColor = myCol16

        NumericUpDown1.Value = 1000           'Trigger level initializing
        RadioButton1.Checked = True           'Trigger slope initializing   High is True
        RadioButton2.Checked = False

        averaging_status = 2
        Averaging.Text = "Averaging on"
        Averaging.ForeColor = myCol16

        averaging_n = 4
        Averaging_NumericUpDown2.Value = averaging_n

        '-----------sampling rate------------------
        s_rate = 44100
        Request_sumpling_ratio = 8000

        Dim n_sp_f As Int64

        ' Int truncates, so 44100 / 8000 = 5.5125 gives 5, and the reduced rate is 44100 / 5 =
        ' 8820 Hz, which matches the checked 8820 Hz menu item below.
        n_sp_f = Int(s_rate / Request_sumpling_ratio)

        s_rate_R = s_rate / n_sp_f
        s_dt_R = 1 / s_rate_R

        Dim d_freq_R As Double
        Dim i As Int64

        ' Bin spacing is the reduced rate over FFTWaveSize, and bin i sits at (i - 1) times that
        ' spacing, so bin 1 is 0 Hz.
        d_freq_R = s_rate_R / FFTWaveSize
        For i = 1 To WaveSize
            Freq_FFT(i) = (i - 1) * d_freq_R
            ' Bin 1 is 0 Hz and Log10(0) is not finite, so its weight is fixed at 1 instead of
            ' evaluated.
            If i = 1 Then         'for 0Hz
                A_weight(i) = 1
            Else
                Dim f_t As Double

                f_t = Math.Log10(Freq_FFT(i))
                ' A sixth-degree polynomial in log10 of the frequency gives a value in dB, and 10
                ' ^ (dB / 20) turns it into a linear amplitude factor.
                f_t = -0.1708724 * f_t ^ 6 + 2.504486 * f_t ^ 5 - 15.35088 * f_t ^ 4 _
                            + 52.34528 * f_t ^ 3 - 120.4648 * f_t ^ 2 + 209.7638 * f_t - 199.1525
                A_weight(i) = 10 ^ (f_t / 20)
            End If
        Next i

        A_weight_sw(1) = 1
        A_Weight_Ch1.Checked = False
        A_weigh_str(1) = "Off"

        A_weight_sw(2) = 1
        A_Weight_Ch2.Checked = False
        A_weigh_str(2) = "Off"

        measurement_period = 1.4
        Set_44100_Hz.Checked = False
        Set_22050_Hz.Checked = False
        Set_14700_Hz.Checked = False
        Set_8820_Hz.Checked = True
        Set_4009_Hz.Checked = False
        Set_2005_Hz.Checked = False
        Set_1002_Hz.Checked = False
        Set_501_Hz.Checked = False

        SamplingRateToolStripMenuItem.Text = "Sampling rate (8820 [Hz])"
        sw_alert_44100Hz = 0

        ' trigger_switch was set to 2 above, so the Else branch is taken here. As an example,
        ' FFTWaveSize 1024 at 8820 Hz gives 1024 / 8820 × 1.4 × 1000 ≈ 163 ms.
        If trigger_switch = 1 Then
            Timer1.Interval = 3 * CInt((s_dt_R * FFTWaveSize) * measurement_period * 1000)
        Else
            Timer1.Interval = CInt((s_dt_R * FFTWaveSize) * measurement_period * 1000)
        End If

        Measurement_Period_Factor.Text = "Measurement period factor " & CStr(measurement_period) & " [-]"

        indicator_scale = 500
        indicator_scale_BK = indicator_scale
        ChangeIndicatorScale.Text = "Change indicator scale " & CStr(indicator_scale) & " [-]"

        ' Calling the click handlers directly applies their settings exactly as if the user had
        ' clicked those menu items.
        FFT_mode_Click(FFT_mode, New System.EventArgs())

        Rectagular_Click(Rectagular, New System.EventArgs())

        Log_sw = 1    'for log(Spectrum)
        temp = 25
        Temperature_setting.Text = "Temperature " & CStr(temp) & " [deg]"
        ' At 25 degrees this gives 331.5 + 0.61 × 25 = 346.75 m/s.
        sound_c = 331.5 + 0.61 * temp

        Diatance_mic = 0.03
        Mic_Diatance_setting.Text = "Mic distance " & CStr(Diatance_mic) & " [m]"
        '-----------SoundRecorderUsingMCI with save data file-----------------
        Dim samplesPerBlock As Integer
        Dim bytesPerSecond As Integer

        ' For example, 16 bits, 2 channels and 44100 Hz give 176400 bytes per second and an
        ' alignment of 4 bytes.
        bytesPerSecond = CInt((BitperSample * Channels * SampleRate) / 8)
        samplesPerBlock = CInt((BitperSample * Channels) / 8)

        CommandString = "set file time format milliseconds channels " & CStr(Channels) & " "
        CommandString = CommandString + "samplespersec " & CStr(SampleRate) & " "
        CommandString = CommandString + "bytespersec " & CStr(bytesPerSecond) & " "
        CommandString = CommandString + "alignment " & CStr(samplesPerBlock) & " "
        CommandString = CommandString + "bitspersample " & CStr(BitperSample)

        Call Licensing_process(i_license)
        If i_license = 0 Then
            Me.Text = "Sound source detector and Sound intensity indicator  ( Test mode )  " & ver
        ElseIf i_license = 1 Then
            Me.Text = "Sound source detector and Sound intensity indicator  ( Licensed mode )  " & ver
        Else
            End
        End If
        ' Exit Sub keeps the normal path from falling into the error handler.
        Exit Sub
Error1:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "Error at Form1_Load")
    End Sub
    '-------------------------------------------------------------------------------------------------

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' This Timer function is called by every time_to_start_Timer function and must be finished within measurement_period[sec].

        Dim strAlias As String
        Dim rc As Integer
        Dim wrong_data As Integer
        Dim alarm_string As String

        ' Only the first increment matters: value 1 starts the first recording, and every later
        ' value takes the analysis path.
        measure_first = measure_first + 1

        If measure_first = 1 Then
            strAlias = "open new type waveaudio alias file"
            mciSendString(strAlias, "", 0, 0)

            mciSendString(CommandString, "", 0, 0)

            strAlias = "record file"
            mciSendString(strAlias, "", 0, 0)
            ' The timer stays enabled, so the next tick comes one interval later and finds a
            ' recording to stop.
            Exit Sub
        End If

        '-------------Timer1.Enabled = False is important because Stop Recording, Read Wavefile or MDI Form doing something for a long time -
        Timer1.Enabled = False

        strAlias = "stop file"            'STOP RECORDING
        mciSendString(strAlias, "", 0, 0)

        strAlias = "save file " & Chr(34) & PathWaveFile & Chr(34)
        mciSendString(strAlias, "", 0, 0)

        strAlias = "close file"
        mciSendString(strAlias, "", 0, 0)

        Read_Wave_File_auto(wrong_data)                   ' Get new data to be analysied
        ' On bad data, and on rc = 1 below, the tick returns with the timer disabled and no
        ' recording open, so measurement stops here.
        If wrong_data = 1 Then Exit Sub

        ' zero serves as a tolerance, and sw_alert_44100Hz ensures the alert appears only once per
        ' run.
        If Math.Abs(s_rate - 44100) > zero And sw_alert_44100Hz = 0 Then    'sampling rate is hard coded 44.1kHz
            alarm_string = "The sampling frequency is not 44100Hz." & vbCr & vbLf
            alarm_string = alarm_string & "This software assumes that sampling frequency is 44100Hz. It is necessary to change the settings. " & vbCr & vbLf
            alarm_string = alarm_string & "Current sampling frequency is " & CStr(s_rate)
            MsgBox(alarm_string, MsgBoxStyle.Critical, "Alert in Timer1_Tick")
            sw_alert_44100Hz = 1
        End If
        '-------Trigger detection, analysis_sw : 1=FFT, 2= Sound_intensity, 3=Transfer function

        If trigger_switch = 1 Then
            Trigger_detection(trigger_point)
            ' Shifting back 190 samples lets the display start before the trigger so the signal
            ' leading up to it is visible.
            trigger_point = trigger_point - 190                             '=2048/2   190 is moved to 190 data   To see around trigger_point
        ElseIf trigger_switch = 2 Then
            trigger_point = 200
        End If

        Display_all_trangent_data(trigger_point)

        ' Analysis runs only when i_license is 1; otherwise the tick only displays the transient
        ' data and then records again.
        If i_license = 1 Then              ' Rigistration check point
            If analysis_sw = 1 Then        ' FFT
                Timer1_FFT(trigger_point, rc)
                If rc = 1 Then
                    Exit Sub
                End If
            ElseIf analysis_sw = 2 Then         ' Sound intensity
                Timer1_Sound_intensity(trigger_point, rc)
                If rc = 1 Then
                    Exit Sub
                End If
            ElseIf analysis_sw = 3 Then         ' Transfer function  for acoustic tube(2009/10/01)
                Timer1_transfer_function(trigger_point, rc)
                If rc = 1 Then
                    Exit Sub
                End If
            Else
                MsgBox("Unexpected analysis_sw, analysis_sw = " & CStr(analysis_sw), MsgBoxStyle.Critical, "Error at Timer1_Tick")
                Call ExitToolStripMenuItem_Click(ExitToolStripMenuItem, New System.EventArgs())
            End If
        Else
            i_license = i_license
        End If
        strAlias = "open new type waveaudio alias file"
        mciSendString(strAlias, "", 0, 0)

        mciSendString(CommandString, "", 0, 0)

        strAlias = "record file"
        mciSendString(strAlias, "", 0, 0)

        ' With stop_request set, the new recording is left running but the timer stays off, so no
        ' further tick stops or analyses it.
        If stop_request = 1 Then Exit Sub
        Timer1.Enabled = True
    End Sub

    ''' <summary>
    ''' Writes one log line built from up to 15 values; after 21000 calls it stops doing anything.
    ''' </summary>
    Public Sub pr(ByVal textbox_sw As Integer, ByVal a1 As Object, Optional ByVal a2 As Object = Nothing, Optional ByVal a3 As Object = Nothing, Optional ByVal a4 As Object = Nothing, Optional ByVal a5 As Object = Nothing, Optional ByVal a6 As Object = Nothing, Optional ByVal a7 As Object = Nothing, Optional ByVal a8 As Object = Nothing, Optional ByVal a9 As Object = Nothing, Optional ByVal a10 As Object = Nothing, Optional ByVal a11 As Object = Nothing, Optional ByVal a12 As Object = Nothing, Optional ByVal a13 As Object = Nothing, Optional ByVal a14 As Object = Nothing, Optional ByVal a15 As Object = Nothing)

        Dim b() As Object
        Dim end1 As String
        ReDim b(15)
        Dim i As Integer
        Dim last_it As Long = 21000
        Dim Buffer As String
        Dim b_out As String
        Dim iii As Integer
        Dim c As String
        Dim j As Integer

        If it > last_it Then Exit Sub

        b(1) = a1
        b(2) = a2
        b(3) = a3
        b(4) = a4

        b(5) = a5
        b(6) = a6
        b(7) = a7
        b(8) = a8

        b(9) = a9
        b(10) = a10
        b(11) = a11
        b(12) = a12

        b(13) = a13
        b(14) = a14
        b(15) = a15

        Dim string2 As String                   ' one line data to show on TextBox1
        Dim tab As String

        string2 = ""
        tab = Chr(9)

        Buffer = ""                                  ' Initialize Buffer_ Buffer includes l + 1 line data.
        b_out = ""
        For iii = 1 To 15
            ' An omitted argument becomes an empty string with no separator, so only filled
            ' positions add " , " in the TextBox text.
            If IsNothing(b(iii)) Then
                b(iii) = ""
                c = ""
            Else
                c = " , "
            End If
            end1 = CStr(b(iii))
            string2 = string2 + end1 + c                   ' used for MsgBox
            Buffer = Buffer + end1 + tab                   ' used for fileout
            b_out = b_out + end1 + tab                        ' used for TextBox1
        Next iii

        ' it counts calls over the whole run and drives the 21000 cutoff, while ip counts lines
        ' buffered since the last flush.
        it = it + 1
        ip = ip + 1
        ' Messa holds the tab-joined line with CRLF for the clipboard, and Messf holds the same
        ' line without CRLF for PrintLine to the file.
        Messa(ip) = Buffer + Chr(13) + Chr(10)      ' Messa() is used for fileout
        Messf(ip) = b_out

        If textbox_sw = 1 And it < last_it Then

            ' Clearing the box every 200 calls keeps TextBox1 from growing without limit.
            If it Mod 200 = 0 Then
                Call Me.TextBox1.Clear()
            End If
            Call Me.TextBox1.AppendText(string2 + Chr(13) + Chr(10))          ' used for TextBox1
        ElseIf it = last_it Then
            Buffer = "it > " + CStr(last_it) + ", Stopped writing to textbox,clipboad and file."
            Call Me.TextBox1.AppendText(Buffer)

            Buffer = "it > " + CStr(last_it) + vbCr + vbLf + "Stopped writing to textbox,clipboad and file."
            Call MsgBox(Buffer, MsgBoxStyle.OkOnly, "Subroutine pr()")

            Call Application.DoEvents()
        End If
        '-----------------------------------------------------------------
        If CStr(a1) = "Fileout" Then

            FileOpen(2, Message_f, OpenMode.Append)
            For i = 1 To ip
                PrintLine(2, Messf(i))
                clipMsg = clipMsg + Messa(i)
            Next i
            FileClose(2)
            Clipboard.SetDataObject(clipMsg)
            ip = 0
            clipMsg = ""
            Call Application.DoEvents()
        End If

        '----------write message every 32 lines-----------
        If ip > (32) Then                             '2002/03/26
            FileOpen(2, Message_f, OpenMode.Append)
            For j = 1 To ip
                PrintLine(2, Messf(j))       'output to text file
                clipMsg = clipMsg + Messa(j)  'Output to clipboard
            Next j
            FileClose(2)

            ip = 0
            Call Application.DoEvents()
        End If
    End Sub
End Class
