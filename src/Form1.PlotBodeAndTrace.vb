' Draws charts on the form's off-screen buffer: Bode magnitude and phase plots and general x-y
' traces, plus a search that refines a minimum of an inverse Laplace time response. PlotBode and
' PlotXYTrace copy their source records into a DataAndFrame set up by PlotDataAndFrameInitial and
' pass it to PlotDataAndFrameDot, which converts values in place, finds the range, maps data to
' pixels and draws the trace, axes, ticks and labels. The pixel mapping is written back into the
' DataAndFrame so helpers such as PlotPrintPMGM can place text on the same chart. All drawing
' shares the form's ppF, penSet and myBuffer.
Imports System.Drawing.Drawing2D
Imports System.Numerics
Imports MathNet.Numerics
Imports MathNet.Numerics.Differentiation
Imports MathNet.Numerics.Integration
Imports MathNet.Numerics.LinearAlgebra
Imports MathNet.Numerics.LinearAlgebra.Double
Imports MathNet.Numerics.Optimization
Imports MathNet.Numerics.Statistics
Imports System.Math

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Refines the position of a minimum of the time response between points iB and iE of a.p. Each
    ''' pass samples the inverse Laplace transform of a.HsString at ten equal steps, shifted by
    ''' a.tB. At the first rise it narrows the bracket to the steps before that rise and repeats,
    ''' for up to ten passes. When the slope over the first step of the new bracket falls below
    ''' 1e-5, the point is appended to a.MaxMin, which must already have room for index MaxMinNo +
    ''' 1. If a pass sees no rise, or ten passes run out, nothing is recorded.
    ''' </summary>
    Private Sub TraceCharacteristicyMin(ByRef a As xyAxisx, ByVal iB As Integer, ByVal iE As Integer)

        Dim i As Integer
        Dim Step0, Step1, delta As Double
        Dim uinv As New NDPolynomial(a.HsString)
        Dim InverseLT As New InverseLaplace(uinv)
        Dim OM(), yM1, yM2, x0, xE As Double

        yM1 = a.p(iB).Y

        yM2 = a.p(iE).Y

        x0 = a.p(iB).X

        xE = a.p(iE).X

        ' OM(0) holds the value at the bracket's left end and OM(1..10) hold the new samples, so
        ' each pass compares neighbours within one array.
        ReDim OM(10)

100:

        ' i counts refinement passes across the jumps back to label 100. It starts at zero, so at
        ' most ten passes run.
        i = i + 1

        If i > 10 Then Exit Sub

        delta = (xE - x0) / 10

        Step0 = x0

        ' OM(0) is not sampled again: on later passes yM1 already holds the value computed at the
        ' new x0.
        OM(0) = yM1

        For Ni = 1 To 10

            Step0 = Step0 + delta

            OM(Ni) = InverseLT.TimeDomainValue(Step0 - a.tB)

            ' The first increase means the minimum lies within two steps before Step0.
            If OM(Ni) - OM(Ni - 1) > 0 Then

                xE = Step0

                ' When the rise is at the first sample, the bracket can only reach back one step,
                ' to the old x0. Example: x0 = 0, xE = 1 and delta = 0.1 with a rise at Ni = 4
                ' give a new bracket from 0.2 to 0.4, so the next delta is 0.02.
                If Ni = 1 Then

                    x0 = Step0 - delta

                    yM1 = OM(0)

                    Step1 = OM(1) - OM(0)
                Else
                    x0 = Step0 - 2 * delta

                    yM1 = OM(Ni - 2)

                    Step1 = OM(Ni - 1) - OM(Ni - 2)

                End If

                ' Step1 is the change over the first step of the new bracket, and a near-flat
                ' slope is taken as reaching the minimum. The recorded X is Step0, the right end
                ' of the bracket, and Y is the value at its left end.
                If Abs(Step1 / delta) < 0.00001 Then

                    a.MaxMinNo = a.MaxMinNo + 1

                    a.MaxMin(a.MaxMinNo).X = Step0

                    a.MaxMin(a.MaxMinNo).Y = yM1

                    Exit For
                Else

                    ' Otherwise the narrowed bracket is resampled. Each pass shrinks it to a fifth
                    ' of its width, or a tenth when the rise is at Ni = 1.
                    GoTo 100
                End If

            End If

        Next

    End Sub

    ''' <summary>
    ''' Plots a DataAndFrame as a polyline with its axes, ticks and labels, using the same range and
    ''' mapping rules as PlotDataAndFrameDot. It has no dot mode, converts y values only for DB, and
    ''' always draws the x axis along the bottom edge. Log and dB conversion happen in place on a.x
    ''' and a.y.
    ''' </summary>
    Private Sub PlotDataAndFrameback(ByRef a As DataAndFrame)

        Dim Ni As Integer

        Dim x0, y0, x1, y1, x2, y2, xd, yd, mx1, mx2, yn, yx, xm, ym, dxm As Double

        Dim strLabel As String

        Dim x00, ystrTextMeasure As Double

        Dim xn, yn0 As Double

        Dim indx1, indx2 As Integer

        Dim ipSkipy As Integer

        Dim xDegreeFlag As Double

        Dim xyDimNo As Integer

        Dim j As Integer

        Dim s0, s1 As Double

        Dim ix0, ix1, jStr As Integer

        Dim xStr1, yStr1 As String

        Dim PointXmin, PointXmax, PointYmin, PointYmax As Double

        Dim SmallValue As Double

        Dim Flag As Boolean

        ' Keywords in the labels are swapped for symbols. A degree label becomes a mark that is
        ' appended to each y tick value instead of being drawn as an axis title.
        If a.LabelY.ToUpper.Trim = "DEGREE" Then a.LabelY = "ﾟ"

        If a.LabelY.ToUpper.Trim = "OMEGA" Then a.LabelY = "ω"
        If a.LabelX.ToUpper.Trim = "OMEGA" Then a.LabelX = "ω"
        If a.LabelX.ToUpper.Trim = "DEGREE" Then a.LabelX = "ﾟ"

        ' Label widths extend the axes. The x axis grows by the x label width plus 14 px, and the
        ' y axis grows by 20 px, so the titles sit beyond the last tick.
        If a.LabelY <> Nothing Then PlotStringVariableMeasureSize(a.LabelY, ym)
        If a.LabelX <> Nothing Then PlotStringVariableMeasureSize(a.LabelX, xm)

        If xm <> 0 Then xm = xm + 14

        If ym <> 0 Then dxm = 20

        If a.LabelY = "ﾟ" Then dxm = 0

        ' PointXmin collects the largest x and PointXmax the smallest. Starting them at -Maximum
        ' and Maximum lets the first point replace both.
        PointXmin = -Maximum : PointXmax = Maximum : PointYmin = -Maximum : PointYmax = Maximum

        ' With SkipXSearch, the range saved by an earlier call is reused and the in-place log
        ' conversion is skipped, so an array that was already converted is not converted a second
        ' time.
        If a.SkipXSearch = True Then
            PointXmin = a.xMaxReserve

            PointXmax = a.xMinReserve
            GoTo 200
        End If

        For Ni = 0 To a.iNo

            If a.xLINEorLOG.ToUpper.Trim = "LOG" Then
                ' A zero x cannot take a logarithm and is plotted at 0, the same place as x = 1.
                If a.x(Ni) <> 0 Then

                    a.x(Ni) = System.Math.Log10(a.x(Ni))
                Else
                    a.x(Ni) = 0

                End If
            End If

            If PointXmin < a.x(Ni) Then PointXmin = a.x(Ni)

            If PointXmax > a.x(Ni) Then PointXmax = a.x(Ni)

        Next

        ' nXmax and nXmin can only widen the range, never narrow it. nXmax = 100 with data up to
        ' 80 gives an upper bound of 100, but nXmax = 50 leaves it at 80.
        If PointXmin < a.nXmax Then PointXmin = a.nXmax

        If PointXmax > a.nXmin Then PointXmax = a.nXmin

        ' Saved for a later call that sets SkipXSearch.
        a.xMaxReserve = PointXmin

        a.xMinReserve = PointXmax

200:

        'search for the vertex of the frame,ymax and ymin

        For Ni = 0 To a.iNo

            ' NaN values are plotted as 0. In dB mode a magnitude of 0.1 becomes 20 * log10(0.1) =
            ' -20, and zero stays 0.
            If Double.IsNaN(a.y(Ni)) = True Then a.y(Ni) = 0

            If a.yLINEorLOGorDB.ToUpper.Trim = "DB" Then

                If a.y(Ni) <> 0 Then

                    a.y(Ni) = 20 * System.Math.Log10(a.y(Ni))
                Else
                    a.y(Ni) = 0

                End If
            End If

            If PointYmin < a.y(Ni) Then PointYmin = a.y(Ni)

            If PointYmax > a.y(Ni) Then PointYmax = a.y(Ni)

        Next

        If PointYmin < a.nYmax Then PointYmin = a.nYmax

        If PointYmax > a.nYmin Then PointYmax = a.nYmin

        ReDim ppF(a.iNo)

        ' Pixels per x unit. Example: a range of 0 to 10 with xl = 100 gives mx1 = 10, so x = 5
        ' maps to x0 + 50.
        mx1 = a.xl / (PointXmin - PointXmax)

        For j = 0 To a.iNo

            ppF(j).X = a.x0 + (a.x(j) - PointXmax) * mx1

        Next

        mx2 = a.yl / (PointYmin - PointYmax)

        For j = 0 To a.iNo

            ' Screen y grows downwards, so values are subtracted from the bottom edge y0.
            ppF(j).Y = a.y0 - (a.y(j) - PointYmax) * mx2

        Next

        penSet = New Pen(a.ColorTrace, a.WidthTrace)

        myBuffer.Graphics.DrawLines(penSet, ppF)

        ' The mapping is kept in the record for helpers that place extra marks on this chart.
        a.px0 = a.x0 : a.pxMin = PointXmax : a.pxRatio = mx1

        a.py0 = a.y0 : a.pyMin = PointYmax : a.pyRatio = mx2

        If a.FlagPlotFrame = False Then Exit Sub

        penSet = New Pen(a.ColorFrame, a.WidthFrame)

        a.xE = a.x0 + a.xl

        a.yE = a.y0 - a.yl

        PlotLine(a.x0, a.y0, a.xE + xm, a.y0)

        PlotLine(a.x0, a.y0, a.x0, a.yE - dxm)

        'Plot DIVIDERs

        penSet = New Pen(a.ColorLabel, a.SizeLabel)

        ' A negative division count falls back to one division.
        If a.ipx < 0 Then a.ipx = 1

        If a.ipy < 0 Then a.ipy = 1

        x1 = 4
        y2 = 4

        xd = a.xl / a.ipx
        yd = a.yl / a.ipy

        ' From here mx1 and mx2 hold the data step per division, no longer pixel ratios.
        mx1 = (PointXmin - PointXmax) / a.ipx

        mx2 = (PointYmin - PointYmax) / a.ipy

        For j = 0 To a.ipx

            s0 = a.x0 + j * xd

            PlotLine(s0, a.y0, s0, a.y0 + y2)

            xDegreeFlag = PointXmax + j * mx1

            If a.xLINEorLOG = "LOG" Then
                ' On a log x axis the tick shows 10 raised to the stored exponent, so a stored 2
                ' is labelled from the value 100. A trailing decimal point is removed.
                xStr1 = V2StrAdj(10 ^ xDegreeFlag)

                If Mid(xStr1, xStr1.Length, 1) = "." Then xStr1 = Mid(xStr1, 1, xStr1.Length - 1)
            Else

                xStr1 = V2String3p3U(xDegreeFlag)
            End If

            PlotStringVariableMeasureSize(xStr1, ix1)

            PlotString(xStr1, s0 - ix1 / 2 + 2, a.y0 + y2 + 1, Color.Black)

        Next
        ' s0 is left at the last tick, so the x title sits past the right end of the axis.
        If a.LabelX <> Nothing Then PlotString(a.LabelX, s0 + xm - 6, a.y0 + y2 + 1, Color.Black)

        For j = 0 To a.ipy

            s1 = a.y0 - j * yd

            PlotLine(a.x0, s1, a.x0 - x1, s1)

            xDegreeFlag = PointYmax + j * mx2

            If a.yLINEorLOGorDB = "LOG" Then
                xStr1 = (V2String3p3U(10 ^ xDegreeFlag))
            Else

                xStr1 = (V2String3p3U(xDegreeFlag))
            End If

            If a.LabelY = "ﾟ" Then xStr1 = xStr1 & "ﾟ"

            PlotStringVariableMeasureSize(xStr1, ix1)

            PlotString(xStr1, a.x0 - (ix1), s1 - 6, Color.Black)

        Next

        If a.LabelY <> "ﾟ" Then
            ' s1 is left at the top tick, so the y title sits 20 px above it.
            PlotString(a.LabelY, a.x0 - ym + 2, s1 - 20, Color.Black)
        End If

        ' The caption goes 16 px above the frame top, shifted by CaptionX and CaptionY.
        If a.LabelCaption <> Nothing Then PlotString(a.LabelCaption, a.x0 + 4 + a.CaptionX, a.y0 - a.yl - 16 - a.CaptionY, Color.Blue)

    End Sub

    ''' <summary>
    ''' Main chart routine used by PlotBode and PlotXYTrace. It converts values in place: x to log10
    ''' for LOG, and y to 20*log10 for DB or to log10 for LOG. It then finds the range and draws the
    ''' data as a polyline or, when a.Dot is set, as separate circles, and finally draws the frame.
    ''' When the y range dips below zero, the x axis, its ticks and its title are drawn at the zero
    ''' level rather than along the bottom edge.
    ''' </summary>
    Private Sub PlotDataAndFrameDot(ByRef a As DataAndFrame)

        Dim Ni As Integer

        Dim x0, y0, x1, y1, x2, y2, xd, yd, mx1, mx2, yn, yx, xm, ym, dxm As Double

        Dim strLabel As String

        Dim x00, ystrTextMeasure As Double

        Dim xn, yn0 As Double

        Dim indx1, indx2 As Integer

        Dim ipSkipy As Integer

        Dim xDegreeFlag As Double

        Dim xyDimNo As Integer

        Dim j As Integer

        Dim s0, s1 As Double

        Dim ix0, ix1, jStr As Integer

        Dim xStr1, yStr1 As String

        Dim PointXmin, PointXmax, PointYmin, PointYmax As Double

        Dim Flag As Boolean

        If a.LabelY.ToUpper.Trim = "DEGREE" Then a.LabelY = "ﾟ"

        If a.LabelY.ToUpper.Trim = "OMEGA" Then a.LabelY = "ω"
        If a.LabelX.ToUpper.Trim = "OMEGA" Then a.LabelX = "ω"

        If a.LabelX.ToUpper.Trim = "DEGREE" Then a.LabelX = "ﾟ"

        If a.LabelY <> Nothing Then PlotStringVariableMeasureSize(a.LabelY, ym)
        If a.LabelX <> Nothing Then PlotStringVariableMeasureSize(a.LabelX, xm)

        If xm <> 0 Then xm = xm + 14

        If ym <> 0 Then dxm = 20

        If a.LabelY = "ﾟ" Then dxm = 0

        PointXmin = -Maximum : PointXmax = Maximum : PointYmin = -Maximum : PointYmax = Maximum

        If a.SkipXSearch = True Then
            PointXmin = a.xMaxReserve

            PointXmax = a.xMinReserve

            GoTo 200
        End If

        For Ni = 0 To a.iNo

            If a.xLINEorLOG.ToUpper.Trim = "LOG" Then
                If a.x(Ni) <> 0 Then

                    a.x(Ni) = System.Math.Log10(a.x(Ni))
                Else
                    a.x(Ni) = 0

                End If
            End If
            If PointXmin < a.x(Ni) Then PointXmin = a.x(Ni)

            If PointXmax > a.x(Ni) Then PointXmax = a.x(Ni)

        Next

        If PointXmin < a.nXmax Then PointXmin = a.nXmax

        If PointXmax > a.nXmin Then PointXmax = a.nXmin

        a.xMaxReserve = PointXmin

        a.xMinReserve = PointXmax

200:

        'search for the vertex of the frame,ymax and ymin
        Dim smallValue As Double
        For Ni = 0 To a.iNo

            If Double.IsNaN(a.y(Ni)) = True Then a.y(Ni) = 0
            If a.yLINEorLOGorDB.ToUpper.Trim = "DB" Then

                If a.y(Ni) <> 0 Then
                    smallValue = a.y(Ni)
                    a.y(Ni) = System.Math.Log10(a.y(Ni)) * 20
                Else
                    a.y(Ni) = 0

                End If
            ElseIf a.yLINEorLOGorDB.ToUpper.Trim = "LOG" Then
                If a.y(Ni) <> 0 Then

                    smallValue = a.y(Ni)

                    a.y(Ni) = System.Math.Log10(a.y(Ni))

                    System.Diagnostics.Debug.Print("LOG  DB======   " & smallValue & " ==== " & a.y(Ni))
                Else
                    a.y(Ni) = 0

                End If

            End If


            If PointYmin < a.y(Ni) Then PointYmin = a.y(Ni)

            If PointYmax > a.y(Ni) Then PointYmax = a.y(Ni)

        Next

        If PointYmin < a.nYmax Then PointYmin = a.nYmax

        If PointYmax > a.nYmin Then PointYmax = a.nYmin

        ' Bounds within 1e-12 of zero are snapped to zero, so rounding residue does not show in
        ' tick labels or shift the zero-level axis.
        If Abs(PointYmin) < 0.000000000001 Then PointYmin = 0
        If Abs(PointYmax) < 0.000000000001 Then PointYmax = 0

        ReDim ppF(a.iNo)

        mx1 = a.xl / (PointXmin - PointXmax)

        mx2 = a.yl / (PointYmin - PointYmax)

        Dim pp As PointF

        ' Polyline mode fills the shared ppF. Dot mode draws each point as a circle through
        ' PlotCircle8 instead.
        If a.Dot = False Then

            For j = 0 To a.iNo

                ppF(j).X = a.x0 + (a.x(j) - PointXmax) * mx1 : ppF(j).Y = a.y0 - (a.y(j) - PointYmax) * mx2

            Next

            penSet = New Pen(a.ColorTrace, a.WidthTrace)

            myBuffer.Graphics.DrawLines(penSet, ppF)

        Else

            For j = 0 To a.iNo

                Debug.Print("ccccc j== " & j & "  a.ino=== " & a.iNo)
                pp.X = a.x0 + (a.x(j) - PointXmax) * mx1 : pp.Y = a.y0 - (a.y(j) - PointYmax) * mx2

                PlotCircle8(pp.X, pp.Y, 1, Color.Red, 2)

            Next

        End If
        a.px0 = a.x0 : a.pxMin = PointXmax : a.pxRatio = mx1

        a.py0 = a.y0 : a.pyMin = PointYmax : a.pyRatio = mx2

        If a.FlagPlotFrame = False Then Exit Sub
        Dim ysave As Double
        Dim ycom As Double

        ' ycom is the pixel height of value 0 above the bottom edge, computed while mx2 is still
        ' the pixel ratio. Example: y from -20 to 20 with yl = 100 gives mx2 = 2.5 and ycom = 50,
        ' so the x axis is drawn 50 px up. A range that stays at or above zero gives ycom <= 0,
        ' and the axis stays at the bottom.
        ycom = -PointYmax * mx2

        ' ysave keeps the bottom edge. y0 is moved only while the x axis and its labels are drawn,
        ' and it is restored before the y axis, its ticks and the caption, which are measured from
        ' the bottom edge.
        ysave = a.y0

        If ycom > 0 Then a.y0 = a.y0 - ycom

        penSet = New Pen(a.ColorFrame, a.WidthFrame)

        a.xE = a.x0 + a.xl

        PlotLine(a.x0, a.y0, a.xE + xm, a.y0)

        'Plot DIVIDERs

        penSet = New Pen(a.ColorLabel, a.SizeLabel)

        If a.ipx < 0 Then a.ipx = 1

        If a.ipy < 0 Then a.ipy = 1

        x1 = 4
        y2 = 4

        xd = a.xl / a.ipx
        yd = a.yl / a.ipy

        mx1 = (PointXmin - PointXmax) / a.ipx

        mx2 = (PointYmin - PointYmax) / a.ipy

        For j = 0 To a.ipx

            s0 = a.x0 + j * xd

            PlotLine(s0, a.y0, s0, a.y0 + y2)

            xDegreeFlag = PointXmax + j * mx1

            If a.xLINEorLOG = "LOG" Then
                xStr1 = V2StrAdj(10 ^ xDegreeFlag)

                If Mid(xStr1, xStr1.Length, 1) = "." Then xStr1 = Mid(xStr1, 1, xStr1.Length - 1)
            Else

                xStr1 = V2String3p3U(xDegreeFlag)
            End If

            PlotStringVariableMeasureSize(xStr1, ix1)

            PlotString(xStr1, s0 - ix1 / 2 + 2, a.y0 + y2 + 1, Color.Black)

        Next
        If a.LabelX <> Nothing Then PlotString(a.LabelX, s0 + xm - 6, a.y0 + y2 + 1, Color.Black)
        a.y0 = ysave

        a.yE = a.y0 - a.yl
        penSet = New Pen(a.ColorFrame, a.WidthFrame)

        PlotLine(a.x0, a.y0, a.x0, a.yE - dxm)

        'Plot DIVIDERs

        penSet = New Pen(a.ColorLabel, a.SizeLabel)
        For j = 0 To a.ipy

            s1 = a.y0 - j * yd

            PlotLine(a.x0, s1, a.x0 - x1, s1)

            xDegreeFlag = PointYmax + j * mx2

            ' Both branches print the stored value, so on a LOG y axis the ticks read as exponents
            ' of ten.
            If a.yLINEorLOGorDB = "LOG" Then
                xStr1 = (V2String3p3U((xDegreeFlag)))
            Else

                xStr1 = (V2String3p3U(xDegreeFlag))
            End If

            If a.LabelY = "ﾟ" Then xStr1 = xStr1 & "ﾟ"

            PlotStringVariableMeasureSize(xStr1, ix1)

            PlotString(xStr1, a.x0 - (ix1), s1 - 6, Color.Black)

        Next

        If a.LabelY <> "ﾟ" Then
            PlotString(a.LabelY, a.x0 - ym + 2, s1 - 20, Color.Black)
        End If

        If a.LabelCaption <> Nothing Then PlotString(a.LabelCaption, a.x0 + 4 + a.CaptionX, a.y0 - a.yl - 16 - a.CaptionY, Color.Blue)

    End Sub


    ''' <summary>
    ''' Sets the defaults every chart starts from: a 100 by 100 px frame with its bottom-left corner
    ''' at (300, 300), linear axes, one division per axis, frame and data drawing on, and no labels.
    ''' Callers overwrite what they need after this.
    ''' </summary>
    Private Sub PlotDataAndFrameInitial(ByRef a As DataAndFrame)

        a.ColorCaption = Color.Black

        a.ColorFrame = Color.DarkGreen

        a.ColorLabel = Color.Red

        a.ColorTrace = Color.Red

        a.SizeCaption = 1

        a.SizeLabel = 1

        a.WidthFrame = 2

        a.WidthTrace = 1

        a.x0 = 300
        a.y0 = 300
        a.xl = 100
        a.yl = 100

        a.xLINEorLOG = "LINE"

        a.yLINEorLOGorDB = "LINE"

        a.ipx = 1

        a.ipy = 1

        a.SkipXSearch = False

        a.LabelX = ""

        a.LabelY = ""

        a.LabelCaption = ""

        a.CaptionX = 0

        a.CaptionY = 0

        a.FlagPlotFrame = True

        a.FlagPlotData = True

        a.Dot = False

    End Sub

    ''' <summary>
    ''' Draws a Bode plot from a.xFreq and the complex response a.yHcom. It draws the magnitude
    ''' chart first, then reuses the same DataAndFrame for the phase chart below it, and optionally
    ''' adds the margin text. Nothing is drawn when ErrorFlag is set or there are no frequencies.
    ''' </summary>
    Private Sub PlotBode(ByRef a As BodeXY)

        If ErrorFlag = True Then Exit Sub

        Dim pobde_xy As New DataAndFrame

        PlotDataAndFrameInitial(pobde_xy)

        Dim No As Integer

        No = a.xFreq.Length - 1

        If No < 0 Then Exit Sub

        pobde_xy.Dot = a.Dot

        pobde_xy.LabelCaption = a.LabelCaption

        pobde_xy.LabelX = a.LabelX

        pobde_xy.iNo = No

        ReDim pobde_xy.x(No)

        ReDim pobde_xy.y(No)

        pobde_xy.xl = a.xl

        pobde_xy.x0 = a.x0

        pobde_xy.yl = a.ylMag

        pobde_xy.y0 = a.y0

        pobde_xy.SkipXSearch = False

        pobde_xy.ipx = a.ipx

        pobde_xy.nXmax = a.nXmax

        pobde_xy.nXmin = a.nXmin

        pobde_xy.xLINEorLOG = a.xLINEorLOG

        ' Frequencies are copied element by element, so the in-place log conversion in
        ' PlotDataAndFrameDot leaves a.xFreq unchanged.
        For Ni = 0 To No

            pobde_xy.x(Ni) = a.xFreq(Ni)

        Next

        pobde_xy.LabelY = a.LabelM

        pobde_xy.ipy = a.ipMag

        pobde_xy.nYmax = a.nMmax

        pobde_xy.nYmin = a.nMmin

        pobde_xy.yLINEorLOGorDB = a.yLINEorLOGorDB

        For Ni = 0 To No

            pobde_xy.y(Ni) = a.yHcom(Ni).Magnitude

        Next

        pobde_xy.LabelCaption = a.LabelCaption

        pobde_xy.CaptionX = a.captionX
        pobde_xy.CaptionY = a.captionY

        PlotDataAndFrameDot(pobde_xy)

        ' The x values were already converted by the magnitude call. The phase call must therefore
        ' reuse that range and skip the conversion, or a log axis would take the log twice.
        pobde_xy.SkipXSearch = True

        pobde_xy.LabelY = "Phase"
        pobde_xy.LabelY = a.LabelP

        ' Phase is always on a linear axis, whatever scale the magnitude used.
        pobde_xy.yLINEorLOGorDB = "LINE"


        pobde_xy.ipy = a.ipPhase

        pobde_xy.nYmax = a.nPmax

        pobde_xy.nYmin = a.nPmin

        ' Places the phase chart below the magnitude chart, ylPhase + 40 px lower, ylPhase high.
        pobde_xy.y0 = a.y0 + a.ylPhase + 40
        pobde_xy.yl = a.ylPhase

        For Ni = 0 To No

            ' The y array is overwritten with each phase angle in radians divided by deg2pi.
            pobde_xy.y(Ni) = a.yHcom(Ni).Phase / deg2pi

        Next

        PlotDataAndFrameDot(pobde_xy)

        ' Called after the phase chart, so Pp.py0 is the phase chart's bottom edge and the text
        ' lands beneath it.
        If a.Margin = True Then PlotPrintPMGM(pobde_xy, a)

    End Sub

    ''' <summary>
    ''' Writes the crossover frequencies and margins of a as two blue lines under the chart whose
    ''' mapping Pp holds. Both lines start at the chart's left edge, the first 14 px and the second
    ''' 28 px below its bottom.
    ''' </summary>
    Private Sub PlotPrintPMGM(ByRef Pp As DataAndFrame, ByRef a As BodeXY)

        Dim s As String

        Dim ss, yn As Double

        Dim xs As Integer

        Dim Flag0, Flag1 As Boolean

        xs = 0

        ss = 14

        yn = Pp.py0 + ss

        s = "Wpc= " & V2StrAdj7(a.Wpc) & "  GM= " & V2StrAdj7(a.GM)

        PlotString(s, Pp.px0, yn, ss, Color.Blue)

        yn = Pp.py0 + ss * 2

        s = "Wgc= " & V2StrAdj7(a.Wgc) & "  PM= " & V2StrAdj7(a.PM)

        PlotString(s, Pp.px0, yn, ss, Color.Blue)

    End Sub

    ''' <summary>
    ''' Plots the points of a.p as an x-y trace on linear axes through PlotDataAndFrameDot. It can
    ''' also add the RMS value to the caption and draw the individual points afterwards.
    ''' </summary>
    Private Sub PlotXYTrace(ByRef a As xyAxisx)

        ' If fewer than 20 points lie beyond a.iNo, all points are plotted. Example: No = 105 and
        ' iNo = 90 give 15, so iNo becomes 105 and all 106 points are drawn; with iNo = 50, only
        ' points 0 to 50 are drawn.
        If a.No - a.iNo < 20 Then a.iNo = a.No

        ' No = -1 means an empty trace.
        If a.No = -1 Then Exit Sub

        If FlagResult = FlagResults.Complex Then Exit Sub

        If a.PlotYes = False Then Exit Sub

        Dim TraceXY As New DataAndFrame

        PlotDataAndFrameInitial(TraceXY)

        Dim No As Integer

        No = a.No

        If No > a.iNo Then No = a.iNo

        TraceXY.iNo = No

        ReDim TraceXY.x(No)

        ReDim TraceXY.y(No)

        TraceXY.x0 = a.x0

        TraceXY.xl = a.xl

        TraceXY.ipx = a.ipx

        TraceXY.y0 = a.y0

        TraceXY.yl = a.yl

        TraceXY.ipy = a.ipy

        TraceXY.nXmax = a.nXmax

        TraceXY.nXmin = a.nXmin

        TraceXY.nYmax = a.nYmax

        TraceXY.nYmin = a.nYmin

        TraceXY.xLINEorLOG = "LINE"

        TraceXY.yLINEorLOGorDB = "LINE"

        For i = 0 To No

            TraceXY.x(i) = a.p(i).X

            TraceXY.y(i) = a.p(i).Y

        Next
        TraceXY.LabelCaption = a.LabelCaption

        ' The RMS text is appended only when RmsYN is set and the value is nonzero.
        If a.RMS <> 0 And a.RmsYN Then TraceXY.LabelCaption = TraceXY.LabelCaption & "    Rms= " & V2StrAdj7(a.RMS)

        TraceXY.ColorTrace = a.TraceColor

        TraceXY.ColorFrame = a.xyColor

        TraceXY.CaptionX = a.captionX

        TraceXY.CaptionY = a.captionY

        TraceXY.LabelX = a.LabelX

        TraceXY.LabelY = a.LabelY

        PlotDataAndFrameDot(TraceXY)

        ' Runs after plotting, so TraceXY already holds the pixel mapping used for the trace.
        If a.StepPoints = True Then PlotXYPoints(TraceXY, a)

    End Sub

End Class
