' Builds sampled periodic waveforms from truncated Fourier series and stores the points for
' plotting. Each discrete routine sizes x and y to tpoints+1 entries and steps t from tB by
' (tE-tB)/tpoints. At each sample it sums nWave harmonics and adds dc. DiscreteAllWaveFunction
' picks the routine from Flag. comMultiWave2TSerial evaluates a comma-separated list of sinusoid
' and constant terms into the axis's p array over iNo+1 points. The remaining handlers print test
' values to the debug output, toggle the result-text mode, or change the zoom and redraw.
Imports System
Imports MathNet.Numerics
Imports System.Math
Imports MathNetNumeric.SuDeclare
Imports MathNetNumeric.SuFunction
Imports MathNetNumeric.PlotDeclare
Imports MathNetNumeric.PlotFunction
Imports MathNetNumeric.CSVFile

Imports System.Numerics

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Square wave: 4A/π times the sum of sin((2j-1)ω0t)/(2j-1) over odd harmonics only. Omega0 is
    ''' recomputed here from Period. With nWave=1 at t=Period/4, sin(π/2)=1, so y = 4A/π ≈ 1.273A +
    ''' dc, which is the first-harmonic overshoot of amplitude A.
    ''' </summary>
    Private Sub discreteSquareWave(ByRef a As WaveFunctionParameter)
        Dim temp As Double
        Dim i As Integer, j As Integer, u As Double
        temp = 4 * a.A / PI
        a.Omega0 = 2 * PI / a.Period
        ReDim a.x(a.tpoints)
        ReDim a.y(a.tpoints)
        Dim step0 As Double
        ' Dividing by tpoints gives tpoints+1 samples that start at tB and end near tE. Because t
        ' accumulates by repeated addition, the last sample can differ from tE by rounding.
        step0 = (a.tE - a.tB) / a.tpoints

        Dim Y As Double
        Dim t As Double
        t = a.tB
        For i = 0 To a.tpoints
            Y = 0
            For j = 1 To a.nWave
                u = 2 * j - 1
                Y = Y + Sin(u * a.Omega0 * t) / u
            Next
            Y = Y * temp
            a.x(i) = t
            a.y(i) = Y + a.dc
            t = t + step0
        Next

    End Sub

    ''' <summary>
    ''' Pulse train of height A and width Tau per period, built from cosine terms, so the pulse is
    ''' centred on t=0. X0 is the mean level. With Tau=Period/2, X0=A/2, and u=π/2 makes every
    ''' even-j term vanish.
    ''' </summary>
    Private Sub discreteRectangularPulseTrain(ByRef a As WaveFunctionParameter)
        Dim temp As Double
        Dim i As Integer, j As Integer, u As Double, X0 As Double
        a.Omega0 = 2 * PI / a.Period
        ' The n-th coefficient is 2*A/(n*PI)*Sin(n*PI*Tau/Period); the 1/n is in the sum below.
        temp = 2 * a.A / PI
        X0 = a.A * a.Tau / a.Period
        ReDim a.x(a.tpoints)
        ReDim a.y(a.tpoints)
        Dim step0 As Double
        step0 = (a.tE - a.tB) / a.tpoints

        Dim Y As Double
        Dim t As Double
        t = a.tB
        For i = 0 To a.tpoints
            Y = 0
            ' u does not depend on t, so every sample gets the same value.
            u = PI * a.Tau / a.Period
            For j = 1 To a.nWave
                Y = Y + Sin(j * u) / j * Cos(j * a.Omega0 * t)
            Next
            Y = Y * temp + X0
            a.x(i) = t
            a.y(i) = Y + a.dc
            t = t + step0
        Next
    End Sub

    ''' <summary>
    ''' Sawtooth: A/2 - (A/π)·Σ sin(jω0t)/j. Unlike the square and pulse routines, this uses
    ''' a.Omega0 as already set and never derives it from Period. At t=0 every sine is zero, so y =
    ''' A/2 + dc.
    ''' </summary>
    Private Sub discreteSawtoothWave(ByRef a As WaveFunctionParameter)
        Dim temp1 As Double, temp As Double
        Dim i As Integer, j As Integer
        temp1 = a.A / 2
        temp = a.A / PI
        ReDim a.x(a.tpoints)
        ReDim a.y(a.tpoints)
        Dim step0 As Double, tt As Double, Y As Double
        step0 = (a.tE - a.tB) / a.tpoints
        tt = a.tB
        For i = 0 To a.tpoints
            Y = 0
            For j = 1 To a.nWave
                Y = Y + Sin(j * a.Omega0 * tt) / j
            Next
            Y = temp1 - Y * temp
            a.x(i) = tt
            a.y(i) = Y + a.dc
            tt = tt + step0
        Next
    End Sub
    ''' <summary>
    ''' Alternating-sign sawtooth: the j-th term is (-1)^(j+1)·sin(jω0t)/(jπ), giving +sin/π, then
    ''' -sin(2ω0t)/(2π), and so on. The 0.25 offset is added after scaling by A, so the mean is 0.25
    ''' + dc whatever A is. Omega0 is taken as set by the caller.
    ''' </summary>
    Private Sub discreteSawtoothWave1(ByRef a As WaveFunctionParameter)
        Dim i As Integer, j As Integer
        ReDim a.x(a.tpoints)
        ReDim a.y(a.tpoints)
        Dim step0 As Double, tt As Double, Y As Double
        step0 = (a.tE - a.tB) / a.tpoints
        tt = a.tB
        For i = 0 To a.tpoints
            Y = 0
            For j = 1 To a.nWave
                Y = Y + Sin(j * a.Omega0 * tt) / j / PI * ((-1.0) ^ (j + 1))
            Next
            Y = 0.25 + Y * a.A
            a.x(i) = tt
            a.y(i) = Y + a.dc
            tt = tt + step0
        Next
    End Sub
    ''' <summary>
    ''' Triangle: A/2 - (4A/π²)·Σ cos((2j-1)ω0t)/(2j-1)². Since Σ 1/(2k-1)² = π²/8, the series tends
    ''' to 0 at t=0 and to A at half a period, so the wave runs from 0 to A before dc. The 1/u²
    ''' decay makes it converge with few terms. Omega0 comes from the caller.
    ''' </summary>
    Private Sub discreteTriangularWave(ByRef a As WaveFunctionParameter)
        Dim temp1 As Double, temp As Double
        Dim i As Integer, j As Integer, u As Double
        temp = 4 * a.A / PI / PI
        temp1 = a.A / 2
        ReDim a.x(a.tpoints)
        ReDim a.y(a.tpoints)
        Dim step0 As Double, tt As Double, Y As Double
        step0 = (a.tE - a.tB) / a.tpoints
        tt = a.tB
        For i = 0 To a.tpoints
            Y = 0
            For j = 1 To a.nWave
                u = 2 * j - 1
                Y = Y + Cos(u * a.Omega0 * tt) / u / u
            Next
            Y = temp1 - Y * temp
            a.x(i) = tt
            a.y(i) = Y + a.dc
            tt = tt + step0
        Next
    End Sub

    ''' <summary>
    ''' A/π + (A/2)·sin(ω0t) - (2A/π)·Σ cos(2jω0t)/(4j²-1). Apart from the single fundamental sine,
    ''' only even harmonics appear. Omega0 comes from the caller.
    ''' </summary>
    Private Sub discreteHalfWaveRectifiedSine(ByRef a As WaveFunctionParameter)
        'half-wave rectified sine
        Dim temp1 As Double, temp2 As Double, temp As Double
        Dim i As Integer, j As Integer
        temp = 2 * a.A / PI
        temp2 = a.A / PI
        temp1 = a.A / 2
        ReDim a.x(a.tpoints)
        ReDim a.y(a.tpoints)
        Dim step0 As Double, tt As Double, Y As Double
        step0 = (a.tE - a.tB) / a.tpoints
        tt = a.tB
        For i = 0 To a.tpoints
            Y = 0
            For j = 1 To a.nWave
                Y = Y + Cos(2 * j * a.Omega0 * tt) / (4 * j * j - 1)
            Next
            Y = temp2 + temp1 * Sin(a.Omega0 * tt) - Y * temp
            a.x(i) = tt
            a.y(i) = Y + a.dc
            tt = tt + step0
        Next
    End Sub

    ''' <summary>
    ''' 2A/π - (4A/π)·Σ cos(jω0t)/(4j²-1). Here the harmonics are jω0 rather than 2jω0, so Omega0
    ''' acts as the rectified wave's own fundamental. At j=1 the divisor is 3, at j=2 it is 15.
    ''' </summary>
    Private Sub discretefullWaveRectifiedSine(ByRef a As WaveFunctionParameter)
        'full-wave rectified sine
        Dim temp As Double, temp1 As Double
        Dim i As Integer, j As Integer
        temp = 4 * a.A / PI
        temp1 = 2 * a.A / PI
        ReDim a.x(a.tpoints)
        ReDim a.y(a.tpoints)
        Dim step0 As Double, tt As Double, Y As Double
        step0 = (a.tE - a.tB) / a.tpoints
        tt = a.tB
        For i = 0 To a.tpoints
            Y = 0
            For j = 1 To a.nWave
                Y = Y + Cos(j * a.Omega0 * tt) / (4 * j * j - 1)
            Next
            Y = temp1 - Y * temp
            a.x(i) = tt
            a.y(i) = Y + a.dc
            tt = tt + step0
        Next
    End Sub

    ''' <summary>
    ''' Dispatches on Flag to the routine that fills ww.x and ww.y. A Flag outside these seven cases
    ''' leaves ww untouched.
    ''' </summary>
    Private Sub DiscreteAllWaveFunction(ByRef ww As WaveFunctionParameter, ByRef a As xyAxisx)

        Select Case ww.Flag
            Case WaveFunction.fullWaveRectifiedSine
                discretefullWaveRectifiedSine(ww)
            Case WaveFunction.HalfWaveRectifiedSine
                discreteHalfWaveRectifiedSine(ww)
            Case WaveFunction.RectangularPulseTrain
                discreteRectangularPulseTrain(ww)
            Case WaveFunction.SawtoothWave1
                discreteSawtoothWave1(ww)
            Case WaveFunction.SawtoothWave
                discreteSawtoothWave(ww)
            Case WaveFunction.SquareWave
                discreteSquareWave(ww)
            Case WaveFunction.TriangularWave
                discreteTriangularWave(ww)
        End Select
    End Sub


    ''' <summary>
    ''' Each comma-separated term contributes a constant or val·sin/cos(omega·t + phase), and all
    ''' terms are summed at every sample. Example "2,3|sin|1|90" at t=0 gives 2 + 3·sin(π/2) = 5.
    ''' </summary>
    Private Sub comMultiWave2TSerial(ByRef MultiWave As String, ByRef a As xyAxisx)
        Dim snWave() As String

        Dim ts() As String, i As Integer, j As Integer
        snWave = Split(MultiWave, ",")
        Dim val(0 To snWave.Length - 1) As Double, omega(0 To snWave.Length - 1) As Double, phases(0 To snWave.Length - 1) As Double, wave(0 To snWave.Length - 1) As String
        For i = 0 To snWave.Length - 1
            ' A term is either a bare constant "amp" or "amp|cos|omega|phase" with cos or sin. When a
            ' bar is present, four fields are required, and fewer raise an index exception at
            ' ts(2) or ts(3).
            ts = Split(snWave(i), "|")
            If ts.Length = 1 Then
                wave(i) = ""
                val(i) = String2ValueMD(ts(0))
            Else
                ' A wave other than cos or sin leaves wave(i) unset, so the term falls to Case Else
                ' and adds val as a constant.
                If ts(1).Trim.ToUpper = "COS" Then wave(i) = "cos"
                If ts(1).Trim.ToUpper = "SIN" Then wave(i) = "sin"
                val(i) = String2ValueMD(ts(0))
                omega(i) = String2ValueMD(ts(2))
                ' Phase is entered in degrees and converted here. Below it is added, giving
                ' val*sin(omega*t + phase).
                phases(i) = String2ValueMD(ts(3)) * deg2pi
            End If
        Next
        Dim u As Double, value As Double, value1 As Double
        ' a.p gets iNo+1 points spaced (tE-tB)/iNo apart from tB, with the same endpoint and
        ' rounding behaviour as the discrete routines.
        ReDim a.p(a.iNo)
        u = (a.tE - a.tB) / a.iNo
        value = a.tB
        For i = 0 To a.iNo
            value1 = 0
            For j = 0 To snWave.Length - 1
                Select Case wave(j)
                    Case "sin"
                        value1 += val(j) * Sin(omega(j) * value + phases(j))
                    Case "cos"
                        value1 += val(j) * Cos(omega(j) * value + phases(j))
                    Case Else
                        value1 += val(j)
                End Select
            Next
            a.p(i).X = value
            a.p(i).Y = value1
            value = value + u
        Next
    End Sub


    ''' <summary>
    ''' Prints String2ValueMD's results for several expressions containing pi, so its parsing of
    ''' constants and operator chains can be checked by eye.
    ''' </summary>
    Private Sub TestToolStripMenuItem2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Debug.Print("PI=== " & String2ValueMD("pi"))
        Debug.Print("2*PI=== " & String2ValueMD("2*pi"))
        Debug.Print("2*PI/4=== " & String2ValueMD("2*pi/4"))
        Debug.Print("2*PI/4*3=== " & String2ValueMD("2*pi/4*3"))
        Debug.Print("2/pi=== " & String2ValueMD("2/pi"))

    End Sub

    ''' <summary>
    ''' ResultText alternates between 0 and 1 on each click, and the whole plot is redrawn to show
    ''' the new mode. The reset checks only for exactly 2, so the alternation relies on the value
    ''' starting at 0 or 1.
    ''' </summary>
    Private Sub ModeText_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ModeText.Click
        PlotDeclare.PlotInf.ResultText += 1
        If PlotDeclare.PlotInf.ResultText = 2 Then PlotDeclare.PlotInf.ResultText = 0
        AllPlot()
    End Sub

    Private Sub SuPicture_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles SuPicture.MouseLeave

    End Sub


    Private Sub GBCircuit_Enter(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GBCircuit.Enter

    End Sub

    ''' <summary>
    ''' Runs comDecodeSin on three sample strings (cosine, bare constant, sine with phase) and
    ''' prints the parsed fields. One elementInformation is reused across all three calls.
    ''' </summary>
    Private Sub ComdecodesinToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim a As elementInformation
        a = New elementInformation
        comDecodeSin("3cos(2t)", a)
        Debug.Print("3cos(2t)  value= " & a.Value & "  wave= " & a.wave & "   omega= " & a.Omega & "  phase= " & a.Phase)
        comDecodeSin("9", a)
        Debug.Print("9  value= " & a.Value & "  wave= " & a.wave & "   omega= " & a.Omega & "  phase= " & a.Phase)
        comDecodeSin("4sin(2.5t+10)", a)
        Debug.Print("4sin(2.5t+10)  value= " & a.Value & "  wave= " & a.wave & "   omega= " & a.Omega & "  phase= " & a.Phase)


    End Sub


    Private Sub RealToolStripMenuItem1_Click(sender As Object, e As EventArgs)
    End Sub

    Private Sub PeriodicWaveToolStripMenuItem_Click(sender As Object, e As EventArgs)

    End Sub

    Private Sub SquareWaveToolStripMenuItem_Click(sender As Object, e As EventArgs)

    End Sub

    ''' <summary>
    ''' Samples f1 = sqrt(1-x²) on [0,1], whose exact integral is π/4 ≈ 0.7854, and prints Simpson's
    ''' estimate for comparison. nstep = 2 + 2·10 = 22 intervals, an even count. hx = 1/22, and F(0)
    ''' to F(22) hold the 23 samples, inside the array's 24 slots.
    ''' </summary>
    Private Sub SimpsonTestToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim f1 As simpson = Function(x) Sqrt(1 - x ^ 2)
        Dim f2 As simpson = Function(x) 1 * x ^ 3 - 4 * x ^ 2 + 1 * x + 6
        Dim f3 As simpson = Function(x) 2 * x ^ 2 - 2 * x - 2
        Dim i As Integer, num As Integer, nstep As Integer, hx As Double, xp As Double
        Dim F(), s, value As Double
        Dim t As Double = 0.0R
        Dim a As Double = 1.0R
        num = 10
        nstep = 2 + num * 2
        ReDim F(nstep + 1)

        hx = (a - t) / nstep
        xp = t
        For i = 0 To nstep
            F(i) = f1(xp)
            xp = xp + hx
        Next
        value = Simpson(t, a, nstep, F)
        Debug.Print("SimpsonTest=== " & value)

    End Sub

    ''' <summary>
    ''' Each wheel notch moves zoomfactor by 0.05 in the wheel's direction, clamped to [0.5, 2.5].
    ''' For example, 2.48 + 0.05 becomes 2.5. SuPictureSet runs before AllPlot so the redraw uses
    ''' the new zoom.
    ''' </summary>
    Private Sub SuPicture_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles SuPicture.MouseWheel
        If e.Delta > 0 Then
            zoomfactor += 0.05
        Else
            zoomfactor -= 0.05
        End If
        If zoomfactor < 0.5 Then zoomfactor = 0.5
        If zoomfactor > 2.5 Then zoomfactor = 2.5

        SuPictureSet()
        AllPlot()

    End Sub
    Private Sub PolynomialToolStripMenuItem_Click(sender As Object, e As EventArgs)

    End Sub

End Class

Namespace PlotFunction
    ''' <summary>The integrand that SimpsonTestToolStripMenuItem_Click samples.</summary>
    Friend Delegate Function simpson(ByVal x As Double) As Double
End Namespace
