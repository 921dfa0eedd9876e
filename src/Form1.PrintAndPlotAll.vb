' Draws the analysis results onto the form's drawing buffer and writes requested root-locus facts
' as text. AllPlot is the entry point: unless a declaration or parse error flag is set, it clears
' the buffer and draws result strings, elements, nodes, XY, root-locus and Nyquist traces, Bode
' plots and then the PrintAll text, before calling MeUpdate. PrintAll pairs each print request
' with the transfer function of the same name, splits it into numerator N and denominator D, and
' runs commands such as poles, zeros, poles at given gains, asymptotes and break points.
' ErrorNameCheck classifies element keywords.
Imports System
Imports System.Math
Imports System.Diagnostics
Imports System.Array
Imports System.windows.Forms
Imports System.Drawing
Imports MathNet.Numerics
Imports System.Numerics

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns True when the upper-cased name is not a recognised keyword; any listed keyword falls
    ''' out of the Select to Return False. Example: "opamp" becomes "OPAMP" and gives False, while
    ''' "XYZ" gives True.
    ''' </summary>
    Private Function ErrorNameCheck(ByVal Name As String) As Boolean
        System.Diagnostics.Debug.Print(" nameaee == " & Name)
        Select Case Name.ToUpper
            Case "NODE", "node"
            Case "PNP", "NPN", "OPAMP"
            Case "R", "L", "C", "LI", "CI", "Z", "M", "T", "S"
            Case "SOPEN", "SCLOSE", "SPDT", "THEVENIN"
            Case "DCI", "DCV", "ACI", "ACV", "SI", "SV", "PI", "PV", "ACIM", "ACVM"
            Case "VCVS", "VCCS", "CCVS", "CCCS"
            Case "b", "B", "BLOCK"
            Case Else
                Return True
        End Select
        Return False
    End Function
    ''' <summary>
    ''' Text runs downward from the configured text origin, each line DY pixels below the last, and
    ''' yy keeps growing across all print requests.
    ''' </summary>
    Private Sub PrintAll()
        Dim xx As Integer = PlotDeclare.PlotInf.textX
        Dim yy As Integer = PlotDeclare.PlotInf.textY
        Dim DY As Integer = 14
        For i As Integer = 0 To SuDeclare.PrintNo
            For j As Integer = 0 To SuDeclare.HsNo
                ' Names are compared case-insensitively, and only the first matching HsVariable
                ' row is used because of the Exit For after its commands.
                If SuDeclare.HsVariable(j, 0).ToUpper = SuDeclare.PrintVariable(i, 0).ToUpper Then
                    ' Column 1 holds the command list, e.g. "POLES,K|2|5,ASYMPTOTES": commas
                    ' separate commands, and bars separate a command from its arguments.
                    Dim s As String = SuDeclare.PrintVariable(i, 1)
                    Dim varY As String = SuDeclare.HsVariable(j, 2)
                    ' Column 2 is the transfer-function text; NDPolynomial gives the numerator N
                    ' and denominator D that every command below uses.
                    Dim np As New NDPolynomial(varY)
                    Dim strText, Str_L(), Str_R() As String
                    Dim strr As String
                    strText = "  "
                    Str_L = Split(s, ",")
                    If Str_L.Length = 0 Then Return
                    ' Two steps down leave a blank line before each variable's header.
                    yy = yy + DY
                    yy = yy + DY
                    PlotString(SuDeclare.PrintVariable(i, 0) & " - " & varY, xx, yy, DY, Color.Black)
                    For ii As Integer = 0 To Str_L.Length - 1
                        Str_R = Split(Str_L(ii), "|")
                        If Str_R.Length < 1 Then GoTo Loop1                         '怕語法錯誤
                        Select Case Str_R(0).ToUpper
                            Case "KFORREALZERO", "CROSSIAXIS", "CROSSIMAGINARYAXIS", "CROSS", "IMAGINARYAXIS"
                                ' A count of -1 means no crossing results are stored, so the
                                ' command prints nothing.
                                If CrossRealZeroKNo = -1 Then GoTo Loop1
                                Dim Ss() As String
                                For k As Integer = 0 To CrossRealZeroKNo
                                    ' Each stored entry is bar-separated: field 0 is the variable
                                    ' name, field 1 the gain at the crossing, and any further
                                    ' fields are printed as extra indented lines.
                                    Ss = Split(CrossRealZeroK(k), "|")
                                    If Ss(0).ToUpper.Trim = SuDeclare.PrintVariable(i, 0).ToUpper.Trim Then
                                        yy = yy + DY
                                        PlotString("Cross Imaginary Axis at k = " & Ss(1), xx, yy, DY, Color.Blue)
                                        If Ss.Length > 2 Then
                                            For kk As Integer = 2 To Ss.Length - 1
                                                yy = yy + DY
                                                PlotString("  " & Ss(kk), xx, yy, DY, Color.Blue)
                                            Next
                                        End If
                                    End If
                                Next

                            ' For each gain after the bar, the closed-loop characteristic
                            ' polynomial D + k·N is formed and its roots printed. Example: N = 1,
                            ' D = s^2 + 3s and k = 2 give s^2 + 3s + 2, with poles (-1, 0) and
                            ' (-2, 0).
                            Case "K"
                                If Str_R.Length = 1 Then GoTo Loop1
                                For k As Integer = 1 To Str_R.Length - 1
                                    Dim p As Polynomial
                                    p = np.D + Val(Str_R(k)) * np.N
                                    p.roots()
                                    yy = yy + DY
                                    PlotString("Poles of k =" & Str(Val(Str_R(k))), xx, yy, DY, Color.Blue)
                                    If p.r.Length < 0 Then
                                        GoTo Loop2                              '維持穩定
                                    End If

                                    For kk As Integer = 0 To p.r.Length - 1
                                        yy = yy + DY
                                        strr = "  (" & SuFunction.V2StrAdj7(Val(p.r(kk).Real)) & " , " & SuFunction.V2StrAdj7(Val(p.r(kk).Imaginary)) & ")"

                                        PlotString(strr, xx, yy, DY, Color.Blue)
                                    Next
                                Next
Loop2:
                            ' ROOT is accepted but prints nothing.
                            Case "ROOT"
                            Case "POLES", "POLE", "P"
                                ' A constant denominator has no roots to list, so the command is
                                ' skipped.
                                If np.D.p.Degree < 1 Then GoTo Loop1 '維持穩定
                                np.D.roots()
                                yy = yy + DY
                                PlotString("Poles: ", xx, yy, DY, Color.Blue)
                                For k As Integer = 0 To np.D.r.Length - 1
                                    yy = yy + DY
                                    strr = "  (" & SuFunction.V2StrAdj7(Val(np.D.r(k).Real)) & " , " & SuFunction.V2StrAdj7(Val(np.D.r(k).Imaginary)) & ")"
                                    PlotString(strr, xx, yy, DY, Color.Blue)
                                Next
                            Case "ZERO", "ZEROS", "Z"
                                If np.N.p.Degree < 1 Then GoTo Loop1 '維持穩定
                                np.N.roots()
                                yy = yy + DY
                                PlotString("Zeros: ", xx, yy, DY, Color.Blue)
                                For k As Integer = 0 To np.N.r.Length - 1
                                    yy = yy + DY
                                    strr = "  (" & SuFunction.V2StrAdj7(Val(np.N.r(k).Real)) & " , " & SuFunction.V2StrAdj7(Val(np.N.r(k).Imaginary)) & ")"
                                    PlotString(strr, xx, yy, DY, Color.Blue)
                                Next
                            ' The centre is (sum of pole real parts − sum of zero real parts) / (n
                            ' − m), where n and m are the degrees of D and N; complex roots come
                            ' in conjugate pairs, so only real parts are summed.
                            Case "C", "ASYMPTOTES", "ASYMPTOTE"
                                Dim CC As Double = 0
                                If np.D.p.Degree > 0 Then
                                    np.D.roots()
                                    For k As Integer = 0 To np.D.r.Length - 1
                                        CC += Val(np.D.r(k).Real)
                                    Next
                                End If
                                If np.N.p.Degree > 0 Then
                                    np.N.roots()
                                    For k As Integer = 0 To np.N.r.Length - 1
                                        CC -= Val(np.N.r(k).Real)
                                    Next
                                End If
                                CC /= np.D.p.Degree - np.N.p.Degree
                                yy = yy + DY
                                PlotString("Center of Asymptotes: ", xx, yy, DY, Color.Blue)
                                yy = yy + DY
                                strr = "  (" & SuFunction.V2StrAdj7(CC) & " , 0)"
                                PlotString(strr, xx, yy, DY, Color.Blue)
                                Dim degreeNo As Integer = np.D.p.Degree - np.N.p.Degree
                                yy = yy + DY
                                PlotString("Angle of Asymptotes: ", xx, yy, DY, Color.Blue)
                                ' When D's degree does not exceed N's there are no asymptotes, and
                                ' only the heading is printed.
                                If degreeNo < 1 Then GoTo Loop1
                                ' Angles start at 180/(n−m) and step by 360/(n−m). Example: n−m =
                                ' 3 gives 60, 180 and 300.
                                Dim aa As Double = 180 / degreeNo
                                Dim bb As Double = 360 / degreeNo
                                strr = "  " & SuFunction.V2StrAdj7(aa)
                                If degreeNo = 1 Then GoTo Loop3
                                For k As Integer = 2 To degreeNo
                                    aa += bb
                                    strr &= ", " & SuFunction.V2StrAdj7(aa)
                                Next

Loop3:
                                yy = yy + DY
                                PlotString(strr, xx, yy, DY, Color.Blue)
                            ' Break points are where dk/ds = 0 for k = −D/N, which are the roots
                            ' of N·D' − N'·D built below.
                            Case "BREAK", "BREAKPOINT", "B"
                                Dim Npolynomial As MathNet.Numerics.Polynomial
                                Dim Dpolynomial As MathNet.Numerics.Polynomial
                                Dim pN As Polynomial
                                Dim dN As Polynomial
                                Dim D As Polynomial
                                Npolynomial = np.N.p.Differentiate
                                Dpolynomial = np.D.p.Differentiate
                                pN = New Polynomial(Npolynomial)
                                dN = New Polynomial(Dpolynomial)
                                D = np.N * dN - pN * np.D
                                yy = yy + DY
                                PlotString("Break's Point(possible): ", xx, yy, DY, Color.Blue)
                                'Ｎ/Ｄ'
                                'd/dk(Ｎ/Ｄ)=0 求根即可'
                                If D.p.Degree < 0 Then GoTo Loop1
                                D.roots()

                                For k As Integer = 0 To D.r.Length - 1
                                    ' Only roots whose imaginary part is below 1e-5 in size count
                                    ' as real break points; they are printed on the real axis as
                                    ' candidates only.
                                    If Math.Abs(D.r(k).Imaginary) < 0.00001 Then
                                        yy = yy + DY
                                        strr = "  (" & SuFunction.V2StrAdj7(Val(D.r(k).Real)) & " , 0)"
                                        PlotString(strr, xx, yy, DY, Color.Blue)
                                    End If
                                Next

                        End Select
Loop1:
                    Next
                    ' Stops scanning HsVariable once the matching variable has been printed.
                    Exit For
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Nothing is cleared, drawn or updated while either error flag is set.
    ''' </summary>
    Private Sub AllPlot()
        If SuDeclare.ErrorFlag = True Then GoTo Loop1
        If ErrorFlagParse = True Then GoTo Loop1
        ' Clearing first means each call redraws the whole picture from scratch, with the calls
        ' below drawing in this fixed order.
        myBuffer.Graphics.Clear(System.Drawing.Color.LightYellow)
        penSet = New Pen(Color.Black, 2)
        If PlotDeclare.PlotInf.PlotNodeAndElement = True Then
            ' CheckNode2EleL2 is skipped when FlagBlockL2 is already set.
            If FlagBlockL2 = False Then CheckNode2EleL2()
            PlotResultString()
            PlotAllElement()
            PlotAllNode()
            PlotXYTraceAll()
            If SuDeclare.BodeNo > -1 Then PlotBodeAll()
            If SuDeclare.PrintNo > -1 Then PrintAll()
            ResultTextFlag = False
        End If
        ' MeUpdate runs even when node-and-element plotting is off, so the cleared buffer is still
        ' passed on.
        MeUpdate()
Loop1:
    End Sub
    ''' <summary>
    ''' Draws each Bode entry from index 0 to BodeNo; a BodeNo of -1 means none are drawn.
    ''' </summary>
    Public Sub PlotBodeAll()
        For i As Integer = 0 To SuDeclare.BodeNo
            PlotBode(SuDeclare.Bode(i))
        Next
    End Sub
    Public Sub PlotXYTraceAll()
        If SuDeclare.xyTNo < 0 Then Return
        For i As Integer = 0 To SuDeclare.xyTNo
            ' Type strings are compared exactly and case-sensitively, so each trace goes to at
            ' most one plot routine and unknown types are ignored.
            If SuDeclare.xyT(i).Type = "PLOTXY" Then PlotXYTrace(SuDeclare.xyT(i))
            If SuDeclare.xyT(i).Type = "PLOTRLOCUS" Then PlotRLocus(SuDeclare.xyT(i))
            If SuDeclare.xyT(i).Type = "PLOTNYQUIST" Then PlotNyquist(SuDeclare.xyT(i))
        Next
    End Sub

End Class
