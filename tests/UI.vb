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
    ''' Writes the netlist as a one-circuit file, opens it with File > Open, chooses it in the
    ''' combo box and runs Analysis > Analysis/Simulate. Returns what 9999Result.txt then holds.
    ''' </summary>
    Public Function Simulate(ByVal ParamArray lines() As String) As String
        Dim w = Window()
        Dim circuit As String = Path.GetFullPath("circuit.txt")
        File.WriteAllText(circuit, "circuit" & vbLf & "+++++" & vbLf & String.Join(vbLf, lines) & vbLf & "+++++" & vbLf)
        Answers.Enqueue(circuit)
        w.OpenFileToolStripMenuItem1.PerformClick()
        w.CircuitComboBox.SelectedIndex = 0
        Messages.Clear()
        w.AnalyszsSimulateToolStripMenuItem.PerformClick()
        Return File.ReadAllText("9999Result.txt")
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
            ElseIf open IsNot Nothing Then
                All(f).Where(Function(c) c.GetType Is GetType(ComboBox)).Last.Text = If(Answers.Count > 0, Answers.Dequeue, "")
                open.PerformClick()
            Else
                ' A message box: keep its text (Mono keeps it in msgbox_text) and close it.
                Dim text = f.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                Messages.Add(If(text Is Nothing, f.Text, CStr(text.GetValue(f))))
                f.Close()
            End If
        Next
    End Sub

    Private Function All(ByVal c As Control) As IEnumerable(Of Control)
        Return c.Controls.Cast(Of Control).SelectMany(Function(x) {x}.Concat(All(x)))
    End Function

End Module
