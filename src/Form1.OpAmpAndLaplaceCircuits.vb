' Builds fixed test-circuit descriptions and helps solve and print the form's circuit equations.
' OpAmpCircuit and LaplaceCircuit map a flag to a colon-separated netlist string, and they set
' RefGround to 0 for every flag they recognise. FillAandbFromNPNBack writes coefficients for each
' "npn" element into the form-level A and b arrays, using the element and node tables the form
' holds. comSolve solves a complex linear system with Math.NET and hands the solution array back
' to the caller. The remaining subs print values to the debug output.
Imports MathNet
Imports MathNet.Numerics
Imports MathNet.Numerics.LinearAlgebra.Double
Imports MathNet.Numerics.LinearAlgebra.Complex


Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    '=============== 
    Sub Value2StringAdjPrint(ByVal a As Double)  '將數值依小數後為轉成字串進行排列
        ' Seven slots, indices 0 to 6, hold values and labels in turn and are joined into one
        ' debug line; each Double becomes text through implicit conversion on assignment.
        Dim Str(6) As String

        Str(0) = a
        Str(1) = " int(a)= "
        ' Int rounds toward negative infinity and Fix truncates toward zero, so they differ only
        ' for negative non-integers: for -2.5, Int gives -3 and Fix gives -2, while for 2.5 both
        ' give 2.
        Str(2) = Int(a)
        Str(3) = "    Fix(a) "
        Str(4) = Fix(a)
        Str(5) = "  adj(a)= "
        ' The third form comes from V2StrAdj, so the printed line sets it beside the two built-in
        ' roundings.
        Str(6) = V2StrAdj(a)

        Debug.Print(Str(0) & Str(1) & Str(2) & Str(3) & Str(4) & Str(5) & Str(6))
    End Sub

    Sub Value2StringAdjX(ByVal a As Double) '將數值依小數後為轉成字串
        ' Prints the raw value and the V2StrAdj text on one line, separated by a fixed marker.
        Debug.Print(a & "  ====  " & V2StrAdj(a))
    End Sub

    '================= 115.08.12
    Private Function OpAmpCircuit(ByVal Flag As Integer) As String
        ' Each entry is a set of whitespace-separated tokens ending in a colon: two node labels, a
        ' type token such as dcV, R or OpAmp, and its values. The last entry has no trailing
        ' colon.
        Dim sIn As String = ""

        ' Any flag that is not listed, including 6, returns an empty string and leaves RefGround
        ' unchanged.
        Select Case Flag
            Case 1
                sIn &= "1  0  dcV  2 :"
                sIn &= " 1  2  R 10000 :"
                sIn &= " 2  3 R 20000 :"
                ' The OpAmp entry has two node labels before the type token and one after it,
                ' followed by two more values. Here the label after OpAmp, node 3, is the far end
                ' of the 20000 resistor in the chain 1–2–3.
                sIn &= " 0 2  OpAmp  3  741  15 "                 'Example 
                RefGround = 0

            Case 2
                sIn &= "1  0  dcV  1 :"
                sIn &= " 0  2  R 5000 :"
                sIn &= " 0  3 R 20000 :"
                sIn &= " 2  3 R 40000 :"
                sIn &= " 1 2  OpAmp  3  741  15 "
                RefGround = 0

            Case 3
                sIn &= "1  0  dcV  0.5 :"
                sIn &= " 1  2  R 10000 :"
                sIn &= " 2  3 R 25000 :"
                sIn &= " 0 2  OpAmp  3  741  15 "
                RefGround = 0

            Case 4
                sIn &= "1  0  dcV  0.045 :"
                sIn &= " 1  2  R 4000 :"
                sIn &= " 2  3 R 280000 :"
                sIn &= " 0 2  OpAmp  3  741  15 "
                RefGround = 0

            Case 5
                sIn &= "1  0  dcV  6 :"
                sIn &= " 1  2  R 20000 :"
                sIn &= " 2  3 R 40000 :"
                ' Cases 5 and 7 add a second dcV source on node 4. That node connects only to the
                ' OpAmp entry's first label and to no resistor.
                sIn &= "4  0  dcV  2 :"
                sIn &= " 4 2  OpAmp  3  741  15 "
                RefGround = 0

            Case 7
                sIn &= "1  0  dcV  6 :"
                sIn &= " 1  2  R 4000 :"
                sIn &= " 2  3 R 10000 :"
                sIn &= "4  0  dcV  4 :"
                sIn &= " 4 2  OpAmp  3  741  15 "
                RefGround = 0

            Case 8
                sIn &= "1  0  dcV  3 :"
                sIn &= " 1  2  R 4000 :"
                sIn &= " 2  0 R 8000 :"
                sIn &= " 3  4 R 5000 :"
                sIn &= " 4  0 R 2000 :"
                ' In case 8 both leading OpAmp labels are divider midpoints. Node 2 sits between
                ' 4000 and 8000 from node 1, and node 4 sits between 5000 and 2000 from node 3.
                sIn &= " 2 4  OpAmp  3  741  15 "
                RefGround = 0


            Case 9
                sIn &= "1  0  dcV  2 :"
                sIn &= "2  0  dcV  1 :"
                sIn &= " 1  3  R 5000 :"
                sIn &= " 2  3 R 2500 :"
                sIn &= " 3  4 R 10000 :"
                sIn &= " 4  0 R 2000 :"
                ' Cases 9 and 10 feed several sources, each through its own resistor, into one
                ' shared node (3, then 4). That node is the OpAmp's second leading label.
                sIn &= " 0 3   OpAmp  4  741  15 "
                RefGround = 0

            Case 10
                sIn &= "1  0  dcV  1.5 :"
                sIn &= "2  0  dcV  2 :"
                sIn &= "3  0  dcV  1.2 :"
                sIn &= " 1  4  R 20000 :"
                sIn &= " 2 4  R 10000 :"
                sIn &= " 3  4 R 6000 :"
                sIn &= " 4  5 R 8000 :"
                sIn &= " 5 0 R 4000 :"
                sIn &= " 0 4   OpAmp  5  741  15 "
                RefGround = 0

            Case 11
                ' Spacing and trailing blanks vary between entries, so the layout of these strings
                ' is not column-fixed.
                sIn &= "1  0  dcV  6.98 : "
                sIn &= "2  0  dcV  7 : "

                sIn &= "3  5  R  20000 : "
                sIn &= " 6  4  R 20000 : "
                sIn &= " 6  0  R 40000 :"
                sIn &= " 5 7  R 40000 : "
                sIn &= " 7 0 R 50000 : "

                ' Case 11 chains three OpAmp entries. In the first two, the output label repeats
                ' the second leading label (3 and 4), so each of those output nodes is also an
                ' input node of the same entry.
                sIn &= " 1 3   OpAmp  3  741  15 : "
                sIn &= " 2 4   OpAmp  4  741  15 : "
                sIn &= " 6  5    OpAmp  7  741  15 "
                RefGround = 0

            Case 12
                sIn &= "1  0  dcV  0.02 :"
                sIn &= "2  0  R  3000 :"
                sIn &= " 2  3  R 12000 :"
                sIn &= " 4 0 R 4000 :"
                sIn &= " 5  4 R 10000 :"
                sIn &= " 1 2    OpAmp  3  741  15 : "
                sIn &= " 3 4   OpAmp  5 741  15 "
                RefGround = 0

            Case 13
                sIn &= "1  0  dcV  1.2 :"
                sIn &= " 3 0 R 50000 :"
                sIn &= " 3  4 R 200000 :"
                sIn &= " 1 2    OpAmp  2  741  15 : "
                sIn &= " 2 3   OpAmp  4 741  15 "
                RefGround = 0

            Case 14
                ' Case 14 numbers nodes by stage. Labels 1x and 2x form two single-amplifier
                ' stages, each driven by its own source. Labels 3x form a stage whose input node
                ' 32 joins 13 and 23 through 5000 and 15000.
                sIn &= "11  0  dcV  1 : "

                sIn &= "12 11  R  2000 : "
                sIn &= " 12 13  R 6000 : "
                sIn &= " 0 12   OpAmp  13  741  15 : "

                sIn &= "21  0  dcV  2 : "
                sIn &= "22 21  R  4000 : "
                sIn &= " 22 23  R 8000 : "
                sIn &= " 0 22   OpAmp  23  741  15 : "

                sIn &= " 13 32   R 5000 :"
                sIn &= " 23 32  R 15000 : "
                sIn &= " 32 33 R 10000 : "

                sIn &= " 0 32    OpAmp  33  741  15 "
                RefGround = 0

            Case 15
                sIn &= "11  0  dcV  7 : "

                ' In case 15 the resistor from 12 to 32 comes before the OpAmp entry that makes 12
                ' its output, so entries are not listed in signal order.
                sIn &= "12 32  R  20000 : "
                sIn &= " 11 12   OpAmp  12  741  15 : "

                sIn &= "21  0  dcV  3.1 : "
                sIn &= "22 21  R  10000 : "
                sIn &= " 22 23  R 50000 : "
                sIn &= " 0 22   OpAmp  23  741  15 : "

                sIn &= " 23 32  R 30000 : "
                sIn &= " 32 33 R 60000 : "

                sIn &= " 0 32    OpAmp  33  741  15 "
                RefGround = 0

            Case 16
                sIn &= "11  0  dcV  2.011 : "

                sIn &= "12 13  R  10000 : "
                ' In case 16 the 500 resistor bridges nodes 12 and 22, coupling the two input
                ' stages. Their outputs 13 and 23 then feed the final stage through 10000 each,
                ' with node 31 tied to ground through another 10000.
                sIn &= "12 22  R  500 : "
                sIn &= " 11 12   OpAmp  13  741  15 : "

                sIn &= "21  0  dcV  2.017 : "
                sIn &= "22 23  R  10000 : "
                sIn &= " 21 22   OpAmp  23  741  15 : "

                sIn &= " 13 32  R 10000 : "
                sIn &= " 23 31  R 10000 : "
                sIn &= " 31 0 R 10000 : "
                sIn &= " 32 33 R 10000 : "

                sIn &= " 31 32    OpAmp  33  741  15 "
                RefGround = 0

        End Select

        Return sIn
    End Function

    ''' <summary>
    ''' Writes the collector, base and emitter rows of A and b for each element named "npn", with
    ''' row numbers taken from Label2CNo on the element's three labels. Other elements are only
    ''' read, as resistors attached to those terminals.
    ''' </summary>
    Private Sub FillAandbFromNPNBack()
        Dim aNo, bNo, i, m, ie, j As Integer
        Dim c, d, e, Beta As Double
        Dim ele1find As Integer
        Dim ele2find As Integer
        Dim ele3find As Integer

        Dim CNoC As Integer  'npn Collector
        Dim CNoB As Integer  'npn Base
        Dim CNoE As Integer  'npn Emitter

        Dim i1 As Integer
        Dim i2 As Integer
        Dim i3 As Integer

        For ie = 0 To NoElement    'Find the element o,ie 
            If ele(ie).Name = "npn" Then
                ' The three flags are cleared before CheckR2Transistor for each transistor, so no
                ' value carries over from an earlier npn. The base stamp below runs only if
                ' ele2find is left positive after the call.
                ele1find = 0
                ele2find = 0
                ele3find = 0
                CheckR2Transistor(ie, ele1find, ele2find, ele3find)

                ' Stamp 1 npn Collector
                CNoC = Label2CNo(ele(ie).npnCLabel)
                CNoB = Label2CNo(ele(ie).npnBLabel)
                CNoE = Label2CNo(ele(ie).npnELabel)

                ' Each resistor with either end on the collector label adds 1/R to the collector
                ' diagonal and passes -1/R for its opposite end to RealFillAb, with that end's
                ' node Voltage. For 10000 ohms this gives +0.0001 and -0.0001. The m <> ie test
                ' keeps the transistor itself out of the scan.
                For m = 0 To NoElement
                    If m <> ie And ele(ie).npnCLabel = ele(m).L1 Then
                        If ele(m).Name = "R" Then
                            A(CNoC, CNoC) = A(CNoC, CNoC) + 1 / ele(m).Value
                            RealFillAb(CNoC, ele(m).CNo2, -1 / ele(m).Value, Node(CNo2NoNode(ele(m).CNo2)).Voltage)
                        End If
                    End If
                    If m <> ie And ele(ie).npnCLabel = ele(m).L2 Then
                        If ele(m).Name = "R" Then
                            A(CNoC, CNoC) = A(CNoC, CNoC) + 1 / ele(m).Value
                            RealFillAb(CNoC, ele(m).CNo1, -1 / ele(m).Value, Node(CNo2NoNode(ele(m).CNo1)).Voltage)
                        End If
                    End If
                Next m
                '=====================Stamp 2 npn Base
                If ele2find > 0 Then
                    ' For each resistor touching the base, the collector row gets -Beta/R at the
                    ' base-side end and +Beta/R at the far end, whichever of L1 or L2 is on the
                    ' base. With Beta 100 and R 10000 these are -0.01 and +0.01.
                    For m = 0 To NoElement
                        If m <> ie And ele(ie).npnBLabel = ele(m).L1 Then
                            If ele(m).Name = "R" Then
                                aNo = Label2CNo(ele(m).L1)
                                bNo = Label2CNo(ele(m).L2)
                                RealFillAb(CNoC, aNo, -ele(ie).npnBeta / ele(m).Value, Node(CNo2NoNode(aNo)).Voltage)
                                RealFillAb(CNoC, bNo, ele(ie).npnBeta / ele(m).Value, Node(CNo2NoNode(bNo)).Voltage)
                            End If
                        End If
                        If m <> ie And ele(ie).npnBLabel = ele(m).L2 Then
                            If ele(m).Name = "R" Then
                                aNo = Label2CNo(ele(m).L1)
                                bNo = Label2CNo(ele(m).L2)
                                RealFillAb(CNoC, bNo, -ele(ie).npnBeta / ele(m).Value, Node(CNo2NoNode(bNo)).Voltage)
                                RealFillAb(CNoC, aNo, ele(ie).npnBeta / ele(m).Value, Node(CNo2NoNode(aNo)).Voltage)
                            End If
                        End If
                    Next m
                End If

                'Stamp 2a 
                If ele2find = 0 And ele3find > 0 Then
                End If
                'Stamp 2b
                If Node(Label2NoNode(ele(ie).npnBLabel)).Voltage = -1 Then
                    ' When the base node's Voltage is -1, the base row is overwritten, not
                    ' accumulated: 1 goes on the diagonal and b is set to npnVbe. The -1 at the
                    ' emitter column is added only if the emitter Voltage is also -1, so the row
                    ' reads VB - VE = Vbe, or VB = Vbe alone otherwise.
                    A(CNoB, CNoB) = 1
                    If Node(CNo2NoNode(CNoE)).Voltage = -1 Then
                        A(CNoB, CNoE) = -1
                    End If
                    b(CNoB) = ele(ie).npnVbe
                End If

                'Stamp 3 npn Emitter 
                If Node(Label2NoNode(ele(ie).npnELabel)).Voltage = -1 Then

                    ' The emitter row is built only when the emitter Voltage is -1. Resistors on
                    ' the emitter label follow the same 1/R and -1/R pattern as the collector row.
                    For m = 0 To NoElement
                        If m <> ie And ele(ie).npnELabel = ele(m).L1 Then
                            If ele(m).Name = "R" Then
                                A(CNoE, CNoE) = A(CNoE, CNoE) + 1 / ele(m).Value
                                RealFillAb(CNoE, ele(m).CNo2, -1 / ele(m).Value, Node(CNo2NoNode(ele(m).CNo2)).Voltage)
                            End If
                        End If
                        If m <> ie And ele(ie).npnELabel = ele(m).L2 Then
                            If ele(m).Name = "R" Then
                                A(CNoE, CNoE) = A(CNoE, CNoE) + 1 / ele(m).Value
                                RealFillAb(CNoE, ele(m).CNo1, -1 / ele(m).Value, Node(CNo2NoNode(ele(m).CNo1)).Voltage)
                            End If
                        End If
                    Next m
                    'NPN_Emiter 2
                    For m = 0 To NoElement
                        ' Base resistors then add (Beta+1)/R with signs opposite to the collector
                        ' stamp: plus at the base-side end, minus at the far end. Beta 100 and R
                        ' 10000 give +0.0101 and -0.0101. Unlike the collector's base loop, this
                        ' loop does not test ele2find.
                        If m <> ie And ele(ie).npnBLabel = ele(m).L1 Then
                            If ele(m).Name = "R" Then
                                aNo = Label2CNo(ele(m).L1)
                                bNo = Label2CNo(ele(m).L2)
                                RealFillAb(CNoE, aNo, (ele(ie).npnBeta + 1) / ele(m).Value, Node(CNo2NoNode(aNo)).Voltage)
                                RealFillAb(CNoE, bNo, -(ele(ie).npnBeta + 1) / ele(m).Value, Node(CNo2NoNode(bNo)).Voltage)
                            End If
                        End If
                        If m <> ie And ele(ie).npnBLabel = ele(m).L2 Then
                            If ele(m).Name = "R" Then
                                aNo = Label2CNo(ele(m).L1)
                                bNo = Label2CNo(ele(m).L2)
                                RealFillAb(CNoE, aNo, -(ele(ie).npnBeta + 1) / ele(m).Value, Node(CNo2NoNode(aNo)).Voltage)
                                RealFillAb(CNoE, bNo, (ele(ie).npnBeta + 1) / ele(m).Value, Node(CNo2NoNode(bNo)).Voltage)
                            End If
                        End If
                    Next m
                End If
            End If
        Next ie


    End Sub

    ''' <summary>
    ''' Wraps the arrays in a Math.NET Complex32 dense matrix and vector and solves A x = b with
    ''' Solve. Because VB names ignore case, the parameters a and b shadow the form-level A and b
    ''' inside this sub.
    ''' </summary>
    Private Sub comSolve(ByVal a(,) As Complex32, ByVal b() As Complex32, ByRef x() As Complex32)

        Dim Com_A = LinearAlgebra.Complex32.DenseMatrix.OfArray(a)
        Dim Com_b = LinearAlgebra.Complex32.DenseVector.OfArray(b)
        Dim Com_x As LinearAlgebra.Vector(Of Complex32)

        ' The matrix, right-hand side and solution are printed only when FlagPrintS is positive;
        ' zero or negative keeps the solve silent.
        If FlagPrintS > 0 Then
            Debug.Print(Com_A.ToString)
        End If
        If FlagPrintS > 0 Then
            Debug.Print(Com_b.ToString)
        End If

        Com_x = Com_A.Solve(Com_b)
        ' Since x is ByRef, the caller's variable now refers to the array from ToArray. That array
        ' is sized by the solution vector, not by whatever array was passed in.
        x = Com_x.ToArray
        If FlagPrintS > 0 Then
            Debug.Print(Com_x.ToString)
        End If
    End Sub

    Private Sub PrintVectorComplex(ByVal v() As Complex32, ByVal s As String)
        Dim i As Integer
        Debug.Print(s & "  ========== ")
        For i = 0 To v.Length - 1
            ' Each element prints as Real " - " Imaginary, where the dash is only a separator, so
            ' 3-4i prints as "3 - -4". The phase is printed divided by deg2pi. An empty array
            ' prints only the header line.
            Debug.Print(i & " Rectangular= " & v(i).Real & " - " & v(i).Imaginary & "  Polar= " & v(i).Magnitude & " - " & v(i).Phase / deg2pi)
        Next
    End Sub

    Private Sub Button21_Click(sender As System.Object, e As System.EventArgs)

    End Sub

    '=====================
    Private Function LaplaceCircuit(ByVal Flag As Integer) As String
        ' Uses the same entry layout as OpAmpCircuit, but source values are time-function text
        ' such as u(t), 10exp(-t)u(t), d(t) or 8cos(2t). Some element values are fractions written
        ' as text, like 1/3, so nothing here is numeric until the string is parsed.
        Dim sIn As String = ""

        ' Any flag that is not listed, including 6, returns an empty string without touching
        ' RefGround.
        Select Case Flag
            Case 1
                sIn &= "1  0  sV  u(t) :"
                sIn &= " 1  2  R 1 :"
                sIn &= " 2  0 C 1/3 :"
                sIn &= " 2  3 R 5 :"
                sIn &= " 3  0 L 1 "                                     'Example 14.11
                RefGround = 0

            Case 2
                sIn &= "0 1  sI  10u(t) :"
                sIn &= " 1  0  C 0.25 :"
                sIn &= " 2  1 L 1 :"
                sIn &= " 2  0 R 4 "
                RefGround = 0

            Case 3
                sIn &= "1 0  sV  10exp(-t)u(t) :"
                sIn &= " 1  2  R 10 :"
                sIn &= " 2  0 R 10 :"
                sIn &= " 0 2 sI 2d(t) :"
                ' CI entries, and the LI entries in cases 5, 13 and 14, carry two numbers after
                ' the type token, where plain C and L carry one.
                sIn &= " 0 2 CI 0.1  5 "
                RefGround = 0

            Case 4
                sIn &= "1 0  sV  75exp(-2t)u(t) :"
                sIn &= " 1  2  R 1 :"
                sIn &= " 2  0 R 2 :"
                sIn &= " 0 2 L 2 "
                RefGround = 0

            Case 5
                sIn &= "1 0  sV  10u(t) :"
                sIn &= " 1  2  R 10/3 :"
                sIn &= " 2  0 LI 5 -1 :"
                sIn &= " 0 2 CI 0.1  5 "
                RefGround = 0

            Case 7
                sIn &= "0 1  sI  10u(t) :"
                sIn &= " 1  2  L 2 :"
                sIn &= " 2 0 R 5 :"
                ' The Ccvs entries (cases 7, 8 and 13) and the Vcvs entry in case 14 carry five
                ' tokens after the type token: a number, two node labels, an element type and its
                ' value.
                sIn &= " 1  3 Ccvs 2 1 2 L 2 :"
                sIn &= " 3 0 R  5 "
                RefGround = 0

            Case 8
                sIn &= "1 0  sV  30u(t) :"
                sIn &= " 1  2  R 1 :"
                sIn &= " 2 0 R 2 :"
                sIn &= " 3 0 Ccvs 4 1 2 R 1 :"
                sIn &= " 3 2 C  1 "

                RefGround = 0
            Case 9
                sIn &= "1 0  sV  d(t) :"
                sIn &= " 1  2  R 1 :"
                sIn &= " 2 3 C 2 :"
                sIn &= " 3 0  R 2 :"
                sIn &= " 2 4 L 1 : "
                sIn &= " 0 4 R 4 "

                RefGround = 0

            Case 10
                sIn &= "1 0  sV  8cos(2t) :"
                sIn &= " 1  2  R 1 :"
                sIn &= " 2 3 L 1 : "
                sIn &= " 3 0  R 1 :"
                sIn &= " 0 2 R 1 "                                     'Example 14.13
                RefGround = 0

            Case 11
                ' Cases 11 to 14 have no sV or sI entry. Besides resistors and controlled sources,
                ' their only entries are the two-number CI or LI ones.
                sIn &= " 1  0  R 5 :"
                sIn &= " 0 1 CI 0.1 15 : "

                sIn &= " 1 2  R 8 :"
                sIn &= " 0 2 R 12 "
                RefGround = 0


            Case 12
                ' Case 12 lists two resistors, 12 and 6, across the same node pair 1 and 0, so a
                ' netlist can repeat a node pair.
                sIn &= " 1  0  R 12 :"
                sIn &= " 1  0  R 6 :"
                sIn &= " 0 2 CI 1/3 60 : "
                sIn &= " 1 2  R 8 "
                RefGround = 0

            Case 13
                sIn &= " 1  0  R 2 :"
                sIn &= " 1  2  R 4 :"
                sIn &= " 1 0  LI 0.5 10 :"
                sIn &= " 2 0  Ccvs 3 1 0 L 0.5 "
                RefGround = 0

            Case 14
                sIn &= " 1  0  LI 2 12 :"
                sIn &= " 1  2  R 1 :"
                sIn &= " 0  2  R 6 :"
                sIn &= " 3  2  R 2 :"
                sIn &= " 3 0  Vcvs 2 1 2 R 1 "
                RefGround = 0

            Case 15
                ' Cases 15 and 16 drive node 1 with sinusoidal current sources written as
                ' 10sin(2t) and 20cos(4t), each entry listing node 0 first.
                sIn &= " 0 1  sI 10sin(2t) :"
                sIn &= " 1  0  R 2 :"
                sIn &= " 1  2  R 4 :"
                sIn &= " 0  2  C 0.5 "
                RefGround = 0

            Case 16
                sIn &= " 0 1  sI 20cos(4t) :"
                sIn &= " 1  0  R 10 :"
                sIn &= " 0  2  R 6 :"
                sIn &= " 1  2  L 2 "
                RefGround = 0
        End Select

        Return sIn
    End Function

End Class
