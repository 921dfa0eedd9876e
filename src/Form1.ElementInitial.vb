' Resets the simulator's element table and helper string tables to their defaults, and combines
' two Laplace transfer functions. AllElementInitial clears every element slot and the HsVariable
' and PrintVariable tables. LaplaceControlCombine parses a pipe-separated command into two
' NDPolynomial operands, joins them, and returns the result as a coefficient string.
Imports MathNet.Numerics
Imports MathNet.Numerics.LinearAlgebra
Imports MathNet.Numerics.LinearAlgebra.Double
Imports MathNet.Numerics.Complex
Imports System.Numerics
Partial Public Class Form1
    Inherits Form

#Region "ElementInitial"
    ''' <summary>
    ''' Resets element slots 0 to 100 and rows 0 to 20 of HsVariable (columns 0 to 6) and
    ''' PrintVariable (columns 0 to 1), so any slot used past those bounds keeps its old data.
    ''' </summary>
    Public Sub AllElementInitial()
        'Originalize all Elements

        PlotInf.textX = 700 : PlotInf.textY = 10
        PlotSourceNo = -1

        simulate.RMS = False
        NoNode = -1

        For n = 0 To 100
            ele(n).Name = ""
            ele(n).NameBack = ""
            ele(n).depName = ""
            ele(n).L1 = PlotNull
            ele(n).L2 = PlotNull
            ele(n).L3 = PlotNull

            ele(n).Value = 0
            ele(n).ValueText = ""
            ele(n).ValueS = ""
            ele(n).PowerResistor = 0

            ele(n).Current = 0
            ele(n).tCurrent = ""
            ele(n).tDropVoltage = ""
            ele(n).TheveninZtype = ""
            ele(n).TheveninMark = False

            ele(n).depValue = 0
            ele(n).depValueString = ""
            ele(n).depValueInI = 0

            ele(n).Phase = 0
            ele(n).Omega = 0
            ele(n).wave = ""

            ele(n).CIv = 0
            ele(n).LIi = 0
            ele(n).ValueInIpreset = 0
            ele(n).ValueInI = ""

            ele(n).Used = True

            ele(n).nLabel = -100
            ele(n).pLabel = -100
            ele(n).oLabel = -100

            ele(n).Block1X = EmptySingle
            ele(n).Block1Y = EmptySingle
            ele(n).Block2X = EmptySingle
            ele(n).Block2Y = EmptySingle
            ele(n).SelectedSourceMark = False
            ele(n).TimeMark = 0
            ele(n).TimeSign = "+"
            ele(n).STimeNo = -1
            ele(n).freqVI = ""
            ele(n).M2RLC = "R"
            ele(n).LabelNode = ""
            ele(n).LabelOther = ""
            ele(n).LabelValue = ""
            ' ReDim with upper bound 10 gives eleven fresh entries, indexes 0 to 10, which the k
            ' loop below then fills.
            ReDim ele(n).TimeMarkM(10)
            ReDim ele(n).TimeSignM(10)

            ReDim ele(n).Source(10)
            For k = 0 To 10
                ele(n).TimeMarkM(k) = 0
                ele(n).TimeSignM(k) = "+"
                ele(n).Source(k) = NDPZero

            Next

            ele(n).Period = False
            ele(n).L2Negative = False
            ele(n).L2Sign = False

        Next
        For n = 0 To 20
            For k = 0 To 6
                HsVariable(n, k) = ""
            Next

            For k = 0 To 1
                PrintVariable(n, k) = ""
            Next

        Next

    End Sub
#End Region
#Region "Combine"
    ''' <summary>
    ''' Expects "op|first|second", with each operand parsed by ParseElement.LaplaceFindHs; fewer
    ''' than three fields fails on cur(2). An unrecognised op returns the initial NDPolynomial(1).
    ''' </summary>
    Private Function LaplaceControlCombine(s As String) As String
        Dim n1 As New NDPolynomial(1), n2 As NDPolynomial, n3 As NDPolynomial

        Dim cur() As String
        '>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>
        Debug.Print("ControlCombine=== " + s)
        '>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>

        cur = Split(s, "|")

        n2 = New NDPolynomial(ParseElement.LaplaceFindHs(cur(1)))

        n3 = New NDPolynomial(ParseElement.LaplaceFindHs(cur(2)))

        Select Case cur(0).ToUpper

            Case "M", "MINUS"
                n1 = n2 - n3
                n1.Simple()

            Case "D", "DIVIDE"
                n1 = n2 / n3
                n1.Simple()

            ' Unlike the other cases, the product is not passed to Simple.
            Case "S", "SERIAL", "*"
                n1 = n2 * n3

            Case "P", "PARALLEL", "+"
                n1 = n2 + n3
                n1.Simple()

            ' Builds the closed loop N2·D3 / (D2·D3 + N2·N3) after C2One on both operands, then
            ' sets gain C to 1; for example 1/(s+1) with unit feedback gives 1/(s+2).
            Case "B", "FEEDBACK"
                n2.C2One()
                n3.C2One()

                n1.N = n2.N * n3.D
                n1.D = n2.D * n3.D + n2.N * n3.N

                n1.C = 1
        End Select

        n1.Print("Combine=== ")
        Return n1.Coefficients2String

    End Function
#End Region
#Region "ParseEqual"
    Private Function ParseEqual(ByVal s As String) As Boolean


        Dim cur() As String = Split(s, "=")


        ' Input without an "=" splits into one part and returns False here.
        If cur.Length < 2 Then
            Return False
        End If

        Return False
    End Function
#End Region

End Class
