' Test helpers: start Form1 as the program does, behind its licence check in Test mode, reach its
' fields, answer its dialogs and make the stand-in recorder's input.
Imports System.Reflection
Imports System.Runtime.ExceptionServices

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module Harness
    Private Const Members As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public

    ''' <summary>Typed answers for the next InputBoxes; a dialog with no answer left is closed (Cancel).</summary>
    Public Answers As New Queue(Of String)
    ''' <summary>Titles of the dialogs that came up, and their messages.</summary>
    Public Seen As New List(Of String)
    Public Said As New List(Of String)
    Public Folder As String

    ''' <summary>Runs a test body on an STA thread, as Windows Forms wants.</summary>
    Public Sub Sta(body As Action)
        Dim failure As ExceptionDispatchInfo = Nothing
        Dim thread As New Threading.Thread(
            Sub()
                Dim closer As New Timer With {.Interval = 50}
                AddHandler closer.Tick, AddressOf AnswerDialogs
                closer.Start()
                Try
                    body()
                Catch ex As Exception
                    failure = ExceptionDispatchInfo.Capture(ex)
                Finally
                    closer.Dispose()
                    For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                        f.Dispose()
                    Next
                End Try
            End Sub)
        Answers.Clear()
        Seen.Clear()
        Said.Clear()
        thread.SetApartmentState(Threading.ApartmentState.STA)
        thread.Start()
        thread.Join()
        If failure IsNot Nothing Then failure.Throw()
    End Sub

    Private Sub AnswerDialogs(sender As Object, e As EventArgs)
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
            If TypeOf f Is Form1 OrElse Not f.Visible Then Continue For
            Seen.Add(f.Text)
            Dim text = f.GetType().GetField("msgbox_text", Members)
            Said.Add(If(text Is Nothing, "", CStr(text.GetValue(f))))
            Dim box = f.Controls.OfType(Of TextBox).FirstOrDefault()
            If box IsNot Nothing AndAlso Answers.Count > 0 Then
                box.Text = Answers.Dequeue()
                f.AcceptButton.PerformClick()
            Else
                f.Close()
            End If
        Next
    End Sub

    ''' <summary>A working folder that passes the licence check's steps up to the licence file.</summary>
    Public Function LicenceFolder(withLicenceFile As Boolean) As String
        Dim dir = Path.Combine(Path.GetTempPath(), "e_SI_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        File.WriteAllText(Path.Combine(dir, "mc.bat"), "")
        Diagnostics.Process.Start("chmod", "+x " & Path.Combine(dir, "mc.bat")).WaitForExit()
        File.WriteAllText(Path.Combine(dir, "disk_sr.txt"), "   Physical Address. . . . . . . . . : 02-00-00-00-00-01" & vbCrLf)
        If withLicenceFile Then File.WriteAllText(Path.Combine(dir, "license_soundintencity.lic"), "12345" & vbCrLf)
        Return dir
    End Function

    ''' <summary>Shows Form1 as the program does: Form1_Load runs, with the licence check refusing (Test mode).</summary>
    Public Function StartForm() As Form1
        Folder = LicenceFolder(True)
        Dim form As New Form1()
        SetField(form, "Working_dir", Folder)
        form.Show()
        Application.DoEvents()
        Return form
    End Function

    ''' <summary>Test mode passed; the test's own call lets the analysis run.</summary>
    Public Function StartLicensed() As Form1
        Dim form = StartForm()
        SetField(form, "i_license", 1)
        Return form
    End Function

    Public Function GetField(form As Form1, name As String) As Object
        Return GetType(Form1).GetField(name, Members).GetValue(form)
    End Function

    Public Sub SetField(form As Form1, name As String, value As Object)
        Dim field = GetType(Form1).GetField(name, Members)
        field.SetValue(form, Convert.ChangeType(value, field.FieldType))
    End Sub

    Public Function Item(Of T)(form As Form1, name As String) As T
        Return CType(GetType(Form1).GetProperty(name, Members).GetValue(form), T)
    End Function

    Public Sub Click(form As Form1, name As String, ParamArray answers() As String)
        For Each a In answers
            Harness.Answers.Enqueue(a)
        Next
        Dim control = GetType(Form1).GetProperty(name, Members).GetValue(form)
        If TypeOf control Is ToolStripItem Then CType(control, ToolStripItem).PerformClick() Else CType(control, Button).PerformClick()
        Application.DoEvents()
    End Sub

    ''' <summary>Pumps messages, as the program's message loop does, until the condition holds.</summary>
    Public Sub WaitFor(condition As Func(Of Boolean), Optional seconds As Double = 10)
        Dim limit = DateTime.Now.AddSeconds(seconds)
        Do Until condition()
            If DateTime.Now > limit Then Throw New TimeoutException()
            Application.DoEvents()
            Threading.Thread.Sleep(5)
        Loop
    End Sub

    ''' <summary>Presses Measure, lets Timer1 record and analyse one recording, and presses Measure again.</summary>
    Public Sub MeasureOnce(form As Form1)
        Click(form, "Measure")
        WaitFor(Function() GetField(form, "measure_first") >= 2)
        If Item(Of Button)(form, "Measure").Text = "Stop" Then Click(form, "Measure")
    End Sub

    ''' <summary>The rows of the message file, split at the tabs that pr() puts between the values.</summary>
    Public Function MessageRows() As String()()
        Return File.ReadAllLines(Path.Combine(Folder, "message_sound_intensity.txt")).Select(Function(l) l.Split(ControlChars.Tab)).ToArray()
    End Function

    Public Function Array2(form As Form1, name As String) As Double(,)
        Return CType(GetField(form, name), Double(,))
    End Function

    ''' <summary>
    ''' Writes a 16-bit stereo 44100 Hz wave file of the given samples per channel and makes it
    ''' what the stand-in recorder hears.
    ''' </summary>
    Public Function RecorderInput(ch1 As Func(Of Integer, Double), ch2 As Func(Of Integer, Double), frames As Integer) As String
        Dim file = Path.Combine(Path.GetTempPath(), "input_" & Guid.NewGuid().ToString("N") & ".wav")
        WriteWave(file, 44100, ch1, ch2, frames)
        Environment.SetEnvironmentVariable("WINMM_STUB_INPUT", file)
        Return file
    End Function

    ''' <summary>
    ''' Writes a 16-bit stereo wave file; with other chunks, a LIST chunk comes before the data and
    ''' the data ends in half a frame.
    ''' </summary>
    Public Sub WriteWave(file As String, rate As Integer, ch1 As Func(Of Integer, Double), ch2 As Func(Of Integer, Double), frames As Integer, Optional otherChunks As Boolean = False)
        Dim more = If(otherChunks, 16, 0)
        Using w As New BinaryWriter(IO.File.Create(file))
            w.Write("RIFF".ToCharArray()) : w.Write(36 + more + frames * 4) : w.Write("WAVEfmt ".ToCharArray())
            w.Write(16) : w.Write(CShort(1)) : w.Write(CShort(2)) : w.Write(rate) : w.Write(rate * 4)
            w.Write(CShort(4)) : w.Write(CShort(16))
            If otherChunks Then w.Write("LIST".ToCharArray()) : w.Write(5) : w.Write("INFOa_".ToCharArray())
            w.Write("data".ToCharArray()) : w.Write(frames * 4 + more \ 8)
            For i = 0 To frames - 1
                w.Write(CShort(ch1(i))) : w.Write(CShort(ch2(i)))
            Next
            If otherChunks Then w.Write(CShort(7))
        End Using
    End Sub

    Public Function Tone(freq As Double, amplitude As Double) As Func(Of Integer, Double)
        Return Function(i) amplitude * Math.Sin(2 * Math.PI * freq * i / 44100)
    End Function
End Module
