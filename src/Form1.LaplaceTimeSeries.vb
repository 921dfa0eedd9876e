' Sets up plot descriptors from a parameter string and runs a circuit's Laplace analysis one time
' interval at a time. PlotAllInitial resets a descriptor to its defaults. PlotBodeInitial and
' PlotXYTraceInitial then split a.Parameter at commas into entries, and each entry at "|" into a
' keyword and its arguments. The time-series routines build an array of time marks and back up the
' elements once. For each interval they modify the elements at its mark, run node analysis, store
' the interval's slice of each PLOTXY trace and call LaplaceGetCLInitial before restoring the
' elements. AllPlot draws everything at the end.
Imports MathNet.Numerics.LinearAlgebra.Double
Imports MathNet.Numerics.LinearAlgebra
Imports MathNet.Numerics
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Resets the Bode fields, then applies each keyword entry. Example: "M|0|10|5|dB" gives nMmin
    ''' 0, nMmax 10, ipMag 5, the DB scale and the label "M(dB)". PlotYes becomes True only at the
    ''' end, and only for type BODY.
    ''' </summary>
    Private Sub PlotBodeInitial(ByRef a As SuDeclare.BodeXY)

        a.PlotYes = False
        a.TraceColor = Color.Blue
        a.xyColor = Color.DarkGreen
        a.x0 = 360
        a.y0 = 200
        a.xl = 0
        a.yl = 0
        a.ylMag = 100
        a.ylPhase = 100
        a.ipMag = 1
        a.ipdB = 1
        a.ipPhase = 1
        a.ipx = 1
        a.yLINEorLOGorDB = "LINE"
        a.xLINEorLOG = "LINE"
        a.LabelM = "Mag"
        a.LabelP = "degree"
        a.LabelX = "Omega"
        a.SweepString = ""
        a.captionX = 0
        a.captionY = 0

        a.Margin = False
        a.Nyquist = False
        a.Dot = False

        ' With an empty Parameter the defaults stay, and PlotYes stays False even for type BODY,
        ' because the check at the end is never reached.
        If a.Parameter = "" Then Exit Sub

        ' Keywords are compared upper-cased and trimmed, while arguments are used as written.
        Dim parts As String() = Split(a.Parameter, ",")
        For d = 0 To parts.Length - 1
            Debug.Print("  d=== " & parts(d))
            Dim parts1 As String() = Split(parts(d), "|")
            Dim Mark As String = parts1(0).ToUpper.Trim

            Select Case Mark
                Case "DOT"
                    a.Dot = True
                Case "PM", "GM", "WPC", "WGC", "STABILITY", "MARGIN"
                    a.Margin = True
                Case "CAPTIONXY"
                    If parts1.Length > 1 Then a.captionX = SuFunction.String2Value(parts1(1))
                    If parts1.Length > 2 Then a.captionY = SuFunction.String2Value(parts1(2))

                Case "SWEEPW", "SWEEPF"
                    ' The whole entry, keyword included, is kept as SweepString for later parsing.
                    a.SweepString = parts(d)

                Case "T", "TEXT", "LABEL"
                    a.LabelX = parts1(1)
                    If parts1.Length > 2 Then a.LabelM = parts1(2)
                    If parts1.Length > 3 Then a.LabelP = parts1(3)


                ' The second field sets both yl and ylMag. A phase length is taken only when the
                ' entry has exactly four fields.
                Case "L", "LENGTH"
                    a.xl = parts1(1)
                    a.ylMag = parts1(2)
                    a.yl = parts1(2)
                    If parts1.Length = 4 Then a.ylPhase = parts1(3)

                ' The scale is reset to LINE each time. A fifth field starting with L gives LOG,
                ' and one starting with D gives DB; any other letter keeps LINE.
                Case "M", "MAG", "MAGNITUDE"
                    a.nMmin = String2Value(parts1(1))
                    a.nMmax = String2Value(parts1(2))
                    a.ipMag = parts1(3)
                    a.yLINEorLOGorDB = "LINE"
                    If parts1.Length = 5 Then
                        If Mid(parts1(4).ToUpper.Trim, 1, 1) = "L" Then
                            a.yLINEorLOGorDB = "LOG"
                        End If
                        If Mid(parts1(4).ToUpper.Trim, 1, 1) = "D" Then
                            a.yLINEorLOGorDB = "DB"
                            a.LabelM = "M(dB)"
                        End If
                    End If


                Case "P"
                    a.nPmin = parts1(1)
                    a.nPmax = parts1(2)
                    a.ipPhase = parts1(3)

                ' Unlike the magnitude scale, the fifth field here is stored exactly as written.
                Case "X"
                    a.nXmin = String2Value(parts1(1))
                    a.nXmax = String2Value(parts1(2))
                    a.ipx = parts1(3)
                    If parts1.Length = 5 Then
                        a.xLINEorLOG = parts1(4)
                    End If

                ' Unknown keywords are only printed, and parsing goes on with the next entry.
                Case Else
                    Debug.Print(" Mark= " & parts1(0) & " is wrong ! ")

            End Select
        Next d
        If a.Type.ToUpper = "BODY" Then a.PlotYes = True
    End Sub

    ''' <summary>
    ''' Clears Type and Parameter along with every other field, so it has to run before those are
    ''' filled in and before PlotXYTraceInitial reads them.
    ''' </summary>
    Private Sub PlotAllInitial(ByRef a As SuDeclare.xyAxisx)
        a.RmsYN = False
        a.RMS = 0
        a.RmsT = 0
        a.RmsC = 0
        a.RmsSimpson2 = 10

        a.PlotYes = False

        a.No = -1
        a.XperPoint = 0.001        '  x-degit per point
        a.TraceColor = Color.Blue
        a.xyColor = Color.DarkGreen
        a.WidthTrace = 1        'width of trace line
        a.WidthXY = 2

        a.xLINEorLOG = "LINE"
        a.yLINEorLOGorDB = "LINE"
        a.x0 = 360
        a.y0 = 250
        a.xl = 100
        a.yl = 100
        a.ylMag = 100
        a.ylPhase = 100
        a.ipx = 1
        a.ipy = 1
        a.ipMag = 1
        a.ipPhase = 1
        a.ipdB = 1
        a.LabelX = "X"
        a.LabelY = "Y"
        a.LabelM = "Mag"
        a.LabelP = "degree"
        a.SweepString = ""
        a.VIString = ""
        a.UpString = ""
        a.DownString = ""

        a.Type = ""
        a.Parameter = ""
        a.HsString = ""

        a.captionX = 0
        a.captionY = 0

        a.dk = 0.1
        a.kstep = 200
        a.StepPoints = False
        a.ct001 = EmptyD
        a.ct01 = EmptyD
        a.ct05 = EmptyD
        a.ct09 = EmptyD
        a.ctp = EmptyD
        a.ctr = EmptyD

        a.FlagHadData = False
        a.MaxMinNo = -1
        a.TimeDelay = 0
        ' MaxMin is reallocated with 41 slots (indexes 0 to 40), and MaxMinNo starts at -1.
        ReDim a.MaxMin(40)

        a.Dot = False

    End Sub

    ''' <summary>
    ''' Applies the keyword entries to a trace descriptor, with most fields guarded by a field
    ''' count. It then checks that a time range was given and sizes the point buffer from it.
    ''' </summary>
    Private Sub PlotXYTraceInitial(ByRef a As SuDeclare.xyAxisx)
        Debug.Print("a.Parameter==xx===  " & a.Parameter & " a.type= " & a.Type)

        If a.Parameter = "" Then Exit Sub

        Dim parts As String() = Split(a.Parameter, ",")
        For d = 0 To parts.Length - 1
            Debug.Print("  d=== " & parts(d))
            Dim parts1 As String() = Split(parts(d), "|")
            Dim Mark As String = parts1(0).ToUpper.Trim

            Select Case Mark
                Case "RMS"
                    a.RmsYN = True
                    ' The RMS argument is read with Val. Without it, RmsSimpson2 keeps its default
                    ' of 10.
                    If parts1.Length > 1 Then a.RmsSimpson2 = Val(parts1(1))
                Case "TIMEDELAY"
                    If parts1.Length > 1 Then a.TimeDelay = String2Value(parts1(1))


                Case "STEPRESPONSE", "STEPPOINT", "STEPPOINTS"
                    a.StepPoints = True
                    ' The threshold is 0.01 unless the entry carries a second field.
                    a.ctstable = 0.01
                    If parts1.Length > 1 Then a.ctstable = String2Value(parts1(1))


                Case "SWEEPW", "SWEEPF"
                    a.SweepString = parts(d)

                Case "CAPTIONXY"
                    If parts1.Length > 1 Then a.captionX = String2Value(parts1(1))
                    If parts1.Length > 2 Then a.captionY = String2Value(parts1(2))

                Case "CAPTION"
                    If parts1.Length > 1 Then Debug.Print("caption==== " & parts1(1))
                    If parts1.Length > 1 Then a.LabelCaption = parts1(1)

                Case "LABELXY"
                    If parts1.Length > 1 Then a.LabelX = parts1(1)
                    If parts1.Length > 2 Then a.LabelY = parts1(2)

                Case "T", "TEXT", "LABEL"
                    If parts1.Length > 1 Then a.LabelX = parts1(1)
                    If parts1.Length > 2 Then a.LabelM = parts1(2)
                    If parts1.Length > 3 Then a.LabelP = parts1(3)


                Case "L", "LENGTH"
                    If parts1.Length > 1 Then a.xl = String2Value(parts1(1))
                    If parts1.Length > 2 Then a.yl = String2Value(parts1(2))
                    If parts1.Length > 2 Then a.ylMag = String2Value(parts1(2))
                    If parts1.Length > 3 Then a.ylPhase = String2Value(parts1(3))

                Case "X"
                    If parts1.Length > 1 Then a.nXmin = String2Value(parts1(1))
                    If parts1.Length > 2 Then a.nXmax = String2Value(parts1(2))
                    If parts1.Length > 3 Then a.ipx = String2Value(parts1(3))
                    If parts1.Length > 4 Then a.xLINEorLOG = parts1(4)

                ' Y and magnitude share one case, so the limits and step are written to both field
                ' sets. Here the scale is not reset, so without a fifth field it keeps its current
                ' value.
                Case "M", "MAG", "MAGNITUDE", "Y"
                    If parts1.Length > 1 Then
                        a.nYmin = String2Value(parts1(1))
                        a.nMmin = String2Value(parts1(1))
                    End If
                    If parts1.Length > 2 Then
                        a.nYmax = String2Value(parts1(2))
                        a.nMmax = String2Value(parts1(2))
                    End If
                    If parts1.Length > 3 Then
                        a.ipy = parts1(3)
                        a.ipMag = parts1(3)
                    End If
                    If parts1.Length > 4 Then
                        If Mid(parts1(4).ToUpper.Trim, 1, 1) = "L" Then
                            a.yLINEorLOGorDB = "LOG"
                        End If
                        If Mid(parts1(4).ToUpper.Trim, 1, 1) = "D" Then
                            a.yLINEorLOGorDB = "DB"
                            a.LabelM = "M(dB)"
                        End If
                    End If

                Case "P"
                    If parts1.Length > 1 Then a.nPmin = String2Value(parts1(1))
                    If parts1.Length > 2 Then a.nPmax = String2Value(parts1(2))
                    If parts1.Length > 3 Then a.ipPhase = String2Value(parts1(3))

                Case "TRACEK"
                    If parts1.Length > 1 Then a.dk = String2Value(parts1(1))
                    If parts1.Length > 2 Then a.kstep = String2Value(parts1(2))

                Case "DATAT", "SWEEPT", "TRACET"
                    a.tB = String2Value(parts1(1))
                    a.tE = String2Value(parts1(2))
                    a.iNo = String2Value(parts1(3))
                    a.PlotYes = True
                    a.LabelX = "t"
                ' TRACER turns plotting on without touching tB, tE or iNo, so those keep their
                ' current values.
                Case "TRACER"
                    a.PlotYes = True
                    a.LabelX = "R"

                Case "TRACEX"
                    a.tB = String2Value(parts1(1))
                    a.tE = String2Value(parts1(2))
                    a.iNo = String2Value(parts1(3))
                    a.PlotYes = True
                    a.LabelX = "x"

                Case Else
                    Debug.Print(" Mark= " & parts1(0) & " is wrong ! ")

            End Select
        Next d

        ' Root-locus and Nyquist plots need no time range, so they skip the range checks and the
        ' buffer sizing.
        If a.Type = "PLOTRLOCUS" Or a.Type = "PLOTNYQUIST" Then
            a.PlotYes = True
            Exit Sub
        End If

        ' PlotYes is still False only when no TRACET, SWEEPT, DATAT, TRACEX or TRACER entry was
        ' seen.
        If a.PlotYes = False Then
            ErrorText = a.Parameter & vbCrLf & "No TraceT|tB|tE|points"
            ErrorFlag = True
            MsgBox(ErrorText)
            Exit Sub
        End If
        ' iNo below 1 would make the spacing below a division by zero or a negative count.
        If a.iNo < 1 Then
            MsgBox("a.ino < 1 ")
            Exit Sub
        End If

        ' The buffer has 200 slots beyond the iNo + 1 points.
        ReDim a.p(a.iNo + 200)
        a.XperPoint = (a.tE - a.tB) / (a.iNo)
    End Sub
    ''' <summary>
    ''' Builds marks from the periodic source: a sentinel of -1000000 at index 0, then 0, then one
    ''' mark for each of pstep steps in each of xpNo periods, each adding pt(j − 1). Example: xpNo
    ''' 2, pstep 2 and pt {1, 3} give −1000000, 0, 1, 4, 5, 8, with TimeNo 5. The loop then covers
    ''' [0,1], [1,4], [4,5] and [5,8]. With 31 slots, xpNo × pstep can be at most 29.
    ''' </summary>
    Private Sub LaplaceNodeAnalysisPeriodic()
        Call LaplaceElementBackUp()

        ' If the source setup returns False, nothing is analysed or plotted.
        If LaplaceNodeAnalysisPeriodicSource() = False Then Exit Sub

        Dim TimeNo As Integer
        Dim TimeMark(30) As Double
        TimeNo = 0
        TimeMark(0) = -1000000
        TimeNo += 1
        TimeMark(TimeNo) = 0
        For i = 1 To Psource.xpNo
            For j = 1 To Psource.pstep
                TimeNo += 1
                TimeMark(TimeNo) = TimeMark(TimeNo - 1) + Psource.pt(j - 1)
            Next
        Next i

        Debug.Print(" TimeMarkNo===== " & TimeNo)
        If TimeNo = 0 Then Exit Sub

        For i = 0 To TimeNo
            Debug.Print("i= " & i & " TimeMark= " & TimeMark(i) & "  xyTNo= " & xyTNo)
        Next


        TimeStart = 1
        ' Starting at -1 makes the count 0 during the first interval, so it follows k − 1.
        Psource.pCount = -1
        ' The loop stops at TimeNo − 1, so TimeMark(k + 1) always exists as the end of the
        ' interval.
        For k = TimeStart To TimeNo - 1
            Psource.pCount += 1
            LaplaceElementModify(TimeMark(k))
            LaplaceNodeAnalysisAllSourcesTimeSerial(TimeMark(k))
            ' The Bode plots are swept from the first interval, which starts from rest with the
            ' source on; the traces are stored interval by interval below.
            If k = TimeStart Then Call LaplacePlotdata(False)
            If xyTNo > -1 Then
                For i = 0 To xyTNo
                    ' Only the part of the interval inside the trace's window is stored.
                    If xyT(i).Type = "PLOTXY" And TimeMark(k) < xyT(i).tE Then
                        PlotXYTraceStoreData(xyT(i), TimeMark(k), Math.Min(TimeMark(k + 1), xyT(i).tE))
                    End If
                Next
            End If

            ' Runs after the interval's traces are stored and before the elements are restored.
            Call LaplaceGetCLInitial(k, TimeNo, TimeMark)
            LaplaceElementRestore()
        Next k

        AllPlot()

    End Sub

    ''' <summary>
    ''' Takes its marks from LaplaceNodeAnalysisTimeSerialTimeMark, with TimeNo starting at -1. The
    ''' loop runs from the shared TimeStart up to TimeNo inclusive, so the last interval ends at
    ''' slot TimeNo + 1.
    ''' </summary>
    Private Sub LaplaceNodeAnalysisTimeSerial()

        Dim TimeNo As Integer

        Call LaplaceElementBackUp()

        Dim TimeMark(30) As Double


        TimeNo = -1
        Call LaplaceNodeAnalysisTimeSerialTimeMark(TimeNo, TimeMark)
        If xyTNo > -1 Then
            ' Only slot TimeNo + 1 is written, and TimeNo stays the same. The loop below reads
            ' TimeMark(k + 1) as the end of the last interval, which this stretches to the trace's
            ' end time, so each trace is stored once over its TRACET range.
            If TimeMark(TimeNo) < xyT(0).tE Then TimeMark(TimeNo + 1) = xyT(0).tE
        End If

        Debug.Print(" TimeMarkNo===== " & TimeNo)
        ' A single mark gives no interval, so the run ends without plotting.
        If TimeNo = 0 Then Exit Sub

        For i = 0 To TimeNo
            Debug.Print("i= " & i & " TimeMark= " & TimeMark(i))
        Next

        Debug.Print("timestart= " & TimeStart & "   " & TimeNo & "   " & TimeMark(TimeStart))
        ' Unlike the periodic run, plot data is built once after all intervals.
        For k = TimeStart To TimeNo
            Call LaplaceElementModify(TimeMark(k))
            Call LaplaceNodeAnalysisAllSourcesTimeSerial(TimeMark(k))
            Debug.Print("******* k= " & k & "   TimeMark= " & TimeMark(k) & " ---  " & TimeMark(k + 1))
            ' No trace data is stored for mark 0, nor past the trace's window.
            If xyTNo > -1 And k > 0 Then
                For i = 0 To xyTNo
                    If xyT(i).Type = "PLOTXY" And TimeMark(k) < xyT(i).tE Then PlotXYTraceStoreData(xyT(i), TimeMark(k), Math.Min(TimeMark(k + 1), xyT(i).tE))
                Next
            End If
            Call LaplaceGetCLInitial(k, TimeNo, TimeMark)
            Call LaplaceElementRestore()

        Next k
        ' The traces were stored interval by interval above.
        Call LaplacePlotdata(False)
        AllPlot()
    End Sub

    ''' <summary>
    ''' Runs the same marks and interval loop but stores no trace data and builds no plot data
    ''' before AllPlot.
    ''' </summary>
    Private Sub LaplaceNodeAnalysisTimeSerialback()
        Call LaplaceElementBackUp()
        Dim TimeMark(30) As Double
        Dim TimeNo As Integer = -1
        Call LaplaceNodeAnalysisTimeSerialTimeMark(TimeNo, TimeMark)
        Debug.Print(" TimeMarkNo===== " & TimeNo)
        If TimeNo = 0 Then Exit Sub

        For i = 0 To TimeNo
            Debug.Print("i= " & i & " TimeMark= " & TimeMark(i))
        Next

        For k = TimeStart To TimeNo
            Call LaplaceElementModify(TimeMark(k))
            Call LaplaceNodeAnalysisAllSourcesTimeSerial(TimeMark(k))
            Call LaplaceGetCLInitial(k, TimeNo, TimeMark)
            Call LaplaceElementRestore()
        Next k

        AllPlot()
    End Sub

    ''' <summary>
    ''' Solves the circuit at one mark. NoElement is raised by NoCLic for the conversion, the setup
    ''' and the node analysis, then lowered again, so callers see the element count unchanged.
    ''' </summary>
    Private Sub LaplaceNodeAnalysisAllSourcesTimeSerial(ByVal timeMark As Double)
        Debug.Print(" *******  LaplaceNodeAnalysisAllSourcesTimeSerial begin ********************************************************************** ")
        Call LaplaceInsertCLinitial()
        ' Raising the count lets the following steps take in the NoCLic entries beyond the
        ' original element count.
        NoElement = NoElement + NoCLic
        Call LaplaceVIRLC2Ls(-1, True)
        Call LaplaceInitialNodeAndElement()
        Call LaplaceNodeAnalysis(timeMark)


        NoElement = NoElement - NoCLic
    End Sub

    ''' <summary>
    ''' Chooses analysis with all sources together before reading the circuit data.
    ''' </summary>
    Private Sub AllSourcesToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        PlotInf.CalculateType = CircuitType.AllSources
        comCircuitReadData()

    End Sub

    ''' <summary>
    ''' Chooses analysis of each source on its own before reading the circuit data.
    ''' </summary>
    Private Sub IndividualSourceToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        PlotInf.CalculateType = CircuitType.IndividualSource
        comCircuitReadData()
    End Sub
End Class
