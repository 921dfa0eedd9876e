' Holds a rational function as a scale C times numerator N over denominator D, with an optional
' polynomial part Lp and an exponent expNas that is only printed, and supplies parsing, printing,
' evaluation, algebra and partial-fraction expansion for it. Constructors either parse
' comma-separated coefficient text or take ready Polynomial objects. PartialFractions runs a fixed
' sequence: ProperFraction moves the quotient into Lp, Simple cancels shared factors and
' normalises C, D.Decomposition fills D.pD, and EquatingCoefficients builds a linear system in the
' shared fields pA, pb and px. The ECSimplePole and ECComplexedPole helpers fill that system
' column by column through the running counter pCol. The arithmetic operators return new objects
' built from combined C, N and D, with no factor cancellation.
Imports MathNet.Numerics

Public Class NDPolynomial
    ''' <summary>
    ''' Printed as an exp(expNas s) factor by Coefficients2String; no calculation in this class
    ''' reads it.
    ''' </summary>
    Public expNas As Double
    Public C As Double 'representation of 1st polynomial 2nd 
    Public N As Polynomial ' polynomial P1  = C N/D
    Public D As Polynomial

    ''' <summary>
    ''' Polynomial part split off by ProperFraction and added back by ImproperFraction; it is
    ''' printed ahead of the fraction unless it matches the zero polynomial held in Null.
    ''' </summary>
    Public Lp As New Polynomial(New Double() {0}) '   Polynomial(s) 2nd
    Public rN As System.Numerics.Complex(), rD As System.Numerics.Complex() '   Complex Root

    ''' <summary>
    ''' pA, pb and px form the coefficient-matching system of EquatingCoefficients: pA is (pdm1+1)
    ''' square with one column per unknown numerator coefficient, pCol is the last filled column and
    ''' pdm1 is the degree of D minus one.
    ''' </summary>
    Dim pA(,) As Double
    Dim pb() As Double
    Public px() As Double
    Dim pCol As Integer, pdm1 As Integer
    Dim Null As New Polynomial(New Double() {0})
    ''' <summary>
    ''' Values above 1 turn on the extra debug prints in the partial-fraction routines; at 1 they
    ''' stay silent.
    ''' </summary>
    Dim FlagPrintNDP As Integer = 1  '0 no print   1  C[ D.pD.pp(i).Print]
    Sub New(ByVal sN As String, ByVal sD As String)
        C = 1
        NewPolynomial("N", sN)
        NewPolynomial("D", sD)
        expNas = 0
    End Sub
    Sub New(ByVal cV As Double)
        C = cV
        NewPolynomial("N", "1")
        NewPolynomial("D", "1")
        expNas = 0
    End Sub
    ''' <summary>
    ''' With exactly one '*', the left part, stripped of parentheses, becomes a factor applied to N
    ''' through SuFunction.String2Value; with any other count only the text before the first '*' is
    ''' parsed. An empty string returns before any assignment, leaving N and D as Nothing and C at
    ''' 0.
    ''' </summary>
    Sub New(ByVal S As String) 'N/D   or N
        If S = "" Then Exit Sub
        Dim ch As String = ""       '(2/s)*(1 ,0 ,1/2)/(1,1/2)
        Dim coef As String = ""
        Dim i As Integer
        Dim ee() As String = Split(S, "*")
        If ee.Length = 2 Then
            For i = 1 To ee(0).Length 'extrat Coefficient
                ch = Mid(ee(0), i, 1)
                If (ch = ")" Or ch = "(") Then
                Else
                    coef = coef + ch
                End If
            Next
            S = ee(1)
        Else
            S = ee(0)
        End If  '(1,1/2)/(1 ,0 ,1/2)
        Dim d1 As String = "", c1 As String = ""
        Dim kf As Boolean = True
        ' '(' and ')' are dropped but toggle kf, a '/' inside parentheses stays in the numerator
        ' text, and the first '/' after a ')' ends the scan with i on it. For (1 ,0 ,1/2)/(1,1/2)
        ' the numerator text is '1 ,0 ,1/2' and i is 12.
        For i = 1 To S.Length  'extrat numerator
            c1 = Mid(S, i, 1)
            Select Case c1
                Case "("
                    kf = True : Continue For
                Case ")"
                    kf = False : Continue For
                Case "/"
                    If (kf = False) Then Exit For
            End Select
            d1 = d1 + c1
        Next
        N = New Polynomial(d1)
        If coef <> "" Then N *= SuFunction.String2Value(coef)
        ' When no '/' ends the scan, the loop leaves i at S.Length+1, so the denominator defaults
        ' to 1; otherwise the text after the bar, here '(1,1/2)', is parsed.
        If (S.Length - i <= 0) Then
            D = New Polynomial(New Double() {1})
        Else
            d1 = Mid(S, i + 1, S.Length - i)
            D = New Polynomial(d1)
        End If
        C = 1
        expNas = 0
    End Sub

    ''' <summary>
    ''' Same numerator scan as the string constructor, but with no leading coefficient and no
    ''' default denominator.
    ''' </summary>
    Sub Newback(ByVal S As String)  'N/D
        If S = "" Then Exit Sub
        Dim d1 As String = "", c1 As String = ""
        Dim kf As Boolean = True
        Dim i As Integer
        For i = 1 To S.Length  'extrat numerator
            c1 = Mid(S, i, 1)
            Select Case c1
                Case "("
                    kf = True : Continue For
                Case ")"
                    kf = False : Continue For
                Case "/"
                    If (kf = False) Then Exit For
            End Select
            d1 = d1 + c1
        Next
        N = New Polynomial(d1)
        d1 = Mid(S, i + 1, S.Length - i)
        Debug.Print("  2 temps=== " + d1)
        D = New Polynomial(d1)
        C = 1
        expNas = 0
    End Sub
    Sub New(ByVal cV As Double, ByVal sN As String, ByVal sD As String)
        C = cV
        NewPolynomial("N", sN)
        NewPolynomial("D", sD)
        expNas = 0
    End Sub
    ''' <summary>
    ''' Stores the given Polynomial objects directly rather than parsing; every operator below
    ''' builds its result through this overload.
    ''' </summary>
    Sub New(ByVal cV As Double, ByVal pN As Polynomial, ByVal pD As Polynomial)
        C = cV
        N = pN
        D = pD
        expNas = 0
    End Sub
    Sub New(ByVal cV As Double, ByVal pN As Polynomial, ByVal sD As String)
        C = cV
        N = pN
        NewPolynomial("D", sD)
        expNas = 0
    End Sub

    Sub New(ByVal cV As Double, ByVal sN As String, ByVal pD As Polynomial)
        C = cV
        NewPolynomial("N", sN)
        D = pD
        expNas = 0
    End Sub

    ''' <summary>
    ''' Conversion.Val reads only the leading number of each comma-separated item, so '1/2' yields 1
    ''' and an item that starts with no digit yields 0; the array order is passed to Polynomial
    ''' unchanged.
    ''' </summary>
    Private Sub NewPolynomial(ByVal ND As String, ByVal s As String)
        Dim ma() As Double

        Dim ss() As String = Split(s, ",")
        ReDim ma(ss.Length - 1)
        For i = 0 To ss.Length - 1 : ma(i) = Conversion.Val(ss(i)) : Next
        If ND = "N" Then N = New Polynomial(ma)
        If ND = "D" Then D = New Polynomial(ma)
    End Sub

    Public Sub Print(ByVal ss As String)
        Dim r As String = ss + " : " + Coefficients2String()
        Debug.Print(r)
    End Sub

    ''' <summary>
    ''' Formats as [Lp+]C*N[exp(expNas s)]/D; when C equals SuDeclare.EmptyD, the text '(Null)' is
    ''' printed instead of the number.
    ''' </summary>
    Public Function Coefficients2String() As String
        Dim r As String
        If (Lp.p.Equals(Me.Null.p)) Then
            r = ""
        Else
            r = Lp.Coefficients2String() + "+"
        End If
        If C = SuDeclare.EmptyD Then
            r = r + "(Null)*" + N.Coefficients2String()
            If (expNas <> 0) Then
                r = r + "[exp(" + Str(expNas) + "s)]"
            End If

            r = r + "/" + D.Coefficients2String()
        Else
            r = r + SuFunction.V2StrAdj7(C) + "*" + N.Coefficients2String()
            If (expNas <> 0) Then
                r = r + "[exp(" + Str(expNas) + "s)]"
            End If
            r = r + "/" + D.Coefficients2String()
        End If
        Return r
    End Function

    Public Sub Print()
        Debug.Print(Coefficients2String())
    End Sub

    ''' <summary>
    ''' Combines the values returned by N.s2jOmega and D.s2jOmega as C·n1/d1 in Complex32, so the
    ''' result has single precision even though C is Double.
    ''' </summary>
    Public Overloads Function s2jOmega(ByVal w As Double) As MathNet.Numerics.Complex32
        Dim NDA As MathNet.Numerics.Complex32 = New MathNet.Numerics.Complex32(C, 0)
        Dim n1 As MathNet.Numerics.Complex32 = N.s2jOmega(w)
        Dim d1 As MathNet.Numerics.Complex32
        d1 = D.s2jOmega(w)
        NDA = NDA * n1 / d1
        Return NDA
    End Function


    ''' <summary>
    ''' Same combination as the Double overload, but for a complex argument.
    ''' </summary>
    Public Overloads Function s2jOmega(ByVal w As MathNet.Numerics.Complex32) As MathNet.Numerics.Complex32
        Dim NDA As MathNet.Numerics.Complex32 = New MathNet.Numerics.Complex32(C, 0)
        Dim n1 As MathNet.Numerics.Complex32 = N.s2jOmega(w)
        Dim d1 As MathNet.Numerics.Complex32
        d1 = D.s2jOmega(w)
        NDA = NDA * n1 / d1
        Return NDA
    End Function


    ''' <summary>
    ''' Applies the initial value theorem, the limit of s·C·N/D as s grows: da is raised by one for
    ''' the extra s factor. For N=2 and D=s+3, da becomes 1, equal to db, so the leading-term ratio
    ''' scaled by C is returned; a denominator of higher degree gives 0, and a lower one gives
    ''' 1E+10.
    ''' </summary>
    Public Function ValueInitial() As Double
        Dim da As Integer = N.p.Degree
        Dim db As Integer = D.p.Degree
        da += 1
        If (db > da) Then
            Return 0
        ElseIf (db < da) Then
            Return 1E+10
        Else
            Return C * N.TermLeading / D.TermLeading
        End If
    End Function

    ''' <summary>
    ''' Ratio of the constant terms, times C. A zero D(0) gives Infinity or NaN from Double
    ''' division, not an exception.
    ''' </summary>
    Public Function dcGain() As Double
        Dim vf As Double
        vf = C * N.Term(0) / D.Term(0)
        Debug.Print("dcGain== " & vf)
        Return vf
    End Function

    ''' <summary>
    ''' When D.TermZero is zero, returns C·N.TermZero/D.Term(1), or 1E+10 if D.Term(1) is zero too;
    ''' otherwise vf keeps its initial 0. With Term(k) as the s^k coefficient this is the limit of
    ''' s·C·N/D as s goes to 0: N=4 and D=s²+2s give C·4/2.
    ''' </summary>
    Public Function ValueFinal() As Double
        Dim vf As Double
        If D.TermZero = 0 Then
            vf = D.Term(1)
            If vf = 0 Then
                vf = 1E+10
            Else
                vf = C * N.TermZero / D.Term(1)
            End If
        End If
        Return vf

    End Function

    ''' <summary>
    ''' Makes N and D monic by moving their leading coefficients into C: C=1, N=2s+4 and D=4s+8
    ''' become C=0.5, N=s+2 and D=s+2. A zero N (Degree -1) sets C to 0 and leaves N and D as they
    ''' are; a zero D is left unscaled.
    ''' </summary>
    Public Sub LeadOne()
        Dim cV As Double
        If N.p.Degree = -1 Then
            C = 0
            Exit Sub
        End If
        cV = N.p.Coefficients(N.p.Degree)
        C *= cV
        N /= cV
        If D.p.Degree = -1 Then Exit Sub
        cV = D.p.Coefficients(D.p.Degree)
        C /= cV
        D /= cV
    End Sub

    ''' <summary>
    ''' Skipped at C=0, so N keeps its coefficients when the scale is zero.
    ''' </summary>
    Public Sub C2One()
        If C = 0 Then Exit Sub
        N *= C
        C = 1
    End Sub

    ''' <summary>
    ''' Order matters: the quotient must leave N before Simple cancels factors, and D.pD must be
    ''' filled by D.Decomposition before EquatingCoefficients reads it. A zero C or a zero N leaves
    ''' everything untouched.
    ''' </summary>
    Public Sub PartialFractions()
        If C = 0 Then Exit Sub
        If N.p.Degree = -1 Then Exit Sub
        If FlagPrintNDP > 1 Then Debug.Print(" PartialFraction ================ ")
        ProperFraction()
        Simple()
        D.Decomposition()
        If FlagPrintNDP > 1 Then D.Print("D")
        If FlagPrintNDP > 1 Then N.Print("N")
        EquatingCoefficients()
    End Sub

    ''' <summary>
    ''' Matches N's coefficients against the sum of unknown numerators, each multiplied by D over
    ''' its own denominator, giving deg D unknowns. For D=(s+1)(s+2) with each factor counted once
    ''' and N=1, the columns are s+2 → [2,1] and s+1 → [1,1] in ascending powers, pb is [1,0], and
    ''' the solution 1, -1 means 1/(s+1) - 1/(s+2).
    ''' </summary>
    Private Sub EquatingCoefficients()
        Dim pCo() As Double
        pdm1 = D.p.Degree - 1
        ' A constant D has no poles, so there is nothing to expand.
        If pdm1 = -1 Then Exit Sub
        ReDim pA(pdm1, pdm1)
        ReDim pb(pdm1), px(pdm1)
        ' Must restart at -1 because each helper increments pCol before writing a column.
        pCol = -1
        ' A degree-1 factor adds one column per power and a degree-2 factor adds two; factors of
        ' other degrees add none.
        For i As Integer = 0 To D.pD.No
            If D.pD.pp(i).p.Degree = 1 Then ECSimplePole(i)
            If D.pD.pp(i).p.Degree = 2 Then ECComplexedPole(i)
        Next
        ' C is folded into N so that pb holds the full numerator; coefficients of N above pdm1 are
        ' not copied.
        N.p = N.p * C : C = 1
        pCo = N.p.Coefficients
        For i As Integer = 0 To pdm1
            If i > N.p.Degree Then Exit For
            pb(i) = pCo(i)
        Next
        ' px is passed alongside pA and pb and, being public, is where callers read what RealSolve
        ' leaves in it.
        SuDeclare.RealSolve(pA, pb, px)
        SuFunction.PrintMatrix(pA, " pA")
        SuFunction.PrintVector(pb, " pb")
        SuFunction.PrintVector(px, " px")
    End Sub


    ''' <summary>
    ''' A zero C, or an N whose coefficients are all zero (including the Degree -1 case, where the
    ''' loop never runs), counts as zero; D is not consulted.
    ''' </summary>
    Public Function EqualZero() As Boolean
        Dim pCo() As Double
        If C = 0 Then Return True
        Dim dmax As Integer = N.p.Degree
        pCo = N.p.Coefficients
        For i As Integer = 0 To dmax
            If pCo(i) <> 0 Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Treats the object as empty when C and N's constant coefficient both equal SuDeclare.EmptyD.
    ''' </summary>
    Public Function EqualEmpty() As Boolean
        If C <> SuDeclare.EmptyD Then Return False
        If N.p.Coefficients(0) <> SuDeclare.EmptyD Then Return False
        If N.p.Coefficients(0) <> SuDeclare.EmptyD Then Return False
        Return True
    End Function

    ''' <summary>
    ''' For a linear factor f counted m = ppNo(i) times, column j is f^(j-1) times every other
    ''' factor raised to its own count, i.e. D divided by f^(m-j+1), which pairs with an unknown
    ''' over f^(m-j+1). For D=(s+1)² the columns are 1 → [1,0] and s+1 → [1,1].
    ''' </summary>
    Private Sub ECSimplePole(ByVal i As Integer)
        Dim pp As Polynomial, pCo() As Double
        For j As Integer = 1 To D.pD.ppNo(i)
            pp = New Polynomial(New Double() {1})
            If j <> 1 Then
                For k As Integer = 2 To j
                    pp *= D.pD.pp(i)
                Next
            End If
            pCol += 1
            For k As Integer = 0 To D.pD.No
                If i <> k Then
                    For l As Integer = 1 To D.pD.ppNo(k)
                        pp *= D.pD.pp(k)
                    Next
                End If
            Next
            If FlagPrintNDP > 1 Then pp.Print("col : ")
            pCo = pp.p.Coefficients
            ' Rows above the column polynomial's degree keep the zero set by ReDim.
            For k As Integer = 0 To pdm1
                If k > pp.p.Degree Then Exit For
                pA(k, pCol) = pCo(k)
            Next
        Next
    End Sub
    ''' <summary>
    ''' Like ECSimplePole, but column j ≥ 2 multiplies in f ppNo(i)-j+1 times, reversing the power
    ''' order, and every column is printed regardless of FlagPrintNDP.
    ''' </summary>
    Private Sub ECSimplePoleBack(ByVal i As Integer)
        Debug.Print("i=== " & i & "   uuuuuu11111 D.pD.ppNo(i)==" & D.pD.ppNo(i))
        Dim pp As Polynomial, pCo() As Double
        For j As Integer = 1 To D.pD.ppNo(i)
            pp = New Polynomial(New Double() {1})
            If j <> 1 Then
                For k As Integer = j To D.pD.ppNo(i)
                    pp *= D.pD.pp(i)
                Next
            End If
            pCol += 1 : Debug.Print("kk kk== " & j & " pCol=== " & pCol & "   D.pD.No= " & D.pD.No)
            For k As Integer = 0 To D.pD.No
                If i <> k Then
                    For l As Integer = 1 To D.pD.ppNo(k)
                        pp *= D.pD.pp(k)
                    Next
                End If
            Next
            pp.Print("col : ")
            If FlagPrintNDP > 1 Then pp.Print("col : ")
            pCo = pp.p.Coefficients
            For k As Integer = 0 To pdm1
                If k > pp.p.Degree Then Exit For
                pA(k, pCol) = pCo(k)
            Next
        Next
    End Sub

    ''' <summary>
    ''' For a quadratic factor, each power yields two unknowns forming a numerator As+B: the m=0
    ''' column places the cofactor's coefficients as they are, and the m=1 column shifts them one
    ''' row up, i.e. multiplies by s. The cofactor has degree at most deg D - 2, so the shifted row
    ''' k+1 stays within pdm1.
    ''' </summary>
    Private Sub ECComplexedPole(ByVal i As Integer)
        Dim pp As Polynomial, pCo() As Double

        For j As Integer = 1 To D.pD.ppNo(i)
            pp = New Polynomial(New Double() {1})
            If j <> 1 Then
                For k As Integer = 2 To j
                    pp *= D.pD.pp(i)
                Next
            End If
            For k As Integer = 0 To D.pD.No
                If i <> k Then
                    For l As Integer = 1 To D.pD.ppNo(k)
                        pp *= D.pD.pp(k)
                    Next
                End If
            Next
            pCo = pp.p.Coefficients
            For m As Integer = 0 To 1
                pCol += 1
                For k As Integer = 0 To pdm1
                    If k > pp.p.Degree Then Exit For
                    pA(k + m, pCol) = pCo(k)
                Next
            Next
        Next
    End Sub
    ''' <summary>
    ''' Replaces the fraction by its derivative with the quotient rule, so D becomes D² and N
    ''' becomes N'D - ND'; C and Lp are left as they are, so the result stays scaled by C.
    ''' </summary>
    Public Sub Differential()
        Dim dfN, dfD As MathNet.Numerics.Polynomial
        Dim pn As Polynomial, pD As Polynomial
        '[u/v]'=(u'v-uv')/v^2
        pn = N : pD = D
        D = pD * pD
        dfN = pn.p.Differentiate : dfD = pD.p.Differentiate
        Dim dfn1 As Polynomial = New Polynomial(dfN), dfD1 As Polynomial = New Polynomial(dfD)
        N = dfn1 * pD - pn * dfD1
    End Sub

    ''' <summary>
    ''' The parameter D shadows the field D, so this overload differentiates the argument's N and D
    ''' and leaves this object unchanged.
    ''' </summary>
    Public Sub Differential(ByRef D As NDPolynomial)
        Dim dfN, dfD As MathNet.Numerics.Polynomial
        Dim pn As Polynomial, pD As Polynomial
        '[u/v]'=(u'v-uv')/v^2
        pn = D.N : pD = D.D
        D.D = pD * pD
        dfN = pn.p.Differentiate : dfD = pD.p.Differentiate
        Dim dfn1 As Polynomial = New Polynomial(dfN), dfD1 As Polynomial = New Polynomial(dfD)
        D.N = dfn1 * pD - pn * dfD1
    End Sub


    ''' <summary>
    ''' Inverse of ProperFraction: because ProperFractionR folds C into the quotient but not into
    ''' the remainder, C·N + Lp·D restores C times the original numerator; then Lp is zeroed and C
    ''' set to 1.
    ''' </summary>
    Public Sub ImproperFraction()
        N = C * N + Lp * D
        Lp *= 0
        C = 1
    End Sub
    ''' <summary>
    ''' MathNet DivideRemainder returns the quotient as Item1 and the remainder as Item2, read here
    ''' through late binding on Object. N becomes the remainder, which C still scales, while the
    ''' returned quotient is multiplied by C. For N=s²+3s+3 and D=s+1, the quotient is s+2 and the
    ''' remainder 1; an empty quotient is returned as {0}.
    ''' </summary>
    Public Function ProperFractionR() As Polynomial
        If FlagPrintNDP > 1 Then N.Print("N")
        If FlagPrintNDP > 1 Then D.Print("D")
        Dim b As Object = MathNet.Numerics.Polynomial.DivideRemainder(N.p, D.p), cc() As Double
        Dim quotient As MathNet.Numerics.Polynomial = b.item1, remainder As MathNet.Numerics.Polynomial = b.item2
        N = New Polynomial(remainder)
        If quotient.Degree = -1 Then
            cc = New Double() {0}
            Return New Polynomial(cc)
        End If
        Dim Lp1 As New Polynomial(quotient)
        Lp1 *= C
        Return Lp1
    End Function
    Public Sub ProperFraction()
        Lp = ProperFractionR()
    End Sub

    ''' <summary>
    ''' Factors N and D with PowerSeperate and prints each factor in pD, the numerator's as zeros
    ''' and the denominator's as poles.
    ''' </summary>
    Public Sub ZeroAndPole()
        N.PowerSeperate()
        Debug.Print("Zero=== ")
        For i As Integer = 0 To N.pD.No : N.pD.pp(i).Print() : Next

        D.PowerSeperate()
        Debug.Print("Pole=== ")
        For i As Integer = 0 To D.pD.No : D.pD.pp(i).Print() : Next
    End Sub
    ''' <summary>
    ''' C is first folded into N, leading zeros are dropped, and LeadOne moves both leading
    ''' coefficients into C; a zero numerator leaves C at 0 with N and D reset to 1. Otherwise each
    ''' N factor cancels at most one unused equal D factor, and the uncancelled factors are
    ''' multiplied back: (s+1)(s+2)/((s+1)(s+3)) becomes (s+2)/(s+3).
    ''' </summary>
    Public Sub Simple()
        C2One()
        Dim pN1 As New Polynomial(New Double() {1}), pD1 As New Polynomial(New Double() {1})
        ' Flags cover factor indices 0 to 100 on each side; FlagD stops one D factor from
        ' cancelling two N factors.
        Dim FlagN(100), FlagD(100) As Boolean
        N.DeleteLeadZero()
        LeadOne()
        If C = 0 Then
            N = New Polynomial(New Double() {1})
            D = New Polynomial(New Double() {1})
        Else
            N.PowerSeperate() : D.PowerSeperate()
            For i As Integer = 0 To N.pD.No
                For j As Integer = 0 To D.pD.No
                    If N.equal(N.pD.pp(i).p, D.pD.pp(j).p) And FlagD(j) = False Then
                        FlagN(i) = True : FlagD(j) = True : Exit For
                    End If
                Next
            Next
            For i As Integer = 0 To N.pD.No
                If FlagN(i) = False Then pN1.p = pN1.p * N.pD.pp(i).p
            Next
            For i As Integer = 0 To D.pD.No
                If FlagD(i) = False Then pD1.p = pD1.p * D.pD.pp(i).p
            Next
            N = pN1 : D = pD1
        End If
    End Sub

    ''' <summary>
    ''' C, N and D combine separately; the result gets a fresh zero Lp and expNas 0, so the
    ''' operands' values are not carried over, as with every operator below.
    ''' </summary>
    Public Overloads Shared Operator *(ByVal ND1 As NDPolynomial, ByVal ND2 As NDPolynomial) As NDPolynomial
        Dim cv As Double = ND1.C * ND2.C
        Dim p1 As Polynomial = ND1.N * ND2.N
        Dim p2 As Polynomial = ND1.D * ND2.D
        Dim ND As New NDPolynomial(cv, p1, p2)
        Return ND
    End Operator

    ''' <summary>
    ''' Multiplying by a polynomial touches only the numerator; C and D carry over.
    ''' </summary>
    Public Overloads Shared Operator *(ByVal ND As NDPolynomial, ByVal p As Polynomial) As NDPolynomial
        Dim p1 As Polynomial = ND.N * p
        Dim ND1 As New NDPolynomial(ND.C, p1, ND.D)
        Return ND1
    End Operator

    Public Overloads Shared Operator *(ByVal p As Polynomial, ByVal ND As NDPolynomial) As NDPolynomial
        Dim p1 As Polynomial = ND.N * p
        Dim ND1 As New NDPolynomial(ND.C, p1, ND.D)
        Return ND1
    End Operator

    Public Overloads Shared Operator *(ByVal cc As Double, ByVal ND As NDPolynomial) As NDPolynomial
        Dim cv As Double = ND.C * cc
        Dim ND1 As New NDPolynomial(cv, ND.N, ND.D)
        Return ND1
    End Operator

    Public Overloads Shared Operator *(ByVal ND As NDPolynomial, ByVal cc As Double) As NDPolynomial
        Dim cv As Double = ND.C * cc
        Dim ND1 As New NDPolynomial(cv, ND.N, ND.D)
        Return ND1
    End Operator


    Public Overloads Shared Operator <>(ByVal ND1 As NDPolynomial, ByVal ND2 As NDPolynomial) As Boolean
        Return Not (ND1 = ND2)
    End Operator

    ''' <summary>
    ''' Calls Simple on both operands first, so comparing changes them in place; N, D and C must
    ''' then all match, C exactly.
    ''' </summary>
    Public Overloads Shared Operator =(ByVal ND1 As NDPolynomial, ByVal ND2 As NDPolynomial) As Boolean
        ND1.Simple() : ND2.Simple()
        If ND1.N.equal(ND1.N.p, ND2.N.p) = False Then Return False
        If ND1.N.equal(ND1.D.p, ND2.D.p) = False Then Return False
        If ND1.C <> ND2.C Then Return False
        Return True
    End Operator

    ''' <summary>
    ''' Cross-multiplies: (C1N1/D1)/(C2N2/D2) = (C1/C2)·N1D2/(N2D1).
    ''' </summary>
    Public Overloads Shared Operator /(ByVal ND1 As NDPolynomial, ByVal ND2 As NDPolynomial) As NDPolynomial
        Dim cv As Double = ND1.C / ND2.C
        Dim p1 As Polynomial = ND1.N * ND2.D
        Dim p2 As Polynomial = ND1.D * ND2.N
        Dim ND As New NDPolynomial(cv, p1, p2)
        Return ND
    End Operator

    Public Overloads Shared Operator /(ByVal ND As NDPolynomial, ByVal p As Polynomial) As NDPolynomial
        Dim p2 As Polynomial = ND.D * p
        Dim ND1 As New NDPolynomial(ND.C, ND.N, p2)
        Return ND1
    End Operator

    ''' <summary>
    ''' Inverts ND: the result is (1/C)·p·D/N.
    ''' </summary>
    Public Overloads Shared Operator /(ByVal p As Polynomial, ByVal ND As NDPolynomial) As NDPolynomial
        Dim cv As Double = 1 / ND.C
        Dim p1 As Polynomial = p * ND.D
        Dim p2 As Polynomial = ND.N + 0
        Dim ND1 As New NDPolynomial(cv, p1, p2)
        Return ND1
    End Operator

    Public Overloads Shared Operator /(ByVal ND As NDPolynomial, ByVal cc As Double) As NDPolynomial
        Dim cv As Double = ND.C / cc
        Dim ND1 As New NDPolynomial(cv, ND.N, ND.D)
        Return ND1
    End Operator

    Public Overloads Shared Operator /(ByVal cc As Double, ByVal ND As NDPolynomial) As NDPolynomial
        Dim cv As Double = cc / ND.C
        Dim p1 As Polynomial = ND.D + 0
        Dim p2 As Polynomial = ND.N + 0
        Dim ND1 As New NDPolynomial(cv, p1, p2)
        Return ND1
    End Operator

    ''' <summary>
    ''' A zero C on either side returns the other operand's C, N and D unchanged, skipping the
    ''' common-denominator product. Otherwise each C is folded into its numerator over D1·D2, with
    ''' C=1 and no cancellation: 1/(s+1) + 1/(s+2) gives (2s+3)/((s+1)(s+2)).
    ''' </summary>
    Public Overloads Shared Operator +(ByVal ND1 As NDPolynomial, ByVal ND2 As NDPolynomial) As NDPolynomial
        Dim cv As Double = 1
        If ND1.C = 0 Then Return New NDPolynomial(ND2.C, ND2.N, ND2.D)
        If ND2.C = 0 Then Return New NDPolynomial(ND1.C, ND1.N, ND1.D)
        Dim p1 As Polynomial = ND1.C * ND1.N * ND2.D + ND2.C * ND2.N * ND1.D
        Dim p2 As Polynomial = ND1.D * ND2.D
        Dim ND As New NDPolynomial(cv, p1, p2)
        Return ND
    End Operator

    ''' <summary>
    ''' Brings p over D as C·N + D·p over D, with C reset to 1.
    ''' </summary>
    Public Overloads Shared Operator +(ByVal ND As NDPolynomial, ByVal p As Polynomial) As NDPolynomial
        Dim cv As Double = 1
        Dim p1 As Polynomial = ND.C * ND.N + ND.D * p
        Dim p2 As Polynomial = ND.D + 0
        Dim ND1 As New NDPolynomial(cv, p1, p2)
        Return ND1
    End Operator

    Public Overloads Shared Operator +(ByVal p As Polynomial, ByVal ND As NDPolynomial) As NDPolynomial
        Dim cv As Double = 1
        Dim p1 As Polynomial = ND.C * ND.N + ND.D * p
        Dim p2 As Polynomial = ND.D + 0
        Dim ND1 As New NDPolynomial(cv, p1, p2)
        Return ND1
    End Operator


    Public Overloads Shared Operator +(ByVal ND As NDPolynomial, ByVal cc As Double) As NDPolynomial
        Dim cv As Double = 1
        Dim p1 As Polynomial = ND.C * ND.N + ND.D * cc
        Dim p2 As Polynomial = ND.D + 0
        Dim ND1 As New NDPolynomial(cv, p1, p2)
        Return ND1
    End Operator

    Public Overloads Shared Operator +(ByVal cc As Double, ByVal ND As NDPolynomial) As NDPolynomial
        Dim cv As Double = 1
        Dim p1 As Polynomial = ND.C * ND.N + ND.D * cc
        Dim p2 As Polynomial = ND.D + 0
        Dim ND1 As New NDPolynomial(cv, p1, p2)
        Return ND1
    End Operator

    ''' <summary>
    ''' Unlike +, there is no shortcut for a zero C; the difference is always formed over D1·D2.
    ''' </summary>
    Public Overloads Shared Operator -(ByVal ND1 As NDPolynomial, ByVal ND2 As NDPolynomial) As NDPolynomial
        Dim cv As Double = 1
        Dim p1 As Polynomial = ND1.C * ND1.N * ND2.D - ND2.C * ND2.N * ND1.D
        Dim p2 As Polynomial = ND1.D * ND2.D
        Dim ND As New NDPolynomial(cv, p1, p2)
        Return ND
    End Operator

    Public Overloads Shared Operator -(ByVal ND As NDPolynomial, ByVal p As Polynomial) As NDPolynomial
        Dim cv As Double = 1
        Dim p1 As Polynomial = ND.C * ND.N - ND.D * p
        Dim p2 As Polynomial = ND.D + 0
        Dim ND1 As New NDPolynomial(cv, p1, p2)
        Return ND1
    End Operator

    ''' <summary>
    ''' The polynomial comes first here, so the numerator is D·p - C·N.
    ''' </summary>
    Public Overloads Shared Operator -(ByVal p As Polynomial, ByVal ND As NDPolynomial) As NDPolynomial
        Dim cv As Double = 1
        Dim p1 As Polynomial = ND.D * p - ND.C * ND.N
        Dim p2 As Polynomial = ND.D + 0
        Dim ND1 As New NDPolynomial(cv, p1, p2)
        Return ND1
    End Operator

    Public Overloads Shared Operator -(ByVal ND As NDPolynomial, ByVal cc As Double) As NDPolynomial
        Dim cv As Double = 1
        Dim p1 As Polynomial = ND.C * ND.N - ND.D * cc
        Dim p2 As Polynomial = ND.D + 0
        Dim ND1 As New NDPolynomial(cv, p1, p2)
        Return ND1
    End Operator

    Public Overloads Shared Operator -(ByVal cc As Double, ByVal ND As NDPolynomial) As NDPolynomial
        Dim cv As Double = 1
        Dim p1 As Polynomial = ND.D * cc - ND.C * ND.N
        Dim p2 As Polynomial = ND.D + 0
        Dim ND1 As New NDPolynomial(cv, p1, p2)
        Return ND1
    End Operator

    ''' <summary>
    ''' Negation flips only C.
    ''' </summary>
    Public Overloads Shared Operator -(ByVal ND As NDPolynomial) As NDPolynomial
        Dim cv As Double = -ND.C
        Dim p1 As Polynomial = ND.N + 0
        Dim p2 As Polynomial = ND.D + 0
        Dim ND1 As New NDPolynomial(cv, p1, p2)
        Return ND1
    End Operator

    Public Overloads Shared Operator +(ByVal ND As NDPolynomial) As NDPolynomial
        Dim cv As Double = ND.C
        Dim ND1 As New NDPolynomial(cv, ND.N, ND.D)
        Return ND1
    End Operator

End Class
