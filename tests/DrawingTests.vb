Imports System.Drawing
Imports System.Reflection
Imports MathNetNumeric

''' <summary>The drawn circuit, dragging it with the mouse and the circuit box's buttons (jobs 20-22).</summary>
<Collection("window")>
Public Class DrawingTests
    ''' <summary>What the drawing buffer holds, as the window shows it.</summary>
    Private Function Drawn() As Bitmap
        ' The private myBuffer field is read by reflection. It is rendered into a bitmap sized
        ' like SuPicture, so pixel positions match the picture coordinates held in suComp and ele.
        Dim buffer = CType(GetType(Form1).GetField("myBuffer", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(UI.Window), BufferedGraphics)
        Dim picture As New Bitmap(UI.Window.SuPicture.Width, UI.Window.SuPicture.Height)
        buffer.Render(Graphics.FromImage(picture))
        Return picture
    End Function

    ''' <summary>
    ''' Counts reddish pixels (R &gt; 180, G and B &lt; 110) in the (2·radius+1)² square around (x,
    ''' y). GetPixel throws outside the bitmap, so every caller keeps the square inside it.
    ''' </summary>
    Private Function Red(ByVal picture As Bitmap, ByVal x As Single, ByVal y As Single, ByVal radius As Integer) As Integer
        Dim count As Integer = 0
        For px = CInt(x) - radius To CInt(x) + radius
            For py = CInt(y) - radius To CInt(y) + radius
                Dim c = picture.GetPixel(px, py)
                If c.R > 180 And c.G < 110 And c.B < 110 Then count += 1
            Next
        Next
        Return count
    End Function

    ''' <summary>Red pixels of the picture as the screen shows it, once pending repaints are done.</summary>
    Private Function RedOnScreen() As Integer
        ' Pumps the message loop for 500 ms so pending paints reach the screen before it is
        ' captured.
        Dim until = Now.AddMilliseconds(500)
        While Now < until
            Application.DoEvents()
        End While
        Dim w = UI.Window()
        ' The shot covers the client area from the picture's top down. CopyFromScreen reads real
        ' screen pixels, so the window must not be covered while this runs.
        Dim shot As New Bitmap(w.ClientSize.Width, w.ClientSize.Height - w.SuPicture.Top)
        Graphics.FromImage(shot).CopyFromScreen(w.SuPicture.PointToScreen(Point.Empty), Point.Empty, shot.Size)
        ' A radius of half the shorter side minus 1 keeps the square inside the shot. For a
        ' 400×300 shot, the centre is (200,150), the radius is 149, and the square spans 51..349
        ' by 1..299.
        Return Red(shot, shot.Width \ 2, shot.Height \ 2, Math.Min(shot.Width, shot.Height) \ 2 - 1)
    End Function

    Private Function Node(ByVal i As Integer) As Point
        ' Only the first comma-separated field of each coordinate string is used, and Val reads
        ' its leading number.
        Return New Point(CInt(Val(Split(PlotDeclare.PlotNode(i).x, ",")(0))), CInt(Val(Split(PlotDeclare.PlotNode(i).y, ",")(0))))
    End Function

    <Fact>
    Public Sub EveryKindIsDrawnWithItsLeadsToItsNodes()
        ' Six netlists together cover every element kind that is drawn, including sources,
        ' switches, the op amp and both transistors.
        Dim circuits = {({"dcV 1,0 10", "R 1,2 2k", "L 2,3 1m", "C 3,0 1u", "dcI 0,2 1m", "Vcvs 4,0 2,2,0", "R 4,0 1k", "Cccs 0,5 2,R,1,2,2k", "R 5,0 1k"}),
                        ({"acV 1,0 10cos(1000t)", "R 1,2 10", "Z 2,0 3+j4", "acI 0,2 1cos(1000t)"}),
                        ({"pV 1,0 10,0", "Z 1,2 4", "pI 0,2 1,0", "Z 2,0 j4"}),
                        ({"sV 1,0 10u(t)", "R 1,2 1k", "C 2,0 1m", "SOpen 2,3 2", "R 3,0 1k", "SPDT 3,5,4 1", "R 4,0 1k", "R 5,0 1k"}),
                        ({"dcV 1,0 1", "R 1,2 1k", "R 2,3 10k", "OpAmp 0,2,3 741"}),
                        ({"dcV 1,0 12", "R 1,2 2k", "dcV 3,0 2", "R 3,4 10k", "npn 2,4,5 0.7,100", "R 5,0 1k", "pnp 6,4,2 0.7,100", "R 6,0 1k"})}
        For Each netlist In circuits
            UI.Simulate(netlist)
            Dim picture = Drawn()
            ' NoElement is the last index, so the loop includes it. The symbol must have more than
            ' 20 red pixels in the 41×41 square at its centre. Each lead must have a red pixel
            ' within 2 pixels of the midpoint between its end C1/C2 and its node.
            For i = 0 To SuDeclare.NoElement
                Dim c = PlotDeclare.suComp(i)
                Assert.True(Red(picture, c.Cx, c.Cy, 20) > 20, SuDeclare.ele(i).Name & " has no symbol")
                Dim e = SuDeclare.ele(i)
                Assert.True(Red(picture, (c.C1x + e.Nx1) / 2, (c.C1y + e.Ny1) / 2, 2) > 0, e.Name & " has no lead to its first node")
                Assert.True(Red(picture, (c.C2x + e.Nx2) / 2, (c.C2y + e.Ny2) / 2, 2) > 0, e.Name & " has no lead to its second node")
            Next
        Next
    End Sub

    <Fact>
    Public Sub ANodeDraggedWithTheMouseSnapsToTheGrid()
        UI.Simulate("dcV 1,0 10", "R 1,2 1k", "R 2,0 1k")
        Dim p = Node(0)
        ' Node 0 is dragged by (23,17) and is expected to snap to the nearest multiple of 10. For
        ' example, (100,200) becomes (123,217), which snaps to (120,220).
        UI.Mouse("MouseDown", p.X, p.Y)
        UI.Mouse("MouseMove", p.X + 23, p.Y + 17)
        UI.Mouse("MouseUp", p.X + 23, p.Y + 17)
        Assert.Equal(New Point(CInt(Math.Round((p.X + 23) / 10, MidpointRounding.AwayFromZero) * 10), CInt(Math.Round((p.Y + 17) / 10, MidpointRounding.AwayFromZero) * 10)), Node(0))
    End Sub

    <Fact>
    Public Sub ZoomedDragMovesTheNodeUnderThePointer()
        UI.Simulate("dcV 1,0 10", "R 1,2 1k", "R 2,0 1k")
        ' The pointer positions are scaled by 1.2, the zoom these four notches are expected to
        ' give. The node must therefore land at its unscaled position plus (30,20).
        For i = 1 To 4
            UI.Mouse("MouseWheel", 10, 10, MouseButtons.None, 120)
        Next
        Try
            Dim p = Node(0)
            UI.Mouse("MouseDown", CInt(p.X * 1.2), CInt(p.Y * 1.2))
            UI.Mouse("MouseMove", CInt((p.X + 30) * 1.2), CInt((p.Y + 20) * 1.2))
            UI.Mouse("MouseUp", CInt((p.X + 30) * 1.2), CInt((p.Y + 20) * 1.2))
            Assert.Equal(New Point(p.X + 30, p.Y + 20), Node(0))
        Finally
            ' Zooming back out keeps the shared window unzoomed for later tests in the collection.
            For i = 1 To 4
                UI.Mouse("MouseWheel", 10, 10, MouseButtons.None, -120)
            Next
        End Try
    End Sub

    <Fact>
    Public Sub TheWholeCircuitDragsWithTheRightButton()
        UI.Simulate("dcV 1,0 10", "R 1,2 1k", "R 2,0 1k")
        ' PlotNodeNo is the last node index. Pressing at the mean of the node positions puts the
        ' right button inside the drawing, and every node must then move by the same (40,30).
        Dim nodes = Enumerable.Range(0, PlotDeclare.PlotNodeNo + 1).Select(Function(i) Node(i)).ToArray
        Dim inside As New Point(CInt(nodes.Average(Function(n) n.X)), CInt(nodes.Average(Function(n) n.Y)))
        UI.Mouse("MouseDown", inside.X, inside.Y, MouseButtons.Right)
        UI.Mouse("MouseMove", inside.X + 40, inside.Y + 30, MouseButtons.Right)
        UI.Mouse("MouseUp", inside.X + 40, inside.Y + 30, MouseButtons.Right)
        Assert.Equal(nodes.Select(Function(n) New Point(n.X + 40, n.Y + 30)), Enumerable.Range(0, PlotDeclare.PlotNodeNo + 1).Select(Function(i) Node(i)))
    End Sub

    <Fact>
    Public Sub ButtonsCycleTheModesAndCollapseAndExpandTheBox()
        Dim w = UI.Window()
        Dim mark = PlotDeclare.PlotInf.NodeMark
        ' NodeMark cycles modulo 3, so three clicks bring it back to the start. For example,
        ' starting at 2 it goes 0, 1, 2.
        For Each expected In {(mark + 1) Mod 3, (mark + 2) Mod 3, mark}
            w.PlotMode.PerformClick()
            Assert.Equal(expected, PlotDeclare.PlotInf.NodeMark)
        Next
        Dim text = PlotDeclare.PlotInf.ResultText
        w.ModeText.PerformClick()
        ' ResultText toggles between 0 and 1. The second click puts it back for later tests.
        Assert.Equal(1 - text, PlotDeclare.PlotInf.ResultText)
        w.ModeText.PerformClick()
        w.ButClosed.PerformClick()
        ' The box collapses to 54 pixels and expands to 296.
        Assert.Equal(54, w.GBCircuit.Height)
        w.ButExpand.PerformClick()
        Assert.Equal(296, w.GBCircuit.Height)
    End Sub

    <Fact>
    Public Sub TheCircuitBoxDragsWithTheRightButtonAndWidensWithTheLeft()
        Dim box = UI.Window.GBCircuit
        ' Positions are relative to the box. A right drag of (30,50) from its home at (0, menu
        ' height) must move it by the same amount.
        UI.Mouse("MouseDown", 100, 10, MouseButtons.Right, 0, box)
        UI.Mouse("MouseMove", 130, 60, MouseButtons.Right, 0, box)
        Assert.Equal(New Point(30, UI.Window.MenuCircuit.Height + 50), box.Location)
        ' A left drag of 60 pixels is expected to widen the 300-pixel box to 360.
        UI.Mouse("MouseDown", 100, 10, MouseButtons.Left, 0, box)
        UI.Mouse("MouseMove", 160, 10, MouseButtons.Left, 0, box)
        Assert.Equal(360, box.Width)
        ' Restores the home position and width the two assertions above start from.
        box.Location = New Point(0, UI.Window.MenuCircuit.Height)
        box.Width = 300
    End Sub

    <Fact>
    Public Sub RepaintsLeaveTheCircuitDrawn()
        Dim w = UI.Window()
        UI.Simulate("dcV 1,0 10", "R 1,2 1k", "R 2,0 1k")
        ' More than 100 red pixels must stay visible after each move, resize, maximise and the
        ' dialog shown by the Open menu item.
        Assert.True(RedOnScreen() > 100)
        w.Left += 20
        Assert.True(RedOnScreen() > 100, "moved")
        w.Left -= 20
        w.Width += 40
        Assert.True(RedOnScreen() > 100, "resized")
        w.Width -= 40
        w.WindowState = FormWindowState.Maximized
        Assert.True(RedOnScreen() > 100, "maximized")
        w.WindowState = FormWindowState.Normal
        w.OpenFileToolStripMenuItem1.PerformClick()
        Assert.True(RedOnScreen() > 100, "a dialog cancelled")
    End Sub

    <Fact>
    Public Sub AnotherWindowClosingLeavesTheBoxWhereTheUserPutIt()
        Dim w = UI.Window()
        Dim box = w.GBCircuit
        ' Puts the box away from its home, then makes another form active and closes it. The box
        ' must still be where it was put.
        box.Location = New Point(30, w.MenuCircuit.Height + 50)
        Try
            Dim other As New Form
            other.Show()
            ' WaitFor holds the test until activation has actually changed, so the check sees the
            ' state after the focus round trip.
            UI.WaitFor(Function() Form.ActiveForm Is other)
            other.Close()
            UI.WaitFor(Function() Form.ActiveForm Is w)
            Assert.Equal(New Point(30, w.MenuCircuit.Height + 50), box.Location)
        Finally
            ' Puts the box back home for the other tests.
            box.Location = New Point(0, w.MenuCircuit.Height)
        End Try
    End Sub

    <Fact>
    Public Sub AClickOnThePictureLetsTheWheelZoom()
        Dim w = UI.Window()
        UI.Simulate("dcV 1,0 10", "R 1,2 1k", "R 2,0 1k")
        UI.Mouse("MouseDown", 5, 5)
        UI.Mouse("MouseUp", 5, 5)
        ' Under Mono the wheel goes to the focused control.
        UI.WaitFor(Function() w.ActiveControl Is w.SuPicture)
        Dim width = w.SuPicture.Width
        ' One notch in widens the picture, and one notch out must restore the exact width.
        UI.Mouse("MouseWheel", 10, 10, MouseButtons.None, 120)
        Assert.True(w.SuPicture.Width > width)
        UI.Mouse("MouseWheel", 10, 10, MouseButtons.None, -120)
        Assert.Equal(width, w.SuPicture.Width)
    End Sub

    <Fact>
    Public Sub MovingOrResizingTheWindowLaysThePictureOutAgain()
        Dim w = UI.Window()
        Dim buffer = GetType(Form1).GetField("myBuffer", BindingFlags.NonPublic Or BindingFlags.Instance)
        ' Moving the window must replace the buffer object, so NotSame compares references.
        Dim before = buffer.GetValue(w)
        w.Left += 20
        Assert.NotSame(before, buffer.GetValue(w))
        w.Width += 40
        Try
            ' After widening, the picture is expected to be twice the window's width, and the
            ' rendered buffer must match it.
            Assert.Equal(w.Width * 2, w.SuPicture.Width)
            Assert.Equal(w.SuPicture.Width, Drawn().Width)
        Finally
            w.Width -= 40
            w.Left -= 20
        End Try
    End Sub
End Class
