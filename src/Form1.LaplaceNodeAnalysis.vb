' Solves a circuit in the Laplace domain by nodal analysis, using the element array ele, the node
' array Node, and the shared system LsA·Lsx = Lsb of polynomial entries.
' LaplaceCheckNodeVoltageAndAttribute first spreads known voltages outward from ground through
' voltage sources and transistor base-emitter drops. It then tags the nodes that are still
' unresolved as SuperNode, UnderNode, npnNode, pnpNode or OpAmpNode. LaplaceNodeAnalysis sizes and
' zeroes the system and fills rows by category: plain KCL rows, dependent-source constraint rows,
' then the supernode and op-amp fills. It then solves, copies the solution back into the nodes,
' and turns node and element results into time-domain strings at timeMark. The tagging has to come
' first, because the KCL fill skips tagged nodes and LaplaceFillAb decides where each term goes by
' whether a node voltage is already known.
Option Strict Off
Option Explicit On

Imports MathNet.Numerics


Partial Public Class Form1
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Sets ground to a zero polynomial and propagates fixed voltages through sources and
    ''' transistor junctions. A second pass over the elements marks which nodes need special rows
    ''' instead of ordinary KCL rows.
    ''' </summary>
    Private Sub LaplaceCheckNodeVoltageAndAttribute()

        ' nodecV holds the collector node index here and is distinct from the NodcV count below.
        Dim node1No, node2No, i, nodecV, inode3, inode4, inode5 As Integer

        ' Checking Nodel's Voltage of Groud
        node1No = Label2NoNode(RefGround)
        ' Ground is the only seeded voltage, so every VLs value set by propagation traces back to
        ' it.
        Node(node1No).VLs = LaplaceV2Ls(0)
        NodcV = 0 ' calculating No. of c class V elements
        Nonpn = 0 ' calculating No. of bipolar jucition Trasistor
        NosV = 0 ' calculating No. of single power source : V

        ' Only used elements are counted, and these counts bound the number of propagation passes
        ' below.
        For i = 0 To NoElement
            If Not ele(i).Used Then
                Continue For
            End If
            If ele(i).Name = "sV" Then NosV += 1
            If ele(i).Name = "acV" Or ele(i).Name = "dcV" Then NodcV += 1
            If ele(i).Name = "npn" Or ele(i).Name = "pnp" Then Nonpn += 1
        Next


        ' Checking Node Voltage 
        For i = 0 To (NodcV + Nonpn + NosV)
            For inode3 = 0 To NoElement
                If Not ele(inode3).Used Then
                    Continue For
                End If

                If ele(inode3).Name = "acI" Then
                End If
                ' The source enforces V(L1) − V(L2) = value, so a known L1 gives L2 = L1 − value
                ' and a known L2 gives L1 = L2 + value. With L1 at 0 and value 5, L2 becomes −5.
                ' Only an empty terminal is written, so the first value found is kept.
                If ele(inode3).Name = "acV" Or ele(inode3).Name = "dcV" Or ele(inode3).Name = "sV" Then

                    node1No = Label2NoNode(ele(inode3).L1)
                    node2No = Label2NoNode(ele(inode3).L2)

                    If Node(node1No).VComplex32 <> Empty And Node(node2No).VComplex32 = Empty Then
                        Node(node2No).VComplex32 = Node(node1No).VComplex32 - ele(inode3).ValueComplex32
                    End If

                    If Node(node2No).VComplex32 <> Empty And Node(node1No).VComplex32 = Empty Then
                        Node(node1No).VComplex32 = Node(node2No).VComplex32 + ele(inode3).ValueComplex32
                    End If

                    ' The same rule is applied separately to the Laplace polynomial VLs, which is
                    ' the value the later matrix fill and the tagging pass test.
                    If (Not Node(node1No).VLs.EqualEmpty()) And Node(node2No).VLs.EqualEmpty() Then
                        Node(node2No).VLs = Node(node1No).VLs - ele(inode3).ValueLs
                    End If

                    If (Not Node(node2No).VLs.EqualEmpty()) And Node(node1No).VLs.EqualEmpty() Then
                        Node(node1No).VLs = Node(node2No).VLs + ele(inode3).ValueLs
                    End If

                End If


                If ele(inode3).Name = "npn" Then


                    nodecV = Label2NoNode(ele(inode3).npnCLabel)
                    inode4 = Label2NoNode(ele(inode3).npnBLabel)
                    inode5 = Label2NoNode(ele(inode3).npnELabel)

                    ' The base-emitter drop is a real constant, with emitter = base − Vbe. A base
                    ' at 5 with Vbe 0.7 gives an emitter at 4.3. The emitter is written whether or
                    ' not it was empty, and the following check then recomputes the base from that
                    ' emitter, which reproduces the same base value.
                    ele(inode3).ValueComplex32 = com2Complex(ele(inode3).npnVbe, 0)


                    If Not Node(inode4).VComplex32 = Empty Then
                        Node(inode5).VComplex32 = Node(inode4).VComplex32 - ele(inode3).ValueComplex32
                    End If

                    If Not Node(inode5).VComplex32 = Empty Then
                        Node(inode4).VComplex32 = Node(inode5).VComplex32 + ele(inode3).ValueComplex32
                    End If

                    ele(inode3).ValueLs = LaplaceV2Ls(ele(inode3).npnVbe)


                    If Not (Node(inode4).VLs.EqualEmpty()) Then
                        Node(inode5).VLs = Node(inode4).VLs - ele(inode3).ValueLs
                    End If

                    If Not (Node(inode5).VLs.EqualEmpty()) Then
                        Node(inode4).VLs = Node(inode5).VLs + ele(inode3).ValueLs
                    End If

                End If

                If ele(inode3).Name = "pnp" Then


                    nodecV = Label2NoNode(ele(inode3).pnpCLabel)
                    inode4 = Label2NoNode(ele(inode3).pnpBLabel)
                    inode5 = Label2NoNode(ele(inode3).pnpELabel)

                    ' The pnp case uses the opposite sign, emitter = base + Vbe. A base at 2 with
                    ' Vbe 0.7 gives an emitter at 2.7.
                    ele(inode3).ValueComplex32 = com2Complex(ele(inode3).pnpVbe, 0)


                    If Not Node(inode4).VComplex32 = Empty Then
                        Node(inode5).VComplex32 = Node(inode4).VComplex32 + ele(inode3).ValueComplex32
                    End If

                    If Not Node(inode5).VComplex32 = Empty Then
                        Node(inode4).VComplex32 = Node(inode5).VComplex32 - ele(inode3).ValueComplex32
                    End If

                    ele(inode3).ValueLs = LaplaceV2Ls(ele(inode3).pnpVbe)

                    If Not (Node(inode4).VLs.EqualEmpty()) Then
                        Node(inode5).VLs = Node(inode4).VLs + ele(inode3).ValueLs
                    End If

                    If Not Node(inode5).VLs.EqualEmpty() Then
                        Node(inode4).VLs = Node(inode5).VLs - ele(inode3).ValueLs
                    End If

                End If


            Next


        Next


        ' Runs after propagation has finished, so every EqualEmpty test here reflects the final
        ' fixed voltages.
        For i = 0 To NoElement
            If Not ele(i).Used Then
                Continue For
            End If

            ' All three op-amp terminals are flagged whether known or not, so
            ' LaplaceFillAandbFromNode gives none of them a KCL row.
            If ele(i).Name = "OpAmp" Then
                node1No = Label2NoNode(ele(i).pLabel)
                Node(node1No).OpAmpNode = True
                node1No = Label2NoNode(ele(i).nLabel)
                Node(node1No).OpAmpNode = True
                node1No = Label2NoNode(ele(i).oLabel)
                Node(node1No).OpAmpNode = True
            End If


            ' A source that propagation could not anchor to a known voltage has both terminals
            ' unknown. The element and both of its nodes are marked SuperNode so that their
            ' equations come from the supernode fill.
            If ele(i).Name = "acV" Or ele(i).Name = "dcV" Or ele(i).Name = "sV" Then
                node1No = Label2NoNode(ele(i).L1)
                node2No = Label2NoNode(ele(i).L2)

                If Node(node1No).VLs.EqualEmpty And Node(node2No).VLs.EqualEmpty Then

                    ele(i).SuperNode = True
                    Node(node1No).SuperNode = True

                    Node(node2No).SuperNode = True

                End If
            End If

            ' Dependent voltage sources are never propagated. Both ends unknown makes a supernode.
            ' Exactly one unknown end becomes an UnderNode, whose row
            ' LaplaceFillAandbFromUnderNode replaces with the source constraint. Both ends known
            ' sets no flag.
            If ele(i).Name = "Ccvs" Or ele(i).Name = "Vcvs" Then
                node1No = Label2NoNode(ele(i).L1)
                node2No = Label2NoNode(ele(i).L2)

                If Node(node1No).VLs.EqualEmpty() And Node(node2No).VLs.EqualEmpty() Then
                    ele(i).SuperNode = True
                    Node(node1No).SuperNode = True

                    Node(node2No).SuperNode = True
                End If

                If (Not Node(node2No).VLs.EqualEmpty()) And Node(node1No).VLs.EqualEmpty() Then
                    Node(node1No).UnderNode = True
                End If

                If (Not Node(node1No).VLs.EqualEmpty()) And Node(node2No).VLs.EqualEmpty() Then
                    Node(node2No).UnderNode = True
                End If

            End If

            ' The collector is always flagged. Base and emitter are flagged only if propagation
            ' left them unknown.
            If ele(i).Name = "npn" Then

                nodecV = Label2NoNode(ele(i).npnCLabel)
                inode4 = Label2NoNode(ele(i).npnBLabel)
                inode5 = Label2NoNode(ele(i).npnELabel)
                Node(nodecV).npnNode = True

                If Node(inode4).VLs.EqualEmpty() Then
                    Node(inode4).npnNode = True
                End If


                If Node(inode5).VLs.EqualEmpty() Then
                    Node(inode5).npnNode = True
                End If

            End If


            If ele(i).Name = "pnp" Then

                nodecV = Label2NoNode(ele(i).pnpCLabel)
                inode4 = Label2NoNode(ele(i).pnpBLabel)
                inode5 = Label2NoNode(ele(i).pnpELabel)
                Node(nodecV).pnpNode = True

                If Node(inode4).VLs.EqualEmpty() Then
                    Node(inode4).pnpNode = True
                End If


                If Node(inode5).VLs.EqualEmpty() Then
                    Node(inode5).pnpNode = True
                End If

            End If
        Next

    End Sub


    ''' <summary>
    ''' Sizes the system for unknown indices 0 to CalNo and sets every entry to NDPZero, because the
    ''' fill routines only add to existing entries.
    ''' </summary>
    Private Sub LaplaceNDPRedimAndSetZero()

        ReDim LsA(CalNo, CalNo)
        ReDim Lsb(CalNo)

        ReDim Lsx(CalNo)

        For node_i As Integer = 0 To CalNo


            For node_j As Integer = 0 To CalNo
                LsA(node_i, node_j) = NDPZero
            Next

            Lsb(node_i) = NDPZero

            Lsx(node_i) = NDPZero

        Next


    End Sub


    ''' <summary>
    ''' Fills and solves only when CalNo is at least 0. When it is negative, the printing and
    ''' element results below use only the voltages fixed by propagation.
    ''' </summary>
    Private Sub LaplaceNodeAnalysis(ByVal timeMark As Double)

        Dim node_i, node_j, node1No, node2No, Name_Index As Integer
        Dim lapVd As InverseLaplace
        Dim lapVc As InverseLaplace

        Dim lapCurrent As InverseLaplace

        Debug.Print("==dddd===  LaplaceNodeAnalysis ==> Matrix A and Vector b   timeMark= " & timeMark)


        '  ======================================================

        If Not (CalNo < 0) Then


            ' The order matters: the zeroing comes first, then the fill routines add into the
            ' cleared LsA and Lsb, and the solve reads the finished system.
            LaplaceNDPRedimAndSetZero()

            LaplaceFillAandbFromNode()
            LaplaceFillAandbFromUnderNode()

            LaplaceFillAandbFromSuperNode()

            LaplaceFillAandbFromOpAmp()

            LaplaceSolve(LsA, Lsb, Lsx)


            '  ===================================================================
            For node_i = 0 To NoNode
                ' Copies each solution back to the node whose CNo matches the index. For example,
                ' a node with CNo 1 receives Lsx(1). Nodes with no match in 0..CalNo keep their
                ' propagated VLs.
                For node_j = 0 To CalNo
                    If Node(node_i).CNo = node_j Then
                        Node(node_i).VLs = Lsx(node_j)


                        Exit For

                    End If
                Next
            Next

        End If

        '  Node  Print the Result

        '=========================================================================

        Debug.Print("Laplace =====  Result for Nodes  ======  NoNode= " & NoNode)

        For node1No = 0 To NoNode
            Debug.Print("    ")
            Debug.Print("No   L   Cno   sVoltage  ================================ ")
            Debug.Print(node1No & "    " & Node(node1No).Label & "   " & Node(node1No).CNo & "    " & Node(node1No).VLs.Coefficients2String)
            ' Inverts the node's polynomial and stores its time-domain form at timeMark in
            ' tVoltage.
            lapVc = New InverseLaplace(Node(node1No).VLs)
            Node(node1No).tVoltage = lapVc.TimeDomainString(timeMark)
            Debug.Print(Node(node1No).tVoltage)

        Next

        LaplaceChangeNode3restore()

        '==========================================================================
        '  Element : Current & Voltage Drop

        Debug.Print("   ")
        Debug.Print("=====  Result for Element  ======                     Laplace ")
        LaplaceCalculateElementCurrent()
        LaplaceCalculateElementVoltageDrop()

        ' Ccvs entries are skipped in this printout. The loop does not test Used.
        For Name_Index = 0 To NoElement
            If ele(Name_Index).Name = "Ccvs" Then
                Continue For
            End If
            Debug.Print("   ")
            Debug.Print(ele(Name_Index).L1 & "  " & ele(Name_Index).L2 & "   " & ele(Name_Index).Name & " value= " & ele(Name_Index).Value & "   Nameback= " & ele(Name_Index).NameBack)

            lapVd = New InverseLaplace(ele(Name_Index).VDropLs)
            lapVd.TimeDomainPrint("VoltageDrop ", timeMark)




            ' Element currents come from CLs, which LaplaceCalculateElementCurrent sets just
            ' above, inverted at timeMark into tCurrent.
            lapCurrent = New InverseLaplace(ele(Name_Index).CLs)
            ele(Name_Index).tCurrent = lapCurrent.TimeDomainString(timeMark)
            Debug.Print(" element Current= " & ele(Name_Index).tCurrent)


        Next


        ' The result flag is set to Laplace before AllPlot runs.
        FlagResult = FlagResults.Laplace
        AllPlot()

    End Sub


    ''' <summary>
    ''' Builds a KCL row for each unknown index whose node has no special tag. Row and diagonal
    ''' column are both the node's own unknown index, curNodeNo.
    ''' </summary>
    Private Sub LaplaceFillAandbFromNode()

        Dim curNodeNo, eleNodeNo, node1No, node2No As Integer

        For curNodeNo = 0 To CalNo

            eleNodeNo = CNo2NoNode(curNodeNo)

            ' =============================================================


            If Node(eleNodeNo).SuperNode Then
                Continue For
            End If

            If Node(eleNodeNo).UnderNode Then
                Continue For
            End If

            If Node(eleNodeNo).npnNode Then
                Continue For
            End If
            If Node(eleNodeNo).pnpNode Then
                Continue For
            End If
            If Node(eleNodeNo).OpAmpNode Then
                Continue For
            End If

            '=========================================================
            ' Fill A and b according to value of resistance 
            LaplaceFillAbWithCurrent(curNodeNo, curNodeNo)

        Next

    End Sub


    ''' <summary>
    ''' For a Ccvs with one unknown terminal, that terminal's row enforces V(CNo1) − V(CNo2) =
    ''' gain·(V(CcvsCNo1) − V(CcvsCNo2))/depZLs. For the CNo1 row, the diagonal is 1, the control
    ''' terms are −gain/Z and +gain/Z, and the known V(CNo2) goes to b.
    ''' </summary>
    Private Sub LaplaceFillAandbFromUnderNode()

        Dim row, col As Integer
        Dim node1No As Integer

        For node1No = 0 To NoElement
            If Not ele(node1No).Used Then
                Continue For
            End If


            If ele(node1No).Name = "Ccvs" Then
                If Node(CNo2NoNode(ele(node1No).CNo1)).UnderNode Then
                    row = ele(node1No).CNo1
                    LsA(row, row) = LaplaceV2Ls(1)

                    LaplaceFillAb(row, ele(node1No).CcvsCNo1, -ele(node1No).ValueLs / ele(node1No).depZLs, Node(CNo2NoNode(ele(node1No).CcvsCNo1)).VLs)

                    LaplaceFillAb(row, ele(node1No).CcvsCNo2, ele(node1No).ValueLs / ele(node1No).depZLs, Node(CNo2NoNode(ele(node1No).CcvsCNo2)).VLs)
                    Lsb(row) = Lsb(row) + Node(CNo2NoNode(ele(node1No).CNo2)).VLs


                    ' When the controlling element is L or C, a term built from depValueInI is
                    ' added to b. It is skipped when that value is zero, which in the L case also
                    ' avoids dividing by zero.
                    If ele(node1No).depName = "L" Then
                        If Not (ele(node1No).depValueInI = 0) Then
                            Lsb(row) = Lsb(row) + ele(node1No).ValueLs * LaplaceC2Ls(1 / ele(node1No).depValueInI)
                        End If
                    End If

                    If ele(node1No).depName = "C" Then
                        If Not (ele(node1No).depValueInI = 0) Then

                            Lsb(row) = Lsb(row) - ele(node1No).ValueLs * ele(node1No).depValue * ele(node1No).depValueInI
                        End If
                    End If


                End If


                ' For the CNo2 row, the same constraint is multiplied through by −1: diagonal −1,
                ' identical control terms, and −V(CNo1) in b. The L and C terms flip sign to
                ' match.
                If Node(CNo2NoNode(ele(node1No).CNo2)).UnderNode Then
                    row = ele(node1No).CNo2
                    LsA(row, row) = LaplaceV2Ls(-1)

                    LaplaceFillAb(row, ele(node1No).CcvsCNo1, -ele(node1No).ValueLs / ele(node1No).depZLs, Node(CNo2NoNode(ele(node1No).CcvsCNo1)).VLs)

                    LaplaceFillAb(row, ele(node1No).CcvsCNo2, ele(node1No).ValueLs / ele(node1No).depZLs, Node(CNo2NoNode(ele(node1No).CcvsCNo2)).VLs)
                    Lsb(row) = Lsb(row) - Node(CNo2NoNode(ele(node1No).CNo1)).VLs

                    If ele(node1No).depName = "L" Then
                        If Not (ele(node1No).depValueInI = 0) Then
                            Lsb(row) = Lsb(row) - ele(node1No).ValueLs * LaplaceC2Ls(1 / ele(node1No).depValueInI)
                        End If
                    End If

                    If ele(node1No).depName = "C" Then
                        If Not (ele(node1No).depValueInI = 0) Then
                            Lsb(row) = Lsb(row) + ele(node1No).ValueLs * ele(node1No).depValue * ele(node1No).depValueInI
                        End If
                    End If


                End If

            End If


            ' The Vcvs constraint is V(CNo1) − V(CNo2) = gain·(V(VcvsCNo1) − V(VcvsCNo2)). For
            ' example, with gain 2, known controls 3 and 1, and V(CNo2) = 0, the b entry is +6 − 2
            ' + 0 = 4 with diagonal 1, so V(CNo1) solves to 4.
            If ele(node1No).Name = "Vcvs" Then

                If Node(CNo2NoNode(ele(node1No).CNo1)).UnderNode Then
                    row = ele(node1No).CNo1


                    If FlagPrintS > 1 Then
                        Debug.Print(" row= " & row & " ele(j).VcvsCNo1= " & ele(node1No).VcvsCNo1)
                    End If

                    LsA(row, row) = LaplaceV2Ls(1)

                    LaplaceFillAb(row, ele(node1No).VcvsCNo1, -ele(node1No).ValueLs, Node(CNo2NoNode(ele(node1No).VcvsCNo1)).VLs)

                    LaplaceFillAb(row, ele(node1No).VcvsCNo2, ele(node1No).ValueLs, Node(CNo2NoNode(ele(node1No).VcvsCNo2)).VLs)

                    Lsb(row) = Lsb(row) + Node(CNo2NoNode(ele(node1No).CNo2)).VLs



                End If


                If Node(CNo2NoNode(ele(node1No).CNo2)).UnderNode Then
                    row = ele(node1No).CNo2

                    LsA(row, row) = LaplaceV2Ls(-1)


                    LaplaceFillAb(row, ele(node1No).VcvsCNo1, -ele(node1No).ValueLs, Node(CNo2NoNode(ele(node1No).VcvsCNo1)).VLs)

                    LaplaceFillAb(row, ele(node1No).VcvsCNo2, ele(node1No).ValueLs, Node(CNo2NoNode(ele(node1No).VcvsCNo2)).VLs)


                    Lsb(row) = Lsb(row) - Node(CNo2NoNode(ele(node1No).CNo1)).VLs
                End If

            End If

        Next

    End Sub


    ''' <summary>
    ''' If the voltage at col is still unknown, Avalue becomes a coefficient in column col. If it is
    ''' known, the term moves to the right side as −Avalue·V. For example, −1/2 against a known 4 V
    ''' node adds +2 to b.
    ''' </summary>
    Private Sub LaplaceFillAb(ByVal row As Integer, ByVal col As Integer, ByVal Avalue As NDPolynomial, ByVal NodeVoltage As NDPolynomial)

        If NodeVoltage.EqualEmpty Then
            LsA(row, col) = LsA(row, col) + Avalue
        Else
            Lsb(row) = Lsb(row) - Avalue * NodeVoltage

        End If


    End Sub


    ''' <summary>
    ''' Sums currents leaving the node at col through every used element attached by either
    ''' terminal. Callers pass row equal to col. Passive C, L, R, Z and S elements add 1/ValueLs to
    ''' the diagonal and −1/ValueLs toward the far terminal. A 2 Ω resistor to a known 4 V node
    ''' therefore gives A += 0.5 and b += 2.
    ''' </summary>
    Private Sub LaplaceFillAbWithCurrent(ByVal row As Integer, ByVal col As Integer)

        Dim node1No As Integer

        For node1No = 0 To NoElement
            Debug.Print(" Name==== " & ele(node1No).Name & "   used= " & ele(node1No).Used)
            If Not ele(node1No).Used Then
                Continue For
            End If

            If ele(node1No).CNo1 = col Then
                If ele(node1No).Name = "C" Or ele(node1No).Name = "L" _
                        Or ele(node1No).Name = "R" Or ele(node1No).Name = "Z" Or ele(node1No).Name = "S" Then
                    LsA(row, col) = LsA(row, col) + 1 / ele(node1No).ValueLs
                    LaplaceFillAb(row, ele(node1No).CNo2, -1 / ele(node1No).ValueLs, Node(CNo2NoNode(ele(node1No).CNo2)).VLs)
                End If

                ' An sI current counts as leaving its CNo1 terminal and entering CNo2. It is
                ' therefore subtracted from b at CNo1 and added at CNo2.
                If ele(node1No).Name = "sI" Then
                    Lsb(row) = Lsb(row) - ele(node1No).ValueLs
                End If

                If ele(node1No).Name = "Cccs" Then
                    ' A Cccs uses the same direction as sI. Its current gain·(V(CccsCNo1) −
                    ' V(CccsCNo2))/depZLs leaves CNo1, and each control voltage goes to A or b
                    ' through LaplaceFillAb.
                    LaplaceFillAb(row, ele(node1No).CccsCNo1, ele(node1No).ValueLs / ele(node1No).depZLs, Node(CNo2NoNode(ele(node1No).CccsCNo1)).VLs)
                    LaplaceFillAb(row, ele(node1No).CccsCNo2, -ele(node1No).ValueLs / ele(node1No).depZLs, Node(CNo2NoNode(ele(node1No).CccsCNo2)).VLs)


                End If

                ' A Vccs contributes gain·(V(VccsCNo1) − V(VccsCNo2)) leaving CNo1, with no
                ' impedance divisor.
                If ele(node1No).Name = "Vccs" Then
                    LaplaceFillAb(row, ele(node1No).VccsCNo1, ele(node1No).ValueLs, Node(CNo2NoNode(ele(node1No).VccsCNo1)).VLs)
                    LaplaceFillAb(row, ele(node1No).VccsCNo2, -ele(node1No).ValueLs, Node(CNo2NoNode(ele(node1No).VccsCNo2)).VLs)

                End If

            End If


            ' The CNo2 side mirrors the CNo1 block. Admittance terms keep their signs, while
            ' source and controlled-current terms are reversed because the current enters this
            ' node.
            If ele(node1No).CNo2 = col Then
                If ele(node1No).Name = "C" Or ele(node1No).Name = "L" _
                        Or ele(node1No).Name = "R" Or ele(node1No).Name = "Z" Or ele(node1No).Name = "S" Then
                    LsA(row, col) = LsA(row, col) + 1 / ele(node1No).ValueLs
                    LaplaceFillAb(row, ele(node1No).CNo1, -1 / ele(node1No).ValueLs, Node(CNo2NoNode(ele(node1No).CNo1)).VLs)
                End If

                If ele(node1No).Name = "sI" Then
                    Lsb(row) = Lsb(row) + ele(node1No).ValueLs
                End If

                If ele(node1No).Name = "Cccs" Then
                    LaplaceFillAb(row, ele(node1No).CccsCNo1, -ele(node1No).ValueLs / ele(node1No).depZLs, Node(CNo2NoNode(ele(node1No).CccsCNo1)).VLs)
                    LaplaceFillAb(row, ele(node1No).CccsCNo2, ele(node1No).ValueLs / ele(node1No).depZLs, Node(CNo2NoNode(ele(node1No).CccsCNo2)).VLs)

                End If

                If ele(node1No).Name = "Vccs" Then
                    LaplaceFillAb(row, ele(node1No).VccsCNo1, -ele(node1No).ValueLs, Node(CNo2NoNode(ele(node1No).VccsCNo1)).VLs)
                    LaplaceFillAb(row, ele(node1No).VccsCNo2, ele(node1No).ValueLs, Node(CNo2NoNode(ele(node1No).VccsCNo2)).VLs)

                End If

            End If


        Next

    End Sub

End Class
