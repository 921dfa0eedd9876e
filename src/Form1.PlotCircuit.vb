' Lays out and draws a circuit diagram into a shared buffer shown on a picture box. PlotAllElement
' walks the element table and looks up each element's terminal coordinates in the PlotNode table
' through PlotEleGetNodePosition. From those it derives a center and rotation, copies display
' fields into the matching suComp entry and calls a type-specific drawing routine. PlotAllNode
' draws the wires and node markers stored in PlotNode, highlighting what PlotInf marks as focused
' or dragged. MeUpdate and the Paint handler copy the buffer to the screen, and AllPlotSetUp sizes
' the picture box and sets AllScale.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports MathNet.Numerics.LinearAlgebra.Double
Imports MathNet.Numerics.LinearAlgebra.Generic
Imports MathNet.Numerics.Differentiation
Imports MathNet.Numerics.Integration
Imports MathNet.Numerics
Imports MathNet.Numerics.LinearAlgebra.Complex
Imports MathNet.Numerics.IntegralTransforms
Imports MathNet.Numerics.Trig
Imports MathNet.Numerics.Statistics
Imports MathNet.Numerics.Optimization


Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs over indices 0 through NoElement inclusive and skips entries named NODE in any case.
    ''' The first Select compares the upper-cased name and sets only geometry; the second compares
    ''' the name as stored and picks the drawing routine. Rotation is Math.Atan2 in radians divided
    ''' by deg2pi, with y differences negated because screen y grows downward.
    ''' </summary>
    Public Sub PlotAllElement()
        ' Scratch pair holding the midpoint of two terminals, reused by the SPDT, op-amp and
        ' transistor cases.
        Dim dcVccsSnumL1 As Double, dcVccsSnumL2 As Double
        For i = 0 To NoElement    '先画所有器件,最后画节点
            If ele(i).Name.ToUpper() = "NODE" Then
            Else
                ' A terminal whose index field is negative leaves its Nx/Ny pair at whatever value
                ' it already held.
                PlotEleGetNodePosition(ele(i).L1, ele(i).L1iNo, ele(i).Nx1, ele(i).Ny1)
                PlotEleGetNodePosition(ele(i).L2, ele(i).L2iNo, ele(i).Nx2, ele(i).Ny2)
                PlotEleGetNodePosition(ele(i).L3, ele(i).L3iNo, ele(i).Nx3, ele(i).Ny3)
                Select Case ele(i).Name.ToUpper()
                    Case "SPDT"
                        dcVccsSnumL1 = (ele(i).Nx1 + ele(i).Nx2) / 2
                        dcVccsSnumL2 = (ele(i).Ny1 + ele(i).Ny2) / 2
                        ' The body sits halfway between the midpoint of terminals 1 and 2 and
                        ' terminal 3, and points from that midpoint toward terminal 3. Example:
                        ' terminals at (0,0), (0,20) and (40,10) give midpoint (0,10), center
                        ' (20,10) and Atan2(0,40)=0, so rotation 0.
                        suComp(i).Cx = (dcVccsSnumL1 + ele(i).Nx3) / 2
                        suComp(i).Cy = (dcVccsSnumL2 + ele(i).Ny3) / 2
                        suComp(i).Rotation = Math.Atan2(dcVccsSnumL2 - ele(i).Ny3, ele(i).Nx3 - dcVccsSnumL1) / deg2pi
                    Case "OpAmp", "OPAMP"
                        dcVccsSnumL1 = (ele(i).Nx1 + ele(i).Nx2) / 2
                        dcVccsSnumL2 = (ele(i).Ny1 + ele(i).Ny2) / 2
                        suComp(i).Cx = (dcVccsSnumL1 + ele(i).Nx3) / 2
                        suComp(i).Cy = (dcVccsSnumL2 + ele(i).Ny3) / 2
                        suComp(i).Rotation = Math.Atan2(dcVccsSnumL2 - ele(i).Ny3, ele(i).Nx3 - dcVccsSnumL1) / deg2pi
                    Case "npn", "pnp", "NPN", "PNP"
                        ' Transistors pair terminals 1 and 3 and use terminal 2 as the apex; the
                        ' added 180 turns the symbol opposite to the SPDT and op-amp convention.
                        dcVccsSnumL1 = (ele(i).Nx1 + ele(i).Nx3) / 2
                        dcVccsSnumL2 = (ele(i).Ny1 + ele(i).Ny3) / 2
                        suComp(i).Cx = (dcVccsSnumL1 + ele(i).Nx2) / 2
                        suComp(i).Cy = (dcVccsSnumL2 + ele(i).Ny2) / 2
                        suComp(i).Rotation = Math.Atan2(dcVccsSnumL2 - ele(i).Ny2, ele(i).Nx2 - dcVccsSnumL1) / deg2pi + 180
                    Case Else
                        ' Two-terminal parts are centered between terminals 1 and 2, with the
                        ' angle taken from terminal 2 toward terminal 1. Example: terminal 1 at
                        ' (0,0) and terminal 2 at (20,0) give center (10,0) and Atan2(0,-20)=π
                        ' before scaling.
                        suComp(i).Cx = (ele(i).Nx1 + ele(i).Nx2) / 2
                        suComp(i).Cy = (ele(i).Ny1 + ele(i).Ny2) / 2
                        suComp(i).Rotation = Math.Atan2(ele(i).Ny2 - ele(i).Ny1, ele(i).Nx1 - ele(i).Nx2) / deg2pi
                End Select
                ' Defaults for every drawn element; Text starts as the value and several cases
                ' below replace or extend it.
                suComp(i).Information = 2
                suComp(i).ColorSymbol = Color.Red
                suComp(i).ColorLabel = Color.Blue
                suComp(i).Text = ele(i).Value
                suComp(i).Value = ele(i).Value
                suComp(i).ValueText = ele(i).ValueText
                suComp(i).ValueInI = ele(i).ValueInI
                suComp(i).Name = ele(i).NameBack
                ' The PlotComp routines take no element argument, so the current index is stored
                ' here before each call.
                suNo.PlotCompNo = i
                Select Case ele(i).Name        '先画器件，最后画节点
                    Case "None"
                    Case "pnp"
                        suComp(i).SymbolSwitch = ele(i).SymbolSwitch
                        PlotCompPNP()
                    Case "npn"
                        suComp(i).SymbolSwitch = ele(i).SymbolSwitch
                        PlotCompNPN()
                    Case "OpAmp"
                        suComp(i).SymbolSwitch = ele(i).SymbolSwitch
                        PlotCompOpAmp741()
                    Case "R"
                        PlotCompR()
                    Case "L", "LI"
                        PlotCompL()
                    Case "C", "CI"
                        PlotCompC()
                    Case "Z"
                        suComp(i).SubType = 0
                        PlotCompRectangle("Z")
                    Case "S"
                        PlotCompRectangle("S")
                    Case "b", "B", "Block", "BLOCK"
                        PlotCompBLOCK(suComp(i).ValueText)
                    Case "SOpen"
                        ' All three switch kinds share TypeNo 86 and differ in SubType and in the
                        ' label built from ValueText.
                        suComp(i).SubType = 7
                        suComp(i).LabelType = "Open At " & ele(i).ValueText & " sec"
                        suComp(i).TypeNo = 86
                        PlotCompSwitch()
                    Case "SClose"
                        suComp(i).SubType = 0
                        suComp(i).TypeNo = 86
                        suComp(i).LabelType = "Close At " & ele(i).ValueText & " sec"
                        PlotCompSwitch()
                    Case "SPDT"
                        suComp(i).SymbolSwitch = ele(i).SymbolSwitch
                        suComp(i).SubType = 1
                        suComp(i).TypeNo = 86
                        suComp(i).LabelType = "Flip At " & ele(i).ValueText & " sec"
                        PlotCompSwitch()
                    Case "dcI"
                        PlotCompCurrent()
                    Case "dcV"
                        PlotCompDC()
                    Case "acV"
                        suComp(i).Text = ele(i).acSin
                        PlotCompAc("V")
                    Case "acI"
                        suComp(i).Text = ele(i).acSin
                        PlotCompAc("I")
                    Case "pV"
                        suComp(i).Text = Rec2Polar(ele(i).ValueComplex32)
                        PlotCompAc("V")
                    Case "pI"
                        suComp(i).Text = Rec2Polar(ele(i).ValueComplex32)
                        PlotCompAc("I")
                    Case "sV"
                        suComp(i).Text = ele(i).ValueS
                        PlotCompAc("V")
                    Case "sI"
                        suComp(i).Text = ele(i).ValueS
                        PlotCompAc("I")
                    Case "dcVcvs"
                        ' The dc dependent sources append the controlling labels to the value
                        ' already in Text. Example: value 2 with labels a and b gives "2v (a→b)".
                        ' The current-controlled ones also add their Rtext after a comma.
                        suComp(i).Text = suComp(i).Text & "v (" & ele(i).dcVcvsLabel1 & "→" & ele(i).dcVcvsLabel2 & ")"
                        PlotCompRhombus("V")
                    Case "dcVccs"
                        suComp(i).Text = suComp(i).Text & "v (" & ele(i).dcVccsLabel1 & "→" & ele(i).dcVccsLabel2 & ")"
                        PlotCompRhombus("I")
                    Case "dcCcvs"
                        suComp(i).Text = suComp(i).Text & "i (" & ele(i).dcCcvsLabel1 & "→" & ele(i).dcCcvsLabel2 & ", " & ele(i).dcCcvsRtext & ")"
                        PlotCompRhombus("V")
                    Case "dcCccs"
                        suComp(i).Text = suComp(i).Text & "i (" & ele(i).dcCccsLabel1 & "→" & ele(i).dcCccsLabel2 & ", " & ele(i).dcCccsRtext & ")"
                        PlotCompRhombus("I")
                    Case "Vcvs"
                        ' These dependent sources rebuild Text from ValueText instead of
                        ' appending. The current-controlled ones also include depName and
                        ' depValueString.
                        suComp(i).Text = suComp(i).ValueText & "v (" & ele(i).VcvsLabel1 & "→" & ele(i).VcvsLabel2 & ")"
                        PlotCompRhombus("V")
                    Case "Vccs"
                        suComp(i).Text = suComp(i).ValueText & "v (" & ele(i).VccsLabel1 & "→" & ele(i).VccsLabel2 & ")"
                        PlotCompRhombus("I")
                    Case "Ccvs"
                        suComp(i).Text = suComp(i).ValueText & "i (" & ele(i).CcvsLabel1 & "→" & ele(i).CcvsLabel2 & ", " & ele(i).depName & " : " & ele(i).depValueString & ")"
                        PlotCompRhombus("V")
                    Case "Cccs"
                        suComp(i).Text = suComp(i).ValueText & "i (" & ele(i).CccsLabel1 & "→" & ele(i).CccsLabel2 & ", " & ele(i).depName & " : " & ele(i).depValueString & ")"
                        PlotCompRhombus("I")
                End Select
            End If
        Next i
    End Sub
    ''' <summary>
    ''' Checks every PlotNode whose Label equals L and takes the LiNo-th point of its
    ''' comma-separated x and y lists. An index past the end is clamped to the last point, and when
    ''' several nodes share the label the last one wins. A negative LiNo returns without touching xx
    ''' and yy. Example: x "10,50", y "20,20" and LiNo 3 clamp to index 1, giving (50,20).
    ''' </summary>
    Sub PlotEleGetNodePosition(ByVal L As Integer, ByVal LiNo As Integer, ByRef xx As Integer, ByRef yy As Integer)
        Dim ax() As String, ay() As String
        If LiNo < 0 Then Exit Sub
        For n = 0 To PlotNodeNo    '得到器件节点位置，以新的
            If PlotNode(n).Label = L Then
                ax = Split(PlotNode(n).x, ",")
                ay = Split(PlotNode(n).y, ",")
                If LiNo > ax.Length - 1 Then LiNo = ax.Length - 1
                xx = ax(LiNo)    '不用LINE和MOVE 因point有可能为实数，Nx1不用转换
                yy = ay(LiNo)
            End If
        Next n
    End Sub
    ''' <summary>
    ''' Draws wires in one pass and node circles and labels in a second, so markers sit on top of
    ''' wire ends. NodeMark 0 uses each node's own wire width, 1 draws thin wires, and 2 or more
    ''' draws wires only.
    ''' </summary>
    Sub PlotAllNode()
        Dim x1 As Integer, y1 As Integer, x2 As Integer, y2 As Integer
        Dim ax1() As String, ay1() As String, ax2() As String, ay2() As String
        For n1 = 0 To PlotNodeNo    '先画所有连接线,并加粗
            If PlotNode(n1).ConnNo <= 0 Then Continue For
            ax1 = Split(PlotNode(n1).x, ",")    'x1,y1是起点(除非自连时),
            ay1 = Split(PlotNode(n1).y, ",")
            ' Wire c joins the point indexed by entry c of selfC1 to the point indexed by entry c
            ' of selfC2. Example: x "10,50,50", y "20,20,60", selfC1 "0,1" and selfC2 "1,2" draw
            ' (10,20)-(50,20) and then (50,20)-(50,60).
            ax2 = Split(PlotNode(n1).selfC1, ",")    'x2,y2是终点，新终点也是以连接线形式存于selfC1和selfC2中
            ay2 = Split(PlotNode(n1).selfC2, ",")    '若是直连线，selfC=-1
            For c = 0 To PlotNode(n1).ConnNo - 1
                ' The wire being dragged runs from the fixed anchor to the MoveX/MoveY position
                ' instead of between its stored points.
                If PlotInf.FocusLine = True And PlotInf.Node = n1 And PlotInf.NodeiNo = c Then
                    x1 = PlotInf.fixX
                    y1 = PlotInf.fixY
                    x2 = PlotInf.MoveX
                    y2 = PlotInf.MoveY
                Else
                    x1 = ax1(Val(ax2(c)))
                    y1 = ay1(Val(ax2(c)))
                    x2 = ax1(Val(ay2(c)))
                    y2 = ay1(Val(ay2(c)))
                End If
                ' Every wire of the focused node is drawn blue at width 3, not only the dragged
                ' one.
                If PlotInf.FocusLine = True And PlotInf.Node = n1 Then
                    PlotLine(x1, y1, x2, y2, Color.Blue, 3)
                ElseIf PlotInf.NodeMark < 1 Then
                    PlotLine(x1, y1, x2, y2, Color.Black, PlotNode(n1).Width)
                Else
                    PlotLine(x1, y1, x2, y2, Color.Black, 1)
                End If
            Next c
        Next n1
        If PlotInf.NodeMark >= 2 Then Exit Sub
        For n2 = 0 To PlotNodeNo    '再画所有节点
            ax1 = Split(PlotNode(n2).x, ",")
            ay1 = Split(PlotNode(n2).y, ",")
            For i = 0 To ax1.Length - 1    '显示所有连接线节点，同节点由于所连线不同可显示多个
                If PlotInf.FocusLine = True And n2 = PlotInf.Node Then
                    PlotCircle8(ax1(i), ay1(i), PlotInf.circleR, Color.Blue, 3)
                Else
                    PlotCircle8(ax1(i), ay1(i), PlotInf.circleR, PlotInf.Color, 1)
                End If
                If PlotInf.NodeMark < 2 Then
                    PlotString(PlotNode(n2).Label, ax1(i) + 1, ay1(i) + 1, Color.Green)
                End If
            Next i
            ' The focused point of the node is circled again in blue, on top of its normal marker.
            If PlotInf.FocusNode = True And n2 = PlotInf.Node Then
                PlotCircle8(ax1(PlotInf.NodeiNo), ay1(PlotInf.NodeiNo), PlotInf.circleR, Color.Blue, 3)
            End If
        Next n2
    End Sub

    ''' <summary>
    ''' Renders the buffer to its own target, then onto a Graphics created for the form, which the
    ''' Using block disposes afterwards.
    ''' </summary>
    Public Sub MeUpdate()
        ' 根据缓冲io中的设置呈现图像  
        myBuffer.Render()
        ' 将缓冲中的图像输出到窗体(output)上  
        Using g As Graphics = Me.CreateGraphics
            myBuffer.Render(g)
        End Using

    End Sub

    ''' <summary>
    ''' Paint can arrive before myBuffer is created, so drawing happens only once it exists.
    ''' </summary>
    Private Sub SuPicture_Paint(sender As Object, e As PaintEventArgs) Handles SuPicture.Paint
        ' A repaint of the picture box wipes it, so the buffer is drawn on it again.
        If myBuffer IsNot Nothing Then myBuffer.Render(e.Graphics)
    End Sub

    ''' <summary>
    ''' Places the picture box just below the menu at twice the form's width and height. It sets
    ''' AllScale to half the form height, and SuPictureSet is called only after these values are
    ''' assigned.
    ''' </summary>
    Private Sub AllPlotSetUp()
        SuPicture.Left = 0
        SuPicture.Top = MenuCircuit.Height
        SuPicture.Width = Me.Width * 2
        SuPicture.Height = Me.Height * 2
        AllScale = Me.Height / 2
        SuPictureSet()
        Dim picure2 As New Bitmap(Me.Width, Me.Height)    '自己设定dpi，与win的不同，在于不必用graphics形式使用内存
    End Sub

End Class
