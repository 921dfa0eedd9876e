' Builds and solves the complex nodal equations cA·cx = cb for the circuit held in SuDeclare, then
' derives each element's current, voltage drop and power and prints them. comNodeAnalysis sizes
' the shared arrays cA, cb and cx by CalNo, the highest unknown-voltage index. The fill routines
' then add rows in a set order: plain KCL nodes, nodes tied by a controlled voltage source,
' supernodes, then op amps, before comSolve runs. Each fill routine passes coefficients through
' comFillAb, which keeps a term in cA while the neighbouring node voltage is still Empty and moves
' it into cb once that voltage is known. Voltage-source currents are found by KCL from the other
' element currents, and power needs those currents, so comCalculateElementCurrent must run before
' comCalculateElementVoltageDrop.
Imports System.Math
Imports MathNet.Numerics


Partial Public Class Form1
    Inherits Form

    Private Sub comNodeAnalysis()
        Dim i, j As Integer
        ' With CalNo below zero there is no unknown to solve, so no arrays are built and the
        ' printing below uses the node voltages as they already are.
        If SuDeclare.CalNo < 0 Then
            'no node to analyze
        Else
            ' ReDim bounds are inclusive, so CalNo = 3 gives a 4×4 cA and 4-entry cb and cx, one
            ' per unknown index 0..3; ReDim also clears coefficients from an earlier run, which
            ' matters because most fill routines add with +=.
            ReDim cA(SuDeclare.CalNo, SuDeclare.CalNo)
            ReDim cb(SuDeclare.CalNo)
            ReDim cx(SuDeclare.CalNo)

            ' comFillAandbFromNode skips super, under, npn, pnp and op-amp nodes, so the rows for
            ' those nodes are left to the other fill routines.
            comFillAandbFromNode()
            comFillAandbFromUnderNode()
            comFillAandbFromSuperNode()
            comFillAandbFromOpAmp()
            ' comSolve fills cx with one voltage per unknown index; the loop below copies cx(j) to
            ' the node whose CNo is j, and a node whose CNo matches no index keeps the voltage it
            ' already had.
            comSolve(cA, cb, cx)

            'assign voltage to nodes
            For i = 0 To SuDeclare.NoNode
                For j = 0 To SuDeclare.CalNo
                    If SuDeclare.Node(i).CNo = j Then
                        SuDeclare.Node(i).VComplex32 = cx(j)
                        Exit For
                    End If
                Next
            Next
        End If

        Debug.Print("=====  Result for Nodes  ====== ")
        Debug.Print("                 ")
        Debug.Print("No  L  Cno  Voltage  ")
        For i = 0 To SuDeclare.NoNode
            Debug.Print(i & "   " & SuDeclare.Node(i).Label & "   " & SuDeclare.Node(i).CNo & " " & _
        Rec2Polar(" v= ", SuDeclare.Node(i).VComplex32))
        Next


        Debug.Print("=====  Result for Element  ====== complex ")
        ' Currents are computed first because the power in comCalculateElementVoltageDrop is built
        ' from CComplex32.
        comCalculateElementCurrent()
        comCalculateElementVoltageDrop()
        For i = 0 To SuDeclare.NoElement
            Debug.Print(SuDeclare.ele(i).L1 & "  " & SuDeclare.ele(i).L2 & "   " + SuDeclare.ele(i).NameBack + "   " + SuFunction.V2StrAdj(SuDeclare.ele(i).Value) _
              & Rec2Polar(" Current= ", SuDeclare.ele(i).CComplex32) _
              & Rec2Polar(" VoltageDrop= ", SuDeclare.ele(i).VDropComplex32) _
              & Rec2Polar(" Power= ", SuDeclare.ele(i).PowerComplex32) _
              & " Average Power= " & NModify(SuDeclare.ele(i).AveragePower))
        Next
        AllPlot()
    End Sub
    ''' <summary>
    ''' Sets every element's current from the solved node voltages. A current flows from L1 to L2
    ''' through the element; a voltage-type source's current is the one it sends out of L1, found
    ''' by KCL at L1, or at L2 when L1 holds another source whose current is not known yet.
    ''' </summary>
    Private Sub comCalculateElementCurrent()
        Dim i, k, pass As Integer
        ' Known(i) marks elements whose current is settled; only voltage-type sources start as
        ' False, since their current cannot be read from node voltages.
        Dim Known(NoElement) As Boolean
        Dim Sum As Complex32
        For i = 0 To NoElement
            ele(i).CComplex32 = com2Complex(0.0, 0.0)
            Known(i) = True
            Select Case ele(i).Name
                Case "R", "L", "C", "Z"
                    ' The current from L1 to L2 is the drop over the impedance: 5 V at L1, 1 V at
                    ' L2 and Z = 2 give 2 A.
                    ele(i).CComplex32 = (Node(Label2NoNode(ele(i).L1)).VComplex32 - Node(Label2NoNode(ele(i).L2)).VComplex32) / ele(i).ValueComplex32
                Case "acI", "pI", "dcI"
                    ele(i).CComplex32 = ele(i).ValueComplex32
                Case "Cccs"
                    ' The controlled current is Value times the controlling voltage difference
                    ' divided by depZ, the same terms comFillAbWithCurrent writes into the
                    ' equations.
                    ele(i).CComplex32 = (Node(Label2NoNode(ele(i).CccsLabel1)).VComplex32 - Node(Label2NoNode(ele(i).CccsLabel2)).VComplex32) * ele(i).ValueComplex32 / ele(i).depZ
                Case "Vccs"
                    ele(i).CComplex32 = (Node(Label2NoNode(ele(i).VccsLabel1)).VComplex32 - Node(Label2NoNode(ele(i).VccsLabel2)).VComplex32) * ele(i).ValueComplex32
                ' The op amp's current is the sum of the currents flowing from its output node
                ' oLabel into every R, L, C or Z attached there; other element kinds at that node
                ' are not counted.
                Case "OpAmp"
                    For k = 0 To NoElement
                        If ele(k).Name = "R" Or ele(k).Name = "L" Or ele(k).Name = "C" Or ele(k).Name = "Z" Then
                            If ele(i).oLabel = ele(k).L1 Then ele(i).CComplex32 += (Node(Label2NoNode(ele(k).L1)).VComplex32 - Node(Label2NoNode(ele(k).L2)).VComplex32) / ele(k).ValueComplex32
                            If ele(i).oLabel = ele(k).L2 Then ele(i).CComplex32 += (Node(Label2NoNode(ele(k).L2)).VComplex32 - Node(Label2NoNode(ele(k).L1)).VComplex32) / ele(k).ValueComplex32
                        End If
                    Next
                ' These sources stay at zero current until the passes below settle them; a source
                ' that is never settled keeps zero.
                Case "acV", "pV", "dcV", "Vcvs", "Ccvs"
                    Known(i) = False
            End Select
        Next
        ' Each pass settles the sources next to ones already known.
        For pass = 0 To NoElement
            ' Known is updated in place, so a source settled earlier in a pass is already usable
            ' by the sources after it in the same pass.
            For i = 0 To NoElement
                If Known(i) Then Continue For
                ' KCL at L1: the current the source sends out of L1 equals what the other elements
                ' carry away from L1. Example: 3 A leaves L1 through a resistor and 1 A enters
                ' through a current source, so Sum = 2 and the source carries 2 A.
                If comCurrentLeavingNode(i, ele(i).L1, Known, Sum) Then
                    ele(i).CComplex32 = Sum : Known(i) = True
                ElseIf comCurrentLeavingNode(i, ele(i).L2, Known, Sum) Then
                    ele(i).CComplex32 = -Sum : Known(i) = True
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Sums the currents that leave node Label through every element but iEle. Returns False when
    ''' a voltage-type source there has no known current yet.
    ''' </summary>
    Private Function comCurrentLeavingNode(ByVal iEle As Integer, ByVal Label As Integer, ByVal Known() As Boolean, ByRef Sum As Complex32) As Boolean
        ' On a False return, Sum holds only a partial total, which the caller ignores.
        Sum = com2Complex(0.0, 0.0)
        For k As Integer = 0 To NoElement
            If k = iEle Then Continue For
            ' Op amps are tested before the node check because only their output oLabel counts;
            ' their current is what flows from the output into passives, so it enters this node
            ' and is subtracted.
            If ele(k).Name = "OpAmp" Then
                If ele(k).oLabel = Label Then Sum -= ele(k).CComplex32
                Continue For
            End If
            ' Elements that do not touch the node are skipped before the Known test, so an
            ' unsettled source elsewhere does not block this node.
            If ele(k).L1 <> Label And ele(k).L2 <> Label Then Continue For
            If Not Known(k) Then Return False
            ' Element kinds not listed in either case add nothing to the sum.
            Select Case ele(k).Name
                Case "R", "L", "C", "Z", "acI", "pI", "dcI", "Cccs", "Vccs"
                    ' For these kinds CComplex32 flows from L1 to L2, so it leaves the node when
                    ' the node is L1; an element with both ends on the node is counted once, as
                    ' leaving.
                    If ele(k).L1 = Label Then Sum += ele(k).CComplex32 Else Sum -= ele(k).CComplex32
                Case "acV", "pV", "dcV", "Vcvs", "Ccvs"
                    ' A voltage-type source's current enters the node at L1 and leaves it at L2,
                    ' the reverse of the passive convention, so the signs swap.
                    If ele(k).L1 = Label Then Sum -= ele(k).CComplex32 Else Sum += ele(k).CComplex32
            End Select
        Next
        Return True
    End Function

    ''' <summary>
    ''' Writes one KCL row for each unknown index i whose node is an ordinary node, using that index
    ''' as both the row and the column.
    ''' </summary>
    Private Sub comFillAandbFromNode()
        Dim i, iNode As Integer
        For i = 0 To SuDeclare.CalNo
            iNode = CNo2NoNode(i)  'Node(iNode) with cno = i
            If SuDeclare.Node(iNode).SuperNode Then Continue For
            If SuDeclare.Node(iNode).UnderNode Then Continue For
            If SuDeclare.Node(iNode).npnNode Then Continue For
            If SuDeclare.Node(iNode).pnpNode Then Continue For
            If SuDeclare.Node(iNode).OpAmpNode Then Continue For
            comFillAbWithCurrent(i, i)
        Next
    End Sub

    ''' <summary>
    ''' Narrows both parts to Single for Complex32; a value beyond Single range becomes infinite.
    ''' </summary>
    Private Function com2Complex(ByVal r As Double, ByVal i As Double) As Complex32
        Return New Complex32(CSng(r), CSng(i))
    End Function
    ''' <summary>fill the matrix a() and b() by all the element current 
    ''' that go in or come out from Node which cno is col. 
    ''' Both undernode and supernode is not consider here</summary>
    ''' <param name="col">cno of the node under consideration, fix</param>
    Private Sub comFillAbWithCurrent(ByVal row As Integer, ByVal col As Integer)
        Dim i As Integer
        ' Each row states that the currents leaving node col sum to zero. For a supernode this
        ' routine is called once per node with the same row, so the currents of all those nodes
        ' add into one equation.
        For i = 0 To SuDeclare.NoElement
            If SuDeclare.ele(i).CNo1 = col Then 'element current go in node cno
                If SuDeclare.ele(i).Name = "C" Or SuDeclare.ele(i).Name = "L" Or SuDeclare.ele(i).Name = "R" Or SuDeclare.ele(i).Name = "Z" Then
                    ' An impedance from col to its other end contributes (V(col) - V(other))/Z.
                    ' With Z = 2 between unknown nodes 0 and 1, row 0 gets cA(0,0) += 0.5 and
                    ' cA(0,1) += -0.5.
                    cA(row, col) += 1 / SuDeclare.ele(i).ValueComplex32
                    comFillAb(row, SuDeclare.ele(i).CNo2, -1 / SuDeclare.ele(i).ValueComplex32, SuDeclare.Node(CNo2NoNode(SuDeclare.ele(i).CNo2)).VComplex32)
                End If
                ' A current source from CNo1 to CNo2 carries its known value out of CNo1, so the
                ' value goes to the right side with a minus sign; at the CNo2 end below it enters
                ' and is added.
                If SuDeclare.ele(i).Name = "acI" Or SuDeclare.ele(i).Name = "pI" Or SuDeclare.ele(i).Name = "dcI" Then
                    cb(row) -= SuDeclare.ele(i).ValueComplex32
                End If

                ' A Cccs draws Value/depZ times (V(CccsCNo1) - V(CccsCNo2)) out of this node,
                ' split into two coefficients that comFillAb keeps in cA or moves to cb depending
                ' on whether each control voltage is known.
                If SuDeclare.ele(i).Name = "Cccs" Then
                    comFillAb(row, SuDeclare.ele(i).CccsCNo1, SuDeclare.ele(i).ValueComplex32 / SuDeclare.ele(i).depZ, SuDeclare.Node(CNo2NoNode(SuDeclare.ele(i).CccsCNo1)).VComplex32)
                    comFillAb(row, SuDeclare.ele(i).CccsCNo2, -SuDeclare.ele(i).ValueComplex32 / SuDeclare.ele(i).depZ, SuDeclare.Node(CNo2NoNode(SuDeclare.ele(i).CccsCNo2)).VComplex32)
                    'i.e. p_current = abs(j(CNo1-Cno2)) - j(Cno2-Cno1)= j(CNo1-Cno2) - j(Cno2-Cno1)
                End If
                ' A Vccs follows the same pattern without depZ: its current is Value times the
                ' control voltage difference.
                If SuDeclare.ele(i).Name = "Vccs" Then
                    comFillAb(row, SuDeclare.ele(i).VccsCNo1, SuDeclare.ele(i).ValueComplex32, SuDeclare.Node(CNo2NoNode(SuDeclare.ele(i).VccsCNo1)).VComplex32)
                    comFillAb(row, SuDeclare.ele(i).VccsCNo2, -SuDeclare.ele(i).ValueComplex32, SuDeclare.Node(CNo2NoNode(SuDeclare.ele(i).VccsCNo2)).VComplex32)
                    'p_current = abs(j(CNo1-Cno2)) - j(Cno2-Cno1)= j(CNo1-Cno2) - j(Cno2-Cno1)
                End If
            End If
            ' When the node is the CNo2 end, the element's current enters it, so every term below
            ' has the opposite sign to the block above.
            If SuDeclare.ele(i).CNo2 = col Then 'element current go in node con
                If SuDeclare.ele(i).Name = "C" Or SuDeclare.ele(i).Name = "L" Or SuDeclare.ele(i).Name = "R" Or SuDeclare.ele(i).Name = "Z" Then
                    cA(row, col) += 1 / SuDeclare.ele(i).ValueComplex32
                    comFillAb(row, SuDeclare.ele(i).CNo1, -1 / SuDeclare.ele(i).ValueComplex32, SuDeclare.Node(CNo2NoNode(SuDeclare.ele(i).CNo1)).VComplex32)
                End If
                If SuDeclare.ele(i).Name = "acI" Or SuDeclare.ele(i).Name = "pI" Or SuDeclare.ele(i).Name = "dcI" Then
                    cb(row) += SuDeclare.ele(i).ValueComplex32
                End If

                If SuDeclare.ele(i).Name = "Cccs" Then
                    comFillAb(row, SuDeclare.ele(i).CccsCNo1, -SuDeclare.ele(i).ValueComplex32 / SuDeclare.ele(i).depZ, SuDeclare.Node(CNo2NoNode(SuDeclare.ele(i).CccsCNo1)).VComplex32)
                    comFillAb(row, SuDeclare.ele(i).CccsCNo2, SuDeclare.ele(i).ValueComplex32 / SuDeclare.ele(i).depZ, SuDeclare.Node(CNo2NoNode(SuDeclare.ele(i).CccsCNo2)).VComplex32)
                    'i.e. p_current = - j(CNo1-Cno2)) + j(Cno2-Cno1)= - j(CNo1-Cno2) + j(Cno2-Cno1)
                End If
                If SuDeclare.ele(i).Name = "Vccs" Then
                    comFillAb(row, SuDeclare.ele(i).VccsCNo1, -SuDeclare.ele(i).ValueComplex32, SuDeclare.Node(CNo2NoNode(SuDeclare.ele(i).VccsCNo1)).VComplex32)
                    comFillAb(row, SuDeclare.ele(i).VccsCNo2, SuDeclare.ele(i).ValueComplex32, SuDeclare.Node(CNo2NoNode(SuDeclare.ele(i).VccsCNo2)).VComplex32)
                End If
            End If
        Next
    End Sub
    Private Sub comFillAb(ByVal row As Integer, ByVal col As Integer, ByVal Avalue As Complex32, ByVal NodeVoltage As Complex32)
        ' The Empty marker (EmptySingle in both parts) marks an unknown node, so the coefficient
        ' stays in A. A known voltage is moved to the right side instead: Avalue -0.25 with a
        ' known 10 V gives cb(row) += 2.5.
        If NodeVoltage = Empty Then
            cA(row, col) += Avalue
            Exit Sub
        End If
        cb(row) -= Avalue * NodeVoltage
    End Sub

    ''' <summary>
    ''' Works from the solved node voltages and the currents set by comCalculateElementCurrent;
    ''' element kinds not listed, such as controlled sources and op amps, get no drop or power here.
    ''' </summary>
    Private Sub comCalculateElementVoltageDrop()
        Dim i As Integer
        For i = 0 To SuDeclare.NoElement
            Select Case SuDeclare.ele(i).Name
                Case "R", "L", "C", "Z", "dcI", "acI", "pI"
                    SuDeclare.ele(i).VDropComplex32 = SuDeclare.Node(Label2NoNode(SuDeclare.ele(i).L1)).VComplex32 - SuDeclare.Node(Label2NoNode(SuDeclare.ele(i).L2)).VComplex32
                    ' S = V·conj(I)/2 for peak phasors; RMS mode and a dc pass (whose values are
                    ' not peak phasors) undo the halving. V = 10 and I = 2 in phase give 10 with
                    ' peak values and 20 in RMS mode.
                    SuDeclare.ele(i).PowerComplex32 = SuDeclare.ele(i).VDropComplex32 * SuDeclare.ele(i).CComplex32.Conjugate / 2
                    If SuDeclare.simulate.RMS Or SourceName = "dcV" Or SourceName = "dcI" Then SuDeclare.ele(i).PowerComplex32 *= 2
                    SuDeclare.ele(i).AveragePower = SuDeclare.ele(i).PowerComplex32.Real
                Case "acV", "dcV", "pV"
                    ' A voltage source's drop is its set value rather than the difference of its
                    ' node voltages.
                    SuDeclare.ele(i).VDropComplex32 = SuDeclare.ele(i).ValueComplex32

                    ' Its current leaves at L1, opposite to the passive convention, so the
                    ' negation keeps PowerComplex32 as power taken in: a 10 V peak source sending
                    ' 2 A in phase gives -10, meaning it delivers 10.
                    SuDeclare.ele(i).PowerComplex32 = -SuDeclare.ele(i).VDropComplex32 * SuDeclare.ele(i).CComplex32.Conjugate / 2
                    If SuDeclare.simulate.RMS Or SourceName = "dcV" Or SourceName = "dcI" Then SuDeclare.ele(i).PowerComplex32 *= 2
                    SuDeclare.ele(i).AveragePower = SuDeclare.ele(i).PowerComplex32.Real
            End Select
        Next
    End Sub


    ''' <summary>
    ''' Equals the real part of V·conj(I)/2: V = 10∠0 and I = 2∠60° give 10·2·cos(-60°)/2 = 5.
    ''' </summary>
    Private Function comAveragePower(ByVal V As Complex32, ByVal I As Complex32) As Double
        Return V.Magnitude * I.Magnitude * Cos(V.Phase - I.Phase) / 2
    End Function


    ''' <summary>
    ''' Writes the row of a node fixed by a controlled voltage source; the node's own voltage is the
    ''' unknown, and the voltage at the source's other end is added straight into cb as a known
    ''' value.
    ''' </summary>
    Private Sub comFillAandbFromUnderNode()
        Dim j, i As Integer : Dim flag As Boolean
        For j = 0 To SuDeclare.NoElement
            If SuDeclare.ele(j).Name = "Ccvs" Then
                flag = SuDeclare.Node(CNo2NoNode(SuDeclare.ele(j).CNo1)).UnderNode
                If flag Then
                    i = SuDeclare.ele(j).CNo1
                    ' This row gets V(CNo1) - Value*(V(CcvsCNo1) - V(CcvsCNo2))/depZ on the left
                    ' side, and the other end's known voltage on the right.
                    cA(i, i) = 1
                    comFillAb(i, SuDeclare.ele(j).CcvsCNo1, -SuDeclare.ele(j).ValueComplex32 / SuDeclare.ele(j).depZ, SuDeclare.Node(CNo2NoNode(SuDeclare.ele(j).CcvsCNo1)).VComplex32)
                    comFillAb(i, SuDeclare.ele(j).CcvsCNo2, SuDeclare.ele(j).ValueComplex32 / SuDeclare.ele(j).depZ, SuDeclare.Node(CNo2NoNode(SuDeclare.ele(j).CcvsCNo2)).VComplex32)
                    cb(i) += SuDeclare.Node(CNo2NoNode(SuDeclare.ele(j).CNo2)).VComplex32
                End If
                flag = SuDeclare.Node(CNo2NoNode(SuDeclare.ele(j).CNo2)).UnderNode
                If flag Then
                    i = SuDeclare.ele(j).CNo2
                    ' At the CNo2 end the same constraint is written with every sign negated:
                    ' -V(CNo2) - Value·(Vc1 - Vc2)/depZ = -V(CNo1).
                    cA(i, i) = -1
                    comFillAb(i, SuDeclare.ele(j).CcvsCNo1, -SuDeclare.ele(j).ValueComplex32 / SuDeclare.ele(j).depZ, SuDeclare.Node(CNo2NoNode(SuDeclare.ele(j).CcvsCNo1)).VComplex32)
                    comFillAb(i, SuDeclare.ele(j).CcvsCNo2, SuDeclare.ele(j).ValueComplex32 / SuDeclare.ele(j).depZ, SuDeclare.Node(CNo2NoNode(SuDeclare.ele(j).CcvsCNo2)).VComplex32)
                    cb(i) -= SuDeclare.Node(CNo2NoNode(SuDeclare.ele(j).CNo1)).VComplex32
                End If
            End If
            If SuDeclare.ele(j).Name = "Vcvs" Then
                flag = SuDeclare.Node(CNo2NoNode(SuDeclare.ele(j).CNo1)).UnderNode
                If flag Then
                    Debug.Print(" asjflj lsjfl ele(j).ValueComplex32= " + SuDeclare.ele(j).ValueComplex32.ToString)
                    i = SuDeclare.ele(j).CNo1
                    Debug.Print(" row= " & i & " ele(j).VcvsCNo1= " & SuDeclare.ele(j).VcvsCNo1)
                    ' Vcvs rows follow the Ccvs pattern with gain Value and no depZ. Example: gain
                    ' 2, known control nodes at 5 V and 2 V, other end at 1 V: comFillAb moves 10
                    ' and -4 into cb, which then becomes 6 + 1 = 7, so the row gives V(CNo1) = 7.
                    cA(i, i) = 1
                    comFillAb(i, SuDeclare.ele(j).VcvsCNo1, -SuDeclare.ele(j).ValueComplex32, SuDeclare.Node(CNo2NoNode(SuDeclare.ele(j).VcvsCNo1)).VComplex32)
                    comFillAb(i, SuDeclare.ele(j).VcvsCNo2, SuDeclare.ele(j).ValueComplex32, SuDeclare.Node(CNo2NoNode(SuDeclare.ele(j).VcvsCNo2)).VComplex32)
                    cb(i) += SuDeclare.Node(CNo2NoNode(SuDeclare.ele(j).CNo2)).VComplex32
                End If
                flag = SuDeclare.Node(CNo2NoNode(SuDeclare.ele(j).CNo2)).UnderNode
                If flag Then
                    i = SuDeclare.ele(j).CNo2 : cA(i, i) = -1
                    comFillAb(i, SuDeclare.ele(j).VcvsCNo1, -SuDeclare.ele(j).ValueComplex32, SuDeclare.Node(CNo2NoNode(SuDeclare.ele(j).VcvsCNo1)).VComplex32)
                    comFillAb(i, SuDeclare.ele(j).VcvsCNo2, SuDeclare.ele(j).ValueComplex32, SuDeclare.Node(CNo2NoNode(SuDeclare.ele(j).VcvsCNo2)).VComplex32)
                    cb(i) -= SuDeclare.Node(CNo2NoNode(SuDeclare.ele(j).CNo1)).VComplex32
                End If
            End If
        Next
    End Sub


    ''' <summary>
    ''' Each voltage-type element flagged SuperNode adds its end nodes' KCL currents into a shared
    ''' SuperRow and writes its voltage constraint in row end2; BeginFlag starts False on every
    ''' call, so the first such element opens a new group.
    ''' </summary>
    Private Sub comFillAandbFromSuperNode()
        Dim i, end2, col As Integer
        Dim BeginFlag As Boolean = False
        For i = 0 To SuDeclare.NoElement
            If Not SuDeclare.ele(i).SuperNode Then Continue For
            Debug.Print("NoElement= " & SuDeclare.NoElement)
            If SuDeclare.ele(i).Name = "acV" Or SuDeclare.ele(i).Name = "Vcvs" Or SuDeclare.ele(i).Name = "Ccvs" Or SuDeclare.ele(i).Name = "pV" Or SuDeclare.ele(i).Name = "dcV" Then
                ' True means both ends are new to a group, so both nodes' currents go into
                ' SuperRow (its CNo1) and row CNo2 takes the constraint; False means one end is
                ' already in a group, so only the other end col is added and its row holds the
                ' constraint.
                If comFillAandbFromSuperNodeDetect(i, BeginFlag, col) Then
                    comFillAbWithCurrent(SuDeclare.ele(i).SuperRow, SuDeclare.ele(i).CNo1)
                    comFillAbWithCurrent(SuDeclare.ele(i).SuperRow, SuDeclare.ele(i).CNo2)
                    end2 = SuDeclare.ele(i).CNo2
                Else
                    comFillAbWithCurrent(SuDeclare.ele(i).SuperRow, col)
                    end2 = col
                End If
                Select Case SuDeclare.ele(i).Name
                    Case "acV", "pV", "dcV"
                        ' Constraint V(CNo1) - V(CNo2) = Value, written with = so earlier entries
                        ' at those two columns of row end2 are replaced.
                        cA(end2, SuDeclare.ele(i).CNo1) = 1 : cA(end2, SuDeclare.ele(i).CNo2) = -1
                        cb(end2) = SuDeclare.ele(i).ValueComplex32
                    Case "Vcvs"
                        cA(end2, SuDeclare.ele(i).CNo1) = 1 : cA(end2, SuDeclare.ele(i).CNo2) = -1
                        ' Constraint V(CNo1) - V(CNo2) - Value·(V(VcvsCNo1) - V(VcvsCNo2)) = 0; cb
                        ' is reset before comFillAb, which may then add known control voltages to
                        ' it.
                        cb(end2) = 0
                        comFillAb(end2, SuDeclare.ele(i).VcvsCNo1, -SuDeclare.ele(i).ValueComplex32, SuDeclare.Node(CNo2NoNode(SuDeclare.ele(i).VcvsCNo1)).VComplex32)
                        comFillAb(end2, SuDeclare.ele(i).VcvsCNo2, SuDeclare.ele(i).ValueComplex32, SuDeclare.Node(CNo2NoNode(SuDeclare.ele(i).VcvsCNo2)).VComplex32)
                    Case "Ccvs"
                        cA(end2, SuDeclare.ele(i).CNo1) = 1 : cA(end2, SuDeclare.ele(i).CNo2) = -1
                        cb(end2) = 0
                        ' Same as Vcvs, with gain Value/depZ.
                        comFillAb(end2, SuDeclare.ele(i).CcvsCNo1, -SuDeclare.ele(i).ValueComplex32 / SuDeclare.ele(i).depZ, SuDeclare.Node(CNo2NoNode(SuDeclare.ele(i).CcvsCNo1)).VComplex32)
                        comFillAb(end2, SuDeclare.ele(i).CcvsCNo2, SuDeclare.ele(i).ValueComplex32 / SuDeclare.ele(i).depZ, SuDeclare.Node(CNo2NoNode(SuDeclare.ele(i).CcvsCNo2)).VComplex32)
                End Select
            End If
        Next
    End Sub


    ''' <summary>
    ''' Chooses the supernode row for element iEle and returns whether it starts a new group.
    ''' </summary>
    Private Function comFillAandbFromSuperNodeDetect(ByVal iEle As Integer, ByRef BeginFlag As Boolean, ByRef col As Integer) As Boolean
        'look throught all super ele before, if one as share node as current element            
        'return false, should treat as normal supernode
        If Not BeginFlag Then
            ' The first supernode source in a call always starts a group at row CNo1.
            BeginFlag = True
            SuDeclare.ele(iEle).SuperRow = SuDeclare.ele(iEle).CNo1
            Return True
        End If
        'if there is at least one supeer ele and ele(iEle).CNo1 is the same as Cno1 or cno2 of that super ele
        'Ex super ele a on 1-> 0 at row 1
        'supe ele 'b on 1->2 :Col col= 2
        'super ele c on 1 ->3 Col= 3, super ele row is also 1 because it share node with super ele a
        Dim i As Integer
        ' Earlier elements are checked in order and the first match wins; a shared CNo1 is tested
        ' before a shared CNo2.
        For i = 0 To iEle - 1
            If SuDeclare.ele(i).SuperNode Then
                If SuDeclare.ele(i).CNo1 = SuDeclare.ele(iEle).CNo1 Or SuDeclare.ele(i).CNo2 = SuDeclare.ele(iEle).CNo1 Then
                    SuDeclare.ele(iEle).SuperRow = SuDeclare.ele(i).SuperRow
                    ' col is the end that is not shared; the caller adds its currents to the
                    ' shared row and writes the constraint in its row.
                    col = SuDeclare.ele(iEle).CNo2
                    Return False
                End If
                If SuDeclare.ele(i).CNo1 = SuDeclare.ele(iEle).CNo2 Or SuDeclare.ele(i).CNo2 = SuDeclare.ele(iEle).CNo2 Then
                    SuDeclare.ele(iEle).SuperRow = SuDeclare.ele(i).SuperRow
                    col = SuDeclare.ele(iEle).CNo1
                    Return False
                End If
            End If
        Next

        'no super ele has share node 
        'it may still has super ele but not share node with current one
        ' so regard current one is normal super node
        SuDeclare.ele(iEle).SuperRow = SuDeclare.ele(iEle).CNo1
        Return True
    End Function

End Class
