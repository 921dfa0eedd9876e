' Menu handlers for a circuit form that try out Laplace-transform helpers and run Laplace circuit
' analysis. The demo handlers turn time-domain source strings into s-domain NDPolynomial or
' MNDPolynomial values, combine them with the overloaded +, * and / operators, and print them or
' their InverseLaplace time-domain form to the debug output. Each analysis handler stores a
' CircuitType in PlotInf.CalculateType, and some also set TimeStart, before calling
' LaplaceCircuitReadData. That method reads on that setting, parses CircuitText into ele(), runs
' the matching analysis, plots, and restores any saved figure layout from Fdata. The string
' helpers strip spaces, and 檔案 derives the SuFile path fields together with FullPath and
' FullPathFig.
Imports System.IO

Imports System.Math
Imports System.Drawing.Drawing2D

Imports SuDeclare.SuFile
Imports SuDeclare.SuInit
Imports SuDeclare.Globals
Imports PlotDeclare
Imports PlotDeclare.Globals


Imports MathNet.Numerics
Imports MathNet.Numerics.LinearAlgebra.Double
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Sends strings made of delayed unit steps, with terms separated by | or a comma, through
    ''' LaplaceSourceMU on one MNDPolynomial instance, and prints after each string is parsed.
    ''' </summary>
    Private Sub UnitToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)


        Dim aPolynomial As New MNDPolynomial
        Dim s As String


        s = " -10u(t-8)|10u(t)|-10u(t-4)|10u(t) "

        aPolynomial.LaplaceSourceMU(s)
        aPolynomial.Print("ex15.5 : ")


        s = " 20u(t),-10u(t-4),-10u(t-8) "
        aPolynomial.LaplaceSourceMU(s)
        aPolynomial.Print("pp15.5 : " + s + " => ")
        aPolynomial.testValueAt()

        s = "2tu( t), -2u(t-1), -2(t-1)u(t-1)"
        aPolynomial.LaplaceSourceMU(s)
        aPolynomial.Print("ex15.6 : " + s + " => ")
        aPolynomial.ValueAt(0, 1.1, 110)

        s = " 10u(t-2),-10u(t-3) "
        aPolynomial.LaplaceSourceMU(s)
        aPolynomial.Print("ex15.5 : " + s + " => ")
        aPolynomial.ValueAt(1.9, 3.1, 121)


    End Sub

    ''' <summary>
    ''' Runs a long list of single source strings through LaplaceSourceM and prints each result. The
    ''' strings show the accepted forms: a leading coefficient or fraction such as 1/7, exp, sin and
    ''' cos with a phase, t^(n), d(t), u(t) and u(t-a), and terms joined by | or a comma.
    ''' </summary>
    Private Sub LaplaceSourceToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Debug.Print(" -------------------------------- ")
        Dim aPolynomial As NDPolynomial
        Dim aInverseLaplace As InverseLaplace
        Dim s As String

        s = "1/7 exp(-1/2t)"
        aPolynomial = LaplaceSourceM(s)
        aPolynomial.Print(s)
        aPolynomial = LaplaceSourceM(" 6cos(2t)")
        aPolynomial.Print("6 cos(2t)")
        aPolynomial = LaplaceSourceM(" 3sin(2t-30)")
        aPolynomial.Print("3sin(2t-30)")
        aPolynomial = LaplaceSourceM(" 3cos(2t+60)")
        aPolynomial.Print("3cos(2t+60)")


        aPolynomial = LaplaceSourceM(" 7exp(-2t)sin(3t)")
        aPolynomial.Print(" 7exp(-2t)sin(3t)")
        aPolynomial = LaplaceSourceM(" 17exp(-2t)cos(3t)")
        aPolynomial.Print(" 17exp(-2t)cos(3t)")
        aPolynomial = LaplaceSourceM(" 13exp(-2t)")
        aPolynomial.Print("  13exp(-2t)")

        aPolynomial = LaplaceSourceM(" 11exp(-1/3t)u(t)")
        aPolynomial.Print(" 11exp(-1/3t)u(t)")

        aPolynomial = LaplaceSourceM(" 12u(t)")
        aPolynomial.Print(" 12u(t)")


        aPolynomial = LaplaceSourceM(" 8cos(2t)")
        aPolynomial.Print("8 cos(2t)")

        aPolynomial = LaplaceSourceM(" d(t)")
        aPolynomial.Print("d(t)")


        aPolynomial = LaplaceSourceM(" 2u(t)")
        aPolynomial.Print("2u(t)")


        aPolynomial = LaplaceSourceM(" t^(2)sin(2t)u(t)")
        aPolynomial.Print("t^(2)sin(2t)u(t)")
        ' The transform of t^2 f(t) is the second s-derivative of F(s), so the two Differential
        ' calls here can be set beside the t^(2)sin(2t)u(t) results printed around them.
        Dim d1 As New NDPolynomial(1, "2", "1,0,4")
        d1.Print("d1")
        d1.Differential()
        d1.Print("d1d1")
        d1.Differential()
        d1.Simple()
        d1.Print("d1d2")
        aPolynomial = LaplaceSourceM(" sin(2t)u(t)")
        aPolynomial.Print("sin(2t)u(t)")

        aPolynomial = LaplaceSourceM(" t^(2)sin(2t)u(t)")
        aPolynomial.Print("t^(2)sin(2t)u(t)")


        aPolynomial = LaplaceSourceM(" cos(3t)u(t)")
        aPolynomial.Print("cos(3t)u(t)")
        aPolynomial = LaplaceSourceM(" t^(1)cos(3t)u(t)")
        aPolynomial.Print("t^(1)cos(3t)u(t)")
        aPolynomial = LaplaceSourceM(" t^(2)cos(3t)u(t)")
        aPolynomial.Print("t^(2)cos(3t)u(t)")


        aPolynomial = LaplaceSourceM(" 2t")
        aPolynomial.Print("2t")

        aPolynomial = LaplaceSourceM(" t^(3)")
        aPolynomial.Print("t^(3)")
        aPolynomial = LaplaceSourceM("1/3d(t)")
        aPolynomial.Print("1/3d(t)")
        aPolynomial = LaplaceSourceM(" 4texp(-2t)")
        aPolynomial.Print("4texp(-2t)")
        Dim aPolynomial1 As NDPolynomial
        aPolynomial1 = LaplaceSourceM(" 2exp(-t)")
        aPolynomial1.Print(" 2exp(-t)")

        Dim ans As NDPolynomial
        ' Adds the transforms of 2exp(-t) and 4texp(-2t) with the overloaded + operator, then
        ' passes the sum to InverseLaplace to print it back in the time domain.
        ans = aPolynomial1 + aPolynomial
        ans.Print("z= ")
        aInverseLaplace = New InverseLaplace(ans)
        aInverseLaplace.TimeDomainPrint("t-Domain= ")


        aPolynomial = LaplaceSourceM(" 5t^(2)u(t)")
        aPolynomial.Print("5t^(2)u(t)")

        aPolynomial = LaplaceSourceM("u(t),u(t-2) ")
        aPolynomial.Print("u(t)|u(t-2) ")


        aPolynomial = LaplaceSourceM("-2000tu(t) ")
        aPolynomial.Print("-2000tu(t) ")

        aPolynomial = LaplaceSourceM(" 4u(t)")
        aPolynomial.Print("4u(t)")
        Debug.Print(" -------- asdf ")
        ' A | joins a step term and a ramp term into one source, and the combined transform is
        ' then inverted.
        aPolynomial = LaplaceSourceM("4u(t)|-2000tu(t) ")
        aPolynomial.Print("4u(t)|-2000tu(t) ")
        aInverseLaplace = New InverseLaplace(aPolynomial)
        aInverseLaplace.TimeDomainPrint(" timedomain ")
        Debug.Print(" -------- ========= ")

        aPolynomial = LaplaceSourceM(" 12")
        aPolynomial.Print(" 12")

        '  polynomial

        aPolynomial = LaplaceSourceM(" 5texp(-2t)")
        aPolynomial.Print("5texp(-2t)")
        aPolynomial = LaplaceSourceM(" t^(2)exp(-3t)")
        aPolynomial.Print("t^(2)exp(-3t)")

        aPolynomial = LaplaceSourceM(" 3sin(2t)")
        aPolynomial.Print("3sin(2t)")

        aPolynomial = LaplaceSourceM(" u(t)")
        aPolynomial.Print("u(t)")

        aPolynomial = LaplaceSourceM(" u(-t)")
        aPolynomial.Print("u(-t)")
        aPolynomial = LaplaceSourceM("u(t)|u(t-2) ")
        aPolynomial.Print("u(t)+ u(t-2) ")

        '  polynomial
        s = " exp(-5t)u(t)"
        aPolynomial = LaplaceSourceM(s)
        aPolynomial.Print(s)

        '  polynomial
        s = " d(t)"
        aPolynomial = LaplaceSourceM(s)
        aPolynomial.Print(s)

        s = " tu(t)"
        aPolynomial = LaplaceSourceM(s)
        aPolynomial.Print(s)

        s = " 50cos(3t)u(t)"
        aPolynomial = LaplaceSourceM(s)
        aPolynomial.Print(s)


        '  polynomial
        s = " 50sin(3t)u(t)"
        aPolynomial = LaplaceSourceM(s)
        aPolynomial.Print(s)


        s = " sin(6t)u(t)"
        aPolynomial = LaplaceSourceM(s)
        aPolynomial.Print(s)

        s = " exp(-5t)sin(6t)u(t)"
        aPolynomial = LaplaceSourceM(s)
        aPolynomial.Print(s)

        s = " exp(-2t)cos(10t)u(t)"
        aPolynomial = LaplaceSourceM(s)
        aPolynomial.Print(s)

        s = " -1/7exp(-1/2t)"
        aPolynomial = LaplaceSourceM(s)
        aPolynomial.Print(s)

        s = " cos(2t)u(t)|exp(-4t)u(t) "
        aPolynomial = LaplaceSourceM(s)
        aPolynomial.Print(s)

        'Homework More
        '   sin(2t)u(t) + 4u(t), u(t), u(-t), sin(2t)u(t),t^(2)sin(2t)u(t), cos(3t)u(t) t^(2)cos(3t)u(t)
        aPolynomial = LaplaceSourceM(" t^(2)sin(2t)u(t) ")
        aPolynomial.Print("ex 15.4: t^(2)sin(2t)u(t) ")

        s = " t^(2)sin(2t)u(t) "
        aPolynomial = LaplaceSourceM(s)
        aPolynomial.Print("ex15.4 : " + s)


        s = " sin(2t)u(t) "
        aPolynomial = LaplaceSourceM(s)
        aPolynomial.Print("sin(2t)u(t) : " + s)
        ' Differentiates sin(2t)u(t) twice and simplifies it, to match the t^2 rule against the
        ' t^(2)sin(2t)u(t) line at 227; the cos(3t) block below does the same for t^(2)cos(3t).
        aPolynomial.Differential()
        aPolynomial.Print("sin(2t)u(t)' : " + s)
        aPolynomial.Differential()
        aPolynomial.Print("sin(2t)u(t)'' : " + s)
        aPolynomial.Simple()
        aPolynomial.Print("sin(2t)u(t)'' : " + s)
        Debug.Print("?????????++++++++++++++++++++++ +++++++++++++++== ++++++++++++++ ")

        s = " t^(2)cos(3t)u(t) "
        aPolynomial = LaplaceSourceM(s)
        aPolynomial.Print("pp15.4 : t^(2)cos(3t)u(t) " + s)


        s = " cos(3t)u(t) "
        aPolynomial = LaplaceSourceM(s)
        aPolynomial.Print("cos(3t)u(t) : " + s)
        aPolynomial.Differential()
        aPolynomial.Print("cos(3t)u(t)' : " + s)
        aPolynomial.Differential()
        aPolynomial.Print("cos(3t)u(t)'' : " + s)
        aPolynomial.Simple()
        aPolynomial.Print("cos(3t)u(t)'' : " + s)
        Debug.Print("+++++++++++++++++++++++++++ +++++++++++++++== ++++++++++++++ ")

        ' Sends the step-train string from UnitToolStripMenuItem_Click through LaplaceSourceMU
        ' again, from this menu.
        Dim aMMPolynomial As New MNDPolynomial

        s = " -10u(t-8)|10u(t)|-10u(t-4)|10u(t) "
        aMMPolynomial.LaplaceSourceMU(s)
        aMMPolynomial.Print("ex15.5 : ")


        s = " -d(t) "
        aPolynomial = LaplaceSourceM(s)
        aPolynomial.Print("ex15.4 : " + s)

        s = " sin(4t)u(t)|4u(t) "
        aPolynomial = LaplaceSourceM(s)
        aPolynomial.Print("ex15.4 : " + s)
        s = " d(t),2u(t),-3exp(-2t)u(t) "
        aPolynomial = LaplaceSourceM(s)
        aPolynomial.Print(s)


        s = " cos(2t)u(t),exp(-4t)u(t) "
        aPolynomial = LaplaceSourceM(s)
        aPolynomial.Print(s)

        Debug.Print("========================================")

    End Sub


    ''' <summary>
    ''' Shows the two uses of a transfer function: finding H from a known input and output, then
    ''' using a given H to get an output and its impulse response.
    ''' </summary>
    Private Sub LTransferFunctionToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        '∫dt  和d/dt 只適用於 n-Domain 的Th轉換， t-Domain三角函數無法處理。
        Debug.Print(" ex 16.7 ================= ")
        Dim HH As NDPolynomial
        Dim aPolynomial As NDPolynomial
        Dim aPolynomial1 As NDPolynomial
        Dim aInverseLaplace As InverseLaplace

        aPolynomial = LaplaceSourceM("10exp(-t)cos(4t)u(t)")
        aPolynomial.Print(" 10exp(-t)cos(4t)")
        aPolynomial1 = LaplaceSourceM("exp(-t)u(t)")
        aPolynomial1.Print(" exp(-t)u(t)")
        ' H(s) = Y(s)/X(s): the response 10exp(-t)cos(4t)u(t) divided by the input exp(-t)u(t).
        HH = aPolynomial / aPolynomial1
        HH.Print("H= ")
        aInverseLaplace = New InverseLaplace(HH)
        aInverseLaplace.TimeDomainPrint()


        Debug.Print(" pp 16.7 ================= ")
        aPolynomial1 = LaplaceSourceM("10exp(-3t)u(t)")
        aPolynomial1.Print("X= ")
        HH = New NDPolynomial(2, "1,0", "1,6")
        HH.Print("H= ")
        ' The output transform is Y(s) = H(s)·X(s), so inverting it gives y(t) for the input
        ' 10exp(-3t)u(t).
        aPolynomial = HH * aPolynomial1
        aPolynomial.Print("Y= ")
        aInverseLaplace = New InverseLaplace(aPolynomial)
        aInverseLaplace.TimeDomainPrint("y")

        ' Inverting H alone gives the impulse response h(t).
        aInverseLaplace = New InverseLaplace(HH)
        aInverseLaplace.TimeDomainPrint("h")
    End Sub

    Private Sub Label1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' Copies characters from left to right, dropping spaces and stopping at the first apostrophe,
    ''' so anything after an apostrophe is cut off. For example, "ab c 'x" gives "abc", and an empty
    ''' input gives "".
    ''' </summary>
    Private Function CompactName(ByVal s As String) As String
        ' to reduce file name size
        Dim ss, cs As String
        ss = ""
        cs = ""

        For i1 As Integer = 1 To s.Length

            cs = Mid(s, i1, 1)
            If cs = "'" Then
                Exit For
            End If
            If (cs <> " ") Then
                ss = ss + cs
            End If
        Next
        Return ss
    End Function

    ''' <summary>
    ''' Scans back from the end for the last backslash and splits the path there. For
    ''' "C:\d\cir1.txt" it gives FileName "cir1", with the last four characters removed as the
    ''' extension, FigPath "C:\d" and FigDirectory "C:\d\cir1". It then builds FullPathFig
    ''' "C:\d\cira.fig" and FullPath "C:\d\cir.txt" from the name less its last character. The path
    ''' needs a backslash followed by at least five characters, or the Mid calls get a negative
    ''' length.
    ''' </summary>
    Private Sub 檔案(ByVal s As String)
        ' read files 
        SuFile.FileNamePathWhole = s
        For i = Len(SuFile.FileNamePathWhole) To 1 Step -1
            If Mid(SuFile.FileNamePathWhole, i, 1) = "\" Then
                SuFile.FileName = Mid(SuFile.FileNamePathWhole, i + 1, Len(SuFile.FileNamePathWhole) - i)
                SuFile.FileName = Mid(SuFile.FileName, 1, Len(SuFile.FileName) - 4)
                SuFile.FigPath = Mid(SuFile.FileNamePathWhole, 1, i - 1)
                SuFile.FigDirectory = SuFile.FigPath + "\" + SuFile.FileName
                SuFile.FigDirName = SuFile.FileName
                Exit For
            End If
        Next
        GBCircuit.Text = "File Name : " + SuFile.FileName
        Debug.Print(" FileName===== ")
        Debug.Print(SuFile.FileName)
        Debug.Print(SuFile.FigPath)
        ' FullPath first holds the shortened name and is then overwritten with the .txt path, so
        ' FullPathFig must be built in between.
        FullPath = Mid(SuFile.FileName, 1, SuFile.FileName.Length - 1)
        FullPathFig = SuFile.FigPath + "\" + FullPath + "a.fig"
        FullPath = SuFile.FigPath + "\" + FullPath + ".txt"
        Debug.Print("fileName=== " + FullPath)
        Debug.Print(s)
    End Sub
    ''' <summary>
    ''' Removes every space character, and only spaces, so names that differ only by spaces compare
    ''' equal. Unlike CompactName, it does not stop at an apostrophe.
    ''' </summary>
    Public Function DeleteSSpace(ByVal s As String) As String
        Dim ss, cs As String
        ss = ""
        cs = ""

        For i1 As Integer = 1 To s.Length

            cs = Mid(s, i1, 1)
            If (cs <> " ") Then
                ss = ss + cs
            End If
        Next
        Return ss


    End Function

    ''' <summary>
    ''' Restores node layout only when a circuit is selected and its name plus "Fig", with spaces
    ''' removed, equals CircuitName with spaces removed. For example, the item "RC 1" must match
    ''' "RC1Fig". Records are split on "$$$" and fields on "#", and field 5 is split further on
    ''' commas.
    ''' </summary>
    Private Sub SeperateCircuitFigContent(ByVal CircuitName As String, ByVal ss As String)
        Dim s0, s1 As String
        Dim a() As String
        Dim A4(), A5() As String

        If CircuitComboBox.SelectedIndex = -1 Then
            Debug.Print("Need to select a CircuitFile !!!! ")
            Exit Sub
        End If

        s1 = CircuitComboBox.SelectedItem.ToString + "   Fig"
        s1 = DeleteSSpace(s1)
        CircuitName = DeleteSSpace(CircuitName)
        If s1 <> CircuitName Then

            Exit Sub
        End If

        Debug.Print("ss== " + ss)
        a = Split(ss, "$$$")

        ' The loop runs from 0 to PlotNodeNo inclusive, so ss must hold PlotNodeNo+1 records, each
        ' with at least eight # fields and six comma fields, or an index goes out of range.
        For i = 0 To PlotNodeNo
            Debug.Print("BBBB = " + a(i))
            A4 = Split(a(i), "#")
            PlotNode(i).x = A4(0)
            PlotNode(i).y = A4(1)
            PlotNode(i).selfC1 = A4(2)
            PlotNode(i).selfC2 = A4(3)
            PlotNode(i).eleNo = A4(4)
            s0 = A4(5)
            A5 = Split(s0, ",")
            PlotNode(i).PlotType = A5(0)
            PlotNode(i).Label = A5(1)
            PlotNode(i).ConnNo = A5(2)
            PlotNode(i).Width = A5(3)
            PlotNode(i).Ox = A5(4)
            PlotNode(i).Oy = A5(5)
            s0 = A4(6)
            s0 = A4(7)
        Next

        AllPlot()

    End Sub
    ''' <summary>
    ''' Parses CircuitText into ele(), then runs the analysis chosen by PlotInf.CalculateType. It
    ''' then redraws and reapplies any figure layout saved in Fdata for the selected circuit. The
    ''' handlers below set CalculateType before calling it.
    ''' </summary>
    Private Sub LaplaceCircuitReadData()
        ' Fill PlotNode
        Dim i As Integer
        Dim astring(100) As String

        Dim s As String, ss() As String
        Dim AA As Integer
        AllElementInitial()

        Debug.Print("============ Laplace  Begin From CircuitText  =================================================================")

        s = CircuitText.Text
        ' Empty text shows a message and jumps to 919, so nothing is parsed or plotted.
        If s.Length = 0 Then
            MsgBox("Please Select a Circuit First !", MsgBoxStyle.OkOnly, "Information")

            GoTo 919
        End If


        ' Splits on line feeds and keeps only non-blank lines. astring has slots 0 to 100, so at
        ' most 101 such lines fit.
        ss = Split(s, vbLf)
        NoElement = -1

        For i = 0 To ss.Length() - 1
            If (ss(i).Trim <> "") And (ss(i) <> vbCr) Then

                NoElement = NoElement + 1
                astring(NoElement) = ss(i)

            End If
        Next

        RefGround = GroundBox.Text

        ' TransFno and xyTNo are reset to -1, meaning empty, before the elements are parsed.
        TransFno = -1

        xyTNo = -1
        AA = -1
        For i = 0 To NoElement
            AA = AA + 1
            aParseEleString(astring(i), ele(AA))
            If ele(AA).CheckOk = False Then
                AA = AA - 1
            End If
        Next
        NoElement = AA
        Debug.Print("NoElement= " + CStr(NoElement))
        PlotInfFill()

        ' add other
        PlotInf.PlotYN = True
        PlotInf.PlotNodeAndElement = False
        ' The Test type skips all checks and analysis and goes straight to plotting.
        If PlotInf.CalculateType = CircuitType.Test Then
        Else
            ' A failed method check jumps to the end and skips plotting.
            If (CheckMethodProblem(3) = False) Then
                GoTo 919
            End If
            For i = 0 To 5
            Next

            ' PLOTXY traces are set up before the analysis runs.
            If xyTNo > -1 Then
                For jj = 0 To xyTNo
                    If xyT(jj).Type = "PLOTXY" Then PlotXYTraceInitial(xyT(jj))
                Next
            End If

            If PlotInf.CalculateType = CircuitType.Periodic Then


                LaplaceNodeAnalysisPeriodic()
            End If

            If PlotInf.CalculateType = CircuitType.TimeSerial Then

                LaplaceNodeAnalysisTimeSerial()
            End If


            If PlotInf.CalculateType = CircuitType.Thevenin Then

                LaplaceNodeAnalysisThevenin()
            End If

            If PlotInf.CalculateType = CircuitType.AllSources Then
                LaplaceNodeAnalysisAllSources()
            End If

            If PlotInf.CalculateType = CircuitType.IndividualSource Then

                LaplaceNodeAnalysisIndividualSource()
            End If
            If PlotInf.CalculateType = CircuitType.SelectedSource Then
                LaplaceNodeAnalysisSelectedSource()
            End If

        End If
        ' PlotYN was set True above, so nodes and elements are drawn unless PlotYN was cleared in
        ' between.
        PlotInf.PlotNodeAndElement = True
        ' add other if PlpotYN = 0
        If PlotInf.PlotYN = False Then
            PlotInf.PlotNodeAndElement = False
        End If


        Call AllPlot()
        ' The third Fdata column for the selected circuit holds its saved figure content, and an
        ' empty entry skips the restore.
        If Fdata(CircuitComboBox.SelectedIndex, 2).Length = 0 Then
            GoTo 919

        End If

        FdataSeperateCircuitFigContent(Fdata(CircuitComboBox.SelectedIndex, 2))
919:

    End Sub

    Private Sub SelectedSourceToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        PlotInf.CalculateType = CircuitType.SelectedSource
        LaplaceCircuitReadData()

    End Sub

    Private Sub IndividualSourceToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        PlotInf.CalculateType = CircuitType.IndividualSource
        LaplaceCircuitReadData()

    End Sub


    ''' <summary>
    ''' Periodic and Time1 set TimeStart to 1, while TimeToolStripMenuItem sets it to 0, before the
    ''' shared read-and-analyse path runs.
    ''' </summary>
    Private Sub PeriodSourceToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        TimeStart = 1
        PlotInf.CalculateType = CircuitType.Periodic
        LaplaceCircuitReadData()
    End Sub

    Private Sub Time1ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        'just only time replaced by cos(t)
        ' Serial Circuit 
        TimeStart = 1
        PlotInf.CalculateType = CircuitType.TimeSerial
        LaplaceCircuitReadData()
    End Sub

    Private Sub TimeToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        'just only time replaced by sin(t)
        ' Serial Circuit 
        TimeStart = 0
        PlotInf.CalculateType = CircuitType.TimeSerial
        LaplaceCircuitReadData()
    End Sub

    Private Sub AllSourceToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        PlotInf.CalculateType = CircuitType.AllSources
        LaplaceCircuitReadData()
    End Sub

    Private Sub TestPlotToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        PlotInf.CalculateType = CircuitType.Test
        LaplaceCircuitReadData()
    End Sub

    Private Sub TheveninToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        PlotInf.CalculateType = CircuitType.Thevenin
        LaplaceCircuitReadData()
    End Sub

    ''' <summary>
    ''' Builds a confirmation prompt such as "Delete  ' RC1 ' ? " from the selected circuit name.
    ''' </summary>
    Private Sub DeleteACircuitToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim s, s1 As Object
        s = CircuitComboBox.SelectedItem.ToString
        s1 = "Delete " & " ' " & s & " ' ? "
        If MsgBox(s1, vbOKCancel, "Information") = vbCancel Then


        End If


    End Sub
End Class
