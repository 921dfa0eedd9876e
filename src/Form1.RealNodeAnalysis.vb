' Builds a node table from the element list, numbers the unknown node voltages, solves the
' real-valued nodal equations, runs a three-pass Thevenin/Norton analysis, and draws Laplace-mode
' results as text on the plot. RealInitialNodeAndElement must run before RealNodeAnalysis, because
' it sets NoNode, CalNo and every node's and element's CNo, which the matrix fill routines read.
' RealNodeAnalysisThevenin calls that pair several times, changing ele() names and values between
' calls and restoring them from NameBack and ValueBack afterwards. All methods work on form-level
' state (Node, ele, A, b, x, PlotInf) rather than on arguments.
Imports System.Math
Imports MathNet.Numerics
Imports MathNet.Numerics.LinearAlgebra.Double
Imports MathNet.Numerics.LinearAlgebra.Generic

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Rebuilds Node() from the terminal labels in ele(), counts the connections at each node,
    ''' gives each node a column number CNo, and copies those numbers into every element's CNo
    ''' fields.
    ''' </summary>
    Private Sub RealInitialNodeAndElement()
        Dim iLoop As Integer
        ' Initial Node
        Dim ncn As Integer
        For ncn = 0 To 100    ' no more than 100 branches
            Node(ncn).connectionNo = 0   ' initial this node has no connected element
            ' A Voltage of -1 is what marks a node as unknown when CNo numbers are handed out
            ' further down.
            Node(ncn).Voltage = -1       ' voltage is not -1, it is -1 before nodeanalysis 
            Node(ncn).SuperNode = False
            Node(ncn).UnderNode = False
            Node(ncn).npnNode = False
            Node(ncn).pnpNode = False
            Node(ncn).OpAmpNode = False
            Node(ncn).SameCcno = False
            Node(ncn).MultiIn = 0
        Next
        ' Initial Elements
        For iLoop = 0 To NoElement
            ele(iLoop).SuperNode = False
            ele(iLoop).Block = False
        Next
        NoNode = 0
        ' Node 0 starts with the ground label and a count of 0; the first pass of the loop then
        ' finds ele(0).L1 on it and counts that terminal.
        Node(NoNode).Label = ele(0).L1   ' ele(0) is ground
        Dim iEl As Integer
        Dim jNo As Integer
        ' Nodes
        Dim [iN] As Integer
        ' Each terminal label is looked up in nodes 0..NoNode. A match adds one to that node's
        ' count; otherwise a new node is appended with a count of 1. Example: elements (0,1) and
        ' (1,2) give nodes 0, 1, 2 with counts 1, 2, 1.
        For iEl = 0 To NoElement
            For [iN] = 0 To NoNode ' check old Node, for add 1 branch 
                If ele(iEl).L1 = Node([iN]).Label Then
                    Node([iN]).connectionNo = Node([iN]).connectionNo + 1
                    GoTo L1
                End If
            Next
            NoNode = NoNode + 1 ' add 1 Node for L1
            Node(NoNode).Label = ele(iEl).L1
            Node(NoNode).connectionNo = 1  ' Initial this node has 1 connected element
L1:
            For [iN] = 0 To NoNode ' check old Node, for add 1 branch for L2
                If ele(iEl).L2 = Node([iN]).Label Then
                    Node([iN]).connectionNo = Node([iN]).connectionNo + 1
                    GoTo L2
                End If
            Next
            NoNode = NoNode + 1 ' add 1 Node
            Node(NoNode).Label = ele(iEl).L2
            Node(NoNode).connectionNo = 1  ' Initial this node has 1 connected element
L2:
            ' For npn, pnp and OpAmp elements the third terminal label is held in Value. It is
            ' counted only if a node with that label already exists, and it never adds a node.
            If ele(iEl).Name = "npn" Or ele(iEl).Name = "pnp" Or
               ele(iEl).Name = "OpAmp" Then
                For [iN] = 0 To NoNode ' check old Node, for add 1 branch for L2
                    If ele(iEl).Value = Node([iN]).Label Then
                        Node([iN]).connectionNo = Node([iN]).connectionNo + 1
                        GoTo L3
                    End If
                Next
            End If
L3:
        Next
        ' Runs only after the node list is complete; the Voltage values it leaves behind decide
        ' the numbering in the next loop.
        RealCheckNodeVoltageAndAttribute()
        '  dealing with NodeVoltage 
        CalNo = -1
        Dim NoCNo As Integer
        NoCNo = -1
        ' Nunber CNo for Node
        For [iN] = 0 To NoNode
            If Node([iN]).Label = RefGround Then '  ground 
                Node([iN]).CNo = -1
            ElseIf Node([iN]).Voltage = -1 Then    '  no voltage in this Node
                CalNo = CalNo + 1
                Node([iN]).CNo = CalNo
            Else                                   ' supernode
                NoCNo = NoCNo - 1
                Node([iN]).CNo = NoCNo
            End If
        Next
        Debug.Print("=====  Information for Nodes  ====== ")
        Debug.Print("No  L  Cno  Voltage Super   Under   npn    pnp   OpAmp  Connection")
        For [iN] = 0 To NoNode
            '  Debug Print
            Debug.Print([iN] & "   " & Node([iN]).Label & "   " & Node([iN]).CNo & "   " &
                        Node([iN]).Voltage & "      " & Node([iN]).SuperNode & "   " &
                        Node([iN]).UnderNode & "   " &
                        Node([iN]).npnNode & "  " & Node([iN]).pnpNode & "  " & Node([iN]).OpAmpNode & "   " &
                        Node([iN]).connectionNo)
        Next
        Debug.Print("===== Information for Elements ===== ")
        ' Every element terminal, including the control terminals of the four controlled sources,
        ' is matched to a node by label and takes that node's CNo for the matrix fill.
        For iEl = 0 To NoElement  '  form 0 
            For jNo = 0 To NoNode
                If ele(iEl).L1 = Node(jNo).Label Then ele(iEl).CNo1 = Node(jNo).CNo
                If ele(iEl).L2 = Node(jNo).Label Then ele(iEl).CNo2 = Node(jNo).CNo
                Select Case ele(iEl).Name
                    Case "Cccs"
                        If ele(iEl).dcCccsLabel1 = Node(jNo).Label Then ele(iEl).dcCccsCNo1 = Node(jNo).CNo
                        If ele(iEl).dcCccsLabel2 = Node(jNo).Label Then ele(iEl).dcCccsCNo2 = Node(jNo).CNo
                    Case "Vccs"
                        If ele(iEl).dcVccsLabel1 = Node(jNo).Label Then ele(iEl).dcVccsCNo1 = Node(jNo).CNo
                        If ele(iEl).dcVccsLabel2 = Node(jNo).Label Then ele(iEl).dcVccsCNo2 = Node(jNo).CNo
                    Case "Vcvs"
                        If ele(iEl).dcVcvsLabel1 = Node(jNo).Label Then ele(iEl).dcVcvsCNo1 = Node(jNo).CNo
                        If ele(iEl).dcVcvsLabel2 = Node(jNo).Label Then ele(iEl).dcVcvsCNo2 = Node(jNo).CNo
                    Case "Ccvs"
                        If ele(iEl).dcCcvsLabel1 = Node(jNo).Label Then ele(iEl).dcCcvsCNo1 = Node(jNo).CNo
                        If ele(iEl).dcCcvsLabel2 = Node(jNo).Label Then ele(iEl).dcCcvsCNo2 = Node(jNo).CNo
                End Select
            Next
        Next
        Debug.Print("CalNo= " & CalNo & "   NoNode= " & NoNode & "   NoElement= " & NoElement)
        Debug.Print("---- MatrixA  and Vector b   ----")
    End Sub

    ''' <summary>
    ''' Finds the element named Thevenin, then takes Rth with all independent sources zeroed and a
    ''' unit test source in its place, and Vth with the sources restored and the terminals open.
    ''' </summary>
    Private Sub RealNodeAnalysisThevenin()
        Dim iii As Integer
        Dim TNo As Integer
        Debug.Print("============ Thevenin  Begin =================================================================")
        ' When several elements match, the last one sets TNo.
        For iii = 0 To NoElement   '  find element which is to find Thevenin
            If ele(iii).Name.ToUpper = "THEVENIN" Then
                TNo = iii
                ele(TNo).NameBack = ele(TNo).Name
                ele(TNo).ValueBack = ele(TNo).Value
                PlotDeclare.PlotInf.TNo = TNo
            End If
        Next
        Debug.Print(" Call NodeAnalysis for Thevenin R   =========== ")
        ' Every dcI and dcV is set to zero, and its value is saved in ValueBack so it can be
        ' restored before the Vth pass.
        For iii = 0 To NoElement '   dcV = 0
            If ele(iii).Name = "dcI" Then
                ele(iii).ValueBack = ele(iii).Value
                ele(iii).Value = 0
            End If
            If ele(iii).Name = "dcV" Then
                ele(iii).ValueBack = ele(iii).Value
                ele(iii).Value = 0
            End If
        Next
        ' A 1 A test current source goes in place of the target, so its voltage drop gives the
        ' resistance directly.
        ele(TNo).Name = "dcI"
        ele(TNo).Value = 1
        RealInitialNodeAndElement()
        Debug.Print("xxxxx calNO==== " & CalNo)
        RealNodeAnalysis()
        Debug.Print(" ele(TNo).VDrop= " & ele(TNo).VDrop)
        ' Because Value is 1, this is -VDrop. The sign follows the drop convention of
        ' RealCalculateElementVoltageDrop.
        ele(TNo).TheveninR = -ele(TNo).VDrop / ele(TNo).Value    ' Thevenin's Resistor   by dcI

        ' CalNo = -1 means no node voltage was left to solve, so the current-source pass yields
        ' nothing. A 1 V source is used instead, and R = 1 / Current.
        If CalNo = -1 Then  '  calculate Thevenin's R by dcV
            ' dcI =1 set dcV=1
            ele(TNo).Name = "dcV"
            ele(TNo).Value = 1
            RealInitialNodeAndElement()
            Debug.Print("xxxxx calNO==== " & CalNo)
            RealNodeAnalysis()
            ele(TNo).TheveninR = ele(TNo).Value / ele(TNo).Current    ' Thevenin's Resistor   by dcV
        End If
        ' ------------------------------------------- Thevenin's Voltage  ----------------
        Debug.Print(" Call NodeAnalysis for Thevenin V   =========== ")
        ' Restores the independent sources. The target is also named dcI or dcV at this point, so
        ' it briefly gets back its original value through ValueBack.
        For iii = 0 To NoElement
            If ele(iii).Name = "dcI" Then
                ele(iii).Value = ele(iii).ValueBack
            End If
            If ele(iii).Name = "dcV" Then
                ele(iii).Value = ele(iii).ValueBack
            End If
        Next
        ' Must come after the restore loop, which has just put the target's original value back. A
        ' 0 A source leaves its terminals open.
        ele(TNo).Name = "dcI"
        ele(TNo).Value = 0
        RealInitialNodeAndElement()
        RealNodeAnalysis()
        ' Open-circuit voltage L1 minus L2; Label2NoNode turns each label into a Node index.
        ele(TNo).TheveninV = Node(Label2NoNode(ele(TNo).L1)).Voltage - Node(Label2NoNode(ele(TNo).L2)).Voltage
        ' Example: Vth = 10 and Rth = 4 give a Norton current of 2.5.
        ele(TNo).NortonC = ele(TNo).TheveninV / ele(TNo).TheveninR
        'print information 
        Debug.Print("Thevenin's Voltage= " & ele(TNo).TheveninV)
        Debug.Print("=========================================== ")
        Debug.Print("Thevenin's Voltage= " & ele(TNo).TheveninV)
        Debug.Print("Thevenin's Resistor= " & ele(TNo).TheveninR)
        Debug.Print("Norton's Current= " & ele(TNo).NortonC)

        ele(TNo).Name = ele(TNo).NameBack
        ele(TNo).Value = ele(TNo).ValueBack
        '   Attach a resistor (a power) to the circuit
        If ele(TNo).PowerResistor <> 0 Then
            ' Load current through the attached resistor. Example: Vth = 10, Rth = 4,
            ' PowerResistor = 1 give I = 2, Power = 4 and VDrop = 2.
            ele(TNo).PowerCurrent = ele(TNo).TheveninV / (ele(TNo).TheveninR + ele(TNo).PowerResistor)
            ele(TNo).Power = ele(TNo).PowerCurrent ^ 2 * ele(TNo).PowerResistor
            ele(TNo).VDrop = ele(TNo).PowerCurrent * ele(TNo).PowerResistor
            Debug.Print("Resistor - Current - Power ")
            Debug.Print(ele(TNo).PowerResistor & "    " & ele(TNo).PowerCurrent & "    " &
                        ele(TNo).Power)
        Else
            ele(TNo).PowerCurrent = 0
            ele(TNo).Power = 0
            ele(TNo).VDrop = 0
            ele(TNo).Power = 0
        End If
        Debug.Print("ASDFIFDS  ****** ASDF SD ")
        If xyT(0).Type = "PLOTXY" Then
            PlotXYTraceStoreData(xyT(0))    ' save data for Plot XY
        End If
        ' The element's Current shows the load current, or 0 when no resistor is attached.
        ele(TNo).Current = ele(TNo).PowerCurrent
        ele(TNo).ValueText = ele(TNo).Value   'Reason:  ele(TNo).ValueText did not access in AllSimulate
        ' after it reset Value
        AllPlot()
    End Sub
    ''' <summary>
    ''' Solves A·x = b for the CalNo+1 unknown node voltages, writes them back to the nodes, then
    ''' works out element currents and drops. Expects RealInitialNodeAndElement to have run first.
    ''' </summary>
    Private Sub RealNodeAnalysis()
        Dim iNo, iElement As Integer
        '-------------------------------------------------------------- output matrix A
        If CalNo < 0 Then
        Else

            ' ReDim without Preserve gives fresh zeroed arrays of size CalNo+1, so each fill
            ' routine below adds to a clean system on every call.
            ReDim A(CalNo, CalNo)    ' step 1: Set up matrix A and vector b
            ReDim b(CalNo)
            ReDim x(CalNo)
            Call RealFillAandbFromNode()     ' set A() b()   
            Call RealFillAandbFromUnderNode()     ' set A() b() for UnderNode 
            Call RealFillAandbFromSuperNode()      ' set A() b() ' SuperNode
            Call RealFillAandbFromNPN()      '   set A() b()
            Call RealFillAandbFromPNP()      '   set A() b()
            Call RealFillAandbFromOpAmp()      '   set A() b()
            RealSolve(A, b, x)
            ' Only nodes with CNo 0..CalNo get a solved voltage. Ground and fixed-voltage nodes,
            ' with negative CNo, keep the Voltage they already had.
            For iNo = 0 To NoNode
                For iElement = 0 To CalNo
                    If Node(iNo).CNo = iElement Then
                        Node(iNo).Voltage = x(iElement)
                        Exit For
                    End If
                Next
            Next
        End If
        Debug.Print("=====  Result for Nodes  ======" & "NoNode " & NoNode)
        Debug.Print("No  L  Cno  Voltage  ")
        For iNo = 0 To NoNode
            '  Debug Print
            Debug.Print(iNo & "   " & Node(iNo).Label & "   " & Node(iNo).CNo & "   " & V2StrAdj(Node(iNo).Voltage))
        Next
        Debug.Print("=====  Result for Element  ====== ")
        ' Both routines run after the solved voltages have been stored, and in the Thevenin passes
        ' they supply VDrop and Current.
        Call RealCalculateElementCurrent()
        Call RealCalculateElementVoltageDrop()
        For iElement = 0 To NoElement
            Debug.Print(ele(iElement).L1 & "  " & ele(iElement).L2 & "   " & ele(iElement).Name & "   " & ele(iElement).Value _
                        & " Current= " & V2StrAdj(ele(iElement).Current))
        Next
        ' Marks the stored results as the real solution before the redraw.
        FlagResult = FlagResults.Real
        AllPlot()
    End Sub

    
    ''' <summary>
    ''' Draws the Laplace results as lines of text starting at PlotInf.textX/textY, moving down one
    ''' font size per line. It records the block height in textYdy.
    ''' </summary>
    Private Sub LaplacePlotResultText()
        Dim ResultText As String
        ResultText = ""
        ' This local x is a pixel column and hides the form's solution array x inside this method.
        Dim x As Integer
        Dim y As Integer
        x = PlotInf.textX
        y = PlotInf.textY
        Dim size As Integer
        size = 14
        Dim s As String
        Dim iNode, iElement, ijk As Integer
        ' A short circuit shows only the warning and skips all other output.
        If PlotInf.ShortCircuit Then    ' if flagShortCircuit = True , short circuit 
            PlotString("=====   Short Circuit !    ======", x, y, size, Color.Red)
            Exit Sub
        End If
        ' Thevenin mode shows Vth, Zth and the Norton current as s-domain coefficient strings, not
        ' the node tables.
        If simulate.Thevenin Then
            PlotString("======  Thevenin's Method ==================", x, y - 10, size, Color.Red)
            y = y + size
            PlotString("Thevenin's Voltage = " & ele(PlotInf.TNo).VthLs.Coefficients2String(), x, y, size, Color.Black)
            y = y + size
            PlotString("Thevenin's Impedance = " & ele(PlotInf.TNo).ZthLs.Coefficients2String(), x, y, size, Color.Black)
            y = y + size
            PlotString("Norton's Current = " & ele(PlotInf.TNo).CnLs.Coefficients2String(), x, y, size, Color.Black)
            y = y + size * 2
            ' Height of the text drawn so far plus one line. Example: textY = 100, size = 14, y =
            ' 156 give 70.
            PlotInf.textYdy = y - PlotInf.textY + size
            ' Without FlagThevenin the connected-load lines are not drawn.
            If Not FlagThevenin Then
                Exit Sub
            End If
            PlotString("============================================", x, y, size, Color.Red)
            y = y + size
            PlotString("ZconnectedS = " & ele(PlotInf.TNo).ZconnectedLs.Coefficients2String(), x, y, size, Color.Black)
            y = y + size
            PlotString("VconnectedS = " & ele(PlotInf.TNo).VconnectedLs.Coefficients2String(), x, y, size, Color.Black)
            y = y + size
            Dim connectedIL As InverseLaplace
            ' The connected voltage is also turned into a time-domain string by inverse Laplace
            ' and kept in VconnectedT.
            connectedIL = New InverseLaplace(ele(PlotInf.TNo).VconnectedLs)
            ele(PlotInf.TNo).VconnectedT = connectedIL.TimeDomainString()
            PlotString("VconnectedT = " & ele(PlotInf.TNo).VconnectedT, x, y, size, Color.Black)
            PlotInf.textYdy = y - PlotInf.textY + size
            Exit Sub
        End If
        '------------------------------------------------------------------------------------------
        PlotString("============  Node's Voltage  ============", x, y - 10, size, Color.Red)
        ' The header is drawn 10 pixels above textY, so the first row lands at textY + size - 10.
        y = y + size - 10
        ' The s-domain node voltage table is drawn only when PlotInf.ResultText is 1 or more; the
        ' time-domain table below is always drawn.
        If PlotInf.ResultText < 1 Then
        Else
            PlotString("Node sVoltage  ", x, y, size, Color.Blue)
            For iNode = 0 To NoNode
                ' Nodes with labels above 990 are left out of the listing.
                If Node(iNode).Label > 990 Then
                Else
                    s = ""
                    y = y + size
                    s = s & FillStringBank(Node(iNode).Label, 5)
                    s = s & FillStringBank(Node(iNode).VLs.Coefficients2String(), 30)
                    PlotString(s.Trim, x, y, size, Color.Black)
                End If
            Next
            y = y + size + size
        End If
        PlotString("Node tVoltage  ", x, y, size, Color.Blue)
        For iNode = 0 To NoNode
            If Node(iNode).Label > 990 Then
            Else
                s = ""
                y = y + size
                s = s & FillStringBank(Node(iNode).Label, 5)
                s = s & FillStringBank(Node(iNode).tVoltage, 70)  ' size not ok 50
                PlotString(s.Trim, x, y, size, Color.Black)
            End If
        Next
        y = y + size + size
        PlotString("=========  Element's Current   ===========", x, y, size, Color.Red)
        y = y + size
        s = "Element,N1,N2,Value,tCurrent(A)"
        TextNumber(s)
        PlotString(s, x, y, size, Color.Blue)
        For iElement = 0 To NoElement
            s = ""
            y = y + size
            s = s & FillStringBank(ele(iElement).Name, TextN.Name)
            s = s & FillStringBank(ele(iElement).L1, TextN.L1)
            s = s & FillStringBank(ele(iElement).L2, TextN.L2)
            s = s & FillStringBank(ele(iElement).ValueText, TextN.ValueText)
            ' Elements flagged Block show ??? in place of a current.
            If ele(iElement).Block Then
                s = s & "???"
            Else
                s = s & ele(iElement).tCurrent
            End If
            PlotString(s.Trim, x, y, size, Color.Black)
        Next
        ' TransFno = -1 means there are no transfer functions. Each one is computed, simplified
        ' and then printed.
        If TransFno > -1 Then
            LaplaceTransferFunction()
            y = y + size + size
            PlotString("=====  Transfer Function  ======", x, y, size, Color.Red)
            For ijk = 0 To TransFno
                y = y + size
                TransF(ijk).H.Simple()
                ResultText = TransF(ijk).H.Coefficients2String()
                ' When ResultText is 0, the s-domain H is replaced by its inverse-Laplace
                ' time-domain string.
                If PlotInf.ResultText = 0 Then
                    tempIL = New InverseLaplace(TransF(ijk).H)
                    ResultText = tempIL.TimeDomainString()
                End If
                If TransF(ijk).DownString = "" Then
                    s = "H= (" & TransF(ijk).UpString & ")= "
                Else
                    s = "H= (" & TransF(ijk).UpString & ") / (" & TransF(ijk).DownString & ")= "
                End If
                ' With NewVersion, the H= label is passed through ParseElement.changePlotS before
                ' the result is appended.
                If NewVersion Then
                    s = ParseElement.changePlotS(s)
                End If
                s = s & ResultText
                PlotString(s.Trim, x, y, size, Color.Black)
            Next
        End If
        ' Stores the total height of the text block for the caller.
        PlotInf.textYdy = y - PlotInf.textY + size
    End Sub
End Class
