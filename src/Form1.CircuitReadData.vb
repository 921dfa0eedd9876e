' Reads a circuit description typed in the CircuitText box, parses each non-blank line into the
' shared ele() array, lays out drawing positions for its nodes, and hands the circuit to an
' analysis routine picked by PlotInf.CalculateType. There are two read paths: comCircuitReadData
' checks the circuit with CheckMethodProblem(2), while RealCircuitReadData uses
' CheckMethodProblem(1), drops lines whose parse fails CheckOk and prepares PLOTXY traces. Both
' share NoElement, ele(), PlotNode() and PlotInf, and both must parse before PlotInfFill, which
' resets and rebuilds the node layout through repeated PlotInfNode calls. The form also sets
' itself up once on activation, moves or widens the circuit group box by mouse, loads stored
' circuits from Fdata, and fills circles from sine and cosine tables built once.
Imports MathNet.Numerics.LinearAlgebra
Imports MathNet.Numerics.LinearAlgebra.Double
Imports System.Math

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Picks the selected-source analysis and runs it through the path that checks with
    ''' CheckMethodProblem(2).
    ''' </summary>
    Private Sub SelectedSourceToolStripMenuItem1_Click(sender As Object, e As EventArgs)
        PlotInf.CalculateType = SuDeclare.CircuitType.SelectedSource 'selected for individual
        comCircuitReadData()

    End Sub

    Private Sub TheveninToolStripMenuItem2_Click(sender As Object, e As EventArgs)
        PlotInf.CalculateType = SuDeclare.CircuitType.Thevenin
        comCircuitReadData()
    End Sub

    Private Sub MsgBoxSu(ByVal a As String)
        MsgBox(a, , "Information")
    End Sub
    ''' <summary>
    ''' strLine has slots 0 to 100, so at most 101 non-blank lines can be held; NoElement ends as
    ''' the index of the last kept line, with -1 meaning none.
    ''' </summary>
    Private Sub comCircuitReadData()
        Dim strLine(100), strText As String
        Dim ArrStr() As String
        Dim j, i As Integer

        AllElementInitial()

        Debug.Print("============ Ac  Begin =================================================================")

        '================================================================================================================

        strText = CircuitText.Text ''the data is saved to edit window(text box)
        ' AllElementInitial has already run, so an empty editor leaves the elements cleared and
        ' nothing analysed.
        If strText.Length = 0 Then
            MsgBox("Please Select a Circuit First !", , "Information")
            Exit Sub
        End If
        ' Text with CRLF endings keeps a trailing vbCr on each piece. For example, "R1 1 2 10"
        ' followed by a blank line splits into "R1 1 2 10" plus vbCr, a lone vbCr and an empty
        ' string; only the first is kept, and it still carries its vbCr into aParseEleString.
        ArrStr = Split(strText, vbLf)  'seperate to another array, each element is string

        NoElement = -1

        For j = 0 To ArrStr.Length - 1 '  learn the string, put into the array ele()
            If (ArrStr(j).Trim <> "") And (ArrStr(j) <> vbCr) Then

                NoElement = NoElement + 1
                strLine(NoElement) = ArrStr(j)

            End If

        Next

        ' CInt throws if the ground box does not hold a number.
        RefGround = CInt(GroundBox.Text)
        Debug.Print("NoElement= " & NoElement)

        For i = 0 To NoElement

            aParseEleString(strLine(i), ele(i))

        Next

        ' When the check fails, no layout or analysis is done for this circuit.
        If Not CheckMethodProblem(2) Then Exit Sub  ' 2 is Ac, 1 is Dc

        'node number 从 0开始.

        PlotInfFill()

        ' CalculateType keeps whatever the last menu set, so exactly one of these four routines
        ' runs, or none if it holds another value.
        If PlotInf.CalculateType = CircuitType.Thevenin Then comNodeAnalysisThevenin()
        If PlotInf.CalculateType = CircuitType.AllSources Then comNodeAnalysisAllSources()
        If PlotInf.CalculateType = CircuitType.IndividualSource Then comNodeAnalysisSuperpositionSource()
        If PlotInf.CalculateType = CircuitType.SelectedSource Then comNodeAnalysisSelectedSource()


        ' Column 2 of the selected Fdata row holds extra figure content for the circuit; an empty
        ' column ends the run after the analysis.
        If Fdata(CircuitComboBox.SelectedIndex, 2).Length = 0 Then Exit Sub
        FdataSeperateCircuitFigContent(Fdata(CircuitComboBox.SelectedIndex, 2))
    End Sub
    ''' <summary>
    ''' Runs on every activation, but the guard below limits the layout and table setup to the first
    ''' one.
    ''' </summary>
    Private Sub Form1_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        Dim SuColor As System.Drawing.Color
        ' The setup is done once; a later activation keeps the box, the picture and the title.
        If PlotInf.AfterActivated Then Exit Sub
        Me.Text = "CYVOLIO - Circuit Analysis"

        GBCircuit.Left = 0
        ' The group box sits just under the menu bar at 300 by 290; PlotMode is right-aligned with
        ' a 4-pixel margin and ModeText sits 6 pixels to its left.
        GBCircuit.Top = MenuCircuit.Height
        GBCircuit.Height = 290
        GBCircuit.Width = 300
        PlotMode.Left = GBCircuit.Width - PlotMode.Width - 4
        ModeText.Left = PlotMode.Left - ModeText.Width - 6
        GroundBox.Left = GroundNode.Width + 8
        CircuitText.Width = 290
        CircuitName.Left = 4
        CircuitComboBox.Left = CircuitName.Width + 8
        SuPicture.BackColor = Color.LightYellow  'color for analysis, Light wave


        PlotInf.textX = 700
        PlotInf.textY = 10

        AllInitialOnce()

        ' The flag is set only after setup finishes, so if setup throws, the next activation tries
        ' again.
        PlotInf.AfterActivated = True

    End Sub

    Private Sub AllInitialOnce()

        PlotScale = 1

        AllPlotSetUp()

        ' This constant is pi/180, so each table index is an angle in whole degrees.
        deg2pi = 0.017453292519943295
        Dim i As Integer
        ' Entries 0 to 400 are filled; PlotFillCircle reads indexes 1 to 361, so these tables must
        ' exist before any circle is drawn.
        For i = 0 To 400
            sinI(i) = Math.Sin(i * deg2pi) ''for circle shape drawing
            cosI(i) = Math.Cos(deg2pi * i)
        Next

    End Sub

    ''' <summary>
    ''' Records the grab point inside the box, the mouse position in form coordinates and the
    ''' current width; MouseMove uses them so a right-drag moves the box and a left-drag widens it.
    ''' </summary>
    Private Sub GBCircuit_MouseDown(sender As Object, e As MouseEventArgs) Handles GBCircuit.MouseDown
        If e.Button = Windows.Forms.MouseButtons.Left Or e.Button = Windows.Forms.MouseButtons.Right Then
            If sender.Equals(Me.GBCircuit) Then

                MovePoint = GBCircuit.PointToClient(MousePosition)
                MovePointMe = Me.PointToClient(MousePosition)
                GBcircuitWidth = GBCircuit.Width

            End If


        End If
    End Sub

    Private Sub GBCircuit_MouseMove(sender As Object, e As MouseEventArgs) Handles GBCircuit.MouseMove

        If e.Button = Windows.Forms.MouseButtons.Right Then
            If sender.Equals(Me.GBCircuit) Then
                Dim LeftTop As Point
                ' Subtracting the grab offset keeps the grabbed point under the cursor. For
                ' example, a grab at (20,10) with the mouse at (120,80) puts the box at (100,70);
                ' it is then held at or right of x=0 and at or below the menu bar.
                LeftTop = PointToClient(MousePosition) - MovePoint
                If LeftTop.X < 0 Then LeftTop.X = 0
                If LeftTop.Y < MenuCircuit.Height Then LeftTop.Y = MenuCircuit.Height
                GBCircuit.Location = LeftTop
            End If
        End If

        If e.Button = Windows.Forms.MouseButtons.Left Then
            If sender.Equals(Me.GBCircuit) Then
                Dim PP As Point
                PP = Me.PointToClient(MousePosition)
                Dim cWidth As Integer
                ' The new width is the starting width plus the horizontal travel since the press.
                ' For example, 300 + 330 - 250 = 380 is applied; a result of 300 or less is
                ' ignored, and the box keeps its last width.
                cWidth = GBcircuitWidth + PP.X - MovePointMe.X
                If cWidth > 300 Then
                    GBCircuit.Width = cWidth
                    CircuitText.Width = cWidth - 10
                    ButExpand.Left = cWidth - 20
                    ButClosed.Left = cWidth - 40
                End If
            End If
        End If

        ' The redraw happens on every mouse move over the box, whether or not a button is held.
        AllPlot()
        MeUpdate()

    End Sub
    ''' <summary>
    ''' Gives a circuit node label a screen position and records each element touching it. x, y,
    ''' eleNo, selfC1 and selfC2 are comma-joined strings built with Str, so numbers carry a leading
    ''' space. cNo returns which connection point on that node the element uses.
    ''' </summary>
    Private Sub PlotInfNode(ByVal eleNo As Integer, ByVal Label As Integer, ByRef cNo As Integer)
        'routine is working together with AllPLotComponents,it is basically for same location to display vopltage

        Dim dyy, connNo, i As Integer


        If Label = PlotNull Then Exit Sub

        dyy = -30
        connNo = 0

        ' The very first node goes at the origin (Ox,Oy), even when its label is 0.
        If PlotNodeNo = -1 Then 'not find
            PlotNodeNo = 0
            PlotNode(PlotNodeNo).x = Str(PlotInf.Ox)
            PlotNode(PlotNodeNo).y = Str(PlotInf.Oy)
            PlotNode(PlotNodeNo).eleNo = Str(eleNo)
            PlotNode(PlotNodeNo).Label = Label
            PlotNode(PlotNodeNo).ConnNo = 0
            cNo = 0 ' fist is 0.

            PlotNode(PlotNodeNo).Ox = PlotInf.Ox
            PlotNode(PlotNodeNo).Oy = PlotInf.Oy
        Else

            For i = 0 To PlotNodeNo
                If PlotNode(i).Label = Label Then
                    'point find
                    PlotNode(i).eleNo = PlotNode(i).eleNo & "," & Str(eleNo)
                    ' selfC1 and selfC2 grow in step: the first repeat adds 0 and 1, and later
                    ' ones add ConnNo and ConnNo+1, so position k in one list is paired with k+1
                    ' in the other.
                    If PlotNode(i).ConnNo = 0 Then
                        PlotNode(i).selfC1 = "0"
                        PlotNode(i).selfC2 = "1"
                    Else
                        PlotNode(i).selfC1 = PlotNode(i).selfC1 & "," & Str(PlotNode(i).ConnNo)
                        PlotNode(i).selfC2 = PlotNode(i).selfC2 & "," & Str(PlotNode(i).ConnNo + 1)
                    End If

                    PlotNode(i).ConnNo = PlotNode(i).ConnNo + 1
                    cNo = PlotNode(i).ConnNo ' plotnode(5). for exmaple, the first is 1,
                    ' Each further connection is shifted ddx to the right of the node's origin.
                    ' With ddx 70 and Ox 400, the second connection gives x " 400, 470".
                    PlotNode(i).x = PlotNode(i).x & "," & Str(PlotInf.ddx * PlotNode(i).ConnNo + PlotNode(i).Ox)
                    PlotNode(i).y = PlotNode(i).y & "," & Str(PlotNode(i).Oy)

                    Exit Sub
                End If


            Next
            'not find, new node

            PlotNodeNo = PlotNodeNo + 1
            ' With the defaults dx 30 and dy -70, node 0 goes to (370, 400).
            If Label = 0 Then
                PlotNode(PlotNodeNo).x = Str(PlotInf.Ox - PlotInf.dx)
                PlotNode(PlotNodeNo).y = Str(PlotInf.Oy - PlotInf.dy)
                PlotNode(PlotNodeNo).Ox = PlotInf.Ox - PlotInf.dx
                PlotNode(PlotNodeNo).Oy = PlotInf.Oy - PlotInf.dy
            Else
                ' Other nodes step right by dx per index and step up by dy for indexes below 4,
                ' and by 30 after that. For example, index 2 lands at (460, 190) and index 5 at
                ' (550, 180).
                If PlotNodeNo < 4 Then
                    connNo = PlotInf.dy
                Else
                    connNo = dyy
                End If
                PlotNode(PlotNodeNo).x = Str(PlotInf.Ox + PlotInf.dx * PlotNodeNo)
                PlotNode(PlotNodeNo).y = Str(PlotInf.Oy + connNo * PlotNodeNo)
                PlotNode(PlotNodeNo).Ox = PlotInf.Ox + PlotInf.dx * PlotNodeNo
                PlotNode(PlotNodeNo).Oy = PlotInf.Oy + connNo * PlotNodeNo
            End If

            PlotNode(PlotNodeNo).eleNo = Str(eleNo)
            PlotNode(PlotNodeNo).Label = Label
            PlotNode(PlotNodeNo).ConnNo = 0
            cNo = 0


        End If


    End Sub

    'initial plotInf
    Private Sub PlotInfInitial()
        ' Empties the node and element layout and restores default geometry. The loops touch
        ' indexes 0 to 100, and ConnNo -1 marks an unused node slot.
        Dim i As Integer
        Debug.Print("plotInf   Initial====================== ")
        PlotNodeNo = -1
        PlotEleNo = -1



        '===============================================================
        PlotInf.circleR = 5 'radium for plot node
        PlotInf.Ox = 400    ' set for 0 in node plot
        PlotInf.Oy = 330
        PlotInf.dx = 30
        PlotInf.dy = -70
        PlotInf.ddx = 70    '  for parellel elements
        PlotInf.ddy = -20
        PlotInf.PlotYN = True

        PlotInf.FocusColor = Color.Red
        PlotInf.Color = Color.Black
        PlotInf.FocusNode = False
        PlotInf.FocusText = False
        PlotInf.FocusEle = False
        PlotInf.FocusLine = False
        PlotInf.FocusCircuit = False
        PlotInf.NodeMark = 0

        PlotInf.ResultText = 0
        PlotInf.ShortCircuit = False
        PlotInf.PlotNodeAndElement = True

        For i = 0 To 100    ' initial all the element with mark PlotNull 
            PlotEle(i).L1 = PlotNull
            PlotEle(i).L2 = PlotNull
            PlotEle(i).L3 = PlotNull
            PlotEle(i).cNo1 = PlotNull
            PlotEle(i).cNo2 = PlotNull
            PlotEle(i).cNo3 = PlotNull

            PlotEle(i).Rotate = 0
            PlotEle(i).Pcolor = Color.Black
            PlotEle(i).Width = 2
        Next

        For i = 0 To 100
            PlotNode(i).ConnNo = -1
            PlotNode(i).eleNo = ""
            PlotNode(i).Label = PlotNull
            PlotNode(i).x = ""
            PlotNode(i).y = ""
            PlotNode(i).selfC1 = ""
            PlotNode(i).selfC2 = ""
            PlotNode(i).PlotType = suCType.Connection
            PlotNode(i).Width = 2

            PlotEle(i).Pcolor = Color.Black

        Next
    End Sub

    ''' <summary>
    ''' Rebuilds the node layout from the parsed elements; the call to PlotInfInitial below drops
    ''' any earlier layout first.
    ''' </summary>
    Private Sub PlotInfFill()
        Dim i As Integer
        Dim AddArr() As String, AddNo As String
        PlotInfInitial()

        Dim j As Integer
        For j = 0 To NoElement ' for all the element from string

            ' Only C, L, R and Z set a plot type; any other name leaves PlotType as it was,
            ' because PlotInfInitial does not reset it.
            Select Case ele(j).Name
                Case "C"
                    PlotEle(j).PlotType = suCType.C
                Case "L"
                    PlotEle(j).PlotType = suCType.L
                Case "R"
                    PlotEle(j).PlotType = suCType.R
                Case "Z"
                    PlotEle(j).PlotType = suCType.Z

                Case "NODE", "node", "Node"
                Case Else
                    Exit Select

            End Select


            ' Terminals labelled PlotNull are skipped inside PlotInfNode; the connection index is
            ' written back into the element's LxiNo field.
            PlotInfNode(j, ele(j).L1, ele(j).L1iNo)
            PlotInfNode(j, ele(j).L2, ele(j).L2iNo)
            PlotInfNode(j, ele(j).L3, ele(j).L3iNo)

            ' These three-terminal parts register their terminals a second time, so each terminal
            ' gets an extra connection point and LxiNo ends at the later index.
            If ele(j).Name = "OpAmp" Or ele(j).Name = "npn" Or ele(j).Name = "pnp" Then
                PlotInfNode(j, ele(j).L1, ele(j).L1iNo)
                PlotInfNode(j, ele(j).L2, ele(j).L2iNo)
                PlotInfNode(j, ele(j).L3, ele(j).L3iNo)


            End If

            If ele(j).Name = "SPDT" Then
                PlotInfNode(j, ele(j).L1, ele(j).L1iNo)
                PlotInfNode(j, ele(j).L2, ele(j).L2iNo)
                PlotInfNode(j, ele(j).L3, ele(j).L3iNo)

            End If

        Next

        ' AddNodeString lists extra node labels separated by "|", for example "3|5"; each is
        ' registered as if touched by element 0, and a non-numeric entry makes CInt throw.
        If AddNodeString = "" Then Exit Sub
        AddNo = 0
        AddArr = Split(AddNodeString, "|")
        For i = 0 To AddArr.Length - 1
            PlotInfNode(0, CInt(AddArr(i)), AddNo)
        Next

    End Sub


    ''' <summary>
    ''' Loads the chosen circuit text from column 1 of Fdata into the editor and remembers the row
    ''' in FdataIndex. No selection (-1) is ignored.
    ''' </summary>
    Private Sub CircuitComboBox_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CircuitComboBox.SelectedIndexChanged
        If CircuitComboBox.SelectedIndex = -1 Then
            Exit Sub
        End If
        CircuitComboBox.Text = CircuitComboBox.SelectedItem.ToString
        CircuitText.Text = Fdata(CircuitComboBox.SelectedIndex, 1)
        FdataIndex = CircuitComboBox.SelectedIndex

        ' This stays off only until the next read, when PlotInfInitial turns it back on.
        PlotInf.PlotNodeAndElement = False ' only for analysis
        Me.Text = "CYVOLIO-Circuit Analysis"
        AllPlot()
    End Sub

    ''' <summary>
    ''' A line whose parse leaves CheckOk false gives up its slot to the next line. For example,
    ''' lines A, B (rejected) and C end with A at 0 and C at 1, and NoElement is 1.
    ''' </summary>
    Private Sub RealCircuitReadData()
        Dim strLine(100) As String, strText As String
        Dim j, NodeNo As Integer

        Dim i As Integer
        Dim ArrStr() As String ' for each element

        AllElementInitial()

        Debug.Print("============ Dc  Begin =================================================================")

        strText = CircuitText.Text ''the data is saved to edit window(text box)
        If strText.Length = 0 Then
            MsgBox("Please Select a Circuit File First !", , "Information")
            Exit Sub
        End If
        ArrStr = Split(strText, vbLf)  'seperate to another array, each element is string

        NoElement = -1

        For j = 0 To ArrStr.Length - 1 '  learn the string, put into the array ele()
            If (ArrStr(j).Trim <> "") And (ArrStr(j) <> vbCr) Then

                NoElement = NoElement + 1
                strLine(NoElement) = ArrStr(j)

            End If
        Next

        RefGround = CInt(GroundBox.Text)

        ' The PLOTXY loop below sees only the xyT entries counted after this reset.
        xyTNo = -1

        NodeNo = -1
        For i = 0 To NoElement

            NodeNo = NodeNo + 1
            aParseEleString(strLine(i), ele(NodeNo))

            If Not ele(NodeNo).CheckOk Then
                NodeNo = NodeNo - 1
            End If

        Next


        NoElement = NodeNo


        Debug.Print("NoElement= " & NoElement)

        'node number 从 0开始.

        PlotInfFill()
        '========================================

        PlotInf.PlotYN = True


        ' Traces are prepared before CheckMethodProblem, so they are set up even if the check then
        ' stops the run.
        If xyTNo > -1 Then
            For j = 0 To xyTNo
                If xyT(j).Type = "PLOTXY" Then
                    PlotXYTraceInitial(xyT(j))
                End If
            Next
        End If

        If Not CheckMethodProblem(1) Then Exit Sub  ' 2 is Ac, 1 is Dc

        If PlotInf.CalculateType = CircuitType.Thevenin Then RealNodeAnalysisThevenin()
        If PlotInf.CalculateType = CircuitType.AllSources Then RealNodeAnalysisAllSources()
        If PlotInf.CalculateType = CircuitType.IndividualSource Then RealNodeAnalysisIndividualSource()
        If PlotInf.CalculateType = CircuitType.SelectedSource Then RealNodeAnalysisSelectedSource()


        If Fdata(CircuitComboBox.SelectedIndex, 2).Length = 0 Then Exit Sub
        FdataSeperateCircuitFigContent(Fdata(CircuitComboBox.SelectedIndex, 2))

    End Sub

    Private Sub AllSourcesToolStripMenuItem1_Click(sender As Object, e As EventArgs)
        PlotInf.CalculateType = SuDeclare.CircuitType.AllSources
        RealCircuitReadData()
    End Sub

    ''' <summary>
    ''' Clears the result buffers so SaveTheResult stores only this run; the save runs however the
    ''' read ends, including an empty editor.
    ''' </summary>
    Private Sub IndividualSourceToolStripMenuItem2_Click(sender As Object, e As EventArgs)
        BodeNo = -1

        PlotInf.CalculateType = SuDeclare.CircuitType.IndividualSource
        ResultText = ""
        ResultTextFlag = True
        FileResultText = ""
        SuperpositionText = ""


        RealCircuitReadData()
        SaveTheResult()

    End Sub

    Private Sub SelectedSourceToolStripMenuItem2_Click(sender As Object, e As EventArgs)
        PlotInf.CalculateType = SuDeclare.CircuitType.SelectedSource
        RealCircuitReadData()
    End Sub

    Private Sub TheveninToolStripMenuItem3_Click(sender As Object, e As EventArgs)
        PlotInf.CalculateType = SuDeclare.CircuitType.Thevenin
        RealCircuitReadData()
    End Sub


    Private Sub AllPlotComponents()
        Dim i As Integer
    End Sub

    ''' <summary>
    ''' Fills a circle of radius r around (x,y) as a 361-point closed curve drawn into myBuffer,
    ''' using the degree tables.
    ''' </summary>
    Public Sub PlotFillCircle(ByVal x As Single, ByVal y As Single, ByVal r As Single, ByVal suColor As System.Drawing.Color)


        BrushSet = New SolidBrush(suColor)


        ReDim ppF(360)
        Dim noP As Integer
        ' Indexes 1 to 361 give a full turn, so the last point repeats the first. With r 5 at
        ' (400,330), index 90 gives (400, 335), below the centre since screen y grows downward.
        For noP = 1 To 361

            ppF(noP - 1).X = CSng(x + cosI(noP) * r)
            ppF(noP - 1).Y = CSng(y + sinI(noP) * r)

        Next


        myBuffer.Graphics.FillClosedCurve(BrushSet, ppF)


    End Sub


End Class
