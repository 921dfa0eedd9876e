''' <summary>
''' Converts text descriptions of time-domain sources and of linear integro-differential equations
''' into Laplace-domain ratios held as NDPolynomial values. LaplaceSourceMM does the core work on
''' one term. It strips spaces, lets RecodeMode move a time shift into the step, scans the
''' characters into a slot vector (coefficient, impulse, step, exponent rate, power of t, sine and
''' cosine frequency and phase), and hands that vector to LaplaceSource2Laplace, which picks a
''' transform case from which slots are nonzero. LaplaceSourceM and LaplaceSourceMT sum such terms
''' over separated lists. LaplaceIDEquation clears the shared LIDEDiff, LIDEInte and LIDE0 arrays,
''' fills them from the equation and its initial values, and divides to get the unknown's transform.
''' Parsing also sets the shared TimeSignFlag, TimeMarkFlag and ErrorFlag.
''' </summary>
Module SuLaplace

    ''' <summary>
    ''' Adds one to sTimeNo for every '&amp;'-separated item of s, counting on from the caller's
    ''' value rather than from zero. Within an item only the text before the first ':' is read; it
    ''' is split at '|' and passed term by term through LaplaceSourceMM into a local sum that starts
    ''' at zero.
    ''' </summary>
    Public Sub LaplaceSourceMT(ByVal s As String, ByRef sTimeNo As Integer)
        Dim stemp() As String = Split(s, "&")
        Dim dtemp() As String, stemp1() As String
        Dim i As Integer, j As Integer
        Dim kk As Integer = stemp.Length - 1
        Dim temp1 As NDPolynomial

        For i = 0 To kk
            stemp1 = Split(stemp(i), ":")
            If stemp1.Length = 1 Then
            End If
            sTimeNo += 1
            temp1 = New NDPolynomial(0, "1", "1")
            dtemp = Split(stemp1(0), "|")
            For j = 0 To dtemp.Length - 1
                temp1 += LaplaceSourceMM(dtemp(j))
            Next

        Next


    End Sub


    ''' <summary>
    ''' Sums the transforms of a list of source terms onto a zero NDPolynomial. The separator is ','
    ''' whenever s contains one, otherwise '|'. So '2u(t),exp(-3t)' and '2u(t)|exp(-3t)' both give
    ''' two terms, while text holding both separators splits only at the commas.
    ''' </summary>
    Public Function LaplaceSourceM(ByVal s As String) As NDPolynomial
        Dim stemp As String = ","
        If Not s.Contains(",") Then stemp = "|"
        Dim dtemp() As String = Split(s, stemp)
        Dim i As Integer
        Dim tempND, tempND1 As NDPolynomial
        tempND = New NDPolynomial(0, "1", "1")
        For i = 0 To dtemp.Length - 1
            tempND += LaplaceSourceMM(dtemp(i))
        Next
        Debug.Print(tempND.expNas)
        Return tempND
    End Function


    ''' <summary>
    ''' Removes every ' ' character, one at a time; tabs and other white space stay, and empty input
    ''' gives an empty string.
    ''' </summary>
    Public Function DeleteSpace(ByVal s As String) As String
        Dim stemp, sg As String
        Dim i, j As Integer
        stemp = ""
        j = Len(s)
        For i = 1 To j
            sg = Mid(s, i, 1)
            If sg <> " " Then
                stemp = stemp + sg
            End If
        Next
        Return stemp
    End Function
    ''' <summary>
    ''' Rewrites a term multiplied by a shifted step so that the shift lives only in the step. For
    ''' '3(t-1)u(t-1)', splitting at 'u(t' leaves '3(t-1)' and '-1)', so s1 becomes '(t-1)'. Each
    ''' '(t-1)' before the step turns into 't', giving '3tu(t-1)'. Only the text after the first
    ''' 'u(t' sets the shift.
    ''' </summary>
    Private Function RecodeMode(ByVal s As String) As String
        Dim s1, s2 As String
        Dim stemp() As String
        Dim snew() As String
        Dim i, j, k As Integer

        RecodeMode = s
        s1 = ""
        stemp = Split(s, "u(t")

        ' No step at all, or a plain 'u(t)', needs no rewriting.
        If stemp.Length = 1 Then GoTo s3

        If Mid(stemp(1), 1, 1) = ")" Then GoTo s3

        s1 = "(t" + stemp(1)
        Debug.Print("s1= " + s1)
        snew = Split(stemp(0), s1)
        ' The shift text does not occur before the step, as in a lone 'u(t-2)' whose leading part
        ' is empty, so s comes back unchanged.
        If snew.Length = 1 Then GoTo s3
        s2 = ""
        ' Each gap between pieces was one occurrence of s1 and becomes 't'; empty pieces add
        ' nothing but still get their 't'.
        For i = 0 To snew.Length - 2
            If snew(i) <> "" Then
                s2 += snew(i)
            End If
            s2 += "t"
        Next
        RecodeMode = s2 + snew(snew.Length - 1) + "u" + s1
s3:
        Debug.Print("RecodeMode== " + RecodeMode)
    End Function
    ''' <summary>
    ''' Turns one source term into its transform. The term is scanned left to right with JJJ as a
    ''' state that also names the Lvector slot LaplaceSourceSub1 fills: 0 coefficient, 1 impulse, 2
    ''' step, 3 exponent rate, 4 power of t, 5 and 6 sine frequency and phase, 7 and 8 cosine
    ''' frequency and phase, and -1 after a closing parenthesis. Slot 9 keeps the step's constant.
    ''' The filled vector then goes to LaplaceSource2Laplace.
    ''' </summary>
    Public Function LaplaceSourceMM(ByVal s As String) As NDPolynomial
        Dim Tvalue As Double, Nvalue As Double
        Dim flag1, FlagDeviode As Boolean
        Dim temp, temp1 As String
        Dim i, JJJ As Integer
        Dim Lvector(30) As Double
        Dim tempNDP As NDPolynomial
        Dim flag_par As Boolean, flag_digit As Boolean
        Dim CNT_ut As String, FlagDataDevide As Double
        'DeleteSpace ss for free pattern input
        s = DeleteSpace(s)
        ' Done before scanning so that a shifted factor such as (t-1) reads as plain t and only
        ' the step carries the shift.
        s = RecodeMode(s)
        If s.Trim = "-d(t)" Then
            Return New NDPolynomial(-1, "1", "1")
        End If
        ' Only the exact text '0'; forms like '0.0' go through the scan.
        If s = "0" Then
            Return New NDPolynomial(0, "1", "1")
        End If
        ' A leading 'C' or 'L' bypasses the scan. The rest of the text is handed to NDPolynomial
        ' as the numerator string, over '1' for 'C' and over '1,0' for 'L'.
        If Mid(s, 1, 1) = "C" Then
            temp = Mid(s, 2, Len(s) - 1)
            Return New NDPolynomial(1, temp, "1")
        End If
        If Mid(s, 1, 1) = "L" Then
            temp = Mid(s, 2, Len(s) - 1)
            Return New NDPolynomial(1, temp, "1,0")
        End If

        For i = 0 To 30
            Lvector(i) = 0
        Next
        flag_par = False
        flag_digit = False
        CNT_ut = ""
        ' The gain defaults to 1 for a term whose scan never stores a coefficient.
        Lvector(0) = 1
        JJJ = 0             'it is for the d and sin cos term 1
        temp1 = ""        'this is for source vector t and sin cos
        ' The first matching Case handles each character. So '-' always lands in the sign case,
        ' where it seeds temp1 for a following number, while digits and '.' extend temp1.
        For i = 1 To s.Length
            temp = Mid(s, i, 1)
            Select Case temp
                Case " "
                ' The number before '/' waits in FlagDataDevide and is divided by the next stored
                ' number, so '1/2u(t)' stores 1 over the value of '2' as the coefficient.
                Case "/"
                    FlagDataDevide = Val(temp1)
                    flag_digit = True
                    temp1 = ""
                ' Any pending number becomes the coefficient, since JJJ is still 0 here for a term
                ' that starts with 'd', and the impulse slot is marked.
                Case "d"
                    If JJJ <> 0 Then
                        Debug.Print(" Wrong in 'd' ")
                    End If
                    LaplaceSourceSub1(JJJ, Lvector, temp1, FlagDataDevide, flag_digit)
                    Lvector(1) = 1
                    JJJ = 1
                Case "u", "step"
                    ' After t^, pending digits are the power of a bare t^n.
                    If JJJ = 0 Or (JJJ = 4 And s.Contains("^")) Then LaplaceSourceSub1(JJJ, Lvector, temp1, FlagDataDevide, flag_digit)
                    ' The step argument is collected afresh from here until ')'.
                    CNT_ut = ""
                    JJJ = 2     ' it is the 'u' in the laplce mode
                ' A name letter first stores any pending coefficient when no mode has started.
                ' Because 's' is caught here rather than in the default case, 'cos' is recognised
                ' at its 's' by temp1 already holding 'co'; 'exp' and 'sin' are completed in the
                ' default case.
                Case "e", "s", "c"
                    If temp1 = "co" Then
                        JJJ = 7
                    ElseIf JJJ = 0 Then
                        LaplaceSourceSub1(JJJ, Lvector, temp1, FlagDataDevide, flag_digit)
                    End If
                    temp1 = temp
                Case "t"     'encounter the [t] in here
                    Select Case JJJ

                        Case 0      'this is the single case (t)
                            LaplaceSourceSub1(JJJ, Lvector, temp1, FlagDataDevide, flag_digit)
                            Lvector(4) = 1
                            JJJ = 4
                        Case 2           ' the case t in the u
                            CNT_ut += temp
                            ' Set only when the step argument starts with '-t', as in u(-t+2);
                            ' u(2-t) does not set it.
                            If CNT_ut = "-t" Then
                                TimeSignFlag = True
                            End If

                        ' In 'd(t)' the t closes the impulse, storing 1 in its slot when no number
                        ' is pending.
                        Case 1
                            LaplaceSourceSub1(JJJ, Lvector, temp1, FlagDataDevide, flag_digit)
                            JJJ = -1
                        Case 4
                        Case 3          'it is a expt , the t is encounter in the expt
                            ' 'exp(-t)' has only a sign before t, read as rate -1; 'exp(t)' leaves
                            ' temp1 empty, which stores 1.
                            If temp1 = "-" Then
                                temp1 = "-1"
                            End If
                            LaplaceSourceSub1(JJJ, Lvector, temp1, FlagDataDevide, flag_digit)
                        ' In 'cos(3t)' or 'sin(3t)' the digits before t are the frequency, stored
                        ' in slot 7 or 5.
                        Case 7
                            LaplaceSourceSub1(JJJ, Lvector, temp1, FlagDataDevide, flag_digit)
                        Case 5
                            LaplaceSourceSub1(JJJ, Lvector, temp1, FlagDataDevide, flag_digit)

                    End Select

                ' A sign restarts the number text. Inside a step it joins the argument. Inside sin
                ' or cos it moves from the frequency state to the phase state (5 to 6, 7 to 8), so
                ' in 'sin(2t-30)' the '-30' later lands in slot 6.
                Case "+", "-"
                    temp1 = ""
                    If temp = "-" Then temp1 = "-"
                    Select Case JJJ
                        Case 2
                            CNT_ut += temp
                        Case 3
                        Case 7
                            JJJ = 8
                        Case 5
                            JJJ = 6
                    End Select
                Case "("
                    If flag_par Then Debug.Print(" There is a problim with '(' ")
                    flag_par = True
                    temp1 = ""

                Case ")"
                    ' Closing a step: LaplaceTakeCareUt splits the argument into its t coefficient
                    ' and its constant. The constant goes to slot 9, and the coefficient,
                    ' formatted by Str, goes to the step slot with no pending division applied.
                    If JJJ = 2 Then
                        LaplaceTakeCareUt(CNT_ut, Tvalue, Nvalue)
                        Lvector(9) = Nvalue
                        LaplaceSourceSub1(JJJ, Lvector, Str(Tvalue), FlagDataDevide, False)

                        JJJ = -1
                    ElseIf JJJ <> -1 And JJJ <> 7 And JJJ <> 5 And JJJ <> 3 Then
                        If Not flag_par Then Debug.Print(" There is a problim with '(' ")
                        LaplaceSourceSub1(JJJ, Lvector, temp1, FlagDataDevide, flag_digit)

                        JJJ = -1
                        flag_par = False
                    Else
                        JJJ = -1
                        flag_par = False
                    End If

                ' Only a power of t is expected; the digits after '^' accumulate and are stored as
                ' the power at the next 'u' or at the end.
                Case "^"
                    If JJJ <> 4 Then Debug.Print(" There is a problim with '^' ")

                Case "0" To "9", ".", "-"
                    temp1 += temp
                    If JJJ = 2 Then
                        CNT_ut += temp
                    End If
                ' Letters build a name in temp1, and the state switches once 'exp' or 'sin' is
                ' complete.
                Case Else
                    temp1 += temp
                    Select Case temp1
                        Case "exp"
                            JJJ = 3
                        Case "sin"
                            JJJ = 5
                        Case "cos"
                            JJJ = 7
                    End Select
            End Select
        Next
        ' Text with no mode letter, such as "5", is stored here as the coefficient alone, and a
        ' trailing t^n as the power.
        If JJJ = 0 Or (JJJ = 4 And s.Contains("^")) Then
            LaplaceSourceSub1(JJJ, Lvector, temp1, FlagDataDevide, flag_digit)
        End If
        ' Slot 9, the step's constant (for example -1 from u(t-1)), is copied onto the result's
        ' expNas; it stays 0 when there is no shifted step.
        LaplaceSourceMM = LaplaceSource2Laplace(Lvector)
        Debug.Print("vd(LMode.ut)== " & Lvector(9))
        LaplaceSourceMM.expNas = Lvector(9)
    End Function
    ''' <summary>
    ''' Parses s with throwaway Tvalue and Nvalue, so the caller gets no values back.
    ''' </summary>
    Public Sub LaplaceTakeCareUt(ByVal s As String)

        LaplaceTakeCareUt(s, 0, 0)
    End Sub
    ''' <summary>
    ''' Splits a linear step argument into the coefficient of t (Tvalue) and the constant (Nvalue).
    ''' Text before 't' gives the coefficient, with '' or '+' read as 1 and '-' as -1, and a sign
    ''' following collected text closes a constant. For '-2t+3', Tvalue is -2 and Nvalue 3; for
    ''' '1-t', Nvalue is 1 and Tvalue -1. Without a 't', Tvalue stays 0.
    ''' </summary>
    Public Sub LaplaceTakeCareUt(ByVal s As String, ByRef Tvalue As Double, ByRef Nvalue As Double)
        Dim snum As String, tempstr As String
        Dim i As Integer


        tempstr = ""
        Nvalue = 0
        Tvalue = 0
        For i = 1 To s.Length
            snum = Mid(s, i, 1)
            Select Case snum
                Case "t"
                    Select Case tempstr
                        Case "", "+"
                            Tvalue = 1
                        Case "-"
                            Tvalue = -1
                        Case Else
                            Tvalue = Val(tempstr)

                    End Select
                    tempstr = ""
                Case "-", "+"
                    If tempstr <> "" Then
                        Nvalue = Val(tempstr)
                        tempstr = snum
                    Else
                        tempstr = snum
                    End If
                Case Else
                    tempstr += snum

            End Select
        Next
        ' This picks up a constant at the end of the argument, such as the '-1' of 't-1'.
        If tempstr <> "" Then Nvalue = Val(tempstr)


    End Sub
    ''' <summary>
    ''' True when exactly one of a and b is nonzero. Not binds looser than '=', so the first test
    ''' reads Not (a = 0) And (b = 0).
    ''' </summary>
    Private Function LaplaceCheckExclusive(ByVal a As Double, ByVal b As Double) As Boolean

        If Not a = 0 And b = 0 Then Return True
        If a = 0 And Not b = 0 Then Return True
        Return False

    End Function
    ''' <summary>
    ''' True only when each of the six slots is nonzero exactly where its flag is nonzero, so a flag
    ''' of 1 means present with any value and 0 means absent.
    ''' </summary>
    Private Function LaplaceCheckSourceMode(ByVal vd() As Double, ByVal d As Integer, ByVal u As Integer, ByVal e As Integer, ByVal t As Integer, ByVal cos As Integer, ByVal sin As Integer) As Boolean

        If LaplaceCheckExclusive(vd(LMode.d), d) Then Return False
        If LaplaceCheckExclusive(vd(LMode.u), u) Then Return False
        If LaplaceCheckExclusive(vd(LMode.exp), e) Then Return False
        If LaplaceCheckExclusive(vd(LMode.t), t) Then Return False
        If LaplaceCheckExclusive(vd(LMode.cosWt), cos) Then Return False
        If LaplaceCheckExclusive(vd(LMode.sinWt), sin) Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Chooses a transform from which slots are nonzero. Checks run in order and the first match
    ''' returns, so pure impulse, pure step and bare coefficient are settled before the exponential
    ''' and sine/cosine branches read values. The entries follow the standard transform table when
    ''' coefficient lists run from the highest power of s down, e.g. {1, -a} as s - a.
    ''' </summary>
    Private Function LaplaceSource2Laplace(ByRef vd() As Double) As NDPolynomial
        Dim k1 As Double, s1, s2 As String
        Dim TempPoly1, TempPoly2, TempPoly3 As Polynomial
        Dim i, k As Integer, tempND As NDPolynomial, j As Integer
        Dim temp1() As Double
        Debug.Print("xxx d= " + vd(LMode.d).ToString() + "  u= " + vd(LMode.u).ToString() + "  e= " + vd(LMode.exp).ToString + " t= " + vd(LMode.t).ToString + _
                    "  cos= " + vd(LMode.cosWt).ToString + "  sin= " + vd(LMode.sinWt).ToString)
        If LaplaceCheckSourceMode(vd, 1, 0, 0, 0, 0, 0) Then Return New NDPolynomial(vd(0), "1", "1") 'd(t)
        If LaplaceCheckSourceMode(vd, 0, 1, 0, 0, 0, 0) Then Return New NDPolynomial(vd(0), "1", "1,0") 'c u(t)

        ' A term with no mode slot set, such as the constant '5', is transformed like 5 times a
        ' step (5 over '1,0'), and this is flagged through TimeMarkFlag.
        If LaplaceCheckSourceMode(vd, 0, 0, 0, 0, 0, 0) Then
            TimeMarkFlag = True
            Return New NDPolynomial(vd(0), "1", "1,0")  'u(t)
        End If
        ' Handles t^n with or without the step. k1 takes the coefficient unless it is 1 or 0, is
        ' multiplied by 1 through n, and the denominator gains one ',0' per power. For 3t^2 this
        ' gives k1 = 3·1·2 = 6 over '1,0,0,0', i.e. n!/s^(n+1) scaled.
        If LaplaceCheckSourceMode(vd, 0, 0, 0, 1, 0, 0) Or LaplaceCheckSourceMode(vd, 0, 1, 0, 1, 0, 0) Then
            k1 = 1
            s2 = "1"
            s1 = "1,0"
            If Not vd(0) = 1 And Not vd(0) = 0 Then k1 = vd(0)
            For i = 1 To vd(LMode.t)
                s1 += ",0"
                k1 *= i
            Next
            Return New NDPolynomial(k1, s2, s1)
        End If
        If Not vd(LMode.exp) = 0 Then

            ' e^(at)·sin(wt): numerator w over s^2 - 2a·s + a^2 + w^2, so 'exp(-2t)sin(3t)' gives
            ' {3} over {1, 4, 13}.
            If Not vd(LMode.sinWt) = 0 Then
                k1 = vd(0)
                ReDim temp1(0)
                temp1(0) = vd(LMode.sinWt)
                TempPoly1 = New Polynomial(temp1)
                ReDim temp1(2)
                temp1(0) = 1
                temp1(1) = -2 * vd(LMode.exp)
                temp1(2) = vd(LMode.exp) ^ 2 + vd(LMode.sinWt) ^ 2
                TempPoly2 = New Polynomial(temp1)
                Return New NDPolynomial(k1, TempPoly1, TempPoly2)
            ElseIf Not vd(LMode.cosWt) = 0 Then
                k1 = vd(0)
                ReDim temp1(1)
                temp1(0) = 1
                temp1(1) = -vd(LMode.exp)
                TempPoly1 = New Polynomial(temp1)
                ReDim temp1(2)
                temp1(0) = 1
                temp1(1) = -2 * vd(LMode.exp)
                temp1(2) = vd(LMode.exp) ^ 2 + vd(LMode.cosWt) ^ 2
                TempPoly2 = New Polynomial(temp1)
                Return New NDPolynomial(k1, TempPoly1, TempPoly2)

            ElseIf vd(LMode.t) = 0 Then
                ReDim temp1(1)
                temp1(0) = 1
                temp1(1) = -vd(LMode.exp)
                TempPoly2 = New Polynomial(temp1)
                Return New NDPolynomial(vd(0), "1", TempPoly2)
            Else
                Debug.Print("444 LaplaceSource2Laplace   vd(LMode.c)== " + vd(0).ToString())
                ReDim temp1(1)
                temp1(0) = 1
                temp1(1) = -vd(LMode.exp)
                TempPoly1 = New Polynomial(temp1)
                TempPoly2 = TempPoly1
                k1 = 1
                For i = 1 To vd(LMode.t)
                    k1 *= i
                    TempPoly2 *= TempPoly1
                Next
                ' A zero coefficient is read as 1 in the numerator.
                If vd(0) = 0 Then
                    ReDim temp1(0)
                    temp1(0) = 1
                    TempPoly3 = New Polynomial(temp1)
                Else
                    ReDim temp1(0)
                    temp1(0) = vd(0)
                    TempPoly3 = New Polynomial(temp1)
                End If
                Return New NDPolynomial(k1, TempPoly3, TempPoly2)
            End If
        Else
            ' Sine without an exponential: the numerator is w, or with a phase p in slot 6 the
            ' pair sin(p·deg2pi), w·cos(p·deg2pi). It sits over s^2 + w^2, following sin(wt + p) =
            ' sin p·cos wt + cos p·sin wt.
            If Not vd(LMode.sinWt) = 0 Then           '  it is for the sine cosine 
                k1 = vd(0)
                If vd(6) = 0 Then
                    ReDim temp1(0)
                    temp1(0) = vd(LMode.sinWt)
                    TempPoly1 = New Polynomial(temp1)
                Else
                    ReDim temp1(1)
                    temp1(0) = Math.Sin(vd(6) * deg2pi)
                    temp1(1) = vd(LMode.sinWt) * Math.Cos(vd(6) * deg2pi)
                    TempPoly1 = New Polynomial(temp1)
                End If
                ReDim temp1(2)
                temp1(0) = 1
                temp1(1) = 0
                temp1(2) = vd(LMode.sinWt) ^ 2
                TempPoly2 = New Polynomial(temp1)
                tempND = New NDPolynomial(k1, TempPoly1, TempPoly2)
                ' A factor t^n is applied by n rounds of Differential and Simple plus a sign flip
                ' for odd n, matching the rule that t^n·f(t) transforms to (-1)^n times the nth
                ' derivative of F.
                If Not vd(LMode.t) = 0 Then
                    For k = 1 To vd(LMode.t)
                        tempND.Differential()
                        tempND.Simple()
                    Next
                    If vd(LMode.t) Mod 2 = 1 Then tempND = -1 * tempND
                End If

                LaplaceSource2Laplace = tempND
            ElseIf Not vd(LMode.cosWt) = 0 Then           'it is for the cos 
                k1 = vd(0)
                If vd(8) = 0 Then
                    ReDim temp1(1)
                    temp1(0) = 1
                    temp1(1) = 0
                    TempPoly1 = New Polynomial(temp1)
                Else
                    ReDim temp1(1)
                    temp1(0) = Math.Cos(vd(8) * deg2pi)
                    temp1(1) = -vd(LMode.cosWt) * Math.Sin(vd(8) * deg2pi)
                    TempPoly1 = New Polynomial(temp1)
                End If
                ReDim temp1(2)
                temp1(0) = 1
                temp1(1) = 0
                temp1(2) = vd(LMode.cosWt) ^ 2
                TempPoly2 = New Polynomial(temp1)
                Dim tempND1 As NDPolynomial = New NDPolynomial(k1, TempPoly1, TempPoly2)
                If Not vd(LMode.t) = 0 Then
                    For k = 1 To vd(LMode.t)
                        tempND1.Differential()
                        tempND1.Simple()
                    Next
                    If vd(LMode.t) Mod 2 = 1 Then tempND1 = -1 * tempND1
                End If

                LaplaceSource2Laplace = tempND1
            Else
                ' Any other mix, such as d together with u, gives the constant 999.
                Return New NDPolynomial(999, "1", "1")

            End If              ' end if the sin and the cosine 
        End If                  ' end if the e=0

    End Function
    ''' <summary>
    ''' Stores the pending number text tempSS into slot flag of vd. Empty text means an implicit 1
    ''' and leaves tempSS and a pending division untouched. Otherwise a pending '/' divides ND by
    ''' the value, and both NDflag and tempSS are cleared through ByRef so the next slot starts
    ''' fresh.
    ''' </summary>
    Private Sub LaplaceSourceSub1(ByVal flag As Integer, ByRef vd() As Double, ByRef tempSS As String, ByVal ND As Double, ByRef NDflag As Boolean)

        If tempSS = "" Then
            vd(flag) = 1
        Else
            If NDflag Then
                vd(flag) = ND / String2Value(tempSS)
            Else
                vd(flag) = String2Value(tempSS)
            End If
            NDflag = False
            tempSS = ""
        End If



    End Sub
    ''' <summary>
    ''' Maps a slot vector to a transform with direct value tests instead of LaplaceCheckSourceMode.
    ''' The impulse is taken only when its slot is exactly 1, and the step only when the exponential
    ''' slot is zero, whatever else is set; the same exponential and sine/cosine formulas follow.
    ''' </summary>
    Private Function LaplaceSource2LaplaceBack(ByRef vd() As Double) As NDPolynomial
        Dim k1 As Double, s1, s2 As String

        Dim TempPoly1, TempPoly2, TempPoly3 As Polynomial
        Dim i, k As Integer, tempND As NDPolynomial, j As Integer
        Dim temp1() As Double
        Debug.Print("d= " + vd(LMode.d).ToString() + "  u= " + vd(LMode.u).ToString() + "  e= " + vd(LMode.exp).ToString + " t= " + vd(LMode.t).ToString + _
                    "  cos= " + vd(LMode.cosWt).ToString + "  sin= " + vd(LMode.sinWt).ToString)
        If vd(LMode.d) = 1 Then Return New NDPolynomial(vd(0), "1", "1") 'd(t)
        If vd(LMode.u) = 1 And vd(LMode.exp) = 0 Then Return New NDPolynomial(vd(0), "1", "1,0") 'c u(t)
        If vd(LMode.u) = 0 And vd(LMode.exp) = 0 And vd(LMode.t) = 0 Then
            If vd(LMode.cosWt) = 0 And vd(LMode.sinWt) = 0 Then
                TimeMarkFlag = True
                Return New NDPolynomial(vd(0), "1", "1,0")  'u(t)
            End If

        End If
        Debug.Print("22 LaplaceSource2Laplace   vd(LMode.c)== " + vd(0).ToString())
        If Not vd(LMode.exp) = 0 Then
            Debug.Print("333 LaplaceSource2Laplace   vd(LMode.c)== " + vd(0).ToString())
            If Not vd(LMode.sinWt) = 0 Then
                k1 = vd(0)
                ReDim temp1(0)
                temp1(0) = vd(LMode.sinWt)
                TempPoly1 = New Polynomial(temp1)
                ReDim temp1(2)
                temp1(0) = 1
                temp1(1) = -2 * vd(LMode.exp)
                temp1(2) = vd(LMode.exp) ^ 2 + vd(LMode.sinWt) ^ 2
                TempPoly2 = New Polynomial(temp1)
                Return New NDPolynomial(k1, TempPoly1, TempPoly2)
            ElseIf Not vd(LMode.cosWt) = 0 Then
                k1 = vd(0)
                ReDim temp1(1)
                temp1(0) = 1
                temp1(1) = -vd(LMode.exp)
                TempPoly1 = New Polynomial(temp1)
                ReDim temp1(2)
                temp1(0) = 1
                temp1(1) = -2 * vd(LMode.exp)
                temp1(2) = vd(LMode.exp) ^ 2 + vd(LMode.cosWt) ^ 2
                TempPoly2 = New Polynomial(temp1)
                Return New NDPolynomial(k1, TempPoly1, TempPoly2)

            ElseIf vd(LMode.t) = 0 Then
                ReDim temp1(1)
                temp1(0) = 1
                temp1(1) = -vd(LMode.exp)
                TempPoly2 = New Polynomial(temp1)
                Return New NDPolynomial(vd(0), "1", TempPoly2)
            Else
                Debug.Print("444 LaplaceSource2Laplace   vd(LMode.c)== " + vd(0).ToString())
                ReDim temp1(1)
                temp1(0) = 1
                temp1(1) = -vd(LMode.exp)
                TempPoly1 = New Polynomial(temp1)
                TempPoly2 = TempPoly1
                k1 = 1
                For i = 1 To vd(LMode.t)
                    k1 *= i
                    TempPoly2 *= TempPoly1
                Next
                If vd(0) = 0 Then
                    ReDim temp1(0)
                    temp1(0) = 1
                    TempPoly3 = New Polynomial(temp1)
                Else
                    ReDim temp1(0)
                    temp1(0) = vd(0)
                    TempPoly3 = New Polynomial(temp1)
                End If
                Return New NDPolynomial(k1, TempPoly3, TempPoly2)
            End If
        Else
            If Not vd(LMode.sinWt) = 0 Then           '  it is for the sine cosine 
                k1 = vd(0)
                If vd(6) = 0 Then
                    ReDim temp1(0)
                    temp1(0) = vd(LMode.sinWt)
                    TempPoly1 = New Polynomial(temp1)
                Else
                    ReDim temp1(1)
                    temp1(0) = Math.Sin(vd(6) * deg2pi)
                    temp1(1) = vd(LMode.sinWt) * Math.Cos(vd(6) * deg2pi)
                    TempPoly1 = New Polynomial(temp1)
                End If
                ReDim temp1(2)
                temp1(0) = 1
                temp1(1) = 0
                temp1(2) = vd(LMode.sinWt) ^ 2
                TempPoly2 = New Polynomial(temp1)
                Return New NDPolynomial(k1, TempPoly1, TempPoly2)
            ElseIf Not vd(LMode.cosWt) = 0 Then           'it is for the cos 
                k1 = vd(0)
                If vd(8) = 0 Then
                    ReDim temp1(1)
                    temp1(0) = 1
                    temp1(1) = 0
                    TempPoly1 = New Polynomial(temp1)
                Else
                    ReDim temp1(1)
                    temp1(0) = Math.Cos(vd(8) * deg2pi)
                    temp1(1) = -vd(LMode.cosWt) * Math.Sin(vd(8) * deg2pi)
                    TempPoly1 = New Polynomial(temp1)
                End If
                ReDim temp1(2)
                temp1(0) = 1
                temp1(1) = 0
                temp1(2) = vd(LMode.cosWt) ^ 2
                TempPoly2 = New Polynomial(temp1)
                Return New NDPolynomial(k1, TempPoly1, TempPoly2)
            Else
                ' The remaining case is a power of t: the coefficient times n! over a denominator
                ' with one trailing 0 per power, a zero coefficient counting as 1.
                Debug.Print(" asdf vd(LMode.t)== " + vd(LMode.t).ToString())
                k1 = 1
                s2 = "1"
                s1 = "1,0"
                If Not vd(0) = 1 And Not vd(0) = 0 Then k1 = vd(0)
                For i = 1 To vd(LMode.t)
                    s1 += ",0"
                    k1 *= i
                Next
                Return New NDPolynomial(k1, s2, s1)
            End If
        End If


    End Function

    ''' <summary>
    ''' Reads a number with an optional one-letter scale suffix in steps of 1000. Blank text gives
    ''' 0.
    ''' </summary>
    Public Function valString(ByVal s As String) As Double
        Dim tempstring, tempstring2 As String
        s = Trim(s)
        If s.Length = 0 Then Return 0
        tempstring = Mid(s, Len(s), 1)
        tempstring2 = Mid(s, 1, Len(s) - 1)

        ' Suffixes are case-sensitive except k: 'M' scales by 10^6 and 'm' by 10^-3, so '4.7k'
        ' gives 4700 and '2.2u' gives 2.2e-6.
        Select Case tempstring
            Case "P"
                valString = Val(tempstring2) * (1000 ^ 5)
            Case "T"
                valString = Val(tempstring2) * (1000 ^ 4)
            Case "G"
                valString = Val(tempstring2) * (1000 ^ 3)
            Case "M"
                valString = Val(tempstring2) * (1000 ^ 2)
            Case "K", "k"
                valString = Val(tempstring2) * 1000
            Case "m"
                valString = Val(tempstring2) * (1000 ^ -1)
            Case "u"
                valString = Val(tempstring2) * (1000 ^ -2)
            Case "n"
                valString = Val(tempstring2) * (1000 ^ -3)
            Case "p"
                valString = Val(tempstring2) * (1000 ^ -4)
            Case "f"
                valString = Val(tempstring2) * (1000 ^ -5)
            ' With no known suffix, Val reads the leading number and stops at the first character
            ' it cannot use.
            Case Else
                valString = Val(s)

        End Select

    End Function
    ''' <summary>
    ''' Solves a linear integro-differential equation for the transform of its unknown. The
    ''' derivative and integral coefficients form the denominator, and the initial-value terms plus
    ''' the source transform form the numerator.
    ''' </summary>
    Public Function LaplaceIDEquation(ByVal eq As String, ByVal iniC As String) As NDPolynomial
        Dim i, k, L2, L3 As Integer
        Dim temp0, temp1, temp2, timeSource As String
        Dim tempND, LeftND, RightND, LeftND2, RightND2, fND As NDPolynomial
        temp0 = ""
        ' The shared arrays hold orders 0 to 10 and are cleared so that terms from an earlier
        ' equation do not carry over.
        For i = 0 To 10
            LIDEDiff(i) = 0
            LIDE0(i) = 0
            LIDEInte(i) = 0
        Next
        LaplaceIDiniC(iniC)
        LaplaceIDEquation1(eq, temp0)
        For i = 0 To 4
            Debug.Print("i= " + i.ToString() + "  LIDEDiff(i)= " + LIDEDiff(i).ToString + "   LIDEinte(i)= " + LIDEInte(i).ToString + "   LIDE0(i)= " + LIDE0(i).ToString)
        Next
        LeftND = NDPZero
        ' tempND is the factor that each derivative order multiplies by and each integral order
        ' divides by.
        tempND = New NDPolynomial(1, "1,0", "1")
        For i = 10 To 0 Step -1
            If LIDEDiff(i) <> 0 Then
                fND = New NDPolynomial(LIDEDiff(i), "1", "1")
                If Not i = 0 Then
                    For k = 1 To i
                        fND *= tempND
                    Next
                End If
                LeftND += fND
            End If

        Next
        LeftND.Print("1 NDP=")
        RightND = NDPZero
        ' Integral terms divide by tempND once per order, and their sum joins LeftND to give the
        ' full denominator.
        For i = 10 To 1 Step -1
            If Not LIDEInte(i) = 0 Then
                fND = New NDPolynomial(LIDEInte(i), "1", "1")

                For k = 1 To i
                    fND /= tempND
                Next
                RightND += fND
            End If
        Next
        LeftND += RightND

        LeftND.Print("2  NDP=")
        LeftND2 = NDPZero

        ' Initial-value terms for a derivative of order i come from Horner steps: LIDE0(0)·s^(i-1)
        ' + LIDE0(1)·s^(i-2) + ... + LIDE0(i-1), scaled by that order's coefficient. For i = 2
        ' this is LIDE0(0)·s + LIDE0(1). Integral terms add none.
        For i = 10 To 1 Step -1
            If Not LIDEDiff(i) = 0 Then
                fND = New NDPolynomial(LIDE0(0), "1", "1")
                If i = 1 Then
                Else
                    For k = 1 To i - 1
                        fND = fND * tempND + New NDPolynomial(LIDE0(k), "1", "1")
                    Next
                End If
                LeftND2 += fND * LIDEDiff(i)
            End If

        Next
        LeftND2.Print("3 NDP0= ")

        ' The source text right of '=' is transformed twice, once for the printout and once for
        ' the sum.
        RightND2 = LaplaceSourceM(temp0)
        RightND2.Print(temp0 + "   sOURCEsTRING ==>")
        LeftND2 += LaplaceSourceM(temp0)
        LeftND2.Print("Last== ")
        ' For '2df+3f=u(t)' with 'f=1': LIDEDiff(1)=2, LIDEDiff(0)=3 and LIDE0(0)=1. The ratio is
        ' therefore (2 + transform of u(t)) over (2·tempND + 3).
        LeftND = LeftND2 / LeftND
        LeftND.Print(" f= ")
        Return LeftND
    End Function
    ''' <summary>
    ''' Splits eq at '=' into the left side and the source text, then reads each signed term on the
    ''' left. The count of 'd' letters gives the derivative order and the count of 'i' letters the
    ''' integral order. 'f' is skipped, and every other character joins the coefficient text read by
    ''' valString; for '2df+3f', LIDEDiff(1)=2 and LIDEDiff(0)=3.
    ''' </summary>
    Private Sub LaplaceIDEquation1(ByVal eq As String, ByRef SourceString As String)
        Dim temp1() As String = Split(eq, "=")
        Dim i, L1, L2, flag As Integer
        Dim s, stemp1, s1 As String

        ' Anything but exactly one '=' sets the shared ErrorFlag and returns before SourceString
        ' or any coefficient is written.
        If Not temp1.Length = 2 Then
            Debug.Print(" The format of equation " + eq + " is Wrong !")
            ErrorFlag = True
            Exit Sub
        End If
        SourceString = temp1(1)

        L1 = 1
        L2 = 0 'd 个数
        flag = 0 'i 个数
        stemp1 = ""
        For i = 1 To temp1(0).Length

            s = Mid(temp1(0), i, 1)
            Select Case s
                Case "f"
                Case "d"
                    L2 += 1
                Case "i"
                    flag += 1
                Case " "
                Case "+"
                    ' A leading '+' is skipped without closing a term.
                    If i = 1 Then
                        stemp1 = ""
                        GoTo s1
                    End If
                    If stemp1 = "" Then stemp1 = "1"
                    ' A sign closes the term read so far; an empty coefficient means 1. The term
                    ' goes to LIDEDiff by its 'd' count unless it had an 'i', in which case it
                    ' goes to LIDEInte by its 'i' count. A repeated order overwrites.
                    If flag = 0 Then LIDEDiff(L2) = valString(stemp1) * L1 Else LIDEInte(flag) = valString(stemp1) * L1

                    stemp1 = ""
                    L1 = 1
                    L2 = 0
                    flag = 0
                Case "-"
                    ' A leading '-' only makes the first term negative.
                    If i = 1 Then
                        stemp1 = ""
                        L1 = -1
                        GoTo s1
                    End If
                    If stemp1 = "" Then stemp1 = "1"
                    If flag = 0 Then LIDEDiff(L2) = valString(stemp1) * L1 Else LIDEInte(flag) = valString(stemp1) * L1

                    stemp1 = ""
                    ' The '-' also sets the sign of the term that follows it.
                    L1 = -1
                    L2 = 0
                    flag = 0
                Case Else
                    stemp1 += s
            End Select
s1:
        Next

        ' The last term has no sign after it, so it is stored here.
        If stemp1 = "" Then stemp1 = "1"
        If flag = 0 Then LIDEDiff(L2) = valString(stemp1) * L1 Else LIDEInte(flag) = valString(stemp1) * L1

    End Sub
    ''' <summary>
    ''' Reads initial values such as 'f=1, df=-2' into LIDE0, indexed by the number of 'd' letters,
    ''' giving LIDE0(0)=1 and LIDE0(1)=-2. The separator is ',' if present, otherwise '|'.
    ''' </summary>
    Private Sub LaplaceIDiniC(ByVal iniC As String)
        Dim stemp() As String
        Dim s, s1, s2 As String
        Dim flag, i, j, k As Integer
        Dim temp0 As String
        Dim temp1() As String
        Dim d As String = ","
        If Not iniC.Contains(",") Then d = "|"
        stemp = Split(iniC, d)
        For i = 0 To stemp.Length - 1
            ' An empty item, as after a trailing separator, sets no initial value.
            If stemp(i).Trim = "" Then Continue For
            s1 = ""
            flag = 0
            s2 = ""
            ' 'd' letters anywhere count the order. After '=', every character except 'f', 'd' and
            ' space joins the value text, while other characters before '=' are dropped.
            For j = 1 To stemp(i).Length
                s = Mid(stemp(i), j, 1)
                Select Case s
                    Case "f"
                    Case "d"
                        flag += 1
                    Case "0"
                        If s1 = "=" Then s2 += s
                    Case "="
                        s1 = "="
                    Case " "
                        GoTo asdf1
                    Case Else
                        If s1 = "=" Then s2 += s
                End Select
asdf1:
            Next

            temp1 = {i.ToString(), "   ===== LIDE0 === ", s2, " id== ", flag.ToString()}
            Debug.Print(String.Concat(temp1))
            ' A missing value gives 0 through valString, and a later item of the same order
            ' overwrites an earlier one.
            LIDE0(flag) = valString(s2)
            temp1 = {stemp(i), " i= ", i.ToString(), "  ", LIDE0(flag).ToString()}
            Debug.Print(String.Concat(temp1))
        Next
    End Sub

End Module
'*********************************end of Laplace section
