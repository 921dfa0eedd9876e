' Runs one circuit analysis from the form. AllMethodStart drops blank lines from the netlist text
' box, parses each remaining line into the shared ele array and expands transformer elements. It
' then calls AnalyzingMethod, which picks one solver routine from the shared simulate flags, and
' afterwards plots and sets the window title from FormText. The two analysis menu handlers clear
' the shared result buffers, run that path and write ResultText to 9999Result.txt. Other handlers
' copy, cut and paste netlist text as RTF, store the netlist as a new Fdata entry, and feed fixed
' inputs to the Laplace and state-space helpers. Everything passes through module-level state, so
' the reset order in AllMethodStart matters.
Imports System
Imports MathNet.Numerics
Imports MathNet.Numerics.LinearAlgebra
Imports System.Numerics
Imports System.IO

Imports System.Math
Imports MathNetNumeric.ParseElement
Imports MathNetNumeric.Analyze
Imports MathNetNumeric.Polynomial
Imports MathNetNumeric.PolynomialFactoring
Imports MathNetNumeric.StringFunction
Imports MathNetNumeric.PaintSequence
Imports MathNetNumeric.ElementOperator
Imports MathNetNumeric.RationalNumber
Imports MathNetNumeric.Laplace
Imports MathNetNumeric.Plot
Imports MathNetNumeric.CoreDeclare
Imports MathNetNumeric.ElementPulse
Imports MathNetNumeric.PrintResults
Imports MathNetNumeric.FunctionComplex32
Imports MathNetNumeric.MNACore
Imports MathNetNumeric.ComplexNumber
Imports MathNetNumeric.FunctionArray
Imports MathNetNumeric.NdPoly
Imports MathNetNumeric.CreateElement
Imports MathNetNumeric.Regu
Imports MathNetNumeric.Data.MatrixMarket

Imports MathNetNumeric.StateSystem
Imports MathNetNumeric.PlotDeclare
Imports MathNetNumeric.JsonData
Imports MathNetNumeric.LaplaceFileDeclare
Imports MathNetNumeric.SuDeclare
Imports MathNetNumeric.SuSource
Imports MathNetNumeric.SuFunction
Imports MathNetNumeric.SuMatrix
Imports MathNetNumeric.SuLaplace
Imports MathNetNumeric.SuSymbolic
Imports MathNetNumeric.SuPlot

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    'parse function

    Private Sub AnalyzingMethod()
        ' A parse or earlier error leaves the routine at once, so no solver runs and FormText
        ' keeps only the text it had before this call.
        If ErrorFlag Or ErrorFlagParse Then Exit Sub
        Debug.Print("1 AnalyzingMethod()===== simulate.ac= " & simulate.ac & "  simulate.s = " & simulate.s & "  simulate.CL = " & simulate.CL)
        Debug.Print("2 AnalyzingMethod()===== simulate.dc= " & simulate.dc & "  simulate.PeriodWave = " & simulate.PeriodWave & "  simulate.hs = " & simulate.Hs)

        ' The flags are tested in a fixed order (PeriodWave, Hs, phasor, ACm, then ac or CL, then
        ' dc or s) and only the first match runs. For example, with both phasor and ac set, the
        ' phasor branch wins and the complex branch is never reached.
        If simulate.PeriodWave Then
            If xyTNo > -1 Then
                Dim m As Integer

                ' Only traces of type PLOTXY are replotted. This branch leaves FlagResult and
                ' FormText untouched.
                For m = 0 To xyTNo
                    Debug.Print("******   PlotXYTracePeriodWave(xyT(i)) ")
                    If xyT(m).Type = "PLOTXY" Then Call PlotXYTracePeriodWave(xyT(m))
                Next
            End If
            Exit Sub
        ElseIf simulate.Hs Then
            ' Each Bode entry is matched by name against column 0 of HsVariable. Columns 1 and 2
            ' give the time and H(s) strings. A non-empty column 4 replaces the caption with
            ' columns 4 and 5. A name listed twice in HsVariable is swept twice, and the later
            ' match's strings remain.
            If BodeNo >= 0 Then
                Dim m, j As Integer
                For m = 0 To BodeNo
                    For j = 0 To HsNo
                        If Bode(m).VIString = HsVariable(j, 0) Then
                            Bode(m).htString = HsVariable(j, 1)
                            Bode(m).HsString = HsVariable(j, 2)
                            Bode(m).LabelCaption = Bode(m).VIString & " : " & HsVariable(j, 2)
                            If HsVariable(j, 4) <> "" Then
                                Bode(m).LabelCaption = Bode(m).VIString & " : " & HsVariable(j, 4) & ",  " & HsVariable(j, 5)
                            End If
                            Call comHsSweep(Bode(m))
                        End If
                    Next
                Next
            End If

            ' This is the same matching for the xyT traces. Here the caption takes column 1, and a
            ' matching PLOTXY trace has its data stored over its own tB to tE range.
            If xyTNo > -1 Then
                Dim m, j As Integer
                For m = 0 To xyTNo
                    For j = 0 To HsNo
                        If xyT(m).VIString = HsVariable(j, 0) Then
                            xyT(m).htString = HsVariable(j, 1)
                            xyT(m).HsString = HsVariable(j, 2)
                            xyT(m).LabelCaption = xyT(m).VIString & " : " & HsVariable(j, 1)
                            If xyT(m).Type = "PLOTXY" Then Call PlotXYTraceStoreData(xyT(m), xyT(m).tB, xyT(m).tE)
                        End If
                    Next
                Next
            End If
            Exit Sub

        ElseIf simulate.phasor Then
            ' Each branch passes its own code to CheckMethodProblem (1 real, 2 complex, 3 Laplace,
            ' 4 phasor). A result of 0 stops the run before FlagResult or FormText change.
            If CheckMethodProblem(4) = 0 Then Exit Sub

            FormText = FormText & " == phasorDomainNodeAnalysis"
            FlagResult = FlagResults.phasor

            If simulate.Thevenin Then
                phasorNodeAnalysisThevenin()
                FormText = FormText & " == Thevenin"
            ElseIf simulate.selected Then
                Debug.Print("asdj Selected =================== ")
                comNodeAnalysisSelectedSource()
                FormText = FormText & " == Selected"
            Else
                ' In phasor mode a set dc flag forces the superposition route. The flag is written
                ' on the shared simulate, so it stays set for the rest of this run.
                If simulate.dc Then simulate.SuperPosition = True
                If simulate.SuperPosition Then
                    phasorNodeAnalysisIndividualSource()
                    FormText = FormText & " == Superposition method : refer to file 9999Result.text"
                Else
                    Debug.Print("In  In phasor2")
                    comNodeAnalysisAllSources()
                    FormText = FormText & " == AllSources"
                End If
            End If

        ElseIf simulate.ACm Then
            ' The multi-AC route sets neither FlagResult nor a FormText suffix here.
            Call comNodeAnalysisMultiAc()

        Else

            'not rigor process
            If (simulate.ac) Or (simulate.s = False And simulate.CL = True) Then
                ' This path is taken for ac, and also for CL without s. For example, ac=False,
                ' s=False and CL=True lands here, not in the real-node branch below.
                If CheckMethodProblem(2) = 0 Then Exit Sub
                FormText = FormText & " == ComplexNodeAnalysis"
                FlagResult = FlagResults.Complex
                ' A frequency or angular sweep takes precedence over the Thevenin, selected and
                ' superposition choices. The title suffix is built from SuDeclare.SweepString
                ' after the sweep routine has run.
                If (simulate.SweepF) Or (simulate.SweepW) Then
                    Call comNodeAnalysisSweep()
                    If simulate.SweepF Then
                        FormText = FormText & " == SweepF : " & SuDeclare.SweepString
                    Else
                        FormText = FormText & " == SweepW : " & SuDeclare.SweepString
                    End If
                Else
                    If simulate.Thevenin Then
                        Call comNodeAnalysisThevenin()
                        FormText = FormText & " == Thevenin"
                    ElseIf simulate.selected Then
                        Debug.Print("asdj Selected =================== ")
                        Call comNodeAnalysisSelectedSource()
                        FormText = FormText & " == Selected"
                    Else
                        ' The check runs before SuperPosition is tested, so the next line reads
                        ' whatever flag state that check leaves behind.
                        Call comCheckSuperposition()
                        If simulate.SuperPosition Then
                            Call comNodeAnalysisSuperpositionSource()
                            FormText = FormText & " == Superposition method : refer to file 9999Result.text"
                        Else
                            ' With CL but neither s nor ac, the initial values are the only sources:
                            ' the Laplace all-sources routine solves them together inside the
                            ' complex path. FormText gets no suffix for this case.
                            If (simulate.s = False And simulate.CL = True And simulate.ac = False) Then
                                LaplaceNodeAnalysisAllSources()
                                LaplacePlotdata()
                            Else
                                Call comNodeAnalysisAllSources()
                                FormText = FormText & " == AllSources"
                            End If
                        End If
                    End If
                End If

            Else
                ' This point is reached only when the complex test failed, so ac is False and CL
                ' without s is excluded. If neither dc nor s is set either, dc becomes the
                ' default.
                If (simulate.dc = False And simulate.ac = False And simulate.s = False) Then
                    simulate.dc = True
                End If

                If simulate.dc And simulate.ac = False Then
                    If CheckMethodProblem(1) = 0 Then Exit Sub
                    FlagResult = FlagResults.Real
                    FormText = FormText & " == RealNodeAnalysis"

                    ' In the real branch, superposition is tested before selected, while the
                    ' phasor and complex branches test selected first. When both flags are set,
                    ' the outcome therefore depends on the domain.
                    If simulate.Thevenin Then
                        RealNodeAnalysisThevenin()
                        FormText = FormText & " == Thevenin"

                    ElseIf simulate.SuperPosition Then
                        Call RealNodeAnalysisIndividualSource()
                        FormText = FormText & " == Individual"
                    ElseIf simulate.selected Then
                        Call RealNodeAnalysisSelectedSource()
                        FormText = FormText & " == Selected"
                    Else
                        RealNodeAnalysisAllSources()
                        FormText = FormText & " == AllSources"
                    End If
                ElseIf simulate.s Then
                    If CheckMethodProblem(3) = 0 Then Exit Sub
                    FlagResult = FlagResults.Laplace
                    FormText = FormText & " == LaplaceNodeAnalysis"

                    ' Each Laplace sub-method below exits as soon as it has run. Priority is
                    ' sPeriod, then Thevenin, then SuperPosition, then selected, and only when
                    ' none is set does the time-serial solve run.
                    If simulate.sPeriod Then
                        Call LaplaceNodeAnalysisPeriodic()
                        FormText = FormText & " == sPeriod"
                        Exit Sub
                    ElseIf simulate.Thevenin Then
                        Call LaplaceNodeAnalysisThevenin()
                        FormText = FormText & " == Thevenin"
                        Exit Sub
                    End If

                    Debug.Print("simulate.SuperPosition==== " & simulate.SuperPosition)

                    If simulate.SuperPosition Then
                        Call LaplaceNodeAnalysisIndividualSource()
                        FormText = FormText & " == Superposition"
                        Exit Sub
                    End If
                    ' Selected solves with the sources marked SELECTED alone.
                    If simulate.selected Then
                        Call LaplaceNodeAnalysisSelectedSource()
                        FormText = FormText & " == selected"
                        Exit Sub
                    End If

                    ' TimeStart defaults to 1 and drops to 0 only when Switch is set and TimeMark
                    ' is 0. For example, Switch=True with TimeMark=0 gives the suffix "Before
                    ' t=0", and any other combination gives "Begin at t=0".
                    SuDeclare.TimeStart = 1

                    If simulate.Switch Then
                        If simulate.TimeMark = 0 Then
                            SuDeclare.TimeStart = 0
                        End If
                    End If

                    Call LaplaceNodeAnalysisTimeSerial()
                    If SuDeclare.TimeStart = 0 Then
                        FormText = FormText & " == TimeSerial: Before t=0"
                    Else
                        FormText = FormText & " == TimeSerial: Begin at t=0"
                    End If
                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' Existing M elements get their coupling routine for ac, for phasor, or for both if both flags
    ''' are set. Each T element is then replaced by two new coupled windings plus a mutual element
    ''' that reuses the T slot.
    ''' </summary>
    Private Sub TransformerCheck()
        Dim i As Integer
        Dim loopN As String   'loop number flag
        Dim LIndex As Integer
        Dim m_array() As String
        Dim LA, L1, L2 As Double 'LA = M / sqrt(L1 * L2);
        Dim M As String
        Dim k As Double
        Dim L1Value, L2Value As Double

        ' The bound is fixed before any element is appended, so windings added in the second loop
        ' are never scanned by either loop.
        LIndex = NoElement

        For i = 0 To LIndex
            If ele(i).Name = "M" Then
                If simulate.ac Then
                    Call comTransformerM(i)
                End If
                If simulate.phasor Then
                    Call phasorTransformerM(i)
                End If
            End If
        Next

        For i = 0 To LIndex
            If ele(i).Name = "T" Then
                ' TransformerText holds one to three fields separated by "|": LA, then k, then a
                ' scale for M. A missing k or scale defaults to 1. Four or more fields abandon the
                ' whole routine, so any later T elements are left unexpanded.
                m_array = Split(ele(i).TransformerText, "|", , CompareMethod.Binary)
                Select Case m_array.Length()
                    Case 1
                        LA = Val(m_array(0))
                        k = 1
                        L1Value = 1
                    Case 2
                        LA = Val(m_array(0))
                        k = Val(m_array(1))
                        L1Value = 1
                    Case 3
                        LA = Val(m_array(0))
                        k = Val(m_array(1))
                        L1Value = Val(m_array(2))
                    Case Else
                        Debug.Print(" There is a problom in " & ele(i).TransformerText & "of TransformerText ")
                        Exit Sub
                End Select

                ' The windings are the squared fields times 10000, and M is their geometric mean
                ' times the scale. For example, "2|3" gives L1=40000, L2=90000 and
                ' M=sqrt(3.6e9)=60000.
                L1 = LA * LA * 10000
                L2 = k * k * 10000

                M = Trim(Value2StringPN(Math.Sqrt(L1 * L2) * L1Value))

                If simulate.ac Then
                    ' Each winding is written as a netlist line (nodes, then L and its value) and
                    ' parsed into the next free ele slot, so NoElement grows by two per
                    ' transformer. Str puts a leading space before non-negative node numbers,
                    ' which separates the tokens.
                    loopN = Str(ele(i).CIn1) & " " & Str(ele(i).COut1) & " L " & Trim(Value2StringPN(L1))
                    NoElement = NoElement + 1
                    Call aParseEleString(loopN, ele(NoElement))

                    loopN = Str(ele(i).CIn2) & " " & Str(ele(i).COut2) & " L " & Trim(Value2StringPN(L2))
                    NoElement = NoElement + 1
                    Call aParseEleString(loopN, ele(NoElement))

                    ' The T slot is turned into an M element and handed straight to the coupling
                    ' routine, because the M loop above has already passed.
                    ele(i).Name = "M"
                    ele(i).ValueComplex32 = comRIdecode(M)
                    ele(i).ValueText = M
                    ele(i).Value = ele(i).ValueComplex32.Real           'not correct
                    Call comTransformerM(i)
                ElseIf simulate.phasor Then
                    ' In phasor mode the windings become impedances written as "Z j" plus the
                    ' value, and M gets a "j" prefix before decoding.
                    loopN = Str(ele(i).CIn1) & " " & Str(ele(i).COut1) & " Z j" & Trim(Value2StringPN(L1))
                    NoElement = NoElement + 1
                    Call aParseEleString(loopN, ele(NoElement))

                    loopN = Str(ele(i).CIn2) & " " & Str(ele(i).COut2) & " Z j" & Trim(Value2StringPN(L2))
                    NoElement = NoElement + 1
                    Call aParseEleString(loopN, ele(NoElement))

                    M = "j" & M

                    ele(i).Name = "M"
                    ele(i).ValueComplex32 = comRIdecode(M)
                    ele(i).ValueText = M
                    ele(i).Value = ele(i).ValueComplex32.Real           'not correct
                    Call phasorTransformerM(i)
                Else


                End If
            Else

            End If
        Next

    End Sub


    ''' <summary>
    ''' The order is fixed: reset shared state, read the netlist and parse it, expand transformers,
    ''' fill plot info, run the analysis, plot, set the title, then load the circuit figure.
    ''' </summary>
    Private Sub AllMethodStart()

        Dim InfoElement(100) As String
        Dim NoInfo As Integer

        Dim CircuitString As String
        Dim i, i1, i2 As Integer
        Dim n As Integer

        Dim loopN As String   'loop number flag

        FormText = "CYVOLIO-Circuit Analysis"

        Call AllElementInitial()
        Call AllsimulateAndPlotInitial(0)   'not initialize xyT, Bode, print, amodel,pmodel,fdata...
        ErrorFlag = False
        ErrorFlagParse = False
        FlagBlockL2 = False
        AddNodeString = ""
        SweepString = ""

        CircuitString = CircuitText.Text
        ' An empty text box stops the run before parsing. FormText has been reset by then, but
        ' Me.Text is not updated.
        If CircuitString.Length = 0 Then
            MsgBox("Please Select a Circuit First !", MsgBoxStyle.OkOnly, "Information")
            Exit Sub
        End If

        Dim IsplitOK() As String

        ' The text is split on LF only. With CRLF text each kept line still ends in a carriage
        ' return, and whitespace-only lines are skipped by the test below.
        IsplitOK = Split(CircuitString, vbLf)
        ReDim InfoElement(IsplitOK.Length - 1)
        NoInfo = -1

        For n = 0 To IsplitOK.Length - 1
            If (IsplitOK(n).Trim <> "") And (IsplitOK(n) <> Chr(13)) Then
                NoInfo = NoInfo + 1
                InfoElement(NoInfo) = IsplitOK(n)
            End If
        Next

        RefGround = GroundBox.Text
        CrossRealZeroKNo = -1
        xyTNo = -1
        TransFno = -1
        BodeNo = -1
        HsNo = -1           'initial the sym expression 
        PrintNo = -1
        MultiWavesNo = -1

        ' i1 counts accepted elements. A line whose element has CheckOk False gives its slot back
        ' to the next line: for lines A (ok), B (not ok), C (ok), A goes to ele(0), C overwrites B
        ' in ele(1), and NoElement ends as 1.
        i1 = -1          'the first element NoElement = 0
        For i = 0 To NoInfo
            i1 = i1 + 1
            If NewVersion Then
                Call aParseEleStringNew(InfoElement(i), ele(i1), ErrorFlagParse, ErrorText)

            Else
                Call aParseEleString(InfoElement(i), ele(i1))
            End If

            ' Only aParseEleStringNew receives the error flag. On an error the run stops before
            ' TransformerCheck, the analysis and plotting.
            If ErrorFlagParse Then
                MsgBox(ErrorText, MsgBoxStyle.OkOnly, "Parse's Information")
                Exit Sub
            End If

            If ele(i1).CheckOk = False Then
                i1 = i1 - 1
            Else

            End If
        Next
        NoElement = i1
        Debug.Print("NoElement= " & NoElement)
        Call TransformerCheck()
        Call PlotInfFill()

        ' PlotYN is set True before the analysis. If the analysis clears it, the node-and-element
        ' plot is switched off before AllPlot.
        PlotInf.PlotYN = True
        PlotInf.PlotNodeAndElement = False
        Call AllsimulateAndPlotInitial(1)    'none

        Call AnalyzingMethod()  'initial the variables of simulate ->Do the Analysis
        PlotInf.PlotNodeAndElement = True

        If PlotInf.PlotYN = False Then PlotInf.PlotNodeAndElement = False

        Call AllPlot()
        Me.Text = FormText

        ' Column 2 of the selected Fdata row holds the circuit figure text. An empty entry skips
        ' the figure but keeps the analysis result.
        If Fdata(CircuitComboBox.SelectedIndex, 2).Length = 0 Then  'if some circuit is not existed. D:Analyzing Methods> All Element, my clock .... 
            Exit Sub
        Else
            Call FdataSeperateCircuitFigContent(Fdata(CircuitComboBox.SelectedIndex, 2))
        End If

    End Sub


    Private Sub NewToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        NewVersion = True
        ResultText = ""
        ResultTextFlag = True
        FileResultText = ""
        SuperpositionText = ""

        Call AllMethodStart()
        Call SaveTheResult()

    End Sub

    '*********************************************************************************************************  MENU start 
    Private Sub AnalysisSimulateToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AnalysisSimulateToolStripMenuItem.Click
        ' The result buffers are cleared before each run, so 9999Result.txt holds only this run's
        ' ResultText.
        NewVersion = True
        ResultText = ""
        ResultTextFlag = True
        FileResultText = ""
        SuperpositionText = ""
        AllMethodStart()
        Call SaveTheResult()
    End Sub

    ''' <summary>
    ''' The file goes to the current directory and is overwritten rather than appended. The open
    ''' dialog's initial directory is also pointed at that folder.
    ''' </summary>
    Private Sub SaveTheResult()
        OpenFileDialog1.InitialDirectory = CurDir()
        PathResult = CurDir() & "\9999Result.txt"
        My.Computer.FileSystem.WriteAllText(PathResult, ResultText, False)
    End Sub

    ''' <summary>
    ''' InputBox returns an empty string on Cancel as well as on an empty entry, so both show the
    ''' message and add nothing. Fdata columns are 0 name, 1 netlist and 2 figure.
    ''' </summary>
    Private Sub SaveAsANewCircuitToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SaveAsANewCircuitToolStripMenuItem.Click
        Dim MSG, TITLE, DEFAULT1, MYVAL
        MSG = ""
        TITLE = "Input a New Circuit Name"
        DEFAULT1 = CircuitComboBox.SelectedItem.ToString   ' nickname of circuit default
        MYVAL = InputBox(MSG, TITLE, DEFAULT1)    ' Get user input.
        If MYVAL = "" Then
            MsgBox("Didn't input the circuit name !", MsgBoxStyle.OkOnly, "Information")
        Else
            FdataNo = FdataNo + 1
            Fdata(FdataNo, 0) = MYVAL
            ' The new entry takes the netlist in the box, as Save File does, and the current entry's
            ' figure. The combo box and FdataIndex then switch to it.
            Fdata(FdataNo, 1) = CircuitText.Text
            ' The figure is copied from the entry selected before the switch, since FdataIndex is
            ' updated only two lines later.
            Fdata(FdataNo, 2) = Fdata(FdataIndex, 2)
            Call FdataComboxNew()
            CircuitComboBox.SelectedIndex = FdataNo
            FdataIndex = FdataNo
        End If
    End Sub

    ''' <summary>
    ''' Only the RTF form of the selection goes to the clipboard. An empty selection shows a message
    ''' instead.
    ''' </summary>
    Private Sub CopyCircuitTextToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CopyCircuitTextToolStripMenuItem.Click
        Try
            If CircuitText.SelectedText <> "" Then
                Clipboard.SetData(DataFormats.Rtf, CircuitText.SelectedRtf)
            Else
                MsgBox("No item is selected to copy", MsgBoxStyle.Information, "Copy")
            End If
        Catch ex As Exception
            MsgBox("Can't copy the selected item", MsgBoxStyle.Critical, "Copy")
        End Try
    End Sub

    Private Sub PastCircuitTextToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PastCircuitTextToolStripMenuItem.Click
        Dim ex As Exception
        Try

            ' RTF is preferred so formatting survives. Plain text is the fallback, and either form
            ' replaces the current selection.
            If Clipboard.ContainsText(TextDataFormat.Rtf) Then
                CircuitText.SelectedRtf = Clipboard.GetData(DataFormats.Rtf).ToString()
            ElseIf Clipboard.ContainsText(TextDataFormat.Text) Then
                CircuitText.SelectedText = Clipboard.GetData(DataFormats.Text).ToString()
            Else
                MsgBox("Clipboard is not contained with the valid text format ", MsgBoxStyle.Information, "Paste")
            End If
        Catch ex
            MsgBox("Can't paste the item", MsgBoxStyle.Critical, "Paste")

        End Try
    End Sub

    Private Sub CutCircuitTextToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CutCircuitTextToolStripMenuItem.Click
        Try
            If CircuitText.SelectedText <> "" Then
                'Specify the text format.
                Clipboard.SetData(DataFormats.Rtf, CircuitText.SelectedRtf)

                ' The selection is copied to the clipboard before it is cleared, so a copy failure
                ' reaches the Catch with the text still in place.
                CircuitText.SelectedRtf = ""
            Else
                MsgBox("No item is selected to cut", MsgBoxStyle.Information, "Cut")
            End If
        Catch ex As Exception
            MsgBox("Can't cut the selected item", MsgBoxStyle.Critical, "Cut")
        End Try
    End Sub

    ''' <summary>
    ''' Six fixed linear expressions in t, with the t term first or last and either sign, are passed
    ''' to LaplaceTakeCareUt. Nothing here uses the results.
    ''' </summary>
    Private Sub TestUtToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Call LaplaceTakeCareUt("3-4t")
        Call LaplaceTakeCareUt("-9t")
        Call LaplaceTakeCareUt("8t-5")
        Call LaplaceTakeCareUt("2-7t")
        Call LaplaceTakeCareUt("2t+3")
        Call LaplaceTakeCareUt("4+2t")
    End Sub

    ''' <summary>
    ''' Several state-space systems are built from coefficient strings or explicit matrices, and
    ''' each is printed through PrintABCD and OutputS. The constructor overloads take (A, b, N, g),
    ''' (A, b, f, g, N) or (A, b, N, g, abar).
    ''' </summary>
    Private Sub StateSystemToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim a, c, cbar As Double(,)   'a = A) (Acclerator) = 
        Dim b, d, N, bbar, abar As Double()         'b = B)(vector) = Driving = vector)   'N = N)(vector) = output selected = vector
        Dim g, gbar As Double         'g = G) (weighting) = direct feel through =  
        Dim f, fbar As Double()

        Dim pol As NDPolynomial = New NDPolynomial("45", "1,15,59,45")
        Dim pss As StateSystemPolynomial
        pss = New StateSystemPolynomial(pol)
        pss.PrintABCD()
        pss.OutputS()
        'x'(t) = -y(t) - 3y'(t) + u'(t)
        pol = New NDPolynomial("1,10", "1,3,12")
        pss = New StateSystemPolynomial(pol)
        pss.PrintABCD()
        pss.OutputS()

        ' This matrix is in companion form, with ones on the superdiagonal and the negated
        ' coefficients in the last row. Its characteristic polynomial is s^3+3s^2+2s+1.
        a = New Double(2, 2) {}
        a(0, 0) = 0.0
        a(0, 1) = 1.0
        a(0, 2) = 0.0

        a(1, 0) = 0.0
        a(1, 1) = 0.0
        a(1, 2) = 1.0

        a(2, 0) = -1.0
        a(2, 1) = -2.0
        a(2, 2) = -3.0

        b = New Double(2) {}
        b(0) = 10.0
        b(1) = 0.0
        b(2) = 0.0

        N = New Double(2) {}
        N(0) = 1.0
        N(1) = 0.0
        N(2) = 0.0

        g = 0.0

        pss = New StateSystemPolynomial(a, b, N, g)
        pss.PrintABCD()
        pss.OutputS()

        pol = New NDPolynomial(10.0, "1,3,2", "1,3,2,1")
        pss = New StateSystemPolynomial(pol)
        pss.PrintABCD()
        pss.OutputS()

        cbar = New Double(2, 2) {}
        cbar(0, 0) = 0.0
        cbar(0, 1) = 1.0
        cbar(0, 2) = 0.0

        cbar(1, 0) = 0.0
        cbar(1, 1) = 0.0
        cbar(1, 2) = 1.0

        ' The last row makes a companion matrix for s^3+9s^2+26s+24, which factors as
        ' (s+2)(s+3)(s+4).
        cbar(2, 0) = -24.0
        cbar(2, 1) = -26.0
        cbar(2, 2) = -9.0

        bbar = New Double(2) {}
        bbar(0) = 0.0
        bbar(1) = 0.0
        bbar(2) = 1.0

        fbar = New Double(2) {}
        fbar(0) = 1.0
        fbar(1) = 1.0
        fbar(2) = 0.0

        gbar = 0.0

        N = New Double(2) {}
        N(0) = 1.0
        N(1) = 0.0
        N(2) = 2.0
        pss = New StateSystemPolynomial(cbar, bbar, fbar, gbar, N)
        ' The source is set before printing, so PrintABCD and OutputS see the exp(-t) input.
        pss.Source("exp(-t)")
        pss.PrintABCD()
        pss.OutputS()

        'x''+2x'+3x=y
        a = New Double(1, 1) {}
        a(0, 0) = 0.0
        a(0, 1) = -2.0

        a(1, 0) = 1.0
        a(1, 1) = -3.0

        b = New Double(1) {}
        b(0) = 0.0
        b(1) = 0.0
        'y'=x

        N = New Double(1) {}
        N(0) = 0.0
        N(1) = 0.0

        g = 0.0

        abar = New Double(1) {}
        abar(0) = 1.0
        abar(1) = 1.0

        pss = New StateSystemPolynomial(a, b, N, g, abar)
        pss.PrintABCD()
        ' This system is printed and evaluated with StateX at 0.2 instead of OutputS.
        pss.StateX(0.2)

        a = New Double(2, 2) {}
        ' This matrix is not in companion form; it exercises the explicit-matrix constructor with
        ' a full A.
        a(0, 0) = 0.0
        a(0, 1) = 3.0
        a(0, 2) = 1.0

        a(1, 0) = 2.0
        a(1, 1) = 8.0
        a(1, 2) = 1.0

        a(2, 0) = -10.0
        a(2, 1) = -5.0
        a(2, 2) = -2.0

        b = New Double(2) {}
        b(0) = 10.0
        b(1) = 0.0
        b(2) = 0.0

        N = New Double(2) {}
        N(0) = 1.0
        N(1) = 0.0
        N(2) = 0.0

        g = 0.0

        abar = New Double(2) {}
        abar(0) = 0.0
        abar(1) = 0.0
        abar(2) = 0.0

        pss = New StateSystemPolynomial(a, b, N, g, abar)
        pss.PrintABCD()
        pss.OutputS()

    End Sub
End Class
