' Declares the program's global storage as public module fields, along with the structures and
' enums those fields use. That storage is a component table, node and element tables for plotting,
' page and plot records, a record of counters and flags, and two enums of integer codes. Because
' these are Module members, any code in the project can reach them without qualification, and
' nothing here orders who writes first. Each record type is a Structure, so reading an array
' element into a local gives a copy that must be stored back by index. Option Strict Off lets
' String fields holding numbers convert implicitly, which fails only at run time on non-numeric
' text.
Option Strict Off
Module PlotDeclare
    Public PPNo As Integer
    ''' <summary>
    ''' Declared without bounds, so it is Nothing until some code ReDims it, and indexing it before
    ''' that throws NullReferenceException.
    ''' </summary>
    Public ppF() As PointF

    ''' <summary>
    ''' A fresh instance has Nothing in every String field, 0 in every number and False in every
    ''' flag, so a page made with a plain Dim holds no usable settings until each field is assigned.
    ''' </summary>
    Structure pppage
        Public resStr1 As String
        Public resStr2 As String
        Public resStr3 As String
        Public resStr4 As String
        Public resStr5 As String
        Public width As Integer
        Public height As Integer
        Public PointX As Integer
        Public PointY As Integer
        Public NodeChooseItemsNo As Integer
        Public LineChooseItemsNo As Integer
        Public Zoom As Integer
        Public PageColorR As Integer
        Public PageColorG As Integer
        Public PageColorB As Integer
        Public CompAll As Integer

        Public LineAll As Integer
        Public LinePointAll As Integer

        Public CompTempNo As Integer
        Public LineTempNo As Integer
        Public LinePointTempNo As Integer

        Public resint1 As Integer
        Public resint2 As Integer
        Public resint3 As Integer
        Public resint4 As Integer

        ''' <summary>
        ''' These four are Single, while width, height, PointX and PointY above are Integer; with
        ''' Option Strict Off, a Single assigned to an Integer field is rounded silently with halves
        ''' going to the nearest even number, so 2.5 becomes 2.
        ''' </summary>
        Public BlockGroupX1 As Single
        Public BlockGroupY1 As Single
        Public BlockGroupX2 As Single
        Public BlockGroupY2 As Single


        Public resSingle5 As Single
        Public resSingle6 As Single
        Public resSingle7 As Single
        Public resSingle8 As Single
        Public resSingle9 As Single
        Public resSingle10 As Single

        Public MousePosition As Boolean
        Public MeshLines As Boolean
        Public ConnectionPoint As Boolean
        Public LabelPoint As Boolean

        Public Changable As Boolean
        Public Deletable As Boolean
        Public GroupWait As Boolean
        Public LineUp As Boolean

        Public resB9 As Boolean
        Public resB10 As Boolean
        Public resB11 As Boolean
        Public resB12 As Boolean
        Public resB13 As Boolean
        Public resB14 As Boolean
        Public resB15 As Boolean
        Public resB16 As Boolean
        Public resB17 As Boolean
        Public resB18 As Boolean
        Public resB19 As Boolean
        Public resB20 As Boolean

    End Structure
    ''' <summary>
    ''' Element type of suComp. Frequency, Amplitude, Gain, Duty, Value, αac, βac, hFE and hFB are
    ''' all Strings, so arithmetic on them relies on implicit conversion, which throws
    ''' InvalidCastException for text such as an empty string.
    ''' </summary>
    Structure JouComponents
        Public Ground As Boolean
        Public Occupied As Boolean
        Public Moveable As Boolean
        Public Name As String
        Public TypeName As String
        Public Rotation As String
        Public PhaseLag As String
        Public Frequency As String
        Public Amplitude As String
        Public Gain As String
        Public Duty As String
        Public SubType As String
        Public LabelType As String
        Public Text As String
        Public Value As String

        Public ValueText As String
        Public ValueInI As String
        ''' <summary>
        ''' Coordinates are separate Single fields C1 to C9, declared in three blocks (C1–C5, C6–C7,
        ''' C8–C9); they are not an array, so code cannot loop over them by index and must read or
        ''' write each pair by name.
        ''' </summary>
        Public C1x As Single
        Public C1y As Single
        Public C2x As Single
        Public C2y As Single
        Public C3x As Single
        Public C3y As Single

        Public C4x As Single
        Public C4y As Single
        Public C5x As Single
        Public C5y As Single



        Public ConnectionP As Integer
        Public Cx As Single
        Public Cy As Single
        ''' <summary>
        ''' An unset Color holds Color.Empty, whose alpha is 0, so a Pen or Brush made from a
        ''' component whose colours were never assigned draws nothing visible.
        ''' </summary>
        Public ColorSymbol As Color
        Public ColorValue As Color
        Public ColorLabel As Color
        Public Information As Integer


        Public size As Integer

        Public SymbolSwitch As Single

        Public Leg As Single

        Public C6x As Single
        Public C6y As Single
        Public C7x As Single
        Public C7y As Single
        Public TrigerType As Single
        Public Xinf As Single

        Public Yinf As Single
        Public LengthOfLeg As Single
        Public Group As Boolean
        Public ResB2 As Boolean

        Public ResB3 As Boolean
        Public ResB4 As Boolean
        Public ResB5 As Boolean
        Public ResB6 As Boolean
        Public ResB7 As Boolean
        Public ResB8 As Boolean
        Public ResB9 As Boolean
        Public ResB10 As Boolean
        Public αac As String
        Public βac As String
        Public hFE As String
        Public hFB As String
        Public DiodeType As String
        Public ICBBRLBTLabel As String
        Public ICBBLegsNo As String

        Public ICBBWidthHeight As String

        Public ICBBLegType As String
        Public SourceRelative As String

        Public regs1 As String
        Public regs2 As String
        Public regs3 As String
        Public regs4 As String
        Public regs5 As String
        Public regs6 As String
        Public regs7 As String
        Public regs8 As String
        Public regs9 As String
        Public regs10 As String
        Public regs11 As String
        Public regs12 As String
        Public regs13 As String
        Public regs14 As String
        Public regs15 As String
        Public regs16 As String
        Public regs17 As String
        Public regs18 As String
        Public regs19 As String
        Public regs20 As String

        Public C8x As Single
        Public C8y As Single
        Public C9x As Single
        Public C9y As Single

        Public TypeFlowWaterNo As Integer
        Public TypeNo As Integer
        Public Period As String
        Public C1No As Integer
        Public C2No As Integer
        Public C3No As Integer

        Public GBcpShow As Boolean
        Public CpNo As Integer
        Public CpLabel1 As String
        Public CpLabel2 As String


        Public resint1 As Integer
        Public resint2 As Integer
        Public resint3 As Integer
        Public resint4 As Integer
        Public resint5 As Integer
        Public Mark As String
        Public MarkStore As String

        Public ActiveCheck As Boolean

        Public Shift1 As Boolean
        Public Shift2 As Boolean

        Public ShiftX1 As Single
        Public ShiftX2 As Single
        Public ShiftY1 As Single
        Public ShiftY2 As Single

        Public Circuit As Boolean

        Public CircuitNo As Integer

        Public CircuitNoLeg1 As Integer
        Public CircuitNoleg2 As Integer


        Public VIcpMark As String
    End Structure

    ''' <summary>
    ''' x, y, selfC1, selfC2 and eleNo are Strings while Ox, Oy and Width are Integers. PlotType
    ''' defaults to suCType.L because that member is 0, so an unfilled PlotNode slot looks like an L
    ''' entry rather than suCType.None.
    ''' </summary>
    Structure PlotNodeInformation
        Public x As String
        Public y As String
        Public selfC1 As String
        Public selfC2 As String
        Public eleNo As String

        Public PlotType As suCType
        Public Label As Integer
        Public ConnNo As Integer
        Public Width As Integer
        Public Ox As Integer
        Public Oy As Integer

    End Structure

    ''' <summary>
    ''' As with nodes, an unfilled slot has PlotType suCType.L, Pcolor Color.Empty, Rotate 0 and all
    ''' six L/cNo integers 0; Rotate is the only Double here.
    ''' </summary>
    Structure PlotEleInformation
        Public PlotType As suCType
        Public L1 As Integer
        Public cNo1 As Integer
        Public L2 As Integer
        Public cNo2 As Integer
        Public L3 As Integer
        Public cNo3 As Integer
        Public Pcolor As Color
        Public Width As Integer
        Public Rotate As Double


    End Structure

    ''' <summary>
    ''' Positions and move amounts are Double, text offsets are Integer and Sp is a Point; the Focus
    ''' flags are independent Booleans, so nothing in the type stops several of them being True at
    ''' once.
    ''' </summary>
    Structure PlotInformation
        Public Ox As Double
        Public Oy As Double
        Public dx As Double
        Public dy As Double
        Public ddx As Double
        Public ddy As Double
        Public PlotYN As Boolean
        Public circleR As Integer
        Public FocusColor As Color
        Public Color As Color
        Public FocusNode As Boolean
        Public FocusEle As Boolean

        Public FocusText As Boolean
        Public FocusLine As Boolean
        Public FocusCircuit As Boolean
        Public xyTFocus As Boolean
        Public FocusBode As Boolean

        Public FocusBodeNo As Integer
        Public Node As Integer
        Public NodeiNo As Integer
        Public EleNo As Integer
        Public EleInnerP As Integer
        Public textX As Integer
        Public textY As Integer
        Public textXdx As Integer
        Public textYdy As Integer
        Public fixX As Double
        Public fixY As Double
        Public MoveX As Double
        Public MoveY As Double
        Public fixselfC As Double
        Public MoveselfC As Double
        Public Sp As Point
        Public NodeMark As Integer
        Public ResultText As Integer
        Public AfterActivated As Boolean
        Public PlotNodeAndElement As Boolean
        Public TNo As Integer
        Public CalculateType As CircuitType

        Public ShortCircuit As Boolean


    End Structure
    ''' <summary>
    ''' Several coordinates sit beside a matching flag, for example BingoConnectionX with
    ''' BingoConnectionXact; the type does not tie them together, so setting one never updates the
    ''' other.
    ''' </summary>
    Structure TotalNo
        Public CopyX1 As Single
        Public CopyY1 As Single
        Public CopyX2 As Single
        Public CopyY2 As Single
        Public CopyXc As Single
        Public CopyYc As Single
        Public CopyfixPx As Single
        Public CopyfixPy As Single
        Public PlotNodeVoltageAnalysis As Boolean
        Public PlotZVIanalyze As Boolean
        Public PlotZVIanalyzeResult As Boolean

        Public SmallCircleR As Integer

        Public TypeIDTemp As Integer

        Public CompLineUpX As Integer
        Public CompLineUpY As Integer
        Public CompLineUpXyn As Boolean
        Public CompLineUpYyn As Boolean


        Public LineMovePointNo As Integer
        Public LineMoveFocusX As Integer
        Public LineMoveFocusY As Integer
        Public LineMoveFocusXTF As Boolean
        Public LineMoveFocusYTF As Boolean


        Public WireAct As Boolean
        Public ComponentsTempX As Single
        Public ComponentsTempY As Single
        Public ComponentsTempXAct As Boolean
        Public ComponentsTempYAct As Boolean
        Public LineNoPOnLine As Integer
        Public WireStep As Integer
        Public LineAct As Boolean
        Public LineStep As Integer

        Public GBcp1 As Integer
        Public GBcp2 As Integer
        Public GBcp3 As Integer
        Public GBcp4 As Integer
        Public GBcp5 As Integer


        Public LineCheckX As Single
        Public LineCheckY As Single
        Public StatusAct As Integer
        Public StatusLineNewStep As Integer

        Public MousePositionCheckX As Single
        Public MousePositionCheckY As Single
        Public CompActing As Integer
        Public BingoConnectionX As Single
        Public BingoConnectionY As Single
        Public BingoConnectionXact As Boolean
        Public BingoConnectionYact As Boolean
        Public BingoLineX As Single
        Public BingoLineY As Single
        Public BingoLineXAct As Boolean
        Public BingoLineYAct As Boolean
        Public LineNewSwitch As Boolean

        Public ComponentsModifyNo As Integer
        Public BlockMouseMove As Boolean
        Public BlockNameText As Boolean
        Public BlockMoveLabel As Boolean
        Public BlockAll As Boolean
        Public BlockGroup As Boolean
        Public BlockMoveLineLabel As Boolean
        Public BlockGroupStep As Integer


        Public ComponentsFly As Boolean
        Public PlotCompNo As Integer
        Public CreatNo As Integer
        Public ComponentExist As Boolean

        Public TempFWNo As Integer

        Public ICBBNameLegType As Boolean

        Public ICBBNameLegTypeNoComp As Integer

        Public ICBBNameLegTypeNoPoint As Integer

        Public PlotLineNo As Integer

    End Structure

    ''' <summary>
    ''' Members without an initializer take the previous value plus one, so values follow the
    ''' explicit anchors: L to LI are 0–8, ac = 10 leaves 9 unused and makes Current 11, and Diode
    ''' to Block are 12–15. Declaration order does not affect values: Terminal (98) before
    ''' Connection (99) and Arrow (102) after PNLabel (103) still give all distinct values.
    ''' </summary>
    Enum suCType
        L
        R
        C
        Ground
        Battery
        DC
        ControledSource
        CI
        LI
        ac = 10
        Current


        Diode = 12
        Z
        S
        Block
        PNP = 21
        NPN
        Cross = 31


        Amplifier = 39
        OpAmp741
        FlipFlop
        Latch

        Circle = 50
        Ellipse
        Rectangle
        Rhombus

        Lamp = 60
        Fuse
        CircuitBreaker
        Meter
        Burner
        RelayCoil
        Antenna

        ''' <summary>
        ''' These have no initializer, so they continue the run from Lamp = 60 through Antenna = 66
        ''' and become 67–70, rather than starting a block of their own.
        ''' </summary>
        TransformerBasic
        TransformerTapped
        TransformerMultipleWinding
        TransformerAuto

        Thevenin = 80
        Norton

        ''' <summary>
        ''' Gate is 85 and Switch 86, while XTAL is 88, so 87 is unused; BlackBoxIC follows at 89.
        ''' </summary>
        Gate = 85
        Switch
        XTAL = 88
        BlackBoxIC
        Connection = 99
        Terminal = 98

        Line = 100
        Label
        PNLabel = 103
        Arrow = 102

        ASignal = 130

        GroupOfSignals
        CombinedPoint = 199

        pMOS = 201
        nMOS
        CMOS

        ''' <summary>
        ''' GateBUF = 301 numbers the ten gate members 301 to 310, so GateTriState is 309 and
        ''' GateBUFNOT is 310.
        ''' </summary>
        GateBUF = 301
        GateNOT
        GateAND
        GateNAND
        GateOR
        GateNOR
        GateXOR
        GateXNOR
        GateTriState
        GateBUFNOT

        Figure = 400
        InitialCondition = 399
        ''' <summary>
        ''' suCType.None is 390, not 0, so a default-initialized suCType field reads as L and never
        ''' as None; InfKey.None (-1) is a separate member of a different enum.
        ''' </summary>
        None = 390
    End Enum

    ''' <summary>
    ''' PlotInformation is a Structure, so Dim p = PlotInf copies it and edits to p leave PlotInf
    ''' unchanged; fields must be updated on PlotInf itself.
    ''' </summary>
    Public PlotInf As PlotInformation

    ''' <summary>
    ''' Packs many unrelated groups of codes into one enum, and groups restart at 0 so values
    ''' repeat: DiodeRectifier, LegLong and TypeNormal are all 0. Compare a value only with members
    ''' of its own group, and note that ToString on a shared value may return the name of any member
    ''' holding it.
    ''' </summary>
    Public Enum InfKey

        'for Signal
        Signal_Same
        Signal_Uclock
        Signal_Lclock
        Signal_AllH
        Signal_AllL

        'for SignalPlotType5
        SignalPlotType_V = 0
        SignalPlotType_S

        'for ZImap
        PrintNV = 0
        Comptype

        'for LineStatus
        StatusNone = 0
        StatusLineNew
        ''' <summary>
        ''' Restarting at 0 here interleaves two sequences: StatusNone and StatusLineNewStepNone are
        ''' 0, StatusLineNew and StatusLineNewStep1 are 1, StatusLineNewStep2 and StatusLineModify
        ''' are 2, and StatusComponentsModify follows at 3.
        ''' </summary>
        StatusLineNewStepNone = 0
        StatusLineNewStep1
        StatusLineNewStep2
        StatusLineModify = 2
        StatusComponentsModify

        'for vc's v or c
        VCvoltage = 0
        VCcurrent

        'for PowerAC
        PoweracRectangle = 0
        PoweracSin
        PoweracTriangle

        'for PowerDC
        PowerDc
        PowerBattery
        PowerBatteryVar
        PowerCurrent
        PowerBatterySmall

        PowerVCVS
        PowerCCVS
        PowerVCCS
        PowerCCCS


        LabelNormal = 0
        LabelComponent
        LabelVariableConcerned
        LabelOneVariableConcerned
        LabelOthers
        LabelMultiLines

        LabelZVIAnalysis
        LabeVIRAnalysis

        'No Use former was for window control
        ControlDefault = 0
        Controlselect2Memory
        ControlMemory2select

        'For Diode
        DiodeRectifier = 0
        DiodeZener
        DiodeVaractor
        DiodeLED
        DiodePhotoDiode
        DiodeSchottky

        'for point
        TypeNormal = 0
        TypeVariable
        TypePN
        Symbol1 = 0
        Symbol2
        Symbol3

        'for Switch
        'with symbol
        SwitchSPST = 0
        SwitchSPDT
        SwitchNOPB
        SwitchNCPB
        SwitchDPST
        SwitchDPDT
        SwitchRotary
        'without symbol
        SwitchSPSTc
        SwitchSPSTtype2

        'for Traistor
        TransistorNormal = 0
        TransistorNormal2E
        TransistorSchottky
        TransistorSchottky2E


        'for Gate And
        ANDNormal = 0
        ANDOC
        ANDWiredAND

        'for Gate NAND
        NANDNormal = 0
        NANDOC

        'for Print Information Type
        printNone = 0
        PrintText
        PrintValue
        PrintTextValue
        PrintTMove
        PrintVMove
        PrintTVMove

        TriStateType1 = 0
        TriStateType2
        TriStateType3
        TriStateType4

        'for Legs
        Leg0 = 0
        Leg1
        Leg2
        Leg3
        Leg4
        Leg5
        Leg6
        Leg7
        Leg8

        'for MOS
        MOSJEFT = 0
        MOSDmosFET
        MOSEmosFET

        'for CMOS
        CMOSTGLS = 0  'Transmission Gate
        CMOSTG  'complingmentary with T appearance
        CMOSNOT
        CMOSNAND
        CMOSNOR

        'for Flip Flop
        FlipFlopSR = 0
        FlipFlopJK
        FlipFlopD
        FlipFlopT


        'for FF Triger Type
        FFTrigerP = 0
        FFTrigerN
        FFTrigerMS

        FFNone = 0
        FFP0
        FFP1
        FFC0
        FFC1
        FFP0C0
        FFP0C1
        FFP1C0
        FFP1C1

        ICBBLegNone = 0
        ICBBLegLine
        ICBBLegArrowInP
        ICBBLegArrowInN
        ICBBLegArrowOutP
        ICBBLegArrowOutN

        TextYBottomXRight = 0
        TextYBottomXCenter
        TextYBottomXLeft
        TextYCenterXRight
        TextYCenterXCenter
        TextYCenterXLeft
        TextYUpXRight
        TextYUpXCenter
        TextYUpXLeft
        ''' <summary>
        ''' After None = -1 the following members count up from it: StringUp is 0, StringDown is 1
        ''' and StringNormal is 2, the same value as the explicit Ellipse2 = 2.
        ''' </summary>
        None = -1

        StringUp
        StringDown
        StringNormal
        Ellipse2 = 2
        Ellipse4 = 4
        Ellipse8 = 8
        Ellipse16 = 16
        Ellipse32 = 32
        LineNoneArrow = 0
        LineHeadArrow
        LineTailArrow
        LineBothArrow
        LatchSR = 0
        LatchD
        MeterVoltmeter = 0
        MeterAmmeter
        MeterOhmmeter
        BasicTAirCore = 0
        BasicTFerriteCore
        BacisTIronCore
        BasicPhaseNone = 0
        BacisPhaseIn
        BasicPhaseOut
        Tapped0C = 0

        Tapped01
        Tapped02
        Tapped12
        AutoStepUp = 0
        AutoStepDown
        AutoVariable
        Mwinding2Primary = 0
        Mwinding2Parallel
        Mwinding2Series
        LWwire = 0
        LWline
        LWlinePN
        ccNn = 0
        ccNu
        ccNd
        ccUn
        ccUu
        ccUd
        ccDn
        ccDu
        ccDd
        ccSmall = 0
        ccBig
        BlackBoxNormal = 0
        BlackBoxColorMarker
        LegLong = 0
        LegShort

    End Enum

    Public TextN As PlotTextNumber
    Structure PlotTextNumber

        Public L1 As Integer
        Public L2 As Integer

        Public Name As Integer
        Public ValueText As Integer
        Public Current As Integer
        Public tCurrent As Integer
        Public pCurrent As Integer
        Public cCurrent As Integer

        Public Voltage As Integer
        Public tVoltage As Integer
        Public pVoltage As Integer
        Public cVoltage As Integer
        Public Power As Integer
        Public aPower As Integer
        Public cPower As Integer
        Public pPower As Integer
        Public qPower As Integer

    End Structure
    ''' <summary>
    ''' Module field initializers run in declaration order, so this is already 500 when suComp is
    ''' sized on the next line, and changing it later does not resize suComp. VB array bounds are
    ''' upper bounds, so suComp has 501 elements, indices 0–500.
    ''' </summary>
    Public DimsuComp As Integer = 500
    Public suComp(DimsuComp) As JouComponents
    Public StringSize As SizeF

    Public suNo As TotalNo

    ''' <summary>
    ''' An upper bound of 100 gives 101 Points, indices 0–100.
    ''' </summary>
    Public P(100) As Point
    Public PlotScale As Double = 2
    ''' <summary>
    ''' Bounds (3000, 2) give 3001 rows of three Singles each, with column indices 0–2.
    ''' </summary>
    Public PP(3000, 2) As Single   ' Vertices for the 3-D object
    ''' <summary>
    ''' Each array has 401 entries, indices 0–400, and every entry is 0.0 until filled.
    ''' </summary>
    Public sinI(400) As Double
    Public cosI(400) As Double

    ''' <summary>
    ''' Both tables have 101 slots, and the matching counters start at -1, one below the first index
    ''' 0.
    ''' </summary>
    Public PlotNode(100) As PlotNodeInformation
    Public PlotNodeNo As Integer = -1
    Public PlotNull As Integer = -999999979
    Public PlotEle(100) As PlotEleInformation
    Public PlotEleNo As Integer = -1
End Module
