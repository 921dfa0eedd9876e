Imports MathNetNumeric

''' <summary>The program's start and its File and Edit menus (jobs 1-8).</summary>
<Collection("window")>
Public Class FileTests
    ''' <summary>
    ''' Each array is a circuit name followed by its netlist lines, as the combo-box names and box
    ''' text asserted below show.
    ''' </summary>
    Private ReadOnly Divider() As String = {"divider", "dcV 1,0 10", "R 1,2 1k", "R 2,0 1k"}
    Private ReadOnly Loop1() As String = {"loop", "dcV 1,0 5", "R 1,0 1k"}

    <Fact>
    Public Sub StartOpensTheMainWindow()
        Dim w = UI.Window()
        ' After start, AfterActivated is set and the title begins with "CYVOLIO". The menu bar
        ' holds exactly File, Edit and Analysis, in that order.
        Assert.True(PlotDeclare.PlotInf.AfterActivated)
        Assert.StartsWith("CYVOLIO", w.Text)
        Assert.Equal({"File", "Edit", "Analysis"}, w.MenuCircuit.Items.Cast(Of ToolStripItem).Select(Function(i) i.Text))
        Assert.True(w.CircuitComboBox.Visible And w.CircuitText.Visible And w.SuPicture.Visible)
    End Sub

    <Fact>
    Public Sub OpenFileListsTheCircuitsAndRefusesTheResultFile()
        ' Creates an empty 9999Result.txt and queues its full path as the answer to the next
        ' prompt. Picking that file must be refused with a message while two.txt's circuits stay
        ' listed.
        File.WriteAllText("9999Result.txt", "")
        UI.Messages.Clear()
        UI.Answers.Enqueue(Path.GetFullPath("9999Result.txt"))
        UI.Open("two.txt", Divider, Loop1)
        Assert.Contains("9999Result.txt can't be selected !", UI.Messages)
        Assert.Equal({"divider", "loop"}, UI.Window.CircuitComboBox.Items.Cast(Of String))
        ' A path shorter than the result file's name.
        File.Delete(UI.Open("/tmp/a.txt", Divider))
        Assert.Equal({"divider"}, UI.Window.CircuitComboBox.Items.Cast(Of String))
    End Sub

    <Fact>
    Public Sub ChoosingACircuitPutsItsNetlistInTheBox()
        UI.Open("two.txt", Divider, Loop1)
        ' Index 1 is the second circuit. Its lines are joined with vbLf in the box.
        UI.Window.CircuitComboBox.SelectedIndex = 1
        Assert.Equal("dcV 1,0 5" & vbLf & "R 1,0 1k", UI.Window.CircuitText.Text)
    End Sub

    <Fact>
    Public Sub NewFileCreatesAnEmptyFileAndRefusesNoName()
        UI.Messages.Clear()
        ' An empty answer is refused. Then "fresh" creates fresh.txt empty, with no circuit
        ' selected and the box cleared.
        UI.Answers.Enqueue("")
        UI.Window.NewFileToolStripMenuItem1.PerformClick()
        Assert.Contains("Didn't input a file name !", UI.Messages)
        UI.Answers.Enqueue("fresh")
        UI.Window.NewFileToolStripMenuItem1.PerformClick()
        Assert.Equal("", File.ReadAllText("fresh.txt"))
        Assert.Equal(-1, UI.Window.CircuitComboBox.SelectedIndex)
        Assert.Equal("", UI.Window.CircuitText.Text)
    End Sub

    <Fact>
    Public Sub NewFileThenSaveWritesTheNewFileAndLeavesTheOldOne()
        ' After a new file, a new circuit and Save, the first file's text must be unchanged. The
        ' new file starts with the circuit name, CRLF and a "+++++" line.
        Dim old = UI.Open("circuits.txt", Divider)
        Dim before = File.ReadAllText(old)
        UI.Answers.Enqueue("newfile2")
        UI.Window.NewFileToolStripMenuItem1.PerformClick()
        UI.Answers.Enqueue("X")
        UI.Window.CreatANewCircuitToolStripMenuItem.PerformClick()
        UI.Window.SaveFileToolStripMenuItem1.PerformClick()
        Assert.Equal(before, File.ReadAllText(old))
        Assert.StartsWith("X" & vbCrLf & "+++++", File.ReadAllText("newfile2.txt"))
    End Sub

    <Fact>
    Public Sub SaveFileWritesEveryCircuitWithTheEditedText()
        Dim f = UI.Open("save.txt", Divider, Loop1)
        UI.Window.CircuitComboBox.SelectedIndex = 0
        ' Edits circuit 0 in the box, saves, and reopens the file. The names must keep their order
        ' and circuit 0 must hold the edit. vbCr is stripped because the reloaded text may carry
        ' CRLF.
        UI.Window.CircuitText.Text = "dcV 1,0 12" & vbLf & "R 1,0 2k"
        UI.Window.SaveFileToolStripMenuItem1.PerformClick()
        UI.Open("save.txt")
        Assert.Equal({"divider", "loop"}, UI.Window.CircuitComboBox.Items.Cast(Of String))
        UI.Window.CircuitComboBox.SelectedIndex = 0
        Assert.Equal("dcV 1,0 12" & vbLf & "R 1,0 2k", UI.Window.CircuitText.Text.Replace(vbCr, ""))
    End Sub

    <Fact>
    Public Sub CreatANewCircuitAddsItAndRefusesNoName()
        UI.Open("create.txt", Divider)
        UI.Messages.Clear()
        ' An empty name is refused. A named circuit becomes the selection with an empty netlist.
        UI.Answers.Enqueue("")
        UI.Window.CreatANewCircuitToolStripMenuItem.PerformClick()
        Assert.Contains("Didn't input the circuit name !", UI.Messages)
        UI.Answers.Enqueue("second")
        UI.Window.CreatANewCircuitToolStripMenuItem.PerformClick()
        Assert.Equal("second", UI.Window.CircuitComboBox.SelectedItem)
        Assert.Equal("", UI.Window.CircuitText.Text)
    End Sub

    <Fact>
    Public Sub DeleteTheCircuitAsksThenRewritesTheFile()
        Dim f = UI.Open("delete.txt", Divider, Loop1)
        UI.Window.CircuitComboBox.SelectedIndex = 0
        ' With no queued answer, the first Delete leaves both circuits. Only the "OK" answer
        ' before the second click removes "divider" from the list and from the file.
        UI.Window.DeleteACircuitToolStripMenuItem1.PerformClick()
        Assert.Equal(2, UI.Window.CircuitComboBox.Items.Count)
        UI.Window.CircuitComboBox.SelectedIndex = 0
        UI.Answers.Enqueue("OK")
        UI.Window.DeleteACircuitToolStripMenuItem1.PerformClick()
        Assert.Equal({"loop"}, UI.Window.CircuitComboBox.Items.Cast(Of String))
        Assert.DoesNotContain("divider", File.ReadAllText(f))
    End Sub

    <Fact>
    Public Sub SaveAsANewCircuitCopiesTheNetlistUnderTheNewName()
        UI.Open("saveas.txt", Divider)
        UI.Window.CircuitComboBox.SelectedIndex = 0
        ' The copy is added after the existing circuit and shows the same netlist.
        UI.Answers.Enqueue("copy")
        UI.Window.SaveAsANewCircuitToolStripMenuItem.PerformClick()
        Assert.Equal({"divider", "copy"}, UI.Window.CircuitComboBox.Items.Cast(Of String))
        Assert.Equal(String.Join(vbLf, Divider.Skip(1)), UI.Window.CircuitText.Text)
    End Sub

    <Fact>
    Public Sub DeletingTheLastCircuitLeavesNoneToSave()
        Dim f = UI.Open("last.txt", Divider)
        UI.Window.CircuitComboBox.SelectedIndex = 0
        UI.Answers.Enqueue("OK")
        ' Deleting the only circuit empties the list, and saving then writes an empty file.
        UI.Window.DeleteACircuitToolStripMenuItem1.PerformClick()
        Assert.Empty(UI.Window.CircuitComboBox.Items)
        UI.Window.SaveFileToolStripMenuItem1.PerformClick()
        Assert.Equal("", File.ReadAllText(f))
    End Sub

    <Fact>
    Public Sub SaveAsANewCircuitTakesTheEditedNetlist()
        UI.Open("saveas2.txt", Divider)
        UI.Window.CircuitComboBox.SelectedIndex = 0
        ' The new circuit must take the edited box text, not the stored netlist.
        Dim edited = String.Join(vbLf, Divider.Skip(1)) & vbLf & "R 2,3 1k"
        UI.Window.CircuitText.Text = edited
        UI.Answers.Enqueue("edited")
        UI.Window.SaveAsANewCircuitToolStripMenuItem.PerformClick()
        Assert.Equal("edited", UI.Window.CircuitComboBox.SelectedItem)
        Assert.Equal(edited, UI.Window.CircuitText.Text)
    End Sub

    <Fact>
    Public Sub NewFileAndAnEmptyFileEmptyTheCombo()
        UI.Open("two.txt", Divider, Loop1)
        ' Both a new file and opening an empty file must clear the list and the combo's text, even
        ' when a circuit was selected before.
        UI.Window.CircuitComboBox.SelectedIndex = 1
        UI.Answers.Enqueue("blank")
        UI.Window.NewFileToolStripMenuItem1.PerformClick()
        Assert.Empty(UI.Window.CircuitComboBox.Items)
        Assert.Equal("", UI.Window.CircuitComboBox.Text)
        UI.Open("two.txt", Divider, Loop1)
        UI.Window.CircuitComboBox.SelectedIndex = 1
        File.WriteAllText("empty.txt", "")
        UI.Open("empty.txt")
        Assert.Empty(UI.Window.CircuitComboBox.Items)
        Assert.Equal("", UI.Window.CircuitComboBox.Text)
    End Sub

    <Fact>
    Public Sub AfterNewFileTheFigureIsSavedAndFoundAgain()
        ' The dialog's name as at the start, before any file was opened.
        UI.Window.OpenFileDialog1.FileName = "OpenFileDialog1"
        ' Runs new file, new circuit, text, save and simulate, then stores the figure with no
        ' message. After reopening and simulating, node 0's x is overwritten with "999", so the
        ' load must bring back the stored value. Trim ignores padding in the stored text.
        UI.Answers.Enqueue("figures2")
        UI.Window.NewFileToolStripMenuItem1.PerformClick()
        UI.Answers.Enqueue("divider")
        UI.Window.CreatANewCircuitToolStripMenuItem.PerformClick()
        UI.Window.CircuitText.Text = String.Join(vbLf, Divider.Skip(1))
        UI.Window.SaveFileToolStripMenuItem1.PerformClick()
        UI.Window.AnalysisSimulateToolStripMenuItem.PerformClick()
        Dim placed = PlotDeclare.PlotNode(0).x
        UI.Messages.Clear()
        UI.Window.SaveTheCircuitsFigureToolStripMenuItem.PerformClick()
        Assert.Empty(UI.Messages)
        UI.Open("figures2.txt")
        UI.Window.CircuitComboBox.SelectedIndex = 0
        UI.Window.AnalysisSimulateToolStripMenuItem.PerformClick()
        PlotDeclare.PlotNode(0).x = "999"
        UI.Window.LoadTheCircuitsFigureToolStripMenuItem1.PerformClick()
        Assert.Equal(placed.Trim, PlotDeclare.PlotNode(0).x.Trim)
    End Sub

    <Fact>
    Public Sub TheFigureIsRefusedBeforeAnAnalysisThenSavedLoadedAndDeleted()
        Dim f = UI.Open("figure.txt", Divider)
        UI.Window.CircuitComboBox.SelectedIndex = 0
        UI.Messages.Clear()
        ' Storing the figure before any analysis is refused with a message.
        UI.Window.SaveTheCircuitsFigureToolStripMenuItem.PerformClick()
        Assert.Contains("Need to analyze this circuit first before store the figure data !", UI.Messages)
        UI.Window.AnalysisSimulateToolStripMenuItem.PerformClick()
        Dim placed = PlotDeclare.PlotNode(0).x
        UI.Window.SaveTheCircuitsFigureToolStripMenuItem.PerformClick()
        ' The stored figure shows up in the file as a "$$$" block, and deleting the figure removes
        ' it.
        Assert.Contains("$$$", File.ReadAllText(f))
        PlotDeclare.PlotNode(0).x = "999"
        UI.Window.LoadTheCircuitsFigureToolStripMenuItem1.PerformClick()
        Assert.Equal(placed, PlotDeclare.PlotNode(0).x)
        UI.Window.DeleteTheCircuitsFigureToolStripMenuItem.PerformClick()
        Assert.DoesNotContain("$$$", File.ReadAllText(f))
    End Sub

    <Fact>
    Public Sub CopyPasteAndCutRefuseWhenNothingIsSelected()
        UI.Open("copy.txt", Divider)
        UI.Window.CircuitComboBox.SelectedIndex = 0
        ' An empty selection makes both Copy and Cut refuse, and the text stays as opened.
        UI.Window.CircuitText.Select(0, 0)
        UI.Messages.Clear()
        UI.Window.CopyCircuitTextToolStripMenuItem.PerformClick()
        UI.Window.CutCircuitTextToolStripMenuItem.PerformClick()
        Assert.Equal({"No item is selected to copy", "No item is selected to cut"}, UI.Messages)
        Assert.Equal(String.Join(vbLf, Divider.Skip(1)), UI.Window.CircuitText.Text)
    End Sub
End Class
