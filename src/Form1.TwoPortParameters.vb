' Replaces a marked two-port element with an equivalent circuit, or measures the parameters of a
' network whose two ports are marked by named elements. The flag methods build element text lines
' from the complex values in zy and feed them to aParseEleString. They grow NoElement and then
' hand off to an analysis routine. The parameter methods back up every element's name and value,
' turn the port elements into one driven source and one zero-valued source, run comSolveBegin, and
' divide port voltage drops and currents, then do it again with the roles swapped. All methods
' share the ele array, NoElement, Omega and SourceName, so the circuit must already be loaded.
Imports MathNet.Numerics
Partial Public Class Form1
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Hybrid equivalent: a series impedance zy.x11 from L1 to an extra node, a voltage-controlled
    ''' source with gain x12 from that node to L3 that senses L2–L3, and an impedance of 1/x22
    ''' across L2–L3 in parallel with a current-controlled source with gain x21. That source is
    ''' driven by the current through the x11 impedance.
    ''' </summary>
    Public Sub comHflag()
        Debug.Print(" ======= begin   Hflag  ====== ")

        Dim iEleH1 As Integer
        Dim iEleL1 As Integer
        Dim iEleL2 As Integer
        Dim iEleL3 As Integer

        Dim iEleS As Integer

        Dim iVoltageNode1 As Integer
        Dim i As Integer

        ' 4211 serves as the extra node between the input impedance and the controlled voltage
        ' source; any circuit node already numbered 4211 would be joined to this branch.
        iVoltageNode1 = 4211

        ' Saves the name and value of each element, indices 0 through NoElement inclusive, before
        ' the flag element's slot is overwritten below.
        For i = 0 To NoElement
            ele(i).NameBack = ele(i).Name
            ele(i).ValueBack = ele(i).Value
        Next

        ' If several elements share the name, the last one wins; if none is found, iEleH1 stays 0
        ' and element 0 is used.
        For i = 0 To NoElement
            If ele(i).Name = "Hflag" Then iEleH1 = i
        Next

        iEleL1 = ele(iEleH1).L1
        iEleL2 = ele(iEleH1).L2
        iEleL3 = ele(iEleH1).L3

        ' The reciprocal is written back into the shared zy, so a second call on the same zy flips
        ' it back. Example: x22 = 0.5+j0 becomes 2+j0, and the output element gets an impedance of
        ' 2.
        zy.x22 = 1 / zy.x22

        ' New elements go to indices NoElement+1 through NoElement+3, so the array must already
        ' have room for them.
        iEleS = NoElement
        Dim szLine As String

        szLine = Str(iEleL1) & "  " & Str(iVoltageNode1) & "  Z " & com2String(zy.x11)
        Debug.Print(" H11= " & szLine)
        aParseEleString(szLine, ele(iEleS + 1))

        szLine = Str(iEleL2) & "  " & Str(iEleL3) & "  Z " & com2String(zy.x22)
        Debug.Print(" H22= " & szLine)
        aParseEleString(szLine, ele(iEleS + 2))

        szLine = Str(iVoltageNode1) & "  " & Str(iEleL3) & "  Vcvs  " & com2String(zy.x12)
        ' Str of a non-negative integer begins with a space, and that space separates the gain
        ' text from the controlling node pair.
        szLine = szLine & Str(iEleL2) & "  " & Str(iEleL3)
        Debug.Print(" Vcvs1= " & szLine)
        aParseEleString(szLine, ele(iEleS + 3))

        szLine = Str(iEleL2) & "  " & Str(iEleL3) & "  Cccs  " & com2String(zy.x21)
        szLine = szLine & Str(iEleL1) & "  " & Str(iVoltageNode1) & " Z " & com2String(zy.x11)
        Debug.Print(" Cccs2= " & szLine)
        ' The Cccs reuses the Hflag slot, so the marker element leaves the circuit; its
        ' controlling branch is named by the same nodes and x11 as element iEleS+1.
        aParseEleString(szLine, ele(iEleH1))


        ' Only three are added, because the fourth element took over an existing slot.
        NoElement = NoElement + 3

        comThevenin()
    End Sub

    ''' <summary>
    ''' Admittance equivalent: both diagonal entries become impedances from a port node to L3. Each
    ''' port also gets a current-controlled voltage source across the same nodes, controlled by the
    ''' current through the other port's impedance.
    ''' </summary>
    Public Sub comYflag()
        Debug.Print(" ======= begin   Yflag  ======  need to check")

        Dim iEleY1 As Integer
        Dim iEleL1 As Integer
        Dim iEleL2 As Integer
        Dim iEleL3 As Integer

        Dim iEleS As Integer

        Dim iVoltageNode1 As Integer
        Dim iVoltageNode2 As Integer
        Dim i As Integer

        iVoltageNode1 = 4111
        iVoltageNode2 = 4122

        For i = 0 To NoElement
            ele(i).NameBack = ele(i).Name
            ele(i).ValueBack = ele(i).Value
        Next

        ' As in comHflag, the last element named Yflag wins, and element 0 is used when none
        ' exists.
        For i = 0 To NoElement
            If ele(i).Name = "Yflag" Then iEleY1 = i
        Next

        iEleL1 = ele(iEleY1).L1
        iEleL2 = ele(iEleY1).L2
        iEleL3 = ele(iEleY1).L3

        ' Both diagonals are inverted in place in the shared zy; for example x11 = 4+j0 gives an
        ' impedance of 0.25.
        zy.x22 = 1 / zy.x22
        zy.x11 = 1 / zy.x11

        iEleS = NoElement
        Dim szLine As String

        szLine = Str(iEleL1) & "  " & Str(iEleL3) & "  Z " & com2String(zy.x11)
        Debug.Print(" Z11= " & szLine)
        aParseEleString(szLine, ele(iEleS + 1))

        szLine = Str(iEleL2) & "  " & Str(iEleL3) & "  Z " & com2String(zy.x22)
        Debug.Print(" Z22= " & szLine)
        aParseEleString(szLine, ele(iEleS + 2))

        ' The controlling branch text repeats the already inverted x22, so it describes the same
        ' element as iEleS+2.
        szLine = Str(iEleL1) & "  " & Str(iEleL3) & "  Ccvs  " & com2String(zy.x12)
        szLine = szLine & Str(iEleL2) & "  " & Str(iEleL3) & " Z " & com2String(zy.x22)
        Debug.Print(" Ccvs1= " & szLine)
        aParseEleString(szLine, ele(iEleS + 3))

        szLine = Str(iEleL2) & "  " & Str(iEleL3) & "  Ccvs  " & com2String(zy.x21)
        szLine = szLine & Str(iEleL1) & "  " & Str(iEleL3) & " Z " & com2String(zy.x11)
        Debug.Print(" Ccvs2= " & szLine)
        ' The second source overwrites the Yflag slot, and its controlling text matches element
        ' iEleS+1.
        aParseEleString(szLine, ele(iEleY1))


        NoElement = NoElement + 3

        comNodeAnalysisSuperpositionSource()
    End Sub

    ''' <summary>
    ''' Impedance equivalent with no inversion. Each port is a series impedance to its own extra
    ''' node (4011 or 4022), followed by a current-controlled voltage source to L3 that is
    ''' controlled by the current through the other port's series impedance.
    ''' </summary>
    Public Sub comZflag()
        Debug.Print(" ======= begin   Zflag  ====== ")

        Dim iEleZ1 As Integer
        Dim iEleL1 As Integer
        Dim iEleL2 As Integer
        Dim iEleL3 As Integer

        Dim iEleS As Integer

        Dim iVoltageNode1 As Integer
        Dim iVoltageNode2 As Integer
        Dim i As Integer

        iVoltageNode1 = 4011
        iVoltageNode2 = 4022

        For i = 0 To NoElement
            ele(i).NameBack = ele(i).Name
            ele(i).ValueBack = ele(i).Value
        Next

        For i = 0 To NoElement
            If ele(i).Name = "Zflag" Then iEleZ1 = i
        Next

        iEleL1 = ele(iEleZ1).L1
        iEleL2 = ele(iEleZ1).L2
        iEleL3 = ele(iEleZ1).L3

        iEleS = NoElement
        Dim szLine As String

        szLine = Str(iEleL1) & "  " & Str(iVoltageNode1) & "  Z " & com2String(zy.x11)
        Debug.Print(" Z11= " & szLine)
        aParseEleString(szLine, ele(iEleS + 1))

        szLine = Str(iEleL2) & "  " & Str(iVoltageNode2) & "  Z " & com2String(zy.x22)
        Debug.Print(" Z22= " & szLine)
        aParseEleString(szLine, ele(iEleS + 2))

        ' Ccvs1 runs from 4011 to L3 with gain x12, controlled by the L2–4022 branch that carries
        ' x22.
        szLine = Str(iVoltageNode1) & "  " & Str(iEleL3) & "  Ccvs  " & com2String(zy.x12)
        szLine = szLine & Str(iEleL2) & "  " & Str(iVoltageNode2) & " Z " & com2String(zy.x22)
        Debug.Print(" Ccvs1= " & szLine)
        aParseEleString(szLine, ele(iEleS + 3))

        ' Ccvs2 takes over the Zflag slot and is controlled by the L1–4011 branch that carries
        ' x11.
        szLine = Str(iVoltageNode2) & "  " & Str(iEleL3) & "  Ccvs  " & com2String(zy.x21)
        szLine = szLine & Str(iEleL1) & "  " & Str(iVoltageNode1) & " Z " & com2String(zy.x11)
        Debug.Print(" Ccvs2= " & szLine)
        aParseEleString(szLine, ele(iEleZ1))


        NoElement = NoElement + 3

        comNodeAnalysisSuperpositionSource()
    End Sub

    ''' <summary>
    ''' I2 is the driven port in both runs. In the first, I1 is a zero current source (open), giving
    ''' i11 = V2/V1 and i21 = I2/V1. In the second, I1 is a zero voltage source (short), giving i12
    ''' = V2/I1 and i22 = I2/I1.
    ''' </summary>
    Public Sub comIparameter()
        Debug.Print(" ======= begin   Iparameter  ======  need to check")

        Dim iEleI1 As Integer
        Dim iEleI2 As Integer
        Dim vTwoPorts As TwoPortsParameter
        Dim i As Integer

        '===========set Sources value and frequency

        For i = 0 To NoElement
            ele(i).NameBack = ele(i).Name
            ele(i).ValueBack = ele(i).Value
        Next


        For i = 0 To NoElement
            If ele(i).Name = "I1" Then
                iEleI1 = i
            End If

            If ele(i).Name = "I2" Then
                iEleI2 = i
            End If
        Next

        ' The name selects the source kind and comDecodeSin loads the sinusoid into the driven
        ' element; a zero Value leaves the other port as an idle source.
        ele(iEleI2).Name = "acV"
        comDecodeSin("1cos(1t)", ele(iEleI2))
        ele(iEleI1).Name = "acI"
        ele(iEleI1).Value = 0

        ' The solver reads Omega and SourceName as shared state, so both must be set from the
        ' driven element before each comSolveBegin.
        Omega = ele(iEleI2).Omega
        SourceName = ele(iEleI2).Name
        comSolveBegin(iEleI2)
        vTwoPorts.i11 = ele(iEleI2).VDropComplex32 / ele(iEleI1).VDropComplex32
        vTwoPorts.i21 = ele(iEleI2).CComplex32 / ele(iEleI1).VDropComplex32

        ele(iEleI2).Name = "acV"
        ' The driven source is decoded again so both runs use the same excitation; only the
        ' passive port changes kind.
        comDecodeSin("1cos(1t)", ele(iEleI2))
        ele(iEleI1).Name = "acV"
        ele(iEleI1).Value = 0
        Omega = ele(iEleI2).Omega
        SourceName = ele(iEleI2).Name
        comSolveBegin(iEleI2)
        vTwoPorts.i12 = ele(iEleI2).VDropComplex32 / ele(iEleI1).CComplex32
        vTwoPorts.i22 = ele(iEleI2).CComplex32 / ele(iEleI1).CComplex32

        Debug.Print(RecAndPolar("i11 : ", vTwoPorts.i11))
        Debug.Print(RecAndPolar("i12 : ", vTwoPorts.i12))
        Debug.Print(RecAndPolar("i21 : ", vTwoPorts.i21))
        Debug.Print(RecAndPolar("i22 : ", vTwoPorts.i22))
    End Sub

    ''' <summary>
    ''' First run: T1 is driven and T2 is open, giving t11 = V1/V2 and t21 = I1/V2. Second run: T2
    ''' is shorted, giving t12 = -V1/I2 and t22 = -I1/I2. Example: 1 V in with 0.5 V at the open
    ''' port gives t11 = 2.
    ''' </summary>
    Public Sub comTparameter()
        Debug.Print(" ======= begin   Tparameter  ======  ")

        Dim iEleT1 As Integer
        Dim iEleT2 As Integer
        Dim vTwoPorts As TwoPortsParameter

        '===========set Sources value and frequency

        For i = 0 To NoElement
            ele(i).NameBack = ele(i).Name
            ele(i).ValueBack = ele(i).Value
        Next


        For i = 0 To NoElement
            If ele(i).Name = "T1" Then
                iEleT1 = i
            End If

            If ele(i).Name = "T2" Then
                iEleT2 = i
            End If
        Next

        ele(iEleT1).Name = "acV"
        comDecodeSin("1cos(1t)", ele(iEleT1))
        ele(iEleT2).Name = "acI"
        ele(iEleT2).Value = 0

        Omega = ele(iEleT1).Omega
        SourceName = ele(iEleT1).Name
        comSolveBegin(iEleT1)
        vTwoPorts.t11 = ele(iEleT1).VDropComplex32 / ele(iEleT2).VDropComplex32
        vTwoPorts.t21 = ele(iEleT1).CComplex32 / ele(iEleT2).VDropComplex32

        ele(iEleT1).Name = "acV"
        comDecodeSin("1cos(1t)", ele(iEleT1))
        ele(iEleT2).Name = "acV"
        ele(iEleT2).Value = 0

        Omega = ele(iEleT1).Omega
        SourceName = ele(iEleT1).Name
        comSolveBegin(iEleT1)
        ' Only the shorted-output ratios carry a minus sign; the open-output ratios above have
        ' none.
        vTwoPorts.t12 = -ele(iEleT1).VDropComplex32 / ele(iEleT2).CComplex32
        vTwoPorts.t22 = -ele(iEleT1).CComplex32 / ele(iEleT2).CComplex32

        Debug.Print(RecAndPolar("t11 : ", vTwoPorts.t11))
        Debug.Print(RecAndPolar("t12 : ", vTwoPorts.t12))
        Debug.Print(RecAndPolar("t21 : ", vTwoPorts.t21))
        Debug.Print(RecAndPolar("t22 : ", vTwoPorts.t22))
    End Sub

    ''' <summary>
    ''' First run: G1 is a driven voltage source and G2 is open, giving g11 = I1/V1 and g21 = V2/V1.
    ''' Second run: G2 becomes a driven current source and G1 a zero voltage source, giving g12 =
    ''' I1/I2 and g22 = V2/I2.
    ''' </summary>
    Public Sub comGparameter()
        Debug.Print(" ======= begin   Gparameter  ====== need to check ")

        Dim iEleG1 As Integer
        Dim iEleG2 As Integer
        Dim vTwoPorts As TwoPortsParameter

        '===========set Sources value and frequency

        For i = 0 To NoElement
            ele(i).NameBack = ele(i).Name
            ele(i).ValueBack = ele(i).Value
        Next


        For i = 0 To NoElement
            If ele(i).Name = "G1" Then
                iEleG1 = i
            End If

            If ele(i).Name = "G2" Then
                iEleG2 = i
            End If
        Next

        ele(iEleG1).Name = "acV"
        comDecodeSin("1cos(1t)", ele(iEleG1))
        ele(iEleG2).Name = "acI"
        ele(iEleG2).Value = 0

        Omega = ele(iEleG1).Omega
        SourceName = ele(iEleG1).Name
        comSolveBegin(iEleG1)
        vTwoPorts.g11 = ele(iEleG1).CComplex32 / ele(iEleG1).VDropComplex32
        vTwoPorts.g21 = ele(iEleG2).VDropComplex32 / ele(iEleG1).VDropComplex32


        ele(iEleG2).Name = "acI"
        comDecodeSin("1cos(1t)", ele(iEleG2))
        ele(iEleG1).Name = "acV"
        ele(iEleG1).Value = 0

        Omega = ele(iEleG2).Omega
        SourceName = ele(iEleG2).Name
        comSolveBegin(iEleG2)
        vTwoPorts.g12 = ele(iEleG1).CComplex32 / ele(iEleG2).CComplex32
        vTwoPorts.g22 = ele(iEleG2).VDropComplex32 / ele(iEleG2).CComplex32


        Debug.Print(RecAndPolar("g11 : ", vTwoPorts.g11))
        Debug.Print(RecAndPolar("g12 : ", vTwoPorts.g12))
        Debug.Print(RecAndPolar("g21 : ", vTwoPorts.g21))
        Debug.Print(RecAndPolar("g22 : ", vTwoPorts.g22))
    End Sub

    ''' <summary>
    ''' First run: H1 is a driven current source and H2 is shorted, giving h11 = -V1/I1 and h21 =
    ''' I2/I1. Second run: H2 is a driven voltage source and H1 is open, giving h12 = -V1/V2 and h22
    ''' = I2/V2.
    ''' </summary>
    Public Sub comHparameter()
        Debug.Print(" ======= begin   Hparameter  ====== ")

        Dim iEleH1 As Integer
        Dim iEleH2 As Integer
        Dim vTwoPorts As TwoPortsParameter

        '===========set Sources value and frequency

        For i = 0 To NoElement
            ele(i).NameBack = ele(i).Name
            ele(i).ValueBack = ele(i).Value
        Next


        For i = 0 To NoElement
            If ele(i).Name = "H1" Then
                iEleH1 = i
            End If

            If ele(i).Name = "H2" Then
                iEleH2 = i
            End If
        Next

        ele(iEleH1).Name = "acI"
        comDecodeSin("1cos(1t)", ele(iEleH1))
        ele(iEleH2).Name = "acV"
        ele(iEleH2).Value = 0

        Omega = ele(iEleH1).Omega
        SourceName = ele(iEleH1).Name
        comSolveBegin(iEleH1)
        ' In this method only the ratios that put H1's voltage drop on top carry a minus sign.
        vTwoPorts.h11 = -ele(iEleH1).VDropComplex32 / ele(iEleH1).CComplex32
        vTwoPorts.h21 = ele(iEleH2).CComplex32 / ele(iEleH1).CComplex32

        ele(iEleH2).Name = "acV"
        comDecodeSin("1cos(1t)", ele(iEleH2))
        ele(iEleH1).Name = "acI"
        ele(iEleH1).Value = 0

        Omega = ele(iEleH2).Omega
        SourceName = ele(iEleH2).Name
        comSolveBegin(iEleH2)
        vTwoPorts.h12 = -ele(iEleH1).VDropComplex32 / ele(iEleH2).VDropComplex32
        vTwoPorts.h22 = ele(iEleH2).CComplex32 / ele(iEleH2).VDropComplex32


        Debug.Print(RecAndPolar("h11 : ", vTwoPorts.h11))
        Debug.Print(RecAndPolar("h12 : ", vTwoPorts.h12))
        Debug.Print(RecAndPolar("h21 : ", vTwoPorts.h21))
        Debug.Print(RecAndPolar("h22 : ", vTwoPorts.h22))

    End Sub

    ''' <summary>
    ''' Z1 is driven and Z2 is open, giving z11 = V1/I1 and z21 = V2/I1; then the roles swap for z12
    ''' and z22. The drive size cancels, so 1 V with I1 = 0.5 gives z11 = 2.
    ''' </summary>
    Public Sub comZparameter()
        Debug.Print(" ======= begin   Yparameter  ====== ")

        Dim iEleZ1 As Integer
        Dim iEleZ2 As Integer
        Dim vTwoPorts As TwoPortsParameter

        '===========set Sources value and frequency

        For i = 0 To NoElement
            ele(i).NameBack = ele(i).Name
            ele(i).ValueBack = ele(i).Value
        Next


        For i = 0 To NoElement
            If ele(i).Name = "Z1" Then
                iEleZ1 = i
            End If

            If ele(i).Name = "Z2" Then
                iEleZ2 = i
            End If
        Next

        ele(iEleZ1).Name = "acV"
        comDecodeSin("1cos(1t)", ele(iEleZ1))
        ele(iEleZ2).Name = "acI"
        ele(iEleZ2).Value = 0

        Omega = ele(iEleZ1).Omega
        SourceName = ele(iEleZ1).Name
        comSolveBegin(iEleZ1)
        ' This run uses no sign change, unlike the driven-port ratios in comYparameter and
        ' comHparameter.
        vTwoPorts.z11 = ele(iEleZ1).VDropComplex32 / ele(iEleZ1).CComplex32
        vTwoPorts.z21 = ele(iEleZ2).VDropComplex32 / ele(iEleZ1).CComplex32

        ele(iEleZ2).Name = "acV"
        comDecodeSin("1cos(1t)", ele(iEleZ2))
        ele(iEleZ1).Name = "acI"
        ele(iEleZ1).Value = 0

        Omega = ele(iEleZ2).Omega
        SourceName = ele(iEleZ2).Name
        comSolveBegin(iEleZ2)
        vTwoPorts.z12 = ele(iEleZ1).VDropComplex32 / ele(iEleZ2).CComplex32
        vTwoPorts.z22 = ele(iEleZ2).VDropComplex32 / ele(iEleZ2).CComplex32


        Debug.Print(RecAndPolar("z11 : ", vTwoPorts.z11))
        Debug.Print(RecAndPolar("z12 : ", vTwoPorts.z12))
        Debug.Print(RecAndPolar("z21 : ", vTwoPorts.z21))
        Debug.Print(RecAndPolar("z22 : ", vTwoPorts.z22))

    End Sub

    ''' <summary>
    ''' Y1 is a driven current source and Y2 is shorted, giving y11 = -I1/V1 and y21 = I2/V1; then
    ''' the roles swap. Only the driven-port self terms are negated.
    ''' </summary>
    Public Sub comYparameter()
        Debug.Print(" ======= begin   Zparameter  ====== ")

        Dim iEleY1 As Integer
        Dim iEleY2 As Integer
        Dim vTwoPorts As TwoPortsParameter

        '===========set Sources value and frequency

        For i = 0 To NoElement
            ele(i).NameBack = ele(i).Name
            ele(i).ValueBack = ele(i).Value
        Next


        For i = 0 To NoElement
            If ele(i).Name = "Y1" Then
                iEleY1 = i
            End If

            If ele(i).Name = "Y2" Then
                iEleY2 = i
            End If
        Next

        ele(iEleY1).Name = "acI"
        comDecodeSin("1cos(1t)", ele(iEleY1))
        ele(iEleY2).Name = "acV"
        ele(iEleY2).Value = 0

        Omega = ele(iEleY1).Omega
        SourceName = ele(iEleY1).Name
        comSolveBegin(iEleY1)
        vTwoPorts.y11 = -ele(iEleY1).CComplex32 / ele(iEleY1).VDropComplex32
        vTwoPorts.y21 = ele(iEleY2).CComplex32 / ele(iEleY1).VDropComplex32

        ele(iEleY2).Name = "acI"
        comDecodeSin("1cos(1t)", ele(iEleY2))
        ele(iEleY1).Name = "acV"
        ele(iEleY1).Value = 0

        Omega = ele(iEleY2).Omega
        SourceName = ele(iEleY2).Name
        comSolveBegin(iEleY2)
        vTwoPorts.y12 = ele(iEleY1).CComplex32 / ele(iEleY2).VDropComplex32
        vTwoPorts.y22 = -ele(iEleY2).CComplex32 / ele(iEleY2).VDropComplex32

        Debug.Print(RecAndPolar("y11 : ", vTwoPorts.y11))
        Debug.Print(RecAndPolar("y12 : ", vTwoPorts.y12))
        Debug.Print(RecAndPolar("y21 : ", vTwoPorts.y21))
        Debug.Print(RecAndPolar("y22 : ", vTwoPorts.y22))
    End Sub
    ''' <summary>
    ''' Writes the real part, then +j or -j, then the magnitude of the imaginary part, with the
    ''' spaces added by Str trimmed away. Examples: 3-4i gives "3-j4" and 3+0i gives "3+j0". The
    ''' result is pasted straight into element lines, so the format has to stay one that
    ''' aParseEleString reads.
    ''' </summary>
    Public Function com2String(ByVal a As Complex32) As String
        Dim szBack As String = ""
        If (Val(a.Imaginary) < 0) Then
            szBack = Trim(Str(a.Real)) & "-j" & Trim$(Str(Math.Abs(a.Imaginary)))
        Else
            szBack = Trim$(Str(a.Real)) & "+j" & Trim$(Str(a.Imaginary))
        End If
        Return szBack
    End Function

    ''' <summary>
    ''' Runs one full solve for the driven element iEle: convert it to complex form, rebuild the
    ''' node and element tables, then run node analysis. The parameter methods read VDropComplex32
    ''' and CComplex32 right after this returns.
    ''' </summary>
    Private Sub comSolveBegin(ByVal iEle As Integer)
        Call comVIRLC2complex(iEle, False)
        comInitialNodeAndElement()
        comNodeAnalysis()
    End Sub

End Class
