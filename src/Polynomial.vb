' Wraps a MathNet.Numerics polynomial in s, held in p with coefficients lowest power first, while
' the public constructors take coefficients highest power first, either as numbers or as strings
' such as (2,3,1)(1,2); Coefficients2String writes that same highest-first form back. Arithmetic
' operators, Horner evaluation at a real x, a complex w or jω, and root finding all work on p.
' PowerSeperate turns the roots into first- and second-order real factors stored in pD.
' AssembleDecomposition must run after it to merge repeated factors into distinct ones with
' multiplicities, and Decomposition calls the two in that order. The most recently computed roots
' stay in r.
Imports MathNet.Numerics
''' <summary>
''' Holds a factorisation: pp(i) is a factor and ppNo(i) its multiplicity, for i from 0 to No; the
''' arrays have slots 0 to 100.
''' </summary>
Public Class PowerDecomposition
    ''' <summary>
    ''' Index of the last filled slot in pp and ppNo, so -1 means no factors are stored.
    ''' </summary>
    Public No As Integer = -1
    Public pp(100) As Polynomial
    Public ppNo(100) As Integer
    Public k(100) As Double
End Class
Public Class Polynomial
    Public p As MathNet.Numerics.Polynomial
    ''' <summary>
    ''' Roots from the last call to roots, PowerSeperate, Construct or PrintRoots.
    ''' </summary>
    Public r() As System.Numerics.Complex
    Public pD As New PowerDecomposition
    ''' <summary>
    ''' Debug output level: above 0, AssembleDecomposition prints each factor and Construct prints
    ''' each step; above 1, Decomposition also prints a header.
    ''' </summary>
    Dim FlagPrint As Integer = 0
    '//////////////////////////////////////////////////////////////////////////////
    Sub New(ByVal p1 As Polynomial)
        Dim d As Integer
        Dim cc() As Double
        d = p1.p.Degree
        cc = p1.p.Coefficients
        For i = 0 To d
            cc(i) = cc(i)
        Next
        p = New MathNet.Numerics.Polynomial(cc)
    End Sub
    ''' <summary>
    ''' An empty string returns early without parsing. Splitting on ")" leaves one word per factor
    ''' plus a trailing empty word, so (2,3,1)(1,2) gives three words, and words 1 to Length - 2 are
    ''' multiplied in; a single factor gives two words and skips the loop.
    ''' </summary>
    Sub New(ByVal s As String) '  here s must be in the form of (2,3,1)  or (2,3,1)(1,2)  
        If s = "" Then
            p = New MathNet.Numerics.Polynomial(0)
            Exit Sub
        End If
        Dim words() As String
        words = Split(s, ")")
        Dim p1, p2 As Polynomial
        p1 = String2MNP(words(0))
        If words.Length > 2 Then
            For i = 1 To words.Length - 2
                p2 = String2MNP(words(i))
                p1 = p1 * p2
            Next
        End If
        Me.p = p1.p

    End Sub
    ''' <summary>
    ''' Drops every parenthesis, splits the rest on commas and converts each field with
    ''' String2Value. The values go to the highest-first constructor, so (2,3,1) becomes 2s^2 + 3s +
    ''' 1.
    ''' </summary>
    Private Function String2MNP(ByVal s As String) As Polynomial
        Dim i As Integer
        Dim ss As String = ""
        For i = 1 To s.Length
            Dim sss = Mid(s, i, 1)
            If sss <> "(" And sss <> ")" Then
                ss = ss & sss
            End If
        Next
        Dim cc() As String = Split(ss, ",")
        Dim d(cc.Length - 1) As Double
        For j = 0 To cc.Length - 1
            d(j) = String2Value(cc(j))
        Next
        Return New Polynomial(d)
    End Function
    Sub New(ByVal pp As MathNet.Numerics.Polynomial)
        p = pp
    End Sub
    ''' <summary>
    ''' Takes coefficients highest power first, so New Polynomial(1, 2) is s + 2, and reverses them
    ''' into MathNet's lowest-first order. When an array is passed instead of separate values, that
    ''' array itself is reversed.
    ''' </summary>
    Sub New(ByVal ParamArray d() As Double)
        ReverseD(d)
        p = New MathNet.Numerics.Polynomial(d)
    End Sub
    ''' <summary>
    ''' Takes coefficients already lowest power first. The string is ignored and only selects this
    ''' overload, which the operators use for MathNet results so those are not reversed again.
    ''' </summary>
    Sub New(ByVal dump As String, ByVal ParamArray d() As Double)
        p = New MathNet.Numerics.Polynomial(d)
    End Sub
    Function d2p(ByVal ParamArray d() As Double) As MathNet.Numerics.Polynomial
        Return New MathNet.Numerics.Polynomial(d)
    End Function
    Sub DeleteLeadZero()
        Dim d As Integer = p.Degree
        Dim cc() As Double = p.Coefficients
        Dim i As Integer
        If d = -1 Then Exit Sub
        ' Finds the highest power whose coefficient exceeds 1e-12 in size. For {1, 2, 1e-15}, i
        ' stops at 1 and the result is 1 + 2s. If every coefficient is that small, i ends at -1
        ' and the new array is empty.
        For i = d To 0 Step -1
            If Math.Abs(cc(i)) > 0.000000000001 Then Exit For
        Next
        If i = d Then Exit Sub
        Dim cc1(i) As Double
        For j = 0 To i
            cc1(j) = cc(j)
        Next
        p = New MathNet.Numerics.Polynomial(cc1)
    End Sub
    '//////////////////////////////////////////////////////////////////////////////
    Private Sub swap(ByRef a As Double, ByRef b As Double)
        Dim c As Double
        c = a
        a = b
        b = c
    End Sub
    Private Sub ReverseD(ByRef d() As Double)
        Dim l As Integer = d.Length
        ' Length / 2 is floating division, and the Integer conversion rounds half to even. Length
        ' 5 gives 1.5, which rounds to 2, so the middle element swaps with itself; length 4 gives
        ' 1.
        Dim m As Integer = d.Length / 2 - 1
        If l = 1 Then '     only 1 coefficient
            Exit Sub
        End If
        For i = 0 To m
            swap(d(i), d(l - 1 - i))
        Next
    End Sub
    '//////////////////////////////////////////////////////////////////////////////
    Public Overrides Function toString() As String
        Return Me.Coefficients2String
    End Function
    ''' <summary>
    ''' True only for a constant polynomial whose coefficient is exactly 1.
    ''' </summary>
    Function IsOne() As Boolean
        Dim t As Boolean = True
        If p.Degree <> 0 Then Return False
        If p.Coefficients(0) <> 1 Then t = False

        Return t
    End Function
    ''' <summary>
    ''' Lists coefficients highest power first, each formatted by SuFunction.V2StrAdj7, in the
    ''' (a,b,c) form the string constructor reads. The zero polynomial gives "( 0)", and a leading
    ''' coefficient equal to EmptyD gives "(Null)".
    ''' </summary>
    Function Coefficients2String() As String
        Dim cc() As Double = p.Coefficients
        Dim ss As String
        If p.Degree = -1 Then
            Return "( 0)"
        End If
        Dim b() As Double
        ' Cloning keeps ReverseD from reversing the array returned by p.Coefficients.
        b = cc.Clone
        ReverseD(b)
        If b(0) = EmptyD Then
            Return "(Null)"
        End If
        ss = "("
        For j = 0 To b.Length - 1
            If j = b.Length - 1 Then
                ss = ss & SuFunction.V2StrAdj7(b(j)) & ")"
            Else
                ss = ss & SuFunction.V2StrAdj7(b(j)) & ","
            End If
        Next
        Return ss
    End Function
    '//////////////////////////////////////////////////////////////////////////////
    Public Sub Print()
        Debug.Print(Me.Coefficients2String)
    End Sub
    Public Sub Print(ByVal ss As String)
        Debug.Print(ss & "  : " & Me.Coefficients2String)
    End Sub
    ''' <summary>
    ''' Real parts go to column 0 and imaginary parts to column 1, so a needs at least one row per
    ''' root.
    ''' </summary>
    Public Sub roots(ByRef a(,) As Double)
        Dim j As Integer
        r = p.Roots
        For j = 0 To r.Length - 1
            a(j, 0) = r(j).Real
            a(j, 1) = r(j).Imaginary
        Next
    End Sub
    Public Sub roots()
        r = p.Roots
    End Sub
    Private Sub AdjustForRoot(ByRef a As Double)
        Dim al As Long
        ' Assigning to a Long rounds to the nearest integer, half to even, and a takes that value
        ' only when within 1e-3 of it: 2.9996 becomes 3, while 2.5 stays unchanged.
        al = a
        If Math.Abs(a - al) < 0.001 Then
            a = al
        End If
    End Sub
    ''' <summary>
    ''' Real roots (|imaginary| &lt; 1e-3, as the numeric roots of a repeated root spread up to
    ''' some 1e-4 apart) become s - root. Complex roots are assumed to arrive as
    ''' adjacent conjugates: the first of a pair becomes s^2 - 2Re s + |r|^2 and the second is
    ''' skipped. For example, -1±2i gives s^2 + 2s + 5.
    ''' </summary>
    Public Sub PowerSeperate()
        ' j is the index of the last factor stored, so it stays -1 when there are no roots, and
        ' pD.No ends as the factor count minus one.
        Dim j As Integer = -1
        Dim b1, b2 As Double
        ' True while the second member of a conjugate pair is still to come.
        Dim flag = False
        r = p.Roots
        Dim n As Integer = r.Length - 1
        For i = 0 To r.Length - 1
            b1 = r(i).Real
            If Math.Abs(r(i).Imaginary) < 0.001 Then
                j = j + 1
                ' The factor is s + b1 with b1 = -root, so a root at 2 gives s - 2.
                b1 = -r(i).Real
                AdjustForRoot(b1)
                pD.pp(j) = New Polynomial(1, b1)
            Else
                If flag = False Then
                    b1 = -2 * r(i).Real
                    b2 = (r(i).Real ^ 2 + r(i).Imaginary ^ 2)
                    AdjustForRoot(b1)
                    AdjustForRoot(b2)
                    flag = True
                    j = j + 1
                    pD.pp(j) = New Polynomial(1, b1, b2)
                Else
                    flag = False
                End If
            End If
        Next
        pD.No = j
    End Sub
    Public Sub Decomposition()
        ' AssembleDecomposition reads the factors that PowerSeperate leaves in pD, so this order
        ' is required.
        PowerSeperate()
        If FlagPrint > 1 Then
            Debug.Print(" Power Decomposition ")
        End If
        AssembleDecomposition()
    End Sub
    '/////////////////////////////////////////////////
    Public Sub AssembleDecomposition()
        Dim j, i As Integer
        Dim no As Integer
        Dim ss(5) As String
        If pD.No = -1 Then Exit Sub
        pD.ppNo(0) = 1
        no = 0
        For j = 1 To pD.No
            For i = 0 To no
                If equal(pD.pp(j).p, pD.pp(i).p) = True Then
                    pD.ppNo(i) = pD.ppNo(i) + 1
                    GoTo er
                End If
            Next
            no = no + 1
            pD.ppNo(no) = 1
            ' Only the p field of the object in slot no is overwritten. Whenever no is less than
            ' j, that slot's old factor has already been counted.
            pD.pp(no).p = pD.pp(j).p
er:
        Next
        pD.No = no
        For i = 0 To pD.No
            If FlagPrint > 0 Then
                ss(0) = "xxx i= "
                ss(1) = i
                ss(2) = "   power=pD.ppNo(i)= "
                ss(3) = pD.ppNo(i)
                ss(4) = "    pD.pp(i).toString= "
                ss(5) = pD.pp(i).toString
                Debug.Print(String.Concat(ss))
            End If

        Next

    End Sub
    Public Sub Construct()
        Dim a As Double
        r = p.Roots
        ' phi starts as the constant 1 and is multiplied by s - root, snapped by AdjustForRoot,
        ' for each qualifying root.
        Dim phi As New Polynomial(1)
        For i = 0 To r.Length - 1
            ' Only roots whose imaginary part is exactly 0 are used here, unlike the 1e-3
            ' tolerance in PowerSeperate.
            If r(i).Imaginary = 0 Then
                a = -r(i).Real
                AdjustForRoot(a)
                Dim p = New Polynomial(1, a)
                phi = phi * p
                If FlagPrint > 0 Then
                    Debug.Print("i= " & i & "   " & phi.Coefficients2String)
                End If
            End If
        Next

    End Sub
    ''' <summary>
    ''' Prints label: [r0, r1, ...] using each root's ToString; with no roots only label: [ is
    ''' printed.
    ''' </summary>
    Public Sub PrintRoots(ByVal ss As String)
        Dim i As Integer
        Dim s As String
        r = p.Roots
        s = ss & ": ["
        For i = 0 To r.Length - 1
            If i = r.Length - 1 Then
                s = s & r(i).ToString & "] "
            Else
                s = s & r(i).ToString & ", "
            End If
        Next
        Debug.Print(s)
    End Sub

    ''' <summary>
    ''' Evaluates p at complex w by Horner's rule from the highest coefficient down, in single
    ''' precision; for s^2 + 2s + 5 this is ((1)w + 2)w + 5. The zero polynomial returns -1.
    ''' </summary>
    Public Function s2jOmega(ByVal w As MathNet.Numerics.Complex32) As MathNet.Numerics.Complex32
        Dim n As Integer = p.Degree
        Dim a() As Double = p.Coefficients
        Dim c, s As MathNet.Numerics.Complex32
        If n = -1 Then
            Return CType(-1, MathNet.Numerics.Complex32)
        End If
        c = New MathNet.Numerics.Complex32(a(n), 0)
        If n = 0 Then Return c
        For i = n - 1 To 0 Step -1
            s = c * w
            c = New MathNet.Numerics.Complex32(a(i), 0)
            c = s + c
        Next

        Return c
    End Function
    ''' <summary>
    ''' The same Horner evaluation at s = jω, giving the frequency response; s + 1 at ω = 2 gives 1
    ''' + 2j.
    ''' </summary>
    Public Function s2jOmega(ByVal w As Double) As MathNet.Numerics.Complex32
        Dim n As Integer = p.Degree
        Dim a() As Double = p.Coefficients
        Dim wc As New MathNet.Numerics.Complex32(0, w)
        Dim c, s As MathNet.Numerics.Complex32
        If n = -1 Then
            Return CType(-1, MathNet.Numerics.Complex32)
        End If
        c = New MathNet.Numerics.Complex32(a(n), 0)
        If n = 0 Then Return c
        For i = n - 1 To 0 Step -1
            s = c * wc
            c = New MathNet.Numerics.Complex32(a(i), 0)
            c = s + c
        Next

        Return c
    End Function

    ''' <summary>
    ''' Real Horner evaluation: for 2s^2 + 3s + 1 at x = 2, stored as {1, 3, 2}, y goes 2, 7, 15.
    ''' The zero polynomial returns -1 rather than 0.
    ''' </summary>
    Public Function ValueAt(ByVal x As Double) As Double
        Dim cc() As Double = p.Coefficients
        Dim d As Integer = p.Degree
        Dim y As Double

        If d = -1 Then Return -1
        y = cc(d)
        If d = 0 Then Return y

        For i = d - 1 To 0 Step -1
            y = y * x + cc(i)
        Next
        Return y
    End Function
    ''' <summary>
    ''' Coefficient of the highest power. The zero polynomial has Degree -1, which puts the index
    ''' out of range.
    ''' </summary>
    Public Function TermLeading() As Double
        Dim cc() As Double = p.Coefficients
        Return cc(p.Degree)
    End Function
    Public Function TermZero() As Double
        Dim cc() As Double = p.Coefficients
        Return cc(0)
    End Function

    ''' <summary>
    ''' i is the power of s, since p keeps coefficients lowest first, so Term(0) is the constant.
    ''' </summary>
    Public Function Term(ByVal i As Integer) As Double
        Dim cc() As Double = p.Coefficients
        Return cc(i)
    End Function
    ''' <summary>
    ''' MathNet results are already lowest first, so they go through the dump constructor to avoid
    ''' reversal.
    ''' </summary>
    Public Shared Operator +(ByVal p1 As Polynomial, ByVal p2 As Polynomial) As Polynomial
        Dim pt As MathNet.Numerics.Polynomial
        Dim cc() As Double

        pt = MathNet.Numerics.Polynomial.Add(p1.p, p2.p)
        cc = pt.Coefficients
        Return New Polynomial("dump", cc)
    End Operator
    ''' <summary>
    ''' The scalar becomes a one-element array, which the highest-first constructor cannot reorder,
    ''' and is added as a constant term.
    ''' </summary>
    Public Shared Operator +(ByVal p1 As Polynomial, ByVal cc As Double) As Polynomial
        Dim p2 As Polynomial
        Dim cc1() As Double
        Dim pt As MathNet.Numerics.Polynomial
        Dim pp() As Double

        ReDim pp(0)
        pp(0) = cc
        p2 = New Polynomial(pp)
        pt = MathNet.Numerics.Polynomial.Add(p1.p, p2.p)
        cc1 = pt.Coefficients
        Return New Polynomial("dump", cc1)
    End Operator
    Public Shared Operator +(ByVal cc As Double, ByVal p1 As Polynomial) As Polynomial
        Dim p2 As Polynomial
        Dim cc1() As Double
        Dim pt As MathNet.Numerics.Polynomial
        Dim pp() As Double

        ReDim pp(0)
        pp(0) = cc
        p2 = New Polynomial(pp)
        pt = MathNet.Numerics.Polynomial.Add(p1.p, p2.p)
        cc1 = pt.Coefficients
        Return New Polynomial("dump", cc1)
    End Operator
    Public Shared Operator -(ByVal p1 As Polynomial, ByVal p2 As Polynomial) As Polynomial
        Dim pt As MathNet.Numerics.Polynomial
        Dim cc() As Double
        pt = MathNet.Numerics.Polynomial.Subtract(p1.p, p2.p)
        cc = pt.Coefficients
        Return New Polynomial("dump", cc)
    End Operator
    ''' <summary>
    ''' Computes cc - p2, with the scalar treated as a constant polynomial.
    ''' </summary>
    Public Shared Operator -(ByVal cc As Double, ByVal p2 As Polynomial) As Polynomial
        Dim p1 As Polynomial
        Dim cc1() As Double
        Dim pt As MathNet.Numerics.Polynomial
        Dim pp() As Double

        ReDim pp(0)
        pp(0) = cc
        p1 = New Polynomial(pp)
        pt = MathNet.Numerics.Polynomial.Subtract(p1.p, p2.p)
        cc1 = pt.Coefficients
        Return New Polynomial("dump", cc1)
    End Operator
    Public Shared Operator -(ByVal p1 As Polynomial, ByVal cc As Double) As Polynomial
        Dim p2 As Polynomial
        Dim cc1() As Double
        Dim pt As MathNet.Numerics.Polynomial
        Dim pp() As Double

        ReDim pp(0)
        pp(0) = cc
        p2 = New Polynomial(pp)
        pt = MathNet.Numerics.Polynomial.Subtract(p1.p, p2.p)
        cc1 = pt.Coefficients
        Return New Polynomial("dump", cc1)
    End Operator
    ''' <summary>
    ''' Cloning keeps the negation from touching p1's coefficient array.
    ''' </summary>
    Public Shared Operator -(ByVal p1 As Polynomial) As Polynomial
        Dim cc() As Double
        Dim d As Integer
        d = p1.p.Degree
        cc = p1.p.Coefficients.Clone
        For i = 0 To d
            cc(i) = -cc(i)
        Next
        Return New Polynomial("dump", cc)
    End Operator

    Public Shared Operator +(ByVal p1 As Polynomial) As Polynomial
        Dim cc() As Double


        Dim d As Integer = p1.p.Degree
        cc = p1.p.Coefficients
        Return New Polynomial("dump", cc)
    End Operator
    Public Shared Operator *(ByVal p1 As Polynomial, ByVal p2 As Polynomial) As Polynomial
        Dim cc() As Double
        Dim pt As MathNet.Numerics.Polynomial

        ' Two zero polynomials give the constant 0, built from {0}.
        If p1.p.Degree = -1 And p2.p.Degree = -1 Then
            Dim cc1() As Double
            ReDim cc1(0)
            cc1(0) = 0
            Return New Polynomial("dump", cc1)
        End If
        pt = MathNet.Numerics.Polynomial.Multiply(p1.p, p2.p)
        cc = pt.Coefficients
        Return New Polynomial("dump", cc)

    End Operator
    ''' <summary>
    ''' Scales coefficients 0 to Degree, so a zero polynomial, with Degree -1, gives an empty
    ''' coefficient array.
    ''' </summary>
    Public Shared Operator *(ByVal c As Double, ByVal p1 As Polynomial) As Polynomial
        Dim d As Integer = p1.p.Degree
        Dim cc(), cc1() As Double
        cc = p1.p.Coefficients
        ReDim cc1(d)
        For i = 0 To d
            cc1(i) = cc(i) * c
        Next
        Return New Polynomial("dump", cc1)

    End Operator
    Public Shared Operator *(ByVal p1 As Polynomial, ByVal c As Double) As Polynomial
        Dim cc(), cc1() As Double
        Dim d As Integer = p1.p.Degree
        cc = p1.p.Coefficients
        ReDim cc1(d)
        For i = 0 To d
            cc1(i) = cc(i) * c
        Next
        Return New Polynomial("dump", cc1)

    End Operator

    ''' <summary>
    ''' Division follows Double rules, so c = 0 gives infinite or NaN coefficients.
    ''' </summary>
    Public Shared Operator /(ByVal p1 As Polynomial, ByVal c As Double) As Polynomial
        Dim cc(), cc1() As Double
        Dim d As Integer = p1.p.Degree
        cc = p1.p.Coefficients
        ReDim cc1(d)
        For i = 0 To d
            cc1(i) = cc(i) / c
        Next
        Return New Polynomial("dump", cc1)
    End Operator
    ''' <summary>
    ''' Compares degrees, then each coefficient exactly, unlike equal, which allows a difference of
    ''' up to 1e-6.
    ''' </summary>
    Public Shared Operator =(ByVal p1 As Polynomial, ByVal p2 As Polynomial) As Boolean
        Dim i1 As Boolean
        Dim d1, d2 As Integer
        Dim cc1(), cc2() As Double
        i1 = True
        d1 = p1.p.Degree
        d2 = p2.p.Degree
        If d1 <> d2 Then
            i1 = False
        Else
            cc1 = p1.p.Coefficients
            cc2 = p2.p.Coefficients

            For i = 0 To d1
                If cc1(i) <> cc2(i) Then i1 = False
            Next
        End If
        Return i1
    End Operator
    ''' <summary>
    ''' Exact negation of =: any differing degree or coefficient gives True.
    ''' </summary>
    Public Shared Operator <>(ByVal p1 As Polynomial, ByVal p2 As Polynomial) As Boolean
        Dim i1 As Boolean
        Dim d1, d2 As Integer
        Dim cc1(), cc2() As Double
        i1 = False
        d1 = p1.p.Degree
        d2 = p2.p.Degree
        If d1 <> d2 Then
            i1 = True
        Else
            cc1 = p1.p.Coefficients
            cc2 = p2.p.Coefficients

            For i = 0 To d1
                If cc1(i) <> cc2(i) Then i1 = True
            Next
        End If
        Return i1
    End Operator
    ''' <summary>
    ''' Tolerant comparison used by AssembleDecomposition. Degrees must match and each coefficient
    ''' may differ by at most 1e-6, so factors rebuilt from nearly equal roots count as one.
    ''' </summary>
    Function equal(ByRef a As MathNet.Numerics.Polynomial, ByRef b As MathNet.Numerics.Polynomial) As Boolean
        equal = False
        If a.Degree <> b.Degree Then Exit Function

        For i = 0 To a.Degree
            If Math.Abs(a.Coefficients(i) - b.Coefficients(i)) > 0.000001 Then Exit Function
        Next
        equal = True
        equal = True
    End Function
End Class
