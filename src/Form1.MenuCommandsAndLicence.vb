' Handles menu commands of a two-channel sound analysis form and holds small helpers they share.
' GenerateWaveFile_Click builds a one-second, 44.1 kHz, 16-bit stereo WAV file in memory, using
' change_byte to split each header value and sample into little-endian bytes, then writes it to a
' path the user confirms. Licensing_process compares a number derived from the adapter address
' printed by ipconfig against a licence file and reports the outcome through its ByRef argument.
' Other handlers toggle A-weighting per channel, retime Timer1, and route file output by
' analysis_sw. Test_LPF and generate_sampling_data fill the form-level wave arrays and their
' max/min bounds with synthetic signals.
Partial Public Class Form1
    Inherits System.Windows.Forms.Form



    Private Sub GenerateWaveFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GenerateWaveFile.Click

        Dim b1, b2, b3, b4 As Byte
        Dim muraWave() As Byte

        Dim s_rate As Double = 44100.0#
        Dim s_dt As Double
        Dim wave_size As Long
        Dim data_size As Long
        Dim bytes_per_sec As Long
        Dim riff_size As Long

        Dim t_f, s_a0, i_f, i_a0 As Double
        Dim s_d, i_d, t, s_env, i_env As Double
        Dim s_d_int, i_d_int As Integer
        Dim buffer_size As Long


        Dim s_wav As Integer
        Dim DefaultPathWaveFile As String

        Dim fadeout_time, fadeout_level, fadeout_end_time As Double
        Dim Knee_t As Double

        Dim i_From As Integer
        Dim fadeout_time_constant As Double
        Dim now_path As String
        Dim sound_duration As Double

        ' With one second at 44100 Hz there are 44100 frames of 4 bytes (two 16-bit channels), so
        ' data_size is 176400, riff_size is 176436 and buffer_size is 176444.
        sound_duration = 1.0#
        s_dt = 1 / s_rate
        wave_size = CLng(s_rate * sound_duration)
        data_size = wave_size * 4
        riff_size = data_size + 36
        bytes_per_sec = CLng(s_rate) * 4
        buffer_size = data_size + 44


        fadeout_level = 0.2
        fadeout_time = 0.15 * sound_duration

        Knee_t = fadeout_time
        fadeout_end_time = sound_duration
        ' The time constant is (1.0 - 0.15) / ln(5) ≈ 0.528 s, so exp(-(t - Knee_t)/constant)
        ' falls from 1 at the knee to exactly fadeout_level 0.2 at t = 1.0.
        fadeout_time_constant = -(fadeout_end_time - Knee_t) / Math.Log(fadeout_level)
        ReDim muraWave(buffer_size - 1)
        i_From = 0

        ' The 44-byte canonical WAV header: RIFF tag and size, WAVE tag, a 16-byte fmt chunk (PCM,
        ' 2 channels, 44100 Hz, 176400 bytes/s, block align 4, 16 bits), then the data tag and
        ' size.
        muraWave(0) = &H52
        muraWave(i_From + 1) = &H49
        muraWave(i_From + 2) = &H46
        muraWave(i_From + 3) = &H46
        Call change_byte(riff_size, b1, b2, b3, b4)
        i_From = 4
        muraWave(i_From) = b1
        muraWave(i_From + 1) = b2
        muraWave(i_From + 2) = b3
        muraWave(i_From + 3) = b4
        i_From = 8
        muraWave(i_From) = &H57
        muraWave(i_From + 1) = &H41
        muraWave(i_From + 2) = &H56
        muraWave(i_From + 3) = &H45
        i_From = 12
        muraWave(i_From) = &H66
        muraWave(i_From + 1) = &H6D
        muraWave(i_From + 2) = &H74
        muraWave(i_From + 3) = &H20
        i_From = 16
        muraWave(i_From) = &H10
        muraWave(i_From + 1) = &H0
        muraWave(i_From + 2) = &H0
        muraWave(i_From + 3) = &H0
        i_From = 20
        muraWave(i_From) = &H1
        muraWave(i_From + 1) = &H0
        muraWave(i_From + 2) = &H2
        muraWave(i_From + 3) = &H0
        ' s_rate is converted to Long here, and since 44100 exceeds 32767 change_byte takes its
        ' four-byte branch.
        Call change_byte(s_rate, b1, b2, b3, b4)
        i_From = 24
        muraWave(i_From) = b1
        muraWave(i_From + 1) = b2
        muraWave(i_From + 2) = b3
        muraWave(i_From + 3) = b4
        Call change_byte(bytes_per_sec, b1, b2, b3, b4)
        i_From = 28
        muraWave(i_From) = b1
        muraWave(i_From + 1) = b2
        muraWave(i_From + 2) = b3
        muraWave(i_From + 3) = b4
        i_From = 32
        muraWave(i_From) = &H4
        muraWave(i_From + 1) = &H0
        muraWave(i_From + 2) = &H10
        muraWave(i_From + 3) = &H0
        i_From = 36
        muraWave(i_From) = &H64
        muraWave(i_From + 1) = &H61
        muraWave(i_From + 2) = &H74
        muraWave(i_From + 3) = &H61
        Call change_byte(data_size, b1, b2, b3, b4)
        i_From = 40
        muraWave(i_From) = b1
        muraWave(i_From + 1) = b2
        muraWave(i_From + 2) = b3
        muraWave(i_From + 3) = b4


        Dim objFile As System.IO.FileStream

        DefaultPathWaveFile = "C:\e_SI\間欠音.wav"
        ' The header is built before this prompt, so cancelling the prompt discards it. InputBox
        ' returns an empty string on Cancel, which aborts the command. FileMode.Create overwrites
        ' any existing file.
        now_path = InputBox("Wave file data", "Generate wave file", DefaultPathWaveFile)
        If now_path = "" Then Exit Sub
        objFile = New System.IO.FileStream(now_path, System.IO.FileMode.Create, System.IO.FileAccess.Write)


        ' The left channel is a 2000 Hz tone with a 10 degree phase and the right is 3000 Hz at
        ' 130 degrees, both with amplitude 15000.
        t_f = 2000.0
        s_a0 = 15000
        s_d = 10.0 / 360 * 2 * pi
        i_f = 3000.0
        i_a0 = 15000
        i_d = 130.0 / 360 * 2 * pi


        ' Amplitudes above 32767 would overflow a 16-bit sample, so execution halts here under a
        ' debugger.
        If Math.Abs(s_a0) > 2 ^ 15 - 1 Or Math.Abs(i_a0) > 2 ^ 15 - 1 Then Stop

        t = -s_dt

        ' Starting at 43 with pre-increment puts the first sample byte at offset 44, right after
        ' the header. The last byte lands at 43 + 4 × 44100 = 176443, the final index of the
        ' buffer.
        i_From = 43
        For s_wav = 0 To wave_size - 1
            t += s_dt
            ' For the first 0.15 s both channels are held at 0.2 × 15000 = 3000 peak. At the knee
            ' the envelope jumps to 1 (peak 15000) and then decays.
            If t < Knee_t Then
                s_env = fadeout_level
                i_env = fadeout_level
            Else
                s_env = Math.Exp(-1 * (t - Knee_t) / fadeout_time_constant)
                i_env = s_env
            End If
            s_d_int = CInt(s_env * s_a0 * Math.Sin(2 * pi * t_f * t + s_d))
            i_d_int = CInt(i_env * i_a0 * Math.Sin(2 * pi * i_f * t + i_d))

            ' Only the low two bytes are used, written low byte first: left sample, then right
            ' sample, forming one 4-byte frame.
            Call change_byte(s_d_int, b1, b2, b3, b4)
            i_From += 1
            muraWave(i_From) = b1
            i_From += 1
            muraWave(i_From) = b2

            Call change_byte(i_d_int, b1, b2, b3, b4)
            i_From += 1
            muraWave(i_From) = b1
            i_From += 1
            muraWave(i_From) = b2
        Next s_wav

        objFile.Write(muraWave, 0, muraWave.Length)
        objFile.Close()

        Call pr(1, "Wave data generated", "filesize", buffer_size, "n_of_sampling", wave_size)
        Call pr(0, "Fileout")

    End Sub

    ''' <summary>
    ''' Splits a into little-endian bytes b1 (lowest) to b4. Values in -32768..32767 are treated as
    ''' 16-bit: negatives get 65536 added, giving two's complement (e.g. -1 gives b1 = b2 = 255),
    ''' and b3, b4 are zeroed. Larger values are split into four bytes. For example, 44100 gives b4
    ''' = 0, b3 = 0, b2 = 172, b1 = 68.
    ''' </summary>
    Public Sub change_byte(ByVal a As Long, ByRef b1 As Byte, ByRef b2 As Byte, ByRef b3 As Byte, ByRef b4 As Byte)

        If a >= -32768 And a <= 32767 Then
            If a < 0 Then a += 65536

            b2 = Int(a / 2 ^ 8)
            b1 = CByte(a - b2 * 2 ^ 8)
            b3 = 0
            b4 = 0

        Else

            ' A negative value below -32768 cannot be encoded, so the user is alerted and the exit
            ' handler ends the program.
            If a < 0 Then MsgBox("Negative long-tyte integer is not acceptable. a = " & a, Title:="Error at changebyte", Buttons:=vbCritical) : Call ExitToolStripMenuItem_Click(ExitToolStripMenuItem, New System.EventArgs())

            b4 = Int(a / 2 ^ 24)
            a -= b4 * 2 ^ 24
            b3 = Int(a / 2 ^ 16)
            a -= b3 * 2 ^ 16
            b2 = Int(a / 2 ^ 8)
            b1 = CByte(a - b2 * 2 ^ 8)


        End If

    End Sub



    ''' <summary>
    ''' Stops the timer, then stops, saves to PathWaveFile, and closes the MCI device opened under
    ''' the alias "file" before End terminates the process.
    ''' </summary>
    Private Sub ExitToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExitToolStripMenuItem.Click
        Timer1.Enabled = False
        Call mciSendString("stop file", "", 0, 0)             '停止
        Call mciSendString("save file " & Chr(34) & PathWaveFile & Chr(34), "", 0, 0)
        Call mciSendString("close file", "", 0, 0)
        End
    End Sub
    ''' <summary>
    ''' i_license ends as 1 on a matching licence file and 0 on a mismatch. It stays 999 if the
    ''' error block is reached. err_date records the last stage reached, so the error message can
    ''' report where it failed.
    ''' </summary>
    Public Sub Licensing_process(ByRef i_license)

        Dim ret, cpuid, err_date As Integer
        Dim lispec_num As Long
        Dim lis_code As String
        Dim ss1, ss2, sss, ssDiskA_s_No, SDN As String
        Dim retSDN As Integer
        Dim iSDN, isdn2, isdn3, isdn4, isdn5, isdn6 As Integer
        Dim SDN1, SDN2, SDN3, SDN4, SDN5, SDN6 As String

        On Error GoTo error_process
        i_license = 999
        err_date = 2

        ' The batch file exists only to redirect ipconfig /all output into disk_sr.txt. Shell
        ' waits up to 3000 ms for it to finish.
        FileOpen(1, Working_dir & "\mc.bat", OpenMode.Output)
        PrintLine(1, "ipconfig /all > " & Chr(34) & Working_dir & "\disk_sr.txt" & Chr(34))
        FileClose(1)

        err_date = 3
        cpuid = Shell(Chr(34) & Working_dir & "\mc.bat" & Chr(34), AppWinStyle.MinimizedFocus, True, 3000)
        err_date = 4
        FileOpen(1, Working_dir & "\disk_sr.txt", OpenMode.Input)
        ssDiskA_s_No = ""
        ' Input reads comma-delimited fields, so the whole file is concatenated into one string
        ' without its separators.
        Do
            Input(1, SDN)
            ssDiskA_s_No += SDN
        Loop Until EOF(1)
        FileClose(1)
        err_date = 5
        ' Either the English or the localized label locates the adapter address. If neither is
        ' present, the error block is entered with stage 6 or 7, depending on the last field read.
        If InStr(1, ssDiskA_s_No, "Physical Address", CompareMethod.Text) Then
            retSDN = InStr(1, ssDiskA_s_No, "Physical Address", CompareMethod.Text)
        ElseIf InStr(1, ssDiskA_s_No, "物理アドレス", CompareMethod.Text) Then
            retSDN = InStr(1, ssDiskA_s_No, "物理アドレス", CompareMethod.Text)
        ElseIf Mid(SDN, 1, 1) = "F" Then
            err_date = 6
            GoTo error_process
        Else
            err_date = 7
            GoTo error_process
        End If
        err_date = 8
        ' The first dash after the label is assumed to sit two characters into an address of the
        ' form XX-XX-XX-XX-XX-XX, so 17 characters are taken from two before it. If no dash is
        ' found, control falls through to the error block.
        retSDN = InStr(retSDN, ssDiskA_s_No, "-")

        If retSDN <> 0 Then

            ssDiskA_s_No = Mid(ssDiskA_s_No, retSDN - 2, 17)
            err_date = 9
            ' Both temporary files are overwritten with placeholder text once the address has been
            ' extracted.
            FileOpen(1, Working_dir & "\disk_sr.txt", OpenMode.Output)
            PrintLine(1, "Finished disk_sr.txt")
            FileClose(1)
            err_date = 10
            FileOpen(1, Working_dir & "\mc.bat", OpenMode.Output)
            PrintLine(1, "Finished.")
            FileClose(1)
            err_date = 11
            ' The six hex pairs at positions 1, 4, 7, 10, 13 and 16 are parsed and summed, giving
            ' a total between 0 and 1530.
            SDN1 = Mid(ssDiskA_s_No, 1, 2)
            iSDN = CInt("&H" & SDN1)
            SDN2 = Mid(ssDiskA_s_No, 4, 2)
            isdn2 = CInt("&H" & SDN2)
            SDN3 = Mid(ssDiskA_s_No, 7, 2)
            isdn3 = CInt("&H" & SDN3)
            SDN4 = Mid(ssDiskA_s_No, 10, 2)
            isdn4 = CInt("&H" & SDN4)
            SDN5 = Mid(ssDiskA_s_No, 13, 2)
            isdn5 = CInt("&H" & SDN5)
            SDN6 = Mid(ssDiskA_s_No, 16, 2)
            isdn6 = CInt("&H" & SDN6)
            ret = iSDN + isdn2 + isdn3 + isdn4 + isdn5 + isdn6

            ' For example, a sum of 100 gives log10 = 2, so the expected code is Int(2 ×
            ' 1234567890 + 17) = 2469135797.
            lispec_num = Int(Math.Log10(ret) * 1234567890 + 17)

            err_date = 12
            FileOpen(1, Working_dir & "\license_soundintencity.lic", OpenMode.Input)
            Input(1, ss1)
            FileClose(1)
            lis_code = ss1

            If CLng(lis_code) = lispec_num Then
                i_license = 1
            Else
                i_license = 0
                ss2 = "To purchase license file, send the license code to info@acoustics-vendor.example" & vbCrLf & vbCrLf
                ss2 = ss2 & "License code"
                ' The prompt is prefilled with the address sum, so the user can copy it when
                ' requesting a licence file.
                ss2 = InputBox(ss2, "Sound source detector and Sound intensity indicator", ret & ",  info@acoustics-vendor.example")
            End If

            Exit Sub
        End If
error_process:
        FileClose(1)
        sss = Err.Description & vbCrLf
        sss = sss & "Err_position = " & err_date & vbCrLf & vbCrLf
        sss += "Get screenshot of this error message." & vbCrLf
        sss += "And send screenshot image to this address."


        ss2 = InputBox(sss, "Data extraction for Fusion360", "support@structure-tools.example")


    End Sub

    ''' <summary>
    ''' A_weight_sw holds 1 for off and 2 for on. Any other value leaves both the menu check and the
    ''' label unchanged.
    ''' </summary>
    Private Sub A_Weight_Ch1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles A_Weight_Ch1.Click
        If A_weight_sw(1) = 1 Then
            A_weight_sw(1) = 2
            A_Weight_Ch1.Checked = True
            A_weigh_str(1) = "On"
        ElseIf A_weight_sw(1) = 2 Then
            A_weight_sw(1) = 1
            A_Weight_Ch1.Checked = False
            A_weigh_str(1) = "Off"
        End If

    End Sub

    Private Sub A_Weight_Ch2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles A_Weight_Ch2.Click
        If A_weight_sw(2) = 1 Then
            A_weight_sw(2) = 2
            A_Weight_Ch2.Checked = True
            A_weigh_str(2) = "On"
        ElseIf A_weight_sw(2) = 2 Then
            A_weight_sw(2) = 1
            A_Weight_Ch2.Checked = False
            A_weigh_str(2) = "Off"
        End If
    End Sub

    Private Sub Averaging_NumericUpDown2_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Averaging_NumericUpDown2.ValueChanged
    End Sub

    Private Sub Measurement_Period_Factor_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Measurement_Period_Factor.Click
        Dim input_str As String
        ' Non-numeric input, including the empty string from Cancel, leaves the factor and
        ' interval unchanged.
        input_str = InputBox("New measurement period factor.", "Change measurement period factor", measurement_period)
        If Not IsNumeric(input_str) Then Exit Sub
        measurement_period = CDbl(input_str)
        If trigger_switch = 1 Then
            ' The interval in milliseconds is the duration of one FFT frame at the reduced rate
            ' multiplied by the factor. It is tripled when trigger_switch is 1.
            Timer1.Interval = 3 * CInt(s_dt_R * FFTWaveSize * measurement_period * 1000)
        Else
            Timer1.Interval = CInt(s_dt_R * FFTWaveSize * measurement_period * 1000)
        End If
        Measurement_Period_Factor.Text = "Measurement period factor " & measurement_period & " [-]"
    End Sub
    ''' <summary>
    ''' Returns degrees. Inputs up to 1.1 beyond the range -1..1 are clamped to 0 or 180, and
    ''' anything farther out returns 999 as a marker. For example, 0.5 gives 60.
    ''' </summary>
    Public Function Arc_cosine(ByVal x As Double) As Double

        If Math.Abs(x) > 1.1 Then
            Arc_cosine = 999.0#
        ElseIf x < -1.1 Then
            Arc_cosine = 999.0#
        ElseIf x > 1.0 Then
            Arc_cosine = 0.0
        ElseIf x < -1.0 Then
            Arc_cosine = 180.0
        Else
            Arc_cosine = Math.Acos(x) * 180.0# / pi
        End If
    End Function

    Private Sub Fileout_data_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Fileout_data.Click
        ' analysis_sw selects the exporter: 1 for FFT, 2 for sound intensity, 3 for transfer
        ' function.
        If analysis_sw = 1 Then
            FileoutFFTData_Click(FileoutFFTData, New System.EventArgs())
        ElseIf analysis_sw = 2 Then
            Fileout_Sound_Intensity_Data_Click(Fileout_Sound_Intensity_Data, New System.EventArgs())
        ElseIf analysis_sw = 3 Then
            Fileout_Transfer_Function_Data_Click(Fileout_Transfer_Function_Data, New System.EventArgs())
        Else
            MsgBox("Unexpected analysis_sw, analysis_sw = " & analysis_sw, Title:="Error at Fileout_data_Click", Buttons:=vbCritical)
        End If


    End Sub

    Private Sub Test_LPF_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Test_LPF.Click
        Dim t_LP, d_LP, t_No1, t_f_No1, d_STE, U0_LP, fc_LP1, fc_LP2 As Double


        mono_ste = 2
        s_rate = 44100.0#
        s_dt = 1 / s_rate
        Dim decimation As Long
        ' For example, a requested rate of 11025 gives decimation 4, so s_rate_R is 11025 and
        ' s_dt_R is about 90.7 µs.
        decimation = Int(s_rate / Request_sumpling_ratio)
        s_rate_R = s_rate / decimation
        s_dt_R = 1 / s_rate_R

        Dim f_s, dt As Double
        Dim i_wave As Long

        f_s = s_rate_R
        dt = 1 / f_s
        U0_LP = 10000.0#
        t_f_No1 = 0.0 * dt
        fc_LP1 = 5000
        t_LP = FFTWaveSize * dt
        fc_LP2 = fc_LP1 + 50
        ' d_LP changes linearly with time, giving fc_LP1 (5000 Hz) at t = 0 and fc_LP2 (5050 Hz)
        ' at t = t_LP, one FFT frame later.
        d_STE = (fc_LP2 - fc_LP1) / (t_LP - t_f_No1)

        For i_wave = 1 To 2348
            ' The first 199 samples have negative times, so the sweep begins before t = 0. Both
            ' channels receive the identical chirp.
            t_No1 = (i_wave - 200) * dt
            d_LP = d_STE * (t_No1 - t_LP) + fc_LP2

            wave_d_R(i_wave, 1) = U0_LP * Math.Sin(2 * pi * d_LP * t_No1)
            wave_d_R(i_wave, 2) = U0_LP * Math.Sin(2 * pi * d_LP * t_No1)
        Next i_wave
        ' After the loop the counter has moved one past 2348, so n_of_data_R becomes 2349.
        n_of_data_R = i_wave

        wave_d_R_max(1) = U0_LP
        wave_d_R_max(2) = U0_LP
        wave_d_R_min(1) = -U0_LP
        wave_d_R_min(2) = -U0_LP

    End Sub


    Sub generate_sampling_data()
        Dim wav_Re, fc, rad_fc, t_wav As Double
        Dim k As Long

        ' Fills 12288 samples of a 5 kHz sine with amplitude 10000 at 44.1 kHz into both channels
        ' starting at t = 0, and sets the max/min bounds to ±10000.
        n_of_data = 12288
        fc = 5000.0#
        wav_Re = 10000.0#
        rad_fc = 2 * pi * fc
        s_rate = 44100.0#
        s_dt = 1 / s_rate

        For k = 1 To n_of_data
            t_wav = (k - 1) * s_dt
            wave_d(k, 1) = wav_Re * Math.Sin(rad_fc * t_wav)
            wave_d(k, 2) = wav_Re * Math.Sin(rad_fc * t_wav)
        Next k
        wave_d_max(1) = wav_Re
        wave_d_max(2) = wav_Re
        wave_d_min(1) = -wav_Re
        wave_d_min(2) = -wav_Re

    End Sub


    Private Sub PictureBox2_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox2.MouseDown
        Dim xpos, ypos, freq As Integer
        xpos = e.X
        ypos = e.Y

        ' Maps the click's x pixel linearly onto a frequency axis of WaveSize - 1 bins, each
        ' s_rate_R / FFTWaveSize Hz wide, spread across p2_Lx pixels.
        freq = CInt(xpos * (s_rate_R / FFTWaveSize * (WaveSize - 1)) / p2_Lx)
        MsgBox(Format(freq, "0") & " [Hz]", Title:="Freaency")


    End Sub

End Class
