''' <summary>
''' Declares the value types that describe how a plot is drawn. Enums cover axis scaling, plot
''' style, tick direction, brush kind, gradient direction and which sides carry axis lines.
''' Structures hold text styling, a single axis, a point series and a whole plot. They nest:
''' PlotAttributes holds two AxisAttribute values, a PointAttribute and a TextDrawType, and each
''' axis and point series embeds a TextDrawType of its own. Because all of them are Structures,
''' assigning one copies every field, while reference fields such as FontFamily still point at the
''' same objects.
''' </summary>
Friend Module ClassPlotBuffer

    Public Structure PointXYZ  'usefull for 3D Scale point structure
        Public x As Double
        Public y As Double
        Public z As Double
    End Structure

    ''' <summary>
    ''' The four members cover each pairing of Line and Log, naming the x axis first and the y axis
    ''' second.
    ''' </summary>
    Public Enum xyAxis '为了得到x,y轴合适的获取方式
        XLineYLine
        XLogYLine
        XLineYLog
        XLogYLog
    End Enum

    Public Enum Type     ' normally we can use five type option
        Point
        Line
        PointAndLine
        PointAndColumn
        Column
    End Enum

    Public Enum TickType
        Up
        Down
        Left
        Right
    End Enum

    Public Enum EnumBrush
        SolidBrush
        HatchBrush
        LinearGradientBrush
    End Enum

    ''' <summary>
    ''' The member order starts with Vertical, whereas System.Drawing.Drawing2D.LinearGradientMode
    ''' starts with Horizontal, so casting a value by number between the two swaps those two
    ''' directions.
    ''' </summary>
    Public Enum EnumLinerGradientMode
        Vertical
        Horizontal
        DiagonalForward
        DiagonalBackward
    End Enum

    Public Enum AxisXYs
        Up
        Down
        UpAndDown
        Left
        Right
        LeftAndRight
    End Enum

    Public Structure TextDrawType   ' define how to draw text ,
        ' string ,size (this can also be replaced by selectNo when VString="?", so font can be changed
        ' reference coordinate xy(upleft) and xdy(right down)
        Public Changable As Integer
        Public Text As String    ' this is just a label, when the VString="?", Text="Customer definition" SelectNo is the number of customer definition
        Public Size As Single
        Public TextRenderingHint As Integer

        Public distance As Integer
        Public x As Integer
        Public y As Integer
        Public SurroundLine As String
        Public VString As String
        Public Rotation As Single
        Public TempSingle As Single
        Public SelectNo As Integer
        Public xUL As Single
        Public yUL As Single
        Public xDR As Single
        Public yDR As Single
        Public Color As Drawing.Color
        Public FontStyle As FontStyle
        Public fontFamily As FontFamily

        Public BrushType As EnumBrush
        Public LinearGradientMode As EnumLinerGradientMode
        Public HatchStyle As Integer
        Public Transparency As Integer
        Public Color2 As Drawing.Color
    End Structure

    ''' <summary>
    ''' Settings for one axis; PlotAttributes carries one for x and one for y. AxisLines takes an
    ''' AxisXYs member, which names a single side or one of the pairs UpAndDown and LeftAndRight.
    ''' </summary>
    Public Structure AxisAttribute
        Public PlotLength As Single
        Public min As Single
        Public max As Single
        Public color As Color
        Public width As Integer
        Public TickB As Integer
        Public TickS As Integer
        Public TickType As TickType
        Public TickLength As Integer
        Public TickNumberDistance As Single
        Public Text As TextDrawType
        Public AxisLines As AxisXYs
        Public WithAxis As Boolean
        Public WithZeroLine As Boolean
    End Structure

    Public Structure PointAttribute
        Public Npoints As Integer
        Public xIndex As Integer
        Public yIndex As Integer
        Public colorPoint As Color
        Public colorLine As Color
        Public widthPoint As Integer
        Public widthLine As Integer
        Public PlotType As Type
        Public Text As TextDrawType
        Public TextYOrder As Integer
        Public TextInterval As Integer
        Public TextXFromRight As Integer
        Public TextYFromTop As Integer
    End Structure

    ''' <summary>
    ''' Zero-line settings exist both here (ZeroLineColor, ZeroLineWidth, ZeroLineWith) and on each
    ''' axis (WithZeroLine), so a change to one has to be checked against the other.
    ''' </summary>
    Public Structure PlotAttributes
        Public xo As Single
        Public yo As Single
        Public MagX As Single
        Public MagY As Single
        Public xyType As xyAxis
        Public x As AxisAttribute
        Public y As AxisAttribute
        Public p As PointAttribute
        Public GridX As Integer
        Public GridY As Integer
        Public GridXcolor As Color
        Public GridYcolor As Color
        Public ZeroLineColor As Color
        Public GridXWidth As Integer
        Public GridYWidth As Integer
        Public ZeroLineWidth As Integer
        Public Frame As Boolean
        Public Tick As Boolean
        Public Text As TextDrawType
        Public ZeroLineWith As Boolean
    End Structure

End Module
