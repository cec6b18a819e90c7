' Implements the analysis modes of a two-channel sound analyser. Menu handlers set analysis_sw to
' FFT (1), sound intensity (2) or transfer function (3) and relabel the indicator. Timer1_FFT and
' Timer1_Sound_intensity take a trigger point, run FFT2048 on both channels and either show each
' frame alone or build a running mean over averaging_n frames in shared accumulator arrays.
' cal_Sound_Intensity turns the two spectra into per-bin intensity and arrival-angle cosine. A
' test handler fills wave_d_R with a synthetic two-microphone signal, and the settings handlers
' change the sound speed and microphone spacing that this signal and the intensity calculation
' both use.
Imports System.Threading
Imports System.Media
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Builds a synthetic stereo block in wave_d_R from two tones: 1100 Hz (amplitude 3000, phase
    ''' 10 deg) and 700 Hz (amplitude 2000, phase 130 deg). Channel 2 is shifted per tone by the
    ''' travel time across the microphone spacing for arrival angles of 30 and 130 degrees, so the
    ''' intensity analysis can be checked against known directions.
    ''' </summary>
    Private Sub Test_Sound_Intensity_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Test_Sound_Intensity.Click
        '2013/4/23
        mono_ste = 2
        '2013/4/23

        s_rate = 44100.0
        s_dt = 1.0 / s_rate

        Dim j, jc As Long
        ' jc is the integer decimation step from 44.1 kHz, and s_rate_R is the rate this step
        ' actually gives. A request of 11025 gives jc = 4 and s_rate_R = 11025. A request of 10000
        ' also gives jc = 4 and 11025, because Int truncates 4.41.
        jc = Int(s_rate / Request_sumpling_ratio)
        s_rate_R = s_rate / jc
        s_dt_R = 1.0 / s_rate_R

        Dim f1, ph1, t1, f2, ph2, t2, x1t1, x2t1, x2t2 As Double
        Dim theta_deg, theta_rad, tau1_1, tau1_2 As Double
        theta_deg = 30.0
        theta_rad = theta_deg * pi / 180.0
        ' Plane-wave delay between the microphones is d*cos(theta)/c. With d = 0.05 m and c =
        ' 343.7 m/s, 30 deg gives about 1.26e-4 s and 130 deg about -9.35e-5 s, so the two tones
        ' are shifted in opposite directions.
        tau1_1 = (Diatance_mic * Math.Cos(theta_rad)) / sound_c
        theta_deg = 130.0
        theta_rad = theta_deg * pi / 180.0
        tau1_2 = (Diatance_mic * Math.Cos(theta_rad)) / sound_c

        'f1, ph1
        f1 = 1100
        ' t1 and t2 hold angular frequencies (2*pi*f), not times.
        t1 = 2.0 * pi * f1
        ph1 = 10.0 * pi / 180.0

        'f2, ph2
        f2 = 700
        t2 = 2.0 * pi * f2
        ph2 = 130.0 * pi / 180.0


        ' Writes samples 1 to 2348 at the reduced rate. Sample 200 is time zero for microphone 1,
        ' so earlier samples have negative time.
        For j = 1 To 2348
            x1t1 = (j - 200) * s_dt_R    't of 1st microphone
            wave_d_R(j, 1) = 3000 * Math.Cos(t1 * x1t1 + ph1) + 2000 * Math.Cos(t2 * x1t1 + ph2)
            x2t1 = x1t1 + tau1_1
            x2t2 = x1t1 + tau1_2
            ' Each tone in channel 2 gets its own time shift, which is what gives the two
            ' frequencies different directions in the intensity result.
            wave_d_R(j, 2) = 3000 * Math.Cos(t1 * x2t1 + ph1) + 2000 * Math.Cos(t2 * x2t2 + ph2)

        Next j
        ' After the For loop j is 2349, one past the last written sample, and that value becomes
        ' the sample count.
        n_of_data_R = j

        '2011/4/12
        wave_d_R_max(1) = 3000.0
        wave_d_R_max(2) = 2000.0
        wave_d_R_min(1) = -3000.0
        wave_d_R_min(2) = -2000.0

    End Sub


    ''' <summary>
    ''' Selects plain FFT analysis, ticks only this mode's menu item, restores the standard
    ''' indicator scale and the ±200 deg phase axis, and warns when either channel's A-weight switch
    ''' holds 2.
    ''' </summary>
    Private Sub FFT_mode_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FFT_mode.Click
        analysis_sw = 1

        FFT_mode.Checked = True
        Sound_Intensity_mode.Checked = False
        Transfer_Function_mode.Checked = False

        indicator_scale = indicator_scale_BK

        Analysis.Text = "Mode (FFT)"
        Label14.Visible = False         'SI overall
        Label15.Visible = True
        Label17.Visible = True
        Label5.Text = "200 [deg]"
        Label6.Text = "-200 [deg]"
        Label20.Text = "Phase"
        '2013/6/15
        If A_weight_sw(1) = 2 Or A_weight_sw(2) = 2 Then
            MsgBox("Please pay attention that A-weight switches are set.", MsgBoxStyle.OkOnly, "FFT mode")
        End If
    End Sub

    ''' <summary>
    ''' Selects sound intensity analysis. The indicator axis becomes ±indicator_scale_for_SI with
    ''' one decimal, so a scale of 1.5 shows as "1.5 [-]" and "-1.5 [-]".
    ''' </summary>
    Private Sub Sound_Intensity_mode_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Sound_Intensity_mode.Click
        Dim j As Integer

        analysis_sw = 2

        FFT_mode.Checked = False
        Sound_Intensity_mode.Checked = True
        Transfer_Function_mode.Checked = False

        Analysis.Text = "Mode (Sound intensity)"
        indicator_scale = indicator_scale_for_SI                '2012/4/29
        Label14.Visible = True
        Label14.Text = "SI overall"
        Label15.Visible = False
        Label17.Visible = False
        Label5.Text = Format(indicator_scale_for_SI, "0.0") & " [-]"                '2012/4/29
        Label6.Text = Format(-1.0 * indicator_scale_for_SI, "0.0") & " [-]"         '2012/4/29
        Label20.Text = "SI transient"
        '2012/08/20
        For j = 1 To 20
            cos_theta_history(j) = 0.0
        Next j
    End Sub

    ''' <summary>
    ''' Selects transfer function analysis with the same display setup as FFT mode. Only channel 1's
    ''' A-weight switch triggers a warning, since channel 1 is the numerator.
    ''' </summary>
    Private Sub Transfer_Function_mode_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Transfer_Function_mode.Click
        analysis_sw = 3
        Dim B_message As String
        FFT_mode.Checked = False
        Sound_Intensity_mode.Checked = False
        Transfer_Function_mode.Checked = True
        Analysis.Text = "Mode (Transfer function)"
        indicator_scale = indicator_scale_BK

        Label14.Visible = False         'SI overall
        Label15.Visible = True
        Label17.Visible = True
        Label5.Text = "200 [deg]"
        Label6.Text = "-200 [deg]"
        Label20.Text = "Phase"
        '2013/6/15
        If A_weight_sw(1) = 2 Then
            B_message = "Ch1 signal is numerator in transfer function calculation." + vbCrLf
            B_message = B_message & "It is recommended to cancel A-weight mode of ch1. "
            MsgBox(B_message, MsgBoxStyle.OkOnly, "Transfer Function mode")
        End If
    End Sub

    ''' <summary>
    ''' Handles one acquired block in FFT mode. averaging_status 2 shows each frame alone, 1
    ''' accumulates a running mean, and any other value ends the program after a message.
    ''' averaging_finished is 1 only on the call that completes the last averaged frame.
    ''' </summary>
    Public Sub Timer1_FFT(ByVal trigger_point As Long, ByRef averaging_finished As Integer)
        Dim a As Double
        Dim j, jj, jjj, jjjj As Integer
        averaging_finished = 0

        ' The test is strict. With n_of_data_R = 3000 and FFTWaveSize = 2048, a trigger_point of
        ' 900 leaves 2100 samples and is processed. A trigger_point of 1000 leaves exactly 2048
        ' and falls to the redraw branch.
        If n_of_data_R - trigger_point > FFTWaveSize Then
            If averaging_status = 2 Then
                FFT2048(trigger_point, 1)
                FFT2048(trigger_point, 2)

                If Log_sw = 1 Then
                    Display_freq(1, averaging_status)
                ElseIf Log_sw = 2 Then
                    Display_freq_Log(1, averaging_status)
                Else
                    MsgBox("Unexpected Log_sw, Log_sw = " & Log_sw, MsgBoxStyle.Critical, "Error at Timer1_FFT")
                    ExitToolStripMenuItem_Click(ExitToolStripMenuItem, New System.EventArgs())
                End If
            ElseIf averaging_status = 1 Then
                ' averaging_count includes this frame. Once it passes averaging_n, neither branch
                ' below runs, so further calls compute and draw nothing.
                averaging_count = averaging_count + 1

                If averaging_count < averaging_n Then
                    FFT2048(trigger_point, 1)
                    FFT2048(trigger_point, 2)

                    For j = 1 To WaveSize
                        ' The *_ave arrays keep totals across calls, so they must start at zero
                        ' before the first averaged frame.
                        Abs_FFT_ave(j, 1) = Abs_FFT_ave(j, 1) + Abs_FFT(j, 1)
                        Abs_FFT_ave(j, 2) = Abs_FFT_ave(j, 2) + Abs_FFT(j, 2)
                        Re_FFT_ave(j, 1) = Re_FFT_ave(j, 1) + Re_FFT(j, 1)
                        Re_FFT_ave(j, 2) = Re_FFT_ave(j, 2) + Re_FFT(j, 2)
                        Im_FFT_ave(j, 1) = Im_FFT_ave(j, 1) + Im_FFT(j, 1)
                        Im_FFT_ave(j, 2) = Im_FFT_ave(j, 2) + Im_FFT(j, 2)
                    Next j

                    ' The current overall value is added to the sum before it is overwritten by
                    ' the mean. Doing these steps the other way round would fold the previous mean
                    ' back into the total.
                    Overall_FFT_sum(1) += Overall_FFT(1)   '2012/08/20
                    Overall_FFT_sum(2) += Overall_FFT(2)   '2012/08/20

                    ' The plain arrays are replaced by the mean so the display shows the average
                    ' so far. On the third frame a = 3, and each value is its total divided by 3.
                    a = averaging_count
                    For jj = 1 To WaveSize
                        Abs_FFT(jj, 1) = Abs_FFT_ave(jj, 1) / a
                        Abs_FFT(jj, 2) = Abs_FFT_ave(jj, 2) / a
                        Re_FFT(jj, 1) = Re_FFT_ave(jj, 1) / a
                        Re_FFT(jj, 2) = Re_FFT_ave(jj, 2) / a
                        Im_FFT(jj, 1) = Im_FFT_ave(jj, 1) / a
                        Im_FFT(jj, 2) = Im_FFT_ave(jj, 2) / a
                        ' Phase comes from the averaged real and imaginary parts rather than from
                        ' averaging angles, so it is the phase of the mean complex spectrum.
                        Ang_FFT(jj, 1) = ang_comp(Re_FFT(jj, 1), Im_FFT(jj, 1))
                        Ang_FFT(jj, 2) = ang_comp(Re_FFT(jj, 2), Im_FFT(jj, 2))
                    Next jj

                    Overall_FFT(1) = Overall_FFT_sum(1) / a
                    Overall_FFT(2) = Overall_FFT_sum(2) / a

                    If Log_sw = 1 Then
                        Display_freq(1, averaging_status)   '2012/5/4
                    ElseIf Log_sw = 2 Then
                        Display_freq_Log(1, averaging_status)
                    Else
                        MsgBox("Unexpected Log_sw, Log_sw = " & Log_sw, MsgBoxStyle.Critical, "Error at Timer1_FFT")
                        ExitToolStripMenuItem_Click(ExitToolStripMenuItem, New System.EventArgs())
                    End If
                ElseIf averaging_count = averaging_n Then
                    FFT2048(trigger_point, 1)
                    FFT2048(trigger_point, 2)

                    For jjj = 1 To WaveSize
                        Abs_FFT_ave(jjj, 1) = Abs_FFT_ave(jjj, 1) + Abs_FFT(jjj, 1)
                        Abs_FFT_ave(jjj, 2) = Abs_FFT_ave(jjj, 2) + Abs_FFT(jjj, 2)
                        Re_FFT_ave(jjj, 1) = Re_FFT_ave(jjj, 1) + Re_FFT(jjj, 1)
                        Re_FFT_ave(jjj, 2) = Re_FFT_ave(jjj, 2) + Re_FFT(jjj, 2)
                        Im_FFT_ave(jjj, 1) = Im_FFT_ave(jjj, 1) + Im_FFT(jjj, 1)
                        Im_FFT_ave(jjj, 2) = Im_FFT_ave(jjj, 2) + Im_FFT(jjj, 2)
                    Next jjj
                    Overall_FFT_sum(1) += Overall_FFT(1)   '2012/08/20
                    Overall_FFT_sum(2) += Overall_FFT(2)   '2012/08/20

                    a = averaging_count
                    For jjjj = 1 To WaveSize
                        Abs_FFT(jjjj, 1) = Abs_FFT_ave(jjjj, 1) / a
                        Abs_FFT(jjjj, 2) = Abs_FFT_ave(jjjj, 2) / a
                        Re_FFT(jjjj, 1) = Re_FFT_ave(jjjj, 1) / a
                        Re_FFT(jjjj, 2) = Re_FFT_ave(jjjj, 2) / a
                        Im_FFT(jjjj, 1) = Im_FFT_ave(jjjj, 1) / a
                        Im_FFT(jjjj, 2) = Im_FFT_ave(jjjj, 2) / a
                        Ang_FFT(jjjj, 1) = ang_comp(Re_FFT(jjjj, 1), Im_FFT(jjjj, 1))
                        Ang_FFT(jjjj, 2) = ang_comp(Re_FFT(jjjj, 2), Im_FFT(jjjj, 2))
                    Next jjjj

                    Overall_FFT(1) = Overall_FFT_sum(1) / a
                    Overall_FFT(2) = Overall_FFT_sum(2) / a

                    ' Status 3 marks the finished state while the timer is stopped, Measure_Click
                    ' is invoked and the final mean is drawn. Status is then set to 2 before
                    ' Averaging_Click is invoked.
                    averaging_status = 3
                    Timer1.Enabled = False
                    Measure_Click(Measure, New System.EventArgs())
                    If Log_sw = 1 Then
                        Display_freq(1, averaging_status)   '2012/5/4
                    ElseIf Log_sw = 2 Then
                        Display_freq_Log(1, averaging_status)
                    Else
                        MsgBox("Unexpected Log_sw, Log_sw = " & Log_sw, MsgBoxStyle.Critical, "Error at Timer1_FFT")
                        ExitToolStripMenuItem_Click(ExitToolStripMenuItem, New System.EventArgs())
                    End If
                    averaging_status = 2
                    Averaging_Click(Averaging, New System.EventArgs())
                    averaging_finished = 1
                End If
            Else
                MsgBox("Unexpected averaging_status, averaging_status = " & averaging_status, MsgBoxStyle.Critical, "Error at Timer1_FFT")
                ExitToolStripMenuItem_Click(ExitToolStripMenuItem, New System.EventArgs())
            End If
        Else
            '2012/07/31
            If Log_sw = 1 Then
                Display_freq(2, averaging_status)   '2012/5/4
            ElseIf Log_sw = 2 Then
                Display_freq_Log(2, averaging_status)
            Else
                MsgBox("Unexpected Log_sw, Log_sw = " & Log_sw, MsgBoxStyle.Critical, "Error at Timer1_FFT")
                ExitToolStripMenuItem_Click(ExitToolStripMenuItem, New System.EventArgs())
            End If
        End If

    End Sub

    ''' <summary>
    ''' Sound intensity counterpart of Timer1_FFT, with the same data test and averaging states.
    ''' Each processed frame goes through cal_Sound_Intensity and pushes its peak-bin cosine into
    ''' cos_theta_history. Log scale is refused: Log_sw = 2 is reported through pr and reset to 1
    ''' before drawing.
    ''' </summary>
    Public Sub Timer1_Sound_intensity(ByVal trigger_point As Long, ByRef averaging_finished As Integer)
        Dim j, jj, jjj As Long
        Dim a As Double

        averaging_finished = 0

        If n_of_data_R - trigger_point > FFTWaveSize Then
            If averaging_status = 2 Then
                FFT2048(trigger_point, 1)
                FFT2048(trigger_point, 2)

                cal_Sound_Intensity()

                '2012/08/20
                For j = 20 To 2 Step -1
                    cos_theta_history(j) = cos_theta_history(j - 1)
                Next j
                cos_theta_history(1) = cos_theta
                '2012/08/20

                If Log_sw = 1 Then                  '2012/5/1
                    Display_Sound_intensity(1, averaging_status)
                ElseIf Log_sw = 2 Then             '2012/5/1
                    pr(1, "Log scale is inhibit in sound intensity mode.", "Log_sw is changed to 1.")   '2012/5/1
                    pr(0, "Fileout")                   '2012/5/1
                    Log_sw = 1                          '2012/5/1
                    Display_Sound_intensity(1, averaging_status)     '2012/5/1
                Else
                    MsgBox("Unexpected Log_sw, Log_sw = " & Log_sw, MsgBoxStyle.Critical, "Error at Timer1_Sound_intensity")
                    ExitToolStripMenuItem_Click(ExitToolStripMenuItem, New System.EventArgs())
                End If

            ElseIf averaging_status = 1 Then
                averaging_count = averaging_count + 1

                If averaging_count < averaging_n Then
                    FFT2048(trigger_point, 1)
                    FFT2048(trigger_point, 2)
                    cal_Sound_Intensity()

                    '2012/08/20
                    For j = 20 To 2 Step -1
                        cos_theta_history(j) = cos_theta_history(j - 1)
                    Next j
                    ' The history gets this frame's own cosine before cos_theta is replaced by the
                    ' running mean below.
                    cos_theta_history(1) = cos_theta
                    '2012/08/20

                    For j = 1 To WaveSize
                        ' After cal_Sound_Intensity, Abs_FFT(j, 1) holds intensity rather than
                        ' magnitude, so this sums intensity per bin along with the per-bin cosine.
                        Abs_FFT_ave(j, 1) = Abs_FFT_ave(j, 1) + Abs_FFT(j, 1)
                        Ang_FFT_ave(j, 1) = Ang_FFT_ave(j, 1) + Ang_FFT(j, 1)
                        SI_costh_ave(j) = SI_costh_ave(j) + SI_costh(j)
                    Next j

                    '2012/07/23
                    a = averaging_count
                    ' Overall intensity, peak angle and peak cosine are each added to their sum
                    ' and then replaced by the mean over a frames, in the same order as the
                    ' spectra.
                    SI_overall_sum += SI_overall    '2012/08/20
                    SI_overall = SI_overall_sum / a  '2012/08/20
                    theta_sum += theta              '2012/08/20
                    theta = theta_sum / a           '2012/08/20
                    cos_theta_sum += cos_theta      '2012/08/20
                    cos_theta = cos_theta_sum / a   '2012/08/20

                    '2011/4/25
                    For jj = 1 To WaveSize
                        Abs_FFT(jj, 1) = Abs_FFT_ave(jj, 1) / a
                        SI_costh(jj) = SI_costh_ave(jj) / a
                        ' The angle per bin is recomputed from the averaged cosine rather than
                        ' averaged directly.
                        Ang_FFT(jj, 1) = Arc_cosine(SI_costh(jj))
                    Next jj

                    If Log_sw = 1 Then
                        Display_Sound_intensity(1, averaging_status)      '2012/5/1
                    ElseIf Log_sw = 2 Then             '2012/5/1
                        pr(1, "Log scale is inhibit in sound intensity mode.", "Log_sw is changed to 1.")   '2012/5/1
                        pr(0, "Fileout")                   '2012/5/1
                        Log_sw = 1                          '2012/5/1
                        Display_Sound_intensity(1, averaging_status)     '2012/5/1
                    Else
                        MsgBox("Unexpected Log_sw, Log_sw = " & Log_sw, MsgBoxStyle.Critical, "Error at Timer1_Sound_intensity")
                        ExitToolStripMenuItem_Click(ExitToolStripMenuItem, New System.EventArgs())
                    End If
                ElseIf averaging_count = averaging_n Then
                    FFT2048(trigger_point, 1)
                    FFT2048(trigger_point, 2)
                    cal_Sound_Intensity()

                    '2012/08/20
                    For j = 20 To 2 Step -1
                        cos_theta_history(j) = cos_theta_history(j - 1)
                    Next j
                    cos_theta_history(1) = cos_theta
                    '2012/08/20

                    For j = 1 To WaveSize
                        Abs_FFT_ave(j, 1) = Abs_FFT_ave(j, 1) + Abs_FFT(j, 1)
                        SI_costh_ave(j) = SI_costh_ave(j) + SI_costh(j)
                    Next j

                    '2012/07/23
                    a = averaging_count
                    SI_overall_sum += SI_overall    '2012/08/20
                    SI_overall = SI_overall_sum / a  '2012/08/20
                    theta_sum += theta              '2012/08/20
                    theta = theta_sum / a           '2012/08/20
                    cos_theta_sum += cos_theta      '2012/08/20
                    cos_theta = cos_theta_sum / a   '2012/08/20

                    '2011/4/25
                    For jjj = 1 To WaveSize
                        Abs_FFT(jjj, 1) = Abs_FFT_ave(jjj, 1) / a
                        SI_costh(jjj) = SI_costh_ave(jjj) / a
                        Ang_FFT(jjj, 1) = Arc_cosine(SI_costh(jjj))
                    Next jjj

                    ' The closing steps match Timer1_FFT, except that this display call does not
                    ' check Log_sw.
                    averaging_status = 3
                    Timer1.Enabled = False
                    Measure_Click(Measure, New System.EventArgs())
                    Display_Sound_intensity(1, averaging_status)          '2012/5/1
                    averaging_status = 2
                    Averaging_Click(Averaging, New System.EventArgs())
                    averaging_finished = 1
                End If
            Else
                MsgBox("Unexpected averaging_status, averaging_status = " & averaging_status, MsgBoxStyle.Critical, "Error at Timer1_Sound_intensity")
                ExitToolStripMenuItem_Click(ExitToolStripMenuItem, New System.EventArgs())
            End If
        Else
            '2012/08/20
            For j = 20 To 2 Step -1
                cos_theta_history(j) = cos_theta_history(j - 1)
            Next j
            cos_theta_history(1) = cos_theta_history(2)
            '2012/08/20
            If Log_sw = 1 Then
                Display_Sound_intensity(2, averaging_status)
            ElseIf Log_sw = 2 Then             '2012/5/1
                pr(1, "Log scale is inhibit in sound intensity mode.", "Log_sw is changed to 1.")   '2012/5/1
                pr(0, "Fileout")                   '2012/5/1
                Log_sw = 1                          '2012/5/1
                Display_Sound_intensity(2, averaging_status)     '2012/5/1
            Else
                MsgBox("Unexpected Log_sw, Log_sw = " & Log_sw, MsgBoxStyle.Critical, "Error at Timer1_Sound_intensity")
                ExitToolStripMenuItem_Click(ExitToolStripMenuItem, New System.EventArgs())
            End If

        End If

    End Sub


    ''' <summary>
    ''' Computes per-bin intensity and arrival-angle cosine for bins at or above Freq_limit_SI and
    ''' sums the intensity into SI_overall. The strongest bin's values are copied into theta,
    ''' cos_theta and max_FFT_freq(1). Abs_FFT(j, 1), Ang_FFT(j, 1) and SI_costh(j) are overwritten
    ''' for every bin, so callers read them afterwards as intensity, angle and cosine.
    ''' </summary>
    Public Sub cal_Sound_Intensity()
        Dim j, jj As Long
        Dim FFT_max_abs As Double
        Dim w As Double

        ' Searches both channels for the peak, but only in bins strictly above Freq_limit_SI. The
        ' search starts from channel 1's bin 1, so if no bin above the limit is larger, jj stays
        ' 1. It must run before the loop below replaces Abs_FFT(j, 1) with intensity.
        j = 1
        jj = j
        FFT_max_abs = Math.Abs(Abs_FFT(j, 1))
        For j = 2 To WaveSize
            If Freq_FFT(j) > Freq_limit_SI Then
                If Math.Abs(FFT_max_abs) < Math.Abs(Abs_FFT(j, 1)) Then
                    jj = j
                    FFT_max_abs = Abs_FFT(j, 1)
                End If
                If Math.Abs(FFT_max_abs) < Math.Abs(Abs_FFT(j, 2)) Then
                    jj = j
                    FFT_max_abs = Abs_FFT(j, 2)
                End If
            End If
        Next
        SI_overall = 0.0            '2012/07/20
        For j = 1 To WaveSize
            ' Bins below the limit are zeroed. A bin exactly at the limit is still computed,
            ' although the peak search skipped it.
            If Freq_FFT(j) < Freq_limit_SI Then
                Abs_FFT(j, 1) = 0.0
                Ang_FFT(j, 1) = 0.0
                SI_costh(j) = 0.0
            Else
                w = 2.0 * pi * Freq_FFT(j)
                Dim AR1, AR2 As Double
                AR1 = Math.Sqrt(Re_FFT(j, 1) ^ 2 + Im_FFT(j, 1) ^ 2)
                AR2 = Math.Sqrt(Re_FFT(j, 2) ^ 2 + Im_FFT(j, 2) ^ 2)
                ' When either channel is almost silent, bin j gets zero intensity, the angle
                ' marker 999 and a zero cosine.
                If Math.Abs(AR1 * AR2) < zero Then
                    Abs_FFT(j, 1) = 0.0
                    Ang_FFT(j, 1) = 999
                    SI_costh(j) = 0.0
                Else
                    Dim AIS, x, th_r As Double

                    ' AIS is the imaginary part of conj(X1)*X2, the quadrature part of the cross
                    ' spectrum. Scaling by 2/w gives the per-bin intensity value, with no air
                    ' density or spacing factor applied here.
                    AIS = Re_FFT(j, 1) * Im_FFT(j, 2) - Re_FFT(j, 2) * Im_FFT(j, 1)
                    Abs_FFT(j, 1) = 2.0 * AIS / w

                    ' Dividing by both magnitudes gives the sine of the phase difference between
                    ' the channels, which is at most 1 in size in exact arithmetic. Asin then
                    ' returns a phase between -pi/2 and pi/2.
                    x = AIS / (AR1 * AR2)
                    th_r = Math.Asin(x)
                    Dim costh As Double                     '2012/08/20
                    ' A plane wave's phase difference is w*d*cos(theta)/c, so cos(theta) =
                    ' phase*c/(w*d). At 1000 Hz with d = 0.05 m and c = 343.7 m/s, w*d/c is about
                    ' 0.914 rad, and a phase of 0.457 rad gives a cosine of 0.5.
                    costh = th_r * sound_c / (w * Diatance_mic)  '2012/8/27
                    SI_costh(j) = costh         '2012/08/20
                    Ang_FFT(j, 1) = Arc_cosine(costh)
                End If
            End If
            ' Zeroed and silent bins add nothing, so SI_overall is the sum over the computed bins.
            SI_overall += Abs_FFT(j, 1)         '2012/07/20
        Next
        ' The peak bin's values feed the averaging and cos_theta_history in
        ' Timer1_Sound_intensity.
        max_FFT_freq(1) = Freq_FFT(jj)
        theta = Ang_FFT(jj, 1)      '2012/08/20
        cos_theta = SI_costh(jj)    '2012/08/20
    End Sub

    ''' <summary>
    ''' The new sound speed applies to later delays in Test_Sound_Intensity_Click and to the cosine
    ''' in cal_Sound_Intensity.
    ''' </summary>
    Private Sub Temperature_setting_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Temperature_setting.Click
        Dim temp_new As String

        temp_new = InputBox("Temperature [deg]", "Temperature setting", temp)
        ' IsNumeric screens the text before CDbl, so letters do not raise a conversion error.
        If IsNumeric(temp_new) Then
            temp = CDbl(temp_new)
        End If
        Temperature_setting.Text = "Temperature " & temp & " [deg]"
        ' The speed of sound is linear in temperature. At 20 deg this gives 331.5 + 12.2 = 343.7
        ' m/s. Cancel returns "", which like non-numeric input keeps the old temperature, but
        ' sound_c is still recomputed.
        sound_c = 331.5 + 0.61 * temp
    End Sub

    ''' <summary>
    ''' The spacing set here feeds the test-signal delays and the denominator of the cosine in
    ''' cal_Sound_Intensity. The menu text changes only when a numeric value is accepted.
    ''' </summary>
    Private Sub Mic_Diatance_setting_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Mic_Diatance_setting.Click
        Dim Dist_new As String

        Dist_new = InputBox("Mic distance [m]", "Mic distance setting", Diatance_mic)
        If Not IsNumeric(Dist_new) Then
        Else
            ' The string is converted implicitly to Double. An empty or non-numeric input leaves
            ' the distance unchanged.
            Diatance_mic = Dist_new
            Mic_Diatance_setting.Text = "Mic distance " & Diatance_mic & " [m]"
        End If
    End Sub
End Class
