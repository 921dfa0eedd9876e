' Draws root-locus and Nyquist plots of a transfer function parsed from a.HsString into an
' NDPolynomial with numerator N and denominator D, and marks characteristic points of a response
' curve. The root locus steps the gain k and finds the roots of D + k·N at each step. It reorders
' those roots by nearest-neighbour matching so each row index follows one branch, and bisects
' between steps to add the gain where a branch leaves or joins the real axis or crosses the
' imaginary axis. The Nyquist path samples Hs along the jω axis and detours around poles on that
' axis with a small arc. Both fill the class-level Rdata and rDataNo, set a.FlagHadData so later
' calls redraw from that buffer, and overlay axes and pole and zero markers.
Imports MathNet.Numerics

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Each available point gets a red dot and a text line under the plot origin; a field equal to
    ''' EmptyD is skipped, and each ctXX uses ctXXM as its y value. Data maps to pixels as px0 + (x
    ''' - pxMin)·pxRatio and py0 - (y - pyMin)·pyRatio, the minus turning upward data into downward
    ''' screen rows.
    ''' </summary>
    Private Sub PlotXYPoints(ByRef Pp As DataAndFrame, ByRef a As xyAxisx)
        Dim x As Double, y As Double
        Dim tLine As Integer = 0
        ' tLine counts labels drawn so far, so the first label sits at py0 + 14 and each next one
        ' 14 lower.
        Dim tStep As Double = 14

        If (a.ct01 <> EmptyD) Then
            x = Pp.px0 + (a.ct01 - Pp.pxMin) * Pp.pxRatio
            y = Pp.py0 - (a.ct01M - Pp.pyMin) * Pp.pyRatio
            PlotFillCircle(x, y, 2, Color.Red)
            tLine += 1
            y = Pp.py0 + tLine * tStep
            PlotString("t0.1 =" & V2StrAdj7(a.ct01), Pp.px0, y, tStep, Color.Blue)
        End If
        If (a.ct05 <> EmptyD) Then
            x = Pp.px0 + (a.ct05 - Pp.pxMin) * Pp.pxRatio
            y = Pp.py0 - (a.ct05M - Pp.pyMin) * Pp.pyRatio
            PlotFillCircle(x, y, 2, Color.Red)
            tLine += 1
            y = Pp.py0 + tLine * tStep
            PlotString("t0.5 =" & V2StrAdj7(a.ct05), Pp.px0, y, tStep, Color.Blue)
        End If

        If (a.ct09 <> EmptyD) Then
            x = Pp.px0 + (a.ct09 - Pp.pxMin) * Pp.pxRatio
            y = Pp.py0 - (a.ct09M - Pp.pyMin) * Pp.pyRatio
            PlotFillCircle(x, y, 2, Color.Red)
            tLine += 1
            y = Pp.py0 + tLine * tStep
            PlotString("t0.9 =" & V2StrAdj7(a.ct09), Pp.px0, y, tStep, Color.Blue)
        End If

        If (a.ct001 <> EmptyD) Then
            x = Pp.px0 + (a.ct001 - Pp.pxMin) * Pp.pxRatio
            y = Pp.py0 - (a.ct001M - Pp.pyMin) * Pp.pyRatio
            PlotFillCircle(x, y, 2, Color.Red)
            tLine += 1
            y = Pp.py0 + tLine * tStep
            PlotString("tstable =" & V2StrAdj7(a.ct001), Pp.px0, y, tStep, Color.Blue)
        End If

        If (a.ctp <> EmptyD) Then
            x = Pp.px0 + (a.ctp - Pp.pxMin) * Pp.pxRatio
            y = Pp.py0 - (a.ctpM - Pp.pyMin) * Pp.pyRatio
            PlotFillCircle(x, y, 2, Color.Red)
            tLine += 1
            y = Pp.py0 + tLine * tStep
            PlotString("tp =" & V2StrAdj7(a.ctp) & "   M= " & V2StrAdj7(a.ctpM), Pp.px0, y, tStep, Color.Blue)
        End If

        ' MaxMinNo is the last used index of MaxMin, -1 meaning none; every extremum gets a dot
        ' but only MaxMin(0) gets a label.
        If (a.MaxMinNo > -1) Then
            For i = 0 To a.MaxMinNo
                x = Pp.px0 + (a.MaxMin(i).X - Pp.pxMin) * Pp.pxRatio
                y = Pp.py0 - (a.MaxMin(i).Y - Pp.pyMin) * Pp.pyRatio
                PlotFillCircle(x, y, 2, Color.Red)
                If (i = 0) Then
                    tLine += 1
                    y = Pp.py0 + tLine * tStep
                    PlotString("tp =" & V2StrAdj7(a.MaxMin(0).X) & "   M= " & V2StrAdj7(a.MaxMin(0).Y), Pp.px0, y, tStep, Color.Blue)
                End If
            Next
        End If

    End Sub
    ''' <summary>
    ''' Compares newRdata (gain k2) with the stored previous set and, when a branch changed kind,
    ''' bisects the gain and appends the root set found there to rData. eType 1 means a root left
    ''' the real axis, 2 that it reached it, and 3 that its real part changed sign. Only the first
    ''' changed branch found is handled per call.
    ''' </summary>
    Private Sub PlotRLocusInsertBreakPoint(ByVal Hs As NDPolynomial, ByVal k1 As Double, ByVal k2 As Double, ByRef branch As Integer, ByRef rdataNo As Integer, ByRef rData(,) As Double, ByRef newRdata(,) As Double, ByRef a As xyAxisx)
        ' k1 and k2 are already known

        Dim rootI As Integer, i As Integer, k As Integer, eType As Integer
        Dim ei As Double, newPq As Polynomial
        Dim oldListD(,) As Double, newListD(,) As Double, oneListD(,) As Double, NewLeadList(,) As Double

        ' Static, so the last root set survives between calls and serves as the reference the next
        ' step is compared with.
        Static rLeadOld(rBranch, 1) As Double

        ' PlotRLocus passes kValue - dk, which is exactly 0 on its first step, so that call only
        ' seeds rLeadOld with the set passed in.
        If (k1 = 0.0) Then
            'this is initial startup,so the first k=0 case , true start point
            rLeadOld = newRdata.Clone ' initilization,update this list to those of 
            Exit Sub
        End If

        ' The GoTo leaves i naming the changed branch, which the bisection reads. For eType 3, a
        ' sign flip between two real parts both within 1e-8 of zero is not counted.
        For i = 0 To rBranch
            If (rLeadOld(i, 1) = 0.0 And newRdata(i, 1) <> 0.0) Then
                eType = 1
                GoTo gotType
            ElseIf (rLeadOld(i, 1) <> 0.0 And newRdata(i, 1) = 0.0) Then
                eType = 2
                GoTo gotType
            ElseIf (rLeadOld(i, 0) > 0.0 And newRdata(i, 0) < 0.0 And (Math.Abs(rLeadOld(i, 0)) > 0.00000001 Or Math.Abs(newRdata(i, 0)) > 0.00000001)) Then
                eType = 3
                GoTo gotType
            ElseIf (rLeadOld(i, 0) < 0.0 And newRdata(i, 0) > 0.0 And (Math.Abs(rLeadOld(i, 0)) > 0.00000001 Or Math.Abs(newRdata(i, 0)) > 0.00000001)) Then
                eType = 3
                GoTo gotType
            End If
        Next
        ' No change: the new set becomes the reference and nothing is inserted.
        rLeadOld = newRdata.Clone
        Exit Sub

gotType:
        ReDim oldListD(rBranch, 1) : ReDim newListD(rBranch, 1) : ReDim oneListD(rBranch, 1) : ReDim NewLeadList(rBranch, 1)


        ' oldListD and newListD hold the roots at bracket ends k1 and k2; NewLeadList starts from
        ' the old set so matching follows branch order.
        oldListD = rLeadOld.Clone
        newListD = newRdata.Clone
        NewLeadList = rLeadOld.Clone

        ' Each pass halves [k1, k2], so ei settles on the switching gain well before the last
        ' pass. Example: k1 = 1, k2 = 2 gives ei = 1.5; if branch i is still real there like the
        ' old set, k1 becomes 1.5 and the next ei is 1.75.
        For k = 0 To 100
            ei = (k1 + k2) / 2
            newPq = Hs.D + ei * Hs.N
            newPq.roots(oneListD)

            ' NewLeadList now holds the midpoint roots in branch order.
            Call PlotRLocusSearchData(rBranch, NewLeadList, oneListD) ' newLeadlist have already been set,

            ' The bracket end whose state for branch i agrees with the midpoint moves to ei; if
            ' neither agrees (a real part exactly 0 for eType 3), both ends stay put.
            If (eType = 1 Or eType = 2) Then
                If (oldListD(i, 1) = 0.0 And NewLeadList(i, 1) = 0.0) Or (oldListD(i, 1) <> 0.0 And NewLeadList(i, 1) <> 0.0) Then
                    oldListD = NewLeadList.Clone : k1 = ei
                ElseIf (newListD(i, 1) = 0.0 And NewLeadList(i, 1) = 0.0) Or (newListD(i, 1) <> 0.0 And NewLeadList(i, 1) <> 0.0) Then
                    newListD = NewLeadList.Clone : k2 = ei
                End If
            ElseIf (eType = 3) Then
                If (oldListD(i, 0) > 0 And NewLeadList(i, 0) > 0 Or oldListD(i, 0) < 0 And NewLeadList(i, 0) < 0) Then
                    oldListD = NewLeadList.Clone : k1 = ei
                ElseIf (newListD(i, 0) > 0 And NewLeadList(i, 0) > 0 Or newListD(i, 0) < 0 And NewLeadList(i, 0) < 0) Then
                    newListD = NewLeadList.Clone : k2 = ei
                End If
            End If
        Next
        ' The set at the final ei becomes an extra block of rBranch+1 rows, placed before the
        ' block the caller appends next.
        Call PlotRLocusFillOneStepkData(rBranch, rdataNo, rData, NewLeadList)
        ' The reference becomes the step's own set, not the midpoint set.
        rLeadOld = newRdata.Clone

        ' Imaginary-axis crossings are logged as "VariableName|gain", followed by "|(0,imag)" for
        ' each root whose real part is within 1e-5 of 0.
        If (eType = 3) Then
            CrossRealZeroKNo += 1
            CrossRealZeroK(CrossRealZeroKNo) = a.VariableName & "|" & V2String3p3U(ei).Trim
            For rootI = 0 To rBranch
                If (Math.Abs(NewLeadList(rootI, 0)) < 0.00001) Then
                    CrossRealZeroK(CrossRealZeroKNo) = CrossRealZeroK(CrossRealZeroKNo) & "|(0," & V2String3p3U(NewLeadList(rootI, 1)) & ")"
                End If
            Next
        End If


    End Sub
    ''' <summary>
    ''' Writes branch+1 rows starting at rdataNo+1 and leaves rdataNo on the last row written; rData
    ''' must already have room.
    ''' </summary>
    Private Sub PlotRLocusFillOneStepkData(ByRef branch As Integer, ByRef rdataNo As Integer, ByRef rData(,) As Double, ByRef newRdata(,) As Double)
        Dim rootI As Integer
        For rootI = 0 To branch
            rdataNo += 1

            rData(rdataNo, 0) = newRdata(rootI, 0)
            rData(rdataNo, 1) = newRdata(rootI, 1)

        Next
    End Sub
    ''' <summary>
    ''' Each row of rLead in turn takes the nearest test root not yet taken and is overwritten by
    ''' it. Earlier rows get first pick: with lead (0,0),(1,0) and test (0.9,0),(0.1,0), row 0 takes
    ''' (0.1,0) and row 1 then gets (0.9,0).
    ''' </summary>
    Private Sub PlotRLocusSearchData(ByRef branch As Integer, ByRef rLead(,) As Double, ByRef rTest(,) As Double)
        Dim rootI As Integer, rootJ As Integer, rootSelfRoot As Integer
        Dim rDistance As Double, rootDmin As Double
        Dim DBigDouble As Double = 100
        Dim OkFlag(branch) As Boolean
        For rootI = 0 To branch
            OkFlag(rootI) = False
            ' Clamping to ±100 in place keeps distances finite for roots running off far; the
            ' clamped values are what reach rLead.
            If (rTest(rootI, 0) > DBigDouble) Then rTest(rootI, 0) = DBigDouble
            If (rTest(rootI, 0) < -DBigDouble) Then rTest(rootI, 0) = -DBigDouble
            If (rTest(rootI, 1) > DBigDouble) Then rTest(rootI, 1) = DBigDouble
            If (rTest(rootI, 1) < -DBigDouble) Then rTest(rootI, 1) = -DBigDouble
        Next
        For rootI = 0 To branch
            rootSelfRoot = -1
            rootDmin = 10000000000.0 ' big number
            For rootJ = 0 To branch
                If (Not OkFlag(rootJ)) Then
                    rDistance = Math.Sqrt((rLead(rootI, 0) - rTest(rootJ, 0)) ^ 2 + (rLead(rootI, 1) - rTest(rootJ, 1)) ^ 2)
                    If (rDistance < rootDmin) Then
                        rootDmin = rDistance
                        rootSelfRoot = rootJ
                    End If

                End If
            Next
            ' rootSelfRoot stays -1 only when no distance beats 1e10 (e.g. NaN), and then the row
            ' keeps its previous root.
            If (rootSelfRoot <> -1) Then
                OkFlag(rootSelfRoot) = True
                rLead(rootI, 0) = rTest(rootSelfRoot, 0)
                rLead(rootI, 1) = rTest(rootSelfRoot, 1)
            End If

        Next

    End Sub

    ''' <summary>
    ''' Draws light grey axes through the origin across the range, then, in red at width 2 with the
    ''' frame off, crosses on the roots of D and rings on the roots of N.
    ''' </summary>
    Private Sub PlotRLocusExtra(ByRef a As xyAxisx, ByRef Pp As DataAndFrame)
        Dim xstep As Double, ystep As Double
        Dim PX0 As Double, py0 As Double
        Pp.FlagPlotFrame = False
        Pp.iNo = 1
        ReDim Pp.x(Pp.iNo) : ReDim Pp.y(Pp.iNo)
        Pp.ColorTrace = Color.LightGray

        Pp.x(0) = 0.0 : Pp.y(0) = Pp.nYmin : Pp.x(1) = 0.0 : Pp.y(1) = Pp.nYmax
        PlotDataAndFrameDot(Pp)
        Pp.x(0) = Pp.nXmin : Pp.y(0) = 0.0 : Pp.x(1) = Pp.nXmax : Pp.y(1) = 0.0
        PlotDataAndFrameDot(Pp)

        Dim ParNumLeadZero As Integer = -1

        Pp.ColorTrace = Color.Red
        Pp.WidthTrace = 2
        Dim nDpoly As New NDPolynomial(a.HsString)
        ' Degree - 1 is the last root index; -1 means D is a constant with no roots.
        ParNumLeadZero = nDpoly.D.p.Degree - 1

        If (ParNumLeadZero = -1) Then
        Else
            Dim rD As Polynomial
            Dim pD(,) As Double
            ReDim pD(ParNumLeadZero, 1) : rD = nDpoly.D
            rD.roots(pD)
            ' xstep is a.xl per unit of x range, so PX0 and py0 are 4 such steps in data units and
            ' markers keep their size when zooming. Example: xl 400 over -10..10 gives xstep 20
            ' and PX0 0.2.
            xstep = a.xl / (Pp.nXmax - Pp.nXmin) : ystep = a.yl / (Pp.nYmax - Pp.nYmin)
            PX0 = 4 / xstep : py0 = 4 / ystep

            ' Each cross is two diagonal segments through the pole.
            For j = 0 To ParNumLeadZero
                Pp.x(0) = pD(j, 0) + PX0
                Pp.y(0) = pD(j, 1) + py0
                Pp.x(1) = pD(j, 0) - PX0
                Pp.y(1) = pD(j, 1) - py0
                PlotDataAndFrameDot(Pp)
                Pp.x(0) = pD(j, 0) - PX0
                Pp.y(0) = pD(j, 1) + py0
                Pp.x(1) = pD(j, 0) + PX0
                Pp.y(1) = pD(j, 1) - py0
                PlotDataAndFrameDot(Pp)
            Next
        End If

        ParNumLeadZero = nDpoly.N.p.Degree - 1
        If (ParNumLeadZero = -1) Then
        Else
            Dim rD As Polynomial
            Dim pD(,) As Double
            ReDim pD(ParNumLeadZero, 1) : rD = nDpoly.N
            rD.roots(pD)
            ' 37 points (0 to 36, i·10 scaled by Deg2pi) trace a closed ring of half-sizes PX0 and
            ' py0 around each zero.
            Pp.iNo = 360 / 10
            ReDim Pp.x(Pp.iNo) : ReDim Pp.y(Pp.iNo)
            For j = 0 To ParNumLeadZero
                For i As Integer = 0 To 360 / 10
                    Pp.x(i) = pD(j, 0) + PX0 * Math.Cos(i * 10 * Deg2pi)
                    Pp.y(i) = pD(j, 1) + py0 * Math.Sin(i * 10 * Deg2pi)
                Next
                PlotDataAndFrameDot(Pp)
            Next

        End If

        Pp.WidthTrace = 1
    End Sub
    ''' <summary>
    ''' Sets Rdata up as blocks of rBranch+1 rows, one block per root set. At each of kstep+1 gains
    ''' (dk, 2·dk, ...) it matches the new roots to the previous set, may insert a break-point
    ''' block, and appends the step's set.
    ''' </summary>
    Private Sub PlotRLocus(ByRef a As xyAxisx)
        Dim kValue As Double
        Dim rootI As Integer
        Dim rIn As Integer
        Dim FakeP As DataAndFrame
        Dim oldList(,) As Double, newList(,) As Double

        a.PlotYes = True
        ' With FlagHadData set, Rdata, rDataNo, rBranch and the rx/ry bounds left by the earlier
        ' computation are redrawn without recomputing.
        If (a.FlagHadData = True) Then
            ' don't make again
        Else
            rDataNo = -1
            Dim nDpoly As New NDPolynomial(a.HsString)
            ' One branch per root of D; rBranch is the last branch index.
            rBranch = nDpoly.D.p.Degree - 1
            ' Room for the first roots and, at each of the kstep + 1 gains, a break-point set and
            ' the step's own set.
            ReDim Rdata((2 * a.kstep + 3) * (rBranch + 1), 1)
            ReDim oldList(rBranch, 1) : ReDim newList(rBranch, 1)
            Dim pDD As Polynomial
            ' The roots at k = 0, the poles, form the first block.
            pDD = nDpoly.D : pDD.roots(oldList)

            Call PlotRLocusFillOneStepkData(rBranch, rDataNo, Rdata, oldList)
            kValue = 0.0

            For kStep = 0 To a.kstep
                kValue = kValue + a.dk
                pDD = nDpoly.D + nDpoly.N * kValue
                pDD.roots(newList)

                ' oldList is overwritten with newList in branch order, so it is both this step's
                ' result and the next step's reference.
                Call PlotRLocusSearchData(rBranch, oldList, newList)

                ' The bracket is the previous and the current gain.
                Call PlotRLocusInsertBreakPoint(nDpoly, kValue - a.dk, kValue, rBranch, rDataNo, Rdata, oldList, a)

                Call PlotRLocusFillOneStepkData(rBranch, rDataNo, Rdata, oldList)


            Next
            rxmax = -10000000000.0 : rxmin = 10000000000.0 : rymax = -10000000000.0 : rymin = 10000000000.0

            For rIn = 0 To rDataNo
                If (Rdata(rIn, 0) < rxmin) Then rxmin = Rdata(rIn, 0)
                If (Rdata(rIn, 0) > rxmax) Then rxmax = Rdata(rIn, 0)
                If (Rdata(rIn, 1) < rymin) Then rymin = Rdata(rIn, 1)
                If (Rdata(rIn, 1) > rymax) Then rymax = Rdata(rIn, 1)
            Next
            ' The plot range comes from the axis settings.
            rxmax = a.nXmax : rxmin = a.nXmin : rymax = a.nYmax : rymin = a.nYmin

        End If
        Call PlotDataAndFrameInitial(FakeP)
        FakeP.xLINEorLOG = "LINE" : FakeP.yLINEorLOGorDB = "LINE"
        FakeP.x0 = a.x0 : FakeP.xl = a.xl : FakeP.ipx = a.ipx
        FakeP.y0 = a.y0 : FakeP.yl = a.yl : FakeP.ipy = a.ipy
        FakeP.nXmax = rxmax : FakeP.nXmin = rxmin : FakeP.nYmax = rymax : FakeP.nYmin = rymin
        ' Overlays are drawn before the branches.
        Call PlotRLocusExtra(a, FakeP)
        a.FlagHadData = True

        If (rDataNo < 0) Then Exit Sub
        Dim newNo As Integer
        newNo = a.kstep
        ReDim FakeP.x(newNo) : ReDim FakeP.y(newNo)
        For rootI = 0 To rBranch
            FakeP.iNo = newNo
            For i = 0 To newNo
                ' Row i·(rBranch+1)+rootI is branch rootI in block i, and inserted blocks keep
                ' this alignment; with two roots (rBranch 1), i = 3 and rootI = 1 give row 7. Only
                ' the first kstep+1 blocks are read.
                rIn = i * (rBranch + 1) + rootI
                ' A branch stops at its first point outside the range; iNo = i - 1 keeps only the
                ' points before it.
                If (Rdata(rIn, 0) > rxmax Or Rdata(rIn, 0) < rxmin Or Rdata(rIn, 1) > rymax Or Rdata(rIn, 1) < rymin) Then
                    FakeP.iNo = i - 1 : Exit For
                Else
                    FakeP.x(i) = Rdata(rIn, 0) : FakeP.y(i) = Rdata(rIn, 1)
                End If
            Next

            ' A trace needs at least two points.
            If (FakeP.iNo < 1) Then Continue For
            ' The frame is requested only with the last branch.
            If (rootI = rBranch) Then FakeP.FlagPlotFrame = True Else FakeP.FlagPlotFrame = False
            FakeP.LabelCaption = a.HsString & " : rLocus"
            FakeP.ColorTrace = a.TraceColor
            FakeP.ColorFrame = a.xyColor

            FakeP.CaptionX = a.captionX : FakeP.CaptionY = a.captionY : FakeP.LabelX = a.LabelX : FakeP.LabelY = a.LabelY
            PlotDataAndFrameDot(FakeP)
        Next
    End Sub
    ''' <summary>
    ''' Draws grey axes, red crosses 3 steps in size on the poles, and a light pink unit circle when
    ''' the x range passes 1. Adds red rings around the zeros and a small black ring at -1+0j, the
    ''' critical point of the Nyquist criterion.
    ''' </summary>
    Private Sub PlotNyquistExtra(ByRef a As xyAxisx, ByRef Pp As DataAndFrame)
        Dim xstep As Double, ystep As Double
        Dim PX0 As Double, py0 As Double
        Pp.FlagPlotFrame = False
        Pp.iNo = 1
        ReDim Pp.x(Pp.iNo) : ReDim Pp.y(Pp.iNo)
        Pp.ColorTrace = Color.LightGray

        Pp.x(0) = 0.0 : Pp.y(0) = Pp.nYmin : Pp.x(1) = 0.0 : Pp.y(1) = Pp.nYmax
        PlotDataAndFrameDot(Pp)
        Pp.x(0) = Pp.nXmin : Pp.y(0) = 0.0 : Pp.x(1) = Pp.nXmax : Pp.y(1) = 0.0
        PlotDataAndFrameDot(Pp)

        Dim ParNumLeadZero As Integer = -1

        Pp.ColorTrace = Color.Red
        Pp.WidthTrace = 2
        Dim nDpoly As New NDPolynomial(a.HsString)
        ParNumLeadZero = nDpoly.D.p.Degree - 1

        If (ParNumLeadZero = -1) Then
        Else
            Dim rD As Polynomial
            Dim pD(,) As Double
            ReDim pD(ParNumLeadZero, 1) : rD = nDpoly.D
            rD.roots(pD)
            xstep = a.xl / (Pp.nXmax - Pp.nXmin) : ystep = a.yl / (Pp.nYmax - Pp.nYmin)
            PX0 = 3 / xstep : py0 = 3 / ystep

            For j = 0 To ParNumLeadZero
                Pp.x(0) = pD(j, 0) + PX0
                Pp.y(0) = pD(j, 1) + py0
                Pp.x(1) = pD(j, 0) - PX0
                Pp.y(1) = pD(j, 1) - py0
                PlotDataAndFrameDot(Pp)
                Pp.x(0) = pD(j, 0) - PX0
                Pp.y(0) = pD(j, 1) + py0
                Pp.x(1) = pD(j, 0) + PX0
                Pp.y(1) = pD(j, 1) - py0
                PlotDataAndFrameDot(Pp)
            Next
        End If
        ' 361 points close the unit circle with i scaled by Deg2pi; the later 37-point rings reuse
        ' these arrays with iNo = 36.
        Pp.iNo = 360
        ReDim Pp.x(Pp.iNo) : ReDim Pp.y(Pp.iNo)

        If (a.nXmax > 1.0) Then
            Pp.ColorTrace = Color.LightPink
            For i = 0 To 360
                Pp.x(i) = Math.Cos(i * Deg2pi)
                Pp.y(i) = Math.Sin(i * Deg2pi)
            Next
            PlotDataAndFrameDot(Pp)
        End If


        Pp.ColorTrace = Color.Red
        Pp.iNo = 36
        ParNumLeadZero = nDpoly.N.p.Degree - 1
        If (ParNumLeadZero = -1) Then
        Else

            Dim rD As Polynomial
            Dim pD(,) As Double
            ReDim pD(ParNumLeadZero, 1) : rD = nDpoly.N
            rD.roots(pD)

            For j = 0 To ParNumLeadZero
                For i As Integer = 0 To 360 / 10
                    Pp.x(i) = pD(j, 0) + PX0 * Math.Cos(i * 10 * Deg2pi)
                    Pp.y(i) = pD(j, 1) + py0 * Math.Sin(i * 10 * Deg2pi)
                Next
                PlotDataAndFrameDot(Pp)
            Next

        End If
        Pp.ColorTrace = Color.Black
        For i As Integer = 0 To 360 / 10
            ' The ring is half the marker size, centred on -1.
            Pp.x(i) = -1.0 + PX0 / 2 * Math.Cos(i * 10 * Deg2pi)
            Pp.y(i) = 0.0 + py0 / 2 * Math.Sin(i * 10 * Deg2pi)
        Next
        PlotDataAndFrameDot(Pp)

        Pp.WidthTrace = 1
    End Sub
    ''' <summary>
    ''' Appends 721 points of Hs on a half circle of radius dDelta around the pole at jw. The angle
    ''' i/resolution, scaled by Deg2pi, runs -90 to +90, so the path goes from jw - dDelta to jw +
    ''' dDelta through the right of the pole without touching it. The class-level Rdata must have
    ''' 721 free rows.
    ''' </summary>
    Private Sub PlotNyquistInsertNearPole(ByRef rDataNo As Integer, ByVal jw As Double, ByVal Hs As NDPolynomial)
        Dim dDelta As Double = 0.00001, i As Integer, resolution As Integer = 4
        Dim sTest As Complex32, HTest As Complex32
        For i = -90 * resolution To 90 * resolution
            sTest = New Complex32(dDelta * Math.Cos(i * Deg2pi / resolution), jw + dDelta * Math.Sin(i * Deg2pi / resolution))
            HTest = Hs.s2jOmega(sTest)
            rDataNo += 1
            Rdata(rDataNo, 0) = HTest.Real : Rdata(rDataNo, 1) = HTest.Imaginary
        Next
    End Sub
    ''' <summary>
    ''' Samples Hs along the jω axis with arcs at imaginary-axis poles, applies an optional time
    ''' delay, plots the curve with far points pulled in to radius nXmax, then draws overlays on
    ''' top.
    ''' </summary>
    Private Sub PlotNyquist(ByRef a As xyAxisx)
        Dim OmegaStart As Double, OmegaEnd As Double, OmegaStep As Integer, Omega As Double, OmegaChageStep As Double
        Dim i As Integer, k As Integer, FlagInsertNearPole As Boolean
        Dim Hs As NDPolynomial, ParNumLeadZero As Integer
        Dim PpJomiga As Complex32
        Dim PoJOmegaNo As Integer
        Dim dPoJomega() As Double
        Dim DD As Double
        Dim FakeP As DataAndFrame

        a.PlotYes = True
        If (a.FlagHadData = True) Then
            ' don't make again
        Else
            rDataNo = -1

            Hs = New NDPolynomial(a.HsString)
            ' The default sweep runs ω from -100 to 100 in 2000 steps of 0.1.
            OmegaStart = -100 : OmegaEnd = 100 : OmegaStep = 2000
            Omega = OmegaStart

            OmegaChageStep = 0.1
            FlagInsertNearPole = False

            ' "SWEEPW|start|end|steps", first token in any case, overrides the fields given, and
            ' the step becomes (end - start)/steps; "sweepw|-10|10|400" gives 0.05.
            If (a.SweepString <> "") Then
                Dim saS() As String
                saS = Split(a.SweepString, "|")

                If (saS(0).ToUpper = "SWEEPW") Then
                    If (saS.Length > 1) Then OmegaStart = Val(saS(1))
                    If (saS.Length > 2) Then OmegaEnd = Val(saS(2))
                    If (saS.Length > 3) Then OmegaStep = Val(saS(3))
                    Omega = OmegaStart
                    OmegaChageStep = (OmegaEnd - OmegaStart) / OmegaStep
                End If
            End If


            ' Up to 21 imaginary-axis pole frequencies; unused slots hold EmptyD.
            ReDim dPoJomega(20)
            For i = 0 To 20
                dPoJomega(i) = EmptyD
            Next

            ParNumLeadZero = Hs.D.p.Degree - 1

            If (ParNumLeadZero = -1) Then
            Else
                Dim rD As Polynomial
                Dim pD(,) As Double
                ReDim pD(ParNumLeadZero, 1) : rD = Hs.D
                rD.roots(pD)
                PoJOmegaNo = -1
                For i = 0 To ParNumLeadZero
                    Debug.Print("i=== " & pD(i, 0) & "    " & pD(i, 1))
                    ' A pole whose real part is within 1e-8 of 0 counts as on the jω axis, and its
                    ' imaginary part is stored.
                    If (Math.Abs(pD(i, 0)) < 0.00000001) Then
                        PoJOmegaNo += 1
                        dPoJomega(PoJOmegaNo) = pD(i, 1)
                        Debug.Print("i=== " & i & "  pOnjWNo=== " & PoJOmegaNo & "   " & dPoJomega(PoJOmegaNo))
                    End If
                Next
            End If

            ' Room for every sample and the 721-point arc about each pole on the jω axis.
            ReDim Rdata(OmegaStep + 1 + (PoJOmegaNo + 2) * 721, 1)
            FlagInsertNearPole = False
            For k = 0 To OmegaStep
                If (PoJOmegaNo = -1) Then
                Else
                    For i = 0 To PoJOmegaNo
                        ' A sample within 1e-5 of a pole is not evaluated, and the GoTo jumps
                        ' straight to the arc. A pole strictly between this sample and the next
                        ' gets its arc after this sample is stored. Either way i keeps the pole's
                        ' index for gotPole.
                        If (Math.Abs(dPoJomega(i) - Omega) < 0.00001) Then
                            ' this means Omega = jw, leading 0 . throuth pole at jw, then, insert virtual near point
                            FlagInsertNearPole = True
                            GoTo gotPole
                        ElseIf (dPoJomega(i) > Omega And dPoJomega(i) < Omega + OmegaChageStep) Then
                            FlagInsertNearPole = True
                            Exit For
                        End If
                    Next
                End If
                PpJomiga = Hs.s2jOmega(Omega)
                rDataNo += 1
                If (a.TimeDelay <> 0.0) Then
                    ' This multiplies by a unit-magnitude factor, which rotates each sample by
                    ' -TimeDelay*Omega (a lag) and leaves its magnitude unchanged.
                    Dim DjOmegaExp As New Complex32(Math.Cos(a.TimeDelay * Omega), -Math.Sin(a.TimeDelay * Omega))
                    PpJomiga *= DjOmegaExp
                End If

                Rdata(rDataNo, 0) = PpJomiga.Real : Rdata(rDataNo, 1) = PpJomiga.Imaginary

gotPole:
                If (FlagInsertNearPole = True) Then
                    Call PlotNyquistInsertNearPole(rDataNo, dPoJomega(i), Hs)
                    FlagInsertNearPole = False
                End If
                Omega += OmegaChageStep
            Next
            ' The plot range comes from the axis settings.
            rxmax = a.nXmax : rxmin = a.nXmin : rymax = a.nYmax : rymin = a.nYmin
        End If
        Call PlotDataAndFrameInitial(FakeP)
        FakeP.xLINEorLOG = "LINE" : FakeP.yLINEorLOGorDB = "LINE"
        FakeP.x0 = a.x0 : FakeP.xl = a.xl : FakeP.ipx = a.ipx
        FakeP.y0 = a.y0 : FakeP.yl = a.yl : FakeP.ipy = a.ipy
        FakeP.nXmax = rxmax : FakeP.nXmin = rxmin : FakeP.nYmax = rymax : FakeP.nYmin = rymin
        a.FlagHadData = True
        If (rDataNo < 0) Then Exit Sub
        Dim newNo As Integer
        newNo = rDataNo
        ReDim FakeP.x(newNo) : ReDim FakeP.y(newNo)
        FakeP.iNo = newNo
        For i = 0 To newNo
            ' Points farther than nXmax from the origin move radially onto that radius: (300, 400)
            ' with nXmax 10 has DD 500 and becomes (6, 8).
            DD = Math.Sqrt(Rdata(i, 0) ^ 2 + Rdata(i, 1) ^ 2)
            If (DD > FakeP.nXmax) Then
                FakeP.x(i) = Rdata(i, 0) * (FakeP.nXmax) / DD
                FakeP.y(i) = Rdata(i, 1) * (FakeP.nXmax) / DD
                DD = Math.Sqrt(FakeP.x(i) ^ 2 + FakeP.y(i) ^ 2)
            Else
                FakeP.x(i) = Rdata(i, 0) : FakeP.y(i) = Rdata(i, 1)
            End If


        Next
        FakeP.LabelCaption = a.HsString & " : L(s)"
        FakeP.ColorTrace = a.TraceColor
        FakeP.ColorFrame = a.xyColor
        FakeP.CaptionX = a.captionX : FakeP.CaptionY = a.captionY : FakeP.LabelX = a.LabelX : FakeP.LabelY = a.LabelY
        ' The whole sweep, arcs included, is one trace in Rdata order.
        PlotDataAndFrameDot(FakeP)

        ' Overlays are drawn after the curve and reuse FakeP's arrays.
        Call PlotNyquistExtra(a, FakeP)
    End Sub

End Class
