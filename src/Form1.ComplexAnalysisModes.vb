' Runs the circuit solver in several modes: one pass per source for superposition, passes for
' marked sources, one pass with all sources, a frequency sweep that feeds the Bode records, and a
' multi-term ac source whose terms are solved one at a time. Each mode sets the shared Omega,
' SourceName and PlotSourceNo, then calls comVIRLC2complex, comInitialNodeAndElement and
' comNodeAnalysis in that order. Modes that change element names or values save them in
' NameBack/ValueBack first and put them back after the solve. A separate path evaluates a transfer
' function string over a sweep, unwraps its phase and bisects for the gain and phase crossovers to
' get the margins.
Imports System.Math
Imports MathNet.Numerics
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Solves the circuit once for each ac or dc source, in element order, and appends that pass's
    ''' result text to SuperpositionText.
    ''' </summary>
    Private Sub comNodeAnalysisSuperpositionSource()
        Debug.Print(" *******  comNodeAnalysisSuperpositionSource begin ******************************** ")
        Dim Flag As Boolean
        ' The backup is taken once, before any pass, so each restore returns the table to its
        ' original state rather than to a state left by an earlier pass.
        For i = 0 To NoElement
            ele(i).NameBack = ele(i).Name
            ele(i).ValueBack = ele(i).Value
        Next
        For i = 0 To NoElement
            Flag = False
            Select Case ele(i).Name
                Case "acI", "acV"
                    ' Only ac sources set Omega; a dc source changes SourceName and leaves Omega
                    ' as it was.
                    Omega = ele(i).Omega
                    SourceName = ele(i).Name
                    Flag = True
                Case "dcI", "dcV"
                    SourceName = ele(i).Name
                    Flag = True
            End Select
            If Flag = True Then
                Debug.Print(i & "   ***************  name================================= " & ele(i).Name)
                PlotSourceNo = i
                comVIRLC2complex(i, False)
                comInitialNodeAndElement()
                comNodeAnalysis()
                ' Names and values are restored before the text is built and before the next
                ' source is converted, so the next comVIRLC2complex call starts from the original
                ' table.
                For j = 0 To NoElement
                    ele(j).Value = ele(j).ValueBack
                    ele(j).Name = ele(j).NameBack
                Next
                comPlotResultText()
                ' FileResultText is read right after comPlotResultText, and two line breaks
                ' separate one pass's text from the next.
                SuperpositionText = SuperpositionText & FileResultText & vbCrLf & vbCrLf
            End If
        Next
        ' Each pass is logged to the result text above, so the final redraw logs nothing more.
        ResultTextFlag = False
    End Sub
    ''' <summary>
    ''' Solves once for each element with SelectedSourceMark set; no text is collected here, so with
    ''' several marks each pass replaces the solution left by the one before.
    ''' </summary>
    Private Sub comNodeAnalysisSelectedSource()
        Debug.Print(" *******  comNodeAnalysisSelectedSource begin ******************************** ")
        Dim Name As String
        ' Names and values are saved and put back after the solve, as in the superposition
        ' routine, since comVIRLC2complex turns the other sources off and a dc pass renames L and C.
        For i = 0 To NoElement
            ele(i).NameBack = ele(i).Name
            ele(i).ValueBack = ele(i).Value
        Next
        For i = 0 To NoElement
            If ele(i).SelectedSourceMark = True Then
                Name = ele(i).Name

                ' A marked element whose name matches neither case is still solved, with
                ' SourceName left from before.
                Select Case Name
                    Case "acI", "acV"
                        Omega = ele(i).Omega
                        SourceName = ele(i).Name
                    Case "dcI", "dcV"
                        SourceName = ele(i).Name
                End Select
                PlotSourceNo = i
                comVIRLC2complex(i, False)
                comInitialNodeAndElement()
                comNodeAnalysis()
                For j = 0 To NoElement
                    ele(j).Value = ele(j).ValueBack
                    ele(j).Name = ele(j).NameBack
                Next
            End If
        Next
    End Sub
    ''' <summary>
    ''' Index -1 with True converts all sources at once, and Omega is forced to 0 for this pass.
    ''' </summary>
    Private Sub phasorNodeAnalysisAllSources()
        Debug.Print(" *******  freqNodeAnalysisAllSources begin ******************************** ")
        Omega = 0
        comVIRLC2complex(-1, True) ''allsources, Flag=true
        comInitialNodeAndElement()
        comNodeAnalysis()
    End Sub

    ''' <summary>
    ''' Parses HsString into a polynomial ratio, samples it at FreqNo+1 points given by
    ''' bode.SweepString in the form "SweepF|start|stop|count[|LOG]", then unwraps the phase and,
    ''' when Margin is set, finds the margins.
    ''' </summary>
    Private Sub comHsSweep(ByRef bode As BodeXY)
        ' A parse error from earlier stops the sweep before the bode arrays are resized.
        If ErrorFlag = True Or ErrorFlagParse = True Then
            Exit Sub
        End If
        Debug.Print("bode.HsString=== " & bode.HsString)
        Dim Hs As NDPolynomial
        Hs = New NDPolynomial(bode.HsString)

        Dim sList() As String
        sList = Split(bode.SweepString, "|")

        If sList(0).ToUpper.Trim <> "SWEEPF" And sList(0).ToUpper.Trim <> "SWEEPW" Then
            MsgBox("The command '' " + SweepString + " '' is wrong! ", MsgBoxStyle.OkOnly, "Information")
            MsgBox("The format is 'SweepF|1|3|200|LOG'  ", MsgBoxStyle.OkOnly, "Information")
            ErrorFlag = True
            Exit Sub
        End If

        ' The upper-cased first field is kept in SweepWorF so comHsStability can tell whether
        ' xFreq holds Hz or rad/s.
        bode.SweepWorF = sList(0).ToUpper.Trim
        Dim LogLine As String = "LINE"
        Dim Freqpre, FreqPost, Freqstep, Freq, xFreq As Double
        Dim FreqNo As Integer
        ' Fewer than four fields returns without setting ErrorFlag; a fifth field other than LOG
        ' keeps the linear scale.
        If sList.Length < 4 Then
            Debug.Print("The format of '' " + SweepString + " '' is wrong! ")
            Exit Sub
        ElseIf sList.Length = 5 Then
            LogLine = sList(4).ToUpper.Trim
        End If
        FreqNo = sList(3) ''200, main loop number
        ' ReDim takes an upper bound, so a count of 200 gives 201 entries, indices 0 to 200.
        ReDim bode.yHcom(FreqNo)
        ReDim bode.xFreq(FreqNo)
        ReDim bode.yHcomPhase(FreqNo)

        Freqpre = sList(1) ''1
        FreqPost = sList(2) ''3
        Freqstep = (FreqPost - Freqpre) / FreqNo ''(3-1)/200=0.01
        ' Starting one step below the start makes the first increment land exactly on Freqpre.
        Freq = Freqpre - Freqstep

        For i = 0 To FreqNo
            Freq = Freq + Freqstep
            xFreq = Freq
            ' With LOG the start and stop fields are exponents: 1|3 gives xFreq from 10^1 = 10 to
            ' 10^3 = 1000.
            If LogLine = "LOG" Then
                xFreq = 10 ^ Freq '' f = 3,xFreq=1000
            Else

            End If
            ''''Freq = 1, xFreq = 10, to generate the plot xFreq from 10Hz to 10kHz
            bode.xFreq(i) = xFreq
            ' bode.xFreq keeps the sweep unit; only the value passed to s2jOmega is scaled by 2π
            ' for SWEEPF.
            If sList(0).ToUpper.Trim = "SWEEPF" Then
                xFreq = xFreq * 2.0 * PI
            End If
            bode.yHcom(i) = Hs.s2jOmega(xFreq)
        Next

        comHsSweep2Phase(bode)
        If bode.Margin = True Then
            comHsStability(bode)
        End If
    End Sub
    ''' <summary>
    ''' Converts each complex sample to a phase in degrees and unwraps it so that neighbouring
    ''' points do not jump by a full turn.
    ''' </summary>
    Private Sub comHsSweep2Phase(ByRef bode As BodeXY)
        Dim FreqNo As Integer = bode.yHcom.Length - 1
        bode.yHcomPhase(0) = bode.yHcom(0).Phase / deg2pi
        Dim PhaseBack As Double = bode.yHcomPhase(0)
        Dim PhaseCur As Double
        For k = 1 To FreqNo
            PhaseCur = bode.yHcom(k).Phase / deg2pi
            ' Jumps are measured against the previous unwrapped value, so an offset carries
            ' forward: previous -185 and raw +170 differ by 355, giving 170 - 360 = -190.
            If Abs(PhaseCur - PhaseBack) > 300 And PhaseCur > 0 Then
                PhaseCur = PhaseCur - 360
            End If
            If Abs(PhaseCur - PhaseBack) > 300 And PhaseCur < 0 Then
                PhaseCur = PhaseCur + 360
            End If
            bode.yHcomPhase(k) = PhaseCur
            PhaseBack = PhaseCur
        Next
    End Sub
    ''' <summary>
    ''' Finds the first pair of samples where |H| crosses 1 and the first pair where the unwrapped
    ''' phase crosses -180°, then bisects each interval with up to 101 evaluations of H to get Wgc
    ''' with PM and Wpc with GM.
    ''' </summary>
    Private Sub comHsStability(ByRef bode As BodeXY)
        Dim Hs As NDPolynomial
        Hs = New NDPolynomial(bode.HsString)
        Dim FreqNo As Integer = bode.yHcom.Length - 1
        Dim gsFreq As Complex32
        ' xFreq is in Hz for SWEEPF, while H is evaluated in rad/s.
        Dim f2Omega As Double = If(bode.SweepWorF = "SWEEPF", 2.0 * PI, 1.0)

        ' k and j start at 0 and are set to 1 only when a crossing is found; Exit For leaves i on
        ' the lower sample of that crossing.
        Dim i, j, k As Integer
        For i = 0 To FreqNo - 1
            ' The comparisons are strict, so a sample with magnitude exactly 1 does not count as a
            ' crossing.
            If bode.yHcom(i).Magnitude > 1 And bode.yHcom(i + 1).Magnitude < 1 Then
                k = 1
                Exit For
            ElseIf bode.yHcom(i).Magnitude < 1 And bode.yHcom(i + 1).Magnitude > 1 Then
                k = 1
                Exit For
            End If
        Next
        ' Without a gain crossover both PM and Wgc are set to positive infinity.
        If k = 0 Then
            Debug.Print(" No Wgc exists!!! ")
            bode.PM = Double.PositiveInfinity
            bode.Wgc = Double.PositiveInfinity
        Else
            Dim ftmp_Low As Double = bode.xFreq(i)
            Dim ftmp_High As Double = bode.xFreq(i + 1)
            Dim gFreq As Double
            Dim fTmp As Double
            Dim Magnitude_Low As Double = bode.yHcom(i).Magnitude
            Dim Magnitude_High As Double = bode.yHcom(i + 1).Magnitude
            k = 0
            While k <= 100
                fTmp = (ftmp_Low + ftmp_High) / 2
                gsFreq = Hs.s2jOmega(fTmp * f2Omega)
                gFreq = gsFreq.Magnitude
                If Abs(gFreq - 1) < 0.00001 Then
                    ' Wgc is taken before the f2Omega factor, so it is in the sweep unit, Hz for
                    ' SWEEPF.
                    bode.Wgc = fTmp
                    Exit While
                ElseIf (gFreq > 1 And Magnitude_Low > 1) Or (gFreq < 1 And Magnitude_Low < 1) Then
                    ftmp_Low = fTmp
                Else
                    ftmp_High = fTmp
                End If
                k = k + 1
            End While
            ' PM uses the phase of the last evaluated point, which lies in (-180, 180]: -135°
            ' gives 45°, and +30° gives -150°.
            If gsFreq.Phase > 0 Then
                bode.PM = gsFreq.Phase / deg2pi - 180
            Else
                bode.PM = gsFreq.Phase / deg2pi + 180
            End If
            Debug.Print("Wgc==== " & bode.Wgc & "  bode.PM " & bode.PM)
        End If
        ''*******************************************
        For i = 0 To FreqNo - 1
            ' These comparisons use the unwrapped phases, so comHsSweep2Phase must run before
            ' this.
            If bode.yHcomPhase(i) > -180 And bode.yHcomPhase(i + 1) < -180 Then
                j = 1
                Exit For
            ElseIf bode.yHcomPhase(i) < -180 And bode.yHcomPhase(i + 1) > -180 Then
                j = 1
                Exit For
            End If
        Next
        ' Without a phase crossover, GM and Wpc are set to positive infinity and the rest is
        ' skipped.
        If j = 0 Then
            Debug.Print(" No Wpc exists!!! ")
            bode.GM = Double.PositiveInfinity
            bode.Wpc = Double.PositiveInfinity
            Exit Sub
        End If
        Dim ftmp_Low2 As Double = bode.xFreq(i)
        Dim ftmp_High2 As Double = bode.xFreq(i + 1)
        Dim PhsFreq As Double
        Dim fTmp2 As Double
        Dim Phase_Low As Double = bode.yHcomPhase(i)
        Dim Phase_High As Double = bode.yHcomPhase(i + 1)
        k = 0
        While k <= 100
            fTmp2 = (ftmp_Low2 + ftmp_High2) / 2
            gsFreq = Hs.s2jOmega(fTmp2 * f2Omega)
            PhsFreq = gsFreq.Phase / deg2pi
            ' The raw phase is folded into (-360, 0] so it can be compared with -180: +179°
            ' becomes -181°.
            If PhsFreq > 0 Then
                PhsFreq = PhsFreq - 360
            End If
            ' A hit inside the tolerance records Wpc and GM, but the loop keeps narrowing until
            ' its 101 steps are done.
            If Abs(PhsFreq - (-180)) < 0.00001 Then
                bode.Wpc = fTmp2
                ' GM is in dB: |H| = 0.1 at the crossover gives -20·log10(0.1) = 20.
                bode.GM = -20 * Log10(gsFreq.Magnitude)
                Debug.Print("Wpc==== " & bode.Wpc & "  bode.GM " & bode.GM)
            End If
            ' Uses the same side test as the gain search, with -180° in place of magnitude 1.
            If (PhsFreq > -180 And Phase_Low > -180) Or (PhsFreq < -180 And Phase_Low < -180) Then
                ftmp_Low2 = fTmp2
            Else
                ftmp_High2 = fTmp2
            End If
            k = k + 1
        End While
    End Sub
    ''' <summary>
    ''' Evaluates a real polynomial, with p(0) as the constant term, at s = jω by Horner's rule: p =
    ''' {1, 2, 3} at ω = 1 gives 3, then 2+3j, then (2+3j)·j + 1 = -2+2j.
    ''' </summary>
    Private Function comP2complex(ByVal p() As Double, ByVal Omega As Double) As Complex32
        Dim FreqNo As Integer = p.Length
        Dim s, tmp As Complex32
        s = New Complex32(0, Omega)

        comP2complex = New Complex32(p(FreqNo - 1), 0)

        If FreqNo > 1 Then
            For j = FreqNo - 2 To 0 Step -1
                tmp = New Complex32(p(j), 0)
                comP2complex = comP2complex * s + tmp

            Next
        End If
    End Function

    ''' <summary>
    ''' Sweeps every ac source in the circuit together over the frequencies in SweepString and
    ''' solves the full network at each point; when Bode records exist, each point is passed to
    ''' comTransferFunctionBode with its index.
    ''' </summary>
    Private Sub comNodeAnalysisSweep()
        Debug.Print(" *******  comNodeAnalysisSweep begin ******************************** ")

        For i = 0 To NoElement
            If ele(i).Name = "acI" Or ele(i).Name = "acV" Then
                If ele(i).Omega = EmptyOmega Then
                    SourceName = ele(i).Name
                    PlotSourceNo = i
                End If
                ' The jump happens at the first ac source whether or not its Omega equals
                ' EmptyOmega; SourceName and PlotSourceNo change only when it does.
                GoTo 10
            End If
        Next
        MsgBox("No source file of cos(2PI*ft) or cos(wt) exist !", MsgBoxStyle.OkOnly, "Information")
        Exit Sub
10:
        Dim sList() As String
        sList = Split(SweepString, "|")

        If sList(0).ToUpper.Trim <> "SWEEPF" And sList(0).ToUpper.Trim <> "SWEEPW" Then
            MsgBox("The command '' " + SweepString + " '' is wrong! ", MsgBoxStyle.OkOnly, "Information")
            MsgBox("The format is 'SweepF|1|3|200|LOG'  ", MsgBoxStyle.OkOnly, "Information")
            ErrorFlag = True
            Exit Sub
        End If
        Dim LogLine As String = "LINE"
        Dim FreqNo As Integer
        ' Unlike comHsSweep, a short command here also sets ErrorFlag.
        If sList.Length < 4 Then
            Debug.Print("The format of '' " + SweepString + " '' is wrong! ")
            ErrorFlag = True
            Exit Sub
        ElseIf sList.Length = 5 Then
            LogLine = sList(4).ToUpper.Trim
        End If
        FreqNo = sList(3) '' frequence number, main loop number

        If BodeNo > -1 Then
            For i = 0 To BodeNo
                ' Each Bode record gets FreqNo+1 entries so comTransferFunctionBode can fill
                ' indices 0 to FreqNo.
                ReDim Bode(i).yHcom(FreqNo)
                ReDim Bode(i).yHcomPhase(FreqNo)
                ReDim Bode(i).xFreq(FreqNo)
            Next
        End If

        Dim Freqpre, FreqPost, Freq, Freqstep, xFreq As Double
        Freqpre = String2Value(sList(1)) '' 1
        FreqPost = String2Value(sList(2)) '' 3
        Freqstep = (FreqPost - Freqpre) / FreqNo '' 0.01=(3-1)/200
        Freq = Freqpre - Freqstep '' first data

        For i = 0 To FreqNo
            Freq = Freq + Freqstep
            xFreq = Freq
            If LogLine = "LOG" Then
                xFreq = 10 ^ Freq
            End If
            ' Omega is chosen by the simulate flags, not by the first field, which is only checked
            ' for spelling; if both flags are set SweepW wins, and if neither is set Omega keeps
            ' its last value.
            If simulate.SweepF = True Then
                Omega = 2.0 * PI * xFreq
            End If
            If simulate.SweepW = True Then
                Omega = xFreq
            End If

            ' Each point rebuilds the complex element table and node equations from scratch at the
            ' new Omega.
            comVIRLC2complex(-1, True) ''allsources Flag=true
            comInitialNodeAndElement()
            comNodeAnalysis()
            If BodeNo > -1 Then
                comTransferFunctionBode(i, xFreq)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Takes the first acIm/acVm element, renames it for good to acI/acV, and solves the circuit
    ''' once for each comma-separated term of its acSin string: "amplitude|cos|omega|phase" for an
    ''' ac term or a single number for a dc term. Each probe's responses are joined into a wave
    ''' string of the same form and turned into xyTrace series.
    ''' </summary>
    Private Sub comNodeAnalysisMultiAc()
        Debug.Print(" *******  comNodeAnalysisMultiAc begin ******************************** ")
        ''multiple sources and support xyTrace;
        Dim SourceNo As Integer
        For SourceNo = 0 To NoElement
            If ele(SourceNo).Name.ToUpper = "ACIM" Then
                SourceName = "acI"
                ele(SourceNo).Name = "acI"
                PlotSourceNo = SourceNo
                ' The source's wave string overwrites the shared SweepString, which is read again
                ' below.
                SweepString = ele(SourceNo).acSin
                GoTo 10
            ElseIf ele(SourceNo).Name.ToUpper = "ACVM" Then
                SourceName = "acV"
                ele(SourceNo).Name = "acV"
                PlotSourceNo = SourceNo
                SweepString = ele(SourceNo).acSin
                GoTo 10
            End If
        Next
        MsgBox("No source file of cos(2PI*ft) or cos(wt) exist !", MsgBoxStyle.OkOnly, "Information")
        Exit Sub
10:
        ' Old results are cleared so the appends below start from empty strings.
        If MultiWavesNo > -1 Then
            For i = 0 To MultiWavesNo
                MultiWavesResult(i) = ""
            Next
        End If

        System.Diagnostics.Debug.Print("SweepString== " & SweepString)
        Dim aStr() As String ''dimension like 1.5cos(2*pi*50*t+pi/8) and 0.5sin(2*pi*50*t+3*pi/5)
        aStr = Split(SweepString, ",")
        Dim aaStr() As String ''search relative index of MultiWaves() with aaStr(1)

        Dim Vc As Complex32
        Dim Magnitude As String
        Dim Phase As String
        Dim Vcom As String
        For i = 0 To aStr.Length - 1
            Debug.Print("a(j)====  " & aStr(i))
            aaStr = Split(aStr(i), "|")

            ' A single-field term is treated as dc; an ac term whose omega field gives 0 also
            ' takes the dc branch below.
            If aaStr.Length = 1 Then
                Omega = 0
                ele(SourceNo).Value = String2ValueMD(aaStr(0))

            Else

                ' C/COS and S/SIN are accepted in any case; any other word leaves the wave from
                ' the previous term.
                If aaStr(1).Trim.ToUpper = "COS" Then
                    ele(SourceNo).wave = "cos" ''"cos" or "sin"
                End If
                If aaStr(1).Trim.ToUpper = "SIN" Then
                    ele(SourceNo).wave = "sin" ''"cos" or "sin"
                End If
                If aaStr(1).Trim.ToUpper = "C" Then
                    ele(SourceNo).wave = "cos" ''"cos" or "sin"
                End If
                If aaStr(1).Trim.ToUpper = "S" Then
                    ele(SourceNo).wave = "sin" ''"cos" or "sin"
                End If
                ele(SourceNo).Value = String2ValueMD(aaStr(0))
                ele(SourceNo).Omega = String2ValueMD(aaStr(2))
                ele(SourceNo).Phase = String2ValueMD(aaStr(3))

                Omega = ele(SourceNo).Omega
            End If
            If Omega <> 0 Then
                ' The name is set back to SourceName because an earlier dc term may have renamed
                ' the source to dcI or dcV.
                ele(SourceNo).Name = SourceName
                comVIRLC2complex(-1, True) ''allsources Flag=true"
                comInitialNodeAndElement()
                comNodeAnalysis()
                FlagResult = FlagResults.Complex
            Else
                If SourceName = "acI" Then
                    ele(SourceNo).Name = "dcI"
                End If
                If SourceName = "acV" Then
                    ele(SourceNo).Name = "dcV"
                End If
                ' For the dc term an L is a 0 V source (short) and a C a 0 A source (open), as in
                ' comVIRLC2complex. They are put back after the solve, the L's current turned to
                ' run from its L1 to its L2 as in the ac terms.
                For k = 0 To NoElement
                    ele(k).NameBack = ele(k).Name
                    ele(k).ValueBack = ele(k).Value
                    If ele(k).Name = "L" Then ele(k).Name = "dcV" : ele(k).Value = 0
                    If ele(k).Name = "C" Then ele(k).Name = "dcI" : ele(k).Value = 0
                Next
                ' The dc term is solved as a real network, and the flag tells later readers which
                ' kind of result is current.
                RealNodeAnalysisAllSources()
                For k = 0 To NoElement
                    If ele(k).NameBack = "L" Then ele(k).Current = -ele(k).Current
                    ele(k).Name = ele(k).NameBack
                    ele(k).Value = ele(k).ValueBack
                Next
                FlagResult = FlagResults.Real
            End If

            If MultiWavesNo > -1 Then
                For j = 0 To MultiWavesNo
                    If Omega <> 0 Then
                        Vc = comGetVorIinFdomain(MultiWaves(j))
                        Magnitude = Value2StringPoint3(Vc.Magnitude).Trim
                        Phase = Value2StringPoint3(Vc.Phase / deg2pi).Trim

                        ' The wave word and omega text are copied as typed from the term, so the
                        ' result can be read back in the same format, e.g.
                        ' "magnitude|c|100|phase".
                        Vcom = Magnitude & "|" & aaStr(1) & "|" & aaStr(2) & "|" & Phase
                        If MultiWavesResult(j) = "" Then
                            MultiWavesResult(j) = Vcom
                        Else
                            MultiWavesResult(j) = MultiWavesResult(j) & "," & Vcom
                        End If
                    Else
                        ' A dc term adds a plain number, matching the single-field dc form of the
                        ' input.
                        Vcom = Str(RealGetVorIinTdomain(MultiWaves(j))).Trim
                        If MultiWavesResult(j) = "" Then
                            MultiWavesResult(j) = Vcom
                        Else
                            MultiWavesResult(j) = MultiWavesResult(j) & "," & Vcom
                        End If
                    End If
                Next
            End If

        Next

        If xyTNo > -1 Then
            For i = 0 To xyTNo
                For j = 0 To MultiWavesNo
                    ' Names are matched after trimming and upper-casing, so probe and trace names
                    ' may differ in case and spacing.
                    If xyT(i).VIString.Trim.ToUpper = MultiWaves(j).Trim.ToUpper Then
                        Dim VorIstring As String
                        VorIstring = MultiWavesResult(j)

                        xyT(i).PlotYes = True
                        PlotXYTraceInitial(xyT(i))
                        comMultiWave2TSerial(VorIstring, xyT(i))
                        ' xyT(i).No is set from iNo after the series is built.
                        xyT(i).No = xyT(i).iNo
                        FlagResult = FlagResults.Real
                    End If
                Next
            Next
        End If
        AllPlot()

        Debug.Print("MultiWaves(0)== " & MultiWaves(0) & "    " & Rec2Polar(comGetVorIinFdomain(MultiWaves(0))))

        ' This call also writes the last term's amplitude, omega and phase into ele(PlotSourceNo).
        Debug.Print("===============   " & comWaveString2WaveSinCos(SweepString))
        If MultiWavesNo > -1 Then
            For i = 0 To MultiWavesNo
                Debug.Print("iiii== " & i & "  " & MultiWaves(i) & "  = " & MultiWavesResult(i))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Turns a wave string into readable text, writing each term into ele(PlotSourceNo) as it goes:
    ''' "2|c|100|30,1|s|50|0,5" gives "2cos(100w+30) + 1sin(50w) + 5".
    ''' </summary>
    Private Function comWaveString2WaveSinCos(ByVal WaveString As String) As String
        Dim aStr() As String
        Dim bStr() As String
        Dim i As Integer
        comWaveString2WaveSinCos = ""
        Dim SinCosStr As String = ""

        aStr = Split(WaveString, ",")
        For i = 0 To aStr.Length - 1
            bStr = Split(aStr(i), "|")
            If bStr.Length = 1 Then
                ele(PlotSourceNo).Value = String2Value(bStr(0))
                ele(PlotSourceNo).Omega = 0
            Else
                If bStr(1).Trim.ToUpper = "C" Or bStr(1).Trim.ToUpper = "COS" Then
                    SinCosStr = "cos"
                End If
                If bStr(1).Trim.ToUpper = "S" Or bStr(1).Trim.ToUpper = "SIN" Then
                    SinCosStr = "sin"
                End If
                ele(PlotSourceNo).Value = String2Value(bStr(0))
                ele(PlotSourceNo).Omega = String2Value(bStr(2))
                ele(PlotSourceNo).Phase = String2Value(bStr(3))
            End If
            ' A zero-amplitude term is skipped only after its values have been written into the
            ' element.
            If String2Value(bStr(0)) = 0 Then
                Continue For
            End If
            ' The choice between ac and dc text uses the Omega just written from this term.
            If ele(PlotSourceNo).Omega <> 0 Then
                If comWaveString2WaveSinCos = "" Then
                    comWaveString2WaveSinCos = bStr(0).Trim & SinCosStr & "(" & bStr(2).Trim & "w"
                Else
                    If String2Value(bStr(0)) > 0 Then
                        comWaveString2WaveSinCos = comWaveString2WaveSinCos & " + " & bStr(0).Trim & SinCosStr & "(" & bStr(2).Trim & "w"
                    Else
                        ' A negative amplitude after the first term becomes " - " followed by Str
                        ' of its magnitude, and Str puts a leading space before a positive number.
                        comWaveString2WaveSinCos = comWaveString2WaveSinCos & " - " & Str(-String2Value(bStr(0))) & SinCosStr & "(" & bStr(2).Trim & "w"
                    End If
                End If
                Select Case String2Value(bStr(3))
                    Case Is > 0
                        comWaveString2WaveSinCos = comWaveString2WaveSinCos & "+" & bStr(3).Trim & ")"
                    Case Is < 0
                        ' A negative phase keeps its own minus sign from the text, so no "+" is
                        ' added.
                        comWaveString2WaveSinCos = comWaveString2WaveSinCos & bStr(3).Trim & ")"
                    Case 0
                        comWaveString2WaveSinCos = comWaveString2WaveSinCos & ")"
                End Select
            Else
                If String2Value(bStr(0)) > 0 Then
                    If comWaveString2WaveSinCos = "" Then
                        comWaveString2WaveSinCos = bStr(0).Trim
                    Else
                        comWaveString2WaveSinCos = comWaveString2WaveSinCos & " + " & bStr(0).Trim
                    End If
                Else
                    If comWaveString2WaveSinCos = "" Then
                        ' A negative dc first term keeps its sign as typed.
                        comWaveString2WaveSinCos = bStr(0).Trim
                    Else
                        comWaveString2WaveSinCos = comWaveString2WaveSinCos & " - " & Str(-String2Value(bStr(0)))
                    End If

                End If
            End If
        Next
    End Function

    ''' <summary>
    ''' Takes Omega, SourceName and PlotSourceNo from the first ac source and solves once with all
    ''' sources; with no ac source Omega is 0 and SourceName and PlotSourceNo keep their earlier
    ''' values.
    ''' </summary>
    Private Sub comNodeAnalysisAllSources()
        Debug.Print(" *******  comNodeAnalysisAllSources begin ******************************** ")
        For i = 0 To NoElement
            If ele(i).Name = "acI" Or ele(i).Name = "acV" Then
                Omega = ele(i).Omega
                SourceName = ele(i).Name
                PlotSourceNo = i
                GoTo 10
            End If
        Next
        ''If No Omega, Omega = 0
        Omega = 0
10:
        comVIRLC2complex(-1, True) ''allsources Flag=true
        comInitialNodeAndElement()
        comNodeAnalysis()

    End Sub

End Class
