'▼　Laplace Transform Code
Imports MathNet.Numerics

Friend Module SuFunction
    ''' <summary>
    ''' Composite Simpson's rule over equally spaced samples: f holds n+1 values f(0)..f(n) spanning
    ''' [a, b], and for even n the weights come out as 1,4,2,4,...,4,1 times h/3, with h = (b-a)/n.
    ''' Example: n = 2 and f = {0, 1, 4} (x squared at 0, 1, 2) gives s = 8 with no loop pass, then
    ''' 8*2/3/2 = 8/3, the exact integral.
    ''' </summary>
    Public Function Simpson(ByVal a As Double, ByVal b As Double, ByVal n As Integer, ByVal f() As Double)
        Dim s As Double
        Dim i, k As Integer
        s = f(0) + 4.0# * f(1) + f(n)
        ' Each pass adds an even-index sample with weight 2 and the following odd-index sample
        ' with weight 4, covering f(2) to f(n-1), since f(0), f(1) and f(n) were counted above.
        For i = 1 To (n - 1) \ 2
            k = (i - 1) * 2
            s = s + 2.0# * f(2 + k) + 4.0# * f(3 + k)
        Next
        Return s * (b - a) / 3.0# / n
    End Function

    ''' <summary>
    ''' Passes its own return variable ByRef to the Sub overload below, so the parsed value becomes
    ''' the function result.
    ''' </summary>
    Public Function comRIdecode(ByVal s As String) As Complex32
        comRIdecode(s, comRIdecode)
    End Function

    ''' <summary>
    ''' Reads a value text such as "3+j4", "j20k", "-j5", "2k" or "1k-j500" into c: the imaginary
    ''' part is the one marked with j, each part is read by String2Value, and a bare j is 1.
    ''' </summary>
    Public Sub comRIdecode(ByVal s As String, ByRef c As Complex32)
        s = s.Replace(" ", "")
        ' Only the first j, in either case, is used. A bare trailing j keeps the default magnitude
        ' 1, so "3+j" gives 3 + 1i.
        Dim jAt As Integer = s.IndexOfAny({"j"c, "J"c})
        If jAt < 0 Then c = New Complex32(String2Value(s), 0) : Exit Sub
        ' The character just before j is taken as the sign and dropped from the real part. Example
        ' "1k-j500": jAt = 3 and signAt = 2, so imag = -500, the real text is "1k" and c = 1000 -
        ' 500i. For "j20k", signAt is -1, Math.Max leaves the real text empty, and String2Value
        ' reads that as 0.
        Dim signAt As Integer = jAt - 1
        Dim imag As Double = 1
        If s.Length > jAt + 1 Then imag = String2Value(s.Substring(jAt + 1))
        If signAt >= 0 AndAlso s(signAt) = "-"c Then imag = -imag
        c = New Complex32(String2Value(s.Substring(0, Math.Max(signAt, 0))), imag)
    End Sub

    Public Sub PrintVector(ByVal a() As Double, ByVal s As String)
        Dim i As Integer
        Dim n As Integer = a.Length - 1
        For i = 0 To n
        Next
    End Sub

    Public Sub PrintMatrix(ByVal a(,) As Double, ByVal s As String)
        Dim i, j As Integer
        Dim k As Integer = CInt(Math.Sqrt(a.Length) - 1)
        For i = 0 To k
            Dim s1 As String = ""
            For j = 0 To k
                s1 = "  " & s1 & "  " & a(i, j)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Evaluates a chain of * and / strictly left to right with no precedence, reading each operand
    ''' with String2Value; the operator pending before an operand is applied when the next operator
    ''' or the end of the text arrives. Example "2k/4": at / the pending op is NON, so Radix = 2000,
    ''' and at the end Radix = 2000/4 = 500.
    ''' </summary>
    Public Function String2ValueMD(ByVal s As String) As Double
        Dim i As Integer
        Dim op As String = "NON"
        String2ValueMD = SuDeclare.EmptyD
        Dim Radix As Double = SuDeclare.EmptyD
        Dim t As String
        Dim tUnit As String
        tUnit = ""
        t = ""
        For i = 1 To s.Length
            tUnit = Mid(s, i, 1)
            Select Case tUnit
                Case "/"
                    If op = "/" Then Radix = Radix / String2Value(t)
                    If op = "*" Then Radix = Radix * String2Value(t)
                    If op = "NON" Then Radix = String2Value(t)
                    op = "/"
                    t = ""
                Case "*"
                    If op = "/" Then Radix = Radix / String2Value(t)
                    If op = "*" Then Radix = Radix * String2Value(t)
                    If op = "NON" Then Radix = String2Value(t)
                    op = "*"
                    t = ""
                Case Else
                    t = t & tUnit
            End Select
        Next

        ' The last operand has no operator after it, so it is applied here; an empty last operand
        ' reads as 0, so "2/" divides by zero.
        If op = "/" Then Radix = Radix / String2Value(t)
        If op = "*" Then Radix = Radix * String2Value(t)
        If op = "NON" Then Radix = String2Value(t)

        String2ValueMD = Radix

    End Function

    Public Function String2Value(ByVal s As String) As Double
        ' Function translate character to Value
        ' Ex: 12K ->  12000
        ' G,M,k,m,u,n,p,f
        ' but for exception case: PI is not Power  P
        s = s.Trim
        ' A single "pi", in any case, scales the text before it, so "2pi" gives 2 * Math.PI. With
        ' two or more occurrences the Split yields more than two parts and this branch is skipped.
        If s.ToUpper = "PI" Then Return Math.PI
        Dim sPi() As String = Split(s.ToUpper, "PI")
        If sPi.Length = 2 Then
            Return String2Value(s.Substring(0, sPi(0).Length)) * Math.PI
        End If
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++
        Dim IsDivideSeen As Boolean = False
        Dim Radix As Double = SuDeclare.EmptyD
        Dim Unit As String = ""
        Dim t As String
        Dim tUnit As String = ""

        t = ""
        If s.Length = 0 Then Return 0

        ' Other characters collect in t; a slash stores Val(t) as the numerator, and a prefix
        ' letter stores Val(t) (dividing the numerator instead when a slash came first) and
        ' remembers the letter. Val gives 0 for empty text. Example "1/4k": Radix = 1 at the
        ' slash, 0.25 at k, then 250 after scaling, so the prefix multiplies the whole fraction.
        For i As Integer = 1 To s.Length
            tUnit = Mid(s, i, 1)
            Select Case tUnit
                Case "/"
                    Radix = Val(t)
                    t = ""
                    IsDivideSeen = True
                Case "P", "T", "G", "M", "K", "k", "m", "u", "n", "p", "f"
                    If IsDivideSeen Then
                        Radix /= Val(t)
                    Else
                        Radix = Val(t)
                    End If

                    Unit = tUnit
                Case Else
                    t = t & tUnit
                    ' Only the final character triggers this. A plain "12" is read whole while
                    ' Radix still holds the EmptyD marker, and in "1/4" the collected 4 divides
                    ' the stored numerator 1, giving 0.25.
                    If i = s.Length Then
                        If Radix = SuDeclare.EmptyD Then
                            Radix = Val(t)
                        Else
                            Radix /= Val(t)
                        End If
                    End If
            End Select
        Next

        ' Only the last prefix letter seen is applied, once, to the whole value. The Case lists
        ' keep m (milli) apart from M (mega) and p (pico) apart from P (peta), while K and k both
        ' mean 1000.
        If Unit <> "" Then          '实际上是先不论 1000* P/1000m -1k这些运算，先只生成分数，一个分数乘以一个单位，然后再用四则运算求解
            'so -1k/-1k -> ... * 1000 /0.001  ->
            '-1k -> -1 * 1000=-1000  -> /(-1000) /(-1000) -> NaN
            Select Case Unit
                Case "P"
                    Radix *= 1000 ^ 5
                Case "T"
                    Radix *= 1000 ^ 4
                Case "G"
                    Radix *= 1000 ^ 3
                Case "M"
                    Radix *= 1000 ^ 2
                Case "K", "k"
                    Radix *= 1000
                Case "m"
                    Radix *= 10 ^ -3
                Case "u"
                    Radix *= 10 ^ -6
                Case "n"
                    Radix *= 10 ^ -9
                Case "p"
                    Radix *= 10 ^ -12
                Case "f"
                    Radix *= 10 ^ -15
            End Select
        End If
        Return Radix
    End Function

    ''' <summary>
    ''' Perpendicular distance from (pX, pY) to the infinite line through the two points, using kx -
    ''' y + c = 0 and |Ax + By + C| / sqrt(A^2 + B^2). Example: the line through (0,0) and (2,2)
    ''' with the point (0,2) gives k = 1, C = 0 and distance |0 - 2| / sqrt(2) ≈ 1.414.
    ''' </summary>
    Public Function Dpoint2Line(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal pX As Double, ByVal pY As Double)
        ' return the shortest distance from a point to a line
        Dim A As Double
        Dim B As Double
        Dim C As Double
        Dim d As Double
        If x1 <> x2 Then
            Dim k As Double = (y1 - y2) / (x1 - x2)
            A = k                   ' line: Ax + By + C = 0
            B = -1
            C = y1 - k * x1
            d = Math.Abs(A * pX + B * pY + C) / Math.Sqrt(A * A + B * B)
        Else
            ' Equal x values mean a vertical line with no finite slope, so the distance is the
            ' horizontal gap. This branch also catches two identical points.
            d = Math.Abs(pX - x1)
        End If
        Return d
    End Function

    Public Function D2Point(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double)
        D2Point = Math.Sqrt((x1 - x2) ^ 2.0# + (y1 - y2) ^ 2.0#) ' get the value of two point distance
    End Function

    ''' <summary>
    ''' Values within 1e-5 of zero, on either side, become exactly 0 before formatting, so residue
    ''' such as -3e-6 on an axis prints as "0".
    ''' </summary>
    Public Function V2StrAdjp(ByVal a As Double) As String  '绘图用的坐标转换
        If a > 0 Then
            If a < 0.00001 Then
                a = 0
            End If
        Else
            a = -a
            If a < 0.00001 Then
                a = 0
            End If
            a = -a
        End If
        Return V2StrAdj7(a)
    End Function

    ''' <summary>
    ''' Formats plot labels. Otherwise the magnitude is scaled into [1, 1000) and the matching
    ''' prefix f, p, n, u, m, none, K, M, G, T or P is appended, so 0.004 becomes "4m". Magnitudes
    ''' below 1e-15 give "0", and magnitudes from 1e18 up give "Out".
    ''' </summary>
    Public Function V2StrAdj7(ByVal a As Double) As String  '绘图用的坐标转换
        Dim s As String = V2StrAdj(a)                '先对a进行适度的转换，使数充分小，再放大处理，保证转换灰度
        Dim c As String
        Dim i As Integer
        For i = 1 To s.Length
            ' A slash means V2StrAdj found a fraction, such as "1/3" for 1/3, and fractions skip
            ' the prefix formatting.
            If Mid(s, i, 1) = "/" Then Return s.Trim
        Next

        c = ""
        Dim bNeg As Boolean = False
        If a < 0 Then
            bNeg = True
            a = -a
        End If
        If a >= 10 ^ -15 And a < 10 ^ -12 Then
            s = Str(a * 10 ^ 15)
            c = "f"
        Else
            If a >= 10 ^ -12 And a < 10 ^ -9 Then
                s = Str(a * 10 ^ 12)                '得到数值的表达
                c = "p"                             '换到c中，与单位相配
            Else
                If a >= 10 ^ -9 And a < 10 ^ -6 Then
                    s = Str(a * 10 ^ 9)
                    c = "n"
                Else
                    If a >= 10 ^ -6 And a < 10 ^ -3 Then
                        s = Str(a * 10 ^ 6)
                        c = "u"
                    Else
                        If a >= 10 ^ -3 And a < 10 ^ 0 Then
                            s = Str(a * 10 ^ 3)
                            c = "m"
                        Else
                            If a >= 10 ^ 0 And a < 10 ^ 3 Then
                                s = Str(a * 10 ^ 0)
                                c = ""
                            Else
                                If a >= 10 ^ 3 And a < 10 ^ 6 Then
                                    s = Str(a * 10 ^ -3)
                                    c = "K"
                                Else
                                    If a >= 10 ^ 6 And a < 10 ^ 9 Then
                                        s = Str(a * 10 ^ -6)
                                        c = "M"
                                    Else
                                        If a >= 10 ^ 9 And a < 10 ^ 12 Then
                                            s = Str(a * 10 ^ -9)
                                            c = "G"
                                        Else
                                            If a >= 10 ^ 12 And a < 10 ^ 15 Then
                                                s = Str(a * 10 ^ -12)
                                                c = "T"
                                            Else
                                                If a >= 10 ^ 15 And a < 10 ^ 18 Then
                                                    s = Str(a * 10 ^ -15)
                                                    c = "P"
                                                Else
                                                    If a = 0 Or a < 10 ^ -15 Then
                                                        Return "0"
                                                    Else
                                                        Return "Out"
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If
        ' Str puts a leading space before non-negative numbers, so this length test counts that
        ' space. Longer texts are rounded to three decimals before the prefix is added.
        If s.Length < 8 Then
            s = s & c
        Else
            s = Str(Math.Round(Val(s), 3)) & c
        End If
        ' Rounding a value just below 1 in the milli range can produce 1000m, which is shown as 1
        ' instead.
        If s.Trim = "1000m" Then s = "1"
        s = s.Trim
        If bNeg = True Then s = "-" & s
        Return s
    End Function

    ''' <summary>
    ''' Positive values go to FractionP, and zero or negative ones go to FractionN. An empty result
    ''' falls back to the value's own ToString text.
    ''' </summary>
    Public Function V2StrAdj(ByVal a As Double) As String  '绘图用的坐标转换
        Dim s As String = ""
        If a > 0 Then
            s = FractionP(Val(a))
        Else
            s = FractionN(Val(a))
        End If
        s = s.Trim
        If s = "" Then s = a.ToString.Trim
        Return s
    End Function

    ''' <summary>
    ''' Searches the ToString text for four zeros in a row after the decimal point and, if found,
    ''' puts the text before that run into s. Example 1.2300004: the zeros are characters 5 to 8, so
    ''' s = "1.23". Only '.' counts as a decimal point, so an exponent form such as "1E-05" returns
    ''' False.
    ''' </summary>
    Private Function Fraction0000(ByVal a As Double, ByRef s As String) As Boolean
        Dim k As Boolean = False
        Dim t As String = a.ToString.Trim
        Dim i As Integer, ix As Integer
        Dim c As Integer = 0
        For i = 1 To t.Length
            If Mid(t, i, 1) = "." Then k = True
            If k = True Then
                If Mid(t, i, 1) = "0" Then
                    If c = 0 Then
                        ix = i
                        c = 1
                    Else
                        c += 1
                    End If
                Else
                    c = 0
                End If
                If c = 4 Then
                    s = Mid(t, 1, ix - 1)
                    Return True
                End If
            End If
        Next
        Return False
    End Function

    Private Function FractionN0000(ByVal a As Double, ByRef s As String) As Boolean
        Dim k As Boolean = False
        Dim t As String = a.ToString.Trim
        Dim i As Integer, ix As Integer
        Dim c As Integer = 0
        For i = 1 To t.Length
            If Mid(t, i, 1) = "." Then k = True
            If k = True Then
                If Mid(t, i, 1) = "0" Then
                    If c = 0 Then
                        ix = i
                        c = 1
                    Else
                        c += 1
                    End If
                Else
                    c = 0
                End If
                If c = 4 Then
                    s = Mid(t, 1, ix - 1)
                    Return True
                End If
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Rounds away from zero at the first of four nines in a row after the point: s keeps the text
    ''' up to that nine, and 0.1^(ix - il) is added for P or subtracted for N. Example 2.4999997: il
    ''' = 2 and ix = 4, so "2.49" + 0.01 gives 2.5. For -2.4999997, "-2.49" - 0.01 gives -2.5.
    ''' </summary>
    Private Function Fraction9999(ByVal a As Double, ByRef s As String, ByVal PN As String) As Boolean
        Dim k As Boolean = False
        Dim t As String = a.ToString.Trim
        Dim i As Integer, ix As Integer, il As Integer
        Dim c As Integer = 0
        For i = 1 To t.Length
            If Mid(t, i, 1) = "." Then
                k = True
                il = i
            End If
            If k = True Then
                If Mid(t, i, 1) = "9" Then
                    If c = 0 Then
                        ix = i
                        c = 1
                    Else
                        c += 1
                    End If
                Else
                    c = 0
                End If
                If c = 4 Then
                    If PN = "P" Then   ' positive number
                        s = Str(Val(Mid(t, 1, ix)) + 0.1 ^ (ix - il))
                    End If
                    If PN = "N" Then
                        s = Str(Val(Mid(t, 1, ix)) - 0.1 ^ (ix - il))
                    End If
                    Return True
                End If
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Tries in order: fixed words for NaN and for infinite values or magnitudes over 1e17, "0"
    ''' near zero, zero-run truncation, nine-run rounding, then matching the fractional part to
    ''' t/s(i) within 1e-8 for denominators 2, 3, 6, 7, 9 and 11. Example 1.3333333333 matches 1/3,
    ''' giving " 4/3". Denominators such as 4 are not tried, so 1.25 returns "".
    ''' </summary>
    Private Function FractionP(ByVal a As Double) As String ' check the fraction such as 1.333, to 4/3
        ' if Math.Abs(a) > 10 ^ 17, all will be 0/1
        If Double.IsNaN(a) Then
            Return "NaN"
        End If

        If Double.IsInfinity(a) Then
            Debug.Print("FractionN a is Infinity")
            Return "Inf"
        End If

        If Math.Abs(a) > 10 ^ 17 Then
            Debug.Print("FractionN a is Infinity")
            Return "Inf"
        End If

        Dim d As Double = 0.00000001
        Dim s() As Double = New Double(5) {}
        s(0) = 2
        s(1) = 3
        s(2) = 6
        s(3) = 7
        s(4) = 9
        s(5) = 11
        Dim k As Integer = s.Length

        Dim j1 As Long = Int(a)
        Dim s1 As String = ""

        If Math.Abs(a) < 10 ^ -14 Then
            Return "0"
        End If

        If Fraction0000(a, s1) = True Then  ' 1.2345(45)    means 1.2345 Fix 4 or more 0
            Return s1
        End If

        If Fraction9999(a, s1, "P") = True Then  ' 1.2345(46)
            Return s1
        End If

        For i As Integer = 0 To k - 1
            For t As Integer = 1 To s(i) - 1
                If Math.Abs(a - j1 - t / s(i)) < d Then
                    Return Str(j1 * s(i) + t) & "/" & s(i).ToString.Trim
                End If
            Next
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Negative counterpart of FractionP: Fix truncates toward zero, so j1 - a is the fractional
    ''' magnitude and the numerator is j1*s(i) - t. Example -1.5: j1 = -1 and the match is 1 over 2,
    ''' giving Str(-3) &amp; "/2" = "-3/2".
    ''' </summary>
    Private Function FractionN(ByVal a As Double) As String ' check the fraction such as 1.333, to 4/3
        Dim d As Double = 0.00000001
        Dim s() As Double = New Double(5) {}
        s(0) = 2
        s(1) = 3
        s(2) = 6
        s(3) = 7
        s(4) = 9
        s(5) = 11
        Dim k As Integer = s.Length

        Dim j1 As Long
        Dim s1 As String = ""

        ' if Math.Abs(a) > 10 ^ 17, all will be 0/1
        If Double.IsNaN(a) Then
            Return "NaN"
        End If

        If Double.IsInfinity(a) Then
            Debug.Print("FractionN a is Infinity")
            Return "Inf"
        End If

        If Math.Abs(a) > 10 ^ 17 Then
            Debug.Print("FractionN a is Infinity")
            Return "Inf"
        End If


        If Math.Abs(a) < 10 ^ -14 Then
            Return "0"
        End If

        If Fraction0000(a, s1) = True Then  ' 1.2345(45)    means 1.2345 Fix 4 or more 0
            Return s1
        End If

        If Fraction9999(a, s1, "N") = True Then  ' 1.2345(46)
            Return s1
        End If

        j1 = Fix(a)
        For i As Integer = 0 To k - 1
            For t As Integer = 1 To s(i) - 1
                If Math.Abs(j1 - a - t / s(i)) < d Then
                    Return Str(j1 * s(i) - t) & "/" & s(i).ToString.Trim
                End If
            Next
        Next
        Return ""
    End Function

End Module
