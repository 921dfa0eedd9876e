' Formats DC circuit results as coloured text lines and prepares the figures shown in them.
' PlotResultString picks a renderer by FlagResult. RealPlotResultText reads the shared Node, ele
' and TransF arrays and PlotInf, moving a vertical cursor down and storing the height it used in
' PlotInf.textYdy. RealCalculateElementVoltageDrop fills the VDrop and Power values that the text
' prints. CheckMethodProblem rejects element kinds that a mode cannot take. The two source loops
' rerun the real node analysis with one DC source active at a time and restore the element values
' after each pass.
Imports System.Math
Imports MathNet.Numerics
Imports MathNet.Numerics.LinearAlgebra
Imports MathNet.Numerics.LinearAlgebra.Double
Imports MathNet.Numerics.LinearAlgebra.Generic
Imports System.Numerics
Imports System.Drawing.Printing


Partial Public Class Form1
    Inherits System.Windows.Forms.Form


#Region "Text Output"

    ''' <summary>
    ''' Draws downward from (PlotInf.textX, PlotInf.textY) in one of three layouts: a short-circuit
    ''' banner alone, a Thevenin summary for element PlotInf.TNo, or the full node, element and
    ''' transfer-function tables. The Thevenin and table branches end by setting textYdy to the
    ''' cursor travel plus one line. The short-circuit branch returns without touching textYdy.
    ''' </summary>
    Private Sub RealPlotResultText()
        Dim i As Integer, j As Integer
        Dim px As Integer = PlotInf.textX
        Dim py As Integer = PlotInf.textY
        ' Line pitch, in the same units as px and py, so the cursor moves 14 for each printed row.
        Dim DeltaY As Integer = 14
        Dim sstr As String
        If (PlotInf.ShortCircuit = True) Then
            PlotString("=====   Short Circuit !    ======", px, py, DeltaY, Color.Red)
            Return
        End If
        If (simulate.Thevenin = True) Then

            ' Red banners are drawn 10 above the cursor so they sit between rows; the extra 4
            ' below pushes the first value line clear of the banner.
            PlotString("======  Thevenin's Method ==================", px, py - 10, DeltaY, Color.Red)
            py += 4
            sstr = "Thevenin's Voltage = " + V2StrAdj7(ele(PlotInf.TNo).TheveninV)
            sstr += "(V)"
            PlotString(sstr.Trim, px, py, DeltaY, Color.Black)
            py += DeltaY
            sstr = "Thevenin's Resistor = " + V2StrAdj7(ele(PlotInf.TNo).TheveninR)
            sstr += "(Ω)"
            PlotString(sstr.Trim, px, py, DeltaY, Color.Black)
            py += DeltaY
            sstr = "Norton's Current = " + V2StrAdj7(ele(PlotInf.TNo).NortonC)
            sstr += "(A)"
            PlotString(sstr.Trim, px, py, DeltaY, Color.Black)
            py += DeltaY * 2
            PlotString("============================================", px, py - 10, DeltaY, Color.Red)
            ' Height is recorded before the optional load block, so the early return below still
            ' reports it. For example, with textY = 100 the cursor ends at 160 and textYdy = 160 -
            ' 100 + 14 = 74.
            PlotInf.textYdy = py - PlotInf.textY + DeltaY

            ' A PowerResistor of exactly zero means no load values are shown, and the summary ends
            ' here.
            If (ele(PlotInf.TNo).PowerResistor = 0.0) Then Return
            py += 4
            sstr = "R = " + V2StrAdj7(ele(PlotInf.TNo).PowerResistor)
            sstr += "(Ω)"
            PlotString(sstr.Trim, px, py, DeltaY, Color.Black)
            py += DeltaY
            sstr = "V = " + V2StrAdj7(ele(PlotInf.TNo).VDrop)
            sstr += "(V)"
            PlotString(sstr.Trim, px, py, DeltaY, Color.Black)
            py += DeltaY
            sstr = "I = " + V2StrAdj7(ele(PlotInf.TNo).PowerCurrent)
            sstr += "(A)"
            PlotString(sstr.Trim, px, py, DeltaY, Color.Black)
            py += DeltaY
            sstr = "Power = " + V2StrAdj7(ele(PlotInf.TNo).Power)
            sstr += "(W)"
            PlotString(sstr.Trim, px, py, DeltaY, Color.Black)
            ' This overwrites the earlier textYdy with the taller height that includes the four
            ' load lines.
            PlotInf.textYdy = py - PlotInf.textY + DeltaY
            Return


        End If


        ' The banner is drawn 10 above the cursor and the column title sits on the cursor, so the
        ' first node row lands one pitch lower.
        PlotString("============  Node's Voltage  ============", px, py - 10, DeltaY, Color.Red)
        PlotString("Node Voltage(V)", px, py, DeltaY, Color.Blue)
        ' NoNode is the last index, not the count, so the loop includes it. PlotResultString never
        ' calls this routine when NoNode is below zero.
        For i = 0 To NoNode
            sstr = ""
            py += DeltaY

            ' The label is forced to exactly 5 characters so the voltages start in the same
            ' column. The Trim below only strips the outer spaces.
            sstr += FillStringBank(Node(i).Label, 5)
            sstr += V2StrAdj7(Node(i).Voltage)

            PlotString(sstr.Trim(), px, py, DeltaY, Color.Black)

        Next
        py += DeltaY * 2
        PlotString("=====  Element's Current and Power  ======", px, py, DeltaY, Color.Red)

        py += DeltaY
        sstr = "Element" + "," + "N1" + "," + "N2" + "," + "Value" + "," + "Current(A)" + "," + "Power(W)"
        ' The TextN widths used for each column below are read after this call gets the
        ' comma-separated header.
        TextNumber(sstr)
        PlotString(sstr, px, py, DeltaY, Color.Blue)
        For i = 0 To NoElement
            sstr = ""
            py += DeltaY
            sstr += FillStringBank(ele(i).Name, TextN.Name)
            sstr += FillStringBank(ele(i).L1, TextN.L1)
            sstr += FillStringBank(ele(i).L2, TextN.L2)
            ' Controlled sources print "----" in the value column in place of their ValueText. The
            ' match ignores case because the name is upper-cased.
            Select Case ele(i).Name.ToUpper

                Case "VCCS", "CCCS", "VCVS", "CCVS"
                    sstr += FillStringBank("----", TextN.ValueText)
                Case Else
                    sstr += FillStringBank(ele(i).ValueText, TextN.ValueText)
            End Select
            ' For a Block element, "???" replaces the current, but its Power is still printed.
            If (ele(i).Block = True) Then
                sstr += FillStringBank("???", TextN.Current)
            Else
                sstr += FillStringBank(V2StrAdj7(ele(i).Current), TextN.Current)
            End If

            sstr += FillStringBank(V2StrAdj7(ele(i).Power), TextN.Power)
            PlotString(sstr.Trim(), px, py, DeltaY, Color.Black)

        Next
        ' TransFno is the last TransF index, so -1 means there are no transfer functions.
        ' RealTransferFunction runs first so HReal is filled before it is printed.
        If (TransFno > -1) Then
            RealTransferFunction()
            py += DeltaY + DeltaY
            PlotString("=====  Transfer Function  ======", px, py, DeltaY, Color.Red)
            For j = 0 To TransFno
                py += DeltaY

                ' An empty DownString prints the numerator-only form "H= (up) = value". Otherwise
                ' the ratio form "(up) / (down)" is printed.
                If (TransF(j).DownString = "") Then
                    sstr = "H= (" + TransF(j).UpString + ") = " + V2StrAdj7(TransF(j).HReal)
                Else
                    sstr = "H= (" + TransF(j).UpString + ") / (" + TransF(j).DownString + ")= " + V2StrAdj7(TransF(j).HReal)
                End If
                ' When NewVersion is set, the whole line is passed through ChangePlotS before
                ' drawing.
                If NewVersion = True Then
                    sstr = ChangePlotS(sstr)

                End If
                PlotString(sstr.Trim, px, py, DeltaY, Color.Black)

            Next
        End If
        PlotInf.textYdy = py - PlotInf.textY + DeltaY


    End Sub

    ''' <summary>
    ''' Returns s trimmed, then cut or padded with trailing spaces to exactly iSpace characters. For
    ''' example, ("R1", 5) gives "R1   " and (" Vout12 ", 4) gives "Vout". In VB, Nothing compares
    ''' equal to "", so a null or empty s yields iSpace spaces. With iSpace = 0, a non-empty s
    ''' yields "".
    ''' </summary>
    Private Function FillStringBank(ByVal s As String, ByVal iSpace As Integer) As String
        Dim sResult As String = ""
        Dim ilength As Integer
        Dim i As Integer
        If (s = "") Then
            ilength = 0
        Else
            s = s.Trim()
            ilength = s.Length()
            sResult = s
            If (ilength >= iSpace) Then
                sResult = Mid(s, 1, iSpace)
                Return sResult
            End If


        End If
        For i = 1 To iSpace - ilength
            sResult += " "
        Next
        Return sResult
    End Function



    ''' <summary>
    ''' Nothing is drawn until at least one node exists. With distinct FlagResults values, at most
    ''' one renderer runs.
    ''' </summary>
    Private Sub PlotResultString()
        If (NoNode < 0) Then Return
        If (FlagResult = FlagResults.Real) Then RealPlotResultText()
        If (FlagResult = FlagResults.Complex) Then comPlotResultText()
        If (FlagResult = FlagResults.Laplace) Then LaplacePlotResultText()
        If (FlagResult = FlagResults.phasor) Then phasorPlotResultText()

    End Sub


#End Region

    ''' <summary>
    ''' Uses node voltages and element currents that are already solved to set VDrop and Power. R,
    ''' DCI, CCCS and VCCS use I × (V(L1) − V(L2)), while voltage sources negate that product. For
    ''' example, an R with L1 at 5 V, L2 at 2 V and 0.003 A gives VDrop 3 and Power 0.009. A DCV of
    ''' 10 carrying 0.01 A gives -0.1.
    ''' </summary>
    Private Sub RealCalculateElementVoltageDrop()

        Dim j As Integer, PowerCheck As Double = 0
        For j = 0 To NoElement
            Debug.Print("element name = " & j & "  " & ele(j).Name.ToUpper)
            Select Case ele(j).Name.ToUpper
                Case "NPN"
                    ' Transistor power is current times the stored Vbe only, and VDrop is left
                    ' unchanged.
                    ele(j).Power = ele(j).Current * ele(j).npnVbe

                Case "PNP"
                    ele(j).Power = ele(j).Current * ele(j).pnpVbe

                Case "VCCS"
                    ' The VCCS current, Value times the controlling voltage, was set with the
                    ' other currents; the drop is across its own L1 and L2 nodes.
                    ele(j).VDrop = Node(Label2NoNode(ele(j).L1)).Voltage - Node(Label2NoNode(ele(j).L2)).Voltage
                    ele(j).Power = ele(j).Current * ele(j).VDrop


                Case "R", "DCI", "CCCS"
                    ele(j).VDrop = Node(Label2NoNode(ele(j).L1)).Voltage - Node(Label2NoNode(ele(j).L2)).Voltage
                    ele(j).Power = ele(j).Current * ele(j).VDrop


                Case "VCVS", "CCVS"
                    ele(j).VDrop = Node(Label2NoNode(ele(j).L1)).Voltage - Node(Label2NoNode(ele(j).L2)).Voltage
                    ele(j).Power = -ele(j).Current * ele(j).VDrop


                ' A DC voltage source takes its drop from its own Value instead of from the node
                ' voltages.
                Case "DCV"
                    ele(j).VDrop = ele(j).Value
                    ele(j).Power = -ele(j).Current * ele(j).VDrop


            End Select
            ' Every element is summed, including kinds not matched above, which keep whatever
            ' Power they already had. The total is only printed to the debug output.
            PowerCheck += ele(j).Power
        Next
        Debug.Print("Real PowerCheck :" & PowerCheck)

    End Sub
    ''' <summary>
    ''' Returns False at once if Thevenin and selected are both set. Otherwise it checks every
    ''' element against the names banned for mode iflag. It keeps looping after a failure, so every
    ''' offending element is logged. The name tests are exact and case-sensitive, so "dcV" does not
    ''' match "DCV". An iflag outside the four listed modes leaves the result True.
    ''' </summary>
    Private Function CheckMethodProblem(ByVal iflag As Integer) As Boolean
        Dim RFlag As Boolean = True, i As Integer

        If (simulate.Thevenin = True And simulate.selected = True) Then
            Debug.Print("Both Thevenin and Selected can't be allowed together ")
            Return False


        End If


        For i = 0 To NoElement
            Select Case iflag
                Case FlagResults.Real
                    If (ele(i).Name = "L") Then
                        Debug.Print("No L is allowed ! ")
                        RFlag = False
                    End If
                    If (ele(i).Name = "C") Then
                        Debug.Print("No C is allowed ! ")
                        RFlag = False
                    End If
                    If (ele(i).Name = "Z") Then
                        Debug.Print("No Z is allowed ! ")
                        RFlag = False
                    End If
                    If (ele(i).Name = "acV") Then
                        Debug.Print("No acV is allowed ! ")
                        RFlag = False
                    End If
                    If (ele(i).Name = "acI") Then
                        Debug.Print("No acI is allowed ! ")
                        RFlag = False
                    End If
                    If (ele(i).Name = "sV") Then
                        Debug.Print("No sV is allowed ! ")
                        RFlag = False
                    End If
                    If (ele(i).Name = "sI") Then
                        Debug.Print("No sI is allowed ! ")
                        RFlag = False
                    End If
                    If (ele(i).Name = "CI") Then
                        Debug.Print("No CI is allowed ! ")
                        RFlag = False
                    End If
                    If (ele(i).Name = "LI") Then
                        Debug.Print("No LI is allowed ! ")
                        RFlag = False
                    End If
                    If (ele(i).Name = "SOpen") Then
                        Debug.Print("No SOpen is allowed ! ")
                        RFlag = False
                    End If
                    If (ele(i).Name = "SClose") Then
                        Debug.Print("No SClose is allowed ! ")
                        RFlag = False
                    End If

                ' Complex mode accepts L, C, Z and the ac and dc sources, and bans only the
                ' s-domain sources, CI, LI and the switches.
                Case FlagResults.Complex
                    If (ele(i).Name = "sV") Then
                        Debug.Print("No sV is allowed ! ")
                        RFlag = False
                    End If
                    If (ele(i).Name = "sI") Then
                        Debug.Print("No sI is allowed ! ")
                        RFlag = False
                    End If
                    If (ele(i).Name = "CI") Then
                        Debug.Print("No CI is allowed ! ")
                        RFlag = False
                    End If
                    If (ele(i).Name = "LI") Then
                        Debug.Print("No LI is allowed ! ")
                        RFlag = False
                    End If
                    If (ele(i).Name = "SOpen") Then
                        Debug.Print("No SOpen is allowed ! ")
                        RFlag = False
                    End If
                    If (ele(i).Name = "SClose") Then
                        Debug.Print("No SClose is allowed ! ")
                        RFlag = False
                    End If

                ' Phasor mode also bans R, L, C and both the dc and ac sources.
                Case FlagResults.phasor

                    If (ele(i).Name = "acV") Then
                        Debug.Print("No acV is allowed ! ")
                        RFlag = False
                    End If
                    If (ele(i).Name = "acI") Then
                        Debug.Print("No acI is allowed ! ")
                        RFlag = False
                    End If
                    If (ele(i).Name = "dcV") Then
                        Debug.Print("No dcV is allowed ! ")
                        RFlag = False
                    End If
                    If (ele(i).Name = "dcI") Then
                        Debug.Print("No dcI is allowed ! ")
                        RFlag = False
                    End If
                    If (ele(i).Name = "sV") Then
                        Debug.Print("No sV is allowed ! ")
                        RFlag = False
                    End If
                    If (ele(i).Name = "sI") Then
                        Debug.Print("No sI is allowed ! ")
                        RFlag = False
                    End If
                    If (ele(i).Name = "C") Then
                        Debug.Print("No C is allowed ! ")
                        RFlag = False
                    End If
                    If (ele(i).Name = "L") Then
                        Debug.Print("No L is allowed ! ")
                        RFlag = False
                    End If
                    If (ele(i).Name = "R") Then
                        Debug.Print("No R is allowed ! ")
                        RFlag = False
                    End If
                    If (ele(i).Name = "SOpen") Then
                        Debug.Print("No SOpen is allowed ! ")
                        RFlag = False
                    End If
                    If (ele(i).Name = "SClose") Then
                        Debug.Print("No SClose is allowed ! ")
                        RFlag = False
                    End If

                ' Laplace mode bans only the ac and dc sources.
                Case FlagResults.Laplace

                    If (ele(i).Name = "acV") Then
                        Debug.Print("No acV is allowed ! ")
                        RFlag = False
                    End If
                    If (ele(i).Name = "acI") Then
                        Debug.Print("No acI is allowed ! ")
                        RFlag = False
                    End If
                    If (ele(i).Name = "dcV") Then
                        Debug.Print("No dcV is allowed ! ")
                        RFlag = False
                    End If
                    If (ele(i).Name = "dcI") Then
                        Debug.Print("No dcI is allowed ! ")
                        RFlag = False
                    End If

            End Select
        Next
        Return RFlag
    End Function
    ''' <summary>
    ''' Runs the real analysis once for each element that has SelectedSourceMark set and is named
    ''' dcI or dcV. On each pass every other dcI or dcV is set to zero. A zero-volt source behaves
    ''' as a short and a zero-amp source as an open. After each pass, Name and Value are restored on
    ''' all elements, so the next pass starts from the original circuit.
    ''' </summary>
    Private Sub RealNodeAnalysisSelectedSource()


        Dim i As Integer, k As Integer, kk As Integer
        Debug.Print(" *******  RealNodeAnalysisIndividualSource begin ******************************** ")

        For i = 0 To NoElement
            ' The backup must come first because the loop below changes Value in place.
            ele(i).NameBack = ele(i).Name
            ele(i).ValueBack = ele(i).Value
        Next
        For i = 0 To NoElement
            If (ele(i).SelectedSourceMark = False) Then
                Continue For
            End If

            ' A marked element that is not a DC source is skipped, and no analysis runs for it.
            If (ele(i).Name = "dcI" Or ele(i).Name = "dcV") Then
                For k = 0 To NoElement
                    If (ele(k).Name = "dcI" Or ele(k).Name = "dcV") Then
                        If (i <> k) Then
                            ele(k).Value = 0

                        End If

                    End If
                Next
                Debug.Print("Source i= " & i & " Name= " & ele(i).Name & " Value= " & ele(i).Value & "  ========================== ")
                ' The initialisation runs before each analysis so that pass sees the zeroed source
                ' values.
                RealInitialNodeAndElement()
                RealNodeAnalysis()
                ' Name and Value are both copied back for every element, not only the sources that
                ' were zeroed.
                For kk = 0 To NoElement
                    ele(kk).Value = ele(kk).ValueBack
                    ele(kk).Name = ele(kk).NameBack
                Next

            End If
        Next
    End Sub


    ''' <summary>
    ''' Same pattern as the selected-source version, but every dcI and dcV is taken in turn without
    ''' checking the mark. For example, three DC sources give three analysis runs, each with the
    ''' other two set to zero.
    ''' </summary>
    Private Sub RealNodeAnalysisIndividualSource()


        Dim i As Integer, k As Integer, kk As Integer
        Debug.Print(" *******  RealNodeAnalysisIndividualSource begin ******************************** ")

        For i = 0 To NoElement
            ele(i).NameBack = ele(i).Name
            ele(i).ValueBack = ele(i).Value
        Next
        For i = 0 To NoElement
            ' Only the exact names "dcI" and "dcV" count as sources here. Other spellings are
            ' never isolated and are never zeroed.
            If (ele(i).Name = "dcI" Or ele(i).Name = "dcV") Then
                For k = 0 To NoElement
                    If (ele(k).Name = "dcI" Or ele(k).Name = "dcV") Then
                        If (i <> k) Then
                            ele(k).Value = 0

                        End If

                    End If
                Next
                Debug.Print("Source i= " & i & " Name= " & ele(i).Name & " Value= " & ele(i).Value & "  ========================== ")
                RealInitialNodeAndElement()
                RealNodeAnalysis()
                For kk = 0 To NoElement
                    ele(kk).Value = ele(kk).ValueBack
                    ele(kk).Name = ele(kk).NameBack
                Next

            End If
        Next
    End Sub


End Class
