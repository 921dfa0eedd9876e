' Parses one line of circuit-description text into an elementInformation record and into global
' tables shared with the rest of the program. aParseEleStringNew splits the line into
' space-separated groups with SeperateGroup, then branches on the uppercased first group. Circuit
' elements fill ele and set simulate flags, while print, plot and transfer-function keywords
' advance counters and fill rows of arrays such as HsVariable, TransF, Bode and xyT. The helpers
' decode value text: changePlotS swaps "," and "|", comDecodeSin and comDecodeAmpPhase read source
' waveforms, String2Value1 applies unit suffixes, and LaplaceControlCombineNew with LaplaceFindHs
' combines earlier H(S) entries by name. Counters and flags carry over from earlier lines, so the
' results depend on the order in which lines are parsed.
Imports MathNet.Numerics

Module ParseElement

    ''' <summary>
    ''' Builds one polynomial from text holding several parts joined by "|", adding the parts
    ''' together; text without "|" yields a single NDPolynomial built from the whole string.
    ''' </summary>
    Private Function NDPolynomialMFromString(ByVal s As String) As NDPolynomial
        Dim q() As String
        q = Split(s, "|")
        Dim a As New NDPolynomial(q(0))
        Dim k As Integer
        If q.Length = 1 Then Return a
        For k = 1 To q.Length - 1
            a = a + New NDPolynomial(q(k))
        Next
        NDPolynomialMFromString = a
    End Function


    ''' <summary>
    ''' Reads one description line into ele and the shared tables. ErrorFlagParse is raised when the
    ''' keyword is unknown or a group has the wrong field count. ele.CheckOk stays True only for
    ''' element lines that get past the group split. Directive keywords (H, PRINT, PLOT and the
    ''' like) set it back to False after recording their data elsewhere.
    ''' </summary>
    Public Sub aParseEleStringNew(ByVal s As String, ByRef ele As elementInformation, ByRef ErrorFlagParse As Boolean, ByRef ErrorText As String)

        Dim eleNum As Integer
        ' q has slots 0 to 4, so a line may carry at most five groups.
        Dim q(4) As String
        Dim temp As String
        Dim tempS(), tempV() As String
        Dim W() As String
        Dim k As Integer
        Dim Hs As NDPolynomial
        Dim Ht As InverseLaplace
        Dim TimeDef As NDPolynomial
        Dim Td, Hd, strTemp, strTemp1 As String
        Dim tempPR() As String
        Dim tempAmp(), tempPhase() As String
        Dim W1 As String
        Dim tempSB() As String
        Dim strTemp21 As String
        Dim Dep() As String
        Dim hhh() As String
        Dim dbm As String

        ErrorFlagParse = False
        ' ErrorText starts as the whole line, so the caller can show the line that failed; an
        ' unknown keyword appends " ? " to it.
        ErrorText = s
        ele.CheckOk = False

        Debug.Print("NewNewNew   s======  " & s)
        ' eleNum comes back as the index of the last group, not the count: "R 1,2 10" gives eleNum
        ' = 2.
        SeperateGroup(s, q, eleNum)

        ' A blank or comment-only line leaves eleNum at -1 and returns with CheckOk False and no
        ' error raised.
        If eleNum = -1 Then Exit Sub

        ele.Name = q(0)
        ele.LabelNode = q(1)
        If eleNum > 1 Then ele.LabelValue = q(2)       'elementlabel
        If eleNum > 2 Then ele.LabelOther = q(3)
        ele.CheckOk = True

        ' A fourth group of SELECTED marks the source for every keyword before the per-type
        ' parsing runs.
        If eleNum > 2 Then
            If q(3).ToUpper = "SELECTED" Then
                ele.SelectedSourceMark = True
                simulate.selected = True
            End If
        End If

        Select Case q(0).ToUpper

            Case "R"
                ele.Name = q(0)

                ' Node text is "a,b"; W(0) and W(1) become the two terminals.
                W = Split(q(1), ",")
                ele.L1 = W(0)
                ele.L2 = W(1)
                ele.Value = String2Value(q(2))
                ele.ValueText = q(2)

            Case "C", "L"
                simulate.CL = True
                tempPR = Split(q(1), ",")
                ele.Name = q(0)
                ele.L1 = tempPR(0)
                ele.L2 = tempPR(1)
                ' Value text may be "value,initial". For C, CIv is the product of the two (value 2
                ' with initial 5 gives 10). For L, the initial value is stored directly in LIi.
                tempAmp = Split(q(2), ",")
                ele.Value = String2Value(tempAmp(0))
                ele.ValueText = tempAmp(0)
                If tempAmp.Length = 2 Then
                    ele.ValueInI = tempAmp(1)
                    ele.ValueInIpreset = String2Value(ele.ValueInI)
                    If q(0).ToUpper = "C" Then
                        ele.CIv = ele.Value * ele.ValueInIpreset
                    Else
                        ele.LIi = ele.ValueInIpreset
                    End If
                End If

            Case "Z"
                ' Like M, an earlier AC source keeps phasor mode off.
                If Not simulate.ac Then
                    simulate.phasor = True
                End If
                W = Split(q(1), ",")
                ele.Name = q(0)
                ele.L1 = W(0)
                ele.L2 = W(1)
                W1 = q(2)
                hhh = Split(W1, ",")
                ' "amp,phase" is the polar form, swapped to "amp|phase" for comDecodeAmpPhase.
                ' Otherwise comRIdecode decodes the text as complex, and Value keeps only the real
                ' part.
                If hhh.Length = 2 Then
                    comDecodeAmpPhase(changePlotS(q(2)), ele)
                    ele.ValueComplex32 = com2Complex(ele.Value * Math.Cos(ele.Phase * deg2pi),
                            ele.Value * Math.Sin(ele.Phase * deg2pi))
                    ele.ValueText = Rec2Polar(ele.ValueComplex32)
                Else
                    ele.ValueComplex32 = comRIdecode(W1)
                    ele.ValueText = W1
                    ele.Value = ele.ValueComplex32.Real
                End If

            ' A transformer needs exactly four groups. q(1) carries the four coupling labels, q(2)
            ' the transformer text with separators swapped, and q(3) the two terminal nodes.
            Case "T", "TRANSFORMER"
                simulate.Transformer = True
                If eleNum <> 3 Then
                    ErrorFlagParse = True
                    Exit Sub
                End If
                W = Split(q(3), ",")
                ele.Name = q(0)
                ele.L1 = W(0)
                ele.L2 = W(1)
                ele.TransformerText = changePlotS(q(2))
                W = Split(q(1), ",")
                If W.Length <> 4 Then
                    ErrorFlagParse = True
                    Exit Sub
                End If
                ele.CIn1 = W(0)
                ele.COut1 = W(1)
                ele.CIn2 = W(2)
                ele.COut2 = W(3)

            ' Same group layout as T, but q(2) is a complex value read the same way as in the Z
            ' case.
            Case "M"
                If Not simulate.ac Then
                    simulate.phasor = True
                End If
                If eleNum <> 3 Then
                    ErrorFlagParse = True
                    Exit Sub
                End If
                W = Split(q(3), ",")
                ele.Name = q(0)
                ele.L1 = W(0)
                ele.L2 = W(1)
                W = Split(q(1), ",")
                If W.Length <> 4 Then
                    ErrorFlagParse = True
                    Exit Sub
                End If
                ele.CIn1 = W(0)
                ele.COut1 = W(1)
                ele.CIn2 = W(2)
                ele.COut2 = W(3)
                temp = q(2)
                tempAmp = Split(temp, ",")
                If tempAmp.Length = 2 Then
                    comDecodeAmpPhase(changePlotS(q(2)), ele)
                    ele.ValueComplex32 = com2Complex(ele.Value * Math.Cos(ele.Phase * deg2pi),
                            ele.Value * Math.Sin(ele.Phase * deg2pi))
                    ele.ValueText = Rec2Polar(ele.ValueComplex32)
                Else
                    ele.ValueComplex32 = comRIdecode(temp)
                    ele.ValueText = temp
                    ele.Value = ele.ValueComplex32.Real
                End If

            Case "DCI", "DCV"
                simulate.dc = True
                W = Split(q(1), ",")
                ele.Name = q(0)
                ele.L1 = W(0)
                ele.L2 = W(1)
                ele.Value = String2Value(q(2))
                ele.ValueText = q(2)

            Case "ACI", "ACV"
                ' Clearing phasor here lets an AC source override the phasor mode that earlier Z,
                ' M or PI/PV lines may have set.
                simulate.phasor = False
                simulate.ac = True
                W = Split(q(1), ",")
                ele.Name = q(0)
                ele.L1 = W(0)
                ele.L2 = W(1)
                ele.ValueText = q(2)
                ele.acSin = q(2)
                comDecodeSin(q(2), ele)
                ' An optional fourth group is either SELECTED or a sweep specification, stored
                ' globally with "," and "|" swapped.
                If eleNum <> 3 Then Exit Sub
                If q(3).ToUpper = "SELECTED" Then
                    ele.SelectedSourceMark = True
                    simulate.selected = True
                Else
                    Debug.Print("gno=dddddd== " & eleNum)
                    SweepString = changePlotS(q(3))
                    Debug.Print(SweepString)
                End If

            ' q(2) lists several source terms joined by "|". Each term is decoded into the scratch
            ' record g and written back as "value" or "value,wave,omega,phase". For
            ' "3|2sin(5t+30)", gtemp becomes "3|2,sin,5,30" and acSin becomes "3,2|sin|5|30".
            Case "ACIM", "ACVM"
                simulate.ACm = True
                W = Split(q(1), ",")
                ele.Name = q(0)
                ele.L1 = W(0)
                ele.L2 = W(1)
                Dim bb As String
                bb = q(2)
                Dim bbb() As String
                bbb = Split(bb, "|")
                Debug.Print("g(2)==== " & q(2))
                Dim g As New elementInformation
                Dim gtemp As String
                gtemp = ""
                For k = 0 To bbb.Length - 1
                    Debug.Print(k & "   bb(i)= " & bbb(k))
                    If k <> 0 Then gtemp += "|"
                    ' comDecodeSin resets wave, Value, Omega and Phase on each call, so reusing g
                    ' carries nothing from one term to the next.
                    comDecodeSin(bbb(k), g)
                    If g.wave = "" Then
                        gtemp += Trim(Str(g.Value))
                    Else
                        gtemp += Trim(Str(g.Value)) & ","
                        gtemp += g.wave & ","
                        gtemp += Trim(Str(g.Omega)) & ","
                        gtemp += Trim(Str(g.Phase))
                    End If
                Next
                ele.acSin = changePlotS(gtemp)
                Debug.Print("&&&&&&&&&&&&&&&&&&&&&&&&&   acSin==== " & ele.acSin)

            Case "PI", "PV"
                simulate.phasor = True
                W = Split(q(1), ",")
                ele.Name = q(0)
                ele.L1 = W(0)
                ele.L2 = W(1)
                ' q(2) is "amp,phase"; the swap turns it into the "amp|phase" form that
                ' comDecodeAmpPhase splits on.
                comDecodeAmpPhase(changePlotS(q(2)), ele)

                If eleNum = 3 Then
                    If q(3).ToUpper = "RMS" Then simulate.RMS = True
                End If

            Case "SI", "SV"
                simulate.s = True
                W = Split(q(1), ",")
                ele.Name = q(0)
                ele.L1 = W(0)
                ele.L2 = W(1)
                ele.ValueS = changePlotS(q(2))
                ' Checked on the raw text and case-sensitive. A periodic source keeps its
                ' unswapped text and skips the Laplace conversion below.
                If Mid(q(2), 1, 1) = "P" Then   ' check the special source,'P' means a periodic source
                    Debug.Print("*******************    Periodic Source===  " & ele.ValueS)
                    ele.ValueS = q(2)
                    simulate.sPeriod = True
                    Exit Sub
                End If
                ' Both flags are cleared first, so after LaplaceSourceM returns they reflect only
                ' this source's text.
                TimeMarkFlag = False
                TimeSignFlag = False
                ele.ValueLsBack = LaplaceSourceM(ele.ValueS)
                If TimeMarkFlag Then ele.TimeMark = -1000000
                If TimeSignFlag Then ele.TimeSign = "-"
                ele.ValueLsBack.Print("source= ")
                ele.ValueSBack = ele.ValueS
                ele.ValueText = ele.ValueS


            Case "CCCS", "CCVS"
                W = Split(q(1), ",")
                ele.Name = q(0)
                ele.L1 = W(0)
                ele.L2 = W(1)
                ' Fields are gain, controlling element name, two labels, controlling value and an
                ' optional sixth initial value; fewer than five fields is an error.
                Dep = Split(q(2), ",")
                If Dep.Length < 5 Then
                    ErrorFlagParse = True
                    Exit Sub
                End If
                ele.ValueComplex32 = comRIdecode(Dep(0))
                ele.Value = String2Value(Dep(0))
                ele.ValueText = Dep(0)
                ele.depName = Dep(1)
                If q(0).ToUpper = "CCCS" Then
                    ele.CccsLabel1 = Val(Dep(2))
                    ele.dcCccsLabel1 = CInt(Val(Dep(2)))
                    ele.CccsLabel2 = Val(Dep(3))
                    ele.dcCccsLabel2 = Val(Dep(3))
                Else
                    ele.CcvsLabel1 = Val(Dep(2))
                    ele.dcCcvsLabel1 = Val(Dep(2))
                    ele.CcvsLabel2 = Val(Dep(3))
                    ele.dcCcvsLabel2 = Val(Dep(3))
                End If
                ele.depValueString = Dep(4)
                ' A controlling element named Z has its value decoded as complex; any other name
                ' has it decoded as a real number.
                If ele.depName = "Z" Then
                    ele.depValueComplex32 = comRIdecode(Dep(4))
                Else
                    ele.depValue = String2Value(Dep(4))
                    ' Name holds q(0) as written, so these match only when the keyword was typed
                    ' exactly as Cccs or Ccvs.
                    If ele.Name = "Cccs" Then
                        ele.dcCccsR = String2Value(Dep(4))
                        ele.dcCccsRtext = Dep(4)
                    End If
                    If ele.Name = "Ccvs" Then
                        ele.dcCcvsR = String2Value(Dep(4))
                        ele.dcCcvsRtext = Dep(4)
                    End If
                End If
                If Dep.Length = 6 Then
                    ele.depValueInI = String2Value(Dep(5))
                    Debug.Print("************** ele.depValueInI== " & ele.depValueInI)
                End If

            Case "VCVS", "VCCS"
                W = Split(q(1), ",")
                ele.Name = q(0)
                ele.L1 = W(0)
                ele.L2 = W(1)
                ' Exactly three fields are required: gain and the two controlling labels.
                tempV = Split(q(2), ",")
                Debug.Print("g(2)=== " & q(2))
                If tempV.Length <> 3 Then
                    ErrorFlagParse = True
                    Exit Sub
                End If
                ele.Value = String2Value(tempV(0))
                ele.ValueText = tempV(0)
                If q(0).ToUpper = "VCVS" Then
                    ele.VcvsLabel1 = Val(tempV(1))
                    ele.dcVcvsLabel1 = Val(tempV(1))
                    ele.VcvsLabel2 = Val(tempV(2))
                    ele.dcVcvsLabel2 = Val(tempV(2))
                Else
                    ele.VccsLabel1 = Val(tempV(1))
                    ele.dcVccsLabel1 = Val(tempV(1))
                    ele.VccsLabel2 = Val(tempV(2))
                    ele.dcVccsLabel2 = Val(tempV(2))
                End If

            ' Both keywords are stored under the name Thevenin. q(2) may hold one or two impedance
            ' fields.
            Case "THEVENIN", "NORTON"
                simulate.Thevenin = True
                ele.TheveninMark = True
                tempV = Split(q(1), ",")
                ele.Name = "Thevenin"
                ele.L1 = tempV(0)
                ele.L2 = tempV(1)
                If eleNum < 2 Then Exit Sub
                Dim impedanceNode() As String
                impedanceNode = Split(q(2), ",")
                ' A numeric field also sets PowerResistor and Value; other text is kept only as a
                ' complex impedance.
                If IsNumeric(impedanceNode(0)) Then
                    ele.PowerResistor = String2Value(impedanceNode(0))
                    ele.Value = ele.PowerResistor
                    ele.TheveninZ = comRIdecode(impedanceNode(0))
                Else
                    ele.TheveninZ = comRIdecode(impedanceNode(0))
                End If
                ele.TheveninZtype = impedanceNode(0)
                ele.ValueText = impedanceNode(0)
                ' With two fields, the second one overrides Value, PowerResistor and TheveninZ,
                ' while TheveninZtype keeps the first field.
                If impedanceNode.Length <> 2 Then Exit Sub      ' Only have impendence
                If IsNumeric(impedanceNode(1)) Then
                    ele.PowerResistor = String2Value(impedanceNode(1))
                    ele.Value = ele.PowerResistor
                    ele.TheveninZ = comRIdecode(impedanceNode(1))
                Else
                    ele.TheveninZ = comRIdecode(impedanceNode(1))
                    ele.PowerResistor = String2Value(impedanceNode(1))
                    ele.Value = ele.PowerResistor
                End If
                ele.ValueText = impedanceNode(1)

            Case "B", "BLOCK"
                simulate.Block = True

            ' Switch nodes are "a,b" or, for a three-way switch, "a,b,c". q(2) gives the switching
            ' time. q(3) may be SFLIP, which flips the drawn symbol.
            Case "SCLOSE", "SOPEN", "SPDT"

                simulate.Switch = True
                tempSB = Split(q(1), ",")
                ele.Name = q(0)
                ele.L1 = tempSB(0)
                ele.L2 = tempSB(1)
                If tempSB.Length = 3 Then ele.L3 = tempSB(2)
                If eleNum < 2 Then Exit Sub

                tempSB = Split(q(2), ",")
                ele.TimeMark = String2Value(tempSB(0))
                ele.ValueText = tempSB(0)
                simulate.Switch = True
                ' simulate.TimeMark keeps the smallest switching time seen so far: switches at 2
                ' and 0.5 leave it at 0.5 (when it started above both).
                If ele.TimeMark < simulate.TimeMark Then simulate.TimeMark = ele.TimeMark
                If eleNum < 3 Then Exit Sub

                If q(3).ToUpper = "SFLIP" Then ele.SymbolSwitch = True

            Case "NPN", "PNP"

                ele.SymbolSwitch = False
                ' Transistor nodes are read in collector, base, emitter order. q(2) must give at
                ' least "Vbe,beta".
                tempSB = Split(q(1), ",")
                ele.Name = q(0)
                ele.L1 = tempSB(0)
                ele.L2 = tempSB(1)
                ele.L3 = tempSB(2)

                tempSB = Split(q(2), ",")
                If tempSB.Length < 2 Then
                    ErrorFlagParse = True
                    Exit Sub
                End If

                If q(0).ToUpper = "NPN" Then
                    ele.npnCLabel = ele.L1
                    ele.npnBLabel = ele.L2
                    ele.npnELabel = ele.L3
                    ele.npnVbe = String2Value(tempSB(0))
                    ele.npnBeta = String2Value(tempSB(1))
                Else
                    ele.pnpCLabel = ele.L1
                    ele.pnpBLabel = ele.L2
                    ele.pnpELabel = ele.L3
                    ele.pnpVbe = String2Value(tempSB(0))
                    ele.pnpBeta = String2Value(tempSB(1))
                End If

                If eleNum < 3 Then Exit Sub
                If q(3).ToUpper = "SFLIP" Then ele.SymbolSwitch = True

            Case "OPAMP"
                ele.SymbolSwitch = False
                tempSB = Split(q(1), ",")
                ele.Name = q(0)
                ele.L1 = tempSB(0)
                ele.L2 = tempSB(1)
                ele.L3 = tempSB(2)

                ' q(2) is "type" or "type,maxV"; OpAmp then fills gain and resistances for the
                ' types it knows.
                tempSB = Split(q(2), ",")
                ele.OpAmpType = tempSB(0)
                If tempSB.Length = 2 Then
                    ele.MaximumV = Val(tempSB(1))
                    ele.ValueText = tempSB(1)
                End If
                ele.pLabel = ele.L1
                ele.nLabel = ele.L2
                ele.oLabel = ele.L3
                OpAmp(ele)
                If eleNum < 3 Then Exit Sub
                If q(3).ToUpper = "SFLIP" Then ele.SymbolSwitch = True

            Case "H", "PRINTH", "PRINTH(T)", "PRINTH(S)"
                ele.Name = "H"
                ' TransFno is advanced before the row is written, so each H line fills a new
                ' TransF row.
                TransFno = TransFno + 1
                ele.CheckOk = False
                If eleNum < 1 Then
                    ErrorFlagParse = True
                    Exit Sub
                End If
                ' The element's name and value stay as written, as the readers compare them.
                temp = changePlotS(q(1))
                ' The swapped text is split as "up/down"; without "/" DownString stays empty.
                W = Split(temp, "/")
                TransF(TransFno).UpString = W(0)
                TransF(TransFno).DownString = ""
                If W.Length = 2 Then TransF(TransFno).DownString = W(1)

            Case "H(S)"
                simulate.Hs = True
                ele.CheckOk = False
                ele.Name = "H(S)"
                HsNo = HsNo + 1
                ' HsVariable columns hold the name (0), time-domain text (1), coefficient text
                ' (2), the domain letter S or T (3) and, for INTIDIFFEQ, its two equation groups
                ' (4 and 5).
                HsVariable(HsNo, 3) = "S"
                Debug.Print("ggggg(0)== " & q(0))
                Debug.Print("ggggg(1)== " & q(1))
                Debug.Print("ggggg(2)== " & q(2))
                ' Two forms are read here. "name expr" stores the polynomial text of q(2), whose
                ' "|"-joined parts are summed. "name=combination" builds the entry from earlier
                ' H(S) rows through LaplaceControlCombineNew.
                tempV = Split(q(1), "=")
                If tempV.Length <> 2 Then
                    Debug.Print("nnnnnnnnnnxxxxxhhhhgggg(2)==== " & q(2))
                    HsVariable(HsNo, 0) = q(1)
                    HsVariable(HsNo, 2) = q(2)

                    Hs = NDPolynomialMFromString(q(2))
                    Hs.Print("ggggggggggggggHss====   ")
                    ' Column 2 is overwritten with the summed polynomial's coefficient text,
                    ' replacing the raw q(2) stored just above.
                    HsVariable(HsNo, 2) = Hs.Coefficients2String
                    Ht = New InverseLaplace(Hs)
                    HsVariable(HsNo, 1) = Ht.TimeDomainString
                Else
                    HsVariable(HsNo, 0) = tempV(0)
                    HsVariable(HsNo, 2) = LaplaceControlCombineNew(tempV(1))
                    Hs = New NDPolynomial(HsVariable(HsNo, 2))
                    Ht = New InverseLaplace(Hs)
                    HsVariable(HsNo, 1) = Ht.TimeDomainString
                End If

            Case "H(T)"
                ele.Name = "H(T)"
                HsNo = HsNo + 1
                HsVariable(HsNo, 3) = "T"
                simulate.Hs = True
                ele.CheckOk = False
                Debug.Print("kkaksdkf   g(1)=== " & q(1))
                tempV = Split(q(1), "=")
                If tempV.Length = 1 Then
                    HsVariable(HsNo, 0) = q(1)
                Else
                    HsVariable(HsNo, 0) = tempV(0)
                    HsVariable(HsNo, 1) = tempV(1)
                    ' The time expression is turned into an s-domain polynomial, whose coefficient
                    ' text is then reshaped below.
                    TimeDef = LaplaceSourceM(tempV(1))
                    Td = TimeDef.Coefficients2String
                    ' Coefficient text "x*y" is rewritten as "(x)*y", the form NDPolynomial
                    ' reads. With more than one "*", only the first part is kept.
                    tempS = Split(Td, "*")
                    Td = tempS(0)
                    If tempS.Length = 2 Then Td = "(" & Td.Trim & ")*" & tempS(1)
                    HsVariable(HsNo, 2) = Td
                End If
                ' A third group q(2) sets columns 1 and 2, replacing any values set from the "="
                ' form above.
                If eleNum < 2 Then Exit Sub
                HsVariable(HsNo, 1) = q(2)
                Hd = LaplaceSourceM(q(2)).Coefficients2String
                tempS = Split(Hd, "*")
                Td = tempS(0)
                If tempS.Length = 2 Then Td = "(" & Td.Trim & ")*" & tempS(1)
                HsVariable(HsNo, 2) = Td


            Case "PRINT"
                ele.Name = "PRINT"
                PrintNo = PrintNo + 1
                ele.CheckOk = False
                PrintVariable(PrintNo, 0) = q(1)
                PrintVariable(PrintNo, 1) = q(2)

            Case "BODE"
                ele.Name = "BODE"
                BodeNo = BodeNo + 1
                Bode(BodeNo).Type = "PLOTBODE"
                ele.CheckOk = False
                Bode(BodeNo).VIString = changePlotS(q(1))
                Bode(BodeNo).LabelCaption = q(1)
                ' UpString and DownString are uppercased. Unlike the H case, DownString is not
                ' cleared when there is no "/" part.
                tempPR = Split(changePlotS(q(1)), "/")
                Bode(BodeNo).UpString = tempPR(0).ToUpper
                If tempPR.Length = 2 Then Bode(BodeNo).DownString = tempPR(1).ToUpper
                Bode(BodeNo).Parameter = changePlotS(q(2))

            Case "PLOTPERIODWAVES"
                ele.Name = "PLOTPERIODWAVE"
                xyTNo = xyTNo + 1
                xyT(xyTNo).VariableName = "PLOTPERIODWAVE"
                xyT(xyTNo).Type = "PLOTXY"
                ele.CheckOk = False
                simulate.PeriodWave = True
                Debug.Print(" asdf  kkkk plotperiodwave== " & q(2))
                ' This replaces the fixed name set a few lines above with the name given in q(1).
                xyT(xyTNo).VariableName = q(1)
                xyT(xyTNo).Parameter = changePlotS(q(2))
                Debug.Print("-asd -- " & xyT(xyTNo).Parameter)

            Case "PLOTNYQUIST", "PLOTRLOCUS"
                ele.Name = "PLOT"
                xyTNo = xyTNo + 1
                xyT(xyTNo).Type = q(0).ToUpper
                ele.CheckOk = False
                ' Nyquist and root-locus text is kept as written, unlike PLOT, which swaps separators.
                xyT(xyTNo).VIString = q(1)
                xyT(xyTNo).LabelCaption = q(1)
                xyT(xyTNo).VariableName = q(1)
                xyT(xyTNo).Parameter = q(2)

            Case "PLOT"
                ele.Name = "PLOT"
                xyTNo = xyTNo + 1
                xyT(xyTNo).Type = "PLOTXY"
                ele.CheckOk = False
                xyT(xyTNo).VIString = changePlotS(q(1))
                xyT(xyTNo).LabelCaption = q(1)
                xyT(xyTNo).VariableName = xyT(xyTNo).VIString
                ' Only a variable is given, so the row keeps whatever Parameter it already had.
                If eleNum < 2 Then Exit Sub      ' Only have V/I
                xyT(xyTNo).Parameter = changePlotS(q(2))

            ' These keywords return at once, leaving CheckOk True and nothing else recorded.
            Case "PLOTTSERIES"
                Exit Sub

            Case "MULTIWAVES"
                ele.Name = "MultiWaves"
                MultiWavesNo = MultiWavesNo + 1
                ele.CheckOk = False
                MultiWaves(MultiWavesNo) = changePlotS(q(1)) ' Must be a full wave set , then only a variable name can used

            Case "SWEEPF"
                Exit Sub

            Case "SWEEPW"
                Exit Sub

            ' q(2) and q(3) are passed to LaplaceIDEquation and also kept in columns 4 and 5. The
            ' result goes through the same "*" reshaping as H(T), then through the inverse
            ' transform for column 1.
            Case "INTIDIFFEQ"
                ele.Name = "INTIDIFFEQ"
                HsNo = HsNo + 1
                HsVariable(HsNo, 3) = "S"
                simulate.Hs = True
                ele.CheckOk = False
                HsVariable(HsNo, 0) = q(1)
                HsVariable(HsNo, 4) = q(2)
                HsVariable(HsNo, 5) = q(3)
                TimeDef = LaplaceIDEquation(HsVariable(HsNo, 4), q(3))
                Td = TimeDef.Coefficients2String
                tempS = Split(Td, "*")
                Td = tempS(0)
                If tempS.Length = 2 Then Td = "(" & Td.Trim & ")*" & tempS(1)
                HsVariable(HsNo, 2) = Td
                Ht = New InverseLaplace(TimeDef)
                HsVariable(HsNo, 1) = Ht.TimeDomainString

            Case "COMBINES"
                Exit Sub

            Case "ADDNODE"
                ele.Name = "ADDNODE"
                ele.CheckOk = False
                AddNodeString = changePlotS(q(1))

            ' ele.CheckOk is still True here, so callers must test ErrorFlagParse to reject the
            ' line.
            Case Else
                ErrorFlagParse = True
                ErrorText = ErrorText & " ? "

        End Select


    End Sub


    ''' <summary>
    ''' Splits the trimmed line at spaces into g(0..gNo). Runs of spaces act as one break, and only
    ''' the space character separates groups. An apostrophe ends the scan, dropping the rest of the
    ''' line even mid-group. "R 1,2  10k ' load" gives g = {"R","1,2","10k"} and gNo = 2.
    ''' </summary>
    Private Sub SeperateGroup(ByVal s As String, ByRef g As String(), ByRef gNo As Integer)
        Dim inGroup, inComment As Boolean
        Dim k As Integer
        Dim temp As String
        inGroup = False
        gNo = -1
        inComment = False
        s = s.Trim
        For k = 1 To s.Length
            temp = Mid(s, k, 1)
            Select Case temp
                Case "'"        ' discard the string after this point
                    Exit Sub

                Case " "
                    inGroup = False
                Case Else
                    If Not inGroup Then
                        gNo += 1
                        g(gNo) = temp
                        inGroup = True
                    Else
                        g(gNo) += temp
                    End If
            End Select
        Next


    End Sub


    ''' <summary>
    ''' Swaps every "," with "|" and every "|" with ","; "1,2|3" becomes "1|2,3". Applying it twice
    ''' restores the trimmed text.
    ''' </summary>
    Public Function changePlotS(ByVal s As String) As String       ' change the "," and "|" , so we can change the token
        Dim k As Integer
        Dim temp As String
        changePlotS = ""
        s = s.Trim
        For k = 1 To s.Length
            temp = Mid(s, k, 1)
            Select Case temp
                Case ","
                    temp = "|"
                Case "|"
                    temp = ","
                Case Else

            End Select
            changePlotS += temp
        Next

    End Function

    ''' <summary>
    ''' Only type 741 sets gain and resistances; any other type leaves those fields as they were.
    ''' </summary>
    Public Sub OpAmp(ByRef Ele As elementInformation)
        Dim oamp As String
        oamp = Ele.OpAmpType
        Select Case oamp
            Case "741"
                Ele.OpenLoopGain = 200000
                Ele.InputR = 2000000
                Ele.OutputR = 50
        End Select
    End Sub


    ''' <summary>
    ''' Reads "[amp]wave(omega t + phase)" one character at a time. At "(", the last three
    ''' characters collected are taken as the wave name, and anything before them as the amplitude.
    ''' At "t", the collected text becomes omega. At ")", it becomes the phase. Pure numeric text
    ''' sets only Value. "2sin(5t+30)" gives Value 2, wave "sin", Omega 5, Phase 30.
    ''' </summary>
    Public Sub comDecodeSin(ByVal s As String, ByRef ele As elementInformation)      ' inport a string such as 2V(2t+3), then set s=2(5t+3) and a=2
        Debug.Print("DecodeSin==== " & s)
        Dim k As Integer
        Dim temp As String
        Dim tempCount As String
        Dim tempS(), tempOmega() As String
        Dim investigate As String
        Dim ToOmega, ToOmegaValue As String
        investigate = ""
        ToOmegaValue = ""
        s = LCase(s)
        ele.wave = ""
        ele.Value = 0
        ele.Omega = 0
        ele.Phase = 0
        If IsNumeric(s) Then
            ele.Value = Val(s)
            Exit Sub
        End If
        For k = 1 To s.Length
            temp = Mid(s, k, 1)
            Select Case temp
                Case "("
                    tempCount = Trim$(investigate)
                    If Len(tempCount) = 3 Then    'e.g sin2t
                        ele.Value = 1
                        ele.wave = tempCount
                    Else                          'e.g 4sin(2t+1)
                        ele.Value = CDbl(Mid(tempCount, 1, Len(tempCount) - 3))
                        ele.wave = Mid(tempCount, Len(tempCount) - 2, Len(tempCount))
                    End If
                    investigate = ""
                ' Omega text "w" turns on a radian sweep and "2pi*f" a frequency sweep. "2pi*50"
                ' gives 50 × 2π. Any other text goes through String2Value1, and text that does not
                ' read as a number sets the global ErrorFlag.
                Case "t"
                    If Trim$(investigate).Length = 0 Then   ' t term, no omega
                        ele.Omega = 1
                    Else
                        tempOmega = Split(investigate, "*")
                        ToOmega = tempOmega(0).ToUpper.Trim
                        Select Case ToOmega
                            Case "W"
                                ele.Omega = EmptyOmega
                                simulate.SweepW = True
                            Case "2PI"
                                If tempOmega(1).ToUpper.Trim = "F" Then
                                    ele.Omega = EmptyOmega
                                    simulate.SweepF = True
                                Else
                                    ToOmegaValue = Str(String2Value1(tempOmega(1)))
                                    If IsNumeric(ToOmegaValue) Then
                                        ele.Omega = Val(ToOmegaValue) * Math.PI * 2
                                    Else
                                        Debug.Print(" The format of " & Chr(39) & Chr(39) & investigate & Chr(39) & Chr(39) & " is wrong ! ")
                                        ErrorFlag = True
                                    End If
                                End If
                            Case Else
                                ToOmegaValue = Str(String2Value1(tempOmega(0)))

                                If IsNumeric(ToOmegaValue) Then
                                    ele.Omega = Val(ToOmegaValue)
                                Else
                                    Debug.Print(" The format of " & Chr(39) & Chr(39) & " " & investigate & " " & Chr(39) & Chr(39) & " is wrong ! ")
                                    ErrorFlag = True
                                End If
                        End Select
                    End If
                    investigate = ""
                ' A "+" only separates omega from phase; a minus sign is kept in the collected
                ' text, so "-30)" yields Phase -30.
                Case "+"
                    investigate = ""

                Case ")"
                    ele.Phase = Val(investigate)
                    investigate = ""
                Case Else
                    investigate += Mid(s, k, 1)
            End Select
        Next

    End Sub


    ''' <summary>
    ''' Reads a number with an optional "a/b" division and a one-letter scale suffix, where case
    ''' matters ("M" is 1e6, "m" is 1e-3). "10k" gives 10 × 1000 = 10000. "1/2" gives 0.5. "3/2k"
    ''' divides to 1.5 at the suffix, then scales to 1500. Empty text gives 0.
    ''' </summary>
    Public Function String2Value1(ByVal s As String) As Double
        Dim k As Integer
        Dim temp As String
        Dim divid As Boolean      ' true, a/b type; false, ab type
        Dim Value As Double
        Dim TextB As String
        divid = False
        Value = EmptyD
        TextB = ""
        String2Value1 = 0
        If s.Length = 0 Then Exit Function
        Dim temp2 As String
        temp2 = ""
        For k = 1 To s.Length
            temp = Mid(s, k, 1)
            Select Case temp
                Case "/"
                    Value = Val(temp2)
                    temp2 = ""
                    divid = True
                Case "P", "T", "G", "M", "K", "k", "m", "u", "n", "p", "f"
                    If divid Then
                        Value = Value / Val(temp2)
                    Else
                        Value = Val(temp2)
                    End If
                    TextB = temp
                Case Else
                    temp2 += temp
                    If k = s.Length Then
                        ' Value still equal to the EmptyD marker means no "/" was seen, so the
                        ' collected digits are the whole number; otherwise they are the divisor.
                        If Value = EmptyD Then
                            Value = Val(temp2)
                        Else
                            Value = Value / Val(temp2)
                        End If
                    End If
            End Select
        Next
        If TextB <> "" Then
            Select Case TextB
                Case "P"
                    Value = Value * 1000000000000000
                Case "T"
                    Value = Value * 1000000000000
                Case "G"
                    Value = Value * 1000000000
                Case "M"
                    Value = Value * 1000000
                Case "K", "k"
                    Value = Value * 1000
                Case "m"
                    Value = Value * 0.001
                Case "u"
                    Value = Value * 0.000001
                Case "n"
                    Value = Value * 0.000000001
                Case "p"
                    Value = Value * 0.000000000001
                Case "f"
                    Value = Value * 0.000000000000001
            End Select
        End If
        Return Value
    End Function


    ''' <summary>
    ''' Expects "amp|phase" (after changePlotS); a missing phase gives 0. Omega is always set to 1
    ''' for these phasor values.
    ''' </summary>
    Public Sub comDecodeAmpPhase(ByVal s As String, ByRef ele As elementInformation)
        Dim q() As String = Split(s, "|")
        ele.Value = Val(q(0))
        ele.Phase = 0
        If q.Length = 2 Then ele.Phase = Val(q(1))
        ele.Omega = 1
    End Sub

    Private Function com2Complex(ByVal r As Double, ByVal i As Double) As Complex32
        Dim com As New Complex32(r, i)
        Return com
    End Function

    ''' <summary>
    ''' Formats a complex value as "magnitude∠angle∘". The angle is converted back with deg2pi (the
    ''' inverse of the Z and M cases), wrapped into -180..180 and rounded to two decimals.
    ''' </summary>
    Private Function Rec2Polar(ByVal a As Complex32) As String
        Dim b As String
        b = V2StrAdj7(a.Magnitude)
        Dim c As Double
        c = a.Phase / deg2pi
        If c > 180 Then c -= 360
        If c < -180 Then c += 360
        c = Math.Round(c, 2)
        Rec2Polar = b & "∠" & c & "∘"
    End Function

    ''' <summary>
    ''' Parses "G1 op G2", where op is *, +, @ or /, or a "-" outside parentheses. The text before
    ''' the last operator becomes W and the text after it becomes W1. Names are resolved to earlier
    ''' H(S) coefficient text through LaplaceFindHs.
    ''' </summary>
    Public Function LaplaceControlCombineNew(ByVal s As String) As String
        Debug.Print("VVVV ControlCombine=== " & s)
        Dim g1, g2 As String
        Dim W, W1 As String
        Dim k As Integer
        Dim temp As String
        Dim kk As Integer
        Dim comb As String

        Dim G1S, G2S As NDPolynomial
        Dim NewG As NDPolynomial
        W = ""
        W1 = ""
        g1 = ""
        temp = ""
        kk = 0
        comb = ""


        For k = 1 To s.Length
            temp = Mid(s, k, 1)
            Select Case temp
                Case "-"
                    If kk = 0 Then
                        comb = temp
                        W = g1
                        g1 = ""
                    Else
                        g1 += temp
                    End If
                Case "*", "+", "@", "/"
                    comb = temp
                    W = g1
                    g1 = ""
                Case "("
                    kk += 1
                    g1 += temp
                Case ")"
                    kk -= 1
                    g1 += temp
                Case Else
                    g1 += temp
            End Select
        Next
        If g1 <> "" Then W1 = g1
        NewG = New NDPolynomial(1)
        ' When neither operand names a known H(S) entry, the text is returned unchanged; one known
        ' name is enough to build both polynomials.
        If W = LaplaceFindHs(W) And W1 = LaplaceFindHs(W1) Then Return s
        G1S = New NDPolynomial(LaplaceFindHs(W))
        G2S = New NDPolynomial(LaplaceFindHs(W1))
        Select Case comb
            Case "M", "MINUS", "-"
                NewG = G1S - G2S
                NewG.Simple()
            Case "D", "DIVIDE", "/"
                NewG = G1S / G2S
                NewG.Simple()
            Case "S", "SERIAL", "*"
                NewG = G1S * G2S
            Case "P", "PARALLEL", "+"
                NewG = G1S + G2S
                NewG.Simple()
            ' The feedback loop forms G1/(1 + G1·G2) as numerator N1·D2 over denominator D1·D2 +
            ' N1·N2. For example, G1 = 1/(s+1) with G2 = 1 gives 1/(s+2).
            Case "B", "FEEDBACK", "@"
                G1S.C2One()
                G2S.C2One()
                NewG.N = G1S.N * G2S.D
                NewG.D = G1S.D * G2S.D + G1S.N * G2S.N
                NewG.C = 1
        End Select
        NewG.Print("Combine=== ")
        Return NewG.Coefficients2String
    End Function

    ''' <summary>
    ''' Searches HsVariable rows 0 to HsNo for a name, ignoring case, and returns the first match's
    ''' coefficient text from column 2; unknown text comes back as given, which
    ''' LaplaceControlCombineNew uses to detect a miss.
    ''' </summary>
    Public Function LaplaceFindHs(ByVal s As String) As String
        Dim k As Integer
        Dim HsVL As Integer
        HsVL = HsNo
        For k = 0 To HsVL
            If HsVariable(k, 0).ToUpper = s.ToUpper Then Return HsVariable(k, 2)
        Next
        Return s
    End Function
End Module
