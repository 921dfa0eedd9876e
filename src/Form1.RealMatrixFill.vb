' Builds the real-valued linear system A·x = b for DC node voltages, and derives the currents of
' voltage-type sources from node voltages. A node Voltage of -1 marks an unknown. RealFillAb is
' the shared step that either adds a coefficient to A or, for a known voltage, moves the term into
' b. The fill routines for plain nodes, controlled-source (UnderNode) rows and npn transistors all
' go through it. Rows and columns are indexed by a node's CNo, so the label/CNo/Node-index lookups
' run at nearly every step, and transistor rows recurse through RealFillAbFromBE to follow base
' connections into other transistors.
Imports MathNet
Imports MathNet.Numerics
Imports MathNet.Numerics.LinearAlgebra
Imports MathNet.Numerics.LinearAlgebra.Double

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Adds to ele(i).Current, without resetting it first, the current of every other unblocked
    ''' element that meets source i's L1 node. For a resistor whose L1 is this node, the term is (V
    ''' at its L1 − V at its L2)/R; for example, 5 V and 2 V across 1000 Ω adds 0.003 A. Current
    ''' sources add their Value or Current.
    ''' </summary>
    Private Sub RealCalculateElementCurrentVSource1(ByVal i As Integer)
        Dim nodei1 As Integer, nodei2 As Integer
        Dim nodeL1 As Integer
        Dim j As Integer
        Dim name As String
        nodeL1 = ele(i).L1
        Debug.Print("**** current Label111111= " & ele(i).L1)
        For j = 0 To NoElement
            ' A blocked source stands aside, so its current is no part of the sum.
            If (i <> j) And Not ele(j).Block Then

                If nodeL1 = ele(j).L1 Then
                    name = ele(j).Name
                    If name = "R" Then
                        nodei1 = Label2NoNode(ele(j).L1)
                        nodei2 = Label2NoNode(ele(j).L2)
                        ele(i).Current = ele(i).Current + (Node(nodei1).Voltage - Node(nodei2).Voltage) / ele(j).Value
                    ElseIf name = "dcI" Then
                        ele(i).Current = ele(i).Current + ele(j).Value
                    ElseIf name = "Cccs" Then
                        ele(i).Current = ele(i).Current + ele(j).Current
                    ElseIf name = "Vccs" Then
                        ele(i).Current = ele(i).Current + ele(j).Current
                    ElseIf name = "Ccvs" OrElse name = "Vcvs" OrElse name = "dcV" Then
                        ' A neighbouring voltage-type source still at zero current has not been
                        ' worked out, so the sum cannot be finished. Current is left at 0, which
                        ' is the state RealCalculateElementCurrentModifyForVSource looks for.
                        If ele(j).Current = 0 Then
                            ele(i).Current = 0
                            Exit Sub
                        End If
                        ele(i).Current = ele(i).Current - ele(j).Current
                    End If
                End If

                ' Same cases as above with every sign reversed, because here the element is
                ' attached by its L2 end.
                If nodeL1 = ele(j).L2 Then
                    name = ele(j).Name
                    If name = "R" Then
                        nodei1 = Label2NoNode(ele(j).L1)
                        nodei2 = Label2NoNode(ele(j).L2)
                        ele(i).Current = ele(i).Current + (Node(nodei2).Voltage - Node(nodei1).Voltage) / ele(j).Value
                    ElseIf name = "dcI" Then
                        ele(i).Current = ele(i).Current - ele(j).Value
                    ElseIf name = "Cccs" Then
                        ele(i).Current = ele(i).Current - ele(j).Current
                    ElseIf name = "Vccs" Then
                        ele(i).Current = ele(i).Current - ele(j).Current
                    ElseIf name = "Ccvs" OrElse name = "Vcvs" OrElse name = "dcV" Then
                        If ele(j).Current = 0 Then
                            ele(i).Current = 0
                            Exit Sub
                        End If
                        ele(i).Current = ele(i).Current + ele(j).Current
                    End If

                End If

            End If

        Next
        ' An op-amp's output current comes from ground, so it leaves the ground node.
        If nodeL1 = 0 Then
            ' This loop checks neither Block nor i <> j, so every OpAmp element's Current is
            ' added.
            For j = 0 To NoElement
                If ele(j).Name = "OpAmp" Then ele(i).Current = ele(i).Current + ele(j).Current
            Next
        End If
    End Sub
    ''' <summary>
    ''' Fills zero currents of dcV, Ccvs and Vcvs elements from another voltage-type element that
    ''' shares a node and already has a current. Sharing the same L1 or the same L2 gives the
    ''' negated current; a head-to-tail link (L1 to L2 or L2 to L1) copies it. For example, a
    ''' neighbour at 0.02 A on the same L1 gives −0.02 A.
    ''' </summary>
    Private Sub RealCalculateElementCurrentModifyForVSource()
        Dim i As Integer, j As Integer
        Dim flag As Boolean, cnt As Integer
        ' loop until all done, prevent divide by zero
        cnt = 0
        Do
            flag = False
            cnt = cnt + 1
            ' Caps the work at ten passes, so sources with no resolved neighbour end with Current
            ' still 0 instead of looping forever.
            If cnt > 10 Then Exit Do
            For i = 0 To NoElement
                If ele(i).Name = "dcV" Or ele(i).Name = "Ccvs" Or ele(i).Name = "Vcvs" Then
                    If ele(i).Current = 0 Then
                        For j = 0 To NoElement
                            If ele(j).Name = "dcV" Or ele(j).Name = "Ccvs" Or ele(j).Name = "Vcvs" Then
                                If i <> j And ele(j).Current <> 0 Then
                                    If ele(i).L1 = ele(j).L1 Or ele(i).L2 = ele(j).L2 Then
                                        ele(i).Current = -ele(j).Current
                                        Exit For
                                    End If
                                    If ele(i).L1 = ele(j).L2 Or ele(i).L2 = ele(j).L1 Then
                                        ele(i).Current = ele(j).Current
                                        Exit For
                                    End If

                                End If
                            End If
                        Next
                        ' A For loop that runs to its end leaves j at NoElement + 1, while Exit
                        ' For leaves j in range. So this is true only when no neighbour was found,
                        ' and any one such source requests another pass.
                        If j > NoElement Then flag = True
                    End If
                End If
            Next
            If flag Then Continue Do
            Exit Do
        Loop
    End Sub
    ''' <summary>
    ''' Scans the nodes in index order and returns the CNo, the matrix row/column index, of the
    ''' first node carrying this label.
    ''' </summary>
    Private Function Label2CNo(ByVal Label As Integer) As Integer
        Dim i As Integer
        For i = 0 To NoNode
            If Node(i).Label = Label Then Exit For
        Next
        Label2CNo = Node(i).CNo
    End Function
    ''' <summary>
    ''' Returns the Node index of the first node with this label. When nothing matches, the result
    ''' is NoNode + 1.
    ''' </summary>
    Private Function Label2NoNode(ByVal Label As Integer) As Integer
        Dim i As Integer
        For i = 0 To NoNode
            If Node(i).Label = Label Then Exit For
        Next
        Label2NoNode = i
    End Function
    ''' <summary>
    ''' Inverse lookup: returns the Node index of the first node with this CNo, or NoNode + 1 when
    ''' none matches. The fill routines use it to read a node's Voltage and flags from a matrix
    ''' index.
    ''' </summary>
    Private Function CNo2NoNode(ByVal CNo As Integer) As Integer
        Dim i As Integer
        For i = 0 To NoNode
            If Node(i).CNo = CNo Then Exit For
        Next
        CNo2NoNode = i
    End Function
    ''' <summary>
    ''' A NodeVoltage of -1 means the column's voltage is unknown, so the coefficient is added to A.
    ''' A known voltage turns the term into a constant moved to the right-hand side. For example,
    ''' Avalue 0.001 with 5 V lowers b(row) by 0.005.
    ''' </summary>
    Private Sub RealFillAb(ByVal row As Integer, ByVal col As Integer, ByVal Avalue As Double, ByVal NodeVoltage As Double)
        If NodeVoltage = -1 Then
            A(row, col) = A(row, col) + Avalue
        Else
            b(row) = b(row) - Avalue * NodeVoltage
        End If
    End Sub
    ''' <summary>
    ''' Walks every matrix row 0..CalNo. Rows of nodes flagged SuperNode, UnderNode, npnNode,
    ''' pnpNode or OpAmpNode are skipped here, because other routines write them. Every remaining
    ''' row is passed to RealFillAbWithCurrent with the CNo as both arguments.
    ''' </summary>
    Private Sub RealFillAandbFromNode()
        Dim i As Integer, cno As Integer
        For i = 0 To CalNo
            cno = CNo2NoNode(i)
            If Node(cno).SuperNode = True Then
            ElseIf Node(cno).UnderNode = True Then
            ElseIf Node(cno).npnNode = True Then
            ElseIf Node(cno).pnpNode = True Then
            ElseIf Node(cno).OpAmpNode = True Then
            Else
                RealFillAbWithCurrent(i, i)
            End If

        Next

    End Sub
    ''' <summary>
    ''' Writes the rows of controlled voltage sources whose terminal node is flagged UnderNode, so
    ''' that the source's output voltage follows its control.
    ''' </summary>
    Private Sub RealFillAandbFromUnderNode()
        Dim i As Integer, cno As Integer
        For i = 0 To NoElement
            If ele(i).Name = "Ccvs" Then
                If Node(CNo2NoNode(ele(i).CNo1)).UnderNode Then
                    cno = ele(i).CNo1
                    ' The row is assigned, not added to. It reads V1 = V2 + Value * (Vc1 - Vc2) /
                    ' dcCcvsR, taking the controlling current as the voltage across dcCcvsR. For
                    ' example, Value 100, dcCcvsR 1000, a 2 V difference and V2 = 0 give 0.2 V.
                    A(cno, cno) = 1
                    RealFillAb(cno, ele(i).dcCcvsCNo1, -ele(i).Value / ele(i).dcCcvsR, Node(CNo2NoNode(ele(i).dcCcvsCNo1)).Voltage)
                    RealFillAb(cno, ele(i).dcCcvsCNo2, ele(i).Value / ele(i).dcCcvsR, Node(CNo2NoNode(ele(i).dcCcvsCNo2)).Voltage)
                    b(cno) = b(cno) + Node(CNo2NoNode(ele(i).CNo2)).Voltage
                End If
                If Node(CNo2NoNode(ele(i).CNo2)).UnderNode Then
                    cno = ele(i).CNo2
                    ' The CNo2 row is the same relation solved for V2, namely −V2 − k·Vc1 + k·Vc2
                    ' = −V1, giving V2 = V1 − Value·(Vc1 − Vc2)/dcCcvsR.
                    A(cno, cno) = -1
                    RealFillAb(cno, ele(i).dcCcvsCNo1, -ele(i).Value / ele(i).dcCcvsR, Node(CNo2NoNode(ele(i).dcCcvsCNo1)).Voltage)
                    RealFillAb(cno, ele(i).dcCcvsCNo2, ele(i).Value / ele(i).dcCcvsR, Node(CNo2NoNode(ele(i).dcCcvsCNo2)).Voltage)
                    b(cno) = b(cno) - Node(CNo2NoNode(ele(i).CNo1)).Voltage
                End If
            End If
            ' A Vcvs uses the control voltage difference directly, with no resistor. For example,
            ' Value 10 and Vc1 − Vc2 = 0.5 give V1 = V2 + 5.
            If ele(i).Name = "Vcvs" Then
                If Node(CNo2NoNode(ele(i).CNo1)).UnderNode Then
                    cno = ele(i).CNo1
                    A(cno, cno) = 1
                    RealFillAb(cno, ele(i).dcVcvsCNo1, -ele(i).Value, Node(CNo2NoNode(ele(i).dcVcvsCNo1)).Voltage)
                    RealFillAb(cno, ele(i).dcVcvsCNo2, ele(i).Value, Node(CNo2NoNode(ele(i).dcVcvsCNo2)).Voltage)
                    b(cno) = b(cno) + Node(CNo2NoNode(ele(i).CNo2)).Voltage
                End If
                If Node(CNo2NoNode(ele(i).CNo2)).UnderNode Then
                    cno = ele(i).CNo2
                    A(cno, cno) = -1
                    RealFillAb(cno, ele(i).dcVcvsCNo1, -ele(i).Value, Node(CNo2NoNode(ele(i).dcVcvsCNo1)).Voltage)
                    RealFillAb(cno, ele(i).dcVcvsCNo2, ele(i).Value, Node(CNo2NoNode(ele(i).dcVcvsCNo2)).Voltage)
                    b(cno) = b(cno) - Node(CNo2NoNode(ele(i).CNo1)).Voltage
                End If
            End If

        Next
    End Sub
    ''' <summary>
    ''' Adds to the ByRef counters, without resetting them, the number of resistor ends that land on
    ''' transistor i's collector, base and emitter labels. A resistor with both ends on one label
    ''' counts twice. Any element that is not "npn" is read through its pnp labels.
    ''' </summary>
    Private Sub CheckR2Transistor(ByVal i As Integer, ByRef NoC2R As Integer, ByRef NoB2R As Integer, ByRef NoE2R As Integer)
        Dim j As Integer

        If ele(i).Name = "npn" Then
            For j = 0 To NoElement
                If i <> j And ele(j).Name = "R" Then
                    If ele(j).L1 = ele(i).npnCLabel Then NoC2R = NoC2R + 1
                    If ele(j).L2 = ele(i).npnCLabel Then NoC2R = NoC2R + 1
                    If ele(j).L1 = ele(i).npnBLabel Then NoB2R = NoB2R + 1
                    If ele(j).L2 = ele(i).npnBLabel Then NoB2R = NoB2R + 1
                    If ele(j).L1 = ele(i).npnELabel Then NoE2R = NoE2R + 1
                    If ele(j).L2 = ele(i).npnELabel Then NoE2R = NoE2R + 1
                End If
            Next

        Else
            For j = 0 To NoElement
                If i <> j And ele(j).Name = "R" Then
                    If ele(j).L1 = ele(i).pnpCLabel Then NoC2R = NoC2R + 1
                    If ele(j).L2 = ele(i).pnpCLabel Then NoC2R = NoC2R + 1
                    If ele(j).L1 = ele(i).pnpBLabel Then NoB2R = NoB2R + 1
                    If ele(j).L2 = ele(i).pnpBLabel Then NoB2R = NoB2R + 1
                    If ele(j).L1 = ele(i).pnpELabel Then NoE2R = NoE2R + 1
                    If ele(j).L2 = ele(i).pnpELabel Then NoE2R = NoE2R + 1
                End If
            Next
        End If


    End Sub
    ''' <summary>
    ''' Adds to row Row the current leaving terminal BE of transistor j, scaled by MBeta. Each
    ''' resistor at that label contributes MBeta·(V here − V other end)/R, and each dcI contributes
    ''' ±MBeta·Value to b. For the base, the routine recurses into other transistors whose collector
    ''' or emitter sits on the same label, multiplying MBeta along the chain.
    ''' </summary>
    Private Sub RealFillAbFromBE(ByVal Row As Integer, ByVal j As Integer, ByVal BE As String, ByVal MBeta As Double)
        ' Fill A and b from B or E
        Dim label As Integer, nodei1 As Integer, nodei2 As Integer
        Dim i As Integer, nc2Rcnt As Integer, nE2Rcnt As Integer, nB2Rcnt As Integer

        If ele(j).Name = "npn" Then
            If BE = "B" Then label = ele(j).npnBLabel
            If BE = "E" Then label = ele(j).npnELabel
        End If
        If ele(j).Name = "pnp" Then
            If BE = "B" Then label = ele(j).pnpBLabel
            If BE = "E" Then label = ele(j).pnpELabel
        End If
        For i = 0 To NoElement
            If i <> j And label = ele(i).L1 Then
                If ele(i).Name = "R" Then
                    nodei1 = Label2CNo(ele(i).L1)
                    nodei2 = Label2CNo(ele(i).L2)
                    RealFillAb(Row, nodei1, +MBeta / ele(i).Value, Node(CNo2NoNode(nodei1)).Voltage)
                    RealFillAb(Row, nodei2, -MBeta / ele(i).Value, Node(CNo2NoNode(nodei2)).Voltage)
                End If
                If ele(i).Name = "dcI" Then
                    b(Row) = b(Row) - MBeta * ele(i).Value
                End If
            End If

            If i <> j And label = ele(i).L2 Then
                If ele(i).Name = "R" Then
                    nodei1 = Label2CNo(ele(i).L1)
                    nodei2 = Label2CNo(ele(i).L2)
                    RealFillAb(Row, nodei2, +MBeta / ele(i).Value, Node(CNo2NoNode(nodei2)).Voltage)
                    RealFillAb(Row, nodei1, -MBeta / ele(i).Value, Node(CNo2NoNode(nodei1)).Voltage)
                End If
                If ele(i).Name = "dcI" Then
                    b(Row) = b(Row) + MBeta * ele(i).Value
                End If
            End If
        Next

        ' Emitter currents stop at the resistors and sources above; only a base label is followed
        ' into other transistors.
        If BE = "E" Then Exit Sub
        For i = 0 To NoElement
            If i <> j And (ele(i).Name = "npn" Or ele(i).Name = "pnp") Then
                nc2Rcnt = 0 : nB2Rcnt = 0 : nE2Rcnt = 0
                CheckR2Transistor(i, nc2Rcnt, nB2Rcnt, nE2Rcnt)
                ' Another transistor's collector on this base label supplies current beta·Ib. When
                ' its base has no resistors but its emitter has, Ic is taken as beta/(beta+1)·Ie.
                ' The npn field names are used for both transistor types here.
                If label = ele(i).npnCLabel Then
                    If nB2Rcnt > 0 Then
                        RealFillAbFromBE(Row, i, "B", -ele(i).npnBeta * MBeta)   ' Ic = beta Ib  ===>  -Ic + beta Ib = 0 ==> B-row
                    ElseIf nB2Rcnt = 0 And nE2Rcnt > 0 Then
                        RealFillAbFromBE(Row, i, "E", (ele(i).npnBeta / (ele(i).npnBeta + 1)) * MBeta)  ' Ie = Ic + Ib = (1 + beta) Ib = (1 + beta) Ic / beta ===> E-row
                    End If
                End If
                If label = ele(i).npnELabel Then
                    ' An emitter on this label carries (beta+1)·Ib; for example, beta 100 scales
                    ' that transistor's base terms by 101·MBeta.
                    RealFillAbFromBE(Row, i, "B", (ele(i).npnBeta + 1) * MBeta)
                End If

                If label = ele(i).pnpCLabel Then
                    If nB2Rcnt > 0 Then
                        RealFillAbFromBE(Row, i, "B", -ele(i).pnpBeta * MBeta)   ' Ic = beta Ib  ===>  -Ic + beta Ib = 0 ==> B-row
                    ElseIf nB2Rcnt = 0 And nE2Rcnt > 0 Then
                        RealFillAbFromBE(Row, i, "E", (ele(i).pnpBeta / (ele(i).pnpBeta + 1)) * MBeta)  ' Ie = Ic + Ib = (1 + beta) Ib = (1 + beta) Ic / beta ===> E-row
                    End If

                End If
                If label = ele(i).pnpELabel Then
                    RealFillAbFromBE(Row, i, "B", (ele(i).pnpBeta + 1) * MBeta)
                End If
            End If
        Next

    End Sub
    ''' <summary>
    ''' Adds resistor currents at a collector or emitter label to row Row: MBeta/R goes on the
    ''' diagonal and −MBeta/R goes on the far end's column, or into b when that voltage is known.
    ''' Row therefore has to be the CNo of that same label. Current sources are not counted here.
    ''' </summary>
    Private Sub RealFillAbFromCEr(ByVal Row As Integer, ByVal j As Integer, ByVal CE As String, ByVal MBeta As Double)
        ' Fill A and b from C or E
        Dim label As Integer
        Dim i As Integer

        If ele(j).Name = "npn" Then
            If CE = "C" Then label = ele(j).npnCLabel
            If CE = "E" Then label = ele(j).npnELabel
        End If
        If ele(j).Name = "pnp" Then
            If CE = "C" Then label = ele(j).pnpCLabel
            If CE = "E" Then label = ele(j).pnpELabel
        End If

        For i = 0 To NoElement
            If i <> j And label = ele(i).L1 Then
                If ele(i).Name = "R" Then
                    A(Row, Row) = A(Row, Row) + MBeta / ele(i).Value
                    RealFillAb(Row, ele(i).CNo2, -MBeta / ele(i).Value, Node(CNo2NoNode(ele(i).CNo2)).Voltage)
                End If
            End If

            If i <> j And label = ele(i).L2 Then
                If ele(i).Name = "R" Then
                    A(Row, Row) = A(Row, Row) + MBeta / ele(i).Value
                    RealFillAb(Row, ele(i).CNo1, -MBeta / ele(i).Value, Node(CNo2NoNode(ele(i).CNo1)).Voltage)
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Returns True when ceLabel is also the base label of some other transistor. The caller then
    ''' leaves that node's row to be written through the recursion in RealFillAbFromBE.
    ''' </summary>
    Private Function TransistorCBorEBconnection(ByVal j As Integer, ByVal ceLabel As Integer)
        'return true if CE connected with node
        'return false if CE do not connected with node
        Dim i As Integer
        Dim bLabel As Integer

        Debug.Print(" xxx TransistorCBandEBconnection ===")
        For i = 0 To NoElement
            If i <> j And (ele(i).Name = "npn" Or ele(i).Name = "pnp") Then
                If ele(i).Name = "npn" Then
                    bLabel = ele(i).npnBLabel
                Else
                    bLabel = ele(i).pnpBLabel
                End If
                If ceLabel = bLabel Then
                    Debug.Print("j= " & j & "   tttrue  i= " & i)
                    Return True
                End If

            End If
        Next

        Return False
    End Function
    ''' <summary>
    ''' For each npn transistor, writes up to three rows: collector, base and emitter. Only rows
    ''' whose node voltage is unknown (-1) are written.
    ''' </summary>
    Private Sub RealFillAandbFromNPN()
        Dim i As Integer, cCno As Integer, bCno As Integer, eCno As Integer
        Dim nC2Rcnt As Integer, nB2Rcnt As Integer, nE2Rcnt As Integer

        Debug.Print(" FillAandbFromNPN   ================")
        For i = 0 To NoElement
            If ele(i).Name = "npn" Then
                nC2Rcnt = 0 : nB2Rcnt = 0 : nE2Rcnt = 0
                CheckR2Transistor(i, nC2Rcnt, nB2Rcnt, nE2Rcnt)

                cCno = Label2CNo(ele(i).npnCLabel)
                bCno = Label2CNo(ele(i).npnBLabel)
                eCno = Label2CNo(ele(i).npnELabel)
                If TransistorCBorEBconnection(i, ele(i).npnCLabel) = False Then
                    Debug.Print(" ccno= " & cCno)
                    ' c-end
                    If Node(Label2NoNode(ele(i).npnCLabel)).Voltage = -1 Then
                        ' SameCcno keeps the collector's resistor currents from being entered
                        ' twice when several transistors share one collector row. This routine
                        ' only sets the flag and never clears it.
                        If Node(CNo2NoNode(cCno)).SameCcno = False Then
                            RealFillAbFromCEr(cCno, i, "C", 1)
                            Node(CNo2NoNode(cCno)).SameCcno = True
                        End If
                        ' The collector current is expressed through the base when resistors feed
                        ' the base. Otherwise it is expressed through the emitter. If neither has
                        ' a resistor, no transistor term is added.
                        If nB2Rcnt > 0 Then
                            RealFillAbFromBE(cCno, i, "B", -ele(i).npnBeta)   'Ic = beta Ib  ===>  -Ic + beta Ib = 0 ==> B-row
                        ElseIf nB2Rcnt = 0 And nE2Rcnt > 0 Then
                            RealFillAbFromBE(cCno, i, "E", ele(i).npnBeta / (ele(i).npnBeta + 1))   'Ie = Ic + Ib = (1 + beta) Ib = (1 + beta) Ic / beta ===> E-row
                        End If
                    End If
                End If
                If Node(Label2NoNode(ele(i).npnBLabel)).Voltage = -1 Then
                    ' The base row is VB - VE = npnVbe, for example VB = VE + 0.7. Both A and b
                    ' are assigned, not added to. The emitter coefficient is entered only while
                    ' the emitter voltage is unknown; a known emitter voltage goes into b.
                    A(bCno, bCno) = 1
                    If Node(CNo2NoNode(eCno)).Voltage = -1 Then
                        A(bCno, eCno) = -1
                    End If
                    b(bCno) = ele(i).npnVbe + If(Node(CNo2NoNode(eCno)).Voltage = -1, 0, Node(CNo2NoNode(eCno)).Voltage)
                End If
                ' The emitter row sums the resistor currents at the emitter with (beta+1) times
                ' the base-side current. It is skipped when the emitter is another transistor's
                ' base.
                If TransistorCBorEBconnection(i, ele(i).npnELabel) = False Then
                    Debug.Print(" Ecno= " & eCno)

                    If Node(Label2NoNode(ele(i).npnELabel)).Voltage = -1 Then
                        RealFillAbFromCEr(eCno, i, "E", 1)
                        RealFillAbFromBE(eCno, i, "B", ele(i).npnBeta + 1)            'Ie = Ic + Ib = (1 + beta) Ib ===> E-row
                    End If
                End If
            End If
        Next
    End Sub


End Class
