' Turns quantity specs such as "V|a", "V|a|b" or "I|n1|n2|name|value" into circuit values and
' reports them. Specs are read as s-domain polynomials, Complex32 phasors or time-domain doubles,
' from the shared Node and ele arrays. The transfer-function routines fill TransF entries and the
' Bode routine fills Bode entries with numerator over denominator. After a Bode sweep, the margin
' routine reads the stored samples. comPlotResultText draws the phasor results as text and mirrors
' them into FileResultText, refreshing the transfer functions first.
Imports System.Math
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Drawing.Printing

Imports MathNet.Numerics
Imports MathNet.Numerics.LinearAlgebra
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Numerics






Partial Public Class Form1
    Inherits System.Windows.Forms.Form



    ''' <summary>
    ''' Splits s on "/" into at most two specs, resolves each to a polynomial, divides the first by
    ''' the second when there are two, and returns the coefficient text. VI has two slots, so s
    ''' should hold at most one "/".
    ''' </summary>
    Public Function LaplaceGetVorIinSdomainString(ByRef s As String) As String
        Dim parts() As String
        Dim VI(1) As NDPolynomial
        Dim result As String = ""
        Dim ss() As String
        ' An empty spec returns empty text rather than the coefficients of some polynomial.
        If s = "" Then Return ""
        If s.Length = 0 Then
        Else
            parts = Split(s, "/")
            For i As Integer = 0 To parts.Length - 1
                ss = Split(parts(i), "|")
                ' The tag is not upper-cased here, so only "V" and "I" match, unlike in
                ' LaplaceGetVorIinSdomain.
                Select Case ss(0).Trim.ToString
                    Case "V"
                        ' One node is a voltage to ground.
                        VI(i) = Node(Label2NoNode(ss(1))).VLs
                        If ss.Length > 2 Then VI(i) = VI(i) - Node(Label2NoNode(ss(2))).VLs
                    Case "I"
                        ' An element matches only when all four fields agree. With no Exit For,
                        ' the last matching element wins, and no match leaves the slot unassigned.
                        For j As Integer = 0 To NoElement
                            If Val(ss(1)) <> ele(j).L1 Then
                            ElseIf Val(ss(2)) <> ele(j).L2 Then
                            ElseIf ss(3).Trim <> ele(j).Name Then
                            ElseIf ss(4).Trim <> ele(j).ValueText Then
                            Else
                                VI(i) = ele(j).CLs
                            End If
                        Next
                End Select
            Next
            VI(0).Print("temp(0)=== ")
            If parts.Length = 2 Then VI(1).Print("temp(1)=== ")
            ' With a single part, its own polynomial is returned undivided.
            If parts.Length = 2 Then VI(0) = VI(0) / VI(1)
        End If

        result = VI(0).Coefficients2String
        Return result

    End Function


    ''' <summary>
    ''' Resolves one spec to an s-domain polynomial. An empty spec, an unknown tag or an unmatched
    ''' element returns the polynomial built on the next line.
    ''' </summary>
    Public Function LaplaceGetVorIinSdomain(ByRef s As String) As NDPolynomial
        Dim parts() As String
        Dim VI As NDPolynomial = New NDPolynomial(1, "1", "1")
        Dim v, i As NDPolynomial

        If s = "" Then Return VI
        If s.Length = 0 Then
        Else
            parts = Split(s, "|")
            ' Upper-casing the tag lets "v" and "i" through as well.
            Select Case parts(0).Trim.ToUpper
                Case "V"
                    ' "V|a" is node a's voltage to ground, "V|a|b" the difference a minus b.
                    v = Node(Label2NoNode(parts(1))).VLs
                    ' Both node polynomials pass through ImproperFraction before they are returned
                    ' or subtracted.
                    v.ImproperFraction()
                    VI = v
                    If parts.Length > 2 Then
                        i = Node(Label2NoNode(parts(2))).VLs
                        i.ImproperFraction()
                        VI = v - i
                    End If
                Case "I"
                    ' Stops at the first element whose L1 and L2 equal the numbers Val reads from
                    ' fields 1 and 2 and whose name and value text equal fields 3 and 4 exactly.
                    For j As Integer = 0 To NoElement
                        If Val(parts(1)) <> ele(j).L1 Then
                        ElseIf Val(parts(2)) <> ele(j).L2 Then
                        ElseIf parts(3).Trim <> ele(j).Name Then
                        ElseIf parts(4).Trim <> ele(j).ValueText Then
                        Else
                            VI = ele(j).CLs
                            Exit For
                        End If
                    Next
            End Select
        End If
        Debug.Print("s= " & s & "    " & VI.Coefficients2String)

        Return VI
    End Function


    ''' <summary>
    ''' For every entry from 0 to TransFno, the numerator and denominator are rebuilt from their
    ''' spec strings, so changes to node or element polynomials show up here. An empty DownString
    ''' makes the denominator the default polynomial of LaplaceGetVorIinSdomain.
    ''' </summary>
    Public Sub LaplaceTransferFunction()

        For i As Integer = 0 To TransFno

            TransF(i).UpLs = LaplaceGetVorIinSdomain(TransF(i).UpString)
            TransF(i).DownLs = LaplaceGetVorIinSdomain(TransF(i).DownString)

            TransF(i).UpLs.Print("Up ")
            TransF(i).DownLs.Print("Down ")

            TransF(i).H = TransF(i).UpLs / TransF(i).DownLs
            TransF(i).H.Print("i= " & i & "   " & TransF(i).UpString & "  " & TransF(i).DownString)
        Next

    End Sub


    ''' <summary>
    ''' Phasor counterpart of the s-domain lookup. An empty spec returns 1, so an empty denominator
    ''' leaves H equal to the numerator.
    ''' </summary>
    Public Function comGetVorIinFdomain(ByVal s As String) As Complex32
        Dim parts() As String
        Dim aPower As Double = 0
        Dim v, I As Complex32
        Dim VI As Complex32 = 1

        If s = "" Then Return 1
        ' s is ByVal, so only this copy is upper-cased and the caller's string keeps its case.
        s = s.ToUpper
        parts = Split(s, "|")
        If s.Length = 0 Then
        Else
            Debug.Print("comget   dddd=====  " & parts(0).ToUpper.Trim)
            Select Case parts(0).ToUpper.Trim
                Case "V"
                    v = Node(Label2NoNode(parts(1))).VComplex32

                    If parts.Length = 2 Then
                        VI = v
                    Else
                        I = Node(Label2NoNode(parts(2))).VComplex32
                        VI = v - I
                    End If
                ' "P" and "POWER" find the element as "I" does, then return |I|²·value/2 as a real
                ' number. For example, a current of magnitude 2 with value text 10 gives 4·10/2 =
                ' 20.
                Case "I", "P", "POWER"
                    For j As Integer = 0 To NoElement
                        ' The spec has been upper-cased, so the name and value text are
                        ' upper-cased too before comparing.
                        If Val(parts(1)) <> ele(j).L1 Then
                        ElseIf Val(parts(2)) <> ele(j).L2 Then
                        ElseIf parts(3).Trim <> UCase(ele(j).Name) Then
                        ElseIf parts(4).Trim <> UCase(ele(j).ValueText) Then
                        Else
                            VI = ele(j).CComplex32
                            If parts(0).Trim.ToUpper = "P" Or parts(0).Trim.ToUpper = "POWER" Then
                                aPower = VI.MagnitudeSquared * String2Value(parts(4)) / 2
                                VI = New Complex32(CSng(aPower), 0)
                            End If
                            Exit For
                        End If
                    Next
            End Select
        End If

        Return VI

    End Function


    ''' <summary>
    ''' Reads the stored instantaneous Voltage and element Current. The tag is case-sensitive, and
    ''' an empty spec, an unknown tag or an unmatched element leaves the result at 1.
    ''' </summary>
    Public Function RealGetVorIinTdomain(ByRef s As String) As Double
        Dim parts() As String
        Dim v, I, VI As Double
        If s = "" Then Return 1
        VI = 1
        parts = Split(s, "|")
        If s.Length = 0 Then
        Else
            Select Case parts(0).Trim.ToString
                Case "V"
                    v = Node(Label2NoNode(parts(1))).Voltage
                    If parts.Length = 2 Then
                        VI = v
                    Else
                        I = Node(Label2NoNode(parts(2))).Voltage
                        VI = v - I
                    End If
                Case "I"
                    For j As Integer = 0 To NoElement
                        If Val(parts(1)) <> ele(j).L1 Then
                        ElseIf Val(parts(2)) <> ele(j).L2 Then
                        ElseIf parts(3).Trim <> ele(j).Name Then
                        ElseIf parts(4).Trim <> ele(j).ValueText Then
                        Else
                            VI = ele(j).Current
                            Exit For
                        End If
                    Next
            End Select
        End If


        Return VI

    End Function


    ''' <summary>
    ''' A zero denominator is a Double division, so HReal becomes Infinity or NaN instead of raising
    ''' an error.
    ''' </summary>
    Public Sub RealTransferFunction()

        For i As Integer = 0 To TransFno

            TransF(i).UpReal = RealGetVorIinTdomain(TransF(i).UpString)
            TransF(i).DownReal = RealGetVorIinTdomain(TransF(i).DownString)
            TransF(i).HReal = TransF(i).UpReal / TransF(i).DownReal
        Next

    End Sub


    ''' <summary>
    ''' Reads the current VComplex32 and CComplex32 values, so it must run after the phasor solution
    ''' for the present frequency; comPlotResultText calls it just before printing.
    ''' </summary>
    Public Sub comTransferFunction()

        For i As Integer = 0 To TransFno

            TransF(i).Upcom = comGetVorIinFdomain(TransF(i).UpString)
            TransF(i).Downcom = comGetVorIinFdomain(TransF(i).DownString)
            TransF(i).Hcom = TransF(i).Upcom / TransF(i).Downcom
        Next

    End Sub

    ''' <summary>
    ''' Stores sweep point i of every Bode entry: the frequency as given (Hz for SweepF, rad/s for
    ''' SweepW), H = up / down and its phase in degrees. The last point unwraps the phase and,
    ''' with MARGIN, estimates the margins from the samples.
    ''' </summary>
    Private Sub comTransferFunctionBode(ByVal i As Integer, ByVal xFreq As Double)
        For k As Integer = 0 To BodeNo
            Bode(k).xFreq(i) = xFreq
            Bode(k).yHcom(i) = comGetVorIinFdomain(Bode(k).UpString) / comGetVorIinFdomain(Bode(k).DownString)
            ' Dividing the radian phase by deg2pi gives the degrees that comBodeMargin compares
            ' with -180.
            Bode(k).yHcomPhase(i) = Bode(k).yHcom(i).Phase / deg2pi
            ' The final sweep point triggers unwrapping and margins, so the caller must fill every
            ' index before the last one. Phase is unwrapped before comBodeMargin reads it.
            If i = Bode(k).yHcom.Length - 1 Then
                comHsSweep2Phase(Bode(k))
                If Bode(k).Margin Then comBodeMargin(Bode(k))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Wgc and PM where |H| passes 1, Wpc and GM (dB) where the phase passes -180, each read
    ''' between the two samples around the crossing; infinity when there is none.
    ''' </summary>
    Private Sub comBodeMargin(ByRef bode As BodeXY)
        Dim r As Double
        bode.Wgc = Double.PositiveInfinity : bode.PM = Double.PositiveInfinity
        bode.Wpc = Double.PositiveInfinity : bode.GM = Double.PositiveInfinity
        ' Each pass compares sample j with sample j+1, so fewer than two samples leave every
        ' margin at infinity.
        For j As Integer = 0 To bode.xFreq.Length - 2
            Dim m0 As Double = bode.yHcom(j).Magnitude, m1 As Double = bode.yHcom(j + 1).Magnitude
            ' The sign test catches a crossing or a touch of |H| = 1, m0 <> m1 avoids dividing by
            ' zero, and the IsInfinity test keeps only the first crossing. Example: m0 = 2 and m1
            ' = 0.5 at 10 and 20 give r = 0.667 and Wgc ≈ 16.67.
            If Double.IsInfinity(bode.Wgc) And (m0 - 1) * (m1 - 1) <= 0 And m0 <> m1 Then
                r = (1 - m0) / (m1 - m0)
                bode.Wgc = bode.xFreq(j) + r * (bode.xFreq(j + 1) - bode.xFreq(j))
                ' With phases -120 and -150 and r = 0.667, the interpolated phase is -140 and PM =
                ' 40.
                bode.PM = 180 + bode.yHcomPhase(j) + r * (bode.yHcomPhase(j + 1) - bode.yHcomPhase(j))
            End If
            Dim p0 As Double = bode.yHcomPhase(j), p1 As Double = bode.yHcomPhase(j + 1)
            ' Uses the phase unwrapped by comHsSweep2Phase, so a crossing of -180 is not hidden by
            ' a wrap at ±180.
            If Double.IsInfinity(bode.Wpc) And (p0 + 180) * (p1 + 180) <= 0 And p0 <> p1 Then
                r = (-180 - p0) / (p1 - p0)
                bode.Wpc = bode.xFreq(j) + r * (bode.xFreq(j + 1) - bode.xFreq(j))
                ' The magnitude is interpolated with the same r. An interpolated 0.1 gives GM = 20
                ' dB, and a magnitude above 1 gives a negative GM.
                bode.GM = -20 * Log10(m0 + r * (m1 - m0))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Formats a phasor as magnitude∠degrees. For example, a phase of -2.0944 rad gives an angle of
    ''' -120 rounded to two decimals.
    ''' </summary>
    Public Function Rec2Polar(ByVal number As Complex32) As String
        Rec2Polar = V2StrAdj7(number.Magnitude)
        Dim th As Double = number.Phase / deg2pi

        ' Folds the angle into -180…180 before rounding.
        If th > 180 Then th = th - 360
        If th < -180 Then th = th + 360
        th = Round(th, 2)

        Rec2Polar = Rec2Polar & "∠" & th & "∘"
    End Function


    ''' <summary>
    ''' Builds a time-domain label such as magnitude, wave name, "(ωt±angle∘)" from a phasor and the
    ''' plotted source's Omega and wave text.
    ''' </summary>
    Private Function comConstructWave(ByVal aa As Complex32) As String
        Dim Gmag As String = V2StrAdj7(aa.Magnitude)
        Dim angle As Double = aa.Phase / deg2pi
        Dim Gw As String = V2StrAdj7(ele(PlotSourceNo).Omega)

        If angle > 180 Then angle = angle - 360
        If angle < -180 Then angle = angle + 360
        angle = Round(angle, 2)

        comConstructWave = ""
        ' A magnitude of exactly 1 is left out, giving for example wave & "(t-30∘)".
        If aa.Magnitude <> 1 Then comConstructWave = Gmag

        ' An Omega of 1 is left out, so only "t" is written.
        If ele(PlotSourceNo).Omega = 1 Then
            comConstructWave = comConstructWave & ele(PlotSourceNo).wave & "(t"
        Else
            comConstructWave = comConstructWave & ele(PlotSourceNo).wave & "(" & Gw & "t"
        End If

        If angle = 0 Then comConstructWave = comConstructWave & ")"

        ' Str puts a leading space before positive numbers, which Trim removes. Negative angles
        ' carry their own minus sign, so no "+" is added.
        If angle > 0 Then comConstructWave = comConstructWave & "+" & Trim(Str(angle)) & "∘)"
        If angle < 0 Then comConstructWave = comConstructWave & Trim(Str(angle)) & "∘)"
        ' The zero test uses the formatted magnitude, so a value that formats to zero collapses
        ' the whole label to "0".
        If String2Value(Gmag) = 0 Then comConstructWave = "0"
    End Function


    ''' <summary>
    ''' Draws the result text at PlotInf.textX/textY, advancing d per line, and builds the same
    ''' lines into FileResultText. It also records the text height in PlotInf.textYdy.
    ''' </summary>
    Private Sub comPlotResultText()
        Dim FileText As String
        Dim x, y, d As Integer
        Dim aa As Double
        Dim s, ss As String

        ' Frequency sweeps and Hs runs produce no text table.
        If simulate.SweepF Or simulate.SweepW Or simulate.Hs Then Exit Sub


            FileText = ""

            x = PlotInf.textX
            y = PlotInf.textY
            d = 14

            If simulate.Thevenin Then

                ' The title sits 10 above textY, and the first data line follows one step down.
                PlotString("======  Thevenin's Method ==================", x, y - 10, d, Color.Red)

                FileText = FileText & "===============================" & vbCrLf

                y = y + d
                PlotString("Omega = " & V2StrAdj(Omega), x, y, d, Color.DarkGreen)

                FileText = FileText & "Omega = " & V2StrAdj(Omega) & vbCrLf

                y = y + d
                s = "Thevenin's Voltage = " & Rec2Polar(ele(PlotInf.TNo).VthComplex32)
                PlotString(s.Trim, x, y, d, Color.Black)
                FileText = FileText + s.Trim + V2StrAdj(Omega) & vbCrLf


                y = y + d
                s = "Thevenin's Impedance = " & Rec2Polar(ele(PlotInf.TNo).ZthComplex32)
                PlotString(s.Trim, x, y, d, Color.Black)
                FileText = FileText + s.Trim + V2StrAdj(Omega) & vbCrLf

                y = y + d
                s = "Norton's Current = " & Rec2Polar(ele(PlotInf.TNo).CnComplex32)
                PlotString(s.Trim, x, y, d, Color.Black)
                FileText = FileText + s.Trim + V2StrAdj(Omega) & vbCrLf


                y = y + d
                ' The impedance phase is in radians. A positive phase prints "lagging", so 0.5236
                ' rad (30°) gives lagging with pf ≈ 0.866.
                aa = ele(PlotInf.TNo).ZthComplex32.Phase
                s = "leading"
                If aa > 0 Then s = "lagging"
                s = s & ",  pf = " & Cos(aa)
                PlotString(s.Trim, x, y, d, Color.Black)
                FileText = FileText + s.Trim + V2StrAdj(Omega) & vbCrLf

                y = y + d
                s = "Max Power = " & V2StrAdj7(ele(PlotInf.TNo).MaxPower)
                PlotString(s.Trim, x, y, d, Color.Black)
                FileText = FileText + s.Trim + V2StrAdj(Omega) & vbCrLf

                y = y + d
                s = "Max Power(R = " & V2StrAdj7(ele(PlotInf.TNo).MaxPowerRL) & ")= " & V2StrAdj7(ele(PlotInf.TNo).MaxPowerR)
                PlotString(s.Trim, x, y, d, Color.Black)
                FileText = FileText + s.Trim + V2StrAdj(Omega) & vbCrLf

                ' The load's lines follow only when a load impedance is set.
                If ele(PlotInf.TNo).TheveninZ <> 0 Then
                    For Each s In {RecAndPolar("Impedance = ", ele(PlotInf.TNo).TheveninZ), RecAndPolar("Current = ", ele(PlotInf.TNo).PCComplex32), RecAndPolar("Complex power = ", ele(PlotInf.TNo).PowerComplex32)}
                        y = y + d
                        PlotString(s.Trim, x, y, d, Color.Black)
                        FileText = FileText + s.Trim & vbCrLf
                    Next
                End If

                ' textYdy is the height from textY to just below the last line drawn.
                FileResultText = FileText
                PlotInf.textYdy = y - PlotInf.textY + d
            Else
                PlotString("Name= " & ele(PlotSourceNo).Name & "  Omega= " & V2StrAdj7(ele(PlotSourceNo).Omega), x, y - 10, d, Color.DarkGreen)

                FileText = FileText & "Name= " & ele(PlotSourceNo).Name & "  Omega= " & V2StrAdj7(ele(PlotSourceNo).Omega) & vbCrLf

                y = y + d
                PlotString("============  Node's Voltage  ============", x, y, d, Color.Red)
                FileText = FileText & "============  Node's Voltage  ============" & vbCrLf

                y = y + d
                PlotString("Node Voltage(V)", x, y, d, Color.Blue)
                FileText = FileText & "Node Voltage(V)" & vbCrLf

                For i As Integer = 0 To NoNode
                    ss = ""

                    y = y + d
                    ss = ss & FillStringBank(Node(i).Label, 5)

                    ' For dcV and dcI sources, only the real part of the node voltage is shown.
                    If ele(PlotSourceNo).Name = "dcV" Or ele(PlotSourceNo).Name = "dcI" Then
                        ss = ss & " " & Node(i).VComplex32.Real
                    Else
                        ' ResultText 0 selects polar form and 1 rectangular form. Any other value
                        ' leaves only the node label on the line.
                        If PlotInf.ResultText = 0 Then
                            ss = ss & FillStringBank(Rec2Polar(Node(i).VComplex32), 20)
                        End If

                        If PlotInf.ResultText = 1 Then
                            ss = ss & FillStringBank(RecForm(Node(i).VComplex32), 20)
                        End If
                    End If

                    PlotString(ss.Trim, x, y, d, Color.Black)

                    FileText = FileText + ss + vbCrLf
                Next

                y = y + d + d
                PlotString("=====  Element's Current and Power  ======", x, y, d, Color.Red)
                FileText = FileText + "=====  Element's Current and Power  ======" & vbCrLf

                y = y + d
                s = ""

                If PlotInf.ResultText = 0 Then
                    s = "Element,N1,N2,Value,pCurrent(A),aPower(W),pPower(VA)"
                End If

                If PlotInf.ResultText = 1 Then
                    s = "Element,N1,N2,Value,cCurrent(A),aPower(W),cPower(VA)"
                End If

                ' TextNumber runs on the header before the rows read the TextN column widths.
                TextNumber(s)

                PlotString(s, x, y, d, Color.Blue)
                FileText = FileText + "N1 N2 Element Value   Current(A)        Ave. Power(W)  Complex Power" & vbCrLf

                For i As Integer = 0 To NoElement
                    ss = ""

                    y = y + d
                    ss = ss & FillStringBank(ele(i).Name, TextN.Name)
                    ss = ss & FillStringBank(ele(i).L1, TextN.L1)
                    ss = ss & FillStringBank(ele(i).L2, TextN.L2)
                    ss = ss & FillStringBank(ele(i).ValueText, TextN.ValueText)

                    If PlotInf.ResultText = 0 Then
                        ss = ss & FillStringBank(Rec2Polar(ele(i).CComplex32), TextN.pCurrent)
                    End If

                    If PlotInf.ResultText = 1 Then
                        ss = ss & FillStringBank(RecForm(ele(i).CComplex32), TextN.cCurrent)
                    End If

                    ss = ss & FillStringBank(V2StrAdjp(ele(i).AveragePower), TextN.aPower)

                    If PlotInf.ResultText = 0 Then
                        ss = ss & FillStringBank(Rec2Polar(ele(i).PowerComplex32), TextN.pPower)
                    End If

                    If PlotInf.ResultText = 1 Then
                        ss = ss & FillStringBank(RecForm(ele(i).PowerComplex32), TextN.cPower)
                    End If


                    PlotString(ss.Trim, x, y, d, Color.Black)

                    FileText = FileText + ss.Trim + vbCrLf
                Next


                ' A TransFno of -1 means no entries. comTransferFunction recomputes every Hcom
                ' from the present phasors before printing.
                If TransFno > -1 Then
                    comTransferFunction()
                    y = y + d + d
                    PlotString("=====  Transfer Function  ======" & "com", x, y, d, Color.Red)
                    FileText = FileText & "=====  Transfer Function  ======" & "com" & vbCrLf

                    For i As Integer = 0 To TransFno
                        y = y + d
                        ' With no denominator spec, only the numerator is shown; Hcom then equals
                        ' the numerator divided by 1.
                        If TransF(i).DownString = "" Then
                            s = "H= " & "(" & TransF(i).UpString & ")= "
                            If NewVersion Then s = changePlotS(s)
                            s = RecAndPolar(s, TransF(i).Hcom)
                        Else
                            s = "H= " & "(" & TransF(i).UpString & ")" & " / " & "(" & TransF(i).DownString & ")= "
                            If NewVersion Then s = changePlotS(s)
                            s = RecAndPolar(s, TransF(i).Hcom)
                        End If
                        PlotString(s.Trim, x, y, d, Color.Black)
                        FileText = FileText & s.Trim & vbCrLf
                    Next
                End If


                ' The MultiWaves results are printed as already stored, and nothing is computed
                ' here.
                If MultiWavesNo > -1 Then
                    y = y + d + d
                    PlotString("=====  MultiWaves  ======", x, y, d, Color.Red)
                    FileText = FileText & "=====  MultiWaves  ======" & vbCrLf

                    For i As Integer = 0 To MultiWavesNo
                        y = y + d
                        s = (MultiWaves(i) & " = " & MultiWavesResult(i))
                        PlotString(s.Trim, x, y, d, Color.Black)
                        FileText = FileText & s.Trim & vbCrLf
                    Next
                End If

                FileResultText = FileText
                PlotInf.textYdy = y - PlotInf.textY + d

            End If

    End Sub

End Class
