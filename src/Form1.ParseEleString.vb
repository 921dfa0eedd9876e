' Turns one space-separated netlist or command line into an element record and into shared
' simulation state. aParseEleString walks the line one character at a time, cuts it into tokens,
' and acts on each token by its position (0 to 8) and by the element or command name found earlier
' in the same line. A command keyword in the first position bumps a shared counter and marks the
' record as not a circuit element; that command's later tokens are written into the array slot the
' counter now selects. For a circuit element, positions 0 and 1 are node labels, position 2 is the
' type name, which also raises flags on simulate, and later positions carry values and extra
' parameters. Errors are reported through ErrorFlagParse and ErrorText, not by exceptions.
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Fills ele and several form-level tables from line s. The caller reads ele.CheckOk
    ''' afterwards: it stays True only for a line that reached at least a second token and was not
    ''' taken as a command keyword or rejected by ParseEqual.
    ''' </summary>
    Private Sub aParseEleString(ByVal s As String, ByRef ele As SuDeclare.elementInformation)
        Dim token As String
        ' True while characters of a token are being collected. A space ends the token only when
        ' this flag is set, so runs of spaces never produce empty tokens.
        Dim inToken As Boolean
        ' Zero-based position of the current token. It is -1 until the first non-space character
        ' is seen and is raised once at the start of each token, so the first token is handled as
        ' position 0.
        Dim atMark As Integer
        token = ""
        inToken = False
        atMark = -1
        ele.CheckOk = True
        ele.Name = ""

        ' The raw line is kept so that the error message built after ErrorNameCheck can quote the
        ' whole command.
        ErrorText = s
        Debug.Print("*********************  parse : " + Trim(s) + "  length=" + CStr(Len(s)))
        ' A trailing space makes the loop see one more separator, so the last token is handled
        ' like every other token instead of being left in the buffer.
        s = s + " "
        For pos = 1 To s.Length
            ' A quote starts a trailing comment and ends parsing at once. A token that the quote
            ' follows directly, with no space between them, is never handled.
            If Mid(s, pos, 1) = "'" Then
                ' atMark -1 means no token has been read yet, and 0 means only the first token has
                ' started, so an empty, comment-only or one-token line is marked as not an
                ' element.
                If atMark = 0 Or atMark = -1 Then ele.CheckOk = False
                Exit Sub
            End If
            If Mid(s, pos, 1) = " " Then
                If inToken Then
                    ' Every finished token is checked before it is used. One token accepted by
                    ' ParseEqual rejects the whole line as an element and stops parsing.
                    If ParseEqual(token) Then
                        ele.CheckOk = False
                        Exit Sub
                    End If
                    ' From here on, atMark decides what the finished token means. Within each
                    ' position, the name set by earlier tokens of the same line picks the field to
                    ' fill.
                    Select Case atMark
                        Case 0
                            ' Each keyword sets a fixed ele.Name and clears CheckOk, and most bump
                            ' a shared counter. Exit Select keeps the keyword from also being read
                            ' as a node label. The counters are never reset here, so two PLOT
                            ' lines fill xyT(1) and then xyT(2).
                            If token.Trim.ToUpper = "ADDNODE" Then ele.Name = "ADDNODE" : ele.CheckOk = False : Exit Select
                            If token.Trim.ToUpper = "MULTIWAVES" Then ele.Name = "MultiWaves" : MultiWavesNo += 1 : ele.CheckOk = False : Exit Select
                            If token.Trim.ToUpper = "H" Or token.Trim.ToUpper = "PRINTH" Then ele.Name = "H" : TransFno += 1 : ele.CheckOk = False : Exit Select
                            If token.Trim.ToUpper = "PRINT" Then ele.Name = "PRINT" : PrintNo += 1 : ele.CheckOk = False : Exit Select
                            ' HsVariable rows are indexed by HsNo. As used below, column 0 holds
                            ' the name, 1 the time-domain string, 2 the s-domain coefficient
                            ' string, 3 the domain letter "S" or "T", and 4 and 5 the two inputs
                            ' of INTIDIFFEQ.
                            If token.Trim.ToUpper = "INTIDIFFEQ" Then ele.Name = "INTIDIFFEQ" : HsNo += 1 : HsVariable(HsNo, 3) = "S" : simulate.Hs = True : ele.CheckOk = False : Exit Select
                            If token.Trim.ToUpper = "COMBINES" Then ele.Name = "COMBINES" : HsNo += 1 : HsVariable(HsNo, 3) = "S" : ele.CheckOk = False : Exit Select
                            If token.Trim.ToUpper = "H(S)" Then ele.Name = "H(S)" : HsNo += 1 : HsVariable(HsNo, 3) = "S" : simulate.Hs = True : ele.CheckOk = False : Exit Select
                            If token.Trim.ToUpper = "H(T)" Then ele.Name = "H(T)" : HsNo += 1 : HsVariable(HsNo, 3) = "T" : simulate.Hs = True : ele.CheckOk = False : Exit Select
                            If token.Trim.ToUpper = "BODE" Then ele.Name = "BODE" : BodeNo += 1 : Bode(BodeNo).Type = "PLOTBODE" : ele.CheckOk = False : Exit Select
                            If token.Trim.ToUpper = "PLOTRLOCUS" Then ele.Name = "PLOT" : xyTNo += 1 : xyT(xyTNo).Type = "PLOTRLOCUS" : ele.CheckOk = False : Exit Select
                            If token.Trim.ToUpper = "PLOTPERIODWAVE" Then ele.Name = "PLOTPERIODWAVE" : xyTNo += 1 : xyT(xyTNo).VariableName = "PLOTPERIODWAVE" : xyT(xyTNo).Type = "PLOTXY" : ele.CheckOk = False : simulate.PeriodWave = True : Exit Select
                            If token.Trim.ToUpper = "PLOTNYQUIST" Then ele.Name = "PLOT" : xyTNo += 1 : xyT(xyTNo).Type = "PLOTNYQUIST" : ele.CheckOk = False : Exit Select
                            If token.Trim.ToUpper = "PLOT" Then ele.Name = "PLOT" : xyTNo += 1 : xyT(xyTNo).Type = "PLOTXY" : ele.CheckOk = False : Exit Select
                            If token.Trim.ToUpper = "PLOTTSERIES" Then ele.Name = "PLOT" : xyTNo += 1 : xyT(xyTNo).Type = "PLOTXY" : ele.CheckOk = False : Exit Select
                            If token.Trim.ToUpper = "SWEEPF" Then ele.Name = "SWEEPF" : ele.CheckOk = False : simulate.SweepF = True : Exit Select
                            If token.Trim.ToUpper = "SWEEPW" Then ele.Name = "SWEEPW" : ele.CheckOk = False : simulate.SweepW = True : Exit Select
                            ' For an ordinary element the first token is the first node label. Val
                            ' reads only the leading numeric part, so "12" gives 12 and "n1" gives
                            ' 0.
                            ele.L1 = Val(token)
                        Case 1

                            ' A SWEEPF or SWEEPW token in the second position is kept word for
                            ' word in SweepString.
                            If token.Trim.ToUpper = "SWEEPF" Or token.Trim.ToUpper = "SWEEPW" Then
                                SweepString = token
                                Exit Select
                            End If

                            If ele.Name.ToUpper = "INTIDIFFEQ" Then HsVariable(HsNo, 0) = token : Exit Select
                            If ele.Name.ToUpper = "COMBINES" Then HsVariable(HsNo, 0) = token : Exit Select

                            ' H(S) takes either "name=expression" in one token, which is combined,
                            ' stored and inverted at once, or only a name here with the expression
                            ' in the next token.
                            If ele.Name.ToUpper = "H(S)" Then
                                Dim ss As String()
                                ss = Split(token, "=")
                                If ss.Length = 2 Then
                                    HsVariable(HsNo, 0) = ss(0)
                                    HsVariable(HsNo, 2) = LaplaceControlCombineNew(ss(1))
                                    Dim tempH As New NDPolynomial(HsVariable(HsNo, 2))
                                    Dim tempIF As New InverseLaplace(tempH)
                                    ' The s-domain coefficient string stored just above is turned
                                    ' back into a time-domain string through NDPolynomial and
                                    ' InverseLaplace, so both forms are stored for the same row.
                                    HsVariable(HsNo, 1) = tempIF.TimeDomainString
                                    Debug.Print("COMBINEs=== " + token + " :  " + HsVariable(HsNo, 2))
                                Else
                                    HsVariable(HsNo, 0) = token
                                End If
                                Exit Select
                            End If

                            ' H(T) also accepts "name=expression". The time expression is kept in
                            ' column 1, and its Laplace form from SuLaplace.LaplaceSourceM goes to
                            ' column 2.
                            If ele.Name.ToUpper = "H(T)" Then
                                Dim ss As String()
                                Dim hsTemp As String
                                Dim tempss() As String
                                ss = Split(token, "=")
                                If ss.Length = 2 Then
                                    HsVariable(HsNo, 0) = ss(0)
                                    HsVariable(HsNo, 1) = ss(1)
                                    hsTemp = SuLaplace.LaplaceSourceM(ss(1)).Coefficients2String
                                    tempss = Split(hsTemp, "*")
                                    hsTemp = tempss(0)
                                    ' The coefficient string is split on "*". For "A*B" the stored
                                    ' text becomes "(A)B". With more than one "*", only the text
                                    ' before the first one is kept.
                                    If tempss.Length = 2 Then hsTemp = "(" + hsTemp.Trim + ")" + tempss(1)
                                    HsVariable(HsNo, 2) = hsTemp
                                Else
                                    HsVariable(HsNo, 0) = token
                                End If
                                Exit Select
                            End If

                            If ele.Name.ToUpper = "ADDNODE" Then AddNodeString = token : Exit Select
                            If ele.Name = "PLOTPERIODWAVE" Then xyT(xyTNo).VariableName = token : Exit Select
                            ' For the PLOT kinds one token supplies the source string, the caption
                            ' and the variable name, all pointing at the xyT slot chosen by xyTNo.
                            If ele.Name = "PLOT" Then xyT(xyTNo).VIString = token : xyT(xyTNo).LabelCaption = token : xyT(xyTNo).VariableName = token : Exit Select
                            If ele.Name = "BODE" Then
                                Bode(BodeNo).VIString = token
                                Bode(BodeNo).LabelCaption = token
                                Dim ss() As String
                                ' "v(2)/v(1)" gives UpString "v(2)" and DownString "v(1)". A token
                                ' without "/" sets only UpString.
                                ss = Split(token, "/")
                                Bode(BodeNo).UpString = ss(0)
                                If ss.Length = 2 Then Bode(BodeNo).DownString = ss(1)
                                Exit Select
                            End If
                            If ele.Name.ToUpper = "PRINT" Then PrintVariable(PrintNo, 0) = token : Exit Select
                            If ele.Name = "H" Then
                                Dim ss() As String
                                ss = Split(token, "/")
                                TransF(TransFno).UpString = ss(0)
                                ' DownString is cleared first, so a token without "/" leaves no
                                ' denominator from an earlier line; a later third token can still
                                ' set it.
                                TransF(TransFno).DownString = ""
                                If ss.Length = 2 Then TransF(TransFno).DownString = ss(1)
                                Exit Select
                            End If
                            If ele.Name = "MultiWaves" Then MultiWaves(MultiWavesNo) = token : Exit Select
                            ' For an element the second token is the second node label. The sign
                            ' is split off, so "-3" gives L2 = 3 and sets L2Negative. The flag is
                            ' only ever set here, never cleared.
                            ele.L2 = Val(token)
                            If ele.L2 < 0 Then ele.L2 = 0 - ele.L2 : ele.L2Negative = True
                        Case 2
                            If ele.Name.ToUpper = "INTIDIFFEQ" Then HsVariable(HsNo, 4) = token : Exit Select

                            If ele.Name.ToUpper = "COMBINES" Then
                                ' COMBINES takes its expression as a separate third token, using
                                ' LaplaceControlCombine, whereas the one-token H(S) form uses
                                ' LaplaceControlCombineNew.
                                HsVariable(HsNo, 2) = LaplaceControlCombine(token)
                                Dim tempH As New NDPolynomial(HsVariable(HsNo, 2))
                                Dim tempIF As New InverseLaplace(tempH)
                                HsVariable(HsNo, 1) = tempIF.TimeDomainString
                                Debug.Print("COMBINEs=== " + token + " :  " + HsVariable(HsNo, 2))
                                Exit Select
                            End If

                            ' The H(S) expression from its own token is parsed into an
                            ' NDPolynomial, stored as a coefficient string, and inverted into a
                            ' time-domain string.
                            If ele.Name.ToUpper = "H(S)" Then
                                Dim temp2 As NDPolynomial
                                Debug.Print("tempsssss==== " + token)
                                temp2 = NDPolynomialMFromString(token)
                                temp2.Print("@@@@@@@@@@@@@@@@==========      Hs=====    HsNo== " + CStr(HsNo))
                                HsVariable(HsNo, 2) = temp2.Coefficients2String
                                Dim temp3 As New InverseLaplace(temp2)
                                HsVariable(HsNo, 1) = temp3.TimeDomainString
                                Exit Select
                            End If

                            If ele.Name.ToUpper = "H(T)" Then
                                Dim hsTemp As String
                                Dim tempss As String()
                                ' The H(T) time expression from its own token is stored as given.
                                ' Its Laplace form comes from MNDPolynomial.LaplaceSourceMU and
                                ' gets the same "*" rewrite as above.
                                HsVariable(HsNo, 1) = token
                                Debug.Print(" temps=== " + token)
                                Dim tempH As New MNDPolynomial
                                tempH.LaplaceSourceMU(token)
                                hsTemp = tempH.Coefficients2String
                                tempss = Split(hsTemp, "*")
                                hsTemp = tempss(0)
                                If tempss.Length = 2 Then hsTemp = "(" + hsTemp.Trim + ")" + tempss(1)
                                HsVariable(HsNo, 2) = hsTemp
                                Exit Select
                            End If

                            If ele.Name = "PLOTPERIODWAVE" Then xyT(xyTNo).Parameter = token : Exit Select
                            If ele.Name = "PLOT" Then xyT(xyTNo).Parameter = token : Exit Select
                            If ele.Name = "PLOTTSERIES" Then xyT(xyTNo).Parameter = token : Exit Select
                            If ele.Name = "BODE" Then Bode(BodeNo).Parameter = token : Exit Select
                            ' For H, a third token replaces any denominator taken from a "/" in
                            ' the second token.
                            If ele.Name = "H" Then TransF(TransFno).DownString = token : Exit Select
                            If ele.Name.ToUpper = "PRINT" Then PrintVariable(PrintNo, 1) = token : Exit Select
                            ' Any other third token is the element type, kept with its spelling as
                            ' written. The flag choice below ignores case, but the later positions
                            ' match the exact spellings they list.
                            ele.Name = token
                            ' THEVENIN and NORTON, in any case, both become "Thevenin" with
                            ' TheveninMark set, so later positions treat them the same way.
                            If ele.Name.ToUpper = "THEVENIN" Or ele.Name.ToUpper = "NORTON" Then ele.Name = "Thevenin" : ele.TheveninMark = True
                            ' Each flag tells simulate which kinds of analysis the netlist needs.
                            ' A flag is only ever set here, so one element of a kind is enough.
                            Select Case ele.Name.ToUpper
                                Case "PV", "PI", "Z" : simulate.phasor = True
                                Case "ACI", "ACV" : simulate.ac = True
                                Case "ACIM", "ACVM" : simulate.ACm = True
                                Case "DCI", "DCV" : simulate.dc = True
                                Case "SI", "SV" : simulate.s = True
                                Case "THEVENIN", "NORTON" : simulate.Thevenin = True
                                Case "SOPEN", "SCLOSE", "SPDT" : simulate.Switch = True
                                Case "C", "L" : simulate.CL = True
                                Case "T" : simulate.Transformer = True
                                Case "B", "BLOCK" : simulate.Block = True
                            End Select
                            ' CCVSL is stored as a Ccvs with M2RLC "L". Because this comes after
                            ' the flag choice, no simulate flag is raised for it.
                            If ele.Name.ToUpper = "CCVSL" Then ele.Name = "Ccvs" : ele.M2RLC = "L"

                            ' An unknown type name sets ErrorFlagParse and rebuilds ErrorText
                            ' around the quoted line, then stops at once, so later tokens are not
                            ' parsed.
                            If ErrorNameCheck(ele.Name) Then
                                ErrorFlagParse = True
                                ErrorText = " The command " + vbCrLf + """" + ErrorText + """" + vbCrLf + " is wrong!"
                                Exit Sub
                            End If
                        Case 3
                            ' INTIDIFFEQ's fourth token completes its inputs. Columns 4 and 5 are
                            ' passed to LaplaceIDEquation, and the result is stored as
                            ' coefficients with the "*" rewrite and also inverted.
                            If ele.Name.ToUpper = "INTIDIFFEQ" Then
                                HsVariable(HsNo, 5) = token
                                Dim tempH As NDPolynomial
                                Dim hsTemp As String
                                Dim tempss As String()
                                tempH = LaplaceIDEquation(HsVariable(HsNo, 4), token)
                                hsTemp = tempH.Coefficients2String
                                tempss = Split(hsTemp, "*")
                                hsTemp = tempss(0)
                                If tempss.Length = 2 Then hsTemp = "(" + hsTemp.Trim + ")" + tempss(1)
                                HsVariable(HsNo, 2) = hsTemp
                                tempH.Print("Hssss === ")
                                Dim temp3 As New InverseLaplace(tempH)
                                HsVariable(HsNo, 1) = temp3.TimeDomainString
                                Exit Select
                            End If
                            ' The fourth token is usually the element value. These case labels are
                            ' matched case-sensitively against the stored name.
                            Select Case ele.Name
                                Case "SPDT" : ele.L3 = Val(token) : ele.SymbolSwitch = False
                                ' A switch takes its action time. simulate.TimeMark keeps the
                                ' smallest time seen, so switches at 2 and 1 leave it at 1 if it
                                ' began above both.
                                Case "SClose", "SOpen" : ele.TimeMark = String2Value(token) : ele.ValueText = token : simulate.Switch = True : If ele.TimeMark < simulate.TimeMark Then simulate.TimeMark = ele.TimeMark
                                Case "OpAmp", "npn", "pnp" : ele.L3 = Val(token) : ele.SymbolSwitch = False
                                Case "Zflag", "Yflag", "Hflag", "Gflag", "Tflag", "Iflag" : ele.L3 = Val(token)
                                ' The sine description is stored raw in acSin and decoded into the
                                ' element by comDecodeSin.
                                Case "acV", "acI" : Debug.Print("acV===== " + token) : ele.acSin = token : comDecodeSin(token, ele) : Debug.Print("***acV, acI*** value= " & ele.Value & "  Phase= " & ele.Phase & "   w= " & ele.Omega & "   acSin== " & ele.acSin)
                                Case "acVm", "acIm" : ele.acSin = token
                                Case "T" : ele.TransformerText = token
                                ' A token with exactly one "|" is read as amplitude|phase and
                                ' converted to rectangular form. At phase 0 the real part equals
                                ' Value and the imaginary part is 0. Without "|", the token is
                                ' parsed as a rectangular complex number and Value is its real
                                ' part.
                                Case "Z", "M" : Dim ss() As String : ss = Split(token, "|") : If ss.Length = 2 Then comDecodeAmpPhase(token, ele) : ele.ValueComplex32 = com2Complex(ele.Value * Math.Cos(ele.Phase * deg2pi), ele.Value * Math.Sin(ele.Phase * deg2pi)) : ele.ValueText = Rec2Polar(ele.ValueComplex32) Else ele.ValueComplex32 = comRIdecode(token) : ele.ValueText = token : ele.Value = ele.ValueComplex32.Real
                                Case "S" : ele.ValueText = token : Debug.Print("SuperPosition   parse s== " + ele.ValueText) : simulate.SuperPosition = True
                                Case "pV", "pI" : comDecodeAmpPhase(token, ele)
                                Case "Thevenin"
                                    Debug.Print("thevenin=====  " + CStr(String2Value(token)) + "  xxxxxxxx " + token)
                                    ' A numeric impedance also sets PowerResistor and Value.
                                    ' Otherwise only the complex TheveninZ is parsed. The raw text
                                    ' is kept in both cases.
                                    If IsNumeric(token) Then
                                        ele.PowerResistor = String2Value(token)
                                        ele.Value = ele.PowerResistor
                                        ele.TheveninZ = comRIdecode(token)
                                    Else
                                        ele.TheveninZ = comRIdecode(token)
                                    End If
                                    ele.TheveninZtype = token
                                    ele.ValueText = token
                                Case "Ccvs", "Cccs", "dcCcvs", "dcCccs"
                                    token = Trim(token)
                                    ele.ValueComplex32 = comRIdecode(token)
                                    ele.Value = String2Value(token)
                                    ele.ValueText = token
                                    Debug.Print("ele.valuetext=?????????????==== " + ele.ValueText)
                                Case "sV", "sI"
                                    ele.ValueS = token
                                    ' A source whose text starts with "P" is only marked periodic.
                                    ' Any other text is turned into a Laplace source.
                                    If Mid(token, 1, 1) = "P" Then
                                        simulate.sPeriod = True
                                    Else
                                        ' Both flags are cleared before LaplaceSourceM and read
                                        ' after it, so what they show comes only from this token.
                                        TimeMarkFlag = False : TimeSignFlag = False
                                        ele.ValueLsBack = LaplaceSourceM(ele.ValueS)
                                        If TimeMarkFlag Then ele.TimeMark = -1000000.0#
                                        If TimeSignFlag Then ele.TimeSign = "-"
                                        ele.ValueLsBack.Print("source= ")
                                        ele.ValueSBack = ele.ValueS
                                        ele.ValueText = token
                                    End If
                                Case "b", "B", "block"
                                    ele.ValueText = token
                                Case Else
                                    ele.Value = String2Value(token)
                                    ele.ValueText = token
                            End Select
                        Case 4
                            ' SPDT takes its switching time here, one position later than SOpen
                            ' and SClose, and lowers simulate.TimeMark in the same way.
                            If ele.Name = "SPDT" Then ele.TimeMark = String2Value(token) : ele.ValueText = token : simulate.Switch = True : If ele.TimeMark < simulate.TimeMark Then simulate.TimeMark = ele.TimeMark
                            ' A SELECTED word in the fifth position marks any element as the
                            ' selected source.
                            If token.ToUpper = "SELECTED" Then Debug.Print(" ************======tempS.ToUppere " + token.ToUpper) : ele.SelectedSourceMark = True : simulate.selected = True
                            If ele.Name = "Thevenin" Then
                                Debug.Print(" =======TheveninS Name " + ele.Name)
                                If IsNumeric(token) Then
                                    ele.PowerResistor = String2Value(token)
                                    ele.Value = ele.PowerResistor
                                    ele.TheveninZ = comRIdecode(token)
                                Else
                                    ele.TheveninZ = comRIdecode(token)
                                    ele.PowerResistor = String2Value(token)
                                    ele.Value = ele.PowerResistor
                                End If
                                ele.ValueText = token
                            End If
                            If ele.Name = "b" Or ele.Name = "block" Then ele.ValueS = token
                            If ele.Name = "sV" Or ele.Name = "sI" Then ele.TimeMark = valString(token)
                            If ele.Name = "pV" Or ele.Name = "pI" Then If token.ToUpper = "RMS" Then simulate.RMS = True
                            ' A capacitor's fifth token is its initial value. CIv is that value
                            ' times the element value, while an inductor stores it as LIi
                            ' unchanged.
                            If ele.Name = "C" Or ele.Name = "CI" Then ele.ValueInI = token : ele.ValueInIpreset = String2Value(ele.ValueInI) : ele.CIv = ele.Value * ele.ValueInIpreset
                            If ele.Name = "L" Or ele.Name = "LI" Then ele.ValueInI = token : ele.ValueInIpreset = String2Value(ele.ValueInI) : ele.LIi = ele.ValueInIpreset
                            If ele.Name = "acV" Or ele.Name = "acI" Then SweepString = token
                            ' For the flag elements, the tokens in positions 4 to 7 go in order to
                            ' zy.x11, x12, x21 and x22 through comRIdecode.
                            If ele.Name = "Gflag" Then comRIdecode(token, zy.x11)
                            If ele.Name = "Tflag" Then comRIdecode(token, zy.x11)
                            If ele.Name = "Iflag" Then comRIdecode(token, zy.x11)
                            If ele.Name = "Hflag" Then comRIdecode(token, zy.x11)
                            If ele.Name = "Zflag" Then comRIdecode(token, zy.x11)
                            If ele.Name = "Yflag" Then comRIdecode(token, zy.x11)
                            ' For T and M, positions 4 to 7 fill CIn1, COut1, CIn2 and COut2.
                            If ele.Name = "T" Then ele.CIn1 = valString(token)
                            If ele.Name = "M" Then ele.CIn1 = valString(token)

                            ' The three node labels become the op-amp's p, n and o labels and
                            ' OpAmp(ele) is called. With a sixth token it is called again after
                            ' MaximumV is set.
                            If ele.Name = "OpAmp" Then
                                ele.OpAmpType = token
                                ele.pLabel = ele.L1
                                ele.nLabel = ele.L2
                                ele.oLabel = ele.L3
                                OpAmp(ele)
                            End If
                            If ele.Name = "pnp" Then ele.pnpVbe = valString(token)
                            If ele.Name = "npn" Then ele.npnVbe = valString(token)
                            ' The first control label of a dependent source is stored in both its
                            ' plain and its dc field, so either form can read it.
                            If ele.Name = "Cccs" Or ele.Name = "dcCccs" Then ele.CccsLabel1 = Val(token) : ele.dcCccsLabel1 = Val(token)
                            If ele.Name = "Vcvs" Or ele.Name = "dcVcvs" Then ele.VcvsLabel1 = Val(token) : ele.dcVcvsLabel1 = Val(token)
                            If ele.Name = "Ccvs" Or ele.Name = "dcCcvs" Then ele.CcvsLabel1 = Val(token) : ele.dcCcvsLabel1 = Val(token)
                            If ele.Name = "Vccs" Or ele.Name = "dcVccs" Then ele.VccsLabel1 = Val(token) : ele.dcVccsLabel1 = Val(token)
                        Case 5
                            ' SFLIP mirrors the symbol. SPDT accepts it in the sixth or seventh
                            ' token, while OpAmp, npn and pnp accept it only in the seventh.
                            If ele.Name = "SPDT" Then If token.ToUpper = "SFLIP" Then ele.SymbolSwitch = True
                            If ele.Name = "sV" Or ele.Name = "sI" Then ele.TimeMark = token
                            If ele.Name = "Thevenin" Then ele.ValueInI = String2Value(token)
                            If ele.Name = "Gflag" Then comRIdecode(token, zy.x12)
                            If ele.Name = "Tflag" Then comRIdecode(token, zy.x12)
                            If ele.Name = "Iflag" Then comRIdecode(token, zy.x12)
                            If ele.Name = "Hflag" Then comRIdecode(token, zy.x12)
                            If ele.Name = "Yflag" Then comRIdecode(token, zy.x12)
                            If ele.Name = "Zflag" Then comRIdecode(token, zy.x12)
                            If ele.Name = "OpAmp" Then
                                ele.pLabel = ele.L1
                                ele.nLabel = ele.L2
                                ele.oLabel = ele.L3
                                ele.MaximumV = Val(token)
                                ele.ValueText = token
                                OpAmp(ele)
                            End If
                            ' A transistor's node labels are read as collector, base and emitter
                            ' in order, and the sixth token is its beta.
                            If ele.Name = "npn" Then ele.npnCLabel = ele.L1 : ele.npnBLabel = ele.L2 : ele.npnELabel = ele.L3 : ele.ValueText = token : ele.npnBeta = Val(token)
                            If ele.Name = "pnp" Then ele.pnpCLabel = ele.L1 : ele.pnpBLabel = ele.L2 : ele.pnpELabel = ele.L3 : ele.ValueText = token : ele.pnpBeta = Val(token)
                            If ele.Name = "T" Then ele.COut1 = Val(token)
                            If ele.Name = "M" Then ele.COut1 = Val(token)
                            If ele.Name = "Cccs" Or ele.Name = "dcCccs" Then ele.CccsLabel2 = Val(token) : ele.dcCccsLabel2 = Val(token)
                            If ele.Name = "Vcvs" Or ele.Name = "dcVcvs" Then ele.VcvsLabel2 = Val(token) : ele.dcVcvsLabel2 = Val(token)
                            If ele.Name = "Ccvs" Or ele.Name = "dcCcvs" Then ele.CcvsLabel2 = Val(token) : ele.dcCcvsLabel2 = Val(token)
                            If ele.Name = "Vccs" Or ele.Name = "dcVccs" Then ele.VccsLabel2 = Val(token) : ele.dcVccsLabel2 = Val(token)

                        Case 6
                            If ele.Name = "OpAmp" Or ele.Name = "npn" Or ele.Name = "pnp" Or ele.Name = "SPDT" Then If token.ToUpper = "SFLIP" Then ele.SymbolSwitch = True
                            If ele.Name = "Gflag" Then comRIdecode(token, zy.x21)
                            If ele.Name = "Tflag" Then comRIdecode(token, zy.x21)
                            If ele.Name = "Iflag" Then comRIdecode(token, zy.x21)
                            If ele.Name = "Hflag" Then comRIdecode(token, zy.x21)
                            If ele.Name = "Yflag" Then comRIdecode(token, zy.x21)
                            If ele.Name = "Zflag" Then comRIdecode(token, zy.x21)
                            If ele.Name = "M" Then ele.CIn2 = Val(token)
                            If ele.Name = "T" Then ele.CIn2 = Val(token)
                            ' The name in the seventh token decides how the eighth token is
                            ' decoded below, so it must come before the value.
                            If ele.Name = "Cccs" Or ele.Name = "dcCccs" Then ele.depName = token
                            If ele.Name = "Ccvs" Or ele.Name = "dcCcvs" Then ele.depName = token
                        Case 7
                            If ele.Name = "Gflag" Then comRIdecode(token, zy.x22)
                            If ele.Name = "Tflag" Then comRIdecode(token, zy.x22)
                            If ele.Name = "Iflag" Then comRIdecode(token, zy.x22)
                            If ele.Name = "Hflag" Then comRIdecode(token, zy.x22)
                            If ele.Name = "Yflag" Then comRIdecode(token, zy.x22)
                            If ele.Name = "Zflag" Then comRIdecode(token, zy.x22)
                            If ele.Name = "M" Then ele.COut2 = Val(token)
                            If ele.Name = "T" Then ele.COut2 = Val(token)
                            If ele.Name = "Ccvs" Or ele.Name = "Cccs" Or ele.Name = "dcCcvs" Or ele.Name = "dcCccs" Then
                                ele.depValueString = token
                                ' With depName "Z" the value is kept only as a complex number, and
                                ' Exit Select skips the real-valued fields.
                                If ele.depName = "Z" Then ele.depValueComplex32 = comRIdecode(token) : Exit Select
                                ele.depValue = String2Value(token)
                                ' Cccs and Ccvs also copy the value into their dc resistance
                                ' fields; the dc-prefixed names do not.
                                If ele.Name = "Cccs" Then ele.dcCccsR = String2Value(token) : ele.dcCccsRtext = token
                                If ele.Name = "Ccvs" Then ele.dcCcvsR = String2Value(token) : ele.dcCcvsRtext = token
                            End If
                        Case 8
                            ' A ninth token sets an initial value for Ccvs and Cccs only.
                            If ele.Name = "Ccvs" Or ele.Name = "Cccs" Then ele.depValueInI = String2Value(token)
                    End Select
                    ' The buffer is cleared only after the token has been handled, so the next
                    ' non-space character starts a new token and raises atMark.
                    inToken = False
                    token = ""
                End If
            Else
                ' Every character other than a space, tabs included, becomes part of the current
                ' token.
                token = token + Mid(s, pos, 1)
                If inToken = False Then
                    inToken = True
                    atMark += 1
                End If
            End If
        Next
    End Sub


End Class
