' Handles the main form's mouse, window and File-menu events for a circuit editor that keeps its
' data in the shared SuDeclare and PlotDeclare modules. On mouse-up after a drag, the PlotInf
' focus flag picks what moved: the whole circuit, one element corner, one node point or a line
' end. That item's coordinates are snapped to the 10-pixel grid or its link lists are rewritten,
' the flag is cleared and AllPlot redraws. The File menu loads and resets the circuit table Fdata,
' whose rows hold a name and two text fields; FdataNo is its last row index, -1 when empty.
' FdataNo must be set before FdataComboxNew rebuilds the circuit combo from it. The remaining
' handlers re-lay out the form, reset the text font or print test results to the debug output.
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Ends any drag. It first calls the focus routines for every XY trace and Bode plot with True,
    ''' then handles whichever plot-focus flags are set; each branch clears its own flag and
    ''' redraws.
    ''' </summary>
    Private Sub SuPicture_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles SuPicture.MouseUp

        ' xyTNo and BodeNo are last indexes, so -1 means there is nothing to refocus.
        If SuDeclare.xyTNo > -1 Then
            For i = 0 To SuDeclare.xyTNo
                PlotXYTraceFocus(SuDeclare.xyT(i), i, True)
            Next
        End If

        If SuDeclare.BodeNo > -1 Then
            For i = 0 To SuDeclare.BodeNo
                PlotBodeFocus(SuDeclare.Bode(i), i, True)
            Next
        End If


        '================================

        PlotDeclare.PlotInf.FocusText = False

        ' A whole-circuit drag snaps every linked node's points and each "B" element's block
        ' corners, not just the item under the mouse.
        If PlotDeclare.PlotInf.FocusCircuit = True Then
            PlotDeclare.PlotInf.FocusCircuit = False

            ' With no nodes, the sub exits here, before the element, node and line branches below
            ' run.
            If PlotDeclare.PlotNodeNo < 0 Then Exit Sub

            For i = 0 To PlotDeclare.PlotNodeNo
                ' Nodes with ConnNo 0 are left as they are. x and y are parallel comma lists, with
                ' one coordinate per connection point at indexes 0 to ConnNo.
                If PlotDeclare.PlotNode(i).ConnNo > 0 Then

                    Dim A1() As String = Split(PlotDeclare.PlotNode(i).x, ",")
                    Dim A2() As String = Split(PlotDeclare.PlotNode(i).y, ",")
                    Dim as0, as1 As String

                    For ii = 0 To PlotDeclare.PlotNode(i).ConnNo
                        ' This snaps to the nearest multiple of 10, with halves going away from
                        ' zero: 125 becomes 12.5, then 13, then 130; -125 becomes -130; 124
                        ' becomes 120.
                        A1(ii) = Math.Round(Val(A1(ii)) / 10, 0, MidpointRounding.AwayFromZero) * 10
                        A2(ii) = Math.Round(Val(A2(ii)) / 10, 0, MidpointRounding.AwayFromZero) * 10
                    Next
                    ' The lists are rebuilt by joining with commas. Str$ puts a leading space
                    ' before non-negative numbers, which Val ignores when the list is read again.
                    as0 = Str$(A1(0))
                    as1 = Str$(A2(0))
                    If A1.Length > 1 Then
                        For ii = 1 To A1.Length - 1
                            as0 = as0 & "," & Str$(A1(ii))
                            as1 = as1 & "," & Str$(A2(ii))
                        Next
                    End If

                    PlotDeclare.PlotNode(i).x = as0
                    PlotDeclare.PlotNode(i).y = as1
                End If
            Next

            ' The element loop is bounded by PlotEleNo but reads SuDeclare.ele. The name check
            ' ignores case, so "b" elements are snapped too.
            For i = 0 To PlotDeclare.PlotEleNo
                If SuDeclare.ele(i).Name.ToUpper = "B" Then
                    SuDeclare.ele(i).Block1X = Math.Round(SuDeclare.ele(i).Block1X / 10, 0, MidpointRounding.AwayFromZero) * 10
                    SuDeclare.ele(i).Block1Y = Math.Round(SuDeclare.ele(i).Block1Y / 10, 0, MidpointRounding.AwayFromZero) * 10
                    SuDeclare.ele(i).Block2X = Math.Round(SuDeclare.ele(i).Block2X / 10, 0, MidpointRounding.AwayFromZero) * 10
                    SuDeclare.ele(i).Block2Y = Math.Round(SuDeclare.ele(i).Block2Y / 10, 0, MidpointRounding.AwayFromZero) * 10
                End If
            Next
            AllPlot()

        End If
        ' EleInnerP picks which corner of element EleNo was dragged: 1 is the first block corner
        ' and 2 is the second. Any other value snaps nothing, but the flag is still cleared and
        ' the circuit redrawn.
        If PlotDeclare.PlotInf.FocusEle = True Then
            If PlotDeclare.PlotInf.EleInnerP = 1 Then
                SuDeclare.ele(PlotDeclare.PlotInf.EleNo).Block1X = Math.Round(Val(SuDeclare.ele(PlotDeclare.PlotInf.EleNo).Block1X) / 10, 0, MidpointRounding.AwayFromZero) * 10
                SuDeclare.ele(PlotDeclare.PlotInf.EleNo).Block1Y = Math.Round(Val(SuDeclare.ele(PlotDeclare.PlotInf.EleNo).Block1Y) / 10, 0, MidpointRounding.AwayFromZero) * 10
            End If

            If PlotDeclare.PlotInf.EleInnerP = 2 Then
                SuDeclare.ele(PlotDeclare.PlotInf.EleNo).Block2X = Math.Round(Val(SuDeclare.ele(PlotDeclare.PlotInf.EleNo).Block2X) / 10, 0, MidpointRounding.AwayFromZero) * 10
                SuDeclare.ele(PlotDeclare.PlotInf.EleNo).Block2Y = Math.Round(Val(SuDeclare.ele(PlotDeclare.PlotInf.EleNo).Block2Y) / 10, 0, MidpointRounding.AwayFromZero) * 10
            End If

            PlotDeclare.PlotInf.FocusEle = False
            AllPlot()
        End If

        ' Only connection point NodeiNo of node Node is snapped. The whole coordinate list is
        ' still rebuilt so the other points keep their places.
        If PlotDeclare.PlotInf.FocusNode = True Then
            Dim A1() As String = Split(PlotDeclare.PlotNode(PlotDeclare.PlotInf.Node).x, ",")
            Dim A2() As String = Split(PlotDeclare.PlotNode(PlotDeclare.PlotInf.Node).y, ",")
            Dim as0, as1 As String
            Dim ii As Integer

            A1(PlotDeclare.PlotInf.NodeiNo) = Math.Round(Val(A1(PlotDeclare.PlotInf.NodeiNo)) / 10, 0, MidpointRounding.AwayFromZero) * 10
            A2(PlotDeclare.PlotInf.NodeiNo) = Math.Round(Val(A2(PlotDeclare.PlotInf.NodeiNo)) / 10, 0, MidpointRounding.AwayFromZero) * 10

            as0 = Str$(A1(0))
            as1 = Str$(A2(0))
            If A1.Length > 1 Then
                For ii = 1 To A1.Length - 1
                    as0 = as0 & "," & Str$(A1(ii))
                    as1 = as1 & "," & Str$(A2(ii))
                Next
            End If

            PlotDeclare.PlotNode(PlotDeclare.PlotInf.Node).x = as0
            PlotDeclare.PlotNode(PlotDeclare.PlotInf.Node).y = as1

            PlotDeclare.PlotInf.FocusNode = False
            AllPlot()
        End If

        ' Dropping a line end looks for the node's connection point nearest the drop position
        ' MoveX, MoveY within 10 pixels. If it finds one, the segment is relinked to that point.
        If PlotDeclare.PlotInf.FocusLine = True Then
            Dim d, d0 As Double
            Dim i0 As Integer
            Dim ii As Integer
            Dim InnerCP1 As Boolean = False

            d0 = 10 '含义是在10个象素内有吸附效果
            Dim A1() As String = Split(PlotDeclare.PlotNode(PlotDeclare.PlotInf.Node).x, ",")
            Dim A2() As String = Split(PlotDeclare.PlotNode(PlotDeclare.PlotInf.Node).y, ",")

            For ii = 0 To PlotDeclare.PlotNode(PlotDeclare.PlotInf.Node).ConnNo
                d = D2Point(A1(ii), A2(ii), PlotDeclare.PlotInf.MoveX, PlotDeclare.PlotInf.MoveY)
                ' The test is strict, so a point exactly 10 pixels away does not attract the line.
                ' On ties the earliest point wins: distances 12, 6, 6 give i0 = 1.
                If d < d0 Then
                    d0 = d
                    i0 = ii
                    InnerCP1 = True
                End If
            Next
            If InnerCP1 = True Then

                ' Dropping onto either end of the segment itself leaves the links unchanged and
                ' jumps to the shared clean-up.
                If i0 = PlotDeclare.PlotInf.fixselfC Then GoTo Line99
                If i0 = PlotDeclare.PlotInf.MoveselfC Then GoTo Line99

                ' selfC1 and selfC2 are parallel comma lists of segment end-point indexes. Entry
                ' NodeiNo becomes a segment from the fixed end fixselfC to the point found.
                Dim B1() As String = Split(PlotDeclare.PlotNode(PlotDeclare.PlotInf.Node).selfC1, ",")
                Dim B2() As String = Split(PlotDeclare.PlotNode(PlotDeclare.PlotInf.Node).selfC2, ",")
                Dim mas0, mas1 As String
                Dim ii1 As Integer

                B1(PlotDeclare.PlotInf.NodeiNo) = PlotDeclare.PlotInf.fixselfC
                B2(PlotDeclare.PlotInf.NodeiNo) = i0

                mas0 = ""
                mas1 = ""
                ' The rebuilt lists hold ConnNo entries, indexes 0 to ConnNo-1. For example,
                ' ConnNo 3 writes entries 0, 1 and 2.
                For ii1 = 0 To PlotDeclare.PlotNode(PlotDeclare.PlotInf.Node).ConnNo - 1
                    If ii1 = 0 Then
                        mas0 = B1(ii1)
                        mas1 = B2(ii1)
                    Else
                        mas0 = mas0 & "," & B1(ii1)
                        mas1 = mas1 & "," & B2(ii1)
                    End If
                Next
                PlotDeclare.PlotNode(PlotDeclare.PlotInf.Node).selfC1 = mas0
                PlotDeclare.PlotNode(PlotDeclare.PlotInf.Node).selfC2 = mas1

            End If

' Both the skip cases and the relink path end here, so the flag is always cleared and the view
' redrawn.
Line99:

            PlotDeclare.PlotInf.FocusLine = False
            AllPlot()
        End If


    End Sub


    ''' <summary>
    ''' NodeMark cycles through 0, 1, 2, then wraps: 2 plus 1 is 3, which is reset to 0.
    ''' </summary>
    Private Sub Button1_Click(sender As System.Object, e As System.EventArgs) Handles PlotMode.Click
        PlotDeclare.PlotInf.NodeMark = PlotDeclare.PlotInf.NodeMark + 1
        If PlotDeclare.PlotInf.NodeMark = 3 Then PlotDeclare.PlotInf.NodeMark = 0
        AllPlot()
    End Sub

    ''' <summary>
    ''' Moves are ignored until AfterActivated is set, while Resize below has no such guard.
    ''' </summary>
    Private Sub Form1_Move(sender As Object, e As System.EventArgs) Handles Me.Move
        If Not PlotDeclare.PlotInf.AfterActivated Then Exit Sub
        AllPlotSetUp()
        AllPlot()
    End Sub
    Private Sub Form1_Resize(sender As Object, e As System.EventArgs) Handles Me.Resize
        AllPlotSetUp()
        AllPlot()

    End Sub

    Private Sub Button2_Click(sender As System.Object, e As System.EventArgs) Handles ButClosed.Click
        ' Collapses the circuit group box to 54 pixels; the Expand button restores 296.
        GBCircuit.Height = 54
    End Sub

    Private Sub Button3_Click(sender As System.Object, e As System.EventArgs) Handles ButExpand.Click
        GBCircuit.Height = 296
    End Sub

    Private Sub Form1_Load(sender As System.Object, e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' Prints Split lengths for text with and without the separator, and Math.Round at several
    ''' precisions. No Handles clause is attached.
    ''' </summary>
    Private Sub Test3ToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs)
        Dim s, s2() As String

        s = "12#889"
        s2 = Split(s, "#")
        Debug.Print(s2.Length)
        Debug.Print(s2(0) & "  " & s2(1))

        s = "1289"
        s2 = Split(s, "#")
        Debug.Print(s2.Length)
        Debug.Print(s2(0))

        Dim d As Double
        d = 123.445678
        Debug.Print(Math.Round(d, 0))
        Debug.Print(Math.Round(d, 1))
        Debug.Print(Math.Round(d, 2))
        Debug.Print(Math.Round(d, 3))

    End Sub

    Private Sub AnalysisToolStripMenuItem1_Click(sender As System.Object, e As System.EventArgs) Handles AnalysisToolStripMenuItem1.Click

    End Sub

    ''' <summary>
    ''' Key down, key up and text change each build a 16-pixel bold Consolas font and assign it, so
    ''' the box keeps that font whatever is typed.
    ''' </summary>
    Private Sub CircuitText_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles CircuitText.KeyDown
        Dim MyFont As Font
        Dim MyFontFamily As New FontFamily("Consolas")

        MyFont = New Font(MyFontFamily, 16, FontStyle.Bold, GraphicsUnit.Pixel)
        CircuitText.Font = MyFont
        CircuitText.Font = MyFont
    End Sub

    Private Sub CircuitText_KeyUp(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles CircuitText.KeyUp
        Dim MyFont As Font
        Dim MyFontFamily As New FontFamily("Consolas")

        MyFont = New Font(MyFontFamily, 16, FontStyle.Bold, GraphicsUnit.Pixel)
        CircuitText.Font = MyFont
        CircuitText.Font = MyFont
    End Sub

    Private Sub CircuitText_TextChanged(sender As Object, e As System.EventArgs) Handles CircuitText.TextChanged
        Dim MyFont As Font
        Dim MyFontFamily As New FontFamily("Consolas")

        MyFont = New Font(MyFontFamily, 16, FontStyle.Bold, GraphicsUnit.Pixel)
        CircuitText.Font = MyFont
    End Sub
    ''' <summary>
    ''' Prints the s-domain form that LaplaceSourceM returns for a sample source expression.
    ''' </summary>
    Private Sub Sin2tToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs)
        Dim s2 As NDPolynomial

        s2 = LaplaceSourceM(" 3sin(2t)")
        s2.Print("3sin(2t)")

    End Sub

    ''' <summary>
    ''' Runs sample equations through LaplaceIDEquation, with initial values as name=value pairs
    ''' joined by "|". Each result is printed, then passed to InverseLaplace for its time-domain
    ''' print.
    ''' </summary>
    Private Sub InteDiffEquationToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs)
        Dim s2 As NDPolynomial
        Dim s3 As InverseLaplace


        s2 = LaplaceIDEquation("fd+ 5f +  6fi =u(t)", "f0=2")
        s2.Print("s-Domain = ")
        s3 = New InverseLaplace(s2)
        s3.TimeDomainPrint("t-Domain = ")


        s2 = LaplaceIDEquation("fd + 3f +  2fi =2exp(-3t)", "f0=0")
        s2.Print("s-Domain = ")
        s3 = New InverseLaplace(s2)
        s3.TimeDomainPrint("t-Domain = ")

        s2 = LaplaceIDEquation("fdd+4fd+4f=2exp(-t)", "f0=2|fd0=2")
        s2.Print("s-Domain = ")
        s3 = New InverseLaplace(s2)
        s3.TimeDomainPrint("t-Domain = ")

        s2 = LaplaceIDEquation("fdd+2fd+10f=3cos(2t)", "f0=1|fd0=-2")
        s2.Print("s-Domain = ")
        s3 = New InverseLaplace(s2)
        s3.TimeDomainPrint("t-Domain = ")

        s2 = LaplaceIDEquation("fdd+5fd+6f=10exp(-t)u(t)", "f0=2|fd0=4")
        s2.Print("s-Domain = ")
        s3 = New InverseLaplace(s2)
        s3.TimeDomainPrint("t-Domain = ")

        s2 = LaplaceIDEquation("fdd+3fd+2f=-d(t)", "f0=1|fd0=3")
        s2.Print("s-Domain = ")
        s3 = New InverseLaplace(s2)
        s3.TimeDomainPrint("t-Domain = ")

        s2 = LaplaceIDEquation("fddd+6fdd+8fd=exp(-t)cos(2t)", "f0=0|fd0=0")
        s2.Print("s-Domain = ")
        s3 = New InverseLaplace(s2)
        s3.TimeDomainPrint("t-Domain = ")


        s2 = LaplaceIDEquation("4fd+12fi=0", "f0=2")
        s2.Print("s-Domain = ")
        s3 = New InverseLaplace(s2)
        s3.TimeDomainPrint("t-Domain = ")


        s2 = LaplaceIDEquation("fd+2f+5fi =4u(t)", "f0=-1")
        s2.Print("s-Domain = ")
        s3 = New InverseLaplace(s2)
        s3.TimeDomainPrint("t-Domain = ")


        s2 = LaplaceIDEquation("fd+4f+3fi=6exp(-2t)u(t)", "f0=-1")
        s2.Print("s-Domain = ")
        s3 = New InverseLaplace(s2)
        s3.TimeDomainPrint("t-Domain = ")


        s2 = LaplaceIDEquation("2fd+5f+3fi=sin(4t)u(t)|-4u(t)", "f0=1")
        s2.Print("s-Domain = ")
        s3 = New InverseLaplace(s2)
        s3.TimeDomainPrint("t-Domain = ")

        s2 = LaplaceIDEquation("fdd+6fd+8f=2u(t)", "f0=1,fd0=-2")
        s2.Print("s-Domain = ")
        s3 = New InverseLaplace(s2)
        s3.TimeDomainPrint("t-Domain = ")


    End Sub

    Private Sub Form1_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs)

    End Sub

    Private Sub SuPicture_MouseHover(sender As Object, e As System.EventArgs) Handles SuPicture.MouseHover
    End Sub

    ''' <summary>
    ''' Redraws and calls MeUpdate when the mouse is released over the circuit group box.
    ''' </summary>
    Private Sub GBCircuit_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles GBCircuit.MouseUp
        AllPlot()
        MeUpdate()

    End Sub

    ''' <summary>
    ''' Prints V2String3p3U output for sample values, including 123.456789 scaled by 10^-12 through
    ''' 10^12, to check the formatting over a wide range.
    ''' </summary>
    Private Sub V2stringTestToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs)
        Dim v, v1 As Double
        Dim s As String
        Dim i As Integer

        Debug.Print("====== asdf == ")
        v = 110
        s = V2String3p3U(v)
        Debug.Print("a== " & v & "  s== " & s)

        v = 1
        s = V2String3p3U(v)
        Debug.Print("a== " & v & "  s== " & s)

        v = 1
        s = V2String3p3U(v)
        Debug.Print("a== " & v & "  s== " & s)

        v = 1.01
        s = V2String3p3U(v)
        Debug.Print("a== " & v & "  s== " & s)
        v = 1.002
        s = V2String3p3U(v)
        Debug.Print("a== " & v & "  s== " & s)
        v = 1.0004
        s = V2String3p3U(v)
        Debug.Print("a== " & v & "  s== " & s)

        v = 123.456789
        For i = -12 To 12
            v1 = v * 10 ^ i
            s = V2String3p3U(v1)
            Debug.Print("i=== " & i & " b== " & v1 & "   string== " & s)
        Next

        v = 1000
        s = V2String3p3U(v)
        Debug.Print("a== " & v & "  s== " & s)
        v = 2000
        s = V2String3p3U(v)
        Debug.Print("a== " & v & "  s== " & s)

        v = 0.001
        s = V2String3p3U(v)
        Debug.Print("a== " & v & "  s== " & s)

        v = 0.0041
        s = V2String3p3U(v)
        Debug.Print("a== " & v & "  s== " & s)

        v = 0.011
        s = V2String3p3U(v)
        Debug.Print("a== " & v & "  s== " & s)

        v = 0.1
        s = V2String3p3U(v)
        Debug.Print("a== " & v & "  s== " & s)

    End Sub

    ''' <summary>
    ''' Before asking for a name, prints Split lengths for empty, leading-separator and
    ''' trailing-separator strings. It then creates an empty text file and resets the editor to
    ''' match.
    ''' </summary>
    Private Sub NewFileToolStripMenuItem1_Click(sender As System.Object, e As System.EventArgs) Handles NewFileToolStripMenuItem1.Click
        Dim s, s1() As String
        s = ""
        s1 = Split(s, "+")
        Debug.Print("s== " & s & "  b.length= " & s1.Length)

        s = "abc"
        s1 = Split(s, "+")
        Debug.Print("s== " & s & "  c.length= " & s1.Length)

        s = "abc+"
        s1 = Split(s, "+")
        Debug.Print("s== " & s & "  d.length= " & s1.Length)

        s = "+abc"
        s1 = Split(s, "+")
        Debug.Print("s== " & s & "  f.length= " & s1.Length)

        s = "k+abc"
        s1 = Split(s, "+")
        Debug.Print("s== " & s & "  ff.length= " & s1.Length)


        Dim filename As Object
        filename = InputBox("", "Input a New fileNme")
        ' InputBox returns an empty string on Cancel, so cancelling is also reported as a missing
        ' name.
        If filename = "" Then
            MsgBox("Didn't input a file name !", , "Information")
            Return
        End If

        OpenFileDialog1.InitialDirectory = CurDir()
        ' The file goes in the current directory with ".txt" added; for example, the name amp
        ' becomes dir\amp.txt.
        FullPath = (CurDir() & "\" & filename & ".txt")
        ' Save File writes PathFile, and the Edit menu checks the dialog's FileName, so both name
        ' the new file too, as Open File does.
        PathFile = FullPath
        OpenFileDialog1.FileName = FullPath
        Debug.Print("fullpath= " & FullPath)

        Dim fs As System.IO.FileStream

        ' File.Create truncates an existing file of the same name to zero length. The stream is
        ' closed at once so the file is not held open.
        fs = System.IO.File.Create(FullPath)
        fs.Close()

        ' The in-memory circuit list and the combo are emptied to match the new empty file.
        SuDeclare.FdataNo = -1
        SuDeclare.FdataIndex = -1
        FdataComboxNew()

        PlotDeclare.PlotInf.PlotNodeAndElement = False
        Me.Text = "CYVOLIO-Circuit Analysis"

        PlotDeclare.PlotInf.PlotNodeAndElement = False

        CircuitComboBox.SelectedIndex = -1

        CircuitText.Text = ""


    End Sub
    ''' <summary>
    ''' Rebuilds the combo from column 0 of Fdata rows 0 to FdataNo. It must run after FdataNo is
    ''' updated; at -1 it leaves the combo empty.
    ''' </summary>
    Private Sub FdataComboxNew()
        Dim i As Integer

        ' Under Mono the combo keeps showing the chosen name after a clear unless the selection
        ' goes first.
        CircuitComboBox.SelectedIndex = -1
        CircuitComboBox.Items.Clear()
        If SuDeclare.FdataNo = -1 Then Exit Sub

        With Me.CircuitComboBox
            ' BeginUpdate and EndUpdate hold back repainting while the names are added.
            .BeginUpdate()
            For i = 0 To SuDeclare.FdataNo
                CircuitComboBox.Items.Add(SuDeclare.Fdata(i, 0))

            Next
            .EndUpdate()
        End With

    End Sub

    ''' <summary>
    ''' Blanks all three columns of rows 0 to 50 (51 rows) and marks the table empty.
    ''' </summary>
    Private Sub FdataInitial()
        Dim i As Integer

        For i = 0 To 50
            SuDeclare.Fdata(i, 0) = ""
            SuDeclare.Fdata(i, 1) = ""
            SuDeclare.Fdata(i, 2) = ""
        Next
        SuDeclare.FdataNo = -1
    End Sub

    ''' <summary>
    ''' The Dir2 loop reopens the dialog whenever a file ending in "9999Result.txt" is chosen. The
    ''' comparison checks the last 14 characters and is case-sensitive. Cancel exits without
    ''' loading.
    ''' </summary>
    Private Sub OpenFileToolStripMenuItem1_Click(sender As System.Object, e As System.EventArgs) Handles OpenFileToolStripMenuItem1.Click
        Dim s1, p1 As String

Dir2:
        Me.Text = "CYVOLIO-Circuit Analysis"
        OpenFileDialog1.InitialDirectory = CurDir()
        OpenFileDialog1.Filter = "Text Files|*.txt"

        If (OpenFileDialog1.ShowDialog() <> Windows.Forms.DialogResult.OK) Then Exit Sub
        FullPath = OpenFileDialog1.FileName
        s1 = Strings.Right(FullPath, 14)
        If s1 = "9999Result.txt" Then
            MsgBox("9999Result.txt can't be selected !", , "Information")
            GoTo Dir2
        End If

        PathFile = FullPath

        ' The file is read with the system's default encoding.
        p1 = My.Computer.FileSystem.ReadAllText(OpenFileDialog1.FileName, System.Text.Encoding.Default)

        ' FdataNo is reset before parsing, so nothing from the previous file survives.
        SuDeclare.FdataNo = -1

        ' An empty file leaves FdataNo at -1 and the combo emptied.
        If p1.Length <> 0 Then
            FdataSeperate(p1)
        Else
            FdataComboxNew()
        End If

        PlotDeclare.PlotInf.PlotNodeAndElement = False

        ' The selection set inside FdataSeperate is cleared here, so no circuit is shown until the
        ' user picks one.
        CircuitComboBox.SelectedIndex = -1
        CircuitText.Text = ""

        SuDeclare.FdataIndex = -1


    End Sub
    ''' <summary>
    ''' Circuits are separated by "==========". Each block is split by "+++++" into a name and two
    ''' text fields, all trimmed. For example, "A+++++x+++++y==========B+++++p+++++q" gives FdataNo
    ''' 1. Each block needs at least two "+++++" separators.
    ''' </summary>
    Private Sub FdataSeperate(ss As String)
        'This sub is only used to load file initial.
        Dim s1() As String
        Dim s2() As String
        Dim i As Integer

        s1 = Split(ss, "==========")
        SuDeclare.FdataNo = s1.Length - 1


        ' A single block of only whitespace counts as no circuits.
        If s1.Length = 1 And Len(s1(0).Trim) = 0 Then
            ' An empty text holds no circuits.
            SuDeclare.FdataNo = -1
        Else
            For i = 0 To SuDeclare.FdataNo
                s2 = Split(s1(i), "+++++")
                SuDeclare.Fdata(i, 0) = s2(0).Trim
                SuDeclare.Fdata(i, 1) = s2(1).Trim
                SuDeclare.Fdata(i, 2) = s2(2).Trim
            Next
        End If
        FdataComboxNew()
        ' Selects the last circuit; when FdataNo is -1 this clears the selection.
        CircuitComboBox.SelectedIndex = SuDeclare.FdataNo

    End Sub

    ''' <summary>
    ''' Appends a circuit with the given name and empty text fields after the current last row, then
    ''' selects it in both the combo and FdataIndex.
    ''' </summary>
    Private Sub CreatANewCircuitToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles CreatANewCircuitToolStripMenuItem.Click
        Dim CircuitName As Object

        CircuitName = InputBox("", "Input a New Circuit Name")
        If CircuitName = "" Then
            MsgBox("Didn't input the circuit name !", , "Information")
            Exit Sub
        End If

        SuDeclare.FdataNo = SuDeclare.FdataNo + 1
        SuDeclare.Fdata(SuDeclare.FdataNo, 0) = CircuitName
        SuDeclare.Fdata(SuDeclare.FdataNo, 1) = ""
        SuDeclare.Fdata(SuDeclare.FdataNo, 2) = ""


        FdataComboxNew()
        CircuitComboBox.SelectedIndex = SuDeclare.FdataNo
        SuDeclare.FdataIndex = SuDeclare.FdataNo


    End Sub


    ''' <summary>
    ''' Saving is left entirely to FdataSaveFile.
    ''' </summary>
    Private Sub SaveFileToolStripMenuItem1_Click(sender As System.Object, e As System.EventArgs) Handles SaveFileToolStripMenuItem1.Click
        FdataSaveFile()
    End Sub


End Class
