' Menu handlers on the main form each take a fixed sample circuit, split it on ':' into element
' strings, and parse each string into the shared ele array. They then pass the parsed circuit to
' an analysis routine chosen by circuit kind: node analysis, Thevenin and Norton, phasor
' superposition, two-port parameters or Laplace. The first handler does node discovery, unknown
' numbering and matrix filling inline. Most of the others set NoElement and leave the rest to
' RealNodeAnalysis or the com* routines. The form-level state they share, mainly ele, Node,
' NoElement, NoNode, CalNo, A, b and x, must be filled in this order, with parsing before
' analysis. The last two handlers run fixed polynomial and Laplace checks, then a Laplace-domain
' circuit.
Imports System.Math
Imports System.Numerics
Imports MathNet.Numerics
Imports MathNet.Numerics.LinearAlgebra.Double
Imports MathNet.Numerics.LinearAlgebra.Double.Solvers


Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Performs node analysis step by step. It builds a table of nodes from the element terminals,
    ''' numbers the nodes that become unknowns, fills A·x = b and solves it, printing each stage to
    ''' the debug output.
    ''' </summary>
    Private Sub NodeAnalysis1ToolStripMenuItem_Click(sender As Object, e As EventArgs)
        Dim CircuitString As String = ""
        Dim CircuitNum As Integer = 4
        CircuitString = BasicCircuit(CircuitNum)
        Dim strs() As String
        strs = Split(CircuitString, ":")
        Dim i, nn As Integer
        ' nn is the last index of strs, not the count, so the loops below run 0 To nn inclusive.
        nn = strs.Length - 1
        Debug.Print("NoElement= " & nn)

        For i = 0 To nn
            aParseEleString(strs(i), ele(i))
            Debug.Print(ele(i).L1 & "  " & ele(i).L2 & "   " & ele(i).Name & "   " & ele(i).Value & " == " & ele(i).dcCccsLabel1 & "  " & ele(i).dcCccsLabel2 & "  " & ele(i).dcCccsR)
        Next

        NoNode = 0
        ' Node 0 is seeded with the first element's L1 and a count of 0, because the loop below
        ' matches that same terminal again at i = 0 and raises the count to 1.
        Node(0).Label = ele(0).L1
        Node(0).connectionNo = 0


        ' For each element, both terminals are looked up among nodes 0..NoNode. A match adds one
        ' to connectionNo, and a miss appends a new node with count 1. Example: elements a-b and
        ' b-0 give nodes a(1), b(2), 0(1), and NoNode ends at 2.
        For i = 0 To nn
            For j = 0 To NoNode
                If ele(i).L1 = Node(j).Label Then
                    Node(j).connectionNo += 1
                    ' Jumps past the append, so a label that is already known is never added
                    ' twice.
                    GoTo iL11
                End If
            Next j
            NoNode += 1
            Node(NoNode).Label = ele(i).L1
            Node(NoNode).connectionNo = 1
iL11:       For k = 0 To NoNode
                If ele(i).L2 = Node(k).Label Then
                    Node(k).connectionNo += 1
                    GoTo iL12
                End If
            Next k
            NoNode += 1
            Node(NoNode).Label = ele(i).L2
            Node(NoNode).connectionNo = 1
iL12:
        Next

        CalNo = -1
        For i = 0 To NoNode
            Node(i).Voltage = -1
        Next

        For i = 0 To nn
            ' Any element with one terminal on RefGround fixes the other node's voltage from its
            ' Value, with the sign set by orientation. Example: Value 5 from node a to ground
            ' gives a = 5, and from ground to a gives a = -5.
            If ele(i).L1 = RefGround Then Node(Label2NoNode(ele(i).L2)).Voltage = -ele(i).Value
            If ele(i).L2 = RefGround Then Node(Label2NoNode(ele(i).L1)).Voltage = ele(i).Value
            ' A dcV whose two terminals are both off ground cannot fix a single node voltage. It
            ' flags the element and both of its nodes as a supernode instead.
            If ele(i).Name = "dcV" Then
                If ele(i).L1 <> RefGround And ele(i).L2 <> RefGround Then
                    ele(i).SuperNode = True
                    Node(Label2NoNode(ele(i).L1)).SuperNode = True
                    Node(Label2NoNode(ele(i).L2)).SuperNode = True
                End If
            End If
        Next i


        ' Assigns CNo, the row and column in A. Ground gets voltage 0 and CNo -1. Each node whose
        ' voltage was set above gets the next index from CalNo. The rest get -2. Example: nodes 0,
        ' a (touched by a grounded element) and b give CNo -1, 0 and -2, so CalNo = 0.
        For i = 0 To NoNode
            If Node(i).Label = RefGround Then
                Node(i).Voltage = 0
                Node(i).CNo = -1
            Else
                If Node(i).Voltage <> -1 Then
                    CalNo += 1
                    Node(i).CNo = CalNo
                Else
                    Node(i).CNo = -2
                End If

            End If

        Next i
        For i = 0 To NoNode
            Debug.Print(i & "   " & Node(i).Label & "  " & Node(i).connectionNo & "   " & Node(i).CNo & " Voltage = " & Node(i).Voltage)
        Next

        ' Copies each terminal's node CNo onto the element so the matrix filler can index A
        ' directly. For dcCccs it also resolves the CNo of the two controlling labels.
        For k = 0 To nn
            For m = 0 To NoNode
                If ele(k).L1 = Node(m).Label Then ele(k).CNo1 = Node(m).CNo
                If ele(k).L2 = Node(m).Label Then ele(k).CNo2 = Node(m).CNo
                If ele(k).Name = "dcCccs" Then
                    If ele(k).dcCccsLabel1 = Node(m).Label Then ele(k).dcCccsCNo1 = Node(m).CNo
                    If ele(k).dcCccsLabel2 = Node(m).Label Then ele(k).dcCccsCNo2 = Node(m).CNo
                End If
            Next
            Debug.Print(ele(k).L1 & "  " & ele(k).L2 & "   " & ele(k).Name & "   " & ele(k).Value & " CNo " & ele(k).CNo1 & "  " & ele(k).CNo2)
        Next

        ' ReDim takes upper bounds, so these give a (CalNo+1)×(CalNo+1) system with one row per
        ' numbered node.
        ReDim A(CalNo, CalNo)
        ReDim b(CalNo)
        ReDim x(CalNo)
        RealFillAandbFromNode()

        PrintMatrix(NoNode, A)
        PrintVector(NoNode, b)

        RealSolve(A, b, x)

        PrintVector(NoNode, x)
    End Sub

    ''' <summary>
    ''' Loads sample circuit 11, parses it into ele and sets NoElement to the last element index,
    ''' then leaves node discovery and the solve to RealNodeAnalysis.
    ''' </summary>
    Private Sub NodeAnalysis2ToolStripMenuItem_Click(sender As Object, e As EventArgs)
        Dim CircuitString As String = ""
        Dim CircuitNum As Integer
        CircuitNum = 11
        CircuitString = BasicCircuit(CircuitNum)
        Dim strs() As String
        strs = Split(CircuitString, ":")
        NoElement = strs.Length - 1
        Debug.Print("NoElement= " & NoElement)

        Dim i As Integer
        For i = 0 To NoElement
            aParseEleString(strs(i), ele(i))
        Next

        RealNodeAnalysis()
    End Sub

    ''' <summary>
    ''' Finds the Thevenin equivalent seen at the element named Thevenin by running two node
    ''' analyses on the same ele array, with that element and the sources changed in place between
    ''' them.
    ''' </summary>
    Private Sub TheveninToolStripMenuItem_Click(sender As Object, e As EventArgs)

        Dim iThevenin As Integer
        Debug.Print("============ Thevenin  Begin =================================================================")
        Dim CircuitString As String = ""
        Dim CircuitNum As Integer
        CircuitNum = 14
        CircuitString = TheveninCircuit(CircuitNum)
        Dim strs() As String
        strs = Split(CircuitString, ":")
        NoElement = strs.Length - 1
        Debug.Print("NoElement= " & NoElement)

        Dim i As Integer
        For i = 0 To NoElement
            aParseEleString(strs(i), ele(i))

        Next

        For i = 0 To NoElement
            ' If several elements are named Thevenin, the last one wins.
            If ele(i).Name = "Thevenin" Then iThevenin = i
        Next

        Debug.Print(" Call NodeAnalysis for Thevenin V   =========== ")
        ' The original name is kept in NameBack. Turning the port into a 0 A current source leaves
        ' it open, so the first solve gives the open-circuit voltage across L1 and L2.
        ele(iThevenin).NameBack = ele(iThevenin).Name
        ele(iThevenin).Name = "dcI"
        ele(iThevenin).Value = 0
        RealNodeAnalysis()

        ele(iThevenin).TheveninV = Node(Label2NoNode(ele(iThevenin).L1)).Voltage - Node(Label2NoNode(ele(iThevenin).L2)).Voltage

        Debug.Print("Thevenin's Voltage= " & ele(iThevenin).TheveninV)
        Debug.Print("=========================================== ")
        Debug.Print(" Call NodeAnalysis for Thevenin R   =========== ")

        For k = 0 To NoElement
            If ele(k).Name = "dcI" Then
                ele(k).ValueBack = ele(k).Value
                ele(k).Value = 0
            End If
            If ele(k).Name = "dcV" Then
                ele(k).ValueBack = ele(k).Value
                ele(k).Value = 0
            End If
        Next

        ' Drives the port with a 1 V source. Thevenin R is then Value / Current, the 1 V test
        ' voltage over the current the solve leaves in the port's Current field, and Norton
        ' current is V / R.
        ele(iThevenin).Name = "dcV"
        ele(iThevenin).Value = 1
        RealNodeAnalysis()
        ele(iThevenin).TheveninR = ele(iThevenin).Value / ele(iThevenin).Current
        ele(iThevenin).NortonC = ele(iThevenin).TheveninV / ele(iThevenin).TheveninR
        Debug.Print("Thevenin's Voltage= " & ele(iThevenin).TheveninV)
        Debug.Print("Thevenin's Resistor= " & ele(iThevenin).TheveninR)
        Debug.Print("Norton's Current= " & ele(iThevenin).NortonC)

        ' With a load PowerResistor RL, the load current is I = Vth/(Rth+RL), the power is I²·RL
        ' and the voltage drop is I·RL. Example: Vth = 12, Rth = 4 and RL = 2 give I = 2 A, P = 8
        ' W and VDrop = 4 V.
        If ele(iThevenin).PowerResistor <> 0 Then
            ele(iThevenin).PowerCurrent = ele(iThevenin).TheveninV / (ele(iThevenin).TheveninR + ele(iThevenin).PowerResistor)
            ele(iThevenin).Power = (ele(iThevenin).PowerCurrent ^ 2) * ele(iThevenin).PowerResistor
            ele(iThevenin).VDrop = ele(iThevenin).PowerCurrent * ele(iThevenin).PowerResistor
            Debug.Print("Resistor - Current - Power ")
            Debug.Print(ele(iThevenin).PowerResistor & "    " & ele(iThevenin).PowerCurrent & "    " & ele(iThevenin).Power)

        End If

    End Sub

    ''' <summary>
    ''' Same parse-then-solve sequence as the node-analysis handler above, with the circuit taken
    ''' from npnCircuit(17).
    ''' </summary>
    Private Sub NpnToolStripMenuItem_Click(sender As Object, e As EventArgs)

        Debug.Print("============ npn  Begin =================================================================")
        Dim CircuitString As String = ""
        Dim CircuitNum As Integer
        CircuitNum = 17
        CircuitString = npnCircuit(CircuitNum)
        Dim strs() As String
        strs = Split(CircuitString, ":")
        NoElement = strs.Length - 1
        Debug.Print("NoElement= " & NoElement)

        Dim i As Integer
        For i = 0 To NoElement
            aParseEleString(strs(i), ele(i))
        Next

        RealNodeAnalysis()

    End Sub

    ''' <summary>
    ''' Same parse-then-solve sequence, with the circuit taken from OpAmpCircuit(8).
    ''' </summary>
    Private Sub OpAmpToolStripMenuItem_Click(sender As Object, e As EventArgs)

        Debug.Print("============ OpAmp  Begin =================================================================")
        Dim CircuitString As String = ""
        Dim CircuitNum As Integer
        CircuitNum = 8
        CircuitString = OpAmpCircuit(CircuitNum)
        Dim strs() As String
        strs = Split(CircuitString, ":")
        NoElement = strs.Length - 1
        Debug.Print("NoElement= " & NoElement)

        Dim i As Integer
        For i = 0 To NoElement
            aParseEleString(strs(i), ele(i))
        Next

        RealNodeAnalysis()
    End Sub

    ''' <summary>
    ''' Phasor-domain run. After parsing, a Thevenin element anywhere in the circuit sends control
    ''' to comThevenin. Otherwise comNodeAnalysisSuperpositionSource runs.
    ''' </summary>
    Private Sub PhasorDomainToolStripMenuItem_Click(sender As Object, e As EventArgs)

        Debug.Print("============ Ac  Begin =================================================================")
        Dim CircuitString As String = ""
        Dim flagThevenin As Boolean = False
        Dim CircuitNum As Integer = 15
        Dim strs() As String
        strs = Split(CircuitString, ":")
        NoElement = strs.Length - 1
        Debug.Print("NoElement= " & NoElement)

        For i = 0 To NoElement
            aParseEleString(strs(i), ele(i))
            If ele(i).Name = "Thevenin" Then flagThevenin = True
        Next

        If flagThevenin Then
            comThevenin()
        Else
            comNodeAnalysisSuperpositionSource()

        End If
    End Sub

    Private Sub AveragePowerToolStripMenuItem_Click(sender As Object, e As EventArgs)
        Debug.Print("============ Ac  Begin =================================================================")
        Dim CircuitString As String
        Dim flagThevenin As Boolean = False
        Dim CircuitNum As Integer = 124
        CircuitString = AveragePowerCircuit(CircuitNum)
        Dim strs() As String
        strs = Split(CircuitString, ":")
        NoElement = strs.Length - 1
        ' A trailing ':' in the circuit string leaves an empty last piece, which is dropped here.
        ' Example: a string ending in ':' with three elements splits into 4 pieces, and NoElement
        ' goes from 3 to 2.
        If Len(Trim(strs(NoElement))) = 0 Then
            NoElement = NoElement - 1
        End If
        Debug.Print("NoElement= " & NoElement)


        For i = 0 To NoElement
            aParseEleString(strs(i), ele(i))
            If ele(i).Name = "Thevenin" Then flagThevenin = True
        Next

        ' A mutual-inductance entry is only recognised when it is the last element.
        ' comTransformerM receives its index and runs before either analysis path.
        If ele(NoElement).Name = "M" Then comTransformerM(NoElement)

        If flagThevenin Then
            comThevenin()
        Else
            comNodeAnalysisSuperpositionSource()

        End If
    End Sub

    ''' <summary>
    ''' Parses two-port sample 221 with the same empty-tail trimming, then picks the computation
    ''' from the form-level FlagMode.
    ''' </summary>
    Private Sub TwoPortsToolStripMenuItem_Click(sender As Object, e As EventArgs)
        Debug.Print("============ Two Ports  Begin =================================================================")
        Dim CircuitString As String
        Dim flagThevenin As Boolean = False
        Dim CircuitNum As Integer = 221
        CircuitString = TwoPortsCircuit(CircuitNum)
        Dim strs() As String
        strs = Split(CircuitString, ":")
        NoElement = strs.Length - 1
        If Len(Trim(strs(NoElement))) = 0 Then
            NoElement = NoElement - 1
        End If
        Debug.Print("NoElement= " & NoElement)


        For i = 0 To NoElement
            aParseEleString(strs(i), ele(i))
            If ele(i).Name = "Thevenin" Then flagThevenin = True
        Next

        ' The cases none, Zin, GainCurrent and pp875 have no body, so for them the handler only
        ' parses the circuit.
        Select Case FlagMode
            Case Mode.none

            Case Mode.Zin

            Case Mode.Zparameter
                comZparameter()
            Case Mode.Yparameter
                comYparameter()
            Case Mode.Hparameter
                comHparameter()
            Case Mode.Gparameter
                comGparameter()
            Case Mode.Tparameter
                comTparameter()
            Case Mode.Iparameter
                comIparameter()
            Case Mode.Zflag
                comZflag()
            Case Mode.Yflag
                comYflag()
            Case Mode.Hflag
                comHflag()
            Case Mode.GainCurrent


            Case Mode.Tflag
                comTflag()


            Case Mode.pp875

        End Select

    End Sub
    ''' <summary>
    ''' Runs a fixed set of rational functions of s through NDPolynomial and InverseLaplace and
    ''' prints each partial-fraction expansion and time-domain result. It also inverts two constant
    ''' matrices through NDPolynomialMatrix.
    ''' </summary>
    Private Sub STestToolStripMenuItem_Click(sender As Object, e As EventArgs)


        ' Each NDPolynomial built from strings takes a leading number and two comma-separated
        ' coefficient lists. The cases below differ only in those arguments.
        Dim d5, d1, d2 As NDPolynomial
        Dim ilpd5, ilpd1, ilpd2 As InverseLaplace
        d1 = New NDPolynomial(1, "3", "1,8,18")

        Dim sss As String
        sss = d1.Coefficients2String
        Debug.Print("sss== " & sss)

        d1.Print("d1")
        d1.Print("xxxxxx d complexed ")
        ' PartialFractions runs on d1 before the InverseLaplace object is built from it and
        ' printed.
        d1.PartialFractions()
        ilpd1 = New InverseLaplace(d1)
        ilpd1.TimeDomainPrint()

        d2 = New NDPolynomial(1, "25,35", "1,3,2")
        d1.Print("d2")
        d2.Print("ex 16.1 d complexed ")
        d2.PartialFractions()
        ilpd2 = New InverseLaplace(d2)
        ilpd2.TimeDomainPrint()
        ' Constant 2x2 and 3x3 matrices exercise NDPolynomialMatrix.InverseA, and its result is
        ' printed under the label adjA.
        Dim matv(1, 1) As NDPolynomial
        Dim madjv(1, 1) As NDPolynomial
        matv(0, 0) = New NDPolynomial(1)
        matv(0, 1) = New NDPolynomial(1)
        matv(1, 0) = New NDPolynomial(2)
        matv(1, 1) = New NDPolynomial(-1)
        NDPolynomialMatrix.PrintNDPMatrix("a", matv)
        NDPolynomialMatrix.InverseA(matv, madjv)

        NDPolynomialMatrix.PrintNDPMatrix("adjA", madjv)

        Dim matv3x3(2, 2) As NDPolynomial
        Dim madjv3x3(2, 2) As NDPolynomial
        matv3x3(0, 0) = New NDPolynomial(2)
        matv3x3(0, 1) = New NDPolynomial(1)
        matv3x3(0, 2) = New NDPolynomial(-1)
        matv3x3(1, 0) = New NDPolynomial(1)
        matv3x3(1, 1) = New NDPolynomial(-3)
        matv3x3(1, 2) = New NDPolynomial(1)
        matv3x3(2, 0) = New NDPolynomial(1)
        matv3x3(2, 1) = New NDPolynomial(3)
        matv3x3(2, 2) = New NDPolynomial(-3)
        NDPolynomialMatrix.PrintNDPMatrix("a1", matv3x3)
        NDPolynomialMatrix.InverseA(matv3x3, madjv3x3)

        NDPolynomialMatrix.PrintNDPMatrix("adjA", madjv3x3)

        Dim e1, e2, e7, e9, e10 As NDPolynomial
        Dim ilpe1 As InverseLaplace
        e1 = New NDPolynomial(1, ".1", "1")
        e2 = New NDPolynomial(1, "1,0", "1")
        Dim e3 As New NDPolynomial(3)
        e7 = New NDPolynomial(1, "2", "1,0")
        ' The overloaded +, * and / operators build a compound expression from simpler
        ' NDPolynomial terms. e1 ends as the quotient e9 / (e1·(e2+e3+e7)) before it is expanded.
        e1 = e1 * (e2 + e3 + e7)
        e9 = New NDPolynomial(1, "3", "1,0")
        e10 = New NDPolynomial(1, "1", "1,0")
        Dim ef10 As New NDPolynomial(0.5)
        e9 = e9 + e10 + ef10
        e1 = e9 / e1
        e1.PartialFractions()
        ilpe1 = New InverseLaplace(e1)
        ilpe1.TimeDomainPrint()

        Dim e2_1, e2_2, e2_7, e2_9, e2_10 As NDPolynomial
        Dim ilpe2int As InverseLaplace
        e2_1 = New NDPolynomial(1, ".1", "1")
        e2_2 = New NDPolynomial(1, "1,0", "1")
        Dim e2_3 As New NDPolynomial(3)
        e2_7 = New NDPolynomial(1, "2", "1,0")
        e2_1 = e2_1 * (e2_2 + e2_3 + e2_7)
        e2_9 = New NDPolynomial(1, "3", "1,0")
        ' Same product as the block above, but with only e2_9 as the numerator, giving a second
        ' quotient to expand and invert.
        e2_10 = e2_9 / e2_1
        e2_10.PartialFractions()
        Debug.Print(" ex 16.5 ")
        ilpe2int = New InverseLaplace(e2_10)
        ilpe2int.TimeDomainPrint()

        Dim e11 As NDPolynomial
        Dim ilpe11 As InverseLaplace
        ' The e11 cases pass each expression straight to InverseLaplace without a separate
        ' PartialFractions call first.
        e11 = New NDPolynomial(1, "1,0,12", "1,5,6,0")
        e11.Print("ex 15.9= ")
        ilpe11 = New InverseLaplace(e11)
        ilpe11.TimeDomainPrint()

        e11 = New NDPolynomial(6, "1,2", "1,8,19,12")
        e11.Print("pp 15.9= ")
        ilpe11 = New InverseLaplace(e11)
        ilpe11.TimeDomainPrint()

        e11 = New NDPolynomial(1, "10,0,4", "1,5,8,4,0")
        e11.Print("ex 15.10= ")
        ilpe11 = New InverseLaplace(e11)
        ilpe11.TimeDomainPrint()

        e11 = New NDPolynomial(1, "1,0,2,6", "1,5,7,3,0")
        e11.Print("pp 15.10= ")
        ilpe11 = New InverseLaplace(e11)
        ilpe11.TimeDomainPrint()

        e11 = New NDPolynomial(20, "1", "1,11,49,75")
        e11.Print("ex 15.11= ")
        ilpe11 = New InverseLaplace(e11)
        ilpe11.TimeDomainPrint()

        Dim nd12 As New NDPolynomial(160, "1", "1,4,4,0")
        Dim ilp12 As New InverseLaplace(nd12)
        ilp12.TimeDomainPrint()

        d5 = New NDPolynomial(1, "3", "1,0,0")
        d5.Print("d5= ")
        ilpd5 = New InverseLaplace(d5)
        ilpd5.TimeDomainPrint()
        d5 = New NDPolynomial(1, "60", "1,0,0,0")
        d5.Print("d5= ")
        ilpd5 = New InverseLaplace(d5)
        ilpd5.TimeDomainPrint()
        d5 = New NDPolynomial(-1.2, "1,0", "1,10")
        d5.Print("d5= ")
        ilpd5 = New InverseLaplace(d5)
        ilpd5.TimeDomainPrint()
        d5 = New NDPolynomial(1, "2,5,-5", "1,0,0,0")
        d5.Print("d5= ")
        ilpd5 = New InverseLaplace(d5)
        ilpd5.TimeDomainPrint()
        d5 = New NDPolynomial(1, "12", "1,3,12")
        d5.Print("d5= ")
        ilpd5 = New InverseLaplace(d5)
        ilpd5.TimeDomainPrint()

        Dim e14, e15 As NDPolynomial
        Dim ilpe16 As InverseLaplace
        e14 = New NDPolynomial(1, "-2,9,-2,12", "1,1,4,4,0")
        e14.Print("ex 15.8= ")
        ilpe16 = New InverseLaplace(e14)
        ilpe16.TimeDomainPrint()

        e14 = New NDPolynomial(1, "5,19,97,650", "1,4,25,100")
        e14.Print("pp 15.8= ")
        ilpe16 = New InverseLaplace(e14)
        ilpe16.TimeDomainPrint()

        Debug.Print(" pp15.4 check======= ")
        e15 = New NDPolynomial(1, "12,0,-16", "1,0,12,0,48,0,64")
        e15.Print("xxxx  pp 15.4= ")
        Dim ilpe15 As New InverseLaplace(e15)
        ilpe15.TimeDomainPrint()

        Debug.Print(" ex15.7 check======= ")
        e15 = New NDPolynomial(1, "20", "1,11,49,75")
        e15.Print("xxxx  ex 15.7= ")
        ilpe15 = New InverseLaplace(e15)
        ilpe15.TimeDomainPrint()
        ' After the inverse transform, ValueInitial and ValueFinal are printed for the same
        ' expression.
        Debug.Print("initialValue= " & e15.ValueInitial)
        Debug.Print("finalValue= " & e15.ValueFinal)
        Debug.Print(" pp15.7 check======= ")
        e15 = New NDPolynomial(1, "6,0,2,5", "1,7,16,12,0")
        e15.Print("xxxx  pp 15.7= ")
        ilpe15 = New InverseLaplace(e15)
        ilpe15.TimeDomainPrint()
        Debug.Print("initialValue= " & e15.ValueInitial)
        Debug.Print("finalValue= " & e15.ValueFinal)
    End Sub
    ''' <summary>
    ''' Laplace-domain run on LaplaceCircuit(1). Circuits containing a Thevenin element leave the
    ''' handler without analysis. All others go to LaplaceNodeAnalysisAllSources.
    ''' </summary>
    Private Sub SLaplaceToolStripMenuItem_Click(sender As Object, e As EventArgs)

        Debug.Print("============ Laplace  Begin =================================================================")
        Dim CircuitString As String
        Dim flagThevenin As Boolean = False
        Dim CircuitNum As Integer = 1
        CircuitString = LaplaceCircuit(CircuitNum)
        Dim strs() As String
        strs = Split(CircuitString, ":")
        NoElement = strs.Length - 1

        Debug.Print("NoElement= " & NoElement)


        For i = 0 To NoElement
            aParseEleString(strs(i), ele(i))
            If ele(i).Name = "Thevenin" Then flagThevenin = True
        Next

        If flagThevenin Then
            Exit Sub
        Else
            LaplaceNodeAnalysisAllSources()
        End If

    End Sub


End Class
