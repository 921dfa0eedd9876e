''' <summary>DC node analysis, Thevenin and SELECTED runs, refused circuits (jobs 9, 10, 19).</summary>
<Collection("window")>
Public Class DcTests
    <Fact>
    Public Sub DividerGivesNodeVoltagesAndCurrents()
        ' Divider check: 10 V across two 1k gives node 2 = 10·1k/2k = 5 V. The loop carries 5 mA,
        ' and each resistor dissipates 1k·(5m)² = 25 mW. The source line shows −50 mW because it
        ' delivers 10 V·5 mA.
        Dim t = UI.Table("dcV 1,0 10", "R 1,2 1k", "R 2,0 1k")
        Assert.Contains("2 5", t)
        Assert.Contains("R 1 2 1k 5m 25m", t)
        Assert.Contains("R 2 0 1k 5m 25m", t)
        ' The source's power is expected with a negative sign, while the resistors' power is
        ' positive.
        Assert.Contains("dcV 1 0 10 5m -50m", t)
        ' More than 101 lines, most of them remarks.
        Assert.Contains("2 5", UI.Table(Enumerable.Repeat("' remark", 101).Concat({"dcV 1,0 10", "R 1,2 1k", "R 2,0 1k"}).ToArray))
    End Sub

    <Fact>
    Public Sub VccsCarriesGainTimesTheControllingVoltage()
        ' Node 1 is fixed at 2 V, so the 2m gain drives 2m·2 = 4 mA into node 2. Through 1k that
        ' gives 4 V, and the Vccs row shows −4 V·4 mA = −16 mW. A dependent source's value column
        ' is printed as "----".
        Dim t = UI.Table("dcV 1,0 2", "R 1,0 1k", "Vccs 0,2 2m,1,0", "R 2,0 1k")
        Assert.Contains("2 4", t)
        Assert.Contains("Vccs 0 2 ---- 4m -16m", t)
        ' Here the gain is 1m on V(1) = 10 V, which gives 10 mA from node 1 to node 2. R 2,0 then
        ' sits at 10 V, so the Vccs has 0 V across it and 0 power. The source carries 10 mA for R
        ' 1,0 plus 10 mA for the Vccs, giving 20 mA and −200 mW.
        t = UI.Table("dcV 1,0 10", "R 1,0 1k", "Vccs 1,2 1m,1,0", "R 2,0 1k")
        Assert.Contains("Vccs 1 2 ---- 10m 0", t)
        Assert.Contains("dcV 1 0 10 20m -200m", t)
    End Sub

    <Fact>
    Public Sub SourceCurrentCountsCurrentSourcesAndDependentSources()
        ' R 1,0 draws 10 mA, so the expected 11 mA shows the 1 mA current source is counted in the
        ' source's current.
        Assert.Contains("dcV 1 0 10 11m -110m", UI.Table("dcV 1,0 10", "R 1,0 1k", "dcI 1,0 1m"))
        ' The Cccs has gain 2 on the 5 mA through R 1,2, so it carries 10 mA at 10 V (100 mW). The
        ' source then supplies 5 + 10 = 15 mA.
        Dim t = UI.Table("dcV 1,0 10", "R 1,2 1k", "R 2,0 1k", "Cccs 1,0 2,R,1,2,1k")
        Assert.Contains("Cccs 1 0 ---- 10m 100m", t)
        Assert.Contains("dcV 1 0 10 15m -150m", t)
        ' The Vcvs has gain 5 on V(2) = 1 V, putting 5 V on node 3. R 3,0 then draws 5 mA, which
        ' the Vcvs row shows with −25 mW.
        t = UI.Table("dcV 1,0 2", "R 1,2 1k", "R 2,0 1k", "Vcvs 3,0 5,2,0", "R 3,0 1k")
        Assert.Contains("3 5", t)
        Assert.Contains("Vcvs 3 0 ---- 5m -25m", t)
    End Sub

    <Fact>
    Public Sub CurrentControlledSourcesReadADcVAndAKnownNode()
        ' The controlling current is the dcV's own 5 mA. Gain 2 gives 10 mA, and 10 mA into 500 Ω
        ' makes 5 V, asserted as −5 V with the Cccs current −10 mA.
        Dim t = UI.Table("dcV 1,0 10", "R 1,2 1k", "R 2,0 1k", "Cccs 0,3 2,dcV,1,0,10", "R 3,0 500")
        Assert.Contains("3 -5", t)
        Assert.Contains("Cccs 0 3 ---- -10m -50m", t)
        ' The Ccvs sets 100·5 mA = 0.5 V above node 1, so node 3 = 10.5 V, printed as the fraction
        ' 21/2. The AC run prints the same value as a phasor at 0°.
        Assert.Contains("3 21/2", UI.Table("dcV 1,0 10", "R 1,2 1k", "R 2,0 1k", "Ccvs 3,1 100,R,1,2,1k", "R 3,0 1k"))
        Assert.Contains("3 21/2∠0∘", UI.Table("acV 1,0 10cos(100t)", "R 1,2 1k", "R 2,0 1k", "Ccvs 3,1 100,R,1,2,1k", "R 3,0 1k"))
    End Sub

    <Fact>
    Public Sub SourceCurrentBesideAnOpAmpInputOrABlockedSource()
        ' This is a non-inverting stage with gain 1 + 9k/1k = 10, so node 3 = 10 V. The source
        ' only feeds the op-amp input, so its current and power are both 0.
        Dim t = UI.Table("dcV 1,0 1", "OpAmp 1,2,3 741", "R 3,2 9k", "R 2,0 1k", "R 3,0 2k")
        Assert.Contains("3 10", t)
        Assert.Contains("dcV 1 0 1 0 0", t)
        ' Two sources sit on the same nodes. The expected row shows the 10 V source carrying the
        ' whole 5 mA of the 2k load.
        Assert.Contains("dcV 1 0 10 5m -50m", UI.Table("dcV 1,0 10", "dcV 1,0 5", "R 1,0 2k"))
    End Sub

    <Fact>
    Public Sub TransistorsAndOpAmpGiveTheirHandValues()
        ' Ib = (2 − 0.7)/(10k + 101·1k) ≈ 11.71 µA. That gives Ve = 101·Ib·1k ≈ 1.183 V, Vb ≈
        ' 1.883 V, and Vc = 12 − 2k·100·Ib ≈ 9.658 V. Assert.Equal also fixes the order of the
        ' three node lines.
        Dim t = UI.Table("dcV 1,0 12", "R 1,2 2k", "dcV 3,0 2", "R 3,4 10k", "npn 2,4,5 0.7,100", "R 5,0 1k")
        Assert.Equal({"2 9.658", "4 1.883", "5 1.183"}, t.Where(Function(l) {"2 ", "4 ", "5 "}.Any(Function(p) l.StartsWith(p))))
        ' Emitter at node 2, base at node 4. Ib = (Vb − 2)/10k must equal (12 − Vb −
        ' 0.7)/(2k·101), which gives Vb ≈ 2.439 V, Ve ≈ 3.139 V and Vc = 100·Ib·1k ≈ 4.387 V.
        t = UI.Table("dcV 1,0 12", "R 1,2 2k", "dcV 3,0 2", "R 3,4 10k", "pnp 5,4,2 0.7,100", "R 5,0 1k")
        Assert.Equal({"2 3.139", "4 2.439", "5 4.387"}, t.Where(Function(l) {"2 ", "4 ", "5 "}.Any(Function(p) l.StartsWith(p))))
        ' Inverting gain −10k/1k applied to 1 V gives −10 V.
        Assert.Contains("3 -10", UI.Table("dcV 1,0 1", "R 1,2 1k", "R 2,3 10k", "OpAmp 0,2,3 741"))
    End Sub

    <Fact>
    Public Sub TheveninWithALoadAndASelectedSource()
        ' Vth = 5 V and Rth = 1k‖1k = 500 Ω. A 500 Ω load then takes 5/1000 = 5 mA and 500·(5m)² =
        ' 12.5 mW.
        Dim t = UI.Table("dcV 1,0 10", "R 1,2 1k", "R 2,0 1k", "THEVENIN 2,0 500")
        Assert.Equal({"Thevenin's Voltage = 5(V)", "Thevenin's Resistor = 500(Ω)", "I = 5m(A)", "Power = 12.5m(W)"},
                     t.Where(Function(l) l.StartsWith("Thevenin's ") Or l.StartsWith("I =") Or l.StartsWith("Power")))
        ' Node 2 stays at 5 V, so the 10 mA dcI is left out when the other source is SELECTED.
        t = UI.Table("dcV 1,0 10 SELECTED", "R 1,2 1k", "R 2,0 1k", "dcI 0,2 10m")
        Assert.EndsWith("Selected", UI.Window.Text)
        Assert.Contains("2 5", t)
        ' The plotted quantity may be written in lower case: P = (5/700)^2 * 200 at R = 200.
        UI.Simulate("dcV 1,0 10", "R 1,2 1k", "R 2,0 1k", "THEVENIN 2,0 500", "PLOT Thevenin,p,100,2000 TRACET,100,2000,19")
        ' The trace steps (2000 − 100)/19 = 100 Ω, so p(1) is the sample at R = 200, which gives
        ' 0.0102 W.
        Assert.Equal(0.0102, SuDeclare.xyT(0).p(1).Y, 4)
    End Sub

    <Fact>
    Public Sub AnUnknownLineAndAnEmptyCircuitAreRefused()
        ' The unknown line is echoed back with " ? " appended.
        UI.Simulate("dcV 1,0 10", "R 1,0 1k", "FOO 1,2 3")
        Assert.Equal({"FOO 1,2 3 ? "}, UI.Messages)
        UI.Window.CircuitText.Text = ""
        UI.Window.AnalysisSimulateToolStripMenuItem.PerformClick()
        ' The message list still holds the earlier refusal, so both messages are expected in
        ' order.
        Assert.Equal({"FOO 1,2 3 ? ", "Please Select a Circuit First !"}, UI.Messages)
        UI.Simulate("T 1,0,2,0 2,1")
        ' Only the T line's message is expected after this run, so the earlier messages must not
        ' remain.
        Assert.Equal({"T 1,0,2,0 2,1"}, UI.Messages)
    End Sub
End Class
