' Builds parts of a complex-valued (phasor) nodal analysis for the circuit form. The op-amp
' routine adds rows to the shared system cA·x = cb. The transformer routines rewrite a
' mutual-inductance element into two current-controlled voltage sources, one in series with each
' coupled coil. AveragePowerCircuit supplies sample netlist strings in the text format that
' aParseEleString reads. All of them work on the shared element array ele, NoElement, the node
' table Node and the node counter IncNode. The transformer rewrite adds nodes and an element, and
' the op-amp fill walks that same element list.
Imports System.Math
Imports System.Numerics
Imports MathNet
Imports MathNet.Numerics
Imports MathNet.Numerics.LinearAlgebra.Single
Imports MathNet.Numerics.LinearAlgebra.Single.Solvers

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Applies the ideal op-amp model: no current into either input, and equal input voltages. For
    ''' each OpAmp it writes a KCL row at each input node whose voltage is not yet known. It then
    ''' uses the output's row for the input-equality constraint, because the output current is not a
    ''' separate unknown.
    ''' </summary>
    Private Sub comFillAandbFromOpAmp()
        Dim i, j, k, l, m, n, p, t, ie, iout As Integer
        Debug.Print(" comFillA and b From Opamp ===as=df=as=f=asd=f=s ")

        ' The upper bound is inclusive, so NoElement is the index of the last element, not a
        ' count.
        For i = 0 To NoElement
            If ele(i).Name = "OpAmp" Then
                ' p, m and iout index rows and columns of cA. n and ie index Node, where the code
                ' reads any voltage already fixed at the two inputs.
                p = Label2CNo(ele(i).pLabel)
                m = Label2CNo(ele(i).nLabel)
                iout = Label2CNo(ele(i).oLabel)
                n = Label2NoNode(ele(i).pLabel)
                ie = Label2NoNode(ele(i).nLabel)
                ' If another element's output drives the inverting input, no KCL row is written
                ' for that node here.
                For j = 0 To NoElement
                    If j <> i And ele(i).nLabel = ele(j).oLabel Then
                        GoTo Line5
                    End If
                Next
                ' An Empty VComplex32 marks a voltage still unknown. When m equals iout (input
                ' tied to the output, as in a follower), the row belongs to the output constraint
                ' below, so no KCL is added.
                If Node(ie).VComplex32 = Empty And m <> iout Then
                    For k = 0 To NoElement
                        If k <> i And ele(i).nLabel = ele(k).L1 Then
                            ' Only R, L, C and Z elements add current terms. Each adds admittance
                            ' 1/Z to the diagonal and passes −1/Z toward the element's far
                            ' terminal, together with that terminal's node voltage, to comFillAb.
                            ' Example: a 4-ohm R from the input to the output adds 0.25 to cA(m,m)
                            ' and sends −0.25 for the output column.
                            If ele(k).Name = "R" Or ele(k).Name = "L" Or ele(k).Name = "C" Or ele(k).Name = "Z" Then
                                cA(m, m) = cA(m, m) + 1 / ele(k).ValueComplex32
                                ' The element touches the input through L1, so its far end is
                                ' CNo2.
                                comFillAb(m, ele(k).CNo2, -1 / ele(k).ValueComplex32, Node(CNo2NoNode(ele(k).CNo2)).VComplex32)
                            End If
                        End If
                        ' This is the same case with the element reversed: it touches the input
                        ' through L2, so its far end is CNo1.
                        If k <> i And ele(i).nLabel = ele(k).L2 Then
                            If ele(k).Name = "R" Or ele(k).Name = "L" Or ele(k).Name = "C" Or ele(k).Name = "Z" Then
                                cA(m, m) = cA(m, m) + 1 / ele(k).ValueComplex32
                                comFillAb(m, ele(k).CNo1, -1 / ele(k).ValueComplex32, Node(CNo2NoNode(ele(k).CNo1)).VComplex32)
                            End If
                        End If
                    Next
                End If
Line5:
                ' The non-inverting input gets the same treatment: it is skipped when another
                ' output drives it, and otherwise gets a KCL row at p.
                For k = 0 To NoElement
                    If k <> i And ele(i).pLabel = ele(k).oLabel Then
                        GoTo Line10
                    End If
                Next
                If Node(n).VComplex32 = Empty And p <> iout Then
                    For l = 0 To NoElement
                        If l <> i And ele(i).pLabel = ele(l).L1 Then
                            If ele(l).Name = "R" Or ele(l).Name = "L" Or ele(l).Name = "C" Or ele(l).Name = "Z" Then
                                cA(p, p) = cA(p, p) + 1 / ele(l).ValueComplex32
                                comFillAb(p, ele(l).CNo2, -1 / ele(l).ValueComplex32, Node(CNo2NoNode(ele(l).CNo2)).VComplex32)
                            End If
                        End If
                        If l <> i And ele(i).pLabel = ele(l).L2 Then
                            If ele(l).Name = "R" Or ele(l).Name = "L" Or ele(l).Name = "C" Or ele(l).Name = "Z" Then
                                cA(p, p) = cA(p, p) + 1 / ele(l).ValueComplex32
                                comFillAb(p, ele(l).CNo1, -1 / ele(l).ValueComplex32, Node(CNo2NoNode(ele(l).CNo1)).VComplex32)
                            End If
                        End If
                    Next
                End If
Line10:
                ' Row iout forces V+ = V−. Here V− is known, so the row reads x(p) = V(ie).
                ' Example: with the non-inverting input at known 0 V and the inverting input
                ' unknown, the next case gives x(m) = 0.
                If Node(n).VComplex32 = Empty And Node(ie).VComplex32 <> Empty Then
                    cA(iout, p) = 1
                    cb(iout) = Node(ie).VComplex32
                End If
                If Node(n).VComplex32 <> Empty And Node(ie).VComplex32 = Empty Then
                    cA(iout, m) = 1
                    cb(iout) = Node(n).VComplex32
                End If
                ' With both inputs unknown the row reads x(p) − x(m) = 0. When both are known,
                ' this method writes nothing to row iout.
                If Node(n).VComplex32 = Empty And Node(ie).VComplex32 = Empty Then
                    cA(iout, p) = 1
                    cA(iout, m) = -1
                    cb(iout) = 0
                End If
            End If
        Next
    End Sub

#Region "Average power"
    ''' <summary>
    ''' Returns a netlist for the chosen sample circuit. Each entry reads as two node numbers, a
    ''' type and its value, and entries are separated by colons. Any Flag without a Case returns an
    ''' empty string.
    ''' </summary>
    Private Function AveragePowerCircuit(ByVal Flag As Integer) As String ' first circuits of the Book
        Dim buf As String
        buf = ""
        Select Case Flag
            Case 1
                ' Source values are written as an amplitude, a multiplier of w and an optional
                ' phase, for example 5cos(1w+30).
                buf = buf + "1  0  acV      5cos(1w+30) :" + " "
                buf = buf + " 1  2  R 4 :"
                buf = buf + " 2  0 C 0.5 :"
                ' Only cases 1 to 7 set RefGround; the later cases leave it as it was.
                RefGround = 0
            Case 2
                buf = buf + "1  0  acV      320cos(1w+45) :" + " "
                buf = buf + " 1  2  R 3 :"
                buf = buf + " 2  0 L 1 :"
                RefGround = 0
            Case 3
                buf = buf + " 0 1  acI     4cos(1w) :" + " "
                buf = buf + " 1  2  R 20 :"
                buf = buf + " 2  0 L 10 :"
                buf = buf + " 2  3 C 0.2 :"
                buf = buf + "3  0  acV      60cos(1w+30) :" + " "
                RefGround = 0
            Case 4
                buf = buf + " 1 0   acV     40cos(1w) :" + " "
                buf = buf + " 1  2  R 8 :"
                buf = buf + " 2  0 C 0.5 :"
                buf = buf + " 2  3 L 4 :"
                buf = buf + "3  0  acV  20cos(1w+90) :" + " "
                RefGround = 0
            Case 5
                buf = buf + " 1 0 acV  10cos(1w) :" + " "
                buf = buf + " 2 1 R 4 :"
                buf = buf + " 2 3 R 8 :"
                buf = buf + " 0  3 C 0.16666666666 :"
                buf = buf + " 2 4 L 5 :"
                buf = buf + " 4 0 Thevenin "
                RefGround = 0
            Case 6
                buf = buf + " 0 1 R 8 :"
                buf = buf + " 2 1 C 0.25 :"
                buf = buf + " 0 2 acI  12cos(1w) :" + " "
                buf = buf + " 2 3 L 10 :"
                buf = buf + " 0  3 R 5 :"
                buf = buf + " 3 0 Thevenin "
                RefGround = 0
            Case 7 ' Ex 4-9 page 306
                buf = buf + " 1 0 acV  12cos(1w) :" + " "
                buf = buf + " 2 1 C 0.25 :"
                buf = buf + " 2 3 L 5 :"
                ' These entries are already in the form comTransformerM produces: a node pair,
                ' Ccvs, a value text, a controlling node pair, and the coil as L with its value.
                buf = buf + " 0 3 Ccvs j3 4 5  L 6 :"
                buf = buf + " 4 0 Ccvs j3 2 3   L 5 :"
                buf = buf + " 5 4  L 6 :"
                buf = buf + " 5 0  R 12 :"
                RefGround = 0
            Case 107 ' Ex 4-9 page 306
                buf = buf + " 1 0 acV  12cos(1w) :" + " "
                buf = buf + " 2 1 C 0.25 :"
                buf = buf + " 0 2 L 5 :"
                buf = buf + " 5 0  L 6 :"
                buf = buf + " 5 0  R 12 :"
                ' An M entry gives its two nodes, a coupling value, and then four terminal numbers
                ' that name the two coils' ends. Here 2 0 and 0 5 match the L elements between 0–2
                ' and 5–0 above.
                buf = buf + " 2 5  M 3  2 0 0 5 :"
            Case 108 ' Ex 6-2 page 414
                buf = buf + " 1 0 acV  200cos(1w+45) :" + " "
                buf = buf + " 2 1 R 4 :"
                buf = buf + " 0 2 L 8 :"
                buf = buf + " 5 0  L 5 :"
                buf = buf + " 5 0  R 10 :"
                buf = buf + " 2 0  M 1  2 0 0 5:"
            Case 109 ' Ex 6-6 page 418
                buf = buf + " 1 0 acV  100cos(1w+0) :" + " "
                buf = buf + " 2 1 R 4 :"
                buf = buf + " 3 2 C 0.33333333333 :"
                buf = buf + " 3 0  L 6 :"
                buf = buf + " 3 4  L 8 :"
                buf = buf + " 4 0  R 5 :"
                buf = buf + " 3 4  M 2  3 0 3 4:"
            Case 110 ' Ex 6-8 page 420
                buf = buf + " 1 0 acV  100cos(1w+60) :" + " "
                buf = buf + " 2 1 R 5 :"
                buf = buf + " 3 2 L 2 :"
                buf = buf + " 3 0  L 6 :"
                buf = buf + " 3 0  C 0.25 :"
                buf = buf + " 2  0   M 3  2 3 3 0:"
            Case 111 ' Ex 6-8 page 420.
                buf = buf + " 1 0 acV  60cos(4w+30) :" + " "
                buf = buf + " 2 1 R 10 :"
                buf = buf + " 2 0 L 5 :"
                buf = buf + " 3 0  L 4 :"
                buf = buf + " 3 0  C 0.0625 :"
                buf = buf + " 2  0   M 2.5  2 0 3 0:"
            Case 112 ' Ex 8-7 page 532.
                buf = buf + " 1 0 acV  100cos(2w) :" + " "
                buf = buf + " 2 1 R 4 :"
                buf = buf + " 2 3 C 0.125 :"
                buf = buf + " 3 0  L 2 :"
                buf = buf + " 4 0  L 1 :"
                buf = buf + " 4 0 R 2 :"
                buf = buf + " 3 4   M 1  3 0 4 0:"
            Case 113 ' Ex 8-12 page 537. with ideal transformaer 25 to 1
                buf = buf + " 1 0 acV  50cos(1w+60) :" + " "
                buf = buf + " 2 1 R 60 :"
                buf = buf + " 2 3 C 0.01 :"
                buf = buf + " 3 0  L 20 :"
                buf = buf + " 4 0  L 40 :"
                buf = buf + " 4 5  R 30 :"
                buf = buf + " 5 6  L 40 :"
                buf = buf + " 6 7  R 80 :"
                buf = buf + " 7 0  L 60 :"
                buf = buf + " 3 4   M 5  3 0 4 0:"
            Case 114 ' Ex 8-13 page 539.
                buf = buf + " 1 0 acV  40cos(1w) :" + " "
                buf = buf + " 2 1 R 4 :"
                buf = buf + " 2 0  L 8 :"
                buf = buf + " 3 0  L 10 :"
                buf = buf + " 4 3  C 0.166666666666 :"
                buf = buf + " 4 5  R 6 :"
                buf = buf + " 5 0  L 4 :"
                buf = buf + " 2 0   M 3  2 0 3 0:"
            Case 115 ' Ex 8-14 page 539.
                buf = buf + " 1 0 acV  60cos(1w+90) :" + " "
                buf = buf + " 2 1 R 4 :"
                buf = buf + " 2 0  L 8 :"
                buf = buf + " 3 0  L 5 :"
                buf = buf + " 3 0  R 10 :"
                buf = buf + " 2 0   M 1  2 0 3 0:"
            Case 117 ' Ex 8-16 page 541. p228 Fitzgerald
                buf = buf + " 1 0 acV  120cos(1w) :" + " "
                buf = buf + " 2 1 R 4 :"
                buf = buf + " 2 3  C 0.16666666666 :"
                buf = buf + " 3 0  L 10000 :"
                buf = buf + " 4 0  L 40000 :"
                buf = buf + " 4 0 R 20 :"
                buf = buf + " 0 4   M 20000  3 0 0 4:"
            Case 118 ' Ex 8-16 page 541. p228 Fitzgerald
                buf = buf + " 1 0 acV  240cos(1w) :" + " "
                buf = buf + " 2 1 R 2 :"
                buf = buf + " 2 0  L 10000 :"
                buf = buf + " 3 0  L 160000 :"
                buf = buf + " 3 4 R 16 :"
                buf = buf + " 4 0 C 0.04166666666 :"
                buf = buf + " 2 0   M 40000  2 0 0 3:"
            Case 119 ' Ex 8-18 page 544. p228 Fitzgerald
                buf = buf + " 1 0 acV  120cos(1w) :" + " "
                buf = buf + " 2 1 R 20 :"
                buf = buf + " 2 3  L 40000 :"
                buf = buf + " 3 4  L 10000 :"
                buf = buf + " 3 0 R 30 :"
                buf = buf + " 4 0 R 10 :"
                buf = buf + " 2 3   M 20000  3 2 4 3:"
            Case 120 ' Ex 8-18 page 544. 
                buf = buf + " 1 0 acV  120cos(1w) :" + " "
                buf = buf + " 2 1 R 4 :"
                buf = buf + " 2 0  L 10000 :"
                buf = buf + " 3 0  L 40000 :"
                buf = buf + " 3 4 R 2 :"
                buf = buf + " 4 0 R 8 :"
                buf = buf + " 2 4 R 8 :"
                buf = buf + " 2 0  M 20000  2 0 0 3:"
            Case 124
                buf = buf + " 1 0 acV  120cos(1w+30) :" + " "
                buf = buf + " 0 2  L 250000 :"
                buf = buf + " 1 0  L 40000 :"
                buf = buf + " 2 3 R 8 :"
                buf = buf + " 3 0 L 6 :"
                buf = buf + " 1 2  M 100000  1 0 0 2:"
        End Select
        Return buf

    End Function
#End Region

    ''' <summary>
    ''' Replaces mutual-inductance element M with two current-controlled voltage sources. Each
    ''' source is put in series with one coil and driven by the other coil's current. The M
    ''' element's L1 (t) must be a terminal of the first coil and its L2 (b) a terminal of the
    ''' second coil. CIn/COut must match two existing L elements, because the coil indices and ends
    ''' found below are used without a check.
    ''' </summary>
    Private Sub comTransformerM(ByVal M As Integer)
        Dim j, a, b, c, d, e, f, g, iM1, iCoil1, iCoil2, t As Integer
        Dim ValM1, ValM2, M1 As Double
        Dim TxtM1, buf As String

        ' Slot 99 holds a scratch copy of the M element, so the terminal data stays readable after
        ' ele(M) is overwritten below; any element stored at 99 is replaced.
        iM1 = 99
        ele(iM1) = ele(M)

        t = ele(iM1).L1
        b = ele(iM1).L2
        M1 = ele(iM1).Value
        TxtM1 = ele(iM1).ValueText

        ' Finds each coil in either orientation. a and c end up as the coil ends at CIn1/CIn2, and
        ' d and e as the ends at COut1/COut2, whichever way round the L was entered.
        For j = 0 To NoElement
            If ele(j).Name <> "L" Then
                GoTo Line1
            End If
            If ele(j).L1 = ele(iM1).CIn1 And ele(j).L2 = ele(iM1).COut1 Then
                iCoil1 = j
                a = ele(j).L1
                d = ele(j).L2
                ValM1 = ele(j).Value
            End If
            If ele(j).L2 = ele(iM1).CIn1 And ele(j).L1 = ele(iM1).COut1 Then
                iCoil1 = j
                a = ele(j).L2
                d = ele(j).L1
                ValM1 = ele(j).Value
            End If
            If ele(j).L1 = ele(iM1).CIn2 And ele(j).L2 = ele(iM1).COut2 Then
                iCoil2 = j
                c = ele(j).L1
                e = ele(j).L2
                ValM2 = ele(j).Value
            End If
            If ele(j).L2 = ele(iM1).CIn2 And ele(j).L1 = ele(iM1).COut2 Then
                iCoil2 = j
                c = ele(j).L2
                e = ele(j).L1
                ValM2 = ele(j).Value
            End If
Line1:

        Next


        ' Two fresh nodes are made: f will split coil 1 from its source, and g will split coil 2
        ' from its source.
        IncNode = IncNode + 1
        f = IncNode

        IncNode = IncNode + 1
        g = IncNode

        buf = ""
        ' The first source goes into coil 2's branch. Coil 2's end that is not b is moved to g,
        ' and the source spans g and that old end. Its control pair is coil 1's ends, with coil
        ' 1's non-t end renamed to f to match the rewiring done further down.
        If a = t Then
            d = f
            If b = ele(iCoil2).L1 Then
                ' Str puts a leading space before non-negative numbers, so the node fields stay
                ' separated.
                buf = Str(g) + " " + Str(ele(iCoil2).L2)
                ele(iCoil2).L2 = g
                Debug.Print(" as 11 ")
            Else
                buf = Str(g) + " " + Str(ele(iCoil2).L1)
                ele(iCoil2).L1 = g
                Debug.Print(" as 12 ")
            End If
            buf = buf + " Ccvs  " + TxtM1 + " " + Str(a) + "  " + Str(d) + " L " + Str(ValM1)
        Else
            a = f
            If b = ele(iCoil2).L1 Then
                buf = Str(ele(iCoil2).L2) + "  " + Str(g)
                ele(iCoil2).L2 = g
                Debug.Print(" as 13 ")
            Else
                buf = Str(ele(iCoil2).L1) + "  " + Str(g)
                ele(iCoil2).L1 = g
                Debug.Print(" as 14 ")
            End If
            buf = buf + " Ccvs  " + TxtM1 + " " + Str(a) + "  " + Str(d) + " L " + Str(ValM1)
        End If

        ' Parsing into ele(M) overwrites the M element itself, so the element count does not grow
        ' for this first source.
        Call aParseEleString(buf, ele(M))

        ele(M).M2RLC = "L"
        buf = ""

        ' The second source mirrors the first: it sits in coil 1's branch between f and coil 1's
        ' non-t end, and is controlled by coil 2's current through its ends renamed with g. Coil 2
        ' was already rewired above, but only coil 1 is read here.
        If c = b Then
            e = g
            If t = ele(iCoil1).L1 Then
                buf = Str(f) + " " + Str(ele(iCoil1).L2)
                ele(iCoil1).L2 = f
                Debug.Print(" as 21 ")
            Else
                buf = Str(f) + " " + Str(ele(iCoil1).L1)
                ele(iCoil1).L1 = f
                Debug.Print(" as 22 ")
            End If
            buf = buf + " Ccvs  " + TxtM1 + " " + Str(c) + "  " + Str(e) + " L " + Str(ValM2)
        Else
            c = g
            If t = ele(iCoil1).L1 Then
                Debug.Print(" as 23 ")
                buf = Str(ele(iCoil1).L2) + "  " + Str(f)
                ele(iCoil1).L2 = f
            Else
                Debug.Print(" as 24 ")
                buf = Str(ele(iCoil1).L1) + "  " + Str(f)
                ele(iCoil1).L1 = f
            End If
            buf = buf + " Ccvs  " + TxtM1 + " " + Str(c) + "  " + Str(e) + " L " + Str(ValM2)
        End If

        ' The second source is appended as a new element, so each call raises NoElement by one and
        ' IncNode by two.
        NoElement = NoElement + 1
        Call aParseEleString(buf, ele(NoElement))
        ele(NoElement).M2RLC = "L"

    End Sub

#Region "PhasorTrans"

    ''' <summary>
    ''' Phasor-domain form of comTransformerM. The coils are Z elements, and each source carries
    ''' the coil's impedance text instead of an L value. No M2RLC tag is set here.
    ''' </summary>
    Private Sub phasorTransformerM(ByVal M As Integer)
        Dim j, a, b, c, d, e, f, g, iM1, iCoil1, iCoil2, t As Integer
        Dim M1 As Double
        Dim TxtM1, buf As String
        Dim z1, z2 As Double
        Dim TxtZ1, TxtZ2 As String
        iM1 = 99
        ele(iM1) = ele(M)

        t = ele(iM1).L1
        b = ele(iM1).L2
        M1 = ele(iM1).Value
        TxtM1 = ele(iM1).ValueText
        TxtZ1 = ""
        TxtZ2 = ""
        ' Only Z elements are searched here, in place of L elements.
        For j = 0 To NoElement
            If ele(j).Name <> "Z" Then
                GoTo Line1
            End If

            ' A Z with a positive real part or a negative imaginary part is skipped. Only
            ' impedances with no resistive part and a non-negative reactance are accepted as
            ' coils.
            If ele(j).ValueComplex32.Real > 0 Or ele(j).ValueComplex32.Imaginary < 0 Then
                GoTo Line1
            End If
            If ele(j).L1 = ele(iM1).CIn1 And ele(j).L2 = ele(iM1).COut1 Then
                iCoil1 = j
                a = ele(j).L1
                d = ele(j).L2
                z1 = ele(j).Value
                TxtZ1 = ele(j).ValueText
            End If
            If ele(j).L2 = ele(iM1).CIn1 And ele(j).L1 = ele(iM1).COut1 Then
                iCoil1 = j
                a = ele(j).L2
                d = ele(j).L1
                z1 = ele(j).Value
                TxtZ1 = ele(j).ValueText
            End If
            If ele(j).L1 = ele(iM1).CIn2 And ele(j).L2 = ele(iM1).COut2 Then
                iCoil2 = j
                c = ele(j).L1
                e = ele(j).L2
                z2 = ele(j).Value
                TxtZ2 = ele(j).ValueText
            End If

            If ele(j).L2 = ele(iM1).CIn2 And ele(j).L1 = ele(iM1).COut2 Then
                iCoil2 = j
                c = ele(j).L2
                e = ele(j).L1
                z2 = ele(j).Value
                TxtZ2 = ele(j).ValueText
            End If

Line1:
        Next

        ' These fresh nodes come from the same IncNode counter as in comTransformerM, so node
        ' numbers stay unique across both routines.
        IncNode = IncNode + 1
        f = IncNode

        IncNode = IncNode + 1
        g = IncNode

        buf = ""
        If a = t Then
            d = f
            If b = ele(iCoil2).L1 Then
                buf = Str(g) + " " + Str(ele(iCoil2).L2)
                ele(iCoil2).L2 = g
                Debug.Print(" as 11 ")
            Else
                buf = Str(g) + " " + Str(ele(iCoil2).L1)
                ele(iCoil2).L1 = g
                Debug.Print(" as 12 ")
            End If
            buf = buf + " Ccvs  " + TxtM1 + " " + Str(a) + "  " + Str(d) + " Z " + TxtZ1
        Else
            a = f
            If b = ele(iCoil2).L1 Then
                buf = Str(ele(iCoil2).L2) + "  " + Str(g)
                ele(iCoil2).L2 = g
                Debug.Print(" as 13 ")
            Else
                buf = Str(ele(iCoil2).L1) + "  " + Str(g)
                ele(iCoil2).L1 = g
                Debug.Print(" as 14 ")
            End If
            buf = buf + " Ccvs  " + TxtM1 + " " + Str(a) + "  " + Str(d) + " Z " + TxtZ1
        End If

        ' As in the time-domain version, the first source overwrites the mutual element in slot M.
        Call aParseEleString(buf, ele(M))

        buf = ""

        If c = b Then
            e = g
            If t = ele(iCoil1).L1 Then
                buf = Str(f) + " " + Str(ele(iCoil1).L2)
                ele(iCoil1).L2 = f
                Debug.Print(" as 21 ")
            Else
                buf = Str(f) + " " + Str(ele(iCoil1).L1)
                ele(iCoil1).L1 = f
                Debug.Print(" as 22 ")
            End If
            buf = buf + " Ccvs  " + TxtM1 + " " + Str(c) + "  " + Str(e) + " Z " + TxtZ2
        Else
            c = g
            If t = ele(iCoil1).L1 Then
                Debug.Print(" as 23 ")
                buf = Str(ele(iCoil1).L2) + "  " + Str(f)
                ele(iCoil1).L2 = f
            Else
                Debug.Print(" as 24 ")
                buf = Str(ele(iCoil1).L1) + "  " + Str(f)
                ele(iCoil1).L1 = f
            End If
            buf = buf + " Ccvs  " + TxtM1 + " " + Str(c) + "  " + Str(e) + " Z " + TxtZ2
        End If

        ' The second source is appended, which raises NoElement by one.
        NoElement = NoElement + 1
        Call aParseEleString(buf, ele(NoElement))

    End Sub
#End Region


#Region "Buttons "

    Private Sub Button22_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' Prints NModify's result to the debug output for sample values of both signs, from about 1e-7
    ''' up to over 1000 in magnitude, including one just past −1.
    ''' </summary>
    Private Sub Button25_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim a As Double
        a = -234.89111
        Debug.Print(NModify(a))
        a = 1450.12
        Debug.Print(NModify(a))
        a = -0.1
        Debug.Print(NModify(a))
        a = -0.0009701424
        Debug.Print(NModify(a))

        a = 0.00000009701424
        Debug.Print(NModify(a))

        a = -1.0009701424
        Debug.Print(NModify(a))


    End Sub

#End Region


End Class
