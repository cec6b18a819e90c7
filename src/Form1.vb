' Holds the state and window-control fields for a Windows Forms window and declares a native call
' into winmm.dll for the MCI command-string interface. The fields are fixed-size arrays, sized by
' the FFTWaveSize and WaveSize constants or by literal sample counts, plus scalar settings with
' defaults. The constructor fills these fields through their initializers before it builds the
' controls, and Dispose releases the designer component container. The event handlers, which are
' not in this file, bind to the WithEvents controls.
Imports System.IO.MemoryStream

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Binds to the ANSI export mciSendStringA, so the command and return strings are marshalled as
    ''' single-byte text; uReturnLength should match the size of the string passed as
    ''' lpstrReturnString, and MCI returns zero on success.
    ''' </summary>
    Declare Function mciSendString Lib "winmm.dll" Alias _
    "mciSendStringA" (ByVal lpstrCommand As String, ByVal _
    lpstrReturnString As String, ByVal uReturnLength As UInteger, _
    ByVal hwndCallback As Integer) As Integer

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Because these controls are declared WithEvents, handler methods with Handles clauses attach
    ''' to their events automatically when a control is assigned.
    ''' </summary>
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents File2 As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' Despite its name, File1 is the MenuStrip itself, while File2 is one item on a menu.
    ''' </summary>
    Friend WithEvents File1 As System.Windows.Forms.MenuStrip
    Friend WithEvents DegugToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Read_Wave_File_MenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox2 As System.Windows.Forms.PictureBox
    Friend WithEvents FileoutWaveData As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FileoutResumpledWaveData As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Measure As System.Windows.Forms.Button
    Friend WithEvents FileoutFFTData As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PictureBox3 As System.Windows.Forms.PictureBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents NumericUpDown1 As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Trigger_SW As System.Windows.Forms.Button
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents RadioButton1 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton2 As System.Windows.Forms.RadioButton
    Friend WithEvents Averaging As System.Windows.Forms.Button
    Friend WithEvents Averaging_NumericUpDown2 As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents SamplingRateToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Set_8820_Hz As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Set_4009_Hz As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Set_2005_Hz As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Set_1002_Hz As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Set_501_Hz As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents Fileout_Click As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PictureBox4 As System.Windows.Forms.PictureBox
    Friend WithEvents SettingToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ChangeIndicatorScale As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents LogScale As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Test_Sound_Intensity As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Analysis As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FFT_mode As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Sound_Intensity_mode As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Transfer_Function_mode As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Temperature_setting As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Mic_Diatance_setting As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Fileout_Sound_Intensity_Data As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Fileout_Transfer_Function_Data As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RangeCheckToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Window_menu As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Rectagular As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Hanning As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Hamming As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FlatTop As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents GenerateWaveFile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ExitToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents Set_44100_Hz As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents A_Weight_Ch1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents A_Weight_Ch2 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Measurement_Period_Factor As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents Fileout_data As System.Windows.Forms.Button
    Friend WithEvents Test_LPF As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents Label19 As System.Windows.Forms.Label
    Friend WithEvents Label20 As System.Windows.Forms.Label
    Friend WithEvents Set_22050_Hz As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Set_14700_Hz As System.Windows.Forms.ToolStripMenuItem

    ''' <summary>
    ''' Message_f has no initializer and so starts as Nothing.
    ''' </summary>
    Dim ver As String = "1.0", Working_dir As String = "c:\e_SI", Message_f As String
    ''' <summary>
    ''' A VB upper bound of 60 gives 61 slots, indexes 0 to 60.
    ''' </summary>
    Dim Messa(60) As String
    Dim Messf(60) As String
    Dim clipMsg As String
    Dim iP As Integer

    Dim it As Long
    Public Const pi As Double = 3.14159265358979
    Public Const zero As Double = 1.0E-11
    ''' <summary>
    ''' FFTWaveSize is twice WaveSize. The real and imaginary arrays have 2049 rows, but the
    ''' magnitude, angle and frequency arrays have only 1025.
    ''' </summary>
    Public Const FFTWaveSize As Integer = 2048
    Public Const WaveSize As Integer = 1024
    ''' <summary>
    ''' One As clause covering several names gives each of them that type, so all three are Integer
    ''' and start at 0.
    ''' </summary>
    Dim i_license, sw_alert_44100Hz, stop_request As Integer


    'for wave data
    Dim wave_d(4410000, 2) As Double
    Dim n_of_data As Long
    Dim s_rate, s_dt As Double

    Dim wave_d_max(2) As Double
    Dim wave_d_min(2) As Double

    'for Resumpled wave data
    Dim wave_d_R(441000, 2) As Double
    Dim n_of_data_R As Long
    Dim s_rate_R, s_dt_R As Double

    Dim wave_d_R_max(2) As Double
    Dim wave_d_R_min(2) As Double

    'for dot x,y
    Dim points_x(441000) As Integer
    Dim points_y(441000) As Integer

    Dim mono_ste As Integer


    'for FFT data
    Dim Request_sumpling_ratio As Double
    Dim overrange_sw As Integer
    Dim Re_FFT(FFTWaveSize, 2) As Double
    Dim Im_FFT(FFTWaveSize, 2) As Double
    Dim Abs_FFT(WaveSize, 2) As Double
    Dim Ang_FFT(WaveSize, 2) As Double
    ''' <summary>
    ''' Both arrays are Double, with three entries each, because the As clause covers both names.
    ''' </summary>
    Dim max_FFT(2), max_FFT_freq(2) As Double
    ''' <summary>
    ''' Declared As Object, so a value stored here is boxed and is late-bound when read.
    ''' </summary>
    Dim max_FFT_ang(2) As Object
    Dim Freq_FFT(WaveSize) As Double

    ''' <summary>
    ''' Unlike Re_FFT and Im_FFT, the averaged real and imaginary arrays are sized by WaveSize and
    ''' not FFTWaveSize.
    ''' </summary>
    Dim Abs_FFT_ave(WaveSize, 2) As Double
    Dim Ang_FFT_ave(WaveSize, 2) As Double
    Dim Re_FFT_ave(WaveSize, 2) As Double
    Dim Im_FFT_ave(WaveSize, 2) As Double

    ''' <summary>
    ''' These are one-dimensional arrays with no channel index, unlike the FFT arrays above.
    ''' </summary>
    Dim Tra_Re(WaveSize), Tra_Im(WaveSize) As Double
    Dim Tra_Re_sum(WaveSize), Tra_Im_sum(WaveSize) As Double

    'for sound intensity
    Dim SI_costh(WaveSize) As Double
    Dim SI_costh_ave(WaveSize) As Double
    ''' <summary>
    ''' The default limits are 20 for FFT, 100 for sound intensity and 20 for transfer function.
    ''' </summary>
    Dim Freq_limit_FFT As Double = 20.0
    Dim Freq_limit_SI As Double = 100.0
    Dim Freq_limit_TF As Double = 20.0

    Dim A_weight(WaveSize) As Double
    Dim A_weight_sw(2) As Integer
    Dim A_weigh_str(2) As String

    Dim trigger_switch As Integer
    Dim trigger_point As Long

    Dim averaging_n, averaging_status, averaging_count As Integer


    Dim indicator_scale, indicator_scale_BK As Double
    Dim indicator_scale_for_SI As Double = 1.3
    Dim Log_sw As Integer
    Dim analysis_sw As Integer
    ''' <summary>
    ''' Both are three-element Object arrays, so each element starts as Nothing until it is
    ''' assigned.
    ''' </summary>
    Dim Overall_FFT(2), Overall_FFT_sum(2) As Object

    Dim theta, theta_sum, cos_theta, cos_theta_sum As Double
    ''' <summary>
    ''' Bound 20 gives 21 history slots.
    ''' </summary>
    Dim cos_theta_history(20) As Double

    Dim SI_overall, SI_overall_sum As Double
    Dim TF_overall, TF_overall_sum As Double

    ''' <summary>
    ''' These have no initializer and start at 0.
    ''' </summary>
    Dim sound_c, temp, Diatance_mic As Double
    Dim window_sw As Integer
    Dim window_str As String
    ''' <summary>
    ''' Sized like Re_FFT, 2049 entries, so a window value exists for each row of the full-size FFT
    ''' arrays.
    ''' </summary>
    Dim window_func(FFTWaveSize) As Double
    Dim measurement_period As Double

    Dim p1_Lx, p1_Ly As Long
    Dim p2_Lx, p2_Ly As Long
    Dim p3_Lx, p3_Ly As Long
    Dim p4_Lx, p4_Ly As Long

    Dim measure_mode, measure_first As Integer

    Dim CommandString As String
    ''' <summary>
    ''' Two 16-bit channels make 4 bytes per sample frame, so one second at 44100 Hz comes to
    ''' 176,400 bytes.
    ''' </summary>
    Dim SampleRate As Integer = 44100
    Dim BitperSample As Integer = 16
    Dim Channels As Short = 2
    Dim PathWaveFile As String


    'Colors for plotting
    Dim myCol0 As System.Drawing.Color = Color.FromArgb(150, 0, 30)             ' DrakRed
    Dim myCol1 As System.Drawing.Color = Color.FromArgb(255, 10, 10)           ' Red
    Dim myCol2 As System.Drawing.Color = Color.FromArgb(255, 128, 10)          ' Orange
    Dim myCol3 As System.Drawing.Color = Color.FromArgb(255, 180, 10)          ' Orange2
    Dim myCol4 As System.Drawing.Color = Color.FromArgb(255, 255, 10)           ' Yellow
    Dim myCol5 As System.Drawing.Color = Color.FromArgb(190, 255, 10)           ' Yellow-Green
    Dim myCol6 As System.Drawing.Color = Color.FromArgb(168, 183, 255)         ' Sky
    Dim myCol7 As System.Drawing.Color = Color.FromArgb(9, 57, 255)            ' Blue
    Dim myCol8 As System.Drawing.Color = Color.FromArgb(181, 230, 29)          ' Lime
    Dim myCol9 As System.Drawing.Color = Color.FromArgb(34, 177, 76)          ' Green
    Dim myCol10 As System.Drawing.Color = Color.FromArgb(227, 89, 89)          ' Pink
    Dim myCol11 As System.Drawing.Color = Color.FromArgb(89, 89, 227)          ' Purple
    Dim myCol12 As System.Drawing.Color = Color.FromArgb(255, 255, 255)          ' White
    Dim myCol13 As System.Drawing.Color = Color.FromArgb(192, 192, 192)          ' LTGray
    Dim myCol14 As System.Drawing.Color = Color.FromArgb(160, 160, 160)          ' MTGray
    Dim myCol15 As System.Drawing.Color = Color.FromArgb(128, 128, 128)          ' DKGray
    ''' <summary>
    ''' myCol15 is mid grey at 128, while myCol16 at 20 is close to black, even though both carry
    ''' the same label.
    ''' </summary>
    Dim myCol16 As System.Drawing.Color = Color.FromArgb(20, 20, 20)          ' DKGray
    Dim myCol17 As System.Drawing.Color = Color.FromArgb(0, 0, 0)             ' Black

    ''' <summary>
    ''' Field initializers run in order, so myCol1 is already set when the pen and brush are built
    ''' from it.
    ''' </summary>
    Dim myPen As System.Drawing.Pen = New System.Drawing.Pen(myCol1)
    Dim myBrush As System.Drawing.SolidBrush = New System.Drawing.SolidBrush(myCol1)
    ''' <summary>
    ''' With no unit given, the size of 20 is in points.
    ''' </summary>
    Dim Alert_font As Font = New Font("Century", 20)

    ''' <summary>
    ''' VB runs every field initializer, including the large array allocations, before
    ''' InitializeComponent creates and lays out the controls.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
