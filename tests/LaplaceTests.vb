Imports MathNetNumeric

''' <summary>Laplace analysis, transfer functions and plots (jobs 15-18).</summary>
<Collection("window")>
Public Class LaplaceTests
    ''' <summary>
    ''' No is the last valid index of the first trace's points, so No + 1 points are taken.
    ''' </summary>
    Private Function Trace() As Drawing.PointF()
        Return SuDeclare.xyT(0).p.Take(SuDeclare.xyT(0).No + 1).ToArray
    End Function

    Private Function At(ByVal t As Single) As Double
        ' First throws if no sample lies within 0.0001 of t, so t must be a sample time. For
        ' example, TRACET 0,5,500 steps 0.01, so 2.5 is a sample.
        Return Trace.First(Function(p) Math.Abs(p.X - t) < 0.0001).Y
    End Function

    <Fact>
    Public Sub TimeSeriesOfACapacitorWithAnInitialVoltage()
        ' RC = 1k·1m = 1 s and the capacitor starts at 4 V. So v = 10 + (4 − 10)e^−t = −6e^−t +
        ' 10, and at t = 2.5 this is 10 − 6e^−2.5.
        Dim t = UI.Table("sV 1,0 10u(t)", "R 1,2 1k", "C 2,0 1m,4", "PLOT V,2,0 TRACET,0,5,500|X,0,5|Y,0,12")
        Assert.Contains("2 [-6exp(-1t)+10]u(t)", t)
        Assert.Equal(502, Trace.Length)
        Assert.Equal(10 - 6 * Math.Exp(-2.5), At(2.5), 3)
    End Sub

    <Fact>
    Public Sub OneNodePlotIsTheVoltageToGround()
        UI.Simulate("sV 1,0 10u(t)", "R 1,2 1k", "C 2,0 1m,4", "PLOT V,2 TRACET,0,5,100|Y,-12,12")
        ' V,2 alone is read against ground, so the trace starts at the 4 V initial value.
        Assert.Equal(4, At(0), 3)
        Assert.Equal(10 - 6 * Math.Exp(-5), At(5), 3)
        UI.Simulate("sV 1,0 10u(t)", "R 1,0 1", "PLOT V,1,0 TRACET,0,2,100|RMS,1")
        ' A constant 10 V has an RMS of 10.
        Assert.Equal(10, SuDeclare.xyT(0).RMS, 6)
    End Sub

    <Fact>
    Public Sub PowersOfTAndACcvsBesideAKnownNode()
        ' Node 3 = 5 V, so R 1,3 carries 5 A. The Ccvs adds 2·5 = 10 V to V(4) = −5 V, giving node
        ' 2 = 5 V.
        Assert.Contains("1 [3t^2]u(t)", UI.Table("sV 1,0 3t^2u(t)", "R 1,0 1"))
        Assert.Contains("2 [5]u(t)", UI.Table("sV 1,0 10u(t)", "R 1,3 1", "R 3,0 1", "sV 0,4 5u(t)", "Ccvs 2,4 2,R,1,3,1", "R 2,0 1"))
    End Sub

    <Fact>
    Public Sub DanglingElementsAreDropped()
        ' R 9,1 and R 2,1 lead to nodes nothing else reaches, so node 2 gets no row while the
        ' source still drives its 1 Ω.
        Dim t = UI.Table("R 9,1 1", "R 2,1 1", "sV 1,0 1u(t)", "R 1,0 1")
        Assert.DoesNotContain("2 [1]u(t)", t)
        Assert.Contains("sV 1 0 1u(t) [1]u(t)", t)
        ' With nothing left, Ok on the question goes on once.
        UI.Open("circuit.txt", {"circuit", "sV 1,0 1u(t)", "R 1,2 1"})
        UI.Window.CircuitComboBox.SelectedIndex = 0
        UI.Messages.Clear()
        UI.Answers.Enqueue("OK")
        UI.Window.AnalysisSimulateToolStripMenuItem.PerformClick()
        ' R 1,2 dangles from node 2, which leaves nothing to analyse. The question must appear
        ' once and the "OK" answer is consumed.
        Assert.Equal({"No any Element is used ! Continue ?"}, UI.Messages)
    End Sub

    <Fact>
    Public Sub SwitchOpensAtTwoSeconds()
        ' Before 2 s the capacitor sees 5 V through 1k‖1k, so τ = 0.5 s and v(1) = 5(1 − e^−2).
        ' After the switch opens, it charges toward 10 V with τ = 1 s from v(2) = 5(1 − e^−4) ≈
        ' 4.908, which gives the coefficient 10 − 4.908 = 5.092.
        Dim t = UI.Table("sV 1,0 10u(t)", "R 1,2 1k", "C 2,0 1m", "SOpen 2,3 2", "R 3,0 1k", "PLOT V,2,0 TRACET,0,5,100|Y,0,12")
        Assert.Contains("2 [-5.092exp(-1(t-2))+10]u(t-2)", t)
        Assert.Equal(5 * (1 - Math.Exp(-2)), At(1), 3)
        Assert.Equal(10 - 5.092 * Math.Exp(-3), At(5), 2)
    End Sub

    <Fact>
    Public Sub PeriodicSourceChargesAndDischarges()
        ' The expectations match 5 V for 1 s, then 0 V for 1 s, with τ = 1 s. That gives 5(1 −
        ' e^−1) at t = 1, then decay by e^−0.5 at t = 1.5. The title must end with "sPeriod".
        UI.Simulate("sV 1,0 P|5;1|0;1|x3", "R 1,2 1k", "C 2,0 1m", "PLOT V,2,0 TRACET,0,6,120|Y,0,6")
        Assert.EndsWith("sPeriod", UI.Window.Text)
        Assert.Equal(5 * (1 - Math.Exp(-1)), At(1), 3)
        Assert.Equal(5 * (1 - Math.Exp(-1)) * Math.Exp(-0.5), At(1.5), 3)
    End Sub

    <Fact>
    Public Sub SelectedSourceAndThevenin()
        ' The sI is left out, so node 2 is half of 10.
        Assert.Contains("2 [5]u(t)", UI.Table("sV 1,0 10u(t) SELECTED", "R 1,2 1", "R 2,0 1", "sI 0,2 2u(t)"))
        Dim t = UI.Table("sV 1,0 10u(t)", "R 1,2 1k", "R 2,0 1k", "THEVENIN 2,0")
        ' Polynomials are shown as coefficient lists, so (5)/(1,0) is 5/s and the impedance 500/1
        ' is 1k‖1k.
        Assert.Contains("Thevenin's Voltage = 1*(5)/(1,0)", t)
        Assert.Contains("Thevenin's Impedance = 500*(1)/(1)", t)
    End Sub

    <Fact>
    Public Sub InitialValuesWithoutASourceAddUp()
        ' A series R = 2, L = 1 H (1 A), C = 0.2 F (5 V) loop has s² + 2s + 5, whose roots −1 ± j2
        ' give the e^−t cos/sin terms. In the second circuit, two 1 F capacitors at 5 V and 3 V
        ' settle at 4 V with τ = 1·(1·1/2) = 0.5, giving e^−2t.
        Assert.Contains("2 [5exp(-1t)cos(2t)+5exp(-1t)sin(2t)]u(t)", UI.Table("R 0,1 2", "L 1,2 1,1", "C 2,0 0.2,5"))
        Assert.Contains("1 [1exp(-2t)+4]u(t)", UI.Table("C 1,0 1,5", "R 1,2 1", "C 2,0 1,3"))
    End Sub

    <Fact>
    Public Sub TheveninWithAnInitialValueOrANumericLoad()
        ' The Thevenin impedance of 2 Ω‖(1/0.5s) is 2/(s+1). A 2 Ω load gives a 5 V final value
        ' with τ = 1·0.5, hence e^−2t. Starting from the 4 V initial value gives −1e^−2t; starting
        ' from 0 gives −5e^−2t.
        Dim t = UI.Table("sV 1,0 10u(t)", "R 1,2 2", "C 2,0 0.5,4", "THEVENIN 2,0 R,2")
        Assert.Contains("Thevenin's Impedance = 2*(1)/(1,1)", t)
        Assert.Contains("VconnectedT = [-1exp(-2t)+5]u(t)", t)
        Assert.Contains("VconnectedT = [-5exp(-2t)+5]u(t)", UI.Table("sV 1,0 10u(t)", "R 1,2 2", "C 2,0 0.5", "THEVENIN 2,0 2"))
    End Sub

    <Fact>
    Public Sub SelectedPeriodicAndTheveninRunsStoreTheirPlots()
        UI.Simulate("sV 1,0 10u(t) SELECTED", "R 1,2 1", "C 2,0 1", "PLOT V,2,0 TRACET,0,5,50|X,0,5|Y,0,12")
        ' With RC = 1, the SELECTED run must still store a trace: 10(1 − e^−1) at t = 1.
        Assert.Equal(10 * (1 - Math.Exp(-1)), At(1), 3)
        Const bode = "BODE V,2/V,1 SWEEPW,-1,1,20,LOG|X,-1,1,1,LOG|L,300,100,100"
        For Each circuit In {({"sV 1,0 10u(t) SELECTED", "R 1,2 1", "C 2,0 1", bode}),
                             ({"sV 1,0 P|5;1|0;1|x3", "R 1,2 1", "C 2,0 1", bode}),
                             ({"sV 1,0 10u(t)", "R 1,2 2", "C 2,0 0.5", "THEVENIN 2,0 R,2", bode})}
            UI.Simulate(circuit)
            ' Index 10 of the 21 log samples from 10^−1 to 10^1 is ω = 1. Each run must give
            ' 0.7071 there.
            Assert.Equal(0.7071, SuDeclare.Bode(0).yHcom(10).Magnitude, 4)
        Next
    End Sub

    <Fact>
    Public Sub TracesEndAtTheirWindowBeforeTheLastMark()
        UI.Simulate("sV 1,0 10u(t)", "R 1,2 1k", "C 2,0 1m", "SClose 2,3 5", "R 3,0 1k", "PLOT V,2,0 TRACET,0,1,1000|X,0,1|Y,0,12")
        ' The SClose at 5 s lies past the 0..1 s window. The trace must stop at t = 1 with τ = 1.
        Assert.Equal(10 * (1 - Math.Exp(-1)), Trace.Last.Y, 3)
        UI.Simulate("sV 1,0 P|5;1|0;1|x3", "R 1,2 1", "C 2,0 1", "PLOT V,2,0 TRACET,0,1.5,1000|X,0,1.5|Y,0,6")
        Assert.Equal(5 * (1 - Math.Exp(-1)) * Math.Exp(-0.5), Trace.Last.Y, 3)
        UI.Simulate("sV 1,0 10u(t)", "R 1,2 1k", "C 2,0 1m", "SClose 2,3 2", "R 3,0 1k", "PLOT V,2,0 TRACET,0,1,100|X,0,1|Y,0,12")
        ' The switch at 2 s is also outside the window. The last sample must sit exactly at t = 1.
        Assert.Equal(1.0F, Trace.Last.X)
        Assert.Equal(10 * (1 - Math.Exp(-1)), Trace.Last.Y, 3)
    End Sub

    <Fact>
    Public Sub TransferFunctionsOverOneNodeAndOverElementCurrents()
        ' The impedance ratio is 1/(s+1), so H = e^−t. In the DC case, V(2) = 1 V gives 1 mA in R
        ' 1,2, and 5 V on R 3,0 gives 5 mA, so the ratio is 5.
        Assert.Contains("H= (V,2) / (V,1)=[1exp(-1t)]u(t)", UI.Table("sV 1,0 1u(t)", "R 1,2 1k", "C 2,0 1m", "H V,2/V,1"))
        Assert.Contains("H= (I,3,0,R,1k) / (I,1,2,R,1k)= 5", UI.Table("dcV 1,0 2", "R 1,2 1k", "R 2,0 1k", "Vcvs 3,0 5,2,0", "R 3,0 1k", "H I,3,0,R,1k/I,1,2,R,1k"))
        ' The capacitor current over V1 is 1m·s/(s+1) = 1m − 1m/(s+1). That is an impulse of 1m
        ' plus −1m·e^−t.
        Assert.Contains("H= (I,2,0,C,1m) / (V,1,0)=1md(t) + [-1mexp(-1t)]u(t)", UI.Table("sV 1,0 1u(t)", "R 1,2 1k", "C 2,0 1m", "PRINTH(S) I,2,0,C,1m/V,1,0"))
    End Sub

    <Fact>
    Public Sub TimeFunctionAndDifferentialEquationArePlotted()
        ' Both the space form and the "=" form must give 2e^−3t.
        For Each line In {"H(T) X 2exp(-3t)", "H(T) X=2exp(-3t)"}
            UI.Simulate(line, "PLOT X TRACET,0,2,100|Y,0,2.2")
            Assert.Equal(2, At(0), 3)
            Assert.Equal(2 * Math.Exp(-3), At(1), 3)
        Next
        ' f'' + 3f' + 2f = 1 with f(0) = 1 and f'(0) = 0 gives f = 1/2 + e^−t − 1/2·e^−2t. A
        ' trailing comma after the initial values must also be accepted.
        For Each line In {"INTIDIFFEQ yy ddf+3df+2f=u(t) f(0)=1,df(0)=0", "INTIDIFFEQ yy ddf+3df+2f=u(t) f(0)=1,df(0)=0,"}
            UI.Simulate(line, "PLOT yy TRACET,0,5,100|Y,0,2")
            Assert.Equal(0.5 + Math.Exp(-2.5) - 0.5 * Math.Exp(-5), At(2.5), 3)
        Next
    End Sub

    <Fact>
    Public Sub SymbolicFunctionWithBodeAndNyquist()
        UI.Simulate("H(S) G (1)/(1,1)", "BODE G X,-1,2,1,LOG|SWEEPW,-1,2,30,LOG")
        ' The sweep spans 10^−1..10^2 in 30 steps, so index 10 is ω = 1. There 1/(s+1) has
        ' magnitude 0.7071 and phase −45°.
        Assert.Equal(0.7071, SuDeclare.Bode(0).yHcom(10).Magnitude, 4)
        Assert.Equal(-45, SuDeclare.Bode(0).yHcomPhase(10), 3)
        UI.Simulate("H(S) G (1)/(1,1)", "PLOTNYQUIST G SWEEPW|-10|10|200,X|-1|1,TIMEDELAY|1")
        ' The first sample, at w = -10, is 1/(1-10j) lagged by e^(10j).
        Assert.Equal(0.0456, Nyquist(0, 0), 4)
        Assert.Equal(-0.0885, Nyquist(0, 1), 4)
        ' Poles at ±j0.15 lie between two samples; the detour about them runs off to large values.
        UI.Simulate("H(S) G (1)/(1,0,0.0225)", "PLOTNYQUIST G SWEEPW|-10|10|200,X|-1|1")
        ' At least one row must have a real part larger than 1e5 in magnitude.
        Assert.Contains(Enumerable.Range(0, Nyquist.GetLength(0)), Function(i) Math.Abs(Nyquist(i, 0)) > 100000.0)
    End Sub

    <Fact>
    Public Sub SymbolicFunctionMarginsWithASweepInHertz()
        UI.Simulate("H(S) G (10)/(1,3,3,1)", "BODE G X,-2,1,1,LOG|SWEEPF,-2,1,300,LOG|MARGIN")
        Dim b = SuDeclare.Bode(0)
        ' For 10/(s+1)³, the phase reaches −180° at ω = √3, where the gain is 10/8, so GM = −1.94
        ' dB. The gain reaches 1 at ω ≈ 1.908, where the phase is −187.03°, so PM = −7.03. The
        ' asserted crossover frequencies are these values divided by 2π, in hertz.
        Assert.Equal(0.2757, b.Wpc, 4)
        Assert.Equal(-1.94, b.GM, 2)
        Assert.Equal(0.3037, b.Wgc, 4)
        Assert.Equal(-7.03, b.PM, 2)
    End Sub

    <Fact>
    Public Sub RepeatedPolesAreFoundAsOneAndCloseOnesStayApart()
        UI.Simulate("H(S) G (10)/(1,3,3,1)", "PLOT G TRACET,0,4,8")
        ' 10/(s+1)³ is 5t²e^−t: 5e^−1 at t = 1 and 20e^−2 at t = 2.
        Assert.Equal(5 * Math.Exp(-1), At(1), 3)
        Assert.Equal(20 * Math.Exp(-2), At(2), 3)
        UI.Simulate("H(S) G (1)/(1,2,1.0001)", "PLOT G TRACET,0,4,8")
        ' The roots −1 ± j0.01 must stay distinct, which gives 100e^−t·sin(0.01t).
        Assert.Equal(100 * Math.Exp(-2) * Math.Sin(0.02), At(2), 4)
        ' (s^2-4)/(s^2+4)^2 is t cos(2t).
        UI.Simulate("H(S) G (1,0,-4)/(1,0,8,0,16)", "PLOT G TRACET,0,5,100")
        Assert.Equal(Math.Cos(2), At(1), 3)
        Dim t = UI.Table("sV 1,0 1u(t)", "R 1,2 1", "C 2,0 1", "Vcvs 3,0 1,2,0", "R 3,4 1", "C 4,0 1", "Vcvs 5,0 1,4,0", "R 5,6 1", "C 6,0 1")
        ' Three unity-buffered RC stages with τ = 1, driven by a step, give 1 − e^−t(1 + t +
        ' t²/2). Their last current is t²/2·e^−t.
        Assert.Contains("6 [-1/2t^2exp(-1t)-1t^1exp(-1t)-1exp(-1t)+1]u(t)", t)
        Assert.Contains("R 5 6 1 [1/2t^2exp(-1t)]u(t)", t)
    End Sub

    <Fact>
    Public Sub StepCharacteristicsOfATraceStartingLater()
        UI.Simulate("H(S) G (1)/(1,1,0)", "PLOT G TRACET,1,6,500|STEPPOINTS")
        ' Both expected times carry an offset of 1, the trace's start, plus ln(1/0.9) and ln 2.
        Assert.Equal(1 + Math.Log(1 / 0.9), SuDeclare.xyT(0).ct01, 3)
        Assert.Equal(1 + Math.Log(2), SuDeclare.xyT(0).ct05, 3)
        ' A response that falls from its first sample.
        UI.Simulate("H(S) G (1)/(1,1)", "PLOT G TRACET,1,6,500|STEPPOINTS")
        Assert.Equal(Math.Exp(-1), At(2), 3)
        ' A peak and a trough outside the 1% band: it settles where it falls through 1.01.
        UI.Simulate("H(S) G (1)/(1,0.6,1,0)", "PLOT G TRACET,0,7,500|STEPPOINTS")
        ' The expected settling time is where the response last falls through 1.01.
        Assert.Equal(5.2116, SuDeclare.xyT(0).ct001, 3)
    End Sub

    Private Function Nyquist() As Double(,)
        ' Reads the private Rdata array by reflection. The tests treat column 0 as the real part
        ' and column 1 as the imaginary part.
        Return CType(GetType(Form1).GetField("Rdata", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(UI.Window), Double(,))
    End Function

    <Fact>
    Public Sub RootLocusRunsFromThePoles()
        UI.Simulate("H(S) G (1)/(1,3,2,0)", "PLOTRLOCUS G TRACEK|0.1|100,X|-4|1,Y|-3|3")
        Dim r = Nyquist()
        ' The open-loop poles of 1/(s(s+1)(s+2)) are 0, −1 and −2. They are compared as the first
        ' three rows, rounded and sorted.
        Assert.Equal({-2.0, -1.0, 0.0}, {r(0, 0), r(1, 0), r(2, 0)}.Select(Function(x) Math.Round(x, 6)).OrderBy(Function(x) x))
        ' At k = 6 two branches cross the imaginary axis at ±j√2.
        Assert.Contains(Enumerable.Range(0, r.GetLength(0)), Function(i) Math.Abs(r(i, 0)) < 0.05 And Math.Abs(r(i, 1) - Math.Sqrt(2)) < 0.05)
    End Sub

    <Fact>
    Public Sub PeriodWaveAndPrint()
        UI.Simulate("PLOTPERIODWAVES TriangularWave AMPLITUDE,2|PERIOD,1|TRACET,0,3,300|NWAVE,20|L,300,100")
        ' Amplitude 2 and period 1 with a rise to a peak at 0.5 gives 2·0.3/0.5 = 1.2 at t = 0.3.
        ' Twenty harmonics give 1.99 at the 1.5 s peak.
        Assert.Equal(1.2, At(0.3), 2)
        Assert.Equal(1.99, At(1.5), 2)
        UI.Simulate("PLOTPERIODWAVES RectangularPulseTrain TAU,0.5|AMPLITUDE,2|PERIOD,1|TRACET,0,3,300|NWAVE,400|L,300,100")
        Assert.Equal(2, At(0.1), 2)
        Assert.Equal(0, At(0.5), 2)
        Dim t = UI.Table("H(S) G (1)/(1,1)", "PRINT G POLES,ZEROS,K|2,C")
        ' 1/(s+1) has its pole at −1, and closing the loop with k = 2 moves it to −(1 + 2) = −3.
        Assert.Equal({"Poles:", "(-1 , 0)", "Poles of k = 2", "(-3 , 0)"}, t.SkipWhile(Function(l) l <> "Poles:").Take(4))
        ' A gain that is no number gives the open-loop poles.
        t = UI.Table("H(S) G (1)/(1,1)", "PRINT G K|abc")
        Assert.Equal({"Poles of k = 0", "(-1 , 0)"}, t.SkipWhile(Function(l) l <> "Poles of k = 0").Take(2))
    End Sub
End Class
