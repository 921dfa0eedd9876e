' Computes a Thevenin and Norton equivalent in the Laplace domain for one marked element, and
' prepares the shared ele() array for a piecewise time analysis in which switches and sources
' change at time marks. Both jobs rewrite elements in place and put them back from backup fields:
' the Thevenin routine uses the Name/Value/ValueS Back fields, while the piecewise routines use
' the separate BackB fields plus saved node labels. For each interval, LaplaceElementModify sets
' switches, sources and C/L initial values for the interval's start, and LaplaceGetCLInitial
' evaluates solved capacitor voltages and inductor currents at the interval's end into
' ValueInIpreset, which the next modify call loads. Periodic sources are parsed into the shared
' Psource table, whose entries the modify step picks by Psource.pCount.
Imports MathNetNumeric.PlotDeclare

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Finds the first element with TheveninMark set and solves the circuit twice with that element
    ''' replaced. From the two runs it builds Vth, Zth and the Norton current, plus the load voltage
    ''' when a load type is given, all as NDPolynomial s-domain expressions stored on that element.
    ''' </summary>
    Private Sub LaplaceNodeAnalysisThevenin()
        Dim s As String

        Dim i, ElementNo, cmpNo, k As Integer
        Dim p As NDPolynomial
        cmpNo = 0
        '
        '  Record ele() 
        '
        k = NoElement

        ' The backup covers every element because the second run below rewrites the names and
        ' values of all sources, not just the marked one.
        For i = cmpNo To k

            ele(i).NameBack = ele(i).Name
            ele(i).ValueBack = ele(i).Value

            ele(i).ValueSBack = ele(i).ValueS

        Next i
        ElementNo = 0
        ' Only the lowest-index marked element is used; later marks are ignored.
        For i = 0 To NoElement
            If (ele(i).TheveninMark = True) Then
                ElementNo = i
                PlotInf.TNo = ElementNo
                GoTo largestep_1000
            End If

        Next i

        ' With no marked element only the Back fields have been written, so returning here leaves
        ' the circuit as it was and plotting is switched off.
        MsgBox(" Need to assign 'Thevenin' for Thevenin's Method !", MsgBoxStyle.OkOnly, "Information")
        PlotInf.PlotYN = False
        Exit Sub
largestep_1000:
        '  do nodeanalysis for Vth
        Debug.Print("=========== Call NodeAnalysis for Thevenin Vth " & cmpNo & "  " & ElementNo)

        ' A zero current source draws no current, so the marked branch is left open and the
        ' voltage across its terminals is the open-circuit voltage.
        ele(ElementNo).Name = "sI"
        ele(ElementNo).ValueS = "0"
        LaplaceNodeAnalysisAllSources()
        ' The traces and Bode plots are of the circuit with its terminals open.
        LaplacePlotdata()
        ' Vth is node L1 minus node L2, so the element's terminal order fixes the sign of Vth and
        ' of everything derived from it.
        ele(ElementNo).VthLs = Node(Label2NoNode(ele(ElementNo).L1)).VLs - Node(Label2NoNode(ele(ElementNo).L2)).VLs
        ele(ElementNo).VthLs.Print(" Thevenin's Voltage ")
        '  do  nodeanalysis for Zth 
        Debug.Print("==========  Call Laplace NodeAnalysis for Thevenin Zth ")
        ' The initial values of C and L are sources too, so they are zeroed for this run and put
        ' back with the other records below.
        Dim InitialValues(NoElement) As Double
        ' Every independent source is zeroed so the only excitation in the second run is the test
        ' source on the marked element; InitialValues keeps each ValueInIpreset until the restore
        ' loop.
        For i = 0 To NoElement
            If (ele(i).Name = "sI") Then
                ele(i).ValueS = "0"
            End If
            If (ele(i).Name = "sV") Then
                ele(i).ValueS = "0"
            End If
            InitialValues(i) = ele(i).ValueInIpreset
            ele(i).ValueInIpreset = 0
        Next i

        ' A 1 V test source across the terminals makes the resulting branch current CLs equal to
        ' 1/Zth.
        ele(ElementNo).Name = "sV"
        ele(ElementNo).ValueS = "1"
        LaplaceNodeAnalysisAllSources()
        ele(ElementNo).CLs.Simple()
        ele(ElementNo).CLs.Lp.Print("Current Lp= ")
        ele(ElementNo).CLs.ImproperFraction()
        ele(ElementNo).ValueLs.Print(" voltage= ")
        ele(ElementNo).VDropLs.Print(" vdrop= ")
        ' Zth is applied voltage over resulting current, and the Norton current then follows as
        ' Vth / Zth.
        ele(ElementNo).ZthLs = ele(ElementNo).ValueLs / ele(ElementNo).CLs
        ele(ElementNo).ZthLs.Simple()
        ele(ElementNo).CnLs = ele(ElementNo).VthLs / ele(ElementNo).ZthLs
        ele(ElementNo).CnLs.Simple()
        ele(ElementNo).VthLs.Print("Thevenin's Voltage: ")
        ele(ElementNo).ZthLs.Print("Thevenin's Impedance: ")
        ele(ElementNo).CnLs.Print("Norton's Current: ")

        '
        '  change back   ele() 
        '
        k = NoElement

        ' Restores all four saved fields, including the zeroed initial values, so the circuit is
        ' as before both runs.
        For i = cmpNo To k
            ele(i).Name = ele(i).NameBack
            ele(i).Value = ele(i).ValueBack

            ele(i).ValueS = ele(i).ValueSBack
            ele(i).ValueInIpreset = InitialValues(i)

        Next i
        '
        '  Complete Thevenin  
        '
        FlagThevenin = True

        ' FlagThevenin stays True only when a load type is given; with an empty type no load
        ' voltage is built and TheveninMark stays set.
        If ele(ElementNo).TheveninZtype = "" Then
            FlagThevenin = False
        Else
            s = ele(ElementNo).TheveninZtype
            Select Case s
                Case "R"
                    ' The load impedance is built from the marked element's own Value, so that
                    ' element serves as the load; for example type R with Value 10 gives
                    ' LaplaceR2Ls(10).
                    ele(ElementNo).ZconnectedLs = LaplaceR2Ls(ele(ElementNo).Value)
                Case "L", "LI"
                    ele(ElementNo).ZconnectedLs = LaplaceL2Ls(ele(ElementNo).Value)
                Case "C", "CI"
                    ele(ElementNo).ZconnectedLs = LaplaceC2Ls(ele(ElementNo).Value)
                Case Else
                    ' A plain number is a resistance, already read into Value by the parser.
                    ele(ElementNo).ZconnectedLs = LaplaceR2Ls(ele(ElementNo).Value)
            End Select
            Debug.Print(" asdf " & ele(ElementNo).TheveninZtype & "   value= " & ele(ElementNo).Value)
            ele(ElementNo).ZconnectedLs.Print(".ZconnectedLs= ")

            ' Voltage divider: the load sees Vth scaled by Zload/(Zload+Zth). A 10 ohm load on a 5
            ' ohm Zth gets two thirds of Vth.
            ele(ElementNo).VconnectedLs = ele(ElementNo).ZconnectedLs / (ele(ElementNo).ZconnectedLs + ele(ElementNo).ZthLs) * ele(ElementNo).VthLs

            ' Only the type string C takes this branch; ValueInI is text read with Val, so an
            ' empty or non-numeric string counts as zero and skips it.
            If (ele(ElementNo).TheveninZtype = "C") And (Val(ele(ElementNo).ValueInI) <> 0) Then
                ' A capacitor load with a nonzero initial value V0 adds a second term, the divider
                ' Zth/(Zc+Zth) applied to its step V0/s.
                p = ele(ElementNo).ZthLs / (ele(ElementNo).ZconnectedLs + ele(ElementNo).ZthLs) * LaplaceC2Ls(1 / CDbl(ele(ElementNo).ValueInI))
                ele(ElementNo).VconnectedLs = ele(ElementNo).VconnectedLs + p
            End If

            ele(ElementNo).VconnectedLs.Simple()
            ele(ElementNo).VconnectedLs.Print("VconnectedLs= ")

            ' Clearing the mark makes the next call report that no element is marked unless it is
            ' marked again.
            ele(ElementNo).TheveninMark = False

            ' Name, Value and ValueS were already restored above, so this second pass leaves them
            ' unchanged.
            For i = cmpNo To NoElement
                ele(i).Name = ele(i).NameBack
                ele(i).Value = ele(i).ValueBack

                ele(i).ValueS = ele(i).ValueSBack

            Next i
        End If
    End Sub
    ''' <summary>
    ''' Runs the s-domain conversion of element i, the node and element setup, and node analysis in
    ''' that order, each step working on the shared state left by the one before.
    ''' </summary>
    Private Sub LaplaceThevenin(ByVal i As Integer)

        LaplaceVIRLC2Ls(i, False)
        LaplaceInitialNodeAndElement()
        LaplaceNodeAnalysis(0)

    End Sub
    ''' <summary>
    ''' Collects the distinct switching times of switches and sources into TimeMark, sorted
    ''' ascending, with TimeMarkNo as the highest filled index. Slot 0 holds a -1000000 sentinel
    ''' that joins the duplicate check and stays first after sorting when every mark is above it.
    ''' The caller's array needs room for NoElement + 2 entries.
    ''' </summary>
    Private Sub LaplaceNodeAnalysisTimeSerialTimeMark(ByRef TimeMarkNo As Integer, ByRef TimeMark() As Double)
        Dim i, k As Integer
        Dim a As Double
        '
        '  indentify the ALL TimeMark in the source power element and switches
        '
        TimeMarkNo = 0
        TimeMark(TimeMarkNo) = -1000000
        For i = 0 To NoElement
            If ele(i).Name = "SOpen" Or ele(i).Name = "SClose" Or ele(i).Name = "sV" Or ele(i).Name = "sI" Or ele(i).Name = "SPDT" Then

                For k = 0 To TimeMarkNo
                    ' A time already listed, the sentinel included, is skipped so each time
                    ' appears once.
                    If TimeMark(k) = ele(i).TimeMark Then GoTo ElementTimeMarkStep305
                Next k

                TimeMarkNo = TimeMarkNo + 1
                TimeMark(TimeMarkNo) = ele(i).TimeMark

            End If
ElementTimeMarkStep305:
        Next i
        '
        ' Add the start time 0
        '
        If (TimeMarkNo < 1) Then
            ' With no switches or sources, a single mark 0 follows the sentinel so the caller
            ' still gets one interval start.
            TimeMarkNo = 1
            TimeMark(TimeMarkNo) = 0
        Else
            '
            ' Order the timemark from small to large
            '
            For k = 0 To TimeMarkNo - 1
                ' Bubble sort over indices 0..TimeMarkNo. Example: found marks 2, 0, 2 give
                ' [-1000000, 2, 0] with TimeMarkNo 2, sorted to [-1000000, 0, 2].
                For i = 0 To TimeMarkNo - 1 - k
                    If (TimeMark(i) > TimeMark(i + 1)) Then
                        a = TimeMark(i)
                        TimeMark(i) = TimeMark(i + 1)
                        TimeMark(i + 1) = a
                    End If
                Next i
            Next k

        End If

    End Sub
    ''' <summary>
    ''' Undoes LaplaceElementModify from the BackB fields and node labels written by
    ''' LaplaceElementBackUp, and marks every element Used again, reversing the Used = False given
    ''' to open switches.
    ''' </summary>
    Private Sub LaplaceElementRestore()
        Dim i As Integer
        '
        '  change back   ele() 
        '

        For i = 0 To NoElement
            ele(i).Name = ele(i).NameBackB
            ele(i).Value = ele(i).ValueBackB

            ele(i).ValueS = ele(i).ValueSBackB
            ele(i).CIv = ele(i).CIvBackB
            ele(i).LIi = ele(i).LIiBackB
            ele(i).ValueInI = ele(i).ValueInIBackB
            ele(i).L1 = ele(i).L1Back
            ele(i).L2 = ele(i).L2Back
            ' L3 is restored only when a backup was recorded, so elements without one keep their
            ' current L3.
            If (ele(i).L3Back <> PlotNull) Then ele(i).L3 = ele(i).L3Back
            ele(i).Used = True
        Next

    End Sub
    ''' <summary>
    ''' Saves the fields that LaplaceElementModify rewrites; it must run before the first modify
    ''' call, since the SPDT case there reads L1Back and L2Back.
    ''' </summary>
    Private Sub LaplaceElementBackUp()
        Dim i As Integer
        '
        '  Record ele() 
        '
        For i = 0 To NoElement

            ele(i).NameBackB = ele(i).Name
            ele(i).ValueBackB = ele(i).Value

            ele(i).ValueSBackB = ele(i).ValueS


            ele(i).CIvBackB = ele(i).CIv
            ele(i).LIiBackB = ele(i).LIi
            ele(i).ValueInIBackB = ele(i).ValueInI
            ele(i).L1Back = ele(i).L1
            ele(i).L2Back = ele(i).L2
            If (ele(i).L3 <> PlotNull) Then ele(i).L3Back = ele(i).L3
        Next i

    End Sub
    ''' <summary>
    ''' Sets each element for the interval starting at TimeMark: switches become a 999 resistor or a
    ''' zero current source, sources turn on or off by their own mark, and C and L take any carried
    ''' initial value. Switches are renamed here, so a later call only sees them as switches again
    ''' after LaplaceElementRestore.
    ''' </summary>
    Private Sub LaplaceElementModify(ByVal TimeMark As Double)
        Dim i As Integer
        ' NoNodeChange is reset before LaplaceChangeNode1pre is called for each switch turned into
        ' a resistor.
        NoNodeChange = 0
        Debug.Print(" xxxxxxxxxxx=yyy===TTTTTTTTTTTTTTTT   Timemark= " & TimeMark)

        For i = 0 To NoElement
            Select Case ele(i).Name
                Case "SPDT"
                    Debug.Print("ele(i).TimeMark=== " & ele(i).TimeMark)
                    ' L3 is the terminal common to both positions: from the switch time on it
                    ' joins L3 to the saved L2, before that it joins the saved L1 to L3.
                    If (ele(i).TimeMark <= TimeMark) Then
                        ele(i).L2 = ele(i).L2Back
                        ele(i).L1 = ele(i).L3
                        ele(i).Name = "R"
                        ele(i).Value = 999
                        ele(i).ValueLs = LaplaceR2Ls(ele(i).Value)
                        LaplaceChangeNode1pre(i)
                    Else
                        ele(i).L1 = ele(i).L1Back
                        ele(i).L2 = ele(i).L3
                        ele(i).Name = "R"
                        ele(i).Value = 999
                        ele(i).ValueLs = LaplaceR2Ls(ele(i).Value)
                        LaplaceChangeNode1pre(i)
                    End If
                Case "SOpen"
                    ' An open switch is a 999 resistor before its mark and a zero current source,
                    ' flagged unused, from its mark on; SClose below is the reverse.
                    If (ele(i).TimeMark <= TimeMark) Then
                        ele(i).Name = "sI"
                        ele(i).ValueS = "0"

                        ele(i).Used = False
                    Else
                        ele(i).Name = "R"
                        ele(i).Value = 999
                        ele(i).ValueLs = LaplaceR2Ls(ele(i).Value)
                        LaplaceChangeNode1pre(i)
                    End If

                Case "SClose"
                    If (ele(i).TimeMark <= TimeMark) Then
                        ele(i).Name = "R"
                        ele(i).Value = 999
                        ele(i).ValueLs = LaplaceR2Ls(ele(i).Value)
                        LaplaceChangeNode1pre(i)
                    Else
                        ele(i).Name = "sI"
                        ele(i).ValueS = "0"
                        ele(i).Used = False

                    End If

                ' Sources already named psV or psI are left unchanged.
                Case "psV", "psI"
                Case "sV", "sI"
                    ' Every periodic source takes the same segment from the shared Psource table,
                    ' chosen cyclically: pCount 5 with pstep 2 gives ps(1).
                    If (ele(i).Period = True) Then
                        ele(i).ValueS = Psource.ps(Psource.pCount Mod Psource.pstep)
                    Else
                        Debug.Print("Name= " & ele(i).Name & "   " & ele(i).TimeMark & "  *********  timeMark= " & TimeMark)
                        Debug.Print("ele(i).TimeSign= " & ele(i).TimeSign)
                        ' With TimeSign + the source is zero before its mark and keeps its value
                        ' from the mark on; with any other sign it keeps its value before the mark
                        ' and is zero from then on.
                        If ele(i).TimeSign = "+" Then
                            If (ele(i).TimeMark > TimeMark) Then
                                ele(i).ValueS = "0"
                            End If
                        Else
                            If (ele(i).TimeMark <= TimeMark) Then
                                ele(i).ValueS = "0"
                                Debug.Print("In  -t > 0 i== " & i & "  eleName= " & ele(i).Name & "  eleTimeMark== " & ele(i).TimeMark & "  TimeMark= " & TimeMark)
                            End If
                        End If
                        Debug.Print(" ValueS = " & ele(i).ValueS)
                    End If
                Case "L"
                    Debug.Print("XXXXXLLLLLLLLLLLLLLLLLiiii = " & ele(i).ValueInIpreset)
                    ' A zero preset leaves the element's own initial value as it is. Str puts a
                    ' leading space before positive numbers, which Val ignores when the text is
                    ' read back.
                    If (ele(i).ValueInIpreset <> 0) Then
                        ele(i).ValueInI = Str(ele(i).ValueInIpreset)
                        ele(i).LIi = ele(i).ValueInIpreset
                    End If
                Case "C"
                    If (ele(i).ValueInIpreset <> 0) Then
                        ele(i).ValueInI = Str(ele(i).ValueInIpreset)
                        ' CIv is the preset voltage times the element's Value.
                        ele(i).CIv = ele(i).ValueInIpreset * ele(i).Value
                    End If
                Case Else
            End Select

        Next i

    End Sub
    ''' <summary>
    ''' For every interval but the last, evaluates the solved s-domain results at the interval
    ''' length dt to get each capacitor's voltage and inductor's current at the interval's end,
    ''' stored in ValueInIpreset for the next LaplaceElementModify. Using dt as the time means each
    ''' interval's solution is measured from that interval's own start.
    ''' </summary>
    Private Sub LaplaceGetCLInitial(ByVal k As Integer, ByRef TimeMarkNo As Integer, ByRef TimeMark() As Double)
        Dim dt, sumI As Double
        Dim i, j As Integer
        Dim PlotL2I As InverseLaplace
        Dim PlotL3I As InverseLaplace

        If k = TimeMarkNo Then
        Else
            ' Example: marks 0 and 0.002 with k at 0 give dt = 0.002.
            dt = (TimeMark(k + 1) - TimeMark(k))

            For i = 0 To NoElement
                Select Case ele(i).Name
                    Case "CI", "C"

                        ele(i).VDropLs.Print("ele(i).vdropls= ")

                        PlotL2I = New InverseLaplace(ele(i).VDropLs)

                        ele(i).ValueInIpreset = PlotL2I.TimeDomainValue(dt)
                    Case "LI", "L"


                        PlotL3I = New InverseLaplace(ele(i).CLs)

                        ele(i).ValueInIpreset = PlotL3I.TimeDomainValue(dt)
                        '  must consider sI source and sI may be made up by SopenClose and SPDT  onlu for no initial condition
                        If (ele(i).ValueInIpreset = 0) Then
                            ' A zero inductor current is replaced by the net current of sI sources
                            ' at the inductor's L1 node: a source whose L2 is that node adds its
                            ' value, one whose L1 is that node subtracts it. A 2 A source in and a
                            ' 0.5 A source out give 1.5.
                            sumI = 0
                            For j = 0 To NoElement
                                If (ele(j).Name = "sI") Then
                                    If (ele(i).L1 = ele(j).L2) Then sumI = sumI + Val(ele(j).ValueS)
                                    If (ele(i).L1 = ele(j).L1) Then sumI = sumI - Val(ele(j).ValueS)
                                End If
                            Next j
                            ele(i).ValueInIpreset = sumI
                        End If
                        Debug.Print("Name= " & ele(i).Name & "   dt= " & dt & "    TimeValue= " & ele(i).ValueInIpreset)
                End Select
            Next i
        End If
    End Sub
    ''' <summary>
    ''' Finds the first element whose ValueS starts with an uppercase P and parses it into Psource
    ''' in the form P|value;time|...|xN, returning False when there is none or the text does not
    ''' fit. Example: P|5;0.001|0;0.002|x3 gives ps 5 and 0, pt from String2Value of 0.001 and
    ''' 0.002, pstep 2 and xpNo 3.
    ''' </summary>
    Private Function LaplaceNodeAnalysisPeriodicSource() As Boolean
        Dim i, j As Integer
        Dim sTemp(), aTemp() As String

        For i = 0 To NoElement
            Debug.Print("===========xxxxddd1122===========   =============dddd============= " & ele(i).ValueS)
            If (Mid(ele(i).ValueS, 1, 1) = "P") Then
                GoTo LaplaceNodeAnalysisPeriodicSourceStep1000

            End If

        Next
        Debug.Print(" There is not any Periodic source !      P|v1|delayT1|v2|delayT2|次數  ")
        Return False ' there is not any Periodic source !

LaplaceNodeAnalysisPeriodicSourceStep1000:
        Debug.Print("===========ddd11===========   =============dddd============= " & ele(i).ValueS)

        ele(i).Period = True

        ' ps and pt are resized to 21 entries, so at most 21 value;time segments fit.
        ReDim Psource.ps(20)

        ReDim Psource.pt(20)

        sTemp = Split(ele(i).ValueS, "|")

        ' This check is case-insensitive; the search above already required an uppercase P.
        If sTemp(0).ToUpper <> "P" Then

            Debug.Print(ele(i).ValueS & " is not the form of Periodic source 4 !      P|v1;delayT1|v2,v3;delayT2|x次數  ")
            Return False
        End If

        If Mid(sTemp(sTemp.Length - 1), 1, 1).ToUpper <> "X" Then

            Debug.Print(ele(i).ValueS & " is not the form of Periodic source 5 !      P|v1;delayT1|v2,v3;delayT2|x次數  ")
            Return False
        End If

        ' Fields between the first and the last are the segments, each needing exactly one
        ' semicolon.
        For j = 1 To sTemp.Length - 2

            aTemp = Split(sTemp(j), ";")

            If aTemp.Length <> 2 Then
                Debug.Print(ele(i).ValueS & " is not the form of Periodic source 6 !      P|v1;delayT1|v2,v3;delayT2|x次數  ")
                Return False
            End If

            Psource.ps(j - 1) = aTemp(0)
            Psource.pt(j - 1) = String2Value(aTemp(1))

        Next j

        Psource.pstep = sTemp.Length - 2

        ' The repeat count is the text after the leading x of the last field.
        Psource.xpNo = CInt(String2Value(Mid(sTemp(sTemp.Length - 1), 2, Len(sTemp(sTemp.Length - 1)) - 1)))

        Return True
    End Function
    ''' <summary>
    ''' Parses the first P-prefixed ValueS in the alternating form P|value|time|value|time|...|xN,
    ''' reading at most six pairs and stopping at the first value field starting with x. Example:
    ''' P|5|0.001|0|0.002|x3 stops at j = 2, so pstep is 2 and xpNo 3.
    ''' </summary>
    Private Function LaplaceNodeAnalysisPeriodicSourceback() As Boolean
        Dim i, j As Integer
        Dim sTemp() As String

        For i = 0 To NoElement
            Debug.Print("===========aaaaddd1122===========   =============dddd============= " & ele(i).ValueS)
            If (Mid(ele(i).ValueS, 1, 1) = "P") Then
                GoTo LaplaceNodeAnalysisPeriodicSourceStep1000

            End If
        Next i
        Debug.Print(" There is not any Periodic source !      P|v1|delayT1|v2|delayT2|次數  ")
        Return False ' there is not any Periodic source !

LaplaceNodeAnalysisPeriodicSourceStep1000:
        ele(i).Period = True

        ReDim Psource.ps(20)

        ReDim Psource.pt(20)

        sTemp = Split(ele(i).ValueS, "|")

        For j = 0 To 5

            If (Mid(sTemp(1 + j * 2), 1, 1).ToUpper = "X") Then
                Exit For
            End If
            Psource.ps(j) = sTemp(1 + j * 2)

            Psource.pt(j) = String2Value(sTemp(2 + j * 2))

        Next j

        ' After Exit For, j is the number of pairs read; after a full loop it is 6 and the count
        ' is read from field 13.
        Psource.pstep = j

        Psource.xpNo = CInt(String2Value(Mid(sTemp(1 + j * 2), 2, Len(sTemp(1 + j * 2)) - 1)))

        Return True
    End Function

End Class
