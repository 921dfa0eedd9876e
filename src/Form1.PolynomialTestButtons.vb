' Runs manual checks of polynomial arithmetic and prints every result to the debug output.
' Button31 builds NDPolynomial values from an optional scalar and coefficient strings, then
' exercises their overloaded operators against Doubles and Polynomial values before calling
' LeadOne and Simple. Button30 does the same for Polynomial, including roots, Construct and
' PowerSeperate. Button29 and Button27 call MathNet.Numerics.Polynomial directly for multiply,
' subtract, divide-with-remainder and roots. The handlers share no state; each creates and prints
' its own values.
Option Explicit On
Imports System
Imports System.Math
Imports System.Numerics

Imports MathNet.Numerics
Imports MathNet.Numerics.LinearAlgebra
Imports MathNet.Numerics.LinearAlgebra.Double
Partial Public Class Form1
    Inherits System.Windows.Forms.Form


    Private Sub Button31_Click(sender As System.Object, e As System.EventArgs)
        Dim n1 As New NDPolynomial("1,2", "1,6,9")
        Dim n2 As New NDPolynomial(3, "1", "1,3")
        Dim n3 As New NDPolynomial(-1, "5", "1,0")
        Dim n4 As NDPolynomial

        n3.Print("k")
        ' Dividing a Double by an NDPolynomial needs an overload with the scalar on the left. n3
        ' is printed again afterwards, so any change the division made to it would show.
        n4 = 1 / n3
        n4.Print("k1")

        n3.Print("k")

        n1.Print("a")
        n2.Print("b")

        Dim x As NDPolynomial
        ' This is evaluated left to right as ((2 * n1) * n2) * 7, so it uses overloads with the
        ' Double on the left and with the Double on the right.
        x = 2 * n1 * n2 * 7
        x.Print("c")

        x = (n1 / n2)
        x.Print("c")

        Dim b1 As Polynomial
        Dim b2 As Polynomial
        Dim b3 As Polynomial

        b1 = New Polynomial(New Double() {1.0, 2.0, 4.0})

        ' This mixes an NDPolynomial with a Polynomial and then a Double. b1 and n1 are printed
        ' afterwards, so any change to the operands would appear.
        x = n1 * b1 * 4
        b1.Print("p")
        n1.Print("a")
        x.Print("c")

        b2 = New Polynomial(New Double() {1.0, 2.0, 4.0})

        n2.Print("before b")

        n2 = b2 / n2
        b1.Print("p1")
        n2.Print("b")

        ' The compound assignment expands to n2 = n2 / 3, so it goes through the same / overload
        ' and rebinds n2 to the new object.
        n2 /= 3
        n2.Print("b/3")

        n2 = 3 / n2
        n2.Print("3/b")

        Dim n22 As NDPolynomial
        Dim n33 As NDPolynomial

        n22 = New NDPolynomial(2.0, "1,3", "1,1")
        n33 = New NDPolynomial(7.0, "1", "1,2")
        n22.Print("a1")
        n33.Print("b1")
        n2 = n33 + n22
        n2.Print("b=a1+b1")

        b3 = New Polynomial(New Double() {1, 2})
        n2 = n2 + b3
        b3.Print("p2")
        n2.Print("b+p2")
        n2 += 2
        n2.Print("b+2")

        Dim n44, n55 As NDPolynomial

        n44 = New NDPolynomial(2.0, "1,3", "1,1")
        n55 = New NDPolynomial(7.0, "1", "1,2")
        n44.Print("a2")
        n55.Print("b2")
        n2 = n44 - n55
        n2.Print("a2-b2= ")

        b3.Print("p2")
        ' Subtracting an NDPolynomial from a Polynomial needs an overload with the Polynomial on
        ' the left. The unary minus that follows acts on the Polynomial type itself.
        n2 = b3 - n2
        n2.Print("b-p2")
        b3 = -b3
        b3.Print("-p2")

        n2 -= 2
        n2.Print("b-2")

        n2 = 2 - n2
        n2.Print("2-b")

        n2 = -n2
        n2.Print("-b")

        ' Unary plus needs its own overload, and printing shows whether it returns the value
        ' unchanged.
        n2 = +n2
        n2.Print("+b")


        Dim PolyX As Polynomial
        Dim PolyY As Polynomial
        Dim NDPoly3 As NDPolynomial

        PolyX = New Polynomial(New Double() {1.0, 7.0})
        PolyY = New Polynomial(New Double() {1.0, 4.3})

        NDPoly3 = New NDPolynomial(-2.0, "1,-4,-11,30", "-1,5")
        ' N and D each get the same extra factors, PolyX cubed times PolyY. LeadOne and Simple are
        ' called without using any return value, so their effect can only be seen through NDPoly3
        ' itself.
        NDPoly3.N = NDPoly3.N * PolyX * PolyX * PolyX * PolyY
        NDPoly3.D = NDPoly3.D * PolyX * PolyX * PolyX * PolyY
        NDPoly3.Print("b3")

        NDPoly3.LeadOne()
        NDPoly3.Print("LeadOne")
        NDPoly3.Simple()
        NDPoly3.Print("Simple")

    End Sub


    Private Sub Button30_Click(sender As System.Object, e As System.EventArgs)
        Debug.Print(" ==================== asfasfd ")
        Dim p1 As Polynomial
        p1 = New Polynomial(New Double() {-7.0})

        Dim p2 As Polynomial
        p2 = New Polynomial(New Double() {1.0, 3.0})


        p1.Print("c")
        p2.Print("d")

        Dim p3 As Polynomial
        p3 = New Polynomial(New Double() {1.0, 6.0, 9.0})

        p3.Print("e1")
        ' The result of roots() is not kept here, so its effect reaches PrintRoots only through
        ' p3.
        p3.roots()
        p3.PrintRoots("e1 roots")

        p3 = p3 + p3
        p3.Print("e1+e1")

        Dim p4 As Polynomial
        p4 = p2 - p1
        p4.Print("d-c")

        Dim p5 As Polynomial
        p5 = p1 * p4
        p5.Print("f")

        p5 = 3 * p5
        p5.Print("3f")

        p5 = p5 * 4
        p5.Print("4f")

        p5 = p5 / 4
        p5.Print("f/4")

        Dim p6 As Polynomial
        Dim p7 As Polynomial
        Dim p8 As Polynomial
        Dim p9 As Polynomial
        p6 = New Polynomial(New Double() {1.0, -5.0})
        p7 = New Polynomial(New Double() {1.0, 3.0})
        p8 = New Polynomial(New Double() {1.0, -2.0})
        p9 = p6 * p7 * p8
        p6.Print("s1")
        p7.Print("s2")
        p8.Print("s3")

        p9.Print("ss")
        p9.PrintRoots("ss")

        p9.Construct()


        Dim p11 As Polynomial
        Dim p12 As Polynomial
        Dim p13 As Polynomial
        Dim p14 As Polynomial

        p11 = New Polynomial(New Double() {1.0, 1.0, 2.0})
        p11.PrintRoots("U1")

        p12 = New Polynomial(New Double() {1.0, 2.0, 2.0})
        p12.PrintRoots("U2")
        p13 = New Polynomial(New Double() {1, 7})
        p14 = New Polynomial(New Double() {1.0, -2.3})
        Dim u4 As Polynomial
        ' The product has p13 three times and p14, p12 and p11 twice each, so it holds repeated
        ' factors before PowerSeperate is called.
        u4 = p14 * p11 * p12 * p13 * p13 * p13 * p14 * p12 * p11

        u4.PrintRoots("u4")
        u4.PowerSeperate()

    End Sub
    Private Sub Button29_Click(sender As System.Object, e As System.EventArgs)
        'Test Polynomial Divide

        Dim Doubles As Double()
        Dim p1 As MathNet.Numerics.Polynomial
        Dim p2 As MathNet.Numerics.Polynomial
        ' result is declared without a type, so item1 and item2 are bound at run time.
        ' DivideRemainder returns a tuple whose Item1 is the quotient and whose Item2 is the
        ' remainder.
        Dim result
        Dim p3 As MathNet.Numerics.Polynomial
        Dim p4 As MathNet.Numerics.Polynomial

        Doubles = {1.5, 1.0}
        p1 = pod2p(Doubles)

        Doubles = {36.0, 16.0, 2.0}
        p2 = pod2p(Doubles)

        Debug.Print(" degree -- ")

        Debug.Print(p1.Degree)

        Debug.Print(p2.Degree)

        ' For non-zero polynomials, the degree of the product is the sum of the two degrees.
        p2 = MathNet.Numerics.Polynomial.Multiply(p2, p1)

        Debug.Print(" degree -- M ")
        Debug.Print(p2.Degree)
        Debug.Print(p1.ToStringDescending)
        Debug.Print(p2.ToStringDescending)

        Doubles = {0, 3}
        p1 = pod2p(Doubles)

        Doubles = {0.0, 18.0, 8.0, 1.0}
        p2 = pod2p(Doubles)

        result = MathNet.Numerics.Polynomial.DivideRemainder(p1, p2)

        p3 = result.item1
        p4 = result.item2

        Debug.Print(p3.ToString)
        Debug.Print(p4.ToString)
    End Sub

    ''' <summary>
    ''' Prints a header and then each element with its index. An empty array prints only the header.
    ''' </summary>
    Private Sub PrintC(sLabel As String, ByRef c() As Complex)
        Dim i As Integer
        Debug.Print("--- " & sLabel & " ---")
        For i = 0 To c.Length - 1
            Debug.Print(i & " : " & c(i).ToString)
        Next
    End Sub

    Private Sub Button27_Click(sender As System.Object, e As System.EventArgs)
        'Divide 
        Dim p1 As Double()
        Dim p2 As Double()

        Dim p1X As MathNet.Numerics.Polynomial
        Dim p2X As MathNet.Numerics.Polynomial
        Dim result
        Dim M1 As MathNet.Numerics.Polynomial
        Dim M2 As MathNet.Numerics.Polynomial

        Dim rtC As Complex()
        Dim i As Integer

        ' MathNet coefficients run from the constant term upward, so this is 6 - 7x + x^3 + 4x^4 +
        ' 3x^5. Roots returns one complex value per degree, five here, so indices 0 and 1 exist.
        p1 = {6, -7, 0, 1, 4, 3}
        p1X = New MathNet.Numerics.Polynomial(p1)

        rtC = p1X.Roots
        Debug.Print("r.length= " & rtC.Length)
        Debug.Print(rtC(0).ToString & "   " & rtC(1).ToString)

        p2 = {-2, 1}
        p2X = New MathNet.Numerics.Polynomial(p2)

        Debug.Print(p1X.ToString)
        ' Dividing by x - 2 leaves the value of p1X at 2 as the remainder: 6 - 14 + 0 + 8 + 64 +
        ' 96 = 160. The quotient has degree 4.
        result = MathNet.Numerics.Polynomial.DivideRemainder(p1X, p2X)
        Debug.Print(result.item1.ToString & "   " & result.item2.ToString)

        ' The product has degree 5 + 1 = 6.
        M1 = MathNet.Numerics.Polynomial.Multiply(p1X, p2X)
        Debug.Print(M1.ToString)

        ' Terms are subtracted power by power, so only the constant and x terms change: 6 - (-2) =
        ' 8 and -7 - 1 = -8.
        M2 = MathNet.Numerics.Polynomial.Subtract(p1X, p2X)
        Debug.Print(M2.ToString)

        rtC = p1X.Roots

        For i = 0 To rtC.Length - 1
            Debug.Print(i & "   " & rtC(i).ToString)
        Next
    End Sub


End Class
