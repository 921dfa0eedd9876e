' Builds and solves the circuit in the Laplace domain. Charged capacitors and inductors first get
' extra current sources appended to the element list. Every element value is then turned into an
' NDPolynomial in s, and node analysis runs either with all sources at once or once per source,
' with element fields restored between passes. All state is shared through SuDeclare, so the order
' matters: insert the initial sources, widen NoElement by NoCLic, convert, initialise, analyse,
' then narrow NoElement again.
Imports System.Numerics

Partial Public Class Form1
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Appends one "sI" element after the last element for each C or L whose ValueInIpreset is
    ''' nonzero. Slots are NoElement+1, NoElement+2 and so on. NoElement itself is left alone, so
    ''' the caller must add NoCLic to it before the new sources are seen.
    ''' </summary>
    Private Sub LaplaceInsertCLinitial()
        ' Reset so that repeated runs overwrite the same slots instead of stacking new ones.
        SuDeclare.NoCLic = 0
        Dim i As Integer
        For i = 0 To SuDeclare.NoElement
            ' The For end value is read once at loop entry, so sources appended during the loop
            ' are never visited as if they were a C or L.
            If (SuDeclare.ele(i).Name = "C") And (SuDeclare.ele(i).ValueInIpreset <> 0) Then
                SuDeclare.ele(i).NameBack = "C"

                SuDeclare.NoCLic = SuDeclare.NoCLic + 1
                ' With NoElement = 5, the first match fills ele(6) and the second fills ele(7).
                SuDeclare.ele(SuDeclare.NoElement + SuDeclare.NoCLic).Name = "sI"
                ' For a capacitor the source's terminals are swapped relative to the capacitor.
                ' For an inductor below they are kept, so the two kinds of initial source point in
                ' opposite directions.
                SuDeclare.ele(SuDeclare.NoElement + SuDeclare.NoCLic).L1 = SuDeclare.ele(i).L2
                SuDeclare.ele(SuDeclare.NoElement + SuDeclare.NoCLic).L2 = SuDeclare.ele(i).L1
                SuDeclare.ele(SuDeclare.NoElement + SuDeclare.NoCLic).ValueS = "C" + SuDeclare.ele(i).CIv.ToString.Trim
                SuDeclare.ele(SuDeclare.NoElement + SuDeclare.NoCLic).Used = True

            End If

            ' A separate If rather than ElseIf, but Name cannot be both "C" and "L", so each
            ' element adds at most one source.
            If (SuDeclare.ele(i).Name = "L") And (SuDeclare.ele(i).ValueInIpreset <> 0) Then
                SuDeclare.ele(i).NameBack = "L"

                SuDeclare.NoCLic = SuDeclare.NoCLic + 1
                SuDeclare.ele(SuDeclare.NoElement + SuDeclare.NoCLic).Name = "sI"
                SuDeclare.ele(SuDeclare.NoElement + SuDeclare.NoCLic).L1 = SuDeclare.ele(i).L1
                SuDeclare.ele(SuDeclare.NoElement + SuDeclare.NoCLic).L2 = SuDeclare.ele(i).L2
                SuDeclare.ele(SuDeclare.NoElement + SuDeclare.NoCLic).ValueS = "L" + SuDeclare.ele(i).LIi.ToString.Trim
                SuDeclare.ele(SuDeclare.NoElement + SuDeclare.NoCLic).Used = True
            End If

        Next i

    End Sub

    ''' <summary>
    ''' Runs a single pass with every source active, including the appended initial sources, and
    ''' does not call LaplacePlotdata.
    ''' </summary>
    Private Sub LaplaceNodeAnalysisAllSources()
        Debug.Print(" *******  LaplaceNodeAnalysisAllSources begin ******************************** ")

        LaplaceInsertCLinitial()
        ' Makes the appended sources part of the circuit for this pass. This must come after
        ' LaplaceInsertCLinitial, which sets NoCLic.
        SuDeclare.NoElement = SuDeclare.NoElement + SuDeclare.NoCLic

        ' An index of -1 matches no element, so FlagAll alone makes every sV and sI active.
        Call LaplaceVIRLC2Ls(-1, True)

        Call LaplaceInitialNodeAndElement()
        Call LaplaceNodeAnalysis(0)

        ' Hides the appended sources again, so the next run's LaplaceInsertCLinitial reuses the
        ' same slots.
        SuDeclare.NoElement = SuDeclare.NoElement - SuDeclare.NoCLic

    End Sub

    ''' <summary>
    ''' Superposition run: one node analysis per source, with every other source set to a zero
    ''' polynomial. The results of all passes are then handed to LaplacePlotdata.
    ''' </summary>
    Private Sub LaplaceNodeAnalysisIndividualSource()
        Debug.Print(" *******  LaplaceNodeAnalysisSelectSource begin ******************************** ")

        LaplaceInsertCLinitial()

        SuDeclare.NoElement = SuDeclare.NoElement + SuDeclare.NoCLic

        Dim i As Integer

        ' Copies Name, Value and ValueS for every element, including the appended sources, so each
        ' pass can start from the same element list.
        For i = 0 To SuDeclare.NoElement
            SuDeclare.ele(i).NameBack = SuDeclare.ele(i).Name
            SuDeclare.ele(i).ValueBack = SuDeclare.ele(i).Value
            SuDeclare.ele(i).ValueSBack = SuDeclare.ele(i).ValueS
        Next


        Dim j As Integer 'source No
        Dim k As Integer 'element No
        ' Visits the appended initial sources too, so each charged C or L gets a pass of its own.
        For j = 0 To SuDeclare.NoElement
            If SuDeclare.ele(j).Name = "sV" Or SuDeclare.ele(j).Name = "sI" Then
                Debug.Print("Source i= " & j & "  =======================")

                ' Only element j gets its real source transform; every other sV or sI gets the
                ' constant 0.
                Call LaplaceVIRLC2Ls(j, False)

                LaplaceInitialNodeAndElement()
                Call LaplaceNodeAnalysis(0)
                Debug.Print("Source i= " & j & "  ======== end ")
                ' Puts the saved Name, Value and ValueS back, so whatever the pass changed in
                ' those fields does not carry into the next source's pass.
                For k = 0 To SuDeclare.NoElement
                    SuDeclare.ele(k).Value = SuDeclare.ele(k).ValueBack
                    SuDeclare.ele(k).Name = SuDeclare.ele(k).NameBack
                    SuDeclare.ele(k).ValueS = SuDeclare.ele(k).ValueSBack
                Next
            End If


        Next j

        ' Must come before LaplacePlotdata, so plotting sees only the user's elements.
        SuDeclare.NoElement = SuDeclare.NoElement - SuDeclare.NoCLic

        Call LaplacePlotdata()

    End Sub

    ''' <summary>
    ''' Stores the PLOT traces over their whole range (unless the caller has stored them interval
    ''' by interval already) and sweeps the BODE plots.
    ''' </summary>
    Private Sub LaplacePlotdata(Optional ByVal StoreTraces As Boolean = True)

        Dim i As Integer


        ' xyTNo is the last used index, and -1 means there are no traces. StoreTraces = False
        ' skips storing but still runs the Bode sweeps.
        If SuDeclare.xyTNo > -1 And StoreTraces Then
            For i = 0 To SuDeclare.xyTNo
                If (SuDeclare.xyT(i).Type = "PLOTXY") Then
                    PlotXYTraceStoreData(SuDeclare.xyT(i), SuDeclare.xyT(i).tB, SuDeclare.xyT(i).tE)
                End If
           Next i
        End If

        If SuDeclare.BodeNo > -1 Then
            For i = 0 To SuDeclare.BodeNo

                If (SuDeclare.Bode(i).Type = "PLOTBODE") Then
                    ' For "PLOTBODE" the transfer text is rebuilt from VIString after the
                    ' analysis. An "H(s)" entry is swept with the HsString it already holds.
                    SuDeclare.Bode(i).HsString = LaplaceGetVorIinSdomainString(SuDeclare.Bode(i).VIString)
                    comHsSweep(SuDeclare.Bode(i))

                End If

                If SuDeclare.Bode(i).Type = "H(s)" Then

                    comHsSweep(SuDeclare.Bode(i))

                End If

            Next i

        End If

    End Sub

    ''' <summary>
    ''' Same as LaplaceNodeAnalysisIndividualSource, except only sources with SelectedSourceMark set
    ''' get a pass. The backups are still taken for every element.
    ''' </summary>
    Private Sub LaplaceNodeAnalysisSelectedSource()
        Debug.Print(" *******  LaplaceNodeAnalysisSelectSource begin ******************************** ")

        LaplaceInsertCLinitial()

        SuDeclare.NoElement = SuDeclare.NoElement + SuDeclare.NoCLic

        Dim i As Integer

        For i = 0 To SuDeclare.NoElement
            SuDeclare.ele(i).NameBack = SuDeclare.ele(i).Name
            SuDeclare.ele(i).ValueBack = SuDeclare.ele(i).Value
            SuDeclare.ele(i).ValueSBack = SuDeclare.ele(i).ValueS
        Next


        Dim j As Integer 'source No
        Dim k As Integer 'element No
        For j = 0 To SuDeclare.NoElement
            If SuDeclare.ele(j).Name = "sV" Or SuDeclare.ele(j).Name = "sI" Then
                ' A source that is not marked gets no pass, so it adds nothing to the results.
                If SuDeclare.ele(j).SelectedSourceMark = True Then

                    Debug.Print("Source i= " & j & "  =======================")

                    Call LaplaceVIRLC2Ls(j, False)


                    LaplaceInitialNodeAndElement()
                    Call LaplaceNodeAnalysis(0)
                    Debug.Print("Source i= " & j & "  ======== end ")
                    For k = 0 To SuDeclare.NoElement
                        SuDeclare.ele(k).Value = SuDeclare.ele(k).ValueBack
                        SuDeclare.ele(k).Name = SuDeclare.ele(k).NameBack
                        SuDeclare.ele(k).ValueS = SuDeclare.ele(k).ValueSBack
                    Next

                End If
            End If


        Next j

        ' Restores the element count before plotting, as in the other entry points.
        SuDeclare.NoElement = SuDeclare.NoElement - SuDeclare.NoCLic
        Call LaplacePlotdata()

    End Sub

    ''' <summary>
    ''' Constant transfer a over 1, used for sources, gains and zeroed sources. Str formats with a
    ''' period as decimal separator in any culture and puts a leading space before non-negative
    ''' values.
    ''' </summary>
    Private Function LaplaceV2Ls(ByVal a As Double) As NDPolynomial
        Dim value As NDPolynomial
        Dim strA As String
        Dim strB As String

        strA = Str(a)
        strB = "1"

        value = New NDPolynomial(1, strA, strB)

        Return value

    End Function

    ''' <summary>
    ''' A resistor's impedance is its value a over 1, the same polynomial LaplaceV2Ls builds.
    ''' </summary>
    Private Function LaplaceR2Ls(ByVal a As Double) As NDPolynomial
        Dim value As NDPolynomial
        Dim strA As String
        Dim strB As String

        strA = Str(a)
        strB = "1"

        value = New NDPolynomial(1, strA, strB)

        Return value

    End Function
    ''' <summary>
    ''' Inductor impedance a·s. The numerator coefficients "a, 0" run from the highest power down,
    ''' the same order the capacitor's denominator "1,0" uses for s.
    ''' </summary>
    Private Function LaplaceL2Ls(ByVal a As Double) As NDPolynomial
        Dim value As NDPolynomial
        Dim strA As String
        Dim strB As String
        strA = Str(a) + ", 0"

        strB = "1"

        value = New NDPolynomial(1, strA, strB)

        Return value

    End Function

    ''' <summary>
    ''' Capacitor impedance 1/(a·s): numerator 1/a over the denominator s. A capacitance of 0 makes
    ''' 1 / a infinite in Double.
    ''' </summary>
    Private Function LaplaceC2Ls(ByVal a As Double) As NDPolynomial
        Dim value As NDPolynomial
        Dim strA As String
        Dim strB As String
        strA = Str(1 / a)

        strB = "1,0"

        value = New NDPolynomial(1, strA, strB)

        Return value

    End Function

    ''' <summary>
    ''' Turns text such as "(2, 1)/(1, 0, 3)" into numerator "2, 1" and denominator "1, 0, 3" by
    ''' dropping every parenthesis and trimming.
    ''' </summary>
    Private Function LaplaceS2Ls(ByVal a As String) As NDPolynomial
        Dim value As NDPolynomial
        Dim strA As String
        Dim strB As String


        ' The text must contain a "/". Without one, parts has a single item and parts(1) raises
        ' IndexOutOfRangeException. Any text after a second "/" is ignored.
        Dim parts As String() = Split(a, "/")
        strA = ""
        Dim part As String
        Dim i As Integer
        ' Mid is 1-based, so i runs from 1 to Length; an empty side gives an empty string.
        For i = 1 To parts(0).Length

            part = Mid(parts(0), i, 1)
            If part = "(" Or part = ")" Then
            Else

                strA = strA + part

            End If

        Next i
        strB = ""

        For i = 1 To parts(1).Length

            part = Mid(parts(1), i, 1)
            If part = "(" Or part = ")" Then
            Else
                strB = strB + part
            End If
        Next i

        strA = strA.Trim()
        strB = strB.Trim()

        value = New NDPolynomial(1, strA, strB)

        Return value

    End Function


    ''' <summary>
    ''' Fills ValueLs, and depZLs for current-controlled sources, for every element. All sV and sI
    ''' are handled in the first loop, and every other element kind in the second.
    ''' </summary>
    Private Sub LaplaceVIRLC2Ls(ByVal iEle As Integer, ByVal FlagAll As Boolean)  ' FlagAll true all sources are set initial. False only one is give initial.
        Dim i As Integer
        ' Check V/R/L/C (sI or sV) to Ls

        For i = 0 To SuDeclare.NoElement
            Select Case SuDeclare.ele(i).Name
                Case "sI", "sV"

                    ' With FlagAll False, only the source at index iEle is active.
                    If i = iEle Or FlagAll = True Then
                        SuDeclare.ele(i).ValueLs = SuLaplace.LaplaceSourceM(SuDeclare.ele(i).ValueS)
                        Debug.Print("sI or sV  == " + SuDeclare.ele(i).ValueS)
                        SuDeclare.ele(i).ValueLs.Print("valueLs: ")

                    Else
                        ' An inactive source becomes the constant 0, which the node analysis sees
                        ' as a switched-off source.
                        SuDeclare.ele(i).ValueLs = LaplaceV2Ls(0)

                    End If
            End Select
        Next i

        For i = 0 To SuDeclare.NoElement
            Select Case SuDeclare.ele(i).Name
                ' A "S" element takes its transfer directly from ValueText in the form LaplaceS2Ls
                ' expects.
                Case "S"
                    Debug.Print("aaa ssss= " + SuDeclare.ele(i).ValueText)
                    SuDeclare.ele(i).ValueLs = LaplaceS2Ls(SuDeclare.ele(i).ValueText)
                    SuDeclare.ele(i).ValueLs.Print("SSSS=== ")

                Case "R"
                    SuDeclare.ele(i).ValueLs = LaplaceR2Ls(SuDeclare.ele(i).Value)

                Case "L"
                    SuDeclare.ele(i).ValueLs = LaplaceL2Ls(SuDeclare.ele(i).Value)

                Case "C"
                    SuDeclare.ele(i).ValueLs = LaplaceC2Ls(SuDeclare.ele(i).Value)

                ' For voltage-controlled sources, only the gain is converted to a constant.
                Case "Vcvs", "Vccs"

                    SuDeclare.ele(i).ValueLs = LaplaceV2Ls(SuDeclare.ele(i).Value)
                ' For current-controlled sources, the gain is stored as a constant and depZLs gets
                ' the impedance of the controlling element, built as for an R, L or C.
                Case "Cccs", "Ccvs"
                    SuDeclare.ele(i).ValueLs = LaplaceV2Ls(SuDeclare.ele(i).Value)

                    Select Case SuDeclare.ele(i).depName
                        Case "Z"
                            Debug.Print(" Need to check here  !!!!!")

                        Case "R"
                            SuDeclare.ele(i).depZLs = LaplaceR2Ls(SuDeclare.ele(i).depValue)

                        Case "L", "LI"
                            SuDeclare.ele(i).depZLs = LaplaceL2Ls(SuDeclare.ele(i).depValue)
                            SuDeclare.ele(i).depZLs.Print(" In L    depZLs= ")
                            SuDeclare.ele(i).ValueLs.Print("valueLs= ")
                        ' For "Z" and "sI" controlling elements, depZLs is not set here and keeps
                        ' whatever it held before.
                        Case "sI"

                        Case "C", "CI"
                            SuDeclare.ele(i).depZLs = LaplaceC2Ls(SuDeclare.ele(i).depValue)

                    End Select

            End Select

            If SuDeclare.ele(i).Name.ToUpper <> "SWITCH" And SuDeclare.ele(i).Name.ToUpper <> "OPAMP" Then
            End If

        Next i

    End Sub

    ''' <summary>
    ''' Forces some node voltages to zero. This covers nodes with a single connection, their
    ''' neighbours that have two connections, and two-connection nodes joined by two unequal current
    ''' sources.
    ''' </summary>
    Private Sub LaplaceCheckNodeVoltageAgain()
        Dim i As Integer
        Dim j As Integer
        For i = 0 To SuDeclare.NoNode
            ' A node with connectionNo 1 has its voltage set to 0 here, whatever it held before.
            If SuDeclare.Node(i).connectionNo = 1 Then
                SuDeclare.Node(i).VLs = LaplaceV2Ls(0)

                ' Sources are skipped, so only passive or dependent elements pass the zero on to a
                ' neighbour.
                For j = 0 To SuDeclare.NoElement
                    If SuDeclare.ele(j).Name <> "sV" And SuDeclare.ele(j).Name <> "sI" Then
                        If SuDeclare.Node(i).Label = SuDeclare.ele(j).L1 Then
                            ' The neighbour is the node that Label2NoNode gives for the element's
                            ' other terminal. It is zeroed only when its connectionNo is 2.
                            If SuDeclare.Node(Label2NoNode(SuDeclare.ele(j).L2)).connectionNo = 2 Then
                                SuDeclare.Node(Label2NoNode(SuDeclare.ele(j).L2)).VLs = LaplaceV2Ls(0)

                            End If
                        End If
                        If SuDeclare.Node(i).Label = SuDeclare.ele(j).L2 Then
                            If SuDeclare.Node(Label2NoNode(SuDeclare.ele(j).L1)).connectionNo = 2 Then
                                SuDeclare.Node(Label2NoNode(SuDeclare.ele(j).L1)).VLs = LaplaceV2Ls(0)

                            End If

                        End If

                    End If


                Next j




            End If
        Next i
        ' Below is to deal with if an source is a node, then set node voltage of another node connected with the node.

        Dim k As Integer
        ' Holds the two sI indices; the node must touch at most two sI elements, or countNice
        ' would index past it.
        Dim CIresult(1) As Integer
        Dim l As Integer
        Dim countNice As Integer
        For k = 0 To SuDeclare.NoNode

            ' Only two-connection nodes whose voltage is still empty are examined, so nodes zeroed
            ' in the first loop are skipped.
            If SuDeclare.Node(k).connectionNo = 2 And SuDeclare.Node(k).VLs.EqualEmpty() Then
                countNice = -1
                For l = 0 To SuDeclare.NoElement

                    If SuDeclare.ele(l).Name = "sI" Then

                        If ((SuDeclare.Node(k).Label = SuDeclare.ele(l).L1) Or (SuDeclare.Node(k).Label = SuDeclare.ele(l).L2)) Then
                            countNice = countNice + 1
                            CIresult(countNice) = l
                        End If

                    End If

                Next l
                ' countNice is 1 when exactly two sI elements touch the node.
                If countNice = 1 Then
                    ' Compares the two transforms with NDPolynomial's = operator. Equal sources
                    ' leave the node untouched; unequal ones force it to 0.
                    If SuDeclare.ele(CIresult(0)).ValueLs = SuDeclare.ele(CIresult(1)).ValueLs Then
                    Else
                        SuDeclare.Node(k).VLs = LaplaceV2Ls(0)
                    End If

                End If
            End If

        Next k



    End Sub


    ''' <summary>
    ''' Records element i's two terminal labels as a new NodeChange entry, numbered from 1, and
    ''' picks the label both will be merged into. The caller must zero NoNodeChange before the first
    ''' call.
    ''' </summary>
    Private Sub LaplaceChangeNode1pre(ByVal i As Integer)

        SuDeclare.NoNodeChange = SuDeclare.NoNodeChange + 1
        SuDeclare.NodeChange(SuDeclare.NoNodeChange).L1 = SuDeclare.ele(i).L1
        SuDeclare.NodeChange(SuDeclare.NoNodeChange).L2 = SuDeclare.ele(i).L2

        ' After the 1st Opamp ,

        Dim j As Integer
        ' The first entry gets 1 + 990 = 991.
        If SuDeclare.NoNodeChange = 1 Then
            SuDeclare.NodeChange(SuDeclare.NoNodeChange).replaceL = SuDeclare.NoNodeChange + 990
        Else

            ' Reuses the replaceL of the first earlier entry that shares any terminal label. The
            ' checks run L1-L1, L1-L2, L2-L1, L2-L2, so connected entries merge into one label.
            For j = 1 To SuDeclare.NoNodeChange - 1

                If SuDeclare.NodeChange(SuDeclare.NoNodeChange).L1 = SuDeclare.NodeChange(j).L1 Then
                    SuDeclare.NodeChange(SuDeclare.NoNodeChange).replaceL = SuDeclare.NodeChange(j).replaceL
                    Exit Sub
                End If

                If SuDeclare.NodeChange(SuDeclare.NoNodeChange).L1 = SuDeclare.NodeChange(j).L2 Then
                    SuDeclare.NodeChange(SuDeclare.NoNodeChange).replaceL = SuDeclare.NodeChange(j).replaceL
                    Exit Sub
                End If

                If SuDeclare.NodeChange(SuDeclare.NoNodeChange).L2 = SuDeclare.NodeChange(j).L1 Then
                    SuDeclare.NodeChange(SuDeclare.NoNodeChange).replaceL = SuDeclare.NodeChange(j).replaceL
                    Exit Sub
                End If

                If SuDeclare.NodeChange(SuDeclare.NoNodeChange).L2 = SuDeclare.NodeChange(j).L2 Then
                    SuDeclare.NodeChange(SuDeclare.NoNodeChange).replaceL = SuDeclare.NodeChange(j).replaceL
                    Exit Sub
                End If


            Next j
            ' No shared label was found, so the entry gets a fresh label; the third entry, for
            ' example, gets 993.
            SuDeclare.NodeChange(SuDeclare.NoNodeChange).replaceL = SuDeclare.NoNodeChange + 990
        End If

    End Sub

    ''' <summary>
    ''' Applies every recorded merge, rewriting each element's L1 and L2 to the replacement label,
    ''' then moves RefGround if it was one of the merged labels.
    ''' </summary>
    Private Sub LaplaceChangeNode2change()
        Dim i As Integer
        Dim j As Integer

        If SuDeclare.NoNodeChange = 0 Then Exit Sub

        ' Entries are applied in order 1 to NoNodeChange, and each changes both terminals of every
        ' element that carries either recorded label.
        For i = 1 To SuDeclare.NoNodeChange
            For j = 0 To SuDeclare.NoElement
                If SuDeclare.ele(j).L1 = SuDeclare.NodeChange(i).L1 Then SuDeclare.ele(j).L1 = SuDeclare.NodeChange(i).replaceL
                If SuDeclare.ele(j).L1 = SuDeclare.NodeChange(i).L2 Then SuDeclare.ele(j).L1 = SuDeclare.NodeChange(i).replaceL

                If SuDeclare.ele(j).L2 = SuDeclare.NodeChange(i).L1 Then SuDeclare.ele(j).L2 = SuDeclare.NodeChange(i).replaceL
                If SuDeclare.ele(j).L2 = SuDeclare.NodeChange(i).L2 Then SuDeclare.ele(j).L2 = SuDeclare.NodeChange(i).replaceL

            Next j


        Next i

        For j = 0 To SuDeclare.NoElement

            If SuDeclare.ele(j).Name.ToUpper = "OPAMP" Then
                Debug.Print(" change  i= " & j & " name= " & SuDeclare.ele(j).Name)
            Else
                Debug.Print("dfsd Name=== " + SuDeclare.ele(j).Name.ToUpper() + "    " + SuDeclare.ele(j).ValueLs.Coefficients2String)
                Debug.Print(" change  i= " & j & " name= " & SuDeclare.ele(j).Name + "  value= " + SuDeclare.ele(j).ValueLs.Coefficients2String + "  L1= " + CStr(SuDeclare.ele(j).L1) + "  L2= " + CStr(SuDeclare.ele(j).L2))

            End If

        Next j

        ' Runs after the elements are relabelled, so the ground label matches them. The first
        ' entry containing RefGround decides its new label.
        For i = 1 To SuDeclare.NoNodeChange
            If SuDeclare.NodeChange(i).L1 = SuDeclare.RefGround Then
                SuDeclare.RefGround = SuDeclare.NodeChange(i).replaceL
                Exit Sub
            End If

            If SuDeclare.NodeChange(i).L2 = SuDeclare.RefGround Then
                SuDeclare.RefGround = SuDeclare.NodeChange(i).replaceL
                Exit Sub
            End If

        Next i

    End Sub




End Class
