' Draws circuit component symbols and their labels into the off-screen buffer myBuffer, and
' formats numbers for display. Each PlotComp routine works on the component chosen by
' suNo.PlotCompNo and sets its TypeNo. It then passes local symbol coordinates to PlotCompPoints,
' which mirrors, scales, rotates and shifts them into rows of the shared array PP and sets the
' symbol pen. Lines and shapes are drawn between those PP rows, so PlotCompPoints must run before
' any drawing that reads PP or penSet. PlotCompPins then copies the terminal rows into suComp, and
' PlotLineEle2Node draws leads from them to the element's nodes.
Imports System.Drawing.Drawing2D
Imports System.Math
Imports MathNet.Numerics
Imports MathNet.Numerics.LinearAlgebra
Imports MathNet.Numerics.LinearAlgebra.Double
Imports MathNet.Numerics.Integration
Imports MathNet.Numerics.Interpolation

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Returns in w the width of ss as myBuffer measures it in 14-pixel bold Consolas, rounded to a
    ''' whole number by CInt.
    ''' </summary>
    Private Sub PlotStringVariableMeasureSize(ByVal ss As String, ByRef w As Integer)
        Dim sFont As New FontFamily("Consolas")
        Dim strTitleFont As New Font(sFont, 14, FontStyle.Bold, GraphicsUnit.Pixel)
        Dim SizeF As SizeF = myBuffer.Graphics.MeasureString(ss, strTitleFont)
        w = CInt(SizeF.Width)
    End Sub
    ''' <summary>
    ''' Same formatting as the two-argument form, with up to three decimal digits.
    ''' </summary>
    Private Function V2String3p3U(ByVal a As Double) As String
        Return V2String3p3U(a, 3)
    End Function
    ''' <summary>
    ''' Cuts a number to at most num decimal digits without rounding, on the text that CStr gives.
    ''' The first decimal digit is always kept. Later digits are added until a zero follows a
    ''' nonzero digit. For 12.3456 with num 3 the result is "12.345". For 0.0503 it is "0.05",
    ''' because the zero after the 5 stops the loop.
    ''' </summary>
    Private Function V2String3p3U(ByVal a As Double, ByVal num As Integer) As String
        Dim minus As Boolean = False
        If a < 0 Then
            a = -a
            minus = True
        End If
        Dim st As String = CStr(a)
        Dim aa() As String = Split(st, ".")
        Dim rfg As Boolean = False
        ' Very small or large magnitudes are formatted by V2StrAdj7 instead of digit cutting.
        If a < 0.01 Or a >= 1000 Then
            V2String3p3U = V2StrAdj7(a)
        Else
            If aa.Length = 1 Then
                V2String3p3U = aa(0)
            Else
                ' rfg records that a nonzero decimal digit has been seen; until then, leading
                ' zeros such as the "0" in 0.05 are kept.
                If Mid(aa(1), 1, 1) <> "0" Then rfg = True
                V2String3p3U = aa(0) + "." + Mid(aa(1), 1, 1)
                For i = 2 To num
                    ' A zero after a significant digit ends the output, so trailing zeros like the
                    ' one in 1.50 are dropped.
                    If Mid(aa(1), i, 1) = "0" And rfg = True Then
                        Exit For
                    End If
                    If Mid(aa(1), i, 1) <> "0" Then rfg = True
                    V2String3p3U = V2String3p3U + Mid(aa(1), i, 1)
                Next
            End If
        End If
        ' The sign was removed at the start so that Split and the range test work on the
        ' magnitude; it is put back here.
        If minus Then V2String3p3U = "-" + V2String3p3U
        Return V2String3p3U
    End Function
    Private Sub PlottestToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        AllPlot()
    End Sub

    ''' <summary>
    ''' Builds a 361-point polygon from the cosI and sinI tables (indices 1 to 361) around (x, y) in
    ''' ppF and outlines it with a new pen of the given colour and width.
    ''' </summary>
    Public Sub PlotCircle(ByVal x As Single, ByVal y As Single, ByVal r As Single, ByVal color As Color, ByVal width As Integer)
        Dim cr As Integer
        ReDim ppF(360)
        For cr = 1 To 361
            ppF(cr - 1).X = x + cosI(cr) * r
            ppF(cr - 1).Y = y + sinI(cr) * r
        Next
        penSet = New Pen(color, width)
        myBuffer.Graphics.DrawPolygon(penSet, ppF)
    End Sub
    ''' <summary>
    ''' Step 45 gives cr = 1, 46, ..., 361, which is nine points, so ppF is sized 8. The octagon is
    ''' first filled with the picture's back colour, hiding whatever is under it, and then outlined.
    ''' </summary>
    Public Sub PlotCircle8(ByVal x As Single, ByVal y As Single, ByVal r As Single, ByVal color As Color, ByVal width As Integer)
        Dim cr As Integer
        ReDim ppF(8)
        Dim i As Integer
        i = -1
        For cr = 1 To 361 Step 45
            i = i + 1
            ppF(i).X = x + cosI(cr) * r
            ppF(i).Y = y + sinI(cr) * r
        Next
        BrushSet = New SolidBrush(SuPicture.BackColor)
        myBuffer.Graphics.FillPolygon(BrushSet, ppF)
        penSet = New Pen(color, width)
        myBuffer.Graphics.DrawPolygon(penSet, ppF)
    End Sub
    ''' <summary>
    ''' Fills with light yellow and outlines with whatever penSet currently holds, so the caller
    ''' must set the pen first. PlotCompSourceBody relies on PlotCompPoints having done so.
    ''' </summary>
    Public Sub PlotCircleSymbol(ByVal x As Single, ByVal y As Single, ByVal r As Single)
        Dim cr As Integer
        ReDim ppF(360)
        For cr = 1 To 361
            ppF(cr - 1).X = x + cosI(cr) * r
            ppF(cr - 1).Y = y + sinI(cr) * r
        Next
        BrushSet = New SolidBrush(Color.LightYellow)
        myBuffer.Graphics.FillClosedCurve(BrushSet, ppF)
        myBuffer.Graphics.DrawPolygon(penSet, ppF)
    End Sub
    ''' <summary>
    ''' Copies rows Ibegin to IEnd of PP into ppF and fills that polygon. A range of fewer than two
    ''' rows draws nothing.
    ''' </summary>
    Public Sub PlotFillPolygon(ByVal Ibegin As Integer, ByVal IEnd As Integer, ByVal scolor As Color)
        Dim i As Integer
        Dim NN As Integer = IEnd - Ibegin + 1
        If NN < 2 Then Exit Sub
        BrushSet = New SolidBrush(scolor)
        ReDim ppF(NN - 1)
        For i = Ibegin To IEnd
            ppF(i - Ibegin).X = PP(i, 0)
            ppF(i - Ibegin).Y = PP(i, 1)
        Next
        myBuffer.Graphics.FillPolygon(BrushSet, ppF)
    End Sub
    ''' <summary>
    ''' Nosu is the last row index, so rows 0 to Nosu give Nosu + 1 vertices.
    ''' </summary>
    Public Sub PlotFillPolygon(ByVal Nosu As Integer, ByVal scolor As Color)
        If Nosu < 2 Then Exit Sub
        BrushSet = New SolidBrush(scolor)
        ReDim ppF(Nosu)
        For i = 0 To Nosu
            ppF(i).X = PP(i, 0)
            ppF(i).Y = PP(i, 1)
        Next
        myBuffer.Graphics.FillPolygon(BrushSet, ppF)
    End Sub
    ''' <summary>
    ''' Light is the alpha of the fill; Color.FromArgb throws if it lies outside 0 to 255.
    ''' </summary>
    Public Sub PlotFillPolygon(ByVal Ibegin As Integer, ByVal IEnd As Integer, ByVal scolor As Color, ByVal Light As Integer)
        Dim i As Integer
        Dim NN As Integer = IEnd - Ibegin + 1
        If NN < 2 Then Exit Sub
        BrushSet = New SolidBrush(Color.FromArgb(Light, scolor))
        ReDim ppF(NN - 1)
        For i = Ibegin To IEnd
            ppF(i - Ibegin).X = PP(i, 0)
            ppF(i - Ibegin).Y = PP(i, 1)
        Next
        myBuffer.Graphics.FillPolygon(BrushSet, ppF)
    End Sub
    Private Sub PlotCompLabelA(ByVal n1 As Integer, ByVal n2 As Integer, ByVal dy As Single)
        Dim strTitleFont As New Font(fontFamily, 12, FontStyle.Regular, GraphicsUnit.Pixel)
        Dim ra As Single
        Dim Xg As Single
        Dim Yg As Single
        ' The value is written back to the component, so later calls see 1.
        If suComp(suNo.PlotCompNo).Information = 3 Then
            suComp(suNo.PlotCompNo).Information = 1 'Information is redefined as label direction.
        End If
        ' A label point of (0, 0) is taken as unset and moved to the component centre.
        If suComp(suNo.PlotCompNo).Xinf = 0 And suComp(suNo.PlotCompNo).Yinf = 0 Then
            Debug.Print(" Resu xinf yinf ")
            suComp(suNo.PlotCompNo).Xinf = suComp(suNo.PlotCompNo).Cx
            suComp(suNo.PlotCompNo).Yinf = suComp(suNo.PlotCompNo).Cy
        End If
        ' With Information 4 the label goes at (Xinf, Yinf), so the midpoint and angle are not
        ' needed.
        If suComp(suNo.PlotCompNo).Information = 4 Then
        Else

            Dim ss As String = ""
            Dim xp As Single = PP(n2, 0) - PP(n1, 0)
            Dim yp As Single = PP(n2, 1) - PP(n1, 1)
            Dim sp As Single = Sqrt(xp ^ 2 + yp ^ 2)
            ' The label anchor is the midpoint of rows n1 and n2, scaled by PlotScale and raised
            ' by dy.
            Xg = (PP(n1, 0) + PP(n2, 0)) / 2 * PlotScale
            Yg = (PP(n1, 1) + PP(n2, 1)) / 2 * PlotScale - dy
            ' The x difference is taken as n1 minus n2. Row n2 lying straight to the right of n1
            ' therefore gives Atan2(0, negative) = pi, and ra = 180 after dividing by deg2pi.
            ra = Atan2(PP(n2, 1) - PP(n1, 1), PP(n1, 0) - PP(n2, 0)) / deg2pi
        End If
        Dim ss2 As String = suComp(suNo.PlotCompNo).Text
        Dim size As SizeF = myBuffer.Graphics.MeasureString(suComp(suNo.PlotCompNo).Text, strTitleFont)
        BrushSet = New SolidBrush(suComp(suNo.PlotCompNo).ColorLabel)
        ' Values other than 1 and 4 draw no label.
        Select Case suComp(suNo.PlotCompNo).Information
            Case 1
                ' Each branch moves the start point back half the measured width along the
                ' direction the text is drawn in, so the label is centred on the midpoint. The two
                ' branches with |ra| above 90 draw at ra + 180, and cos(ra + 180) = -cos(ra),
                ' which is why their signs flip. For ra = 180, Xg moves left by half the width and
                ' the text is drawn at 360.
                Dim ra2 As Single = ra
                If ra2 >= 0 And ra2 <= 90 Then
                    Xg = Xg - size.Width * Cos(ra * deg2pi) / 2
                    Yg = Yg + size.Width * Sin(ra * deg2pi) / 2
                    PlotStringR(ss2, ra, 12, Xg, Yg)
                ElseIf ra2 >= 90 And ra2 <= 180 Then
                    Xg = Xg + size.Width * Cos(ra * deg2pi) / 2
                    Yg = Yg - size.Width * Sin(ra * deg2pi) / 2
                    PlotStringR(ss2, ra + 180, 12, Xg, Yg)
                ElseIf ra2 >= -90 And ra2 <= 0 Then
                    Xg = Xg - size.Width * Cos(ra * deg2pi) / 2
                    Yg = Yg + size.Width * Sin(ra * deg2pi) / 2
                    PlotStringR(ss2, ra, 12, Xg, Yg)
                ElseIf ra2 >= -180 And ra2 <= -90 Then
                    Xg = Xg + size.Width * Cos(ra * deg2pi) / 2
                    Yg = Yg - size.Width * Sin(ra * deg2pi) / 2
                    PlotStringR(ss2, ra + 180, 12, Xg, Yg)
                End If
            ' An unrotated label at the stored label point.
            Case 4
                PlotString(ss2, 12, suComp(suNo.PlotCompNo).Xinf, suComp(suNo.PlotCompNo).Yinf)
        End Select
    End Sub

    ''' <summary>
    ''' Draws a line from the tail (Tx, Ty) to the head (Hx, Hy) and a filled head whose two barbs
    ''' have length el.
    ''' </summary>
    Private Sub PlotArrowName(ByVal Tx As Single, ByVal Ty As Single, ByVal Hx As Single, ByVal Hy As Single, ByVal stringname As String, ByVal Acolor As Color, ByVal el As Single)
        Dim xp As Single
        Dim yp As Single
        Dim ra As Single
        xp = Hx - Tx
        yp = Hy - Ty
        ' Pi / 9 is 20 degrees, the half-angle between each barb and the shaft.
        Dim deg20 As Single = Pi / 9
        ra = Atan2(yp, xp)
        PlotLine(Tx, Ty, Hx, Hy)
        Dim ra4 As Single = ra - deg20
        xp = Cos(ra4) * el
        yp = Sin(ra4) * el
        ' Rows 990 to 993 are scratch space for the head: tip, first barb end, second barb end,
        ' and tip again to close it. Whatever those rows held is overwritten.
        PP(990, 0) = Hx
        PP(990, 1) = Hy
        PP(991, 0) = Hx - xp
        PP(991, 1) = Hy - yp
        ra4 = ra + deg20
        xp = Cos(ra4) * el
        yp = Sin(ra4) * el
        PP(992, 0) = Hx - xp
        PP(992, 1) = Hy - yp
        PP(993, 0) = Hx
        PP(993, 1) = Hy
        PlotFillPolygon(990, 993, Acolor)
    End Sub

    ''' <summary>
    ''' Draws an open polyline through PP rows Ibegin to IEnd with the current penSet; fewer than
    ''' two rows draws nothing.
    ''' </summary>
    Public Sub PlotLinesSymbol(ByVal Ibegin As Integer, ByVal IEnd As Integer)
        Dim i As Integer
        Dim NN As Integer = IEnd - Ibegin + 1
        If NN < 2 Then Exit Sub
        ReDim ppF(NN - 1)
        For i = Ibegin To IEnd
            ppF(i - Ibegin).X = PP(i, 0)
            ppF(i - Ibegin).Y = PP(i, 1)
        Next
        myBuffer.Graphics.DrawLines(penSet, ppF)
    End Sub
    ''' <summary>
    ''' Draws leads from the first No terminal points (C1 to C3) of the current component to the
    ''' matching node points of its element.
    ''' </summary>
    Private Sub PlotLineEle2Node(ByVal No As Integer)
        'Plot Element for witch Node is specified.
        Dim PlotCompNo As Integer = suNo.PlotCompNo
        If No > 0 Then PlotLine(suComp(PlotCompNo).C1x, suComp(PlotCompNo).C1y, ele(PlotCompNo).Nx1, ele(PlotCompNo).Ny1)
        If No > 1 Then PlotLine(suComp(PlotCompNo).C2x, suComp(PlotCompNo).C2y, ele(PlotCompNo).Nx2, ele(PlotCompNo).Ny2)
        If No > 2 Then PlotLine(suComp(PlotCompNo).C3x, suComp(PlotCompNo).C3y, ele(PlotCompNo).Nx3, ele(PlotCompNo).Ny3)
    End Sub
    ''' <summary>
    ''' Loads a symbol's local points (x, y pairs; +x toward pin 1, or toward pin 3 for OpAmp and
    ''' SPDT, away from the base for npn/pnp) into P, mirrors y when SFLIP is set, turns them onto
    ''' the screen rows PP and takes the symbol's pen. Returns the last row.
    ''' </summary>
    Private Function PlotCompPoints(ByVal ParamArray xy() As Integer) As Integer
        Dim k As Integer = suNo.PlotCompNo
        ' Integer division turns the value count into the last row index: 16 values give n = 7,
        ' rows 0 to 7. An odd trailing value is ignored.
        Dim n As Integer = xy.Length \ 2 - 1
        For i = 0 To n
            P(i) = New Point(xy(2 * i), If(suComp(k).SymbolSwitch <> 0, -xy(2 * i + 1), xy(2 * i + 1)))
        Next
        PlotCompRotation(n, suComp(k).Cx, suComp(k).Cy, suComp(k).Rotation)
        penSet = New Pen(suComp(k).ColorSymbol, 2)
        Return n
    End Function

    ''' <summary>
    ''' Takes the terminal points from rows p1, p2 (and p3) of PP and draws the leads to the nodes.
    ''' </summary>
    Private Sub PlotCompPins(ByVal p1 As Integer, ByVal p2 As Integer, Optional ByVal p3 As Integer = -1)
        Dim k As Integer = suNo.PlotCompNo
        suComp(k).C1x = PP(p1, 0) : suComp(k).C1y = PP(p1, 1)
        suComp(k).C2x = PP(p2, 0) : suComp(k).C2y = PP(p2, 1)
        ' In a single-line If, both assignments after the colon depend on the test, so C3 is left
        ' alone for two-pin parts.
        If p3 >= 0 Then suComp(k).C3x = PP(p3, 0) : suComp(k).C3y = PP(p3, 1)
        ' Two leads for two-pin parts, three when a third terminal row is given.
        PlotLineEle2Node(If(p3 < 0, 2, 3))
    End Sub

    Private Sub PlotCompR()
        suComp(suNo.PlotCompNo).TypeNo = 1
        ' Lead, zigzag, lead: eight points, so n = 7 and the pins are rows 0 and 7.
        Dim n As Integer = PlotCompPoints(30, 0, 20, 0, 15, -7, 5, 7, -5, -7, -15, 7, -20, 0, -30, 0)
        PlotLinesSymbol(0, n)
        PlotCompPins(0, n)
        PlotCompLabel(0, n, 10)
    End Sub

    Private Sub PlotCompL()
        Dim k As Integer = suNo.PlotCompNo
        ' Set to 8 when the element is named LI or has a ValueInI, and to 0 otherwise.
        suComp(k).TypeNo = If(ele(k).Name = "LI" Or ele(k).ValueInI <> "", 8, 0)
        ' Four arcs of radius 5 between x = 20 and x = -20, seven points each.
        Dim xy As New List(Of Integer)({30, 0})
        ' Bump 0 runs from x = 20 to 10, and bump 3 from -10 to -20. At d = 30, bump 0 gives
        ' CInt(19.33) = 19 and CInt(-2.5) = -2. Shared end points repeat and are harmless. The
        ' list holds 30 points, so n = 29.
        For bump As Integer = 0 To 3
            For d As Integer = 0 To 180 Step 30
                xy.Add(CInt(15 - 10 * bump + 5 * Cos(d * deg2pi))) : xy.Add(CInt(-5 * Sin(d * deg2pi)))
            Next
        Next
        xy.AddRange({-30, 0})
        Dim n As Integer = PlotCompPoints(xy.ToArray)
        PlotLinesSymbol(0, n)
        PlotCompPins(0, n)
        PlotCompLabel(0, n, 10)
    End Sub

    Private Sub PlotCompC()
        Dim k As Integer = suNo.PlotCompNo
        suComp(k).TypeNo = If(ele(k).Name = "CI" Or ele(k).ValueInI <> "", 7, 2)
        PlotCompPoints(30, 0, 4, 0, 4, -12, 4, 12, -4, -12, -4, 12, -4, 0, -30, 0)
        ' The pairs are the right lead, the plate at x = 4, the plate at x = -4 and the left lead.
        PlotLine(0, 1) : PlotLine(2, 3) : PlotLine(4, 5) : PlotLine(6, 7)
        PlotCompPins(0, 7)
        PlotCompLabel(0, 7, 14)
    End Sub

    Private Sub PlotCompRectangle(ByVal s As String)
        suComp(suNo.PlotCompNo).TypeNo = If(s = "S", 14, 13)
        ' Rows 1 to 6 trace the 40 by 16 box from its right middle and back, so one polyline from
        ' row 0 draws the right lead and the box. Rows 7 and 8 are the left lead.
        PlotCompPoints(30, 0, 20, 0, 20, -8, -20, -8, -20, 8, 20, 8, 20, 0, -20, 0, -30, 0)
        PlotLinesSymbol(0, 6) : PlotLine(7, 8)
        PlotCompPins(0, 8)
        PlotCompLabel(0, 8, 10)
    End Sub

    ''' <summary>
    ''' The round body shared by the independent sources: leads from the pins to a circle of
    ''' radius 15 about the centre. Rows 0 and 3 are the terminal points.
    ''' </summary>
    Private Sub PlotCompSourceBody(ByVal ParamArray marks() As Integer)
        Dim k As Integer = suNo.PlotCompNo
        Dim xy As New List(Of Integer)({30, 0, 15, 0, -15, 0, -30, 0})
        ' Marks are appended after the four base points, so they start at row 4.
        xy.AddRange(marks)
        PlotCompPoints(xy.ToArray)
        PlotLine(0, 1) : PlotLine(2, 3)
        ' The circle needs no rotation, and it uses the symbol pen that PlotCompPoints just set.
        PlotCircleSymbol(suComp(k).Cx, suComp(k).Cy, 15 * PlotScale)
        PlotCompPins(0, 3)
    End Sub

    Private Sub PlotCompDC()
        suComp(suNo.PlotCompNo).TypeNo = 5
        ' + on the pin-1 side, - on the pin-2 side.
        PlotCompSourceBody(4, 0, 12, 0, 8, -4, 8, 4, -8, -4, -8, 4)
        ' Rows 4-5 and 6-7 cross to form the + at x = 8; rows 8-9 are the single bar of the - at x
        ' = -8.
        PlotLine(4, 5) : PlotLine(6, 7) : PlotLine(8, 9)
        PlotCompLabel(0, 3, 18)
    End Sub

    Private Sub PlotCompCurrent()
        suComp(suNo.PlotCompNo).TypeNo = 11
        PlotCompSourceBody(10, 0, -10, 0)
        ' The arrow runs from local (10, 0) to (-10, 0), pointing toward the pin-2 side.
        PlotArrowName(PP(4, 0), PP(4, 1), PP(5, 0), PP(5, 1), "", suComp(suNo.PlotCompNo).ColorSymbol, 6)
        PlotCompLabel(0, 3, 18)
    End Sub

    ''' <summary>
    ''' acV/acI, pV/pI and sV/sI: a circle with a sine mark for a voltage, an arrow toward pin 2
    ''' for a current.
    ''' </summary>
    Private Sub PlotCompAc(ByVal s As String)
        suComp(suNo.PlotCompNo).TypeNo = 10
        If s = "I" Then
            PlotCompSourceBody(10, 0, -10, 0)
            PlotArrowName(PP(4, 0), PP(4, 1), PP(5, 0), PP(5, 1), "", suComp(suNo.PlotCompNo).ColorSymbol, 6)
        Else
            ' Five points swing 3 units either way along the pin axis while crossing the body,
            ' drawn as one polyline from rows 4 to 8.
            PlotCompSourceBody(0, -9, 3, -5, 0, 0, -3, 5, 0, 9)
            PlotLinesSymbol(4, 8)
        End If
        PlotCompLabel(0, 3, 18)
    End Sub

    ''' <summary>
    ''' The dependent sources: a diamond with + and - marks for a voltage, an arrow toward pin 2
    ''' for a current.
    ''' </summary>
    Private Sub PlotCompRhombus(ByVal s As String)
        suComp(suNo.PlotCompNo).TypeNo = 53
        ' Rows 1 to 5 close the diamond and rows 0, 6 and 7 are lead ends. Rows 8 to 13 hold the
        ' +/- marks and rows 14 and 15 the arrow; both sets are always computed, but only one is
        ' drawn.
        PlotCompPoints(30, 0, 18, 0, 0, -14, -18, 0, 0, 14, 18, 0, -18, 0, -30, 0,
                       4, 0, 12, 0, 8, -4, 8, 4, -8, -4, -8, 4, 10, 0, -10, 0)
        PlotLinesSymbol(1, 5) : PlotLine(0, 1) : PlotLine(6, 7)
        If s = "I" Then
            PlotArrowName(PP(14, 0), PP(14, 1), PP(15, 0), PP(15, 1), "", suComp(suNo.PlotCompNo).ColorSymbol, 6)
        Else
            PlotLine(8, 9) : PlotLine(10, 11) : PlotLine(12, 13)
        End If
        PlotCompPins(0, 7)
        PlotCompLabel(0, 7, 18)
    End Sub

    ''' <summary>
    ''' SubType 0 (SClose) draws the blade open, 7 (SOpen) closed, 1 (SPDT) from the common pole
    ''' at pin 3 to the throw of pin 1.
    ''' </summary>
    Private Sub PlotCompSwitch()
        Dim k As Integer = suNo.PlotCompNo
        ' For SPDT, row 0 is the common pole, which becomes pin 3; rows 1 and 2 are the two
        ' throws, which become pins 1 and 2.
        If suComp(k).SubType = "1" Then
            PlotCompPoints(12, 0, -12, -10, -12, 10)
            PlotLine(0, 1)
            PlotCompPins(1, 2, 0)
        Else
            PlotCompPoints(30, 0, 12, 0, -12, 0, -30, 0, 10, -12)
            PlotLine(0, 1) : PlotLine(2, 3)
            ' The blade goes from row 2 to row 1 when it touches the far contact, or to the raised
            ' point in row 4 when it does not.
            PlotLine(2, If(suComp(k).SubType = "7", 1, 4))
            PlotCompPins(0, 3)
        End If
        ' Small circles mark the three SPDT terminals, or the four lead ends and contact points of
        ' the two-pin switches.
        For i = 0 To If(suComp(k).SubType = "1", 2, 3)
            PlotCircle(PP(i, 0), PP(i, 1), 3, suComp(k).ColorSymbol, 1)
        Next
        PlotCompLabel(0, 1, 16)
    End Sub

    ''' <summary>
    ''' A triangle pointing to the output (pin 3), with the + input (pin 1) and the - input (pin 2)
    ''' on its back.
    ''' </summary>
    Private Sub PlotCompOpAmp741()
        suComp(suNo.PlotCompNo).TypeNo = 40
        ' Rows 0 to 3 close the triangle with row 1 as the tip. Rows 4 and 5 are the inputs, at y
        ' = -12 and y = 12. Rows 6 to 9 form the + beside row 4 and rows 10 and 11 the - beside
        ' row 5.
        PlotCompPoints(-20, -25, 25, 0, -20, 25, -20, -25, -20, -12, -20, 12,
                       -16, -12, -10, -12, -13, -15, -13, -9, -16, 12, -10, 12)
        PlotLinesSymbol(0, 3)
        PlotLine(6, 7) : PlotLine(8, 9) : PlotLine(10, 11)
        ' Pin 1 is row 4, pin 2 is row 5 and pin 3 is the tip, row 1.
        PlotCompPins(4, 5, 1)
        PlotCompLabel(0, 1, 12)
    End Sub

    ''' <summary>
    ''' The base bar faces pin 2; the collector (pin 1) and the emitter (pin 3) leave it on the far
    ''' side, with the emitter's arrow pointing out (npn) or in (pnp).
    ''' </summary>
    Private Sub PlotCompTransistor(ByVal npn As Boolean)
        Dim k As Integer = suNo.PlotCompNo
        suComp(k).TypeNo = If(npn, 22, 21)
        ' Rows 0-1 are the bar at x = -5, rows 2-3 the collector line, rows 4-5 the emitter line
        ' and row 6 the base point on the bar.
        PlotCompPoints(-5, -12, -5, 12, -5, -6, 12, -18, -5, 6, 12, 18, -5, 0)
        PlotLine(0, 1) : PlotLine(2, 3)
        ' PlotArrowName also draws the emitter line itself; only the direction of the head differs
        ' between npn and pnp.
        If npn Then
            PlotArrowName(PP(4, 0), PP(4, 1), PP(5, 0), PP(5, 1), "", suComp(k).ColorSymbol, 6)
        Else
            PlotArrowName(PP(5, 0), PP(5, 1), PP(4, 0), PP(4, 1), "", suComp(k).ColorSymbol, 6)
        End If
        PlotCompPins(3, 6, 5)
        PlotCompLabel(0, 1, 12)
    End Sub

    Private Sub PlotCompNPN()
        PlotCompTransistor(True)
    End Sub

    Private Sub PlotCompPNP()
        PlotCompTransistor(False)
    End Sub

    ''' <summary>
    ''' A box between the element's two handles, placed about the centre the first time.
    ''' </summary>
    Private Sub PlotCompBLOCK(ByVal s As String)
        Dim k As Integer = suNo.PlotCompNo
        suComp(k).TypeNo = 15
        suComp(k).ValueText = s
        ' The default box is 40 by 30 around the centre and is stored on the element, so later
        ' calls keep any moved handles.
        If ele(k).Block1X = EmptySingle Then
            ele(k).Block1X = suComp(k).Cx - 20 : ele(k).Block1Y = suComp(k).Cy - 15
            ele(k).Block2X = suComp(k).Cx + 20 : ele(k).Block2Y = suComp(k).Cy + 15
        End If
        penSet = New Pen(suComp(k).ColorSymbol, 2)
        ' Taking the minimum corner and absolute sizes draws the same box whichever handle lies
        ' left or above.
        myBuffer.Graphics.DrawRectangle(penSet, Math.Min(ele(k).Block1X, ele(k).Block2X), Math.Min(ele(k).Block1Y, ele(k).Block2Y),
                                        Abs(ele(k).Block2X - ele(k).Block1X), Abs(ele(k).Block2Y - ele(k).Block1Y))
        ' The two terminals sit at the middles of the box's sides at the two handle x positions.
        suComp(k).C1x = ele(k).Block1X : suComp(k).C1y = (ele(k).Block1Y + ele(k).Block2Y) / 2
        suComp(k).C2x = ele(k).Block2X : suComp(k).C2y = suComp(k).C1y
        PlotLineEle2Node(2)
        P(0) = New Point(-20, 0) : P(1) = New Point(20, 0)
        PlotCompLabel(0, 1, 0)
    End Sub

    ''' <summary>
    ''' Turns local points P(0..PNo) into screen rows PP. Each point is scaled by PlotScale, rotated
    ''' by Rdeg degrees and shifted to (Cx, Cy). P is left holding the scaled values.
    ''' </summary>
    Private Sub PlotCompRotation(ByVal PNo As Integer, ByVal Cx As Single, ByVal Cy As Single, ByVal Rdeg As Double)
        Rdeg = Rdeg * SuDeclare.deg2pi
        Dim kl As Double = Sin(Rdeg), Cosr As Double = Cos(Rdeg)
        For i = 0 To PNo
            P(i).X = P(i).X * PlotScale
            P(i).Y = P(i).Y * PlotScale
            ' With screen y pointing down, a positive angle turns +x upward. At scale 1 and 90
            ' degrees, the local point (30, 0) lands at (Cx, Cy - 30).
            PP(i, 0) = P(i).X * Cosr + P(i).Y * kl + Cx
            PP(i, 1) = -P(i).X * kl + P(i).Y * Cosr + Cy
        Next
    End Sub
End Class
