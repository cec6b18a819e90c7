Partial Class Form1
    Inherits System.Windows.Forms.Form

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.File2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.FileoutWaveData = New System.Windows.Forms.ToolStripMenuItem()
        Me.FileoutResumpledWaveData = New System.Windows.Forms.ToolStripMenuItem()
        Me.FileoutFFTData = New System.Windows.Forms.ToolStripMenuItem()
        Me.Fileout_Sound_Intensity_Data = New System.Windows.Forms.ToolStripMenuItem()
        Me.Fileout_Transfer_Function_Data = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.File1 = New System.Windows.Forms.MenuStrip()
        Me.Analysis = New System.Windows.Forms.ToolStripMenuItem()
        Me.FFT_mode = New System.Windows.Forms.ToolStripMenuItem()
        Me.Sound_Intensity_mode = New System.Windows.Forms.ToolStripMenuItem()
        Me.Transfer_Function_mode = New System.Windows.Forms.ToolStripMenuItem()
        Me.SamplingRateToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.Set_44100_Hz = New System.Windows.Forms.ToolStripMenuItem()
        Me.Set_8820_Hz = New System.Windows.Forms.ToolStripMenuItem()
        Me.Set_4009_Hz = New System.Windows.Forms.ToolStripMenuItem()
        Me.Set_2005_Hz = New System.Windows.Forms.ToolStripMenuItem()
        Me.Set_1002_Hz = New System.Windows.Forms.ToolStripMenuItem()
        Me.Set_501_Hz = New System.Windows.Forms.ToolStripMenuItem()
        Me.Window_menu = New System.Windows.Forms.ToolStripMenuItem()
        Me.Rectagular = New System.Windows.Forms.ToolStripMenuItem()
        Me.Hanning = New System.Windows.Forms.ToolStripMenuItem()
        Me.Hamming = New System.Windows.Forms.ToolStripMenuItem()
        Me.FlatTop = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem2 = New System.Windows.Forms.ToolStripSeparator()
        Me.A_Weight_Ch1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.A_Weight_Ch2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.SettingToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.LogScale = New System.Windows.Forms.ToolStripMenuItem()
        Me.ChangeIndicatorScale = New System.Windows.Forms.ToolStripMenuItem()
        Me.Temperature_setting = New System.Windows.Forms.ToolStripMenuItem()
        Me.Mic_Diatance_setting = New System.Windows.Forms.ToolStripMenuItem()
        Me.Measurement_Period_Factor = New System.Windows.Forms.ToolStripMenuItem()
        Me.DegugToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.Read_Wave_File_MenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.GenerateWaveFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.Fileout_Click = New System.Windows.Forms.ToolStripMenuItem()
        Me.Test_Sound_Intensity = New System.Windows.Forms.ToolStripMenuItem()
        Me.Test_LPF = New System.Windows.Forms.ToolStripMenuItem()
        Me.RangeCheckToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.PictureBox2 = New System.Windows.Forms.PictureBox()
        Me.Measure = New System.Windows.Forms.Button()
        Me.PictureBox3 = New System.Windows.Forms.PictureBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.NumericUpDown1 = New System.Windows.Forms.NumericUpDown()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Trigger_SW = New System.Windows.Forms.Button()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.RadioButton1 = New System.Windows.Forms.RadioButton()
        Me.RadioButton2 = New System.Windows.Forms.RadioButton()
        Me.Averaging = New System.Windows.Forms.Button()
        Me.Averaging_NumericUpDown2 = New System.Windows.Forms.NumericUpDown()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.PictureBox4 = New System.Windows.Forms.PictureBox()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.Fileout_data = New System.Windows.Forms.Button()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.Label19 = New System.Windows.Forms.Label()
        Me.Label20 = New System.Windows.Forms.Label()
        Me.Set_22050_Hz = New System.Windows.Forms.ToolStripMenuItem()
        Me.Set_14700_Hz = New System.Windows.Forms.ToolStripMenuItem()
        Me.File1.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox3, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumericUpDown1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.Averaging_NumericUpDown2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox4, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Timer1
        '
        Me.Timer1.Interval = 500
        '
        'TextBox1
        '
        Me.TextBox1.Location = New System.Drawing.Point(19, 492)
        Me.TextBox1.Multiline = True
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TextBox1.Size = New System.Drawing.Size(655, 62)
        Me.TextBox1.TabIndex = 0
        Me.TextBox1.WordWrap = False
        '
        'File2
        '
        Me.File2.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileoutWaveData, Me.FileoutResumpledWaveData, Me.FileoutFFTData, Me.Fileout_Sound_Intensity_Data, Me.Fileout_Transfer_Function_Data, Me.ExitToolStripMenuItem})
        Me.File2.Name = "File2"
        Me.File2.Size = New System.Drawing.Size(37, 20)
        Me.File2.Text = "File"
        '
        'FileoutWaveData
        '
        Me.FileoutWaveData.Name = "FileoutWaveData"
        Me.FileoutWaveData.Size = New System.Drawing.Size(228, 22)
        Me.FileoutWaveData.Text = "Fileout wave data"
        '
        'FileoutResumpledWaveData
        '
        Me.FileoutResumpledWaveData.Name = "FileoutResumpledWaveData"
        Me.FileoutResumpledWaveData.Size = New System.Drawing.Size(228, 22)
        Me.FileoutResumpledWaveData.Text = "Fileout resumpled wave data"
        '
        'FileoutFFTData
        '
        Me.FileoutFFTData.Name = "FileoutFFTData"
        Me.FileoutFFTData.Size = New System.Drawing.Size(228, 22)
        Me.FileoutFFTData.Text = "Fileout FFT data"
        '
        'Fileout_Sound_Intensity_Data
        '
        Me.Fileout_Sound_Intensity_Data.Name = "Fileout_Sound_Intensity_Data"
        Me.Fileout_Sound_Intensity_Data.Size = New System.Drawing.Size(228, 22)
        Me.Fileout_Sound_Intensity_Data.Text = "Fileout Sound intensity data"
        '
        'Fileout_Transfer_Function_Data
        '
        Me.Fileout_Transfer_Function_Data.Name = "Fileout_Transfer_Function_Data"
        Me.Fileout_Transfer_Function_Data.Size = New System.Drawing.Size(228, 22)
        Me.Fileout_Transfer_Function_Data.Text = "Fileout Transfer function data"
        '
        'ExitToolStripMenuItem
        '
        Me.ExitToolStripMenuItem.Name = "ExitToolStripMenuItem"
        Me.ExitToolStripMenuItem.Size = New System.Drawing.Size(228, 22)
        Me.ExitToolStripMenuItem.Text = "Exit"
        '
        'File1
        '
        Me.File1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.File2, Me.Analysis, Me.SamplingRateToolStripMenuItem, Me.Window_menu, Me.SettingToolStripMenuItem, Me.DegugToolStripMenuItem})
        Me.File1.Location = New System.Drawing.Point(0, 0)
        Me.File1.Name = "File1"
        Me.File1.Size = New System.Drawing.Size(717, 24)
        Me.File1.TabIndex = 2
        Me.File1.Text = "File"
        '
        'Analysis
        '
        Me.Analysis.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FFT_mode, Me.Sound_Intensity_mode, Me.Transfer_Function_mode})
        Me.Analysis.Name = "Analysis"
        Me.Analysis.Size = New System.Drawing.Size(62, 20)
        Me.Analysis.Text = "Analysis"
        '
        'FFT_mode
        '
        Me.FFT_mode.Name = "FFT_mode"
        Me.FFT_mode.Size = New System.Drawing.Size(163, 22)
        Me.FFT_mode.Text = "FFT"
        '
        'Sound_Intensity_mode
        '
        Me.Sound_Intensity_mode.Name = "Sound_Intensity_mode"
        Me.Sound_Intensity_mode.Size = New System.Drawing.Size(163, 22)
        Me.Sound_Intensity_mode.Text = "Sound intensity"
        '
        'Transfer_Function_mode
        '
        Me.Transfer_Function_mode.Name = "Transfer_Function_mode"
        Me.Transfer_Function_mode.Size = New System.Drawing.Size(163, 22)
        Me.Transfer_Function_mode.Text = "Transfer function"
        '
        'SamplingRateToolStripMenuItem
        '
        Me.SamplingRateToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.Set_44100_Hz, Me.Set_22050_Hz, Me.Set_14700_Hz, Me.Set_8820_Hz, Me.Set_4009_Hz, Me.Set_2005_Hz, Me.Set_1002_Hz, Me.Set_501_Hz})
        Me.SamplingRateToolStripMenuItem.Name = "SamplingRateToolStripMenuItem"
        Me.SamplingRateToolStripMenuItem.Size = New System.Drawing.Size(91, 20)
        Me.SamplingRateToolStripMenuItem.Text = "Sampling rate"
        '
        'Set_44100_Hz
        '
        Me.Set_44100_Hz.Name = "Set_44100_Hz"
        Me.Set_44100_Hz.Size = New System.Drawing.Size(152, 22)
        Me.Set_44100_Hz.Text = "44100 [Hz]"
        '
        'Set_8820_Hz
        '
        Me.Set_8820_Hz.Checked = True
        Me.Set_8820_Hz.CheckState = System.Windows.Forms.CheckState.Checked
        Me.Set_8820_Hz.Name = "Set_8820_Hz"
        Me.Set_8820_Hz.Size = New System.Drawing.Size(152, 22)
        Me.Set_8820_Hz.Text = "8820 [Hz]"
        '
        'Set_4009_Hz
        '
        Me.Set_4009_Hz.Name = "Set_4009_Hz"
        Me.Set_4009_Hz.Size = New System.Drawing.Size(152, 22)
        Me.Set_4009_Hz.Text = "4009 [Hz]"
        '
        'Set_2005_Hz
        '
        Me.Set_2005_Hz.Name = "Set_2005_Hz"
        Me.Set_2005_Hz.Size = New System.Drawing.Size(152, 22)
        Me.Set_2005_Hz.Text = "2005 [Hz]"
        '
        'Set_1002_Hz
        '
        Me.Set_1002_Hz.Name = "Set_1002_Hz"
        Me.Set_1002_Hz.Size = New System.Drawing.Size(152, 22)
        Me.Set_1002_Hz.Text = "1002 [Hz]"
        '
        'Set_501_Hz
        '
        Me.Set_501_Hz.Name = "Set_501_Hz"
        Me.Set_501_Hz.Size = New System.Drawing.Size(152, 22)
        Me.Set_501_Hz.Text = "501 [Hz]"
        '
        'Window_menu
        '
        Me.Window_menu.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.Rectagular, Me.Hanning, Me.Hamming, Me.FlatTop, Me.ToolStripMenuItem2, Me.A_Weight_Ch1, Me.A_Weight_Ch2})
        Me.Window_menu.Name = "Window_menu"
        Me.Window_menu.Size = New System.Drawing.Size(63, 20)
        Me.Window_menu.Text = "Window"
        '
        'Rectagular
        '
        Me.Rectagular.Name = "Rectagular"
        Me.Rectagular.Size = New System.Drawing.Size(143, 22)
        Me.Rectagular.Text = "Rectagular"
        '
        'Hanning
        '
        Me.Hanning.Name = "Hanning"
        Me.Hanning.Size = New System.Drawing.Size(143, 22)
        Me.Hanning.Text = "Hanning"
        '
        'Hamming
        '
        Me.Hamming.Name = "Hamming"
        Me.Hamming.Size = New System.Drawing.Size(143, 22)
        Me.Hamming.Text = "Hamming"
        '
        'FlatTop
        '
        Me.FlatTop.Name = "FlatTop"
        Me.FlatTop.Size = New System.Drawing.Size(143, 22)
        Me.FlatTop.Text = "Flat top"
        '
        'ToolStripMenuItem2
        '
        Me.ToolStripMenuItem2.Name = "ToolStripMenuItem2"
        Me.ToolStripMenuItem2.Size = New System.Drawing.Size(140, 6)
        '
        'A_Weight_Ch1
        '
        Me.A_Weight_Ch1.Name = "A_Weight_Ch1"
        Me.A_Weight_Ch1.Size = New System.Drawing.Size(143, 22)
        Me.A_Weight_Ch1.Text = "A weight ch1"
        '
        'A_Weight_Ch2
        '
        Me.A_Weight_Ch2.Name = "A_Weight_Ch2"
        Me.A_Weight_Ch2.Size = New System.Drawing.Size(143, 22)
        Me.A_Weight_Ch2.Text = "A weight ch2"
        '
        'SettingToolStripMenuItem
        '
        Me.SettingToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.LogScale, Me.ChangeIndicatorScale, Me.Temperature_setting, Me.Mic_Diatance_setting, Me.Measurement_Period_Factor})
        Me.SettingToolStripMenuItem.Name = "SettingToolStripMenuItem"
        Me.SettingToolStripMenuItem.Size = New System.Drawing.Size(56, 20)
        Me.SettingToolStripMenuItem.Text = "Setting"
        '
        'LogScale
        '
        Me.LogScale.Name = "LogScale"
        Me.LogScale.Size = New System.Drawing.Size(217, 22)
        Me.LogScale.Text = "Log scale"
        '
        'ChangeIndicatorScale
        '
        Me.ChangeIndicatorScale.Name = "ChangeIndicatorScale"
        Me.ChangeIndicatorScale.Size = New System.Drawing.Size(217, 22)
        Me.ChangeIndicatorScale.Text = "Change indicator scale"
        '
        'Temperature_setting
        '
        Me.Temperature_setting.Name = "Temperature_setting"
        Me.Temperature_setting.Size = New System.Drawing.Size(217, 22)
        Me.Temperature_setting.Text = "Temperature"
        '
        'Mic_Diatance_setting
        '
        Me.Mic_Diatance_setting.Name = "Mic_Diatance_setting"
        Me.Mic_Diatance_setting.Size = New System.Drawing.Size(217, 22)
        Me.Mic_Diatance_setting.Text = "Mic diatance"
        '
        'Measurement_Period_Factor
        '
        Me.Measurement_Period_Factor.Name = "Measurement_Period_Factor"
        Me.Measurement_Period_Factor.Size = New System.Drawing.Size(217, 22)
        Me.Measurement_Period_Factor.Text = "Measurement period factor"
        '
        'DegugToolStripMenuItem
        '
        Me.DegugToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.Read_Wave_File_MenuItem, Me.GenerateWaveFile, Me.Fileout_Click, Me.Test_Sound_Intensity, Me.Test_LPF, Me.RangeCheckToolStripMenuItem})
        Me.DegugToolStripMenuItem.Name = "DegugToolStripMenuItem"
        Me.DegugToolStripMenuItem.Size = New System.Drawing.Size(54, 20)
        Me.DegugToolStripMenuItem.Text = "Degug"
        '
        'Read_Wave_File_MenuItem
        '
        Me.Read_Wave_File_MenuItem.Name = "Read_Wave_File_MenuItem"
        Me.Read_Wave_File_MenuItem.Size = New System.Drawing.Size(178, 22)
        Me.Read_Wave_File_MenuItem.Text = "Read wave file"
        '
        'GenerateWaveFile
        '
        Me.GenerateWaveFile.Name = "GenerateWaveFile"
        Me.GenerateWaveFile.Size = New System.Drawing.Size(178, 22)
        Me.GenerateWaveFile.Text = "Generate wave file"
        '
        'Fileout_Click
        '
        Me.Fileout_Click.Name = "Fileout_Click"
        Me.Fileout_Click.Size = New System.Drawing.Size(178, 22)
        Me.Fileout_Click.Text = "Fileout"
        '
        'Test_Sound_Intensity
        '
        Me.Test_Sound_Intensity.Name = "Test_Sound_Intensity"
        Me.Test_Sound_Intensity.Size = New System.Drawing.Size(178, 22)
        Me.Test_Sound_Intensity.Text = "Test sound intensity"
        '
        'Test_LPF
        '
        Me.Test_LPF.Name = "Test_LPF"
        Me.Test_LPF.Size = New System.Drawing.Size(178, 22)
        Me.Test_LPF.Text = "Test LPF"
        '
        'RangeCheckToolStripMenuItem
        '
        Me.RangeCheckToolStripMenuItem.Name = "RangeCheckToolStripMenuItem"
        Me.RangeCheckToolStripMenuItem.Size = New System.Drawing.Size(178, 22)
        Me.RangeCheckToolStripMenuItem.Text = "Range check"
        '
        'PictureBox1
        '
        Me.PictureBox1.BackColor = System.Drawing.SystemColors.Window
        Me.PictureBox1.Location = New System.Drawing.Point(224, 33)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(450, 125)
        Me.PictureBox1.TabIndex = 3
        Me.PictureBox1.TabStop = False
        '
        'PictureBox2
        '
        Me.PictureBox2.BackColor = System.Drawing.SystemColors.Window
        Me.PictureBox2.Location = New System.Drawing.Point(224, 207)
        Me.PictureBox2.Name = "PictureBox2"
        Me.PictureBox2.Size = New System.Drawing.Size(450, 126)
        Me.PictureBox2.TabIndex = 5
        Me.PictureBox2.TabStop = False
        '
        'Measure
        '
        Me.Measure.ForeColor = System.Drawing.SystemColors.ActiveCaptionText
        Me.Measure.Location = New System.Drawing.Point(17, 33)
        Me.Measure.Name = "Measure"
        Me.Measure.Size = New System.Drawing.Size(100, 34)
        Me.Measure.TabIndex = 6
        Me.Measure.Text = "Measure"
        Me.Measure.UseVisualStyleBackColor = True
        '
        'PictureBox3
        '
        Me.PictureBox3.BackColor = System.Drawing.SystemColors.Window
        Me.PictureBox3.Location = New System.Drawing.Point(224, 359)
        Me.PictureBox3.Name = "PictureBox3"
        Me.PictureBox3.Size = New System.Drawing.Size(450, 103)
        Me.PictureBox3.TabIndex = 7
        Me.PictureBox3.TabStop = False
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(150, 30)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(70, 20)
        Me.Label1.TabIndex = 8
        Me.Label1.Text = "Label1"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(150, 141)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(70, 20)
        Me.Label2.TabIndex = 9
        Me.Label2.Text = "Label2"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(123, 205)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(97, 20)
        Me.Label3.TabIndex = 10
        Me.Label3.Text = "Label3"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(123, 315)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(97, 20)
        Me.Label4.TabIndex = 11
        Me.Label4.Text = "0 [EU]"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(150, 359)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(70, 20)
        Me.Label5.TabIndex = 12
        Me.Label5.Text = "200 [deg]"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label6
        '
        Me.Label6.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.Label6.Location = New System.Drawing.Point(150, 442)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(70, 20)
        Me.Label6.TabIndex = 13
        Me.Label6.Text = "-200 [deg]"
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label7
        '
        Me.Label7.Location = New System.Drawing.Point(224, 336)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(70, 20)
        Me.Label7.TabIndex = 14
        Me.Label7.Text = "0 [Hz]"
        Me.Label7.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label8
        '
        Me.Label8.Location = New System.Drawing.Point(604, 336)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(70, 20)
        Me.Label8.TabIndex = 15
        Me.Label8.Text = "Label8"
        Me.Label8.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'NumericUpDown1
        '
        Me.NumericUpDown1.Increment = New Decimal(New Integer() {200, 0, 0, 0})
        Me.NumericUpDown1.Location = New System.Drawing.Point(17, 145)
        Me.NumericUpDown1.Maximum = New Decimal(New Integer() {32000, 0, 0, 0})
        Me.NumericUpDown1.Name = "NumericUpDown1"
        Me.NumericUpDown1.Size = New System.Drawing.Size(100, 19)
        Me.NumericUpDown1.TabIndex = 16
        Me.NumericUpDown1.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.NumericUpDown1.Value = New Decimal(New Integer() {200, 0, 0, 0})
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(15, 130)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(96, 12)
        Me.Label9.TabIndex = 17
        Me.Label9.Text = "Trigger level [EU]"
        '
        'Trigger_SW
        '
        Me.Trigger_SW.Location = New System.Drawing.Point(16, 85)
        Me.Trigger_SW.Name = "Trigger_SW"
        Me.Trigger_SW.Size = New System.Drawing.Size(100, 34)
        Me.Trigger_SW.TabIndex = 18
        Me.Trigger_SW.Text = "Trigger SW"
        Me.Trigger_SW.UseVisualStyleBackColor = True
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(15, 172)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(84, 12)
        Me.Label10.TabIndex = 19
        Me.Label10.Text = "Trigger channel"
        '
        'RadioButton1
        '
        Me.RadioButton1.AutoSize = True
        Me.RadioButton1.Checked = True
        Me.RadioButton1.Location = New System.Drawing.Point(16, 187)
        Me.RadioButton1.Name = "RadioButton1"
        Me.RadioButton1.Size = New System.Drawing.Size(41, 16)
        Me.RadioButton1.TabIndex = 20
        Me.RadioButton1.TabStop = True
        Me.RadioButton1.Text = "ch1"
        Me.RadioButton1.UseVisualStyleBackColor = True
        '
        'RadioButton2
        '
        Me.RadioButton2.AutoSize = True
        Me.RadioButton2.Location = New System.Drawing.Point(75, 187)
        Me.RadioButton2.Name = "RadioButton2"
        Me.RadioButton2.Size = New System.Drawing.Size(41, 16)
        Me.RadioButton2.TabIndex = 21
        Me.RadioButton2.TabStop = True
        Me.RadioButton2.Text = "ch2"
        Me.RadioButton2.UseVisualStyleBackColor = True
        '
        'Averaging
        '
        Me.Averaging.Location = New System.Drawing.Point(17, 220)
        Me.Averaging.Name = "Averaging"
        Me.Averaging.Size = New System.Drawing.Size(100, 34)
        Me.Averaging.TabIndex = 22
        Me.Averaging.Text = "Averaging SW"
        Me.Averaging.UseVisualStyleBackColor = True
        '
        'Averaging_NumericUpDown2
        '
        Me.Averaging_NumericUpDown2.Location = New System.Drawing.Point(17, 276)
        Me.Averaging_NumericUpDown2.Maximum = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.Averaging_NumericUpDown2.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.Averaging_NumericUpDown2.Name = "Averaging_NumericUpDown2"
        Me.Averaging_NumericUpDown2.Size = New System.Drawing.Size(100, 19)
        Me.Averaging_NumericUpDown2.TabIndex = 23
        Me.Averaging_NumericUpDown2.Value = New Decimal(New Integer() {2, 0, 0, 0})
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(17, 261)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(97, 12)
        Me.Label11.TabIndex = 24
        Me.Label11.Text = "Averaging number"
        '
        'Label12
        '
        Me.Label12.Location = New System.Drawing.Point(224, 162)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(70, 20)
        Me.Label12.TabIndex = 25
        Me.Label12.Text = "0 [s]"
        Me.Label12.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label13
        '
        Me.Label13.Location = New System.Drawing.Point(597, 162)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(70, 20)
        Me.Label13.TabIndex = 26
        Me.Label13.Text = "Label13"
        Me.Label13.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'PictureBox4
        '
        Me.PictureBox4.BackColor = System.Drawing.SystemColors.Window
        Me.PictureBox4.Location = New System.Drawing.Point(224, 186)
        Me.PictureBox4.Name = "PictureBox4"
        Me.PictureBox4.Size = New System.Drawing.Size(450, 10)
        Me.PictureBox4.TabIndex = 27
        Me.PictureBox4.TabStop = False
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.BackColor = System.Drawing.SystemColors.Control
        Me.Label14.Font = New System.Drawing.Font("MS UI Gothic", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label14.ForeColor = System.Drawing.SystemColors.Desktop
        Me.Label14.Location = New System.Drawing.Point(15, 379)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(87, 19)
        Me.Label14.TabIndex = 28
        Me.Label14.Text = "Lab14 SI"
        Me.Label14.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label16
        '
        Me.Label16.BackColor = System.Drawing.SystemColors.Window
        Me.Label16.Font = New System.Drawing.Font("MS UI Gothic", 20.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Label16.ImageAlign = System.Drawing.ContentAlignment.TopLeft
        Me.Label16.Location = New System.Drawing.Point(45, 505)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(109, 31)
        Me.Label16.TabIndex = 30
        Me.Label16.Text = "Label16"
        Me.Label16.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.Label16.Visible = False
        '
        'Fileout_data
        '
        Me.Fileout_data.Location = New System.Drawing.Point(16, 315)
        Me.Fileout_data.Name = "Fileout_data"
        Me.Fileout_data.Size = New System.Drawing.Size(100, 34)
        Me.Fileout_data.TabIndex = 31
        Me.Fileout_data.Text = "Fileout"
        Me.Fileout_data.UseVisualStyleBackColor = True
        '
        'Label15
        '
        Me.Label15.Location = New System.Drawing.Point(604, 465)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(70, 20)
        Me.Label15.TabIndex = 15
        Me.Label15.Text = "Label15"
        Me.Label15.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label17
        '
        Me.Label17.Location = New System.Drawing.Point(226, 465)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(70, 20)
        Me.Label17.TabIndex = 14
        Me.Label17.Text = "0 [Hz]"
        Me.Label17.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label18
        '
        Me.Label18.AutoSize = True
        Me.Label18.Location = New System.Drawing.Point(158, 85)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(53, 12)
        Me.Label18.TabIndex = 32
        Me.Label18.Text = "Transient"
        Me.Label18.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label19
        '
        Me.Label19.AutoSize = True
        Me.Label19.Location = New System.Drawing.Point(155, 261)
        Me.Label19.Name = "Label19"
        Me.Label19.Size = New System.Drawing.Size(56, 12)
        Me.Label19.TabIndex = 33
        Me.Label19.Text = "Amplitude"
        Me.Label19.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label20
        '
        Me.Label20.Location = New System.Drawing.Point(141, 402)
        Me.Label20.Name = "Label20"
        Me.Label20.Size = New System.Drawing.Size(70, 20)
        Me.Label20.TabIndex = 34
        Me.Label20.Text = "Label20"
        Me.Label20.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Set_22050_Hz
        '
        Me.Set_22050_Hz.Name = "Set_22050_Hz"
        Me.Set_22050_Hz.Size = New System.Drawing.Size(152, 22)
        Me.Set_22050_Hz.Text = "22050 [Hz]"
        '
        'Set_14700_Hz
        '
        Me.Set_14700_Hz.Name = "Set_14700_Hz"
        Me.Set_14700_Hz.Size = New System.Drawing.Size(152, 22)
        Me.Set_14700_Hz.Text = "14700 [Hz]"
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(717, 571)
        Me.Controls.Add(Me.Label20)
        Me.Controls.Add(Me.Label19)
        Me.Controls.Add(Me.Label18)
        Me.Controls.Add(Me.Label17)
        Me.Controls.Add(Me.Label15)
        Me.Controls.Add(Me.Fileout_data)
        Me.Controls.Add(Me.Label16)
        Me.Controls.Add(Me.Label14)
        Me.Controls.Add(Me.PictureBox4)
        Me.Controls.Add(Me.Label13)
        Me.Controls.Add(Me.Label12)
        Me.Controls.Add(Me.Label11)
        Me.Controls.Add(Me.Averaging_NumericUpDown2)
        Me.Controls.Add(Me.Averaging)
        Me.Controls.Add(Me.RadioButton2)
        Me.Controls.Add(Me.RadioButton1)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.Trigger_SW)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.NumericUpDown1)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.PictureBox3)
        Me.Controls.Add(Me.Measure)
        Me.Controls.Add(Me.PictureBox2)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.TextBox1)
        Me.Controls.Add(Me.File1)
        Me.MainMenuStrip = Me.File1
        Me.Name = "Form1"
        Me.Text = "Form1"
        Me.File1.ResumeLayout(False)
        Me.File1.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox3, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumericUpDown1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.Averaging_NumericUpDown2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox4, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
