Imports MathNetNumeric

''' <summary>AC, phasor, multi-frequency and swept node analysis (jobs 11-14).</summary>
<Collection("window")>
Public Class AcTests
    <Fact>
    Public Sub AcCircuitWithAZLineAfterTheSource()
        ' At ω = 1000, L 10m is j10 Ω and C 100u is -j10 Ω, so C in parallel with 3+j4 is
        ' 6.667+j3.333 Ω and the total is 16.667+j13.333 Ω, 21.34∠38.66°; the source current is
        ' then 10∠30° / 21.34∠38.66° = 0.4685∠-8.66°.
        Dim t = UI.Table("acV 1,0 10cos(1000t+30)", "R 1,2 10", "L 2,3 10m", "C 3,0 100u", "Z 3,0 3+j4")
        Assert.Contains("2 6.984∠54.78∘", t)
        Assert.Contains("3 3.492∠17.91∘", t)
        ' The source's complex power is ½·10·0.4685 = 2.343 at 38.66° − 180°, whose real part is
        ' -1.829.
        Assert.Contains("acV 1 0 10cos(1000t+30) 468.521m∠-8.66∘ -1.829 2.343∠-141.34∘", t)
    End Sub

    <Fact>
    Public Sub CurrentSourceDrivesASeriesLC()
        ' At ω = 500 the C gives -j10 Ω and the L j10 Ω, so the series LC shorts node 1 to ground
        ' and carries all 2 A, giving 2 A · j10 = 20∠90° at node 2.
        Dim t = UI.Table("acI 0,1 2cos(500t)", "R 1,0 10", "C 1,2 200u", "L 2,0 20m")
        Assert.Contains("1 0∠0∘", t)
        Assert.Contains("2 20∠90∘", t)
    End Sub

    <Fact>
    Public Sub DependentSourcesTransformersAndAnIdealOpAmp()
        ' V2 is 1 from the divider, so the Vcvs gives 3·1, the Vccs drives 0.5·V1 = 1 A into 2 Ω,
        ' and the current-controlled sources scale the 1 A in R 1,2 by 2 and by 5.
        Dim t = UI.Table("acV 1,0 2cos(10t)", "R 1,2 1", "R 2,0 1", "Vcvs 3,0 3,2,0", "R 3,0 1", "Vccs 0,4 0.5,1,0", "R 4,0 2",
                         "Cccs 0,5 2,R,1,2,1", "R 5,0 1", "Ccvs 6,0 5,R,1,2,1", "R 6,0 1")
        Assert.Equal({"3 3∠0∘", "4 2∠0∘", "5 2∠0∘", "6 5∠0∘"}, t.Where(Function(l) {"3 ", "4 ", "5 ", "6 "}.Any(Function(p) l.StartsWith(p))))
        Assert.Contains("2 5∠0∘", UI.Table("acV 1,0 10cos(1t)", "T 1,0,2,0 2,1 1,2", "R 2,0 1"))
        Assert.Contains("acV 1 0 10cos(1t) 5∠-53.13∘ -15 25∠-126.87∘", UI.Table("acV 1,0 10cos(1t)", "R 1,2 1", "L 2,0 2", "L 3,0 2", "M 2,0,3,0 1 2,3", "R 3,0 1"))
        ' The inverting stage gives -2k/1k · 10 = -20, which prints as 20∠-180°.
        Assert.Contains("3 20∠-180∘", UI.Table("acV 1,0 10cos(1000t)", "R 1,2 1k", "OpAmp 0,2,3 ideal", "R 2,3 2k"))
        ' A buffer's output drives the next op-amp's non-inverting input.
        Assert.Contains("7 2∠0∘", UI.Table("acV 1,0 1cos(1t)", "OpAmp 1,2,2", "R 2,0 1k", "OpAmp 2,4,7", "R 7,4 1k", "R 4,0 1k"))
    End Sub

    <Fact>
    Public Sub SourcesChainedFromGroundAndASupernode()
        ' The acV 2,1 line comes first, so node 2 is known only on the second pass, and its
        ' current only once the acV 1,0 current is found at node 0.
        Dim t = UI.Table("acV 2,1 5cos(1t)", "acV 1,0 10cos(1t)", "R 2,0 1")
        ' acV 2,1 makes V2 = V1 + 5 = 15, so R 2,0 carries 15 A.
        Assert.Contains("2 15∠0∘", t)
        Assert.Contains("acV 1 0 10cos(1t) 15∠0∘ -75 75∠-180∘", t)
        ' The 1 A splits between the two 1 Ω resistors while V1 − V2 = 5, so V1 + V2 = 1 gives V1
        ' = 3 and V2 = -2.
        t = UI.Table("acI 0,1 1cos(1t)", "acV 1,2 5cos(1t)", "R 1,0 1", "R 2,0 1")
        Assert.Contains("2 2∠-180∘", t)
        Assert.Contains("acV 1 2 5cos(1t) 2∠0∘ -5 5∠-180∘", t)
    End Sub

    <Fact>
    Public Sub AcTheveninAtTheSourceOmegaWithALoad()
        ' Zth is 4 ∥ j4 = 2+j2 and Vth is 10·j4/(4+j4) = 5+j5, so a load of 2 draws (5+j5)/(4+j2)
        ' = 1.5+j0.5, and ½·|I|²·2 = 2.5.
        Dim t = UI.Table("acV 1,0 10cos(2t)", "R 1,2 4", "L 2,0 2", "THEVENIN 2,0 2")
        Assert.Contains("Thevenin's Impedance = 2.828∠45∘", t)
        Assert.Contains("Current = ( 1.5, 0.5) = 1.581∠18.43∘", t)
        Assert.Contains("Complex power = ( 2.5, 0) = 5/2∠0∘", t)
    End Sub

    <Fact>
    Public Sub MixedAcAndDcCircuitsSolveTheirDcPasses()
        ' In the dc pass the ac source is shorted, the L shorts and the C opens, so node 2 sits
        ' midway on two 10 Ω resistors between 0 and 6, at 3.
        Dim t = UI.Table("acV 1,0 10cos(2t)", "dcV 4,0 6", "R 1,2 10", "L 2,3 5", "R 3,4 10", "C 2,0 0.05")
        Assert.Contains("2 3", t)
        Assert.Contains("2 5", UI.Table("acV 1,0 10cos(2t)", "dcI 0,2 1", "R 1,2 10", "R 2,0 10"))
        ' The C opens, so 10 V across 2k gives 5m A and 25m W in each resistor.
        t = UI.Table("dcV 1,0 10", "R 1,2 1k", "C 2,0 1m", "R 2,0 1k")
        Assert.Contains("R 1 2 1k 5m∠0∘ 25m 25m∠0∘", t)
        Assert.Contains("C 2 0 1m 0∠0∘ 0 0∠0∘", t)
    End Sub

    <Fact>
    Public Sub PhasorCircuitWithRmsPolarZAndThevenin()
        Assert.Contains("2 19.639∠-52.34∘", UI.Table("pV 1,0 10,30", "Z 1,2 3+j4", "Z 2,0 -j4", "pI 0,2 1,0"))
        ' With RMS the power is not halved: |10/3|²·(3+j4) gives 33.333 and 55.556∠53.13°.
        Assert.Contains("Z 1 2 3+j4 3.333∠30∘ 33.333 55.556∠53.13∘", UI.Table("pV 1,0 10,30 RMS", "Z 1,2 3+j4", "Z 2,0 -j4"))
        Assert.Contains("pV 1 0 1∠-30∘ -4.33 5∠-150∘", UI.Table("pV 1,0 10,0", "Z 1,0 10,30"))
        Dim t = UI.Table("pV 1,0 10,0", "Z 1,2 4", "Z 2,0 j4", "THEVENIN 2,0 2")
        Assert.Contains("Current = ( 1.5, 0.5) = 1.581∠18.43∘", t)
        Assert.Contains("Complex power = ( 2.5, 0) = 5/2∠0∘", t)
    End Sub

    <Fact>
    Public Sub MultiFrequencySourceGivesEachWave()
        ' The divider halves both the dc term 2 and the 3cos(5t+10) wave, giving 1 and 1.5 at ω 5
        ' and phase 10.
        Assert.Contains("V|2 = 1,1.5|cos|5|10.000", UI.Table("acVm 1,0 2|3cos(5t+10)", "R 1,2 1", "R 2,0 1", "MULTIWAVES V,2"))
    End Sub

    <Fact>
    Public Sub MultiWavesTraceFollowsTheWaveAndItsPhase()
        UI.Simulate("acVm 1,0 3cos(5t+90)", "R 1,0 1", "MULTIWAVES V,1", "PLOT V,1 TRACET,0,1.2,100|X,0,1.2|Y,-4,4")
        For Each point In SuDeclare.xyT(0).p
            ' 3cos(5t+90) equals -3sin(5t), so each traced point must match it to 3 places.
            Assert.Equal(-3 * Math.Sin(5 * point.X), point.Y, 3)
        Next
    End Sub

    <Fact>
    Public Sub MultiFrequencyDcTermShortsTheLAndOpensTheC()
        ' For the dc term the C opens and the L shorts, so node 2 is 2·2/3 = 1.333 and the L
        ' carries 2/3.
        Dim t = UI.Table("acVm 1,0 2|3cos(5t+10)|1sin(10t)", "R 1,2 1", "C 2,0 0.1", "L 2,3 0.2", "R 3,0 2", "MULTIWAVES V,2", "MULTIWAVES I,2,3,L,0.2")
        Assert.Contains(t, Function(l) l.StartsWith("V|2 = 1.33333333333333,2.095|cos|5|"))
        Assert.Contains(t, Function(l) l.StartsWith("I|2|3|L|0.2 = .666666666666667,"))
        t = UI.Table("acIm 0,1 1|2cos(10t+30)|0.5sin(20t)", "R 1,0 2", "C 1,0 0.05", "L 1,2 0.1", "R 2,0 1", "MULTIWAVES V,1", "MULTIWAVES V,1,2")
        Assert.Contains(t, Function(l) l.StartsWith("V|1 = .666666666666667,"))
        Assert.Contains(t, Function(l) l.StartsWith("V|1|2 = 0,"))
    End Sub

    <Fact>
    Public Sub TheveninPowerIsNotHalvedForRmsOrDcSources()
        Dim t = UI.Table("pV 1,0 10,30 RMS", "Z 1,2 3+j4", "Z 2,0 -j4", "pI 0,2 1,0", "Z 2,3 2", "Z 3,0 6,60", "THEVENIN 3,0 4+j2")
        Assert.Contains("Max Power= 7.334", t)
        Assert.Contains("Complex power = ( 5.949, 2.974) = 6.651∠26.57∘", t)
        t = UI.Table("dcV 1,0 10", "R 1,2 1k", "C 2,0 1u", "R 2,0 1k", "THEVENIN 2,0")
        ' Vth is 5 and Rth is 500, so 25/(4·500) = 12.5m, not halved for dc.
        Assert.Contains("Max Power = 12.5m", t)
        Assert.Contains("Max Power(R = 500)= 12.5m", t)
    End Sub

    <Fact>
    Public Sub SelectedDcSourceInAnAcCircuitPutsTheElementsBack()
        Dim t = UI.Table("acV 1,0 10cos(1000t)", "dcV 3,0 6 SELECTED", "R 1,2 1k", "C 2,0 1u", "R 2,3 1k", "L 3,4 1", "R 4,0 2k")
        ' With the ac source shorted, the C open and the L shorted, node 4 is 6 and node 2 is
        ' midway between 0 and 6.
        Assert.Equal({"2 3", "4 6"}, t.Where(Function(l) l.StartsWith("2 ") Or l.StartsWith("4 ")))
        Assert.Contains("C 2 0 1u 0∠0∘ 0 0∠0∘", t)
        Assert.Contains(t, Function(l) l.StartsWith("L 3 4 1 3m"))
        Assert.Equal(10.0, SuDeclare.ele(0).Value)
        ' The next run's powers are not doubled as a dc pass's are.
        Assert.Contains("pV 1 0 1∠-30∘ -4.33 5∠-150∘", UI.Table("pV 1,0 10,0", "Z 1,0 10,30"))
    End Sub

    <Fact>
    Public Sub SuperpositionLogsEachPassOnce()
        Dim t = UI.Table("acV 1,0 10cos(1000t)", "acV 3,0 5cos(500t+20)", "R 1,2 1k", "C 2,0 1u", "L 2,3 2")
        Assert.Equal({"Name= acV Omega= 1K", "Name= acV Omega= 500"}, t.Where(Function(l) l.StartsWith("Name=")))
    End Sub

    <Fact>
    Public Sub SweepStoresTheBodeSamples()
        ' Six log steps from 10^1 to 10^4 give seven half-decade points; with fc = 1/(2π·1k·1u) ≈
        ' 159 Hz, |H| at 10 Hz is 0.998 and the phase is -atan(10/159) = -3.6°.
        UI.Simulate("acV 1,0 1cos(2pi*ft) SweepF,1,4,6,LOG", "R 1,2 1k", "C 2,0 1u", "BODE V,2/V,1 X,1,4,1,LOG|L,300,100,100")
        Dim b = SuDeclare.Bode(0)
        Assert.Equal({10.0, 31.6, 100.0, 316.2, 1000.0, 3162.3, 10000.0}, b.xFreq.Select(Function(f) Math.Round(f, 1)))
        Assert.Equal({0.998, 0.981, 0.847, 0.45, 0.157, 0.05, 0.016}, b.yHcom.Select(Function(h) Math.Round(CDbl(h.Magnitude), 3)))
        Assert.Equal(-3.6, b.yHcomPhase(0), 1)
        Assert.Equal(-89.1, b.yHcomPhase(6), 1)
        ' SweepW steps 100 to 2100 in four steps of 500; at ω = 100, |H| = 100/√(1000² + 100²) =
        ' 0.0995, and at 2100 the phase is 90 − atan(2.1) = 25.46°.
        UI.Simulate("acV 1,0 1cos(wt) SweepW,100,2100,4", "R 1,2 1k", "L 2,0 1", "BODE V,2/V,1 X,100,2100,1|L,300,100,100")
        Assert.Equal(0.0995, SuDeclare.Bode(0).yHcom(0).Magnitude, 4)
        Assert.Equal(25.46, SuDeclare.Bode(0).yHcomPhase(4), 2)
    End Sub

    <Fact>
    Public Sub SweepEstimatesTheMarginsFromTheSamples()
        ' H = 10 / (s + 1)^3: |H| = 1 at 1.908 rad/s with the phase at -187.0, and the phase is
        ' -180 at 1.732 rad/s with |H| = 1.25.
        UI.Simulate("acV 1,0 1cos(wt) SweepW,-1,1,400,LOG", "R 1,2 1", "C 2,0 1", "Vcvs 3,0 1,2,0", "R 3,4 1", "C 4,0 1",
                    "Vcvs 5,0 1,4,0", "R 5,6 1", "C 6,0 1", "Vcvs 7,0 10,6,0", "BODE V,7/V,1 X,-1,1,1,LOG|MARGIN")
        Dim b = SuDeclare.Bode(0)
        Assert.Equal(1.908, b.Wgc, 2)
        ' The phase margin is 180 + (-187.0) = -7.0.
        Assert.Equal(-7.0, b.PM, 1)
        Assert.Equal(1.732, b.Wpc, 2)
        ' The gain margin is -20·log10(1.25) = -1.94 dB.
        Assert.Equal(-1.94, b.GM, 2)
    End Sub
End Class
