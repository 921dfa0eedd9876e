''' <summary>
''' Turns an s-domain ratio (an NDPolynomial) into a time-domain function, both as display text and
''' as numeric values. Each constructor prints the ratio, runs PartialFractions, then SetTerm walks
''' the denominator factors and fills the parallel arrays TermN, TermD and Dpower, one entry per
''' factor and power, taking partial-fraction coefficients from NDP.px in the order the factors are
''' visited. TimeDomainString renders the polynomial part as impulse terms and the fraction terms
''' inside a u(t) bracket; TimeDomainValue sums the same terms numerically. A single repeated
''' quadratic denominator instead goes through ConstructComplexedForSinCosPrime, which matches the
''' ratio against t^(n-1)sin or cos transforms. The overloads that take t set a delay that the text
''' output uses.
''' </summary>
Public Class InverseLaplace
    Public NDP As NDPolynomial
    ''' <summary>
    ''' Index is the last filled slot of TermN, TermD and Dpower; while it is -1, TimeDomainString
    ''' returns "0" and TimeDomainValue returns 0.
    ''' </summary>
    Public Index As Integer = -1
    ''' <summary>
    ''' These arrays have 21 slots each (0 to 20), and all three share Index.
    ''' </summary>
    Public TermN(20), TermD(20) As Polynomial
    Public Dpower(20) As Integer
    ''' <summary>
    ''' Read cursor into NDP.px: a linear factor takes one coefficient and a quadratic factor takes
    ''' two.
    ''' </summary>
    Private pCol As Integer = -1
    Private FlagPrintI As Integer = 1
    ''' <summary>
    ''' A positive delay is written as u(t-T); see TimeMarkS.
    ''' </summary>
    Private timeMark As Double
    Private timeMarkString As String
    Private SinCospFlag As Boolean = False
    ''' <summary>
    ''' Set by ConstructComplexedForSinCosPrime: 1 means the sin form matched, 0 the cos form, and 2
    ''' neither, which makes TcomplexedVSinCosp show a message box.
    ''' </summary>
    Private SCFlag As Integer
    Private SinCospString As String
    Private SinCospPower As Integer
    Private SinCospOmega, SinCospConst As Double
    Sub New(ByVal temp As NDPolynomial, ByVal Flag As Integer)
        FlagPrintI = Flag
        NDP = temp
        NDP.Print("--------  to inverse Laplace Flag ")
        NDP.PartialFractions()
        SetTerm()
    End Sub
    Sub New(ByVal temp As NDPolynomial)
        FlagPrintI = 0
        FlagPrintS = 0
        NDP = temp
        Debug.Print(" ")
        NDP.Print("--------  to inverse Laplace !!! ")
        NDP.PartialFractions()
        SetTerm()
    End Sub
    ''' <summary>
    ''' Linear and quadratic factors are expanded in denominator order, so pCol advances in that
    ''' same order through px. If a quadratic factor comes back with a power above 1, the loop jumps
    ''' out to the sin/cos matching path.
    ''' </summary>
    Private Sub SetTerm()
        Dim I As Integer
        For I = 0 To NDP.D.pD.No
            If NDP.D.pD.pp(I).p.Degree = 1 Then
                ConstructSimple(I)
            End If

            If NDP.D.pD.pp(I).p.Degree = 2 Then
                SinCospPower = ConstructComplexed(I)
                If SinCospPower <> 1 Then
                    GoTo AFTERREVIEW
                End If
            End If

        Next
        Exit Sub
AFTERREVIEW:
        ' The sin/cos path only runs when the whole denominator is one quadratic factor; in any
        ' other case a message box is shown.
        If NDP.D.pD.No = 0 And NDP.D.pD.pp(0).p.Degree = 2 Then
            ConstructComplexedForSinCosPrime()
            SinCospFlag = True
        Else
            MsgBox("SomeThing Wrong in SetTerm")
        End If
    End Sub

    Private Sub ConstructSimple(ByVal i As Integer) 'i means D.pD( index )
        Dim j As Integer
        ' For a factor of multiplicity m, the inner loop gives powers m, m-1, ..., 1. For example,
        ' m=3 gives Dpower 3, 2, 1, so the highest power comes first.
        For j = 1 To NDP.D.pD.ppNo(i)
            Index += 1
            TermD(Index) = NDP.D.pD.pp(i)
            Dpower(Index) = 0
            For k = j To NDP.D.pD.ppNo(i)
                Dpower(Index) = Dpower(Index) + 1
            Next
            pCol += 1
            ' The numerator over a linear factor is a constant, taken from the next px
            ' coefficient.
            TermN(Index) = New Polynomial(New Double() {NDP.px(pCol)})
            Dim s As String = CStr(Index) & " : " & TermN(Index).ToString & "/" & TermD(Index).ToString & "  Dpower= " & CStr(Dpower(Index))
            If FlagPrintI > 1 Then Debug.Print(s)
        Next

    End Sub

    Private Function ConstructComplexed(ByVal i As Integer) As Integer 'i means D.pD(index)
        Dim j As Integer
        Dim P(1) As Double
        For j = 1 To NDP.D.pD.ppNo(i)
            Index += 1
            TermD(Index) = NDP.D.pD.pp(i)
            Dpower(Index) = 0
            For k = j To NDP.D.pD.ppNo(i)
                Dpower(Index) = Dpower(Index) + 1
            Next
            ' The power is returned before any px is consumed, so SetTerm can switch to the
            ' sin/cos path.
            If Dpower(Index) > 1 Then
                Return (Dpower(Index))
            End If
            pCol += 1
            ' The first px becomes the s coefficient (P(1)) and the next px becomes the constant
            ' (P(0)).
            P(1) = NDP.px(pCol)
            pCol += 1
            P(0) = NDP.px(pCol)
            TermN(Index) = New Polynomial(P)
            Dim s As String = CStr(Index) & " : " & TermN(Index).ToString & "/" & TermD(Index).ToString & "  Dpower= " & CStr(Dpower(Index))
            If FlagPrintI > 1 Then Debug.Print(s)
        Next


        Return (1)
    End Function
    ''' <summary>
    ''' Uses L{t f(t)} = -F'(s): differentiating a transform and negating it n-1 times gives the
    ''' transform of t^(n-1) times the original function. If NDP divided by that result simplifies
    ''' to a bare constant C, the answer is C t^(n-1) sin(ωt). Otherwise the cos form is tried next.
    ''' </summary>
    Public Sub ConstructComplexedForSinCosPrime()
        NDP.Print("Origin == ")
        Dim a0, a1 As Double
        a0 = NDP.D.pD.pp(0).Term(0)
        a1 = NDP.D.pD.pp(0).Term(1)
        Debug.Print("a0=  " & CStr(a0) & "    a1= " & CStr(a1))

        ' a0 is treated as ω², so ω = sqrt(a0).
        SinCospOmega = Str(Math.Sqrt(a0))
        Dim sss As String = "1,0," & Str(a0)
        Dim ssn As String
        Dim ND As NDPolynomial = New NDPolynomial(1, SinCospOmega, sss)
        ND.Print("sin TestNDP= ")
        Dim i As Integer
        ' For example, with power n=2 one step turns ω/(s²+ω²) into 2ωs/(s²+ω²)², which is the
        ' transform of t·sin(ωt).
        For i = 2 To SinCospPower
            ND.Differential()
            ND *= -1.0
            ND.Simple()
            ND.Print(" Differential TestNDP= ")
        Next
        ND = NDP / ND
        ND.Simple()
        ND.Print("Div TestNDP= ")
        ' When both N and D are one, the quotient is only the constant ND.C, so NDP is an exact
        ' multiple of the test transform.
        If ND.N.IsOne And ND.D.IsOne Then
            Index = 0
            Dpower(Index) = 0
            TermN(Index) = NDP.N
            TermD(Index) = NDP.D
            SinCospConst = ND.C
            Debug.Print(" c= " & CStr(ND.C))
            SinCospString = V2StrAdj7(ND.C) & "t^(" & V2StrAdj7(SinCospPower - 1) & ")"
            SinCospString &= "sin(" & V2StrAdj7(SinCospOmega) & "t)"
            SinCospString = "[" & SinCospString & "]u(t)"
            SCFlag = 1
        Else
            ' Same test using the cos transform s/(s²+a0).
            ssn = "1,0"
            ND = New NDPolynomial(1, ssn, sss)
            ND.Print("cos TestNDP= ")
            For i = 2 To SinCospPower
                ND.Differential()
                ND *= -1.0
                ND.Simple()
                ND.Print("Differential TestNDP= ")
            Next
            ND = NDP / ND
            ND.Simple()
            ND.Print("Div TestNDP= ")
            If ND.N.IsOne And ND.D.IsOne Then
                Index = 0
                Dpower(Index) = 0
                TermN(Index) = NDP.N
                TermD(Index) = NDP.D

                SinCospConst = ND.C
                Debug.Print(" c= " & CStr(ND.C))
                SinCospString = V2StrAdj7(ND.C) & "t^(" & V2StrAdj7(SinCospPower - 1) & ")"
                SinCospString &= "cos(" & V2StrAdj7(SinCospOmega) & "t)"
                SinCospString = "[" & SinCospString & "]u(t)"
                SCFlag = 0
            Else
                SCFlag = 2
            End If

        End If

    End Sub
    ''' <summary>
    ''' Calls without a delay reset timeMark to 0. timeMarkString keeps its old value, but it is
    ''' ignored while timeMark is 0.
    ''' </summary>
    Public Sub TimeDomainPrint(ByVal s As String) ' print s == message
        timeMark = 0.0
        Debug.Print(s & " : " & TimeDomainString())
    End Sub
    ''' <summary>
    ''' For example, t=2 gives "-2", written as u(t-2); t=-1.5 gives "+1.5".
    ''' </summary>
    Private Sub TimeMarkS()
        If timeMark > 0.0 Then
            timeMarkString = "-" & Trim(Str(timeMark))
        Else
            timeMarkString = "+" & Trim(Str(Math.Abs((timeMark))))
        End If
    End Sub
    Public Sub TimeDomainPrint(ByVal s As String, ByVal t As Double) ' print s == message
        timeMark = t
        TimeMarkS()
        Debug.Print(s & " : " & TimeDomainString())
    End Sub
    Public Sub TimeDomainPrint()
        timeMark = 0.0
        Debug.Print(TimeDomainString())
    End Sub
    Public Sub TimeDomainPrint(ByVal t As Double)
        timeMark = t
        TimeMarkS()
        Debug.Print(TimeDomainString())
    End Sub
    Public Function TimeDomainString(ByVal t As Double) As String
        timeMark = t
        TimeMarkS()
        Return (TimeDomainString())
    End Function
    Private Function TimeDomainStringSinCosp() As String

        Return (SinCospString)
    End Function
    ''' <summary>
    ''' The polynomial part Lp is written highest power first: the constant becomes an impulse d(t),
    ''' and higher powers are written as coefficient·s^(k). The fraction terms follow inside
    ''' [..]u(t), and InsertT then applies expNas.
    ''' </summary>
    Public Function TimeDomainString() As String
        Dim s As String
        If SinCospFlag Then Return (TimeDomainStringSinCosp)

        s = ""
        If Index = -1 Then Return ("0")
        Dim I As Integer
        If NDP.Lp.p.Degree <> -1 Then
            For I = NDP.Lp.p.Degree To 0 Step -1
                ' A "+" is added only before positive coefficients after the first one; negative
                ' values supply their own sign.
                If I <> NDP.Lp.p.Degree And NDP.Lp.p.Coefficients(I) > 0.0 Then s &= " + "
                s &= V2StrAdj7(NDP.Lp.p.Coefficients(I))
                If I <> 0 Then
                    s &= "s^(" & CStr(I) & ")"
                Else
                    If timeMark = 0.0 Then
                        s &= "d(t)"
                    Else
                        s &= "d(t" & timeMarkString & ")"
                    End If
                End If
            Next
        End If
        Dim s1 As String
        s1 = ""
        For I = 0 To Index
            If TermD(I).p.Degree = 1 Then
                s1 &= Tsimple(I)
            Else
                s1 &= Tcomplexed(I)
            End If
        Next


        If timeMark = 0.0 Then
            If s = "" Then
                s1 = "[" & s1 & "]u(t)"
            Else
                s1 = " + [" & s1 & "]u(t)"
            End If
        Else
            If s = "" Then
                s1 = "[" & s1 & "]u(t" & timeMarkString & ")"
            Else
                s1 = " + [" & s1 & "]u(t" & timeMarkString & ")"
            End If
        End If

        s1 = InsertT(s1)
        Return (s & s1)
    End Function
    ''' <summary>
    ''' When expNas is nonzero, every letter t becomes (t+x) or (t-x). If the t already follows "(",
    ''' it becomes bare t+x to avoid doubled parentheses. For example, with expNas=2, "sin(3t)"
    ''' becomes "sin(3(t+2))" and "u(t)" becomes "u(t+2)".
    ''' </summary>
    Private Function InsertT(ByVal s As String) As String
        Dim s1 As String
        Dim T1, T2 As String
        Dim S2 As String
        InsertT = s
        If NDP.expNas <> 0.0 Then
            s1 = ""

            T2 = ""
            If NDP.expNas > 0.0 Then T2 = "t+" & Trim(Math.Abs(NDP.expNas))
            If NDP.expNas < 0.0 Then T2 = "t-" & Trim(Math.Abs(NDP.expNas))
            T1 = "(" & T2 & ")"

            For I = 1 To s.Length
                S2 = Mid(s, I, 1)
                If S2 = "t" Then
                    If I = 1 Then
                        s1 &= T1
                    Else
                        If Mid(s, I - 1, 1) = "(" Then
                            s1 &= T2
                        Else
                            s1 &= T1
                        End If
                    End If
                Else
                    s1 &= S2
                End If

            Next
            InsertT = s1
        End If

    End Function
    ''' <summary>
    ''' Renders b/(s+a)^n as b·t^(n-1)/(n-1)!·exp(-a t), reading a from the linear factor's constant
    ''' term. Terms with b inside ErrorTolerance produce no text.
    ''' </summary>
    Private Function Tsimple(ByVal i As Integer) As String
        Dim a, b As Double
        Dim s As String = ""
        b = TermN(i).p.Coefficients(0)
        a = TermD(i).p.Coefficients(0)

        If Math.Abs(b) < ErrorTolerance Then Return ("")
        s = V2StrAdj7(b)
        If i <> 0 And b > 0.0 Then s = "+" & s
        If Dpower(i) > 2 Then
            Dim c As Double
            c = b
            ' Dividing by 2 through n-1 forms (n-1)!. For example, Dpower=3 gives c = b/2 and the
            ' text c·t^2.
            For j = 3 To Dpower(i)
                c /= j - 1
            Next
            s = V2StrAdj7(c)
            If i <> 0 And c > 0.0 Then s = "+" & s
        End If
        If Dpower(i) > 1 Then
            s &= If(timeMark = 0.0, "t", "(t" & timeMarkString & ")") & "^" & Trim(V2StrAdj7(Dpower(i) - 1))
        End If
        ' The exp factor is left out when -a rounds to "0".
        If timeMark = 0.0 Then
            If V2StrAdj7(-a) <> "0" Then s &= "exp(" & V2StrAdj7(-a) & "t)"
        Else
            If V2StrAdj7(-a) <> "0" Then s &= "exp(" & V2StrAdj7(-a) & "(t" & timeMarkString & "))"

        End If
        Return s
    End Function
    ''' <summary>
    ''' Completes the square: s²+fs+e = (s+d)²+ω², with d=f/2 and ω=sqrt(e-d²). The numerator cs+b
    ''' is rewritten as c[(s+d)+(b/c-d)], which yields c·e^(-dt)cos ωt + c(b/c-d)/ω·e^(-dt)sin ωt.
    ''' For example, (s+3)/(s²+2s+5) gives d=1, ω=2, g=1, so e^(-t)cos(2t) + e^(-t)sin(2t).
    ''' </summary>
    Private Function Tcomplexed(ByVal i As Integer) As String

        ' exp(-a t)[ bsin(w t) + ccos(wt) ]
        '  = exp(-a t) csin (wt + C)
        'sin(A+B) = sinA*cos(B) + cosA*sin(B)
        ' e^(-at)( b sin(wt) + ccos(wt) )
        ' b = csin(C) c = cos(C)
        Dim a, b, c, d, e, f, g As Double
        Dim s, s1 As String
        ' A delayed call writes (t-T) wherever t stands.
        Dim tt As String = If(timeMark = 0.0, "t", "(t" & timeMarkString & ")")
        s = ""
        s1 = ""
        b = TermN(i).p.Coefficients(0)
        c = TermN(i).p.Coefficients(1)
        e = TermD(i).p.Coefficients(0)
        f = TermD(i).p.Coefficients(1)
        Debug.Print("mmm     Nv1= " & CStr(c) & " nv0=  " & CStr(b))

        ' A zero s coefficient skips to the sine-only code after this If.
        If c = 0.0 Then

        Else
            If FlagPrintS > 1 Then Debug.Print(" nv1= " & CStr(b) & " === " & CStr(c))
            a = c
            c = 1
            b /= a      '  Nv1 = 1, nv0 = b/a
            Debug.Print("Cos   c= " & CStr(a) & "  Nv1= " & CStr(c) & " nv0=  " & CStr(b))
            d = f / 2
            e = (e - (f / 2) ^ 2)
            e = Math.Sqrt(e)  'Omega
            g = a * (b - d) / e
            If FlagPrintS > 1 Then Debug.Print(CStr(d) & "  " & CStr(e) & " cosC= " & CStr(a) & "  " & CStr(g))  '
            Debug.Print(CStr(d) & "  " & CStr(e) & " cosC==== " & CStr(a) & "  " & CStr(g))  '
            If Math.Abs(a) > ErrorTolerance Then
                s = Trim(V2StrAdj7(a))
                If V2StrAdj7(-d) <> "0" Then s &= "exp(" & V2StrAdj7(-d) & tt & ")"
                s = s & "cos(" & Trim(V2StrAdj7((e))) & tt & ")"
                If i <> 0 And a > 0.0 Then s = "+" & s
            End If
            If Math.Abs(g) > ErrorTolerance Then
                s1 = Trim(V2StrAdj7(g))
                If V2StrAdj7(-d) <> "0" Then s1 &= "exp(" & V2StrAdj7(-d) & tt & ")"
                s1 &= "sin(" & Trim(V2StrAdj7((e))) & tt & ")"
                If g > 0.0 Then s1 = "+" & s1
                s &= s1
            End If
            Return (s)
        End If
        a = b
        Debug.Print("Sin   c= " & CStr(a) & "  Nv1= " & CStr(c) & " nv0=  " & CStr(b))
        d = f / 2
        ' A zero numerator contributes no text.
        If a = 0.0 Then
            Return ("")
        End If
        e = (e - (f / 2) ^ 2)
        e = Math.Sqrt(e)  'Omega
        ' b/((s+d)²+ω²) maps to (b/ω)·e^(-dt)sin ωt.
        a = a / e

        s1 = Trim(V2StrAdj7(a))
        If V2StrAdj7(-d) <> "0" Then s1 &= "exp(" & V2StrAdj7(-d) & tt & ")"
        s1 &= "sin(" & Trim(V2StrAdj7((e))) & tt & ")"
        If a > 0.0 Then s1 = "+" & s1
        s &= s1
        Return (s)

    End Function
    ''' <summary>
    ''' Tpoint intervals give Tpoint+1 samples, including both tB and tE.
    ''' </summary>
    Public Sub TimeDomainRange(ByVal tB As Double, ByVal tE As Double, ByVal Tpoint As Integer)
        Dim delt, t As Double
        delt = (tE - tB) / (Tpoint)
        t = tB
        For i = 0 To Tpoint
            Debug.Print("Time= " & CStr(t) & " : " & CStr(TimeDomainValue(t)))
            t += delt
        Next
    End Sub
    ''' <summary>
    ''' Sums the same terms that TimeDomainString renders, using neither timeMark nor expNas. The
    ''' constant of Lp is added only at exactly t=0, and higher Lp powers add nothing.
    ''' </summary>
    Public Function TimeDomainValue(ByVal t As Double) As Double
        If SinCospFlag Then Return (TcomplexedVSinCosp(t))

        TimeDomainValue = 0.0
        If Index = -1 Then Return (0.0)

        Dim I As Integer
        For I = 0 To Index
            If TermD(I).p.Degree = 1 Then
                TimeDomainValue += TsimpleV(I, t)
            Else
                TimeDomainValue += TcomplexedV(I, t)
            End If
        Next
        If t = 0 And NDP.Lp.p.Degree > -1 Then
            TimeDomainValue += NDP.Lp.p.Coefficients(0)
        End If

    End Function
    ''' <summary>
    ''' Numeric form of Tsimple. For example, b=4, a=1, Dpower=3, t=2 gives 4/2 = 2, then 2·2² = 8,
    ''' then 8·e^(-2) ≈ 1.083. At t=0, any power above 1 gives 0, because t^(n-1) is zero there.
    ''' </summary>
    Private Function TsimpleV(ByVal i As Integer, ByVal t As Double) As Double
        Dim a, b As Double
        Dim s As String = ""
        b = TermN(i).p.Coefficients(0)
        a = TermD(i).p.Coefficients(0)
        If t = 0.0 And Dpower(i) > 1 Then Return (0.0)
        TsimpleV = b
        If Dpower(i) > 2 Then
            For j = 3 To Dpower(i)
                TsimpleV /= j - 1
            Next
        End If
        If Dpower(i) > 1 Then
            For j = 2 To Dpower(i)
                TsimpleV *= t
            Next
        End If
        TsimpleV *= Math.Exp(-a * t)
        Return (TsimpleV)

    End Function
    Private Function TcomplexedVSinCosp(ByVal t As Double) As Double
        Dim temp As Double
        temp = 0.0
        Select Case SCFlag
            Case 0  ' cos()

                ' SinCospConst·t^(n-1)·cos(ωt), matching the text built when SCFlag was set to 0.
                temp = SinCospConst * t ^ (SinCospPower - 1) * Math.Cos(SinCospOmega * t)
            Case 1  ' sin()
                temp = SinCospConst * t ^ (SinCospPower - 1) * Math.Sin(SinCospOmega * t)
            Case Else
                MsgBox("Some thing is Wrong in TcomplexdVSinCosp")
        End Select
        Return (temp)
    End Function

    ''' <summary>
    ''' Numeric form of Tcomplexed, using the same square completion. In the (s+3)/(s²+2s+5)
    ''' example, t=0 gives 1·cos 0 + 1·sin 0 = 1.
    ''' </summary>
    Private Function TcomplexedV(ByVal i As Integer, ByVal t As Double) As Double

        ' exp(-a t)[ bsin(w t) + ccos(wt) ]
        '  = exp(-a t) csin (wt + C)
        'sin(A+B) = sinA*cos(B) + cosA*sin(B)
        ' e^(-at)( b sin(wt) + ccos(wt) )
        ' b = csin(C) c = cos(C)
        Dim a, b, c, d, e, f, g As Double
        b = TermN(i).p.Coefficients(0)
        c = TermN(i).p.Coefficients(1)
        e = TermD(i).p.Coefficients(0)
        f = TermD(i).p.Coefficients(1)
        If c = 0.0 Then

            a = b
            d = f / 2
            e = (e - (f / 2) ^ 2)
            e = Math.Sqrt(e)  'Omega
            Dim TcomplexdVSin As Double
            TcomplexdVSin = a / e
            TcomplexdVSin *= Math.Sin(e * t)
            TcomplexdVSin *= Math.Exp(-d * t)
            Return (TcomplexdVSin)

        Else

            a = c
            c = 1
            b /= a      '  Nv1 = 1, nv0 = b/a
            d = f / 2
            e = (e - (f / 2) ^ 2)
            e = Math.Sqrt(e)  'Omega
            ' g is the sine weight c(b/c-d)/ω, computed after b has been divided by c.
            g = a * (b - d) / e 'Amp
            Dim TcomplexdVCos, TcomplexdVSin As Double
            TcomplexdVCos = a * Math.Cos(e * t)
            TcomplexdVSin = g * Math.Sin(e * t)
            Dim TcomplexdV As Double
            TcomplexdV = TcomplexdVCos + TcomplexdVSin
            TcomplexdV *= Math.Exp(-d * t)
            Return (TcomplexdV)
        End If

    End Function
End Class
