' Menu click handlers that act as hand-run checks of the program's numeric helpers and of
' MathNet.Numerics: polynomial arithmetic and roots, rational functions and partial fractions,
' number parsing and formatting, small linear systems, dense matrix operations and factorizations,
' and a nodal analysis of a resistor network. Each handler builds fixed inputs, calls the routine
' under test and writes results with Debug.Print, so output appears only in the debugger's output
' window. Apart from the A, b and x arrays that the node analysis handler redimensions, handlers
' keep their values in locals.
Imports MathNet.Numerics
Imports MathNet.Numerics.LinearAlgebra
Imports MathNet.Numerics.LinearAlgebra.Double
Imports System.Numerics
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

	Private Sub Test1ToolStripMenuItem1_Click(ByVal sender As Object, ByVal e As EventArgs)
		Dim p, q, r, s As MathNet.Numerics.Polynomial
		Dim roots() As System.Numerics.Complex
		Dim c() As Double
		Dim ab(2), bb(1) As Double
		' ab has a zero middle entry and outer entries of the same sign, so whichever end pod2p
		' treats as the highest power, p is a quadratic with a pair of purely imaginary roots.
		ab(0) = 8 : ab(1) = 0 : ab(2) = 2
		p = pod2p(ab)
		bb(0) = 4 : bb(1) = 1
		q = pod2p(bb)
		Dim x, y, z As MathNet.Numerics.Complex32
		Dim d As Double ' difference
		' Complex32 is a structure, so y = x copies the value; after y += x, y is 2i while x stays
		' i.
		x = New MathNet.Numerics.Complex32(0, 1)
		y = x
		y += x
		Dim i As System.Numerics.Complex = New System.Numerics.Complex(0, 1)
		' q has two coefficients and p three, so q's degree is below p's, and dividing r = p + q
		' by p below gives quotient 1 and remainder q.
		r = MathNet.Numerics.Polynomial.Add(p, q)
		roots = p.Roots()
		PrintC("root2", roots)
		Debug.Print(r.ToString)
		' DivideRemainder returns a Tuple of quotient and remainder; holding it in an Object makes
		' item1 and item2 late-bound, which needs Option Strict Off.
		Dim W As Object = MathNet.Numerics.Polynomial.DivideRemainder(r, p)
		Dim W1, W2 As MathNet.Numerics.Polynomial
		W1 = W.item1
		W2 = W.item2
		Debug.Print(W1.ToString)
		Debug.Print(W2.ToString)
		Debug.Print(p.ToStringDescending)
		Debug.Print("Degree p= " & CStr(p.Degree))
		' Integrate sets the new constant term to zero, so differentiating and then integrating
		' drops p's constant, and c(0), the lowest-power coefficient, prints 0.
		q = p.Differentiate()
		Debug.Print(q.ToString)
		p = q.Integrate
		Debug.Print(p.ToStringDescending)

		c = p.Coefficients
		Debug.Print(c(0))
		ReDim bb(3)
		bb(0) = 3 : bb(1) = 4 : bb(2) = 8 : bb(3) = 6
		s = pod2p(bb)
		Debug.Print(s.ToStringDescending)
		Debug.Print("L1= " & CStr(d))

		Debug.Print(s.ToStringDescending)

	End Sub

	Private Sub Test2ToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
		Dim r, p, q, v As MathNet.Numerics.Polynomial
		Dim i() As Double
		ReDim i(1)
		' Both lists have nonzero first and last entries, so v has degree 1 and q degree 2 however
		' pod2p orders them, and their product has degree 3.
		i(0) = 3 / 2 : i(1) = 1
		v = pod2p(i)
		ReDim i(2)
		i(0) = 36 : i(1) = 16 : i(2) = 2
		q = pod2p(i)
		Debug.Print(" degree -- ")
		Debug.Print(CStr(v.Degree))
		Debug.Print(CStr(q.Degree))
		q = MathNet.Numerics.Polynomial.Multiply(q, v)
		Debug.Print(" degree -- M ")
		Debug.Print(CStr(q.Degree))
		Debug.Print(v.ToStringDescending)
		Debug.Print(q.ToStringDescending)

		Dim W As Object
		ReDim i(1)
		i(0) = 0 : i(1) = 3
		v = pod2p(i)
		ReDim i(3)
		i(0) = 0 : i(1) = 18 : i(2) = 8 : i(3) = 1
		q = pod2p(i)
		W = MathNet.Numerics.Polynomial.DivideRemainder(v, q)
		p = W.item1
		r = W.item2
		Debug.Print(p.ToString)
		Debug.Print(r.ToString)
	End Sub
	Private Sub PToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
		Debug.Print(" ==================== asfasfd ")
		Dim c, d, e1, f, ff, fg, g, gg, gh, gs, h, hh, jj, hg, ghg, tt, jg, tyg As Polynomial
		Dim i() As Double
		ReDim i(0) : i(0) = -7
		c = New Polynomial(i)
		c.Print("c")
		ReDim i(1) : i(0) = 1 : i(1) = 3
		d = New Polynomial(i)
		d.Print("d")
		' (1, 6, 9) is a perfect square, (1 + 3x)² or (x + 3)² depending on order, so e1 has one
		' root of multiplicity two.
		ReDim i(2) : i(0) = 1 : i(1) = 6 : i(2) = 9
		e1 = New Polynomial(i)
		e1.Print("e1")
		e1.roots()
		e1.PrintRoots("e1 roots")
		e1 += e1
		e1.Print("e1+e1")
		e1 = d - c
		e1.Print("d-c")
		f = c * e1
		f.Print("f")
		f = 3 * f
		f.Print("3f")
		f *= 4
		f.Print("4f")
		f /= 4
		f.Print("f/4")
		ReDim i(1)
		i(0) = 1 : i(1) = -5
		g = New Polynomial(i)
		ReDim i(1)
		i(0) = 1 : i(1) = 3
		ff = New Polynomial(i)
		ReDim i(1)
		i(0) = 1 : i(1) = -2
		fg = New Polynomial(i)
		' gg is the product of three linear factors, so it has degree 3 and one root from each
		' factor.
		gg = (g * ff * fg)
		g.Print("s1")
		ff.Print("s2")
		fg.Print("s3")
		gg.Print("ss")
		gg.PrintRoots("ss")
		gg.Construct()
		ReDim i(2)
		i(0) = 1 : i(1) = 1 : i(2) = 2
		' Both (1, 1, 2) and (1, 2, 2) have a negative discriminant, 1 − 8 and 4 − 8, so U1 and U2
		' print complex-conjugate root pairs.
		gh = New Polynomial(i)
		gh.PrintRoots("U1")
		ReDim i(2)
		i(0) = 1 : i(1) = 2 : i(2) = 2
		hh = New Polynomial(i)
		hh.PrintRoots("U2")
		ReDim i(1)
		i(0) = 1 : i(1) = 7
		jj = New Polynomial(i)
		ReDim i(1)
		i(0) = 1 : i(1) = -2.3
		jg = New Polynomial(i)
		' The product repeats factors: jj three times and jg, gh and hh twice each, giving degree
		' 2 + 4 + 4 + 3 = 13 with roots of multiplicity 2 and 3.
		ghg = jg * gh * hh * jj * jj * jj * jg * hh * gh
		ghg.PrintRoots("u4")
		ghg.PowerSeperate()
		ReDim i(2)
		i(0) = 1 : i(1) = 2 : i(2) = 9
		tt = New Polynomial(i)
		tt.Print("1,2,9")
		Dim y As Polynomial = New Polynomial("(1,2)(1,3)(1,1)")
		y.Print("(1,2)(1,3)(1,1)")
		Dim z As Polynomial = New Polynomial("(1,2,1)")
		z.Print("(1,2,1)")

		Dim x1, x2 As Complex32
		x1 = z.s2jOmega(4.0)
		Debug.Print("a.real==== " & CStr(x1.Real) & "   a.img== " & CStr(x1.Imaginary))
		' Dividing by the real number 2 halves both the real and the imaginary part of x1.
		x2 = x1 / 2
		Debug.Print("b.real==== " & CStr(x2.Real) & "   b.img== " & CStr(x2.Imaginary))

		ReDim i(5)
		i(0) = 5 : i(1) = 4 : i(2) = 1 : i(3) = 6 : i(4) = 9 : i(5) = 8
		tyg = New Polynomial(i)
		tyg.Print("v1")
		Debug.Print("Leading== " & CStr(tyg.TermLeading())) : Debug.Print("Zero== " & CStr(tyg.TermZero()))
	End Sub
	''' <summary>
	''' Splits s on "|" and adds each part, built by the NDPolynomial string constructor, to the
	''' first; a string with no "|" yields just the first part.
	''' </summary>
	Private Function NDPolynomialMFromString(ByVal s As String) As NDPolynomial
		Dim tg() As String
		tg = Split(s, "|")
		Dim t As NDPolynomial
		t = New NDPolynomial(tg(0))
		If tg.Length = 1 Then
		Else
			For i = 1 To tg.Length - 1
				t += New NDPolynomial(tg(i))
			Next
		End If

		Return t
	End Function

	Private Sub NDPMToolStripMenuItem_Click(sender As Object, e As EventArgs)
		Dim tm As NDPolynomial
		Dim s As String
		s = "(3)/(1,0)|(-5)/(1,1)|(6)/(1,0,4)"
		tm = NDPolynomialMFromString(s)
		tm.Print("Test  s== ")
	End Sub
	Private Sub NDPToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)

		Dim n, b, c, a, a1, a2, a3 As NDPolynomial
		b = New NDPolynomial("1", "1,1")
		c = New NDPolynomial(1, "10,10", "1,2,17")
		a = c / b
		a.Print("c4= ")
	End Sub
	Private Sub ProperFractionToolStripMenuItem_Click(sender As Object, e As EventArgs)

		Dim b, c, d, e1, f1, g1 As NDPolynomial
		Dim a As NDPolynomial
		' The numerator has four coefficients and the denominator three, both with nonzero ends,
		' so the fraction is improper; ProperFraction and ImproperFraction run in turn with a
		' print after each.
		a = New NDPolynomial(1, "1,9,27,27", "1,5,6")

		a.Print("f1")
		a.ProperFraction()
		a.Print("properFaction")
		a.ImproperFraction()

		a.Print("ImproperFaction")
		b = New NDPolynomial(2, "1,1", "1,-5,6")
		b.Print("a")
		b.Print("farction")
		c = New NDPolynomial(1, "2,0", "1,0,-1")
		c.Print("b")
		c.PartialFractions()
		c.Print("simple")
		' Read with the highest power first, the denominators below factor as s(s+2)(s+3),
		' (s+1)(s+3)(s+4), s(s+1)(s+2)² and s(s+1)²(s+3), covering distinct and repeated poles.
		d = New NDPolynomial(1, "1,0,12", "1,5,6,0")
		d.Print("c")
		d.Print(" c simple ")
		d.PartialFractions()
		e1 = New NDPolynomial(6, "1,2", "1,8,19,12")
		e1.Print("d")
		e1.Print(" d simple ")
		e1.PartialFractions()
		f1 = New NDPolynomial(1, "10,0,4", "1,5,8,4,0")
		f1.Print("d1")
		f1.Print(" d simple repeated ")
		g1 = New NDPolynomial(1, "1,0,2,6", "1,5,7,3,0")
		g1.Print("d2")
		g1.Print(" d simple repeated ")
		g1.PartialFractions()

		Dim d3, d4 As NDPolynomial
		' Read the same way, 1,11,49,75 is (s+3)(s²+8s+25) and 1,5,17,13 is (s+1)(s²+4s+13), each
		' one real pole plus a complex pair.
		d3 = New NDPolynomial(1, "20", "1,11,49,75")
		d3.Print("d3")
		d3.Print(" d complexed ")
		d3.PartialFractions()
		d4 = New NDPolynomial(1, "60", "1,5,17,13")
		d4.Print("d4")
		d4.Print(" d complexed ")
		d4.PartialFractions()
		' s² + 8s + 18 has discriminant 64 − 72 = −8, so its roots are −4 ± i√2; the same d5
		' object is then handed to InverseLaplace.
		Dim d5 = New NDPolynomial(1, "3", "1,8,18")
		d5.Print("d5")
		d5.Print(" d complexed ")
		d5.PartialFractions()

		Dim i1 As InverseLaplace
		i1 = New InverseLaplace(d5)
		i1.TimeDomainPrint()
	End Sub

	Private Sub NumberTGMKToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
		' Every input carries surrounding spaces and three carry a letter suffix, so valString
		' sees both trimming and suffixes.
		Debug.Print(CStr(valString(" 154k")))
		Debug.Print(CStr(valString(" 34u")))
		Debug.Print(CStr(valString(" 233M")))
		Debug.Print(CStr(valString(" 551  ")))
	End Sub
	Private Sub StrAdjToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
		' Values sit just above or below round numbers, plus 7/3 whose decimals never end, each
		' repeated as a negative.
		Dim x As Double
		x = 1.00000001
		Value2StringAdjPrint(x)
		x = 0.010000001
		Value2StringAdjPrint(x)
		x = 1.99999999
		Value2StringAdjPrint(x)
		x = 2.399999999
		Value2StringAdjPrint(x)
		x = 7 / 3
		Value2StringAdjPrint(x)
		x = -1.00000001
		Value2StringAdjPrint(x)
		x = -0.230000001
		Value2StringAdjPrint(x)
		x = -1.99999999
		Value2StringAdjPrint(x)
		x = -2.399999999
		Value2StringAdjPrint(x)
	End Sub
	Private Sub FormatToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
		Dim x As Double
		x = -234.89111
		Debug.Print(NModify(x))
		x = 1450.12
		Debug.Print(NModify(x))
		x = -0.1
		Debug.Print(NModify(x))
		x = -0.0009701424
		Debug.Print(NModify(x))
		x = 9.701424E-08
		Debug.Print(NModify(x))
		x = -1.0009701424
		Debug.Print(NModify(x))
	End Sub
	Private Sub AxbToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
		Dim i As Integer
		Dim n As Integer
		Dim amount As Integer
		' x must be allocated with amount elements before RealSolve, because the results are read
		' from its elements afterward.
		amount = 3
		Dim A(,) As Double
		Dim b() As Double, x() As Double

		ReDim A(2, 2)
		A(0, 0) = 11 : A(0, 1) = -5 : A(0, 2) = -6
		A(1, 0) = -5 : A(1, 1) = 19 : A(1, 2) = -2
		A(2, 0) = -1 : A(2, 1) = -1 : A(2, 2) = 2
		' The exact solution is x = (2.25, 0.75, 1.5): the third row gives x3 = (x1 + x2)/2, the
		' second then x1 = 3·x2, and the first reduces to 16·x2 = 12.
		ReDim b(2) : b(0) = 12 : b(1) = 0 : b(2) = 0
		ReDim x(amount - 1)
		RealSolve(A, b, x)
		Debug.Print(x.ToString)
		For i = 0 To amount - 1
			Debug.Print(CStr(i) & "   " & CStr(x(i)))
		Next i
	End Sub
	Private Sub Axb1ToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
		Dim A(,) As Double
		Dim b() As Double, x() As Double

		ReDim A(0, 0)
		ReDim b(0), x(0)
		' A 1×1 system, 9x = 5, with exact answer 5/9 ≈ 0.556, left in x and not printed.
		A(0, 0) = 9 : b(0) = 5
		RealSolve(A, b, x)
	End Sub
	Private Sub Axb33ToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
		Dim A(,) As Double
		Dim b() As Double, x() As Double
		Dim amount As Integer = 2
		ReDim A(1, 1)

		A(0, 0) = 0.5 : A(0, 1) = 0.25
		A(1, 0) = -1 : A(1, 1) = 1
		ReDim b(1)
		' The second row gives y = x + 2; substituting into the first gives 0.75x + 0.5 = −5, so x
		' ≈ −7.333 and y ≈ −5.333.
		b(0) = -5 : b(1) = 2
		ReDim x(amount - 1)
		RealSolve(A, b, x)
		PrintVector(amount, x)
	End Sub
	Private Sub ComplexToolStripMenuItem1_Click(sender As Object, e As EventArgs)
		' Complex here is System.Numerics.Complex: the sum is 20 + 2i and (10 + 2i)·10·6 is 600 +
		' 120i.
		Dim a As New Complex(10, 2)
		Dim b As New Complex(10, 0)
		Debug.Print((a + b).ToString)
		Debug.Print((a * b * 6).ToString)
	End Sub

	Private Sub MatrixToolStripMenuItem_Click(sender As Object, e As EventArgs)       ' ============================ matrix 
		Dim ma(1, 1) As Double
		Dim mb As DenseMatrix
		ma(0, 0) = 5 : ma(0, 1) = 1 : ma(1, 0) = 3 : ma(1, 1) = 4
		mb = CType(DenseMatrix.OfArray(ma), DenseMatrix)
		Dim mc As DenseMatrix
		ReDim ma(1, 1)
		ma(0, 0) = 5 : ma(0, 1) = 1 : ma(1, 0) = 3 : ma(1, 1) = 4
		mc = CType(DenseMatrix.OfArray(ma), DenseMatrix)
		Dim d As Double
		Dim d1(1), d2(1) As Double
		Dim dv1, dv2 As DenseVector
		d1(0) = 8 : d1(1) = 15
		dv1 = DenseVector.OfArray(d1)
		dv2 = DenseVector.OfArray(d2)
		' mc doubles to [[10,2],[6,8]], so mc·mc is [[112,36],[108,76]] and mc·(8,15) is
		' (110,168).
		mc += mc
		Debug.Print(mc.ToString())
		mb = mc * mc
		Debug.Print(mb.ToString())
		dv2 = mc * dv1
		Debug.Print(dv2.ToString())
		' Inverse returns a new matrix, so mc keeps the product [[112,36],[108,76]] and mc·mb
		' prints close to the identity.
		mc = mb
		mb = mb.Inverse()
		Debug.Print(mb.ToString())
		mb = mc * mb
		Debug.Print(mb.ToString())
		' The determinant is 112·76 − 36·108 = 4624, which is 68², the square of det
		' [[10,2],[6,8]]; the rank is 2.
		d = mc.Determinant()
		Debug.Print("determinant= " & CStr(d))
		d = mc.Rank()
		Debug.Print("rank= " & CStr(d))
	End Sub
	Private Sub LUToolStripMenuItem_Click(sender As Object, e As EventArgs)
		Dim a(2, 2) As Double : Dim ma, mb, mc, md As DenseMatrix
		a(0, 0) = 1 : a(0, 1) = 2 : a(0, 2) = 3
		a(1, 0) = 2 : a(1, 1) = 5 : a(1, 2) = 7
		a(2, 0) = 3 : a(2, 1) = 5 : a(2, 2) = 3
		ma = DenseMatrix.OfArray(a)
		mb = DenseMatrix.OfArray(New Double(2, 2) {})
		md = DenseMatrix.OfArray(New Double(2, 2) {})
		Dim p As MathNet.Numerics.LinearAlgebra.Factorization.LU(Of Double)
		Debug.Print(ma.ToString)
		Debug.Print(md.ToString)
		Debug.Print(mb.ToString)
		Debug.Print(ma.ToString)
		' LU pivots on rows, so L·U equals a row-permuted ma; 3 is the largest first-column entry,
		' so the third row supplies the first pivot.
		p = ma.LU()
		Debug.Print(p.L.ToString)
		Debug.Print(p.U.ToString)
	End Sub
	Private Sub EigenToolStripMenuItem_Click(sender As Object, e As EventArgs)           ' ================================  eigen decomposition
		Dim a(2, 2) As Double
		Dim ma As MathNet.Numerics.LinearAlgebra.Matrix(Of Double)
		Dim mb As MathNet.Numerics.LinearAlgebra.Matrix(Of Double)
		Dim p As MathNet.Numerics.LinearAlgebra.Factorization.Evd(Of Double)
		Dim mi = MathNet.Numerics.LinearAlgebra.Matrix(Of Double).Build
		a(0, 0) = 1 : a(0, 1) = -3 : a(0, 2) = 3
		a(1, 0) = 3 : a(1, 1) = -5 : a(1, 2) = 3
		a(2, 0) = 6 : a(2, 1) = -6 : a(2, 2) = 4
		ma = mi.DenseOfArray(a)
		' This matrix has eigenvalues 4, −2 and −2 (trace 0); Inverse·ma below prints close to the
		' identity.
		p = ma.Evd()
		Debug.Print(p.EigenValues.ToString())
		Debug.Print(p.EigenVectors.ToString)
		mb = ma.Inverse()
		ma = mb * ma
		Debug.Print(ma.ToString)
	End Sub
	Private Sub Eigen22ToolStripMenuItem_Click(sender As Object, e As EventArgs)
		Dim a(1, 1) As Double
		Dim ma As MathNet.Numerics.LinearAlgebra.Matrix(Of Double)
		Dim p As MathNet.Numerics.LinearAlgebra.Factorization.Evd(Of Double)
		Dim mi = MathNet.Numerics.LinearAlgebra.Matrix(Of Double).Build
		a(0, 0) = 1 : a(0, 1) = -1
		a(1, 0) = 1 : a(1, 1) = 1
		ma = mi.DenseOfArray(a)
		' [[1,−1],[1,1]] has no real eigenvalues, so EigenValues holds the complex pair 1 ± i.
		p = ma.Evd()
		Debug.Print("----------------- eigenvalue")
		Debug.Print(p.EigenValues.ToString())
		Debug.Print(p.EigenVectors.ToString)
	End Sub
	Private Sub Eigen33ToolStripMenuItem_Click(sender As Object, e As EventArgs)
		Dim a(2, 2) As Double
		Dim ma As MathNet.Numerics.LinearAlgebra.Matrix(Of Double)
		Dim p As MathNet.Numerics.LinearAlgebra.Factorization.Evd(Of Double)
		Dim mi = MathNet.Numerics.LinearAlgebra.Matrix(Of Double).Build

		' The upper-left block is a rotation with eigenvalues 0.8 ± 0.6i, and the third column is
		' (0,0,2), so the remaining eigenvalue is 2.
		a(0, 0) = 0.8 : a(0, 1) = -0.6 : a(0, 2) = 0
		a(1, 0) = 0.6 : a(1, 1) = 0.8 : a(1, 2) = 0
		a(2, 0) = 1 : a(2, 1) = 2 : a(2, 2) = 2

		ma = mi.DenseOfArray(a)
		p = ma.Evd()
		Debug.Print(p.EigenValues.ToString())
		Debug.Print(p.EigenVectors.ToString)
	End Sub
	Private Sub InitialToolStripMenuItem_Click(sender As Object, e As EventArgs)
		Dim mdb = MathNet.Numerics.LinearAlgebra.Matrix(Of Double).Build
		Dim vdb = MathNet.Numerics.LinearAlgebra.Vector(Of Double).Build
		Dim mr, mc, md As MathNet.Numerics.LinearAlgebra.Matrix(Of Double)
		Dim a(,), a2(,) As Double
		Dim b() As Double

		Dim mr1 As MathNet.Numerics.LinearAlgebra.Matrix(Of Double)
		mr1 = mdb.Random(2, 3)
		Debug.Print(mr1.ToString())
		mc = mdb.Dense(2, 2, 1)
		Debug.Print(mc.ToString)
		ReDim a(1, 1)
		a(0, 0) = 1 : a(0, 1) = 2
		a(1, 0) = 3 : a(1, 1) = 4
		md = mdb.DenseOfArray(a)
		Debug.Print(md.ToString)
		mc = mdb.DenseDiagonal(3, 3, 5)
		Debug.Print(mc.ToString)

		ReDim b(2)
		b(0) = 1 : b(1) = 2 : b(2) = 3
		ReDim a(1, 2)
		a(0, 0) = 1 : a(0, 1) = 2 : a(0, 2) = 3
		a(1, 0) = 4 : a(1, 1) = 5 : a(1, 2) = 6
		ReDim a2(1, 2)
		a2(0, 0) = 1 : a2(0, 1) = 3 : a2(0, 2) = 5
		a2(1, 0) = 2 : a2(1, 1) = 4 : a2(1, 2) = 6
		Dim ma1, ma3 As MathNet.Numerics.LinearAlgebra.Matrix(Of Double)
		Dim ma2 As MathNet.Numerics.LinearAlgebra.Vector(Of Double)
		ma1 = mdb.DenseOfArray(a)
		ma3 = mdb.DenseOfArray(a2)
		' Division by 3 scales each element; ma1 times (1,2,3) below gives (14, 32).
		mc = ma1 / 3
		ma2 = vdb.DenseOfArray(b)
		Debug.Print(mc.ToString)

		ma2 = ma1 * ma2
		Debug.Print(ma2.ToString)

	End Sub

	Private Sub NodeAnalysisToolStripMenuItem_Click(sender As Object, e As EventArgs)
		Dim ctc As elementInformation()
		Dim str1, a1() As String
		' Each ':'-separated entry gives two node numbers, an element kind and a value; node 0 is
		' the reference node, and nodes 1 to 4 map to matrix rows 0 to 3.
		str1 = "0  1  dcI  3 : 0  1  R 10 : 1  2 R 5 :  2 0 dcI 1 : 2 3 R 8 : 2  4 R 1 : 2  4  dcI  2 : 0  3  R 4 : 3  4  R 8 : 4  0  R 2 : 0  4  dcI 4 "
		a1 = Split(str1, ":")
		Dim num1 As Integer = a1.Length
		ReDim ctc(num1 - 1)
		For i = 0 To a1.Length - 1
			aParseEleString(a1(i), ctc(i))
			Debug.Print(CStr(ctc(i).L1) + "  " + CStr(ctc(i).L2) + "   " + ctc(i).Name + "   " + CStr(ctc(i).Value))
		Next i

		Dim nodeNum = 4

		' ReDim without Preserve zero-fills A, b and x, so the sums below start from zero on every
		' click.
		ReDim A(nodeNum - 1, nodeNum - 1)
		ReDim b(nodeNum - 1), x(nodeNum - 1)
		For j = 0 To num1 - 1
			If ctc(j).Name = "R" Then
				' A resistor adds its conductance 1/R to the diagonal of each non-reference end;
				' here node 2's diagonal becomes 1/5 + 1/8 + 1/1 = 1.325.
				If ctc(j).L1 <> 0 Then
					A(ctc(j).L1 - 1, ctc(j).L1 - 1) += 1 / ctc(j).Value
				End If
				If ctc(j).L2 <> 0 Then
					A(ctc(j).L2 - 1, ctc(j).L2 - 1) += 1 / ctc(j).Value
				End If
				If (ctc(j).L1 <> 0) And (ctc(j).L2 <> 0) Then
					A(ctc(j).L1 - 1, ctc(j).L2 - 1) -= 1 / ctc(j).Value
					' Copying the off-diagonal entry keeps A symmetric, since the conductance
					' between two nodes is the same from either end.
					A(ctc(j).L2 - 1, ctc(j).L1 - 1) = A(ctc(j).L1 - 1, ctc(j).L2 - 1)
				End If
			End If
			If ctc(j).Name = "dcI" Then
				' A current source takes its value out of the first node and feeds it into the
				' second; with this string b becomes (3, −3, 0, 6).
				If ctc(j).L1 <> 0 Then
					b(ctc(j).L1 - 1) -= ctc(j).Value
				End If
				If ctc(j).L2 <> 0 Then
					b(ctc(j).L2 - 1) += ctc(j).Value
				End If
			End If
		Next j

		PrintMatrix(nodeNum, A)
		PrintVector(nodeNum, b)

		' RealSolve receives the conductance matrix and source vector; the node values are read
		' from x afterward.
		SuDeclare.RealSolve(A, b, x)
		PrintVector(nodeNum, x)
	End Sub

End Class
