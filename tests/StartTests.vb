''' <summary>
''' Checks Form1's startup behind the licence check. In the harness's licence folder, Form1_Load
''' ends in Test mode with i_license 0, an opening dialog, the 8820 Hz rate, FFT mode and a stopped
''' 325 ms timer. Without a licence file, Licensing_process reports 999.
''' </summary>
Public Class StartTests
    <Fact>
    Public Sub Start_runs_Form1_Load_behind_the_licence_check_in_test_mode()
        Sta(Sub()
                Dim form = StartForm()
                Assert.Contains("( Test mode )", form.Text)
                Assert.Contains("Sound source detector and Sound intensity indicator", Seen)
                Assert.Equal(0, GetField(form, "i_license"))
                Assert.Equal("Sampling rate (8820 [Hz])", Item(Of ToolStripMenuItem)(form, "SamplingRateToolStripMenuItem").Text)
                Assert.True(Item(Of ToolStripMenuItem)(form, "FFT_mode").Checked)
                Assert.True(Item(Of ToolStripMenuItem)(form, "Rectagular").Checked)
                Assert.False(Item(Of Timer)(form, "Timer1").Enabled)
                Assert.Equal(325, Item(Of Timer)(form, "Timer1").Interval)
            End Sub)
    End Sub

    <Fact>
    Public Sub Licensing_process_refuses_without_a_licence_file()
        Sta(Sub()
                Dim form As New Form1()
                SetField(form, "Working_dir", LicenceFolder(False))
                Dim license As Object = 0
                ' license is passed as an Object and comes back as 999 when the folder has no
                ' licence file. A dialog must also have been shown.
                form.Licensing_process(license)
                Assert.Equal(999, license)
                Assert.NotEmpty(Seen)
            End Sub)
    End Sub
End Class
