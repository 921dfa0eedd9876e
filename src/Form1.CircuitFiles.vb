' Stores and restores per-circuit data in a text file, and resets simulation and plot state
' between runs. Fdata holds one record per circuit with three text fields; field 1 takes the
' circuit text from CircuitText, and field 2 holds an encoded figure layout. Every save or delete
' rebuilds the whole file from Fdata and overwrites it. FdataCircuitFigFileFill encodes the
' current PlotNode and block-element positions into field 2, and FdataSeperateCircuitFigContent
' decodes them back and redraws. The figure commands need an opened file, a selected circuit and
' PlotInf.PlotNodeAndElement set, and deleting a circuit clears that flag.
Imports System.Math
Imports System.Numerics
Imports MathNet.Numerics.Interpolation
Imports System.Drawing.Drawing2D
Imports MathNet.Numerics
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Writes records 0..FdataNo to PathFile. Fields are joined by a "+++++" line and records by a
    ''' "==========" line, with no separator after the last record. When FdataNo is -1, the file is
    ''' overwritten with an empty string.
    ''' </summary>
    Private Sub FdataSaveFile()
        Dim FdataContent As String = ""
        If PathFile = "" Then
            MsgBox("No File to Save", MsgBoxStyle.OkOnly, "Information")
            Exit Sub
        End If
        If FdataNo > -1 Then
            ' Copies the editor text into the selected record first, so unsaved edits to the
            ' current circuit are written too.
            If CircuitComboBox.SelectedIndex <> -1 Then
                Fdata(CircuitComboBox.SelectedIndex, 1) = CircuitText.Text
            End If
            For i = 0 To FdataNo
                FdataContent = FdataContent + Fdata(i, 0) + vbCrLf
                FdataContent += "+++++" + vbCrLf
                FdataContent = FdataContent + Fdata(i, 1) + vbCrLf
                FdataContent += "+++++" + vbCrLf
                FdataContent = FdataContent + Fdata(i, 2) + vbCrLf
                If i <> FdataNo Then
                    FdataContent += "==========" + vbCrLf
                End If
            Next
        End If
        ' The False argument overwrites rather than appends, so the file always mirrors Fdata
        ' exactly.
        My.Computer.FileSystem.WriteAllText(PathFile, FdataContent, False)
    End Sub
    Private Sub SaveTheCircuitsFigureToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SaveTheCircuitsFigureToolStripMenuItem.Click
        ' A FileName still equal to the default text "OpenFileDialog1" is taken to mean no file
        ' has been opened yet.
        If OpenFileDialog1.FileName = "OpenFileDialog1" Then
            MsgBox("Need to input a file name first!", MsgBoxStyle.OkOnly, "Information")
            Exit Sub
        End If
        If CircuitComboBox.SelectedIndex = -1 Then
            MsgBox("Need to select a circuit name !", MsgBoxStyle.OkOnly, "Information")
            Exit Sub
        End If
        ' Field 2 is built from PlotNode and ele, which only hold this circuit's layout after an
        ' analysis has set this flag.
        If PlotInf.PlotNodeAndElement = False Then
            MsgBox("Need to analyze this circuit first before store the figure data !", MsgBoxStyle.OkOnly, "Information")
            Exit Sub
        End If
        FdataCircuitFigFileFill(CircuitComboBox.SelectedIndex)
        FdataSaveFile()
    End Sub
    ''' <summary>
    ''' Clears the selected circuit's figure field and rewrites every record to FullPath in the same
    ''' format as FdataSaveFile. The editor text is not copied into field 1 here.
    ''' </summary>
    Private Sub DeleteTheCircuitsFigureToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DeleteTheCircuitsFigureToolStripMenuItem.Click
        If OpenFileDialog1.FileName = "OpenFileDialog1" Then
            MsgBox("Need to input a file name first!", MsgBoxStyle.OkOnly, "Information")
            Exit Sub
        End If
        If CircuitComboBox.SelectedIndex = -1 Then
            MsgBox("Need to select a circuit name !", MsgBoxStyle.OkOnly, "Information")
            Exit Sub
        End If
        If PlotInf.PlotNodeAndElement = False Then
            MsgBox("Need to analyze this circuit first before store the figure data !", MsgBoxStyle.OkOnly, "Information")
            Exit Sub
        End If
        Dim FdataContent1 As String = ""
        If FdataNo > -1 Then
            For i = 0 To FdataNo
                FdataContent1 = FdataContent1 + Fdata(i, 0) + vbCrLf
                FdataContent1 += "+++++" + vbCrLf
                FdataContent1 = FdataContent1 + Fdata(i, 1) + vbCrLf
                FdataContent1 += "+++++" + vbCrLf
                ' Clears the in-memory field as well as the written one, so a later load reports
                ' that no figure is stored.
                If CircuitComboBox.SelectedIndex = i Then
                    Fdata(i, 2) = ""
                End If
                FdataContent1 = FdataContent1 + Fdata(i, 2) + vbCrLf
                If i <> FdataNo Then
                    FdataContent1 += "==========" + vbCrLf
                End If
            Next
        End If
        My.Computer.FileSystem.WriteAllText(FullPath, FdataContent1, False)
        AllPlot()
    End Sub
    ''' <summary>
    ''' Encodes the layout into field 2 of record ii. Each plot node becomes "#"-separated fields
    ''' ending in "$$$". The block-element list follows the last node, so splitting on "$$$" yields
    ''' PlotNodeNo+2 pieces; the last piece is empty when there are no blocks.
    ''' </summary>
    Private Sub FdataCircuitFigFileFill(ByVal ii As Integer)
        If ii = -1 Then
            Exit Sub
        End If
        Dim FigNodeContent As String = ""
        Dim FigData As String = ""
        For i = 0 To PlotNodeNo
            FigNodeContent = PlotNode(i).x + "#"
            FigNodeContent = FigNodeContent + PlotNode(i).y + "#"
            FigNodeContent = FigNodeContent + PlotNode(i).selfC1 + "#"
            FigNodeContent = FigNodeContent + PlotNode(i).selfC2 + "#"
            FigNodeContent = FigNodeContent + PlotNode(i).eleNo + "#"
            ' Str puts a leading space before non-negative numbers (5 becomes " 5"). The loader's
            ' CType and Val conversions accept that space.
            FigNodeContent = FigNodeContent + Str(PlotNode(i).PlotType) + "," + Str(PlotNode(i).Label) + "," + Str(PlotNode(i).ConnNo) + "," + Str(PlotNode(i).Width) + "," + Str(PlotNode(i).Ox) + "," + Str(PlotNode(i).Oy) + "#"
            ' The two "--- " fields only pad each node to eight fields. The loader reads them back
            ' and discards them.
            FigNodeContent = FigNodeContent + "--- #"
            FigNodeContent = FigNodeContent + "--- #"
            FigData += FigNodeContent + "$$$"
        Next
        If NoElement <> -1 Then
            Dim EleFigContent As String = ""
            For i = 0 To NoElement
                ' Only elements named "B" in any case are stored. Each becomes eight "!"-separated
                ' fields ending in "|": L1, L2, name, value text and the two block corner
                ' coordinates.
                If ele(i).Name.ToUpper = "B" Then
                    EleFigContent += Str(ele(i).L1) + "!" + Str(ele(i).L2) + "!" + ele(i).Name + "!" + ele(i).ValueText + "!"
                    EleFigContent += Str(ele(i).Block1X) + "!" + Str(ele(i).Block1Y) + "!" + Str(ele(i).Block2X) + "!" + Str(ele(i).Block2Y) + "|"
                End If
            Next
            FigData += EleFigContent
        End If
        Fdata(ii, 2) = FigData

    End Sub

    Private Sub LoadTheCircuitsFigureToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LoadTheCircuitsFigureToolStripMenuItem1.Click
        If OpenFileDialog1.FileName = "OpenFileDialog1" Then
            MsgBox("Need to input a file name first!", MsgBoxStyle.OkOnly, "Information")
            Exit Sub
        End If
        If CircuitComboBox.SelectedIndex = -1 Then
            MsgBox("Need to select a circuit name !", MsgBoxStyle.OkOnly, "Information")
            Exit Sub
        End If
        If PlotInf.PlotNodeAndElement = False Then
            MsgBox("Need to analyze this circuit first before load the stored figure data !", MsgBoxStyle.OkOnly, "Information")
            Exit Sub
        End If
        ' Decodes the stored figure of the selected circuit onto the current PlotNode and ele
        ' arrays.
        FdataSeperateCircuitFigContent(Fdata(CircuitComboBox.SelectedIndex, 2))
    End Sub
    ''' <summary>
    ''' Restores nothing unless the stored node count matches the current one. It also stops without
    ''' a message if any node keeps its Label but has a different ConnNo.
    ''' </summary>
    Private Sub FdataSeperateCircuitFigContent(ByVal ss As String)
        If ss.Length = 0 Then
            MsgBox("No Fig's information has been stored !", MsgBoxStyle.OkOnly, "Information")
            Exit Sub
        End If
        Dim individual() As String = Split(ss, "$$$")
        ' Example: with PlotNodeNo = 1 and no blocks, "n0$$$n1$$$" splits into three pieces, which
        ' equals 1 + 2, so the load goes on.
        If individual.Length <> PlotNodeNo + 2 Then
            MsgBox("The Old Fig's Nodes doesn't equal to the new PlotNodeNo !", MsgBoxStyle.OkOnly, "Information")
            Exit Sub
        End If
        Dim fir() As String
        Dim current As String
        Dim ss1() As String
        ' Checks every node before assigning any, so a mismatch leaves PlotNode untouched instead
        ' of half restored.
        For j = 0 To PlotNodeNo
            fir = Split(individual(j), "#")
            current = fir(5)
            ss1 = Split(current, ",")
            If PlotNode(j).Label = CType(ss1(1), Double) And PlotNode(j).ConnNo <> CType(ss1(2), Double) Then
                Exit Sub
            End If
        Next
        For j = 0 To PlotNodeNo
            fir = Split(individual(j), "#")
            PlotNode(j).x = fir(0)
            PlotNode(j).y = fir(1)
            PlotNode(j).selfC1 = fir(2)
            PlotNode(j).selfC2 = fir(3)
            PlotNode(j).eleNo = fir(4)
            current = fir(5)
            ss1 = Split(current, ",")
            PlotNode(j).PlotType = CType(ss1(0), suCType)
            PlotNode(j).Label = CType(ss1(1), Integer)
            PlotNode(j).ConnNo = CType(ss1(2), Integer)
            PlotNode(j).Width = CType(ss1(3), Integer)
            PlotNode(j).Ox = CType(ss1(4), Integer)
            PlotNode(j).Oy = CType(ss1(5), Integer)
            ' Fields 6 and 7 are the padding written by FdataCircuitFigFileFill and carry no data.
            current = fir(6)
            current = fir(7)
        Next
        If individual(individual.Length - 1) <> "" Then
            Dim fir1() As String
            Dim ss2() As String
            ' The trailing "|" leaves an empty last piece. It splits into one field and is skipped
            ' by the eight-field check.
            fir1 = Split(individual(individual.Length - 1), "|")
            If fir1.Length <> -1 Then
                For k = 0 To fir1.Length - 1
                    ss2 = Split(fir1(k), "!")
                    If ss2.Length <> 8 Then
                        Continue For
                    End If
                    For j = 0 To NoElement
                        ' An element takes the stored block coordinates only if its value text,
                        ' name (ignoring case), L1 and L2 all match. Every matching element is
                        ' updated, not just the first.
                        If ele(j).ValueText = ss2(3) And ele(j).Name.ToUpper = ss2(2).ToUpper And ele(j).L1 = Val(ss2(0)) And ele(j).L2 = Val(ss2(1)) Then
                            ele(j).Block1X = CType(Val(ss2(4)), Single)
                            ele(j).Block1Y = CType(Val(ss2(5)), Single)
                            ele(j).Block2X = CType(Val(ss2(6)), Single)
                            ele(j).Block2Y = CType(Val(ss2(7)), Single)
                        End If
                    Next
                Next

            End If
        End If
        AllPlot()
    End Sub
    ''' <summary>
    ''' Removes the selected record after an OK/Cancel confirmation, rewrites the file and reparses
    ''' it through FdataSeperate. It then clears the selection, the editor text and the analysis
    ''' flag.
    ''' </summary>
    Private Sub DeleteACircuitToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DeleteACircuitToolStripMenuItem1.Click
        If OpenFileDialog1.FileName = "OpenFileDialog1" Then
            MsgBox("Need to input a file name first!", MsgBoxStyle.OkOnly, "Information")
            Exit Sub
        End If
        If CircuitComboBox.SelectedIndex = -1 Then
            MsgBox("Need to select a circuit name !", MsgBoxStyle.OkOnly, "Information")
            Exit Sub
        End If
        Dim selectCir = CircuitComboBox.SelectedItem.ToString()
        Dim ss = "Delete  ' " + selectCir + " ' ? "
        If MsgBox(ss, MsgBoxStyle.OkCancel, "Information") = MsgBoxResult.Cancel Then
            Exit Sub
        End If
        Dim FdataGNo As Integer = -1
        Dim FdataContent2 = ""
        If FdataNo > -1 Then
            For i = 0 To FdataNo
                If i = CircuitComboBox.SelectedIndex Then
                    Continue For
                End If
                ' FdataGNo counts the records written so far. After the loop it becomes the new
                ' highest index, one less than before.
                FdataGNo += 1
                FdataContent2 = FdataContent2 + Fdata(i, 0) + vbCrLf
                FdataContent2 += "+++++" + vbCrLf
                FdataContent2 = FdataContent2 + Fdata(i, 1) + vbCrLf
                FdataContent2 += "+++++" + vbCrLf
                FdataContent2 = FdataContent2 + Fdata(i, 2) + vbCrLf
                ' This omits the separator after the last kept record. Example: with FdataNo = 2,
                ' deleting record 2 writes record 0 with a separator; record 1 then gives FdataGNo
                ' = 1 = FdataNo - 1, so none follows it.
                If i <> FdataNo And FdataGNo <> FdataNo - 1 Then
                    FdataContent2 += "==========" + vbCrLf
                End If
            Next
            FdataNo = FdataGNo
        End If
        My.Computer.FileSystem.WriteAllText(FullPath, FdataContent2, False)
        ' Reads the file back with the system default encoding, so FdataSeperate parses exactly
        ' what was written.
        Dim txtStreamReader As String = My.Computer.FileSystem.ReadAllText(FullPath, System.Text.Encoding.Default)
        FdataSeperate(txtStreamReader)
        ' The deleted circuit's analysis no longer applies, so figure save, delete and load are
        ' refused until the next analysis.
        PlotInf.PlotNodeAndElement = False
        CircuitComboBox.SelectedIndex = -1
        CircuitText.Text = ""
        FdataIndex = -1
    End Sub
    ''' <summary>
    ''' Prints, for 0.5..9.5 and then 0.4..9.4, the value rounded with
    ''' MidpointRounding.AwayFromZero. For example, 2.5 prints 3 and 2.4 prints 2. It has no Handles
    ''' clause, so only an explicit call or AddHandler runs it.
    ''' </summary>
    Private Sub RoundToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim aa As Double
        For i = 0 To 9
            aa = 0.5 + i
            Debug.Print("a== " & aa & "  " & Math.Round(aa, 0, MidpointRounding.AwayFromZero))
        Next
        For i = 0 To 9
            aa = 0.4 + i
            Debug.Print("a== " & aa & "  " & Math.Round(aa, 0, MidpointRounding.AwayFromZero))
        Next
    End Sub
    Private Sub SuPicture_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SuPicture.Click
    End Sub

    ''' <summary>
    ''' Index 0 resets every simulate flag, the transfer-function and Bode strings and plots
    ''' xyT(0..5) before a run. Index 1 re-initialises only the traces in use, up to xyTNo and
    ''' BodeNo. Any other index does nothing.
    ''' </summary>
    Private Sub AllsimulateAndPlotInitial(ByVal index As Integer)
        Select Case index
            Case 0
                IncNode = 90
                simulate.phasor = False
                simulate.ac = False
                simulate.ACm = False
                simulate.dc = False
                simulate.s = False
                simulate.Thevenin = False
                simulate.sPeriod = False
                simulate.SuperPosition = False
                simulate.selected = False
                simulate.Switch = False
                simulate.Transformer = False
                simulate.SweepF = False
                simulate.SweepW = False
                simulate.TimeMark = 100000
                simulate.CL = False
                simulate.Hs = False
                simulate.Block = False
                ' The source a pass ran on is no part of the next run's state.
                SourceName = ""
                simulate.PeriodWave = False
                For i = 0 To 10
                    TransF(i).DownString = ""
                    TransF(i).UpString = ""
                Next
                For i = 0 To 5
                    PlotAllInitial(xyT(i))
                Next

                For i = 0 To 5
                    Bode(i).DownString = ""
                    Bode(i).UpString = ""
                Next
            Case 1
                ' Records the element count at this point as PlotEleNo.
                PlotEleNo = NoElement
                If xyTNo > -1 Then
                    For i = 0 To xyTNo
                        ' Only XY, root-locus and Nyquist traces are re-initialised; other trace
                        ' types keep their state.
                        If xyT(i).Type = "PLOTXY" Or xyT(i).Type = "PLOTRLOCUS" Or xyT(i).Type = "PLOTNYQUIST" Then
                            PlotXYTraceInitial(xyT(i))
                        End If
                    Next
                End If

                If BodeNo > -1 Then
                    For i = 0 To BodeNo
                        PlotBodeInitial(Bode(i))
                    Next
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Only ever sets SuperPosition to True, never back to False, so the flag must be cleared
    ''' first, as index 0 of AllsimulateAndPlotInitial does. A DC analysis alone is enough to set
    ''' it.
    ''' </summary>
    Private Sub comCheckSuperposition()
        If simulate.dc Then
            simulate.SuperPosition = True
        End If
        ' Compares each unordered pair of elements once; the outer loop stops one short because
        ' the inner loop starts at i+1. With NoElement at 0 or -1, no pair is checked.
        For i = 0 To NoElement - 1
            If ele(i).Name = "acV" Or ele(i).Name = "acI" Then
                For j = i + 1 To NoElement
                    If ele(j).Name = "acV" Or ele(j).Name = "acI" Then
                        If ele(i).Name <> ele(j).Name Then
                            simulate.SuperPosition = True
                        End If
                        ' Example: an "acV" at Omega 1 and another "acV" at Omega 2 set the flag.
                        ' Two "acV" at the same Omega leave it unchanged. Names are compared
                        ' case-sensitively.
                        If ele(i).Omega <> ele(j).Omega Then
                            simulate.SuperPosition = True
                        End If
                    End If
                Next
            End If
        Next
    End Sub
End Class
