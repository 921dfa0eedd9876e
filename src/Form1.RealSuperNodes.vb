' Builds the nodal system A·x = b from pnp transistors, op-amps and supernodes formed by
' voltage-type sources. Each routine scans the shared ele array from 0 to NoElement and writes
' into the shared A and b. Labels are mapped to matrix columns with Label2CNo and to Node entries
' with Label2NoNode or CNo2NoNode. A Node voltage of -1 marks an unknown; any other value is used
' as a known voltage, as in the base and op-amp rows. RealFillAandbFromSuperNode asks
' RealFillAandbFromSuperNodeDetect for the shared KCL row, then stamps each terminal's currents
' into it through RealFillAbWithCurrent.
Imports System.Math
Imports MathNet.Numerics.LinearAlgebra.Double
Imports MathNet.Numerics.LinearAlgebra

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Writes up to three rows per pnp element: collector, base and emitter. Each row is written
    ''' only when its condition holds, so a transistor with fixed or specially connected terminals
    ''' may add fewer rows.
    ''' </summary>
    Private Sub RealFillAandbFromPNP()
        Debug.Print(" FillAandbFromPNP   ================")
        Dim iEle As Integer
        Dim no2R, nCNo1, nCNo2, nCNo3, nRNo, bCNo, eCNo, cCNo As Integer
        For iEle = 0 To NoElement
            If (ele(iEle).Name = "pnp") Then
                ' These start at zero for every transistor, so a value left from an earlier pnp
                ' cannot steer the branch choice below after CheckR2Transistor runs.
                no2R = 0
                nCNo1 = 0
                nCNo2 = 0
                CheckR2Transistor(iEle, no2R, nCNo1, nCNo2)
                Debug.Print("no2R=======   " & no2R & "  " & nCNo1 & "  " & nCNo2)
                cCNo = Label2CNo(ele(iEle).pnpCLabel)
                bCNo = Label2CNo(ele(iEle).pnpBLabel)
                eCNo = Label2CNo(ele(iEle).pnpELabel)
                ' The collector row is written only when TransistorCBorEBconnection reports no
                ' such connection on the collector label.
                If (TransistorCBorEBconnection(iEle, ele(iEle).pnpCLabel) = False) Then
                    RealFillAbFromCEr(cCNo, iEle, "C", 1.0)
                    ' With nCNo1 set, collector-side terms get weight 1.0 and base-side terms
                    ' weight -beta; beta = 100 gives 1·(C) - 100·(B).
                    If (nCNo1 > 0) Then
                        RealFillAbFromBE(cCNo, iEle, "B", -ele(iEle).pnpBeta)
                    End If
                    ' The emitter relation is used only when nCNo1 found nothing. Its weight is
                    ' beta/(beta+1); beta = 100 gives 100/101 ≈ 0.990.
                    If ((nCNo1 = 0) And nCNo2 > 0) Then
                        RealFillAbFromBE(cCNo, iEle, "E", ele(iEle).pnpBeta / (ele(iEle).pnpBeta + 1))
                    End If
                End If
                ' Base row encodes V(B) - V(E) = -Vbe. With Vbe = 0.7 and the emitter fixed at 5,
                ' only the diagonal 1 is set and b = 4.3, putting the base 0.7 below the emitter.
                If (Node(Label2NoNode(ele(iEle).pnpBLabel)).Voltage = -1) Then
                    A(bCNo, bCNo) = 1
                    If (Node(CNo2NoNode(eCNo)).Voltage = -1) Then
                        A(bCNo, eCNo) = -1
                    End If
                    b(bCNo) = -ele(iEle).pnpVbe + If(Node(CNo2NoNode(eCNo)).Voltage = -1, 0, Node(CNo2NoNode(eCNo)).Voltage)
                End If
                ' The emitter row weights the base side by beta + 1 (101 for beta = 100), relating
                ' emitter current to base current.
                If (TransistorCBorEBconnection(iEle, ele(iEle).pnpELabel) = False) Then
                    If (Node(Label2NoNode(ele(iEle).pnpELabel)).Voltage = -1) Then
                        RealFillAbFromCEr(eCNo, iEle, "E", 1.0)
                        RealFillAbFromBE(eCNo, iEle, "B", ele(iEle).pnpBeta + 1)
                    End If
                End If
            End If
        Next iEle
    End Sub

    ''' <summary>
    ''' Ideal op-amp stamping: input KCL rows collect only resistor currents, so no current flows
    ''' into the inputs. The output column's row holds the virtual-short equation instead of KCL,
    ''' because the output current is left free.
    ''' </summary>
    Private Sub RealFillAandbFromOpAmp()
        Dim i As Integer
        Dim j1, j2, k1, k2, pCNo, nCNo, oCNo As Integer
        For i = 0 To NoElement
            If (ele(i).Name = "OpAmp") Then
                pCNo = Label2CNo(ele(i).pLabel)
                nCNo = Label2CNo(ele(i).nLabel)
                oCNo = Label2CNo(ele(i).oLabel)
                k1 = Label2NoNode(ele(i).pLabel)
                k2 = Label2NoNode(ele(i).nLabel)
                ' If any other element names the inverting input as its output label, that column
                ' is treated as another output and no KCL is written for it here.
                For j1 = 0 To NoElement
                    If (j1 <> i) And (ele(i).nLabel = ele(j1).oLabel) Then
                        GoTo SkipN
                    End If
                Next
                ' Only resistors touching the inverting input are summed: +1/R on the diagonal and
                ' -1/R toward the far end. For example, 1 kΩ and 2 kΩ give a diagonal of 0.0015.
                ' This is skipped when the node is fixed or shares the output column, so the
                ' constraint row is not mixed with KCL terms.
                If (Node(k2).Voltage = -1) And (nCNo <> oCNo) Then
                    For j1 = 0 To NoElement
                        If (j1 <> i) And (ele(i).nLabel = ele(j1).L1) Then
                            If (ele(j1).Name = "R") Then
                                A(nCNo, nCNo) = A(nCNo, nCNo) + 1 / ele(j1).Value
                                RealFillAb(nCNo, ele(j1).CNo2, -1 / ele(j1).Value, Node(CNo2NoNode(ele(j1).CNo2)).Voltage)
                            End If
                        End If
                        If (j1 <> i) And (ele(i).nLabel = ele(j1).L2) Then
                            If (ele(j1).Name = "R") Then
                                A(nCNo, nCNo) = A(nCNo, nCNo) + 1 / ele(j1).Value
                                RealFillAb(nCNo, ele(j1).CNo1, -1 / ele(j1).Value, Node(CNo2NoNode(ele(j1).CNo1)).Voltage)
                            End If
                        End If
                    Next j1
                End If
SkipN:
                For j2 = 0 To NoElement
                    If (j2 <> i) And (ele(i).pLabel = ele(j2).oLabel) Then
                        GoTo SkipP
                    End If
                Next
                ' Same resistor-only KCL as for the inverting input, applied to the non-inverting
                ' input after the same output-label check.
                If (Node(k1).Voltage = -1) And (pCNo <> oCNo) Then
                    For j1 = 0 To NoElement
                        If (j1 <> i) And (ele(i).pLabel = ele(j1).L1) Then
                            If (ele(j1).Name = "R") Then
                                A(pCNo, pCNo) = A(pCNo, pCNo) + 1 / ele(j1).Value
                                RealFillAb(pCNo, ele(j1).CNo2, -1 / ele(j1).Value, Node(CNo2NoNode(ele(j1).CNo2)).Voltage)
                            End If
                        End If
                        If (j1 <> i) And (ele(i).pLabel = ele(j1).L2) Then
                            If (ele(j1).Name = "R") Then
                                A(pCNo, pCNo) = A(pCNo, pCNo) + 1 / ele(j1).Value
                                RealFillAb(pCNo, ele(j1).CNo1, -1 / ele(j1).Value, Node(CNo2NoNode(ele(j1).CNo1)).Voltage)
                            End If
                        End If
                    Next j1
                End If
SkipP:
                ' Virtual short in the output row. With only V(+) unknown, the row reads V(+) =
                ' V(-), using the fixed inverting voltage.
                If ((Node(k1).Voltage = -1) And (Node(k2).Voltage <> -1)) Then
                    A(oCNo, pCNo) = 1
                    b(oCNo) = Node(k2).Voltage
                End If
                ' Mirror case: V(-) is unknown and is set equal to the fixed V(+).
                If ((Node(k1).Voltage <> -1) And (Node(k2).Voltage = -1)) Then
                    A(oCNo, nCNo) = 1
                    b(oCNo) = Node(k1).Voltage
                End If
                ' With both inputs unknown, the row reads V(+) - V(-) = 0.
                If ((Node(k1).Voltage = -1) And (Node(k2).Voltage = -1)) Then
                    Debug.Print(" kkjasjf  pCNo= " & pCNo & "  nCNo= " & nCNo)
                    A(oCNo, pCNo) = 1
                    A(oCNo, nCNo) = -1
                    b(oCNo) = 0
                End If
                ' With both inputs fixed, the output row is left untouched.
                If ((Node(k1).Voltage <> -1) And (Node(k2).Voltage <> -1)) Then
                End If
            End If
        Next i
    End Sub

    ''' <summary>
    ''' Adds to row the currents leaving the node at column col, summed over every element with an
    ''' end at col. Unknown columns appear on the left side and sources go to b. Voltage-source
    ''' names match none of the cases, so their unknown currents never enter the row. That is what
    ''' lets two terminals' rows be summed into one supernode row.
    ''' </summary>
    Private Sub RealFillAbWithCurrent(ByVal row As Integer, ByVal col As Integer)
        Dim i As Integer
        Dim j, k As Integer
        For i = 0 To NoElement
            If (ele(i).CNo1 = col) Then
                If (ele(i).Name = "R") Then
                    A(row, col) = A(row, col) + 1 / ele(i).Value
                    RealFillAb(row, ele(i).CNo2, -1 / ele(i).Value, Node(CNo2NoNode(ele(i).CNo2)).Voltage)
                End If
                ' A dcI's current leaves its CNo1 node and enters its CNo2 node. It is therefore
                ' subtracted from b here and added in the CNo2 branch.
                If (ele(i).Name = "dcI") Then
                    b(row) = b(row) - (ele(i).Value)
                End If
                If (ele(i).Name = "Cccs") Then
                    ' With a "DCV" controller, each resistor touching dcCccsLabel1 supplies the
                    ' sensed current. The two sign patterns both reduce to -gain·(V(label) - V(far
                    ' end))/R; gain 2 and R = 1 kΩ give coefficients -0.002 and +0.002.
                    If (ele(i).depName.ToUpper = "DCV") Then

                        For j = 0 To NoElement
                            If (j <> i) And (ele(j).L1 = ele(i).dcCccsLabel1) And (ele(j).Name.ToUpper = "R") Then
                                RealFillAb(row, Label2CNo(ele(j).L1), -ele(i).Value / ele(j).Value, Node(Label2NoNode(ele(j).L1)).Voltage)
                                RealFillAb(row, Label2CNo(ele(j).L2), ele(i).Value / ele(j).Value, Node(Label2NoNode(ele(j).L2)).Voltage)
                            End If
                            If (j <> i) And (ele(j).L2 = ele(i).dcCccsLabel1) And (ele(j).Name.ToUpper = "R") Then
                                RealFillAb(row, Label2CNo(ele(j).L1), ele(i).Value / ele(j).Value, Node(Label2NoNode(ele(j).L1)).Voltage)
                                RealFillAb(row, Label2CNo(ele(j).L2), -ele(i).Value / ele(j).Value, Node(Label2NoNode(ele(j).L2)).Voltage)
                            End If
                        Next j
                    Else
                        ' Otherwise the controlling current is the drop between dcCccsCNo1 and
                        ' dcCccsCNo2 divided by dcCccsR, times the gain.
                        RealFillAb(row, ele(i).dcCccsCNo1, ele(i).Value / ele(i).dcCccsR, Node(CNo2NoNode(ele(i).dcCccsCNo1)).Voltage)
                        RealFillAb(row, ele(i).dcCccsCNo2, -ele(i).Value / ele(i).dcCccsR, Node(CNo2NoNode(ele(i).dcCccsCNo2)).Voltage)
                    End If
                End If
                If (ele(i).Name = "Vccs") Then
                    ' A Vccs adds transconductance·(V(dcVccsCNo1) - V(dcVccsCNo2)).
                    RealFillAb(row, ele(i).dcVccsCNo1, ele(i).Value, Node(CNo2NoNode(ele(i).dcVccsCNo1)).Voltage)
                    RealFillAb(row, ele(i).dcVccsCNo2, -ele(i).Value, Node(CNo2NoNode(ele(i).dcVccsCNo2)).Voltage)
                End If

            End If
            ' The CNo2 end mirrors the CNo1 end with every source sign reversed, since current
            ' leaving one end of an element enters the other.
            If (ele(i).CNo2 = col) Then
                Debug.Print("In2 InCNO2===== ")
                If (ele(i).Name = "R") Then
                    A(row, col) = A(row, col) + 1 / ele(i).Value
                    RealFillAb(row, ele(i).CNo1, -1 / ele(i).Value, Node(CNo2NoNode(ele(i).CNo1)).Voltage)
                End If
                If (ele(i).Name = "dcI") Then
                    b(row) = b(row) + (ele(i).Value)
                End If
                If (ele(i).Name = "Cccs") Then
                    If (ele(i).depName.ToUpper = "DCV") Then

                        For j = 0 To NoElement
                            If (j <> i) And (ele(j).L1 = ele(i).dcCccsLabel1) And (ele(j).Name.ToUpper = "R") Then
                                RealFillAb(row, Label2CNo(ele(j).L1), ele(i).Value / ele(j).Value, Node(Label2NoNode(ele(j).L1)).Voltage)
                                RealFillAb(row, Label2CNo(ele(j).L2), -ele(i).Value / ele(j).Value, Node(Label2NoNode(ele(j).L2)).Voltage)
                            End If
                            If (j <> i) And (ele(j).L2 = ele(i).dcCccsLabel1) And (ele(j).Name.ToUpper = "R") Then
                                RealFillAb(row, Label2CNo(ele(j).L1), -ele(i).Value / ele(j).Value, Node(Label2NoNode(ele(j).L1)).Voltage)
                                RealFillAb(row, Label2CNo(ele(j).L2), ele(i).Value / ele(j).Value, Node(Label2NoNode(ele(j).L2)).Voltage)
                            End If
                        Next j
                    Else
                        RealFillAb(row, ele(i).dcCccsCNo1, -ele(i).Value / ele(i).dcCccsR, Node(CNo2NoNode(ele(i).dcCccsCNo1)).Voltage)
                        RealFillAb(row, ele(i).dcCccsCNo2, ele(i).Value / ele(i).dcCccsR, Node(CNo2NoNode(ele(i).dcCccsCNo2)).Voltage)
                    End If
                End If
                If (ele(i).Name = "Vccs") Then
                    RealFillAb(row, ele(i).dcVccsCNo1, -ele(i).Value, Node(CNo2NoNode(ele(i).dcVccsCNo1)).Voltage)
                    RealFillAb(row, ele(i).dcVccsCNo2, ele(i).Value, Node(CNo2NoNode(ele(i).dcVccsCNo2)).Voltage)
                End If
            End If
        Next i
    End Sub

    ''' <summary>
    ''' Picks the KCL row for a supernode source. True means a new supernode whose row is its CNo1.
    ''' False means it joins an earlier supernode's SuperRow, with col set to the terminal not yet
    ''' in it. Example: V1 between columns 3 and 4 gives row 3 and True. V2 between 4 and 5 then
    ''' matches V1's CNo2, so it gets row 3, col 5 and False.
    ''' </summary>
    Private Function RealFillAandbFromSuperNodeDetect(ByVal iEle As Integer, ByRef BeginFlag As Boolean, ByRef col As Integer) As Boolean
        If (BeginFlag = False) Then
            BeginFlag = True
            ele(iEle).SuperRow = ele(iEle).CNo1
            RealFillAandbFromSuperNodeDetect = True
        Else
            ' Only lower-index elements flagged SuperNode are scanned, and the first shared
            ' terminal found decides the row.
            For iijj = 0 To iEle - 1
                If (ele(iijj).SuperNode = True) Then
                    If (ele(iijj).CNo1 = ele(iEle).CNo1) Or (ele(iijj).CNo2 = ele(iEle).CNo1) Then
                        ele(iEle).SuperRow = ele(iijj).SuperRow
                        col = ele(iEle).CNo2
                        RealFillAandbFromSuperNodeDetect = False
                        Exit Function
                    End If
                    If (ele(iijj).CNo1 = ele(iEle).CNo2) Or (ele(iijj).CNo2 = ele(iEle).CNo2) Then
                        ele(iEle).SuperRow = ele(iijj).SuperRow
                        col = ele(iEle).CNo1
                        RealFillAandbFromSuperNodeDetect = False
                        Exit Function
                    End If
                End If
            Next iijj
            ele(iEle).SuperRow = ele(iEle).CNo1
            RealFillAandbFromSuperNodeDetect = True
        End If
    End Function

    ''' <summary>
    ''' Each supernode gets one combined KCL row. Every other terminal's row holds a source
    ''' constraint, so n chained sources on n+1 columns give 1 KCL row plus n constraint rows.
    ''' </summary>
    Private Sub RealFillAandbFromSuperNode()
        Dim col As Integer
        Dim BeginFlag As Boolean = False
        Dim iCNo2 As Integer
        For iEle = 0 To NoElement
            If (ele(iEle).SuperNode = False) Then

            Else
                If (ele(iEle).Name = "dcV") Or (ele(iEle).Name = "Vcvs") Or (ele(iEle).Name = "Ccvs") Then
                    ' sF as second Fill for CNo2
                    Dim sF As Boolean = RealFillAandbFromSuperNodeDetect(iEle, BeginFlag, col)

                    ' A new supernode sums both terminals' KCL into SuperRow, and its constraint
                    ' goes in the CNo2 row.
                    If (sF = True) Then
                        RealFillAbWithCurrent(ele(iEle).SuperRow, ele(iEle).CNo1)
                        RealFillAbWithCurrent(ele(iEle).SuperRow, ele(iEle).CNo2)
                        iCNo2 = ele(iEle).CNo2
                    Else
                        ' A joining source adds only its new terminal's currents to the shared
                        ' row, and its constraint takes that terminal's row.
                        RealFillAbWithCurrent(ele(iEle).SuperRow, col)
                        iCNo2 = col
                    End If

                    ' Constraints are assigned, not accumulated. Vcvs writes V1 - V2 - gain·(Vc1 -
                    ' Vc2) = 0. Ccvs scales the controlling drop by Value/dcCcvsR, so Value 10
                    ' with dcCcvsR 2 gives weight 5.
                    Select Case ele(iEle).Name
                        Case "dcV"
                            A(iCNo2, ele(iEle).CNo1) = 1.0
                            A(iCNo2, ele(iEle).CNo2) = -1.0
                            b(iCNo2) = ele(iEle).Value
                        Case "Vcvs"
                            A(iCNo2, ele(iEle).CNo1) = 1.0
                            A(iCNo2, ele(iEle).CNo2) = -1.0
                            b(iCNo2) = 0
                            RealFillAb(iCNo2, ele(iEle).dcVcvsCNo1, -ele(iEle).Value, Node(CNo2NoNode(ele(iEle).dcVcvsCNo1)).Voltage)
                            RealFillAb(iCNo2, ele(iEle).dcVcvsCNo2, ele(iEle).Value, Node(CNo2NoNode(ele(iEle).dcVcvsCNo2)).Voltage)
                        Case "Ccvs"
                            A(iCNo2, ele(iEle).CNo1) = 1.0
                            A(iCNo2, ele(iEle).CNo2) = -1.0
                            b(iCNo2) = 0
                            RealFillAb(iCNo2, ele(iEle).dcCcvsCNo1, -ele(iEle).Value / ele(iEle).dcCcvsR, Node(CNo2NoNode(ele(iEle).dcCcvsCNo1)).Voltage)
                            RealFillAb(iCNo2, ele(iEle).dcCcvsCNo2, ele(iEle).Value / ele(iEle).dcCcvsR, Node(CNo2NoNode(ele(iEle).dcCcvsCNo2)).Voltage)

                    End Select
                End If
            End If

        Next iEle

    End Sub

    ''' <summary>
    ''' Treats every supernode source on its own and never chains them. The KCL of both terminals
    ''' goes into the CNo1 row, and the constraint into the CNo2 row. The per-element stamps are
    ''' written inline, with no DCV-controlled branch for Cccs.
    ''' </summary>
    Private Sub FillAandbFromSuperNodeBack()
        Dim iRow, iCNo2 As Integer
        For iEle = 0 To NoElement
            If (ele(iEle).SuperNode = False) Then

            Else
                Debug.Print("NoElement= " & NoElement)
                If (ele(iEle).Name <> "dcV") And (ele(iEle).Name <> "Vcvs") And (ele(iEle).Name <> "Ccvs") Then

                Else
                    iRow = ele(iEle).CNo1
                    ' Pass 0 stamps currents leaving the CNo1 terminal and pass 1 those leaving
                    ' CNo2, both into the same row. Each stamp uses the same signs as
                    ' RealFillAbWithCurrent.
                    For i1 = 0 To 1
                        If (i1 = 0) Then
                            iCNo2 = ele(iEle).CNo1
                        Else
                            iCNo2 = ele(iEle).CNo2
                        End If
                        For iijj = 0 To NoElement
                            If (ele(iijj).CNo1 = iCNo2) Then
                                If (ele(iijj).Name = "R") Then
                                    A(iRow, iCNo2) = A(iRow, iCNo2) + 1 / ele(iijj).Value
                                    RealFillAb(iRow, ele(iijj).CNo2, -1 / ele(iijj).Value, Node(CNo2NoNode(ele(iijj).CNo2)).Voltage)
                                End If
                                If (ele(iijj).Name = "dcI") Then
                                    b(iRow) = b(iRow) - ele(iijj).Value
                                End If
                                If (ele(iijj).Name = "Cccs") Then
                                    RealFillAb(iRow, ele(iijj).dcVccsCNo1, ele(iijj).Value / ele(iijj).dcCccsR, Node(CNo2NoNode(ele(iijj).dcVccsCNo1)).Voltage)
                                    RealFillAb(iRow, ele(iijj).dcVccsCNo2, -ele(iijj).Value / ele(iijj).dcCccsR, Node(CNo2NoNode(ele(iijj).dcVccsCNo2)).Voltage)
                                End If
                                If (ele(iijj).Name = "Vccs") Then
                                    RealFillAb(iRow, ele(iijj).dcVccsCNo1, ele(iijj).Value, Node(CNo2NoNode(ele(iijj).dcVccsCNo1)).Voltage)
                                    RealFillAb(iRow, ele(iijj).dcVccsCNo2, -ele(iijj).Value, Node(CNo2NoNode(ele(iijj).dcVccsCNo2)).Voltage)
                                End If
                            End If
                            If (ele(iijj).CNo2 = iCNo2) Then
                                If (ele(iijj).Name = "R") Then
                                    A(iRow, iCNo2) = A(iRow, iCNo2) + 1 / ele(iijj).Value
                                    RealFillAb(iRow, ele(iijj).CNo1, -1 / ele(iijj).Value, Node(CNo2NoNode(ele(iijj).CNo1)).Voltage)
                                End If
                                If (ele(iijj).Name = "dcI") Then
                                    b(iRow) = b(iRow) + ele(iijj).Value
                                End If
                                If (ele(iijj).Name = "Cccs") Then
                                    RealFillAb(iRow, ele(iijj).dcVccsCNo1, -ele(iijj).Value / ele(iijj).dcCccsR, Node(CNo2NoNode(ele(iijj).dcVccsCNo1)).Voltage)
                                    RealFillAb(iRow, ele(iijj).dcVccsCNo2, ele(iijj).Value / ele(iijj).dcCccsR, Node(CNo2NoNode(ele(iijj).dcVccsCNo2)).Voltage)
                                End If
                                If (ele(iijj).Name = "Vccs") Then
                                    RealFillAb(iRow, ele(iijj).dcVccsCNo1, -ele(iijj).Value, Node(CNo2NoNode(ele(iijj).dcVccsCNo1)).Voltage)
                                    RealFillAb(iRow, ele(iijj).dcVccsCNo2, ele(iijj).Value, Node(CNo2NoNode(ele(iijj).dcVccsCNo2)).Voltage)
                                End If
                            End If
                        Next iijj
                    Next i1

                    ' The source constraint uses the same equations as RealFillAandbFromSuperNode,
                    ' always placed in the CNo2 row.
                    iCNo2 = ele(iEle).CNo2
                    If (ele(iEle).Name = "dcV") Then
                        A(iCNo2, ele(iEle).CNo1) = 1.0
                        A(iCNo2, ele(iEle).CNo2) = -1.0
                        b(iCNo2) = ele(iEle).Value
                    End If
                    If (ele(iEle).Name = "Vcvs") Then
                        A(iCNo2, ele(iEle).CNo1) = 1.0
                        A(iCNo2, ele(iEle).CNo2) = -1.0
                        b(iCNo2) = 0
                        RealFillAb(iCNo2, ele(iEle).dcVcvsCNo1, -ele(iEle).Value, Node(CNo2NoNode(ele(iEle).dcVcvsCNo1)).Voltage)
                        RealFillAb(iCNo2, ele(iEle).dcVcvsCNo2, ele(iEle).Value, Node(CNo2NoNode(ele(iEle).dcVcvsCNo2)).Voltage)
                    End If
                    If (ele(iEle).Name = "Ccvs") Then
                        A(iCNo2, ele(iEle).CNo1) = 1.0
                        A(iCNo2, ele(iEle).CNo2) = -1.0
                        b(iCNo2) = 0
                        RealFillAb(iCNo2, ele(iEle).dcCcvsCNo1, -ele(iEle).Value / ele(iEle).dcCcvsR, Node(CNo2NoNode(ele(iEle).dcCcvsCNo1)).Voltage)
                        RealFillAb(iCNo2, ele(iEle).dcCcvsCNo2, ele(iEle).Value / ele(iEle).dcCcvsR, Node(CNo2NoNode(ele(iEle).dcCcvsCNo2)).Voltage)

                    End If
                End If
            End If

        Next iEle
    End Sub

    ''' <summary>
    ''' Prints the first n entries on one debug line; Str pads non-negative numbers with a leading
    ''' space.
    ''' </summary>
    Private Sub PrintVector(ByVal n As Integer, ByVal vec() As Double)
        Dim txt As String = ""
        For i = 0 To n - 1
            txt = txt & "  " & Str(vec(i))
        Next
        Debug.Print(txt)
    End Sub

    ''' <summary>
    ''' Prints the top-left n×n block of mat, one debug line per row.
    ''' </summary>
    Private Sub PrintMatrix(ByVal n As Integer, ByVal mat(,) As Double)
        Dim txt As String
        For i = 0 To n - 1
            txt = ""
            For j = 0 To n - 1
                txt = txt & "  " & Str(mat(i, j))
            Next
            Debug.Print(txt)
        Next
    End Sub

End Class
