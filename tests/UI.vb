Imports System.Drawing
Imports System.Reflection
Imports System.Threading
Imports MathNetNumeric

''' <summary>
''' Drives the one main window that every test shares, as a user would: menu items, the circuit
''' combo box and the picture box's mouse events. A WinForms timer answers the modal dialogs the
''' program opens (InputBox, MsgBox, the Open File dialog) with the answers a test queued, and
''' keeps the text of each message box it closes.
''' </summary>
Public Module UI
    Private Main As Form1
    Private WithEvents Answerer As Windows.Forms.Timer
    Public ReadOnly Answers As New Queue(Of String)
    Public ReadOnly Messages As New List(Of String)

    Public Function Window() As Form1
        If Main Is Nothing Then
            Dim scratch As String = Path.Combine(Path.GetTempPath(), "MathNetNumeric.Tests")
            If Directory.Exists(scratch) Then Directory.Delete(scratch, True)
            Directory.CreateDirectory(scratch)
            Directory.SetCurrentDirectory(scratch)
            Main = New Form1
            Answerer = New Windows.Forms.Timer With {.Interval = 150}
            Answerer.Start()
            Main.Show()
            WaitFor(Function() PlotDeclare.PlotInf.AfterActivated)
        End If
        Return Main
    End Function

    ''' <summary>
    ''' Writes the circuits (name, then netlist lines) as a circuit file, when any are given, and
    ''' opens it with File > Open. Returns the file's full path.
    ''' </summary>
    Public Function Open(ByVal name As String, ParamArray circuits()() As String) As String
        Dim file As String = Path.GetFullPath(name)
        If circuits.Length > 0 Then IO.File.WriteAllText(file, String.Join("==========" & vbLf, circuits.Select(Function(c) c(0) & vbLf & "+++++" & vbLf & String.Join(vbLf, c.Skip(1)) & vbLf & "+++++" & vbLf)))
        Answers.Enqueue(file)
        Window().OpenFileToolStripMenuItem1.PerformClick()
        Return file
    End Function

    ''' <summary>
    ''' Opens the netlist as a one-circuit file, chooses it in the combo box and runs Analysis >
    ''' Analysis/Simulate. Returns what 9999Result.txt then holds.
    ''' </summary>
    Public Function Simulate(ByVal ParamArray lines() As String) As String
        Open("circuit.txt", {"circuit"}.Concat(lines).ToArray)
        Window().CircuitComboBox.SelectedIndex = 0
        Messages.Clear()
        Window().AnalysisSimulateToolStripMenuItem.PerformClick()
        Return File.ReadAllText("9999Result.txt")
    End Function

    ''' <summary>
    ''' Puts the pointer on point (x, y) of the picture box (or of the control given), as the
    ''' program reads Control.MousePosition, and raises the control's mouse event of that name.
    ''' </summary>
    Public Sub Mouse(ByVal name As String, ByVal x As Integer, ByVal y As Integer, Optional ByVal button As MouseButtons = MouseButtons.Left, Optional ByVal delta As Integer = 0, Optional ByVal box As Control = Nothing)
        If box Is Nothing Then box = Window().SuPicture
        Cursor.Position = box.PointToScreen(New Point(x, y))
        WaitFor(Function() box.PointToClient(Control.MousePosition) = New Point(x, y))
        GetType(Control).GetMethod("On" & name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(box, {New MouseEventArgs(button, 1, x, y, delta)})
    End Sub

    ''' <summary>Simulate's result, a line each, with runs of spaces folded to one.</summary>
    Public Function Table(ByVal ParamArray lines() As String) As String()
        Return Simulate(lines).Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(l) System.Text.RegularExpressions.Regex.Replace(l.Trim, "\s+", " ")).ToArray
    End Function

    Public Sub WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Double = 10)
        Dim until As Date = Now.AddSeconds(seconds)
        While Not condition() And Now < until
            Application.DoEvents()
            Thread.Sleep(10)
        End While
        Assert.True(condition(), "the window did not get there in time")
    End Sub

    Private Sub Answer(ByVal sender As Object, ByVal e As EventArgs) Handles Answerer.Tick
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList
            If f Is Main OrElse Not f.Visible Then Continue For
            Dim boxes = All(f).OfType(Of TextBox).ToList
            Dim ok = All(f).OfType(Of Button).FirstOrDefault(Function(b) b.Text = "OK")
            Dim open = All(f).OfType(Of Button).FirstOrDefault(Function(b) b.Text = "Open")
            If boxes.Count = 1 And ok IsNot Nothing Then
                boxes(0).Text = If(Answers.Count > 0, Answers.Dequeue, "")
                ok.PerformClick()
            ElseIf open IsNot Nothing And Answers.Count > 0 Then
                All(f).Where(Function(c) c.GetType Is GetType(ComboBox)).Last.Text = Answers.Dequeue
                open.PerformClick()
            ElseIf open IsNot Nothing Then
                All(f).OfType(Of Button).First(Function(b) b.Text = "Cancel").PerformClick()
            Else
                ' A message box: keep its text (Mono keeps it in msgbox_text), then answer OK when
                ' the test queued "OK", else close it (Cancel where it offers one).
                Dim text = f.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                Messages.Add(If(text Is Nothing, f.Text, CStr(text.GetValue(f))))
                If Answers.Count > 0 AndAlso Answers.Peek = "OK" Then
                    Answers.Dequeue()
                    ok.PerformClick()
                Else
                    f.Close()
                End If
            End If
        Next
    End Sub

    Private Function All(ByVal c As Control) As IEnumerable(Of Control)
        Return c.Controls.Cast(Of Control).SelectMany(Function(x) {x}.Concat(All(x)))
    End Function
End Module
