' Draws the circuit-analysis results as lines of text onto the phasor plot and records how tall
' the text block is. phasorPlotResultText has two exclusive modes. In Thevenin mode it prints the
' Thevenin/Norton figures for element PlotInf.TNo. Otherwise it prints a node-voltage table, an
' element current and power table, and any transfer functions. TextNumber runs before the element
' rows are drawn, because it sets the TextN column widths those rows are padded to.
Imports MathNet.Numerics
Imports MathNet.Numerics.LinearAlgebra

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Writes each row at xVoltage and moves yVoltage down by dy per row; the total height ends up
    ''' in PlotInf.textYdy.
    ''' </summary>
    Private Sub phasorPlotResultText()

        Dim xVoltage, yVoltage As Integer
        Dim dy As Integer
        Dim Angle_1 As Double
        Dim PlotText As String
        xVoltage = PlotInf.textX
        yVoltage = PlotInf.textY
        ' Fixed row pitch; each PlotString call gets the same dy.
        dy = 14
        With PlotInf
            ' The Thevenin branch ends with Exit Sub, so the node and element tables are never
            ' drawn in this mode.
            If simulate.Thevenin = True Then

                ' Section banners are drawn 10 units above the current row so they sit between the
                ' sections.
                PlotString("======  Thevenin's Method ==================", xVoltage, yVoltage - 10, dy, Color.Red)
                yVoltage = yVoltage + dy
                PlotText = RecAndPolar("Thevenin's Voltage = ", ele(.TNo).VthComplex32)
                PlotString(PlotText.Trim, xVoltage, yVoltage, dy, Color.Black)
                yVoltage = yVoltage + dy
                PlotText = RecAndPolar("Thevenin's Impedance = ", ele(.TNo).ZthComplex32)
                PlotString(PlotText.Trim, xVoltage, yVoltage, dy, Color.Black)
                yVoltage = yVoltage + dy
                PlotText = RecAndPolar("Norton's Current = ", ele(.TNo).CnComplex32)
                PlotString(PlotText.Trim, xVoltage, yVoltage, dy, Color.Black)
                yVoltage = yVoltage + dy
                ' The power-factor wording follows the sign of the Thevenin impedance's phase
                ' angle.
                Angle_1 = ele(.TNo).ZthComplex32.Phase
                PlotText = "leading"
                ' A positive angle is reported as lagging; zero or negative stays "leading". For
                ' example, 0.5 rad gives "lagging, pf = " with cos(0.5) ≈ 0.878.
                If Angle_1 > 0 Then
                    PlotText = "lagging"
                End If
                PlotText = PlotText + ",  pf = " + V2StrAdj7(Math.Cos(Angle_1))
                PlotString(PlotText.Trim, xVoltage, yVoltage, dy, Color.Black)
                yVoltage = yVoltage + dy
                PlotText = "Max Power= " + V2StrAdj7(ele(.TNo).MaxPower)
                PlotString(PlotText.Trim, xVoltage, yVoltage, dy, Color.Black)
                yVoltage = yVoltage + dy
                PlotText = "Max Power" + "(R = " + V2StrAdj7(ele(.TNo).MaxPowerRL) + ")= " + V2StrAdj7(ele(.TNo).MaxPowerR)
                PlotString(PlotText.Trim, xVoltage, yVoltage, dy, Color.Black)
                ' The load block appears only when the element has a nonzero TheveninZ; it shows
                ' that impedance with its current and complex power.
                If ele(.TNo).TheveninZ <> 0 Then
                    yVoltage = yVoltage + 2 * dy
                    PlotString("============================================", xVoltage, yVoltage - 10, dy, Color.Red)
                    yVoltage = yVoltage + dy
                    PlotText = RecAndPolar("Impedance = ", ele(.TNo).TheveninZ)
                    PlotString(PlotText.Trim, xVoltage, yVoltage, dy, Color.Black)
                    yVoltage = yVoltage + dy
                    PlotText = RecAndPolar("Current = ", ele(.TNo).PCComplex32)
                    PlotString(PlotText.Trim, xVoltage, yVoltage, dy, Color.Black)
                    yVoltage = yVoltage + dy
                    PlotText = RecAndPolar("Complex power = ", ele(.TNo).PowerComplex32)
                    PlotString(PlotText.Trim, xVoltage, yVoltage, dy, Color.Black)
                End If
                ' Height of everything drawn, counting the last row. Example: textY = 100 and six
                ' row steps leave yVoltage at 184, so textYdy = 184 − 100 + 14 = 98.
                PlotInf.textYdy = yVoltage - PlotInf.textY + dy
                Exit Sub
            End If
            PlotString("========  Node's Voltage  =========", xVoltage, yVoltage, dy, Color.Red)
            yVoltage = yVoltage + dy
            ' ResultText selects the number format for both tables: 0 gives polar text
            ' (Rec2Polar), 1 gives rectangular text (RecForm). With any other value the header and
            ' value cells are skipped, but the labels are still drawn.
            If .ResultText = 0 Then PlotString("Node pVoltage(V)", xVoltage, yVoltage, dy, Color.Blue)
            If .ResultText = 1 Then PlotString("Node cVoltage(V)", xVoltage, yVoltage, dy, Color.Blue)
            ' The bound is inclusive, so NoNode is the last node index rather than a count.
            For i = 0 To NoNode
                PlotText = ""
                yVoltage = yVoltage + dy
                ' Node labels are padded to a fixed width of 5, and values to 20.
                PlotText = PlotText + FillStringBank(Node(i).Label, 5)
                If .ResultText = 0 Then PlotText = PlotText + FillStringBank(Rec2Polar(Node(i).VComplex32), 20)
                If .ResultText = 1 Then PlotText = PlotText + FillStringBank(RecForm(Node(i).VComplex32), 20)
                PlotString(PlotText.Trim, xVoltage, yVoltage, dy, Color.Black)
            Next
            yVoltage = yVoltage + dy

            PlotString("=====  Element's Current and Power  ======", xVoltage, yVoltage, dy, Color.Red)
            yVoltage = yVoltage + dy
            PlotText = ""
            If .ResultText = 0 Then PlotText = "Element,N1,N2,Value,pCurrent(A),aPower(W),pPower(VA)"
            If .ResultText = 1 Then PlotText = "Element,N1,N2,Value,cCurrent(A),aPower(W),cPower(VA)"
            ' Must run before the element loop: it fills the TextN widths used below and replaces
            ' PlotText with the padded header.
            TextNumber(PlotText)
            PlotString(PlotText, xVoltage, yVoltage, dy, Color.Blue)

            ' Each cell is padded to the width TextNumber found for its column. Since the header
            ' used the same widths, the columns line up.
            For i = 0 To NoElement

                PlotText = ""
                yVoltage = yVoltage + dy
                ' Every row uses the Name, L1, L2 and ValueText widths, so those header tokens
                ' must be present for them to be set.
                PlotText = PlotText + FillStringBank(ele(i).Name, TextN.Name)
                PlotText = PlotText + FillStringBank(ele(i).L1, TextN.L1)
                PlotText = PlotText + FillStringBank(ele(i).L2, TextN.L2)
                PlotText = PlotText + FillStringBank(ele(i).ValueText, TextN.ValueText)
                If .ResultText = 0 Then PlotText = PlotText + FillStringBank(Rec2Polar(ele(i).CComplex32), TextN.pCurrent)
                If .ResultText = 1 Then PlotText = PlotText + FillStringBank(RecForm(ele(i).CComplex32), TextN.cCurrent)
                PlotText = PlotText + FillStringBank(V2StrAdjp(ele(i).AveragePower), TextN.aPower)
                If .ResultText = 0 Then PlotText = PlotText + FillStringBank(Rec2Polar(ele(i).PowerComplex32), TextN.pPower)
                If .ResultText = 1 Then PlotText = PlotText + FillStringBank(RecForm(ele(i).PowerComplex32), TextN.cPower)
                PlotString(PlotText.Trim, xVoltage, yVoltage, dy, Color.Black)
            Next
            ' TransFno is the last transfer-function index, so −1 means there are none and this
            ' section is skipped.
            If TransFno > -1 Then
                ' comTransferFunction runs before any TransF entry is read here.
                comTransferFunction()
                ' Two row steps leave a blank row before this section's banner.
                yVoltage = yVoltage + dy + dy
                PlotString("=====  Transfer Function  ======", xVoltage, yVoltage, dy, Color.Red)
                For i = 0 To TransFno
                    yVoltage = yVoltage + dy
                    ' An empty DownString means the label shows only the numerator expression,
                    ' with no "/ (...)" part.
                    If TransF(i).DownString = "" Then
                        PlotText = "H= (" & TransF(i).UpString & ")= "
                        ' When NewVersion is set, the label text goes through
                        ' ParseElement.changePlotS before the numeric value is appended.
                        If NewVersion = True Then
                            PlotText = ParseElement.changePlotS(PlotText)
                        End If
                        PlotText = RecAndPolar(PlotText, TransF(i).Hcom)
                    Else
                        PlotText = "H= (" & TransF(i).UpString & ") / (" & TransF(i).DownString & ")= "
                        If NewVersion = True Then
                            PlotText = ParseElement.changePlotS(PlotText)
                        End If
                        PlotText = RecAndPolar(PlotText, TransF(i).Hcom)
                    End If
                    PlotString(PlotText.Trim, xVoltage, yVoltage, dy, Color.Black)
                Next
            End If
            ' Same height calculation as the Thevenin branch, measured after the last table row.
            PlotInf.textYdy = yVoltage - PlotInf.textY + dy
        End With
    End Sub
    ''' <summary>
    ''' Works out a width for each comma-separated header column, then rebuilds the header padded to
    ''' those widths and returns it through TextL.
    ''' </summary>
    Private Sub TextNumber(ByRef TextL As String)
        Dim text() As String
        Dim findText2, findText As String
        Dim inText As Integer
        ' Header tokens are matched in upper case, so "pCurrent(A)" and "PCURRENT(A)" count as the
        ' same column.
        text = Split(TextL, ",")
        ' Only these four widths are zeroed here. The other TextN widths keep their earlier values
        ' unless a header token below assigns them.
        TextN.L1 = 0 : TextN.L2 = 0
        TextN.Current = 0 : TextN.Voltage = 0
        ' First pass: each recognised token starts its column width at the token's own length,
        ' then the width grows to the longest formatted value among the elements.
        For i = 0 To text.Length - 1
            findText = text(i).ToUpper
            If findText = "N1" Then TextN.L1 = Len(findText)
            If findText = "N2" Then TextN.L2 = Len(findText)
            If findText = "ELEMENT" Then TextN.Name = Len(findText)
            If findText = "VALUE" Then TextN.ValueText = Len(findText)
            If findText = "CURRENT(A)" Or findText = "CURRENT" Then TextN.Current = Len(findText)
            If findText = "TCURRENT(A)" Or findText = "TCURRENT" Then TextN.tCurrent = Len(findText)
            If findText = "CCURRENT(A)" Or findText = "CCURRENT" Then TextN.cCurrent = Len(findText)
            If findText = "PCURRENT(A)" Or findText = "PCURRENT" Then TextN.pCurrent = Len(findText)
            If findText = "VOLTAGE(V)" Or findText = "VOLTAGE" Then TextN.Voltage = Len(findText)
            If findText = "TVOLTAGE(V)" Or findText = "TVOLTAGE" Then TextN.tVoltage = Len(findText)
            If findText = "CVOLTAGE(V)" Or findText = "CVOLTAGE" Then TextN.cVoltage = Len(findText)
            If findText = "PVOLTAGE(V)" Or findText = "PVOLTAGE" Then TextN.pVoltage = Len(findText)
            If findText = "AVERAGEPOWER" Or findText = "AVERAGEPOWER(W)" Then TextN.aPower = Len(findText)
            If findText = "POWERCOMPLEX" Or findText = "POWERCOMPLEX(W)" Then TextN.cPower = Len(findText)
            If findText = "APOWER" Or findText = "APOWER(W)" Then TextN.aPower = Len(findText)
            If findText = "CPOWER" Or findText = "CPOWER(VA)" Then TextN.cPower = Len(findText)
            If findText = "POWER" Or findText = "POWER(W)" Then TextN.Power = Len(findText)
            If findText = "PPOWER" Or findText = "PPOWER(W)" Then TextN.pPower = Len(findText)
            If findText = "QPOWER" Or findText = "QPOWER(W)" Then TextN.qPower = Len(findText)


            ' Every element is checked for each header token. The width becomes the maximum of the
            ' header length and all formatted values; for example, "N1" (2) with node labels "12"
            ' and "103" gives 3.
            For j = 0 To NoElement
                findText2 = findText
                Select Case findText2
                    Case "N1"
                        ' Node labels are trimmed before measuring, whereas names and value text
                        ' are measured as they are.
                        inText = Len(Trim(ele(j).L1))
                        If inText > TextN.L1 Then TextN.L1 = Len(Trim(ele(j).L1))
                    Case "N2"
                        inText = Len(Trim(ele(j).L2))
                        If inText > TextN.L2 Then TextN.L2 = Len(Trim(ele(j).L2))
                    Case "ELEMENT"
                        inText = Len(ele(j).Name)
                        If inText > TextN.Name Then TextN.Name = Len(ele(j).Name)
                    Case "VALUE"
                        inText = Len(ele(j).ValueText)
                        If inText > TextN.ValueText Then TextN.ValueText = Len(ele(j).ValueText)

                    Case "CURRENT(A)", "CURRENT"
                        ' Each width is measured with the same formatter the table rows use, so
                        ' the measured length matches the drawn text.
                        inText = Len(V2StrAdj7(ele(j).Current))
                        If inText > TextN.Current Then TextN.Current = Len(V2StrAdj7(ele(j).Current))
                    Case "TCURRENT(A)", "TCURRENT"
                        inText = Len(ele(j).tCurrent)
                        If inText > TextN.tCurrent Then TextN.Current = Len(ele(j).tCurrent)
                    Case "PCURRENT(A)", "PCURRENT"
                        inText = Len(Rec2Polar(ele(j).CComplex32))
                        If inText > TextN.pCurrent Then TextN.pCurrent = Len(Rec2Polar(ele(j).CComplex32))
                    Case "CCURRENT(A)", "CCURRENT"
                        inText = Len(RecForm(ele(j).CComplex32))
                        If inText > TextN.cCurrent Then TextN.cCurrent = Len(RecForm(ele(j).CComplex32))
                    Case "POWER(W)", "POWER"
                        inText = Len(V2StrAdj7(ele(j).Power))
                        If inText > TextN.Power Then TextN.Power = Len(V2StrAdj7(ele(j).Power))
                    Case "AVERAGEPOWER", "AVERAGEPOWER(W)", "APOWER", "APOWER(W)"
                        inText = Len(V2StrAdj7(ele(j).AveragePower))
                        If inText > TextN.aPower Then TextN.aPower = Len(V2StrAdj7(ele(j).AveragePower))
                    Case "POWERCOMPLEX", "POWERCOMPLEX(W)", "PPOWER", "PPOWER(VA)"
                        inText = Len(Rec2Polar(ele(j).PowerComplex32))
                        If inText > TextN.pPower Then TextN.pPower = Len(Rec2Polar(ele(j).PowerComplex32))
                    Case "CPOWER", "CPOWER(VA)"
                        inText = Len(RecForm(ele(j).PowerComplex32))
                        If inText > TextN.cPower Then TextN.cPower = Len(RecForm(ele(j).PowerComplex32))
                End Select
            Next

        Next


        ' findText is reused here to accumulate the rebuilt header.
        findText = ""
        ' Second pass: each recognised column gets one extra position as a gap, and its header
        ' token is padded to that width. Tokens not listed in this Select are left out of the
        ' rebuilt header.
        For i = 0 To text.Length - 1
            findText2 = text(i).ToUpper
            Select Case findText2
                Case "N1"
                    ' The incremented width is stored back in TextN, so the row cells drawn later
                    ' get the same one-position gap as the header. In the earlier example, N1
                    ' becomes 4.
                    TextN.L1 = TextN.L1 + 1
                    findText = findText + FillStringBank(text(i), TextN.L1)
                Case "N2"
                    TextN.L2 = TextN.L2 + 1
                    findText = findText + FillStringBank(text(i), TextN.L2)
                Case "ELEMENT"
                    TextN.Name = TextN.Name + 1
                    findText = findText + FillStringBank(text(i), TextN.Name)
                Case "VALUE"
                    TextN.ValueText = TextN.ValueText + 1
                    findText = findText + FillStringBank(text(i), TextN.ValueText)

                Case "CURRENT", "CURRENT(A)"
                    TextN.Current = TextN.Current + 1
                    findText = findText + FillStringBank(text(i), TextN.Current)
                Case "TCURRENT", "TCURRENT(A)"
                    TextN.tCurrent = TextN.tCurrent + 1
                    findText = findText + FillStringBank(text(i), TextN.tCurrent)
                Case "CCURRENT", "CCURRENT(A)"
                    TextN.cCurrent = TextN.cCurrent + 1
                    findText = findText + FillStringBank(text(i), TextN.cCurrent)
                Case "PCURRENT", "PCURRENT(A)"
                    TextN.pCurrent = TextN.pCurrent + 1
                    ' The pCurrent header cell is padded two positions wider than the stored
                    ' pCurrent width.
                    findText = findText + FillStringBank(text(i), TextN.pCurrent + 2)
                Case "POWER", "POWER(W)"
                    TextN.Power = TextN.Power + 1
                    findText = findText + FillStringBank(text(i), TextN.Power)

                Case "AVERAGEPOWER", "AVERAGEPOWER(W)", "APOWER", "APOWER(W)"
                    TextN.aPower = TextN.aPower + 1
                    findText = findText + FillStringBank(text(i), TextN.aPower)

                Case "POWERCOMPLEX", "POWERCOMPLEX(VA)", "PPOWER", "PPOWER(VA)"
                    TextN.pPower = TextN.pPower + 1
                    findText = findText + FillStringBank(text(i), TextN.pPower)
                Case "CPOWER", "CPOWER(VA)"
                    TextN.cPower = TextN.cPower + 1
                    findText = findText + FillStringBank(text(i), TextN.cPower)
            End Select
        Next
        ' Replaces the caller's string through ByRef; the caller draws this padded header as it
        ' is.
        TextL = findText
    End Sub

End Class
