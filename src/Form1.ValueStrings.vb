' Draws the label of the current circuit component on the form and converts numbers to and from
' engineering text with SI prefixes. PlotCompLabel reads the component at suComp(suNo.PlotCompNo).
' It builds the label text from its Information mode and TypeNo, then places it by rotating
' offsets about the component centre. Value2StringP, Value2StringPN and Value2StringPoint3 turn a
' Double into text such as "4.7K", and TGMkmunp parses such text back into a Double. FormSin
' chains both directions to compose a sine-source label, whose "\" marks PlotCompLabel later
' counts to choose a drawing call.
Imports System.Math
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private m As Integer

    ''' <summary>
    ''' Draws the label of the component at suComp(suNo.PlotCompNo), so that index must be set
    ''' before the call; n1 and n2 pick the points of P that bound the label and dy is the vertical
    ''' gap around them. Information picks text and placement together: 1 and 4 show Text, 2 and 5
    ''' the value, 3 and 6 "Text = value"; modes 1 to 3 draw at an offset rotated with the part, 4
    ''' to 6 at the stored Xinf, Yinf.
    ''' </summary>
    Private Sub PlotCompLabel(ByVal n1 As Integer, _
                                  ByVal n2 As Integer, _
                                  ByVal dy As Single)
        'Plot Label with Dynamic Location
        Dim i As Integer, kdot As Integer
        Dim x, y, cx, cy As Single
        Dim ii, j As Integer
        Dim s As String
        Dim rr(,) As Single
        Dim thelta As Integer

        '-----------1------------Check
        If suComp(suNo.PlotCompNo).Information = 0 Then Exit Sub 'No Show

        '-----------2------------Frame Prepare
        thelta = suComp(suNo.PlotCompNo).Rotation : cx = suComp(suNo.PlotCompNo).Cx : cy = suComp(suNo.PlotCompNo).Cy
        ' A negative rotation is moved up by a full turn before being passed to cosI and sinI, so
        ' -90 becomes 270.
        If thelta < 0 Then
            thelta = thelta + 360
        End If
        ' rr holds four rotated corner points as (x, y) pairs; row 0 is reused later as the anchor
        ' of the drawn text.
        ReDim rr(3, 1)

        '-----------3------------Calculate
        s = ""
        '------------Left Up
        x = (P(n1).X - 10) * PlotScale : y = (P(n1).Y - dy) * PlotScale
        'Rotate Point 
        rr(0, 0) = (x * cosI(thelta) + y * sinI(thelta)) + cx
        ' Each pair of lines scales a point by PlotScale, rotates it by thelta with x*cos + y*sin
        ' and -x*sin + y*cos, then translates it to the component centre (cx, cy); every position
        ' in this method uses the same formula.
        rr(0, 1) = (-x * sinI(thelta) + y * cosI(thelta)) + cy
        '------------Right Up
        x = (P(n2).X) * PlotScale : y = (P(n2).Y - dy) * PlotScale
        'Rotate Point 
        rr(1, 0) = (x * cosI(thelta) + y * sinI(thelta)) + cx
        rr(1, 1) = (-x * sinI(thelta) + y * cosI(thelta)) + cy
        '------------Left Down
        x = (P(n1).X) * PlotScale : y = (P(n1).Y + dy) * PlotScale
        'Rotate Point 
        rr(2, 0) = (x * cosI(thelta) + y * sinI(thelta)) + cx
        rr(2, 1) = (-x * sinI(thelta) + y * cosI(thelta)) + cy
        '------------Right Down
        x = (P(n2).X + 10) * PlotScale : y = (P(n2).Y + dy) * PlotScale
        'Rotate Point 
        rr(3, 0) = (x * cosI(thelta) + y * sinI(thelta)) + cx
        rr(3, 1) = (-x * sinI(thelta) + y * cosI(thelta)) + cy
        'Check Rectangle
        If Sqrt((Abs(suComp(suNo.PlotCompNo).Xinf - suComp(suNo.PlotCompNo).Cx) ^ 2) + (Abs(suComp(suNo.PlotCompNo).Yinf - suComp(suNo.PlotCompNo).Cy) ^ 2)) > 50 Then
            ' When the stored label position lies more than 50 units from the component centre it
            ' is pulled back to the rotated left-up corner; otherwise the existing Xinf, Yinf are
            ' kept for the mode 4 to 6 branch below. Example: Cx 100, Xinf 160, Yinf equal to Cy
            ' gives distance 60, so it is reset.
            suComp(suNo.PlotCompNo).Xinf = rr(0, 0)
            suComp(suNo.PlotCompNo).Yinf = rr(0, 1)
        End If
        '-------------String Calculate
        If suComp(suNo.PlotCompNo).Information = 1 Or suComp(suNo.PlotCompNo).Information = 4 Then
            ' Modes 1 and 4 show only the name in Text, whatever the type.
            s = suComp(suNo.PlotCompNo).Text
        Else
            s = ""
            ' For the other modes each type appends its own unit: 2 and 5 give the value alone, 3
            ' and 6 give "Text = Value" with the unit. A type or mode not handled here leaves s
            ' empty, such as type 86 or type 15 in modes 3 and 6. Example: type 1 with ValueText
            ' "4.7K" in mode 2 gives "4.7KΩ".
            Select Case suComp(suNo.PlotCompNo).TypeNo
                Case 103          'Normal Text
                    s = suComp(suNo.PlotCompNo).Text
                Case 7            'VoltageF
                    If suComp(suNo.PlotCompNo).Information = 2 Or suComp(suNo.PlotCompNo).Information = 5 Then
                        ' Type 7 appends the initial value ValueInI after the farad value, so mode
                        ' 2 produces text of the form "<ValueText>F (Vo= <ValueInI>)".
                        s = suComp(suNo.PlotCompNo).ValueText & "F " & "(Vo= " & suComp(suNo.PlotCompNo).ValueInI & ")"
                    End If
                    If suComp(suNo.PlotCompNo).Information = 3 Or suComp(suNo.PlotCompNo).Information = 6 Then
                        s = suComp(suNo.PlotCompNo).Text & " = " & suComp(suNo.PlotCompNo).Value & "F" & " " & "(Vo= " & suComp(suNo.PlotCompNo).ValueInI & ")"
                    End If
                Case 2
                    If suComp(suNo.PlotCompNo).Information = 2 Or suComp(suNo.PlotCompNo).Information = 5 Then
                        s = suComp(suNo.PlotCompNo).ValueText & "F"
                    End If
                    If suComp(suNo.PlotCompNo).Information = 3 Or suComp(suNo.PlotCompNo).Information = 6 Then
                        s = suComp(suNo.PlotCompNo).Text & " = " & suComp(suNo.PlotCompNo).Value & "F"
                    End If
                Case 86 '-----LabelType
                    If suComp(suNo.PlotCompNo).Information = 2 Or suComp(suNo.PlotCompNo).Information = 5 Then
                        s = suComp(suNo.PlotCompNo).LabelType
                    End If
                    If suComp(suNo.PlotCompNo).Information = 3 Or suComp(suNo.PlotCompNo).Information = 6 Then

                    End If
                Case 53        'Mutual Inductor
                    s = suComp(suNo.PlotCompNo).Text
                Case 8         'CurrentH
                    If suComp(suNo.PlotCompNo).Information = 2 Or suComp(suNo.PlotCompNo).Information = 5 Then
                        s = suComp(suNo.PlotCompNo).ValueText & "H " & "(Io= " & suComp(suNo.PlotCompNo).ValueInI & ")"
                    End If
                    If suComp(suNo.PlotCompNo).Information = 3 Or suComp(suNo.PlotCompNo).Information = 6 Then
                        s = suComp(suNo.PlotCompNo).Text & " = " & suComp(suNo.PlotCompNo).Value & "H" & " " & "(Io= " & suComp(suNo.PlotCompNo).ValueInI & ")"
                    End If
                Case 13  'RF
                    If suComp(suNo.PlotCompNo).Information = 2 Or suComp(suNo.PlotCompNo).Information = 5 Then
                        s = suComp(suNo.PlotCompNo).ValueText & "(Ω)"
                    End If
                    If suComp(suNo.PlotCompNo).Information = 3 Or suComp(suNo.PlotCompNo).Information = 6 Then
                        s = suComp(suNo.PlotCompNo).Text & " = " & suComp(suNo.PlotCompNo).Value & "(Ω)"
                    End If
                Case 14 'GF
                    If suComp(suNo.PlotCompNo).Information = 2 Or suComp(suNo.PlotCompNo).Information = 5 Then
                        s = suComp(suNo.PlotCompNo).ValueText
                    End If
                    If suComp(suNo.PlotCompNo).Information = 3 Or suComp(suNo.PlotCompNo).Information = 6 Then
                        s = suComp(suNo.PlotCompNo).Text & " = " & suComp(suNo.PlotCompNo).Value
                    End If
                Case 15 'IF
                    If suComp(suNo.PlotCompNo).Information = 2 Or suComp(suNo.PlotCompNo).Information = 5 Then
                        s = suComp(suNo.PlotCompNo).ValueText
                    End If
                Case 0   'H
                    If suComp(suNo.PlotCompNo).Information = 2 Or suComp(suNo.PlotCompNo).Information = 5 Then
                        s = suComp(suNo.PlotCompNo).ValueText & "H"
                    End If
                    If suComp(suNo.PlotCompNo).Information = 3 Or suComp(suNo.PlotCompNo).Information = 6 Then
                        s = suComp(suNo.PlotCompNo).Text & " = " & suComp(suNo.PlotCompNo).Value & "H"
                    End If
                Case 1  'R
                    If suComp(suNo.PlotCompNo).Information = 2 Or suComp(suNo.PlotCompNo).Information = 5 Then
                        s = suComp(suNo.PlotCompNo).ValueText & "Ω"
                    End If
                    If suComp(suNo.PlotCompNo).Information = 3 Or suComp(suNo.PlotCompNo).Information = 6 Then
                        s = suComp(suNo.PlotCompNo).Text & " = " & suComp(suNo.PlotCompNo).Value & "Ω"
                    End If
                Case 11   'Coefficient
                    If suComp(suNo.PlotCompNo).Information = 2 Or suComp(suNo.PlotCompNo).Information = 5 Then
                        ' Type 11 formats Value through V2StrAdj instead of using the stored
                        ' ValueText.
                        s = V2StrAdj(suComp(suNo.PlotCompNo).Value) & "A"
                    End If
                    If suComp(suNo.PlotCompNo).Information = 3 Or suComp(suNo.PlotCompNo).Information = 6 Then
                        s = suComp(suNo.PlotCompNo).Text & " = " & suComp(suNo.PlotCompNo).Value & "A"
                    End If
                Case 80, 81
                    s = Trim(suComp(suNo.PlotCompNo).Text)
                Case 4, 5
                    If suComp(suNo.PlotCompNo).Information = 2 Or suComp(suNo.PlotCompNo).Information = 5 Then
                        ' Types 4 and 5 concatenate the raw Value, not ValueText, so the number
                        ' appears in its default string form without an SI prefix.
                        s = suComp(suNo.PlotCompNo).Value & "V"
                    End If
                    If suComp(suNo.PlotCompNo).Information = 3 Or suComp(suNo.PlotCompNo).Information = 6 Then
                        s = suComp(suNo.PlotCompNo).Text & " = " & suComp(suNo.PlotCompNo).Value & "V"
                    End If
                Case 10 'GG
                    s = suComp(suNo.PlotCompNo).Text
                Case 12, 22
                    ' Types 12 and 22 show Text only in mode 3; every other mode, including 6,
                    ' leaves s empty.
                    If suComp(suNo.PlotCompNo).Information = 3 Then
                        s = suComp(suNo.PlotCompNo).Text
                    End If
                Case 40   'for Amplifier
                    If suComp(suNo.PlotCompNo).Information = 2 Or suComp(suNo.PlotCompNo).Information = 5 Then
                        s = suComp(suNo.PlotCompNo).Gain
                    End If
                    If suComp(suNo.PlotCompNo).Information = 3 Or suComp(suNo.PlotCompNo).Information = 6 Then
                        s = suComp(suNo.PlotCompNo).Text & " = " & suComp(suNo.PlotCompNo).Gain
                    End If
                Case 51, 52
                    s = suComp(suNo.PlotCompNo).Text
                Case 88
                    s = suComp(suNo.PlotCompNo).Text
                Case 130
                    s = suComp(suNo.PlotCompNo).Text
            End Select
        End If
        BrushSet = New SolidBrush(suComp(suNo.PlotCompNo).ColorLabel) 'ColorBlack

        '-----------Effective Length
        kdot = 0
        ' The centring step below reads StringSize, so this measurement of the same trimmed text
        ' at size 12, the size later passed to the draw calls, has to come before the offset is
        ' computed.
        StringMeasuring12(Trim(s), 12) 'New Function
        '-------------Shift Distance by Component Type
        'Control Small Label
        Select Case suComp(suNo.PlotCompNo).TypeNo
            Case 0, 1, 4
                j = 12 : i = 0      'Default
            Case 80, 81
                j = -2 : i = -2
            Case 2
                j = 14 : i = 0
            Case 10, 11, 5, 53  'GG
                j = 18 : i = 0
            Case 103          'Normal Text
                j = 0 : i = 0
            Case 130
                j = 6 : i = 15
            Case 15 'IF
                ' Type 15 sets no i, which stays 0. n1 = 1 gives j = -10 and n1 = 0 gives 10, in
                ' opposite directions, and dy = 25 overrides both with 0. Any other n1 leaves j at
                ' 0.
                If n1 = 1 Then j = -10
                If n1 = 0 Then j = 10
                If dy = 25 Then j = 0
            Case 86 '-----LabelType
                j = 16 : i = 0
            Case Else
                j = 12 : i = 0      'Default
        End Select
        'Plot String 

        '----------------------Find Position of Label
        'Shift Distance
        x = -StringSize.Width / 2 - i : y = -StringSize.Height / 2 - j
        'Rotate Point 
        rr(0, 0) = (x * cosI(thelta) + y * sinI(thelta)) + cx
        rr(0, 1) = (-x * sinI(thelta) + y * cosI(thelta)) + cy

        '=======Control Bold 
        If suComp(suNo.PlotCompNo).Information <= 3 Then
            PlotStringR(s, _
                        suComp(suNo.PlotCompNo).Rotation, _
                        12, _
                        rr(0, 0), rr(0, 1))
            Exit Sub
        End If
        '========================
        'Control Bold "/"
        '========================
        'Counter Unit
        ii = Len(s)
        ' j is reused here as a loop index, its shift value no longer being needed. Each "/" or
        ' "\" in the text adds one to kdot.
        For j = 1 To ii
            If Mid(s, j, 1) = "/" Or Mid(s, j, 1) = "\" Then kdot = kdot + 1
        Next

        ' More than one mark, as in the "e\...t\" form FormSin builds when Sigma is nonzero, sends
        ' the text to PlotString. Otherwise it is drawn with PlotStringR at angle 0, upright
        ' whatever the component rotation.
        If kdot > 1 Then
            PlotString(s, 12, suComp(suNo.PlotCompNo).Xinf, suComp(suNo.PlotCompNo).Yinf)
        Else
            PlotStringR(s, _
                     0.0!, _
                     12, _
                     suComp(suNo.PlotCompNo).Xinf, _
            suComp(suNo.PlotCompNo).Yinf)
        End If
    End Sub
    ''' <summary>
    ''' Signed wrapper: formats the magnitude with Value2StringP, puts the "-" back and then removes
    ''' every space, including the leading one Str leaves on positive numbers. Example: -30 gives "
    ''' 30", then "- 30", then "-30". Zero returns "0" at once.
    ''' </summary>
    Public Function Value2StringPN(ByVal a As Double) As String
        'Real Value to String Value With Unit and with Negative
        Dim YY As Boolean
        Dim i As Integer
        Dim s1, s2 As String

        If a = 0 Then
            Value2StringPN = CStr(0)
            Exit Function
        End If

        YY = False
        If a < 0 Then
            YY = True : a = -a
        End If
        If a < 1 Then
            s2 = Value2StringP(a)
        Else
            s2 = Value2StringP(a)
        End If
        If YY = True Then
            s2 = "-" & s2
        End If
        s1 = s2
        s2 = ""
        ' Copies s1 character by character, skipping spaces.
        For i = 1 To Len(s1)
            If Mid(s1, i, 1) <> " " Then s2 = s2 & Mid(s1, i, 1)
        Next

        Value2StringPN = s2
    End Function
    '-------------------------------------Real to String
    Public Function Value2StringP(ByVal a As Double) As String
        'Real Value to String Value With Unit
        Dim sout As String = "None"
        Dim m1 As Integer

        If a = 0 Then
            Value2StringP = "0"
            Exit Function
        End If

        ' Finds the decade m1 with 10^m1 <= a < 10^(m1+1); for 4700 that is m1 = 3. If no decade
        ' from -19 to 19 matches, the For loop finishes with m1 = 20, which lands in the E branch
        ' below.
        For m1 = -19 To 19
            If (10 ^ m1 <= a) And (a < 10 ^ (m1 + 1)) Then
                Exit For
            End If
        Next

        ' Subtracting -18 is adding 18, which groups decades in threes so each prefix covers 1 to
        ' 999 of its unit. Example: m1 = 3 gives 21, 4700 / 10^3 = 4.7 and the result " 4.7K",
        ' keeping the leading space Str produces. Kilo is written "K" and micro "μ".
        Select Case m1 - -18
            Case 0, 1, 2
                a = a * 10 ^ 12 : sout = Value2StringPoint3(a) & "a" '10e-18
            Case 3, 4, 5
                a = a * 10 ^ 12 : sout = Value2StringPoint3(a) & "f" '10e-15
            Case 6, 7, 8
                a = a * 10 ^ 12 : sout = Value2StringPoint3(a) & "p" '10e-12
            Case 9, 10, 11
                a = a * 10 ^ 9 : sout = Value2StringPoint3(a) & "n" '10e-9
            Case 12, 13, 14
                a = a * 10 ^ 6 : sout = Value2StringPoint3(a) & "μ" '10e-6
            Case 15, 16, 17
                a = a * 10 ^ 3 : sout = Value2StringPoint3(a) & "m" '10e-3
            Case 18, 19, 20
                sout = Value2StringPoint3(a)
            Case 21, 22, 23
                a = a / 10 ^ 3 : sout = Value2StringPoint3(a) & "K"
            Case 24, 25, 26
                a = a / 10 ^ 6 : sout = Value2StringPoint3(a) & "M"
            Case 27, 28, 29
                a = a / 10 ^ 9 : sout = Value2StringPoint3(a) & "G"
            Case 30, 31, 32
                a = a / 10 ^ 12 : sout = Value2StringPoint3(a) & "T"
            Case 33, 34, 35
                a = a / 10 ^ 15 : sout = Value2StringPoint3(a) & "P"
            Case 36, 37, 38
                Debug.Print(a)
                a = a / 10 ^ 18 : sout = Value2StringPoint3(a) & "E"
            Case Else
                If m1 < -12 Then sout = "0"
        End Select
        ' Any matched decade below -12 ends as "0", replacing whatever the a and f branches
        ' produced; -12 to -10 is the lowest range that keeps a prefix, p.
        If m1 < -12 Then sout = "0"

        Value2StringP = sout
    End Function

    ''' <summary>
    ''' Truncates rather than rounds the Str text to at most three digits after the point. Example:
    ''' Str(3.14159) is " 3.14159", the point is found at position 3, and the first 6 characters "
    ''' 3.141" are kept. Text with no point in its first 10 characters leaves i at 11 and keeps up
    ''' to 14 characters.
    ''' </summary>
    Public Function Value2StringPoint3(ByVal a As Double) As String
        'Real Value to String Value Only Max. 3 Digit after Point.
        Dim d As String
        Dim i As Integer

        d = Str(a)
        For i = 1 To 10
            If Mid(d, i, 1) = "." Then Exit For
        Next
        If Len(a) > 7 Then
            d = Mid(d, 1, i + 3)
        End If
        Value2StringPoint3 = d

    End Function

    ''' <summary>
    ''' Parses text with an optional SI suffix, a single "/" division or a leading minus into a
    ''' Double; it is the inverse of the Value2String functions above, and FormSin runs it on each
    ''' argument.
    ''' </summary>
    Public Function TGMkmunp(ByVal b As String) As Double
        'Adj:  Convert abcT - abcP to Value
        'In:   Input String Bonly
        'Out:  as double
        '***Format Require Fixed
        Dim i, ii As Integer
        Dim a, b1, b2, b3 As String
        Dim tmp As Double
        Dim n1, n2 As Integer

        TGMkmunp = 0
        n1 = 0
        b = Trim(b)
        ii = Len(b)
        'Only Number 0-9 or '.''-''/'

        Select Case ii
            ' Empty text gives 0, and a one-character text counts only if it is a digit, so a lone
            ' "k" or "." yields 0 rather than reaching the suffix code.
            Case 0
                TGMkmunp = 0 : Exit Function
            Case 1
                b1 = b
                Select Case b1
                    Case "0" To "9"
                        TGMkmunp = Val(b) : Exit Function
                    Case Else
                        TGMkmunp = 0 : Exit Function
                End Select
        End Select

        ' A leading minus negates the value of the rest, so "-4.7k" gives -4700.
        If Val(b) < 0 Then
            TGMkmunp = -TGMkmunp(Mid(b, 2)) : Exit Function
        End If

        ' Digits and points pass; each "/" is counted, with its last position kept in n2. Any
        ' other character returns 0 unless it is the last one, which is then read as a suffix at
        ' Lb1; "4 k" returns 0 because of the space.
        For i = 1 To ii
            a = Mid(b, i, 1)
            Select Case a
                Case "0" To "9", "."
                Case "/"
                    n2 = i : n1 = n1 + 1
                Case Else
                    If ii <> i Then
                        TGMkmunp = 0
                        Exit Function
                    Else
                        ' A suffix skips the "/" handling, so "1/2k" becomes Val("1/2") times 1000
                        ' = 1000, since Val stops at the "/".
                        GoTo Lb1
                    End If
            End Select
        Next i

        '-----Process the "/" Operator
        If n1 = 1 Then
            ' A "/" at either end leaves one side empty, so the result is 0.
            If n2 = ii Or n2 = 1 Then
                TGMkmunp = 0 : Exit Function
            End If
            b1 = Mid(b, 1, n2 - 1)
            b2 = Mid(b, n2 + 1, ii - (n2))

            tmp = TGMkmunp(b1) / TGMkmunp(b2)
        Else
            tmp = Val(b)
        End If
        GoTo Lb2
Lb1:
        '------Process the mumpkTGM
        a = Mid(b, Len(b), 1)
        Select Case a
            ' "m" maps to 10^-3 but "M" to 10^6, and "p" to 10^-12 but "P" to 10^15; "u" and "μ"
            ' both mean 10^-6, and "k" and "K" both 10^3. Example: "4.7k" gives Val("4.7") * 10^3
            ' = 4700.
            Case "f", "a", "μ", "m", "u", "n", "p", "k", "K", "M", "G", "T", "P", "E"
                If Len(b) = 1 Then TGMkmunp = "Null" : Exit Function
                b3 = Mid(b, 1, Len(b) - 1)
                If a = "a" Then
                    tmp = Val(b3) * 10 ^ -18
                End If
                If a = "f" Then
                    tmp = Val(b3) * 10 ^ -15
                End If
                If a = "p" Then
                    tmp = Val(b3) * 10 ^ -12
                End If
                If a = "n" Then
                    tmp = Val(b3) * 10 ^ -9
                End If
                If a = "u" Or a = "μ" Then
                    tmp = Val(b3) * 10 ^ -6
                End If
                If a = "m" Then
                    tmp = Val(b3) * 10 ^ -3
                End If
                If a = "k" Or a = "K" Then
                    tmp = Val(b3) * 10 ^ 3
                End If
                If a = "M" Then
                    tmp = Val(b3) * 10 ^ 6
                End If
                If a = "G" Then
                    tmp = Val(b3) * 10 ^ 9
                End If
                If a = "T" Then
                    tmp = Val(b3) * 10 ^ 12
                End If
                If a = "P" Then
                    tmp = Val(b3) * 10 ^ 15
                End If
                If a = "E" Then
                    tmp = Val(b3) * 10 ^ 18
                End If
            Case Else
                ' A last character that is not a known prefix, as in "5V", falls back to Val of
                ' the whole text, giving 5.
                tmp = Val(b)
        End Select
Lb2:
        TGMkmunp = tmp
    End Function

    ''' <summary>
    ''' Composes a damped-sine label, amplitude, optional exponential, then "Sin(...)". Each
    ''' argument goes through TGMkmunp and back through Value2StringPN, so "1k" shows as "1K".
    ''' Example: Amp "10", Omega "1k", Phase "-30", Sigma "0" gives "10Sin(" &amp;
    ''' StringDeleteOne("1K") &amp; "t -30°)".
    ''' </summary>
    Public Function FormSin(ByVal Amp As String, ByVal Omega As String, ByVal Phase As String, ByVal Sigma As String) As String
        'Phase with constant
        Dim w As String, a As String, phi As String, Asin As String, Alpha As String
        Dim p As Double

        a = Amp : phi = Value2StringPN(TGMkmunp(Phase))
        Asin = Value2StringPN(TGMkmunp(Amp))
        w = Value2StringPN(TGMkmunp(Omega))

        Alpha = Value2StringPN(TGMkmunp(Sigma))

        ' Whether the exponential factor appears depends on Val(Sigma), not on the parsed value.
        ' When it does, it is wrapped in two "\" marks, which PlotCompLabel counts to choose
        ' PlotString.
        If Val(Sigma) = 0 Then
            a = Asin
        Else
            a = Asin & "e\" & StringDeleteOne(Alpha) & "t\ "
        End If
        p = TGMkmunp(Phase)
        ' The phase sign picks the joiner: a negative phi already carries "-", giving "t -30°",
        ' while a positive one needs the explicit "+", giving "t +30°". A zero phase omits the
        ' angle.
        If p = 0 Then
            a = a & "Sin(" & StringDeleteOne(w) & "t)"
        ElseIf p < 0 Then
            a = a & "Sin(" & StringDeleteOne(w) & "t " & phi & "°)"
        ElseIf p > 0 Then
            a = a & "Sin(" & StringDeleteOne(w) & "t +" & phi & "°)"
        End If

        FormSin = a
    End Function
End Class
