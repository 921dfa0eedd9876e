' Draws into an off-screen buffer and builds the sample lists behind the XY trace plots of a
' circuit simulator. SuPictureSet must run first: it sizes the picture and allocates myBuffer with
' a zoom transform, and every PlotLine, PlotLines and PlotString call draws into that buffer using
' the shared penSet and BrushSet fields. The PlotXYTrace routines append (x, y) points to an
' xyAxisx record. The values come from a Thevenin load sweep, a periodic waveform, or the inverse
' Laplace transform of a node voltage, element current or transfer function. After a time trace,
' the TraceCharacteristic routines search the samples and the re-evaluated response for 10, 50 and
' 90 percent times, turning points and a settling time, and PlotXYTraceStoreRMS accumulates an RMS
' value.
#Region "Imports"

Imports System
Imports MathNet.Numerics.LinearAlgebra.Double
Imports System.Math
Imports System.Numerics
Imports System.Diagnostics
Imports System.Windows.Forms
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing

#End Region

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Variables defined for BitBlt- double buffering "

#End Region

#Region " Sub for Matrix transformation "

#Region "Matrix transformation when Resize or Zoom= "

#Region "SuPictureSet - for Resize"
    ''' <summary>
    ''' Sizes the drawing surface to twice the form size times the zoom, then allocates a new
    ''' myBuffer over it. The transform, smoothing and background are set on that new buffer's
    ''' Graphics, so they are applied again after each allocation.
    ''' </summary>
    Private Sub SuPictureSet()
        SuPicture.Width = Me.Width * zoomfactor * 2
        SuPicture.Height = Me.Height * zoomfactor * 2

        currentContext = BufferedGraphicsManager.Current

        myBuffer = currentContext.Allocate(SuPicture.CreateGraphics, _
                 SuPicture.DisplayRectangle)
        If zoomfactor = 0 Then zoomfactor = 1
        ' Uniform scale with no shear or offset: with zoomfactor 1.5, a point at (100, 40) lands
        ' at (150, 60) in the buffer.
        Dim myMatrix As New Drawing2D.Matrix(zoomfactor, 0, 0, _
                zoomfactor, 0, 0)

        myBuffer.Graphics.Transform = myMatrix

        myBuffer.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        myBuffer.Graphics.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
        myBuffer.Graphics.Clear(Color.LightYellow)

    End Sub

#End Region

#End Region

#End Region

#Region "Plot  "

    ''' <summary>
    ''' Builds a pen from alpha, red, green and blue components (each 0 to 255 for Color.FromArgb)
    ''' and width W. It stores the pen in penSet, so the overloads without colour arguments reuse
    ''' it, then draws.
    ''' </summary>
    Private Sub PlotLine(ByVal x1 As Single, ByVal y1 As Single, _
                     ByVal x2 As Single, ByVal y2 As Single, _
                     ByVal A As Short, ByVal RR As Short, ByVal GG As Short, ByVal BB As Short, _
                     ByVal W As Short)
        penSet = New Pen(Color.FromArgb(A, RR, GG, BB), W)
        myBuffer.Graphics.DrawLine(penSet, x1, y1, x2, y2)

    End Sub

    ''' <summary>
    ''' Same as the ARGB overload but takes a ready Color; it too replaces penSet.
    ''' </summary>
    Private Sub PlotLine(ByVal x1 As Single, ByVal y1 As Single, _
            ByVal x2 As Single, ByVal y2 As Single, _
            ByVal pencolor As Color, ByVal W As Short)
        penSet = New Pen(pencolor, W)
        myBuffer.Graphics.DrawLine(penSet, x1, y1, x2, y2)

    End Sub

    ''' <summary>
    ''' Draws with the current penSet between rows p1 and p2 of PlotDeclare.PP, whose column 0 holds
    ''' x and column 1 holds y.
    ''' </summary>
    Public Sub PlotLine(ByVal p1 As Integer, _
                          ByVal p2 As Integer)

        myBuffer.Graphics.DrawLine(penSet, _
            PlotDeclare.PP(p1, 0), PlotDeclare.PP(p1, 1), PlotDeclare.PP(p2, 0), PlotDeclare.PP(p2, 1))
    End Sub

    ''' <summary>
    ''' Uses whatever penSet a colour overload set last.
    ''' </summary>
    Public Sub PlotLine(ByVal x1 As Single, ByVal y1 As Single, _
                                        ByVal x2 As Single, ByVal y2 As Single)
        myBuffer.Graphics.DrawLine(penSet, x1, y1, x2, y2)
    End Sub

    ''' <summary>
    ''' Draws in 12-pixel Consolas and replaces BrushSet with a brush of colour c.
    ''' </summary>
    Public Sub PlotString(ByVal ss As String, ByVal x As Single, ByVal y As Single, ByVal c As Color)
        Dim myFont As Font

        Dim myFace As FontFamily = New FontFamily("Consolas")
        myFont = New Font(myFace, 12, Drawing.FontStyle.Regular, GraphicsUnit.Pixel)
        BrushSet = New SolidBrush(c)
        myBuffer.Graphics.DrawString(ss, myFont, BrushSet, x, y)

    End Sub

    ''' <summary>
    ''' Like the 12-pixel overload but with pixel size Bsize. When ResultTextFlag is set, the string
    ''' is also appended to ResultText on a new line, so drawn results can be read back as text.
    ''' </summary>
    Public Sub PlotString(ByVal ss As String, ByVal x As Single, ByVal y As Single, ByVal Bsize As Integer, _
                          ByVal Bcolor As Color)
        Dim myFont As Font
        Dim myFace As FontFamily = New FontFamily("Consolas")
        myFont = New Font(myFace, Bsize, Drawing.FontStyle.Regular, GraphicsUnit.Pixel)
        BrushSet = New SolidBrush(Bcolor)
        myBuffer.Graphics.DrawString(ss, myFont, BrushSet, x, y)
        If ResultTextFlag = True Then
            ResultText = ResultText + vbCrLf + ss
        End If

    End Sub

    ''' <summary>
    ''' Joins PP rows 0 through ino into one polyline. ReDim makes ppF ino + 1 points long, so ino
    ''' is the last index, not a count; with ino 0 there is a single point and nothing is drawn.
    ''' </summary>
    Private Sub PlotLines(ByVal ino As Integer)

        If ino = 0 Then
        Else
            ReDim PlotDeclare.ppF(ino)
            For i As Integer = 0 To ino
                PlotDeclare.ppF(i).X = PlotDeclare.PP(i, 0)
                PlotDeclare.ppF(i).Y = PlotDeclare.PP(i, 1)
            Next
            myBuffer.Graphics.DrawLines(penSet, PlotDeclare.ppF)
        End If
    End Sub

#End Region

#Region "XYtrace "
#Region "Circuit Simulation  "

#Region "XyTrace "

    Private Sub PlotXYTraceStoreData(ByRef a As xyAxisx)
        Dim ps As Integer
        Dim b() As String
        Dim xs As Double
        Dim ILV As New InverseLaplace(NDPZero)


        Debug.Print(" a.VIString======= " & a.VIString)
        b = Split(a.VIString, "|")
        Debug.Print(" b(0).Trim.ToString==== " & b(0).Trim.ToUpper & _
                    " " & b(1).Trim.ToUpper)


        ' Only a first field of THEVENIN produces points; any other first field leaves a
        ' untouched.
        If Not b(0).Trim.ToUpper = "THEVENIN" Then

        Else
            '     "PLOT  Thevenin|P|2|20  100|100  |0|100|1" 
            ' plot function P= V^2/R  vs. R
            If Not ((b(1).Trim.ToUpper = "P") Or (b(1).Trim.ToUpper = "V") _
                 Or (b(1).Trim.ToUpper = "I")) Then
                Debug.Print(" Plot format problem : PLOT  Thevenin|P|2|20  100|100  |0|100|1")
            Else
                Dim Rmin As Double
                Dim Rmax As Double
                Dim Istep As Double
                Dim numberStep As Integer
                Dim Row As Integer

                Dim Id As Double

                Rmin = String2Value(b(2))
                Rmax = String2Value(b(3))
                ' CType rounds to the nearest integer. With Rmin 0, Rmax 100 and XperPoint 1, the
                ' loop gives 101 points from 0 to 100, followed by one more point at exactly Rmax.
                numberStep = CType((Rmax - Rmin) / a.XperPoint, Integer)
                xs = Rmin

                For i As Integer = 0 To numberStep

                    a.No = a.No + 1
                    a.p(a.No).X = CType(xs, Single)

                    ' The element indexed by PlotDeclare.PlotInf.TNo supplies the Thevenin voltage
                    ' and resistance.
                    Id = (ele(PlotDeclare.PlotInf.TNo).TheveninV) / _
                               (ele(PlotDeclare.PlotInf.TNo).TheveninR + xs)

                    Istep = Id ^ 2 * xs
                    Dim Vstep As Double
                    Vstep = Id * xs
                    Select Case b(1).Trim.ToUpper
                        Case "P"
                            a.p(a.No).Y = CType(Istep, Single)
                        Case "V"
                            a.p(a.No).Y = CType(Vstep, Single)
                        Case "I"
                            a.p(a.No).Y = CType(Id, Single)
                    End Select

                    xs = xs + a.XperPoint
                Next
                ' A closing point is placed at exactly Rmax, since accumulated steps of XperPoint
                ' can stop short of it or pass it.
                a.No = a.No + 1
                a.p(a.No).X = CType(Rmax, Single)
                xs = Rmax
                Id = (ele(PlotDeclare.PlotInf.TNo).TheveninV) / _
                                (ele(PlotDeclare.PlotInf.TNo).TheveninR + xs)

                Istep = Id ^ 2 * xs
                Dim Vstep_a As Double
                Vstep_a = Id * xs
                Select Case b(1).Trim
                    Case "P"
                        a.p(a.No).Y = CType(Istep, Single)
                        Debug.Print("a.no= " & a.No & "   p:= " & Istep)
                    Case "V"
                        a.p(a.No).Y = CType(Vstep_a, Single)
                    Case "I"
                        a.p(a.No).Y = CType(Id, Single)
                End Select

                Debug.Print("asdfasdf x= " & a.p(a.No).X & "   y= " & a.p(a.No).Y)
            End If
        End If

    End Sub

#End Region

#Region "Plot Period Wave "
    ''' <summary>
    ''' Fills a with one period-based waveform. a.Parameter holds comma-separated entries of the
    ''' form KEY|value, such as Period|0.02 or TraceT|begin|end|points; unknown keys are ignored.
    ''' a.VariableName selects the wave shape, and DiscreteAllWaveFunction samples it into WF.x and
    ''' WF.y.
    ''' </summary>
    Private Sub PlotXYTracePeriodWave(ByRef a As xyAxisx)
        Dim WF As New WaveFunctionParameter
        Dim ps As Integer
        Dim b() As String
        Dim c() As String

        Debug.Print("a.Type=== " & a.Type)

        b = Split(a.Parameter, ",")
        For i As Integer = 0 To b.Length - 1
            c = Split(b(i), "|")

            Select Case c(0).Trim.ToUpper
                Case "AMPLITUDE"
                    WF.A = String2Value(c(1))

                Case "PERIOD"
                    WF.Period = String2Value(c(1))
                    ' Angular frequency from the period: Period 0.02 gives Omega0 = 2π / 0.02 ≈
                    ' 314.16 rad/s.
                    WF.Omega0 = (2 * Pi) / WF.Period

                Case "TRACET"
                    WF.tB = String2Value(c(1))
                    WF.tE = String2Value(c(2))
                    ' TraceT needs three values after the key: start time, end time and the last
                    ' sample index.
                    WF.tpoints = CType(String2Value(c(3)), Integer)


                Case "NWAVE"
                    WF.nWave = CType(String2Value(c(1)), Integer)

                Case "DC"
                    WF.dc = String2Value(c(1))

                Case "TAU"
                    WF.Tau = String2Value(c(1))
            End Select
        Next

        Debug.Print(" a.VariableName.ToUpper=== " & a.VariableName.ToUpper)
        ' Names must match these spellings exactly after upper-casing; an unmatched name leaves
        ' WF.Flag unchanged.
        Select Case a.VariableName.ToUpper
            Case "FULLWAVERECTIFIEDSINE"
                WF.Flag = WaveFunction.FullWaveRectifiedSine

            Case "HALFWAVERECTIFIEDSINE"
                WF.Flag = WaveFunction.HalfWaveRectifiedSine

            Case "RECTANGULARPULSETRAIN"
                Debug.Print("asf    RECTANGULARPULSETRAIN ")
                WF.Flag = WaveFunction.RectangularPulseTrain

            Case "SAWTOOTHWAVE"
                WF.Flag = WaveFunction.SawtoothWave
            Case "SAWTOOTHWAVE1"
                WF.Flag = WaveFunction.SawtoothWave1

            Case "SQUAEWAVE"
                WF.Flag = WaveFunction.SquareWave

            Case "TRIANGULARWAVE"
                WF.Flag = WaveFunction.TriangularWave

        End Select

        Debug.Print("tpoints=== " & WF.tpoints)

        DiscreteAllWaveFunction(WF, a)

        ' Unlike the other store routines, this writes a.p from index 0 and sets a.No to tpoints,
        ' so the trace holds tpoints + 1 points regardless of what it held before.
        For i As Integer = 0 To WF.tpoints
            a.p(i).X = WF.x(i)
            a.p(i).Y = WF.y(i)

        Next
        a.No = WF.tpoints


    End Sub

#End Region

    ''' <summary>
    ''' Adds the integral of the squared response over one segment to a running total, then sets
    ''' a.RMS to the square root of total integral over total time. Calling it for consecutive
    ''' segments therefore yields the RMS of the whole trace. The segment is shifted to start at 0
    ''' because the response is evaluated relative to the segment start, as in PlotXYTraceStoreData.
    ''' </summary>
    Private Sub PlotXYTraceStoreRMS(ByRef aa As xyAxisx, ByVal a As Double, ByVal b As Double, _
                                   ByRef IL As InverseLaplace)
        Dim sum As Double
        Dim y(), Step1 As Double
        Dim No As Integer
        No = aa.RmsSimpson2 'No of R in  simpson method (a, b, No)
        Dim ft2 As Double
        b = b - a
        a = 0
        ' Simpson's rule needs an even interval count, and N = 2 + 2 * No is always even. With
        ' RmsSimpson2 at 4, N is 10 and 11 samples are taken at steps of (tE - tB) / 10.
        Dim N = 2 + No * 2 'No of x  y(0 to N)=f(x)
        ReDim y(N + 1)
        Step1 = (b - a) / N

        Dim ft As Double = a
        For i As Integer = 0 To N
            y(i) = (IL.TimeDomainValue(ft)) ^ 2
            ft = ft + Step1
        Next
        ft2 = Simpson(a, b, N, y)
        aa.RmsC = aa.RmsC + ft2
        aa.RmsT = aa.RmsT + b - a
        ' Example: a constant response of 2 over 1 second adds 4 to RmsC and 1 to RmsT, giving RMS
        ' 2.
        aa.RMS = Sqrt(aa.RmsC / aa.RmsT)

    End Sub


    ''' <summary>
    ''' Time trace from tB to tE. The first field of a.VIString picks the Laplace-domain source,
    ''' which is inverted into ILV. ILV is then sampled every a.XperPoint and appended after a.No;
    ''' the trace is optionally analysed for step characteristics and finally folded into the RMS.
    ''' </summary>
    Private Sub PlotXYTraceStoreData(ByRef a As xyAxisx, ByVal tB As Double, ByVal tE As Double)

        Dim ps As Integer
        Dim b() As String
        Dim t As Double
        Dim ILV As New InverseLaplace(NDPZero)


        Debug.Print(" a.VIString======= " & a.VIString)
        Dim i As Integer
        Dim xs As Double

        b = Split(a.VIString, "|")

        ' "V|n1|n2" takes node labels, with n2 defaulting to the ground node in GroundBox.
        ' "I|L1|L2|name|value" picks an element by both
        ' labels, then by name or name & "sI", and by value text.
        Select Case b(0).Trim.ToString
            Case "V"

                Dim No1, N2 As Integer
                ' Node labels are mapped to node indices. The ground label comes from GroundBox,
                ' whose text must convert to an integer.
                No1 = Label2NoNode(CType(Val(b(1)), Integer))
                N2 = Label2NoNode(CType(GroundBox.Text, Integer))
                If b.Length = 3 Then
                    N2 = Label2NoNode(CType(Val(b(2)), Integer))
                End If
                ' Voltage between the two nodes, as the difference of their Laplace-domain
                ' voltages.
                ILV = New InverseLaplace(Node(No1).VLs - Node(N2).VLs)
                ILV.TimeDomainPrint(" NodeNo= " & No1 & " TimeDomain= ")
            Case "I"
                ' Scans elements 0 to NoElement, and the GoTo leaves the loop at the first element
                ' whose labels, name and value text all match.
                For j As Integer = 0 To NoElement
                    Debug.Print("j=== " & j & "  L1= " & ele(j).L1 & "  L2= " & ele(j).L2 & " Name= " & ele(j).Name & "  ele(j).ValueText.Trim= " & ele(j).ValueText.Trim)
                    If Not Val(b(1)) = ele(j).L1 Then
                        Continue For
                    End If
                    If Not Val(b(2)) = ele(j).L2 Then
                        Continue For
                    End If
                    If Not (b(3).Trim = ele(j).Name.Trim Or b(3).Trim = ele(j).Name.Trim & "sI") Then
                        Continue For
                    End If
                    ' An exact name match accepts the element when the fifth field is P, and
                    ' otherwise only when that field equals the value text. A name with the sI
                    ' suffix always requires the value text to match.
                    If b(3).Trim = ele(j).Name.Trim Then
                        If b(4).Trim.ToUpper = "P" Then
                            ILV = New InverseLaplace(ele(j).CLs)
                            GoTo L20
                        Else
                            If Not b(4).Trim = ele(j).ValueText.Trim Then
                                Continue For
                            End If
                            ILV = New InverseLaplace(ele(j).CLs)
                            GoTo L20
                        End If
                    End If
                    If Not b(4).Trim = ele(j).ValueText.Trim Then
                        Continue For
                    End If

                    ILV = New InverseLaplace(ele(j).CLs)
                    GoTo L20

                Next
                ' Reached only when no element matched: nothing is appended and no RMS is
                ' computed.
                Exit Sub

            Case Else
                Debug.Print("a.HsString== " & a.HsString)
                Dim NDP As New NDPolynomial(a.HsString)
                ' Only this branch sets a.finalValue, which TraceCharacteristicA uses as its
                ' reference level.
                a.finalValue = NDP.ValueFinal   ' or dcGain 
                ILV = New InverseLaplace(NDP)
                ILV.TimeDomainPrint("??? timeDomain= ")
        End Select

L20:
        Dim xNo As Integer
        ' Samples are taken at tB, tB + XperPoint and so on, with the last loop sample forced to
        ' tE. The response is evaluated at xs - tB, so tB is time zero of the response. A further
        ' point at tE is then appended, so tE appears twice.
        xNo = CType((tE - tB) / a.XperPoint, Integer)
        xs = tB
        For i = 0 To xNo
            a.No = a.No + 1
            If i = xNo Then
                xs = tE
            End If
            a.p(a.No).X = CType(xs, Single)
            a.p(a.No).Y = CType(ILV.TimeDomainValue(xs - tB), Single)
            xs = xs + a.XperPoint
        Next

        a.No = a.No + 1
        a.p(a.No).X = CType(tE, Single)
        a.p(a.No).Y = CType(ILV.TimeDomainValue(tE - tB), Single)
        ' Step characteristics are sought only when a.StepPoints is set.
        If a.StepPoints = True Then
            TraceCharacteristicA(a)
        End If
        PlotXYTraceStoreRMS(a, tB, tE, ILV)

    End Sub

#Region "Trace Characteristic "

    ''' <summary>
    ''' Finds timing features of a step response: the first upward crossings of 10, 50 and 90
    ''' percent of a.finalValue, the turning points, and a settling time for the band finalValue ×
    ''' (1 ± ctstable). With finalValue 2 and ctstable 0.02, the levels are 0.2, 1 and 1.8, and the
    ''' band runs from 1.96 to 2.04.
    ''' </summary>
    Private Sub TraceCharacteristicA(ByRef a As xyAxisx)
        Dim MaxFlag As Boolean = True
        Debug.Print(" FinalValue===== " & a.finalValue & " a.ctstable== " & a.ctstable)

        Dim y10, y50, y90, ytally, yt1, yt2 As Double
        y10 = a.finalValue * 0.1
        y50 = a.finalValue * 0.5
        y90 = a.finalValue * 0.9
        ytally = a.finalValue * (1 + a.ctstable)
        yt1 = a.finalValue * (1 - a.ctstable)

        Dim ipointY1 As Integer = EmptyI

        For i As Integer = 1 To a.No - 1
            ' Each level is recorded once: its crossing is searched only while its field still
            ' holds EmptyD.
            If ((a.p(i).Y < y10) And (a.p(i + 1).Y > y10) And (a.ct01 = EmptyD)) Then
                TraceCharacteristicT(a, i, y10, a.ct01, a.ct01M)

            End If
            If ((a.p(i).Y < y50) And (a.p(i + 1).Y > y50) And (a.ct05 = EmptyD)) Then
                TraceCharacteristicT(a, i, y50, a.ct05, a.ct05M)

            End If
            If ((a.p(i).Y < y90) And (a.p(i + 1).Y > y90) And (a.ct09 = EmptyD)) Then
                TraceCharacteristicT(a, i, y90, a.ct09, a.ct09M)

            End If

            ' MaxFlag alternates the search. While it is true, the first fall after a rise marks a
            ' peak near samples i-2 to i; after that, the first rise marks a trough, and so on.
            If MaxFlag = True Then
                If (a.p(i).Y - a.p(i - 1).Y) < 0 Then
                    TraceCharacteristicyMax(a, Math.Max(i - 2, 0), i)
                    MaxFlag = False
                End If
            Else
                If (a.p(i).Y - a.p(i - 1).Y) > 0 Then
                    TraceCharacteristicyMin(a, Math.Max(i - 2, 0), i)
                    MaxFlag = True
                End If
            End If
        Next
        ' The first turning point inside the band ends the search. A peak just above final means
        ' the response crossed the lower band edge between the previous trough and this peak. A
        ' trough just below final means it crossed the upper edge between the previous peak and
        ' this trough. At i = 0, the index i - 1 is -1, which TraceCharacteristicTstable ignores,
        ' but the sub still exits.
        If a.MaxMinNo > -1 Then
            For i As Integer = 0 To a.MaxMinNo
                If (a.MaxMin(i).Y > a.finalValue) And (a.MaxMin(i).Y < ytally) Then
                    TraceCharacteristicTstable(a, i - 1, i, _
                      yt1, a.ct001, a.ct001M)
                    Exit Sub
                ElseIf (a.MaxMin(i).Y < a.finalValue) And _
                    (a.MaxMin(i).Y > yt1) Then
                    TraceCharacteristicTstable(a, i, i - 1, _
                       ytally, a.ct001, a.ct001M)
                    Exit Sub
                End If
            Next
        End If
        ' With fewer than two turning points, a monotonic curve settles at its upward crossing of
        ' the lower edge; otherwise the settling point is taken at its downward crossing of the
        ' upper edge. The loop does not stop at a match, so the last such crossing is kept.
        If a.MaxMinNo < 2 Then
            For i As Integer = 1 To a.No - 1
                If a.MaxMinNo = -1 Then
                    If (a.p(i).Y < yt1) And (a.p(i + 1).Y > yt1) Then
                        TraceCharacteristicT(a, i, yt1, a.ct001, a.ct001M)
                    End If
                Else
                    If (a.p(i).Y > ytally) And (a.p(i + 1).Y < ytally) Then
                        TraceCharacteristicT(a, i, ytally, a.ct001, a.ct001M)
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Same search as TraceCharacteristicA, but with fixed levels 0.1, 0.5 and 0.9 and a band of 1
    ''' ± ctstable, that is, for a response normalised to a final value of 1.
    ''' </summary>
    Private Sub TraceCharacteristicAback(ByRef a As xyAxisx)
        Dim MaxFlag As Boolean = True
        Debug.Print(" FinalValue===== " & a.finalValue)
        Dim ipointY1 As Integer = EmptyI

        For i As Integer = 1 To a.No - 1
            If ((a.p(i).Y < 0.1) And (a.p(i + 1).Y > 0.1) And (a.ct01 = EmptyD)) Then
                TraceCharacteristicT(a, i, 0.1, a.ct01, a.ct01M)

            End If
            If ((a.p(i).Y < 0.5) And (a.p(i + 1).Y > 0.5) And (a.ct05 = EmptyD)) Then
                TraceCharacteristicT(a, i, 0.5, a.ct05, a.ct05M)

            End If
            If ((a.p(i).Y < 0.9) And (a.p(i + 1).Y > 0.9) And (a.ct09 = EmptyD)) Then
                TraceCharacteristicT(a, i, 0.9, a.ct09, a.ct09M)

            End If

            If MaxFlag = True Then
                If (a.p(i).Y - a.p(i - 1).Y) < 0 Then
                    TraceCharacteristicyMax(a, Math.Max(i - 2, 0), i)
                    MaxFlag = False
                End If
            Else
                If (a.p(i).Y - a.p(i - 1).Y) > 0 Then
                    TraceCharacteristicyMin(a, Math.Max(i - 2, 0), i)
                    MaxFlag = True
                End If
            End If
        Next
        If a.MaxMinNo > -1 Then
            For i As Integer = 0 To a.MaxMinNo
                If (a.MaxMin(i).Y > 1) And (a.MaxMin(i).Y < 1 + a.ctstable) Then
                    TraceCharacteristicTstable(a, i - 1, i, _
                      1 - a.ctstable, a.ct001, a.ct001M)
                    Exit Sub
                ElseIf (a.MaxMin(i).Y < 1) And _
                    (a.MaxMin(i).Y > 1 - a.ctstable) Then
                    TraceCharacteristicTstable(a, i, i - 1, _
                       1 + a.ctstable, a.ct001, a.ct001M)
                    Exit Sub
                End If
            Next
        End If

        Dim Yt2, Yt1 As Double
        Yt2 = 1 + a.ctstable
        Yt1 = 1 - a.ctstable

        If a.MaxMinNo < 2 Then
            For i As Integer = 1 To a.No - 1
                If a.MaxMinNo = -1 Then
                    If (a.p(i).Y < Yt1) And (a.p(i + 1).Y > Yt1) Then
                        TraceCharacteristicT(a, i, Yt1, a.ct001, a.ct001M)
                    End If
                Else
                    If (a.p(i).Y > Yt2) And (a.p(i + 1).Y < Yt2) Then
                        TraceCharacteristicT(a, i, Yt1, a.ct001, a.ct001M)
                    End If
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Bisects between samples i and i+1 for the time where the response reaches yV, rising or
    ''' falling there. It stops within 1e-5 of yV or after 101 halvings;
    ''' t then holds the last midpoint. i = -1 leaves t and M untouched.
    ''' </summary>
    Private Sub TraceCharacteristicT(ByRef a As xyAxisx, ByVal i As Integer, _
                                     ByVal yV As Double, _
                                    ByRef t As Double, ByRef M As Double)
        Dim tstable, ttally As Double
        If i = -1 Then
            Exit Sub
        End If
        ' The response is rebuilt from a.HsString and evaluated at x - a.tB, matching the time
        ' origin used when the samples were stored.
        Dim p As New NDPolynomial(a.HsString)
        Dim ILV As New InverseLaplace(p)
        Dim fyMax, yMax As Double
        Debug.Print("yV=== " & yV & "    i== " & i)

        fyMax = a.p(i).Y
        Dim gyMax As Double = a.p(i + 1).Y
        Dim fxMax, gxMax, xMax As Double
        fxMax = a.p(i).X
        gxMax = a.p(i + 1).X

        For k As Integer = 0 To 100
            xMax = (fxMax + gxMax) / 2
            yMax = ILV.TimeDomainValue(xMax - a.tB)
            If System.Math.Abs(yMax - yV) < 0.00001 Then
                Exit For
            End If

            ' The end on the same side of yV as the midpoint moves.
            If (yMax < yV) = (fyMax < yV) Then
                fxMax = xMax
            Else
                gxMax = xMax
            End If
        Next
        ' M receives the target level, not the value reached at t.
        M = yV
        t = xMax
    End Sub

    ''' <summary>
    ''' Bisects between turning points i and j for the time at which the response reaches yV. It
    ''' moves the i end when below yV and the j end when above, so callers pass the low extremum
    ''' first. If either index is -1, t and M are left untouched.
    ''' </summary>
    Private Sub TraceCharacteristicTstable(ByRef a As xyAxisx, _
                 ByVal i As Integer, ByVal j As Integer, _
                  ByVal yV As Double, ByRef t As Double, ByRef M As Double)
        Dim tstable, ttally As Double
        If i = -1 Or j = -1 Then
            Exit Sub
        End If
        Dim p As New NDPolynomial(a.HsString)
        Dim ILV As New InverseLaplace(p)
        Dim fyMax, yMax As Double
        Debug.Print("yV=== " & yV & "    i== " & i)

        fyMax = a.MaxMin(i).Y
        Dim gyMax As Double = a.MaxMin(j).Y
        Dim fxMax, gxMax, xMax As Double
        fxMax = a.MaxMin(i).X
        gxMax = a.MaxMin(j).X

        For k As Integer = 0 To 100
            xMax = (fxMax + gxMax) / 2
            yMax = ILV.TimeDomainValue(xMax - a.tB)
            If System.Math.Abs(yMax - yV) < 0.00001 Then
                Exit For
            End If

            If yMax < yV Then
                fxMax = xMax
            End If
            If yMax > yV Then
                gxMax = xMax
            End If
        Next
        M = yV
        t = xMax
        Debug.Print(" tstable== " & t & "   M== " & M & _
        "   y1= " & fyMax & "   y2== " & gyMax & _
         "  x1= " & a.MaxMin(i).X & "  x2= " & a.MaxMin(j).X)
    End Sub

    ''' <summary>
    ''' Refines a peak between samples iB and iE. Each round divides the bracket into ten steps and
    ''' finds the first fall. The bracket then shrinks to the span from two steps before the fall to
    ''' the fall itself, which holds the peak. For a bracket from 0 to 1 with the first fall at 0.6,
    ''' the next bracket is 0.4 to 0.6 with steps of 0.02.
    ''' </summary>
    Private Sub TraceCharacteristicyMax(ByRef a As xyAxisx, ByVal iB As Integer, ByVal iE As Integer)
        Dim k As Integer
        Dim NDP As New NDPolynomial(a.HsString)
        Dim ILV As New InverseLaplace(NDP)

        Dim yMax, fyMax, gyMax As Double
        fyMax = a.p(iB).Y
        gyMax = a.p(iE).Y
        Dim dyMax(10) As Double


        Dim ft, Step1, fxMax, gxMax As Double
        Dim dyDiff As Double

        fxMax = a.p(iB).X
        gxMax = a.p(iE).X
        Do
            k = k + 1
            ' At most ten rounds are run; if the slope never flattens, no turning point is
            ' recorded.
            If k > 10 Then Exit Do
            Step1 = (gxMax - fxMax) / (10)
            ft = fxMax
            ' The bracket-start value carries over from the previous round, so the first
            ' difference compares against it.
            dyMax(0) = fyMax
            For i As Integer = 1 To 10
                ft = ft + Step1
                dyMax(i) = ILV.TimeDomainValue(ft - a.tB)

                If (dyMax(i) - dyMax(i - 1)) < 0 Then
                    gxMax = ft
                    If i = 1 Then
                        fxMax = ft - Step1
                        ' When the fall is at the first step, there is no sample two steps back,
                        ' so the bracket keeps its start.
                        fyMax = dyMax(0)
                        dyDiff = dyMax(1) - dyMax(0)
                    Else
                        fxMax = ft - 2 * Step1
                        fyMax = dyMax(i - 2)
                        dyDiff = dyMax(i - 1) - dyMax(i - 2)
                    End If

                    ' The peak is accepted once the slope just before the fall is under 1e-5 in
                    ' magnitude. It is stored with the time of the fall and the value from two
                    ' steps back, and counted in a.MaxMinNo.
                    If Math.Abs(dyDiff / Step1) < 0.00001 Then
                        a.MaxMinNo = a.MaxMinNo + 1
                        a.MaxMin(a.MaxMinNo).X = CType(ft, Single)
                        a.MaxMin(a.MaxMinNo).Y = CType(fyMax, Single)
                        Exit Do
                    End If
                    Continue Do
                End If

            Next
            ' A round with no fall ends the search without recording a turning point.
            Exit Do
        Loop

    End Sub


#End Region

#End Region

#End Region

End Class
