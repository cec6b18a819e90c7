''' <summary>
''' Each test fills Form1's spectrum array through Test_Sound_Intensity and a direct timer-handler
''' call. It then exports the array from a menu item and reads the message file back. Export picks
''' out the newest block that starts with a given header, so earlier output in the file is ignored.
''' CheckExport compares that block with the form's fields. It then requires the Fileout_data button
''' to append a block identical to it, cell for cell.
''' </summary>
Public Class FileoutTests
    ''' <summary>The rows that the last export appended: its header row and the 1024 rows after it.</summary>
    Private Shared Function Export(header As String) As String()()
        Dim rows = MessageRows()
        ' FindLastIndex takes the newest block, so earlier exports with the same header don't
        ' matter. The assert demands the header plus 1024 full rows after it.
        Dim start = Array.FindLastIndex(rows, Function(r) r(0) = header)
        Assert.True(start >= 0 AndAlso rows.Length - start >= 1025)
        Return rows.Skip(start).Take(1025).ToArray()
    End Function

    ''' <summary>Clicks the menu item, checks its rows, then checks that the Fileout button writes the same.</summary>
    Private Shared Sub CheckExport(form As Form1, item As String, column As Integer, values As Func(Of Integer, Double))
        Click(form, item)
        Dim rows = Export("Re-sampling rate [Hz]")
        ' Row 0 carries the re-sampling rate in its second cell. Rows 1 to 1024 carry the bin
        ' index in column 2 and the value in the chosen column.
        Assert.Equal(CStr(GetField(form, "s_rate_R")), rows(0)(1))
        For i = 1 To 1024
            Assert.Equal(CStr(i), rows(i)(2))
            Assert.Equal(CStr(values(i)), rows(i)(column))
        Next
        Click(form, "Fileout_data")
        ' Rows are compared as tab-joined lines, so both exports must match cell for cell and in
        ' the same order.
        Assert.Equal(rows.Select(Function(r) String.Join(vbTab, r)), Export("Re-sampling rate [Hz]").Select(Function(r) String.Join(vbTab, r)))
    End Sub

    <Fact>
    Public Sub Fileout_FFT_data_writes_the_spectrum()
        Sta(Sub()
                Dim form = StartLicensed()
                Click(form, "Test_Sound_Intensity")
                Dim finished As Integer
                form.Timer1_FFT(200, finished)
                Dim abs = Array2(form, "Abs_FFT")
                CheckExport(form, "FileoutFFTData", 6, Function(i) abs(i, 1))
                ' Row 3 of the block also holds the overall level: the label in cell 0 and channel
                ' 1's Overall_FFT entry in cell 1.
                Assert.Equal({"Overall ch1", CStr(CType(GetField(form, "Overall_FFT"), Object())(1))}, Export("Re-sampling rate [Hz]")(3).Take(2))
            End Sub)
    End Sub

    <Fact>
    Public Sub Fileout_sound_intensity_data_writes_the_intensity_per_bin()
        Sta(Sub()
                Dim form = StartLicensed()
                Click(form, "Sound_Intensity_mode")
                Click(form, "Test_Sound_Intensity")
                Dim finished As Integer
                form.Timer1_Sound_intensity(200, finished)
                Dim si = Array2(form, "Abs_FFT")
                CheckExport(form, "Fileout_Sound_Intensity_Data", 4, Function(i) si(i, 1))
                Assert.Equal(CStr(GetField(form, "SI_overall")), Export("Re-sampling rate [Hz]")(3)(1))

                ' The per-bin listing puts each value under its own heading.
                form.print_SI_data("SI")
                Click(form, "Fileout_Click")
                Dim listing = Export("i")
                ' In the per-bin listing headed by "i", cells 10 and 11 of the header row are the
                ' theta and SI_overall headings, and row 1 holds their values.
                Assert.Equal({"theta", "SI_overall"}, listing(0).Skip(10).Take(2))
                Assert.Equal({CStr(GetField(form, "theta")), CStr(GetField(form, "SI_overall"))}, listing(1).Skip(10).Take(2))
            End Sub)
    End Sub

    <Fact>
    Public Sub Fileout_transfer_function_data_writes_the_transfer_function()
        Sta(Sub()
                Dim form = StartLicensed()
                Click(form, "Transfer_Function_mode")
                Click(form, "Test_Sound_Intensity")
                Dim finished As Integer
                form.Timer1_transfer_function(200, finished)
                Dim tf = Array2(form, "Abs_FFT")
                CheckExport(form, "Fileout_Transfer_Function_Data", 4, Function(i) tf(i, 1))
                ' The transfer function uses the same column 4 as the sound intensity export, with
                ' TF_overall in row 3.
                Assert.Equal(CStr(GetField(form, "TF_overall")), Export("Re-sampling rate [Hz]")(3)(1))
            End Sub)
    End Sub
End Class
