' Computes, once node voltages are known, each circuit element's current, voltage drop and power,
' and stores them on the shared ele() array, reading node values through Label2NoNode.
' LaplaceCalculateElementCurrent works in two passes. The first pass sets passive and
' current-controlled elements from their own terminal voltages, and sets transistor and op-amp
' currents by summing the currents of neighbouring elements. The second pass sets sV, Ccvs and
' Vcvs by KCL at their L1 node, reusing first-pass currents. LaplaceCalculateElementVoltageDrop
' multiplies those CLs values by each drop, so the current routine has to run first. The three
' menu handlers are standalone exercises of Math.NET root finding, dense linear solving and
' polynomial arithmetic, with results printed to debug output.
Imports System.Math
Imports System.Numerics
Imports MathNet.Numerics
Imports MathNet.Numerics.LinearAlgebra
Imports MathNet.Numerics.LinearAlgebra.Double

Partial Public Class Form1
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Fills CLs for every used element and, for transistors, accumulates Current. Loops run 0 To
    ''' NoElement inclusive, so NoElement is the last valid index, not a count.
    ''' </summary>
    Private Sub LaplaceCalculateElementCurrent()
        ' n1 and n2 are reused as node indexes for controlled sources in both passes. The branch
        ' for npn depends on nb as it stands after CheckR2Transistor.
        Dim n1 As Integer, n2 As Integer, na As Integer, nb As Integer, nc As Integer

        Debug.Print(" To calculate element current ========================================= ")

        ' First pass. Unused slots get NDPEmpty so later readers of CLs do not see a stale value.
        For i = 0 To NoElement
            If (ele(i).Used = False) Then
                ele(i).CLs = NDPEmpty
            Else
                ' With nb > 0, the npn current is the sum of resistor currents flowing into the
                ' base label. Otherwise it is the collector-side resistor current divided by
                ' npnBeta. These sums use the scalar Voltage values, not VLs, and are added onto
                ' the existing Current.
                If (ele(i).Name = "npn") Then
                    Call CheckR2Transistor(i, na, nb, nc)
                    If (nb > 0) Then
                        For k As Integer = 0 To NoElement
                            ' Jumping to the labelled Next skips unused slots, acting as Continue
                            ' For.
                            If Not ele(k).Used Then GoTo 2
                            If i <> k And (ele(k).Name = "R") Then
                                ' A resistor whose L1 sits on the base carries (V(L2) - V(L1)) / R
                                ' into it. For example, V(L2) = 5, V(L1) = 0.7 and R = 1000 give
                                ' 4.3 mA.
                                If ele(i).npnBLabel = ele(k).L1 Then
                                    ele(i).Current = ele(i).Current + (node(Label2NoNode(ele(k).L2)).Voltage - node(Label2NoNode(ele(k).L1)).Voltage) / ele(k).Value
                                End If
                                ' When the resistor is reversed, the operands swap so the term
                                ' still counts current flowing into the base.
                                If ele(i).npnBLabel = ele(k).L2 Then
                                    ele(i).Current = ele(i).Current + (node(Label2NoNode(ele(k).L1)).Voltage - node(Label2NoNode(ele(k).L2)).Voltage) / ele(k).Value
                                End If
                            End If
2:                          Next
                    Else
                        For k As Integer = 0 To NoElement
                            If Not ele(k).Used Then GoTo 3
                            If i <> k And (ele(k).Name = "R") Then
                                If ele(i).npnCLabel = ele(k).L1 Then
                                    ele(i).Current = ele(i).Current + (node(Label2NoNode(ele(k).L2)).Voltage - node(Label2NoNode(ele(k).L1)).Voltage) / ele(k).Value
                                End If
                                If ele(i).npnCLabel = ele(k).L2 Then
                                    ele(i).Current = ele(i).Current + (node(Label2NoNode(ele(k).L1)).Voltage - node(Label2NoNode(ele(k).L2)).Voltage) / ele(k).Value
                                End If
                            End If
3:                          Next
                        ' Converts the summed collector current to base current. For example, 2 mA
                        ' with npnBeta = 100 gives 20 µA.
                        ele(i).Current = ele(i).Current / ele(i).npnBeta
                    End If
                End If
                ' The pnp case sums resistor currents into pnpBLabel the same way, with no
                ' CheckR2Transistor call and no beta division.
                If (ele(i).Name = "pnp") Then
                    For k As Integer = 0 To NoElement
                        If Not ele(k).Used Then GoTo 4
                        If i <> k And (ele(k).Name = "R") Then
                            If ele(i).pnpBLabel = ele(k).L1 Then
                                ele(i).Current = ele(i).Current + (node(Label2NoNode(ele(k).L2)).Voltage - node(Label2NoNode(ele(k).L1)).Voltage) / ele(k).Value
                            End If
                            If ele(i).pnpBLabel = ele(k).L2 Then
                                ele(i).Current = ele(i).Current + (node(Label2NoNode(ele(k).L1)).Voltage - node(Label2NoNode(ele(k).L2)).Voltage) / ele(k).Value
                            End If
                        End If
4:                      Next
                End If
                ' Op-amp output current is the total current leaving oLabel into every attached
                ' two-terminal element of the listed kinds. It starts from zero so that only these
                ' terms count.
                If (ele(i).Name = "OpAmp") Then
                    ele(i).CLs = NDPZero
                    For k As Integer = 0 To NoElement
                        If Not ele(k).Used Then GoTo 5
                        If i <> k And (ele(k).Name = "R" Or ele(k).Name = "L" Or ele(k).Name = "C" Or ele(k).Name = "CI" Or ele(k).Name = "LI" Or ele(k).Name = "S" Or ele(k).Name = "Z") Then
                            If (ele(i).oLabel = ele(k).L1) Then
                                ' With the output on L1, the current leaving through the element
                                ' is (V(L1) - V(L2)) / ValueLs.
                                ele(i).CLs = ele(i).CLs + ((node(Label2NoNode(ele(k).L1)).VLs - node(Label2NoNode(ele(k).L2)).VLs) / ele(k).ValueLs)
                            End If
                            ' With the output on L2, the operands swap so the term is still
                            ' current leaving the output.
                            If (ele(i).oLabel = ele(k).L2) Then
                                node(Label2NoNode(ele(k).L2)).VLs.Print(" L2 Vls= ")
                                node(Label2NoNode(ele(k).L1)).VLs.Print(" L1 VLs= ")
                                ele(i).CLs.Print(" CLs= ")
                                ele(i).CLs = ele(i).CLs + ((node(Label2NoNode(ele(k).L2)).VLs - node(Label2NoNode(ele(k).L1)).VLs) / ele(k).ValueLs)
                            End If
                        End If
5:                      Next
                End If
                ' An independent current source's current is simply its value.
                If (ele(i).Name = "sI") Then
                    ele(i).CLs = ele(i).ValueLs
                    ele(i).CLs.Print("sI= ")
                End If
                If (ele(i).Name = "C") Then
                    ' The capacitor current is (drop - initial-condition term) / impedance. The
                    ' term comes from LaplaceC2Ls applied to 1 / ValueInI, and it is subtracted
                    ' only when ValueInIpreset is nonzero.
                    Dim vc As NDPolynomial = node(Label2NoNode(ele(i).L1)).VLs - node(Label2NoNode(ele(i).L2)).VLs
                    If (ele(i).ValueInIpreset <> 0) Then
                        Dim vc0 As NDPolynomial = LaplaceC2Ls(1 / ele(i).ValueInI)
                        vc -= vc0
                    End If
                    ele(i).ValueLs.Print(ele(i).NameBack)

                    ele(i).CLs = vc / ele(i).ValueLs
                    ele(i).CLs.Simple()
                    ele(i).CLs.Print(" CLs= ")
                End If
                ' The inductor current is drop / ValueLs plus a LaplaceC2Ls term built from 1 /
                ' ValueInIpreset. When the preset is zero, Li0 stays the zero polynomial and only
                ' the drop term remains.
                If (ele(i).Name = "L") Then
                    Dim vc As NDPolynomial = node(Label2NoNode(ele(i).L1)).VLs - node(Label2NoNode(ele(i).L2)).VLs
                    If ele(i).NameBack = "LI" Then
                        vc.Print("xxxx  voltagedrop = ")
                    End If
                    ele(i).ValueLs.Print(ele(i).NameBack)
                    ele(i).ValueLs.Print("ValueLs")
                    Dim Li0 = New NDPolynomial(0.0)
                    If (ele(i).ValueInIpreset <> 0) Then
                        Li0 = LaplaceC2Ls(1 / ele(i).ValueInIpreset)
                        Li0.Print("ele.valuIni= ")
                    End If
                    ele(i).CLs = vc / ele(i).ValueLs + Li0
                    ele(i).CLs.Simple()
                    ele(i).CLs.Print(" CLs= ")
                End If
                ' Ohm's law on polynomials. Current flows from L1 to L2, so a positive result
                ' means V(L1) > V(L2).
                If (ele(i).Name = "R" Or ele(i).Name = "Z" Or ele(i).Name = "S") Then
                    ele(i).ValueLs.Print(" R= ")
                    ele(i).CLs = (node(Label2NoNode(ele(i).L1)).VLs - node(Label2NoNode(ele(i).L2)).VLs) / ele(i).ValueLs
                    ele(i).CLs.Simple()
                End If
                ' Divides the control-node voltage difference by depZLs to get the controlling
                ' current, then scales it by the gain ValueLs. For example, a drop of 2, depZLs of
                ' 4 and gain of 3 give 1.5.
                If (ele(i).Name = "Cccs") Then
                    n1 = Label2NoNode(ele(i).CccsLabel1)
                    n2 = Label2NoNode(ele(i).CccsLabel2)
                    ele(i).CLs = (node(n1).VLs - node(n2).VLs) * ele(i).ValueLs / ele(i).depZLs
                End If
                ' The output current is the gain ValueLs times the voltage between the two control
                ' labels.
                If (ele(i).Name = "Vccs") Then
                    n1 = Label2NoNode(ele(i).VccsLabel1)
                    n2 = Label2NoNode(ele(i).VccsLabel2)
                    ele(i).CLs = (node(n1).VLs - node(n2).VLs) * ele(i).ValueLs
                End If
            End If
        Next
        ' find element sV Ccv CVv, which indepenent 
        For i = 0 To NoElement
            ' Second pass, run only after every first-pass CLs is set, because it reads
            ' neighbours' CLs. A Ccvs or Vcvs neighbour contributes the CLs it holds at that
            ' moment, which for a lower index is already its second-pass value.
            If Not ele(i).Used Then GoTo 10
            If (ele(i).Name = "sV" Or ele(i).Name = "Ccvs" Or ele(i).Name = "Vcvs") Then
                ' Starting value onto which each KCL term below is added.
                ele(i).CLs = New NDPolynomial(1.0, "0", "1")
                ' Each source's current is found by KCL at its L1 node, adding the current of
                ' every used element attached to that node.
                For k As Integer = 0 To NoElement
                    If i <> k And ele(k).Used Then
                        ' When the neighbour's L1 shares this node, passive current (V1 - V2) / Z
                        ' leaving through it is added. An sI, Cccs or Vccs value is added, while a
                        ' Ccvs or Vcvs current is subtracted. Simple() is applied only after
                        ' passive terms in this branch.
                        If ele(i).L1 = ele(k).L1 Then
                            Select Case ele(k).Name
                                Case "R", "C", "L", "Z", "S"
                                    n1 = Label2NoNode(ele(k).L1)
                                    n2 = Label2NoNode(ele(k).L2)
                                    ele(i).CLs = ele(i).CLs + (node(n1).VLs - node(n2).VLs) / ele(k).ValueLs
                                    ele(i).CLs.Simple()
                                Case "sI"
                                    ele(i).CLs = ele(i).CLs + ele(k).ValueLs
                                Case "Cccs"
                                    ele(i).CLs = ele(i).CLs + ele(k).CLs
                                Case "Vccs"
                                    ele(i).CLs = ele(i).CLs + ele(k).CLs
                                Case "Ccvs"
                                    ele(i).CLs = ele(i).CLs - ele(k).CLs
                                Case "Vcvs"
                                    ele(i).CLs = ele(i).CLs - ele(k).CLs
                            End Select
                        End If
                        ' When the neighbour's L2 is on the node, every sign is the reverse of the
                        ' L1 case, because the same element current now flows toward this node.
                        If ele(i).L1 = ele(k).L2 Then
                            Select Case ele(k).Name
                                Case "R", "L", "C", "Z", "S"
                                    n1 = Label2NoNode(ele(k).L1)
                                    n2 = Label2NoNode(ele(k).L2)
                                    ele(i).CLs = ele(i).CLs + (node(n2).VLs - node(n1).VLs) / ele(k).ValueLs
                                Case "sI"
                                    ele(i).CLs = ele(i).CLs - ele(k).ValueLs
                                Case "Cccs"
                                    ele(i).CLs = ele(i).CLs - ele(k).CLs
                                Case "Vccs"
                                    ele(i).CLs = ele(i).CLs - ele(k).CLs
                                Case "Ccvs"
                                    ele(i).CLs = ele(i).CLs + ele(k).CLs
                                Case "Vcvs"
                                    ele(i).CLs = ele(i).CLs + ele(k).CLs
                            End Select
                        End If
                    End If
                Next
            End If
10:         Next
    End Sub

    ''' <summary>
    ''' Resets PowerLs and VDropLs to zero for every slot, including unused ones, before skipping
    ''' those. Power is CLs times drop. For example, a current of 2 and a drop of 3 give 6.
    ''' </summary>
    Private Sub LaplaceCalculateElementVoltageDrop()
        Debug.Print(" To calculate elemetn VoltageDrop ============================ ")
        For i As Integer = 0 To NoElement
            ele(i).PowerLs = NDPZero
            ele(i).VDropLs = NDPZero
            If Not ele(i).Used Then GoTo 4
            If (ele(i).Name = "R" Or ele(i).Name = "L" Or ele(i).Name = "C" Or ele(i).Name = "Z" Or ele(i).Name = "S") Then
                ele(i).VDropLs = node(Label2NoNode(ele(i).L1)).VLs - node(Label2NoNode(ele(i).L2)).VLs
                ele(i).PowerLs = ele(i).CLs * ele(i).VDropLs
            ElseIf (ele(i).Name = "sV") Then
                ' For sV, the drop is the source value itself rather than a node difference.
                ele(i).VDropLs = ele(i).ValueLs
                ele(i).PowerLs = ele(i).CLs * ele(i).VDropLs
            End If
4:          Next
    End Sub

    ' run bisection algorithm find root, sign change
    Private Sub RootFindingToolStripMenuItem_Click(sender As Object, e As EventArgs)
        ' x² - 2 changes sign on [0, 2], so bisection converges to about 1.41421.
        Dim a = RootFinding.Bisection.FindRoot(Function(x) x * x - 2, 0, 2)
        Debug.Print(a)

        ''bisection algorithm, no sign change
        Dim c As Double
        Dim root As Double
        ' e^x + 2x is positive at both 0 and 2.5, so the interval holds no sign change. The
        ' Boolean result is stored in the Double c.
        c = RootFinding.Bisection.TryFindRoot(Function(x) Math.Exp(x) + 2 * x, 0, 2.5, 1.0E-8, 100, root)
        Debug.Print(root)

        ''cubic root solving
        Dim r As Object, item1, item2, item3 As Double
        ' RealRoots(a0, a1, a2) solves x³ + a2x² + a1x + a0. Here that is x³ - 4x² + x + 6 =
        ' (x+1)(x-2)(x-3), with roots -1, 2 and 3. The tuple is read through late binding on
        ' Object.
        r = RootFinding.Cubic.RealRoots(6, 1, -4)
        item1 = r.item1
        item2 = r.item2
        item3 = r.item3
        Debug.Print(CStr(item1) + "  " + CStr(item2) + "  " + CStr(item3))


        ' Roots takes coefficients from constant to cubic, here x³ - x. Its roots -1, 0 and 1 come
        ' back as Complex values.
        Dim s As Object = RootFinding.Cubic.Roots(0, -1, 0, 1)
        Debug.Print(s.item1.ToString())
        Debug.Print(s.item2.ToString())
        Debug.Print(s.item3.ToString())
        ' The root is converted to System.Numerics.Complex and then to the single-precision
        ' Complex32.
        Dim ri As Numerics.Complex = CType(s.item2, Numerics.Complex)
        Debug.Print(ri.ToString())
        Dim ri2 As MathNet.Numerics.Complex32 = CType(ri, MathNet.Numerics.Complex32)
        Debug.Print(ri2.ToString())
    End Sub

    ''' <summary>
    ''' Builds [[5,1],[3,4]] three ways. bb refers to the same array as aa, and m is filled element
    ''' by element.
    ''' </summary>
    Private Sub LinearAlgebraToolStripMenuItem_Click(sender As Object, e As EventArgs)
        Dim aa = New Double(1, 1) {}
        aa(0, 0) = 5
        aa(0, 1) = 1
        aa(1, 0) = 3
        aa(1, 1) = 4
        Dim bb As Double(,) = aa

        Dim m = DenseMatrix.OfArray(New Double(1, 1) {})
        For i As Integer = 0 To 1
            For j As Integer = 0 To 1
                m(i, j) = aa(i, j)
            Next
        Next
        Debug.Print("xx  ------ ")
        Debug.Print(m.ToString())

        Dim m2 = DenseMatrix.OfArray(bb)

        Dim bbb(1, 1) As Double
        bbb(0, 0) = 5
        bbb(0, 1) = 1
        bbb(1, 0) = 3
        bbb(1, 1) = 4
        Dim mb = DenseMatrix.OfArray(bbb)

        ' mb + mb is [[10,2],[6,8]], so xx becomes 8 × 6 = 48.
        Dim z2 = mb + mb

        Debug.Print(z2.ToString())

        Dim xx As Double
        ''Matrix.operato  '[] 0 based
        xx = z2(1, 1) * 6

        Debug.Print("x1(1,1)= " & xx)

        Dim bz = New Double(1) {}
        bz(0) = 8
        bz(1) = 15
        Dim v As DenseVector = DenseVector.OfArray(bz)
        Debug.Print(v.ToString())
        ' Solves z2·x = [8, 15]. The determinant is 68, giving x = [0.5, 1.5]. Solve returns a
        ' Vector, which is cast back to DenseVector.
        v = CType(z2.Solve(v), DenseVector)
        Debug.Print(v.ToString())


        xx = v(0)
        Debug.Print("x2(0)= " & xx)

        'cast dense vector to double array
        Dim x2 = v.ToArray


        For Each x As Double In x2
            Debug.Print(CStr(x))
        Next

    End Sub

    Private Sub Test1ToolStripMenuItem_Click(sender As Object, e As EventArgs)


        ' Coefficients run from the constant term upward: 6 - 7x + x³ + 4x⁴ + 3x⁵. A degree-5
        ' polynomial yields 5 roots.
        Dim a() As Double = New Double(5) {6.0, -7.0, 0.0, 1.0, 4.0, 3.0}

        Dim poly As MathNet.Numerics.Polynomial = New MathNet.Numerics.Polynomial(a)
        Dim z = poly.Roots()
        Debug.Print("r.length= " & CStr(z.Length))
        Debug.Print(z(0).ToString & "   " & z(1).ToString)
        Dim b(1) As Double
        b(0) = -2
        b(1) = 1
        ' poly2 is x - 2. Dividing by it leaves a remainder of poly(2) = 160. Subtracting it gives
        ' 8 - 8x + x³ + 4x⁴ + 3x⁵.
        Dim poly2 As MathNet.Numerics.Polynomial = New MathNet.Numerics.Polynomial(b)
        Debug.Print(poly.ToString)
        Dim z1 As Object = MathNet.Numerics.Polynomial.DivideRemainder(poly, poly2)
        Debug.Print(z1.item1.ToString & "   " & z1.item2.ToString)
        Dim poly3 = MathNet.Numerics.Polynomial.Multiply(poly, poly2)
        Debug.Print(poly3.ToString)
        Dim poly4 = MathNet.Numerics.Polynomial.Subtract(poly, poly2)
        Debug.Print(poly4.ToString)

        Dim s = poly.Roots
        For i As Integer = 0 To s.Length - 1
            Debug.Print(CStr(i) + "   " + s(i).ToString)

        Next
    End Sub

End Class
