' Draws text into the shared back buffer myBuffer and turns mouse presses and drags on SuPicture
' into edits of the stored drawing. The text drawing comes in three forms: plain text, text with
' '/' and '\' sub and superscript markers, and rotated text. Each handler first divides the cursor
' position by zoomfactor, so hit tests and stored coordinates stay in unzoomed drawing space. A
' press resets the chart grab and sets one PlotInf focus flag: whole circuit or text box on the
' right button, otherwise node, line or element in that order. Each move then drags whatever is
' flagged and redraws through AllPlot.
Imports System.Math
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Vertical grab offset for the text box, set on the press that hits it and paired with m, so
    ''' the box keeps its position relative to the cursor while dragged.
    ''' </summary>
    Dim ab As Integer

    ''字符去载频‘1’
    Public Function StringDeleteOne(ByVal ss As String) As String
        ' Only the exact string "1" is blanked; "11", " 1" or any other value comes back
        ' unchanged.
        If ss = "1" Then Return ""
        Return ss
    End Function
    ''写字符函数（在位置X,Y处写字符ss）
    ''字体:时间罗马Times New Roman
    ''Color.FromArgb(R,G,B)
    Public Sub PlotString(ByVal ss As String, ByVal size As Integer, ByVal x As Single, ByVal y As Single, ByVal rr As Integer, ByVal gg As Integer, ByVal bb As Integer)
        Dim newFont As Font = New Font(fontFamily, size, FontStyle.Regular, GraphicsUnit.Pixel)
        ' BrushSet is a form-wide field, so this colour stays in effect for the uncoloured
        ' PlotString overload and for PlotStringR until another coloured call replaces it.
        BrushSet = New SolidBrush(Color.FromArgb(rr, gg, bb))
        myBuffer.Graphics.DrawString(ss, newFont, BrushSet, x, y)
    End Sub
    Public Sub PlotString(ByVal ss As String, ByVal size As Integer, ByVal x As Single, ByVal y As Single)
        ' This overload ignores its size argument: base text is always 12 px and scripts 10 px,
        ' drawn with whatever BrushSet last held.
        Dim newFont12 As Font = New Font(fontFamily, 12, FontStyle.Regular, GraphicsUnit.Pixel)
        Dim newFont As Font = New Font(fontFamily, 10, FontStyle.Regular, GraphicsUnit.Pixel)
        Dim dys As SizeF

        ' Raised segments (type 0) sit 1 px above y and lowered segments (type 1) sit 4 px below
        ' it, both in the smaller font.
        Dim yy0 As Single = y - 1
        Dim yy1 As Single = y + 4
        Dim LenC As Integer = Len(ss)
        ' type holds the style of the pending segment, starting at base text (2), and each marker
        ' flushes that segment and picks the next style.
        Dim type As Integer = 2
        Dim liner As String = ""
        Dim lin As String
        Dim i As Integer
        For i = 1 To LenC
            lin = Mid(ss, i, 1)
            Select Case lin
                ' '/' after base text starts a lowered run, and after either script it returns to
                ' base; '/' right after a raised run switches to lowered. Trace of "U/ab/c": "U"
                ' is drawn at 12 px on y, "ab" at 10 px on y+4, then "c" at 12 px on y.
                Case "/"
                    If liner <> "" Then
                        Select Case type
                            Case 2
                                myBuffer.Graphics.DrawString(liner, newFont12, BrushSet, x, y)
                                dys = myBuffer.Graphics.MeasureString(liner, newFont12)
                                type = 1
                            Case 1
                                myBuffer.Graphics.DrawString(liner, newFont, BrushSet, x, yy1)
                                dys = myBuffer.Graphics.MeasureString(liner, newFont)
                                type = 2
                            Case 0
                                myBuffer.Graphics.DrawString(liner, newFont, BrushSet, x, yy0)
                                dys = myBuffer.Graphics.MeasureString(liner, newFont)
                                type = 1
                        End Select
                        ' The next segment starts at the measured width minus 4 px, which tightens
                        ' the gap that MeasureString's padding would leave between segments. x is
                        ' ByVal, so the caller's value is unchanged.
                        x = dys.Width + x - 4
                        liner = ""
                    Else
                        ' A marker that arrives with nothing pending is kept as literal text. So a
                        ' leading '/' or the second of "//" is printed rather than acting as a
                        ' switch.
                        liner = liner + lin
                    End If
                ' '\' after base text starts a raised run (type 0), and after either script it
                ' returns to base text.
                Case "\"
                    If liner <> "" Then
                        Select Case type
                            Case 2
                                myBuffer.Graphics.DrawString(liner, newFont12, BrushSet, x, y)
                                dys = myBuffer.Graphics.MeasureString(liner, newFont12)
                                type = 0
                            Case 1
                                myBuffer.Graphics.DrawString(liner, newFont, BrushSet, x, yy1)
                                dys = myBuffer.Graphics.MeasureString(liner, newFont)
                                type = 2
                            Case 0
                                myBuffer.Graphics.DrawString(liner, newFont, BrushSet, x, yy0)
                                dys = myBuffer.Graphics.MeasureString(liner, newFont)
                                type = 2
                        End Select
                        x = dys.Width + x - 4
                        liner = ""
                    Else
                        liner = liner + lin
                    End If
                Case Else
                    liner = liner + lin
            End Select
        Next
        ' Flushes the tail in the style still in force, so a string with no markers is drawn whole
        ' in the 12 px base font. An unclosed marker leaves the tail in script style.
        Select Case type
            Case 1
                myBuffer.Graphics.DrawString(liner, newFont, BrushSet, x, yy1)
            Case 2
                myBuffer.Graphics.DrawString(liner, newFont12, BrushSet, x, y)
            Case 0
                myBuffer.Graphics.DrawString(liner, newFont, BrushSet, x, yy0)
        End Select
    End Sub
    ''在位置x,y处写字符ss，转th角，宽度width
    ''字体:times new roman
    Public Sub PlotStringR(ByVal Suprint As String, ByVal suTheda As Single, ByVal width As Integer, ByVal Rx As Single, ByVal Ry As Single)
        Dim newFont As Font
        Dim th, th1 As Single
        th = suTheda
        th1 = suTheda
        Select Case th1
            Case 0 To 90

            Case 270 To 360

            Case 90 To 180

        End Select
        ' Translating to (Rx,Ry), rotating and translating back turns the text about its own
        ' anchor point. The negative angle makes a positive suTheda turn counter-clockwise on
        ' screen, because the y axis points down.
        myBuffer.Graphics.TranslateTransform(Rx, Ry)
        myBuffer.Graphics.RotateTransform(-th)
        myBuffer.Graphics.TranslateTransform(-Rx, -Ry)
        newFont = New Font(fontFamily, width, FontStyle.Regular, GraphicsUnit.Pixel)
        myBuffer.Graphics.DrawString(Suprint, newFont, BrushSet, Rx, Ry)
        ' Applies the same steps with the opposite angle to undo the rotation, so later drawing on
        ' myBuffer is not left turned.
        myBuffer.Graphics.TranslateTransform(Rx, Ry)
        myBuffer.Graphics.RotateTransform(th)
        myBuffer.Graphics.TranslateTransform(-Rx, -Ry)
    End Sub
    ''求字符的大小（width and height）
    ''时间罗马Times New Roman
    Public Sub StringMeasuring12(ByVal sString As String, ByVal size As Integer)
        Dim newFont As Font = New Font(fontFamily, size, FontStyle.Regular, GraphicsUnit.Pixel)
        ' The result is returned only through the form field StringSize, so callers read
        ' StringSize right after this call.
        StringSize = myBuffer.Graphics.MeasureString(sString, newFont)
    End Sub

    Private Sub SuPicture_MouseDown(sender As Object, e As MouseEventArgs) Handles SuPicture.MouseDown
        ' The wheel goes to the focused control, so the picture takes the focus to zoom.
        SuPicture.Focus()
        ' Any Bode or xy chart still held from an earlier drag is dropped on every press, before
        ' the new target is chosen.
        PlotInf.FocusBode = False
        PlotInf.FocusBodeNo = -1
        PlotInf.xyTFocus = False
        xyTFocusNo = -1

        ' Reads the live cursor rather than e.Location. Dividing by zoomfactor maps screen pixels
        ' back to drawing units: with zoomfactor 2, pixel 301 gives CInt(150.5) = 150, because
        ' CInt rounds halves to even.
        PlotInf.Sp = SuPicture.PointToClient(Control.MousePosition)
        PlotInf.Sp.X = CInt(PlotInf.Sp.X / zoomfactor)
        PlotInf.Sp.Y = CInt(PlotInf.Sp.Y / zoomfactor)

        If e.Button = Windows.Forms.MouseButtons.Right Then
            Dim FocusDown, FocusUp, FocusLeft, FocusRight As Boolean
            Dim ix As Integer
            Dim x1(), y1() As String

            FocusDown = False
            FocusUp = False
            FocusLeft = False
            FocusRight = False
            ' The right button grabs the whole circuit only when node points lie on all four sides
            ' of the cursor, so the press is inside the points' overall extent. A single point
            ' never sets opposite flags, and no nodes leaves all four False.
            For i = 0 To PlotNodeNo
                If PlotNode(i).ConnNo >= 0 Then
                    x1 = Split(PlotNode(i).x, ",")
                    y1 = Split(PlotNode(i).y, ",")
                    For ix = 0 To PlotNode(i).ConnNo
                        ' x1 and y1 hold text, so each comparison relies on VB's implicit
                        ' conversion of the string to a number.
                        If PlotInf.Sp.X > x1(ix) Then FocusLeft = True
                        If PlotInf.Sp.X < x1(ix) Then FocusRight = True
                        If PlotInf.Sp.Y > y1(ix) Then FocusDown = True
                        If PlotInf.Sp.Y < y1(ix) Then FocusUp = True
                    Next
                End If
            Next
            If FocusUp And FocusDown And FocusLeft And FocusRight Then
                PlotInf.FocusCircuit = True
            Else
                ' A right press outside the circuit's extent instead tries to grab the text box.
                PlotFocusText()
            End If
        Else

            ' Only one target is grabbed, with node first, then line, then element. Each test is
            ' skipped once an earlier one has set its flag, so a press on a node that also lies on
            ' a line grabs the node.
            If Not PlotInf.FocusText And Not PlotInf.FocusLine And Not PlotInf.FocusEle Then PlotFocusNode()

            If Not PlotInf.FocusText And Not PlotInf.FocusNode And Not PlotInf.FocusEle Then PlotFocusLine()

            If Not PlotInf.FocusText And Not PlotInf.FocusNode And Not PlotInf.FocusLine Then PlotFocusEle()

        End If

    End Sub
    Private Sub SuPicture_MouseMove(sender As Object, e As MouseEventArgs) Handles SuPicture.MouseMove
        ' A circuit or text grab takes the whole move event, whatever button is held, until its
        ' flag is cleared elsewhere.
        If PlotInf.FocusCircuit Then
            PlotFocusCircuit()
            Exit Sub
        End If

        If PlotInf.FocusText Then
            PlotFocusText()
            Exit Sub
        End If
        PlotInf.Sp = SuPicture.PointToClient(Control.MousePosition)
        ' Scaled back by zoomfactor, as on the press, into the space the drawing uses.
        PlotInf.Sp.X = CInt(PlotInf.Sp.X / zoomfactor)
        PlotInf.Sp.Y = CInt(PlotInf.Sp.Y / zoomfactor)
        If e.Button = Windows.Forms.MouseButtons.Right Then
            ' Each xy chart is given the move in index order. With id False the first chart under
            ' the cursor is grabbed, and later moves drag it.
            If xyTNo > -1 Then
                For i = 0 To xyTNo
                    PlotXYTraceFocus(xyT(i), i, False)
                Next
            End If
        End If
        ' Bode charts are tried only when no xy chart is held, so an xy chart under the cursor
        ' wins over a Bode chart.
        If e.Button = Windows.Forms.MouseButtons.Right And PlotInf.xyTFocus = False Then
            If BodeNo > -1 Then
                For i = 0 To BodeNo
                    PlotBodeFocus(Bode(i), i, False)
                Next
            End If
        End If
        ' Node, line and element dragging respond only to the left button.
        If e.Button <> Windows.Forms.MouseButtons.Left Then Exit Sub

        If Not PlotInf.FocusText And Not PlotInf.FocusLine And Not PlotInf.FocusEle Then PlotFocusNode()

        If Not PlotInf.FocusText And Not PlotInf.FocusNode And Not PlotInf.FocusEle Then PlotFocusLine()

        If Not PlotInf.FocusText And Not PlotInf.FocusNode And Not PlotInf.FocusLine Then PlotFocusEle()

    End Sub
    ''' <summary>
    ''' With id False, the first call over a Bode chart records the grab offset ddx/ddy and marks
    ''' chart w as held, and later calls move it. With id True, a chart that is held is dropped on a
    ''' 10-unit grid. bd is ByRef, so the Bode(i) element itself changes.
    ''' </summary>
    Private Sub PlotBodeFocus(ByRef bd As BodeXY, ByVal w As Integer, ByVal id As Boolean)
        Dim mp As Point = SuPicture.PointToClient(Control.MousePosition)
        mp.X = CInt(mp.X / zoomfactor)
        mp.Y = CInt(mp.Y / zoomfactor)
        If id Then
            If PlotInf.FocusBodeNo = w And PlotInf.FocusBode Then
                ' The cursor is snapped before the offset is added: mp.X = 123 and ddx = -7 give
                ' Round(12.3) * 10 - 7 = 113. Math.Round rounds halves to even, so 125 snaps to
                ' 120.
                bd.x0 = Round(mp.X / 10) * 10 + bd.ddx
                bd.y0 = Round(mp.Y / 10) * 10 + bd.ddy
                PlotInf.FocusBode = False
                PlotInf.FocusBodeNo = -1
                AllPlot()
            End If
        Else
            ' While any Bode chart is held, only the one whose index matches moves. Within one
            ' loop the lowest-index hit is grabbed and nothing else moves in that event.
            If PlotInf.FocusBode Then
                If PlotInf.FocusBodeNo = w Then
                    bd.x0 = mp.X + bd.ddx
                    bd.y0 = mp.Y + bd.ddy
                    AllPlot()
                End If
            Else
                ' The hit box runs from x0 to x0+xl+25 across, and from yl+25 above y0 to yl+50
                ' below it.
                If mp.X > bd.x0 And mp.X < bd.x0 + bd.xl + 25 And mp.Y < bd.y0 + bd.yl + 50 And mp.Y > bd.y0 - bd.yl - 25 Then
                    If Not id Then
                        bd.ddx = CSng(bd.x0 - mp.X)
                        bd.ddy = CSng(bd.y0 - mp.Y)
                        PlotInf.FocusBode = True
                        PlotInf.FocusBodeNo = w
                        AllPlot()
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Works like PlotBodeFocus, but charts whose PlotYes is False are skipped and the held index
    ''' lives in xyTFocusNo.
    ''' </summary>
    Private Sub PlotXYTraceFocus(ByRef axis As xyAxisx, ByVal w As Integer, ByVal id As Boolean)
        Dim mp As Point
        If Not axis.PlotYes Then
        Else
            mp = SuPicture.PointToClient(Control.MousePosition)
            mp.X = CInt(mp.X / zoomfactor)
            mp.Y = CInt(mp.Y / zoomfactor)
            If id Then
                If xyTFocusNo = w And PlotInf.xyTFocus Then
                    ' Here the offset is added before snapping, so x0 itself lands on the grid:
                    ' mp.X = 123 and ddx = -7 give Round(11.6) * 10 = 120.
                    axis.x0 = Round((mp.X + axis.ddx) / 10) * 10
                    axis.y0 = Round((mp.Y + axis.ddy) / 10) * 10
                    PlotInf.xyTFocus = False
                    xyTFocusNo = -1
                    AllPlot()
                End If
            Else
                If PlotInf.xyTFocus Then
                    If xyTFocusNo = w Then
                        axis.x0 = mp.X + axis.ddx
                        axis.y0 = mp.Y + axis.ddy
                        AllPlot()
                    End If
                Else
                    ' The hit box lies above the chart origin, from y0 up to yl+25 above it, and
                    ' spans xl+25 to the right of x0.
                    If mp.X > axis.x0 And mp.X < axis.x0 + axis.xl + 25 And mp.Y < axis.y0 And mp.Y > axis.y0 - axis.yl - 25 Then
                        If Not id Then
                            axis.ddx = CSng(axis.x0 - mp.X)
                            axis.ddy = CSng(axis.y0 - mp.Y)
                            PlotInf.xyTFocus = True
                            xyTFocusNo = w
                            AllPlot()
                        End If
                    End If
                End If
            End If
        End If
    End Sub
    Private Sub PlotFocusCircuit()
        Dim dx, dy As Integer
        Dim mp As Point = SuPicture.PointToClient(Control.MousePosition)
        mp.X = CInt(mp.X / zoomfactor)
        mp.Y = CInt(mp.Y / zoomfactor)
        ' The shift is measured from the previous event's point, and Sp is moved to the current
        ' point. Each move therefore adds only its own step, so the drag never doubles back.
        dx = mp.X - PlotInf.Sp.X
        dy = mp.Y - PlotInf.Sp.Y
        PlotInf.Sp = mp
        Dim i As Integer
        Dim sx, sy As String
        Dim x1(), y1() As String
        Dim ix, j, ie As Integer
        If PlotNodeNo < 0 Then
        Else
            For i = 0 To PlotNodeNo
                If PlotNode(i).ConnNo >= 0 Then
                    x1 = Split(PlotNode(i).x, ",")
                    y1 = Split(PlotNode(i).y, ",")
                    For ix = 0 To PlotNode(i).ConnNo
                        ' Shifts only the first ConnNo+1 points, and entries past that are joined
                        ' back unchanged.
                        x1(ix) = CStr(CDbl(x1(ix)) + dx)
                        y1(ix) = CStr(CDbl(y1(ix)) + dy)
                    Next
                    ' The node's comma lists are rebuilt with Str, which puts a space before
                    ' non-negative numbers. That space is tolerated when the lists are split and
                    ' converted again.
                    sx = Str(x1(0))
                    sy = Str(y1(0))
                    If x1.Length > 1 Then
                        For j = 1 To x1.Length - 1
                            sx = sx + "," + Str(x1(j))
                            sy = sy + "," + Str(y1(j))
                        Next
                    End If
                    PlotNode(i).x = sx
                    PlotNode(i).y = sy
                End If
            Next
            ' Block-type elements, named "B" in any case, have free endpoints that are not node
            ' points. They are shifted too, so they stay attached to the moved circuit.
            For ie = 0 To PlotEleNo
                If ele(ie).Name.ToUpper() = "B" Then
                    ele(ie).Block1X = ele(ie).Block1X + dx
                    ele(ie).Block1Y = ele(ie).Block1Y + dy
                    ele(ie).Block2X = ele(ie).Block2X + dx
                    ele(ie).Block2Y = ele(ie).Block2Y + dy
                End If
            Next
            AllPlot()
        End If
    End Sub
    Private Sub PlotFocusLine()
        Dim moveC, fixC As Integer
        Dim x1, x2, y1, y2 As Double
        Dim dLine, d1, d2, dLen As Double
        ' A segment is grabbed only if the Dpoint2Line result is under 5 units. dMin then shrinks
        ' to each accepted value, so the nearest qualifying segment wins.
        Dim dMin As Double = 5
        Sp = PlotInf.Sp
        Dim px1, px2, py1, py2 As Double
        Dim i As Integer
        Dim c1(), c2(), xs(), ys() As String
        Dim ix As Integer
        If PlotInf.FocusLine Then
        Else
            For i = 0 To PlotNodeNo
                ' A node with ConnNo segments joins the point pairs indexed by entry ix of selfC1
                ' and of selfC2. Nodes with fewer than one segment are skipped.
                If PlotNode(i).ConnNo > 0 Then
                    xs = Split(PlotNode(i).x, ",")
                    ys = Split(PlotNode(i).y, ",")
                    c1 = Split(PlotNode(i).selfC1, ",")
                    c2 = Split(PlotNode(i).selfC2, ",")
                    For ix = 0 To PlotNode(i).ConnNo - 1
                        px1 = CDbl(xs(CInt(Val(c1(ix)))))
                        py1 = CDbl(ys(CInt(Val(c1(ix)))))
                        px2 = CDbl(xs(CInt(Val(c2(ix)))))
                        py2 = CDbl(ys(CInt(Val(c2(ix)))))
                        dLine = CDbl(SuFunction.Dpoint2Line(px1, py1, px2, py2, Sp.X, Sp.Y))
                        If dLine < dMin Then
                            d1 = CDbl(SuFunction.D2Point(px1, py1, Sp.X, Sp.Y))
                            d2 = CDbl(SuFunction.D2Point(px2, py2, Sp.X, Sp.Y))
                            dLen = CDbl(SuFunction.D2Point(px1, py1, px2, py2))
                            ' Rejects cursors lying past either end: a distance to an endpoint
                            ' longer than the segment itself means the point is off beyond the
                            ' other end.
                            If d1 > dLen Then Continue For
                            If d2 > dLen Then Continue For
                            PlotInf.FocusLine = True
                            dMin = dLine
                            PlotInf.Node = i
                            PlotInf.NodeiNo = ix
                            x1 = px1
                            y1 = py1
                            x2 = px2
                            y2 = py2
                            moveC = CInt(c1(ix))
                            fixC = CInt(c2(ix))
                        End If
                    Next
                End If
            Next
            If Not PlotInf.FocusLine Then Exit Sub
            d1 = CDbl(SuFunction.D2Point(x1, y1, Sp.X, Sp.Y))
            d2 = CDbl(SuFunction.D2Point(x2, y2, Sp.X, Sp.Y))
            ' The endpoint farther from the cursor stays fixed and the nearer one follows the
            ' drag. If D2Point gives 20 to the first end and 80 to the second, the second end
            ' becomes fixX/fixY and the first index is stored as MoveselfC.
            If d1 < d2 Then
                PlotInf.fixX = x2
                PlotInf.fixY = y2
                PlotInf.fixselfC = fixC
                PlotInf.MoveselfC = moveC
            Else
                PlotInf.fixX = x1
                PlotInf.fixY = y1
                PlotInf.fixselfC = moveC
                PlotInf.MoveselfC = fixC
            End If
        End If
        ' Once a line is held, later calls skip the search and only update the moving point, which
        ' is read by the redraw.
        PlotInf.MoveX = Sp.X
        PlotInf.MoveY = Sp.Y
        AllPlot()
    End Sub
    Private Sub PlotFocusText()
        ' The text box's hit width is reset to 350 on every call; its height comes from textYdy.
        PlotInf.textXdx = 350
        Dim mp As Point = SuPicture.PointToClient(Control.MousePosition)
        mp.X = CInt(mp.X / zoomfactor)
        mp.Y = CInt(mp.Y / zoomfactor)
        Sp = PlotInf.Sp
        If PlotInf.FocusText Then
        Else
            ' The hit test uses the press point, and m and ab store where inside the box it was
            ' grabbed.
            If Sp.X > PlotInf.textX And Sp.X < PlotInf.textX + PlotInf.textXdx And Sp.Y > PlotInf.textY And Sp.Y < PlotInf.textY + PlotInf.textYdy Then
                PlotInf.FocusText = True
                m = Sp.X - PlotInf.textX
                ab = Sp.Y - PlotInf.textY
            End If
        End If
        ' The box is placed at the current cursor less the grab offset. On the grabbing press this
        ' leaves it where it was, and later moves then drag it.
        If PlotInf.FocusText Then
            PlotInf.textX = mp.X - m
            PlotInf.textY = mp.Y - ab
            AllPlot()
        End If
    End Sub
    Private Sub PlotFocusEle()
        Dim d1 As Double
        Dim dMin As Double = PlotInf.circleR
        Sp = PlotInf.Sp
        Dim i As Integer
        If Not PlotInf.FocusEle Then
            ' Elements are checked in index order, with end 1 before end 2. The first end within
            ' circleR is grabbed and the search stops, so the nearest end is not always the one
            ' chosen.
            For i = 0 To PlotEleNo
                If ele(i).Name.ToUpper() = "B" Then
                    d1 = Sqrt((Sp.X - ele(i).Block1X) ^ 2 + (Sp.Y - ele(i).Block1Y) ^ 2)
                    If d1 <= dMin Then
                        PlotInf.FocusEle = True
                        dMin = d1
                        PlotInf.EleNo = i
                        PlotInf.EleInnerP = 1
                        AllPlot()
                        Exit Sub
                    End If
                    d1 = Sqrt((Sp.X - ele(i).Block2X) ^ 2 + (Sp.Y - ele(i).Block2Y) ^ 2)
                    If d1 <= dMin Then
                        PlotInf.FocusEle = True
                        dMin = d1
                        PlotInf.EleNo = i
                        PlotInf.EleInnerP = 2
                        AllPlot()
                        Exit Sub
                    End If
                End If
            Next
        Else
            ' The grabbed end jumps to the cursor without a grab offset, using the Sp stored by
            ' the move handler.
            If PlotInf.FocusEle Then
                If PlotInf.EleInnerP = 1 Then
                    ele(PlotInf.EleNo).Block1X = Sp.X
                    ele(PlotInf.EleNo).Block1Y = Sp.Y
                End If
                If PlotInf.EleInnerP = 2 Then
                    ele(PlotInf.EleNo).Block2X = Sp.X
                    ele(PlotInf.EleNo).Block2Y = Sp.Y
                End If
                AllPlot()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Unlike PlotFocusEle, the search does not stop at the first hit. dMin shrinks with each
    ''' closer point, so the nearest point within circleR is held at the end, with AllPlot run on
    ''' each improvement.
    ''' </summary>
    Private Sub PlotFocusNode()
        Dim d1 As Double
        Dim dMin As Double = PlotInf.circleR
        Sp = PlotInf.Sp
        Dim i As Integer
        Dim x1(), y1() As String
        Dim ix As Integer
        Dim sx, sy As String
        Dim nx(), ny() As String
        Dim j As Integer
        If Not PlotInf.FocusNode Then
            For i = 0 To PlotNodeNo
                x1 = Split(PlotNode(i).x, ",")
                y1 = Split(PlotNode(i).y, ",")
                ' A node with ConnNo -1 runs this loop zero times, so it can never be hit.
                For ix = 0 To PlotNode(i).ConnNo
                    ' Sp and the stored node coordinates are both unzoomed, as the drawing's
                    ' zoom transform expects.
                    d1 = Sqrt((Sp.X - CDbl(x1(ix))) ^ 2 + (Sp.Y - CDbl(y1(ix))) ^ 2)
                    If d1 <= dMin Then
                        PlotInf.FocusNode = True
                        dMin = d1
                        PlotInf.Node = i
                        PlotInf.NodeiNo = ix
                        AllPlot()
                    End If
                Next
            Next
        Else
            If PlotInf.FocusNode Then
                nx = Split(PlotNode(PlotInf.Node).x, ",")
                ny = Split(PlotNode(PlotInf.Node).y, ",")
                ' Only the held point is replaced, and the whole list is rejoined with Str as in
                ' PlotFocusCircuit.
                nx(PlotInf.NodeiNo) = CStr(Sp.X)
                ny(PlotInf.NodeiNo) = CStr(Sp.Y)
                sx = Str(nx(0))
                sy = Str(ny(0))
                If nx.Length > 1 Then
                    For j = 1 To nx.Length - 1
                        sx = sx + "," + Str(nx(j))
                        sy = sy + "," + Str(ny(j))
                    Next
                End If
                PlotNode(PlotInf.Node).x = sx
                PlotNode(PlotInf.Node).y = sy
                AllPlot()
            End If
        End If
    End Sub
End Class
