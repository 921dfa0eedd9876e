Imports System.Globalization
Imports System.Threading
Imports MathNet.Numerics
Imports MathNetNumeric

''' <summary>The polynomial, inverse-transform, value and two-port rules the analyses rest on.</summary>
<Collection("window")>
Public Class MathTests
    <Fact>
    Public Sub PolynomialsKeepTheirCoefficients()
        Dim p As New Polynomial(1.0, 2.0)
        Dim q = -p
        ' The constructor's arguments come back in reverse order in the wrapped coefficient list,
        ' and negation flips each sign.
        Assert.Equal({2.0, 1.0}, p.p.Coefficients)
        Assert.Equal({-2.0, -1.0}, q.p.Coefficients)
        Assert.False(New Polynomial("").IsOne)
        Assert.Equal(4.0, New NDPolynomial(2, "2", "1,1").dcGain)
    End Sub

    <Fact>
    Public Sub DelayedTermsShiftEveryT()
        ' Denominator 1,2,1 is (s+1)^2, a double pole at -1, so the term delayed by 2 is
        ' (t-2)·exp(-(t-2)).
        Dim s = New InverseLaplace(New NDPolynomial(1, "1", "1,2,1")).TimeDomainString(2)
        Assert.Contains("(t-2)^1exp(-1(t-2))", s)
        ' Here s^2+2s+5 = (s+1)^2+4, which gives exp(-t)·sin(2t), again shifted by the delay of 2.
        s = New InverseLaplace(New NDPolynomial(1, "1", "1,2,5")).TimeDomainString(2)
        Assert.Contains("exp(-1(t-2))sin(2(t-2))", s)
    End Sub

    <Fact>
    Public Sub ValuesWithPrefixes()
        ' The prefixes multiply through: 2 × milli × pi = 0.002π.
        Assert.Equal(0.002 * Math.PI, SuFunction.String2Value("2mpi"), 9)
        Assert.Equal(-4700, UI.Window.TGMkmunp("-4.7k"), 6)
        Dim culture = Thread.CurrentThread.CurrentCulture
        Try
            ' German culture writes decimals with a comma, so this checks that "1.5k" still parses
            ' as 1500.
            Thread.CurrentThread.CurrentCulture = New CultureInfo("de-DE")
            Assert.Equal(1500, UI.Window.TGMkmunp("1.5k"), 6)
        Finally
            ' Restoring the culture keeps later tests on this thread unaffected.
            Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub TwoPortConversions()
        ' Y = [2 1; 1 3] gives G = [5 1; -1 1] / 3.
        SuDeclare.zy.x11 = 2 : SuDeclare.zy.x12 = 1 : SuDeclare.zy.x21 = 1 : SuDeclare.zy.x22 = 3
        UI.Window.TwoPortParameterConversion("Y2G")
        ' det Y = 2·3 − 1·1 = 5, and dividing by y22 = 3 gives 1.6667.
        Assert.Equal({1.6667, 0.3333, -0.3333, 0.3333}, Parameters)
        ' T = [2 3; 1 2] gives H = [1.5 0.5; -0.5 0.5].
        SuDeclare.zy.x11 = 2 : SuDeclare.zy.x12 = 3 : SuDeclare.zy.x21 = 1 : SuDeclare.zy.x22 = 2
        UI.Window.TwoPortParameterConversion("T2H")
        Assert.Equal({1.5, 0.5, -0.5, 0.5}, Parameters)
    End Sub

    Private Function Parameters() As Double()
        ' Only the real parts are kept, rounded to four places, so the arrays can be compared
        ' exactly against hand-worked values.
        Return {SuDeclare.zy.x11, SuDeclare.zy.x12, SuDeclare.zy.x21, SuDeclare.zy.x22}.Select(Function(c) Math.Round(CDbl(c.Real), 4)).ToArray
    End Function
End Class
