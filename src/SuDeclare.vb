Imports MathNet.Numerics

Module SuDeclare


    Public SweepString As String
    Public ErrorFlag As Boolean
    Public Omega As Double
    Public SourceName As String

    ''' <summary>
    ''' Built once when the module is first used, then shared by every reader of NDPZero.
    ''' </summary>
    Public NDPZero As New NDPolynomial(0, "1", "1")

    '**************************************************************
    Structure JouFile
        ''' <summary>
        ''' String fields start as Nothing, not "", until assigned, and FileChanged starts False.
        ''' </summary>
        Dim Message As String                           '訊息傳出
        Dim MessageComp As String                       '訊息傳出是否改變
        Dim ExecutionPath As String                     '執行路經
        Dim ExampleDirectoryName As String              '執行範例目錄
        Dim ExampleDirectoryPath As String              '執行範例目錄路徑
        Dim FileName As String                          '開啟檔案名稱
        Dim FileNamePathWhole As String                 '檔案名稱含路經
        Dim FileChanged As Boolean                      '檔案是否改變
        Dim FigPath As String                           '含檔案名稱之路徑
        Dim FigFileName As String                       '檔案名
        Dim FigDirectory As String                      '檔案所在路徑
        Dim FigDirName As String                        '檔案所在/資料夾路徑
    End Structure
    ''' <summary>
    ''' SuFile is a structure held in a module field. SuFile.FileName = ... updates it in place,
    ''' while copying SuFile to a local gives an independent copy.
    ''' </summary>
    Public SuFile As JouFile
    '**************************************************************

    Public Maximum As Double = 1.0E+10
    ''' <summary>
    ''' Like Maximum and ZeroError, this is a field, not a constant, and 0.000000001 is 1e-9.
    ''' </summary>
    Public ErrorTolerance As Double = 0.000000001

    ''' <summary>
    ''' Each of these three arrays has 11 entries, indices 0 to 10.
    ''' </summary>
    Public LIDE0(10) As Double              '求根發現根用
    Public LIDEDiff(10) As Double           '微分為零時不能用
    Public LIDEInte(10) As Double           '積分常數
    Public ZeroError As Double = 0.000000001

    ''' <summary>
    ''' These markers are ordinary Public fields, not Const, and any code can change them. A check
    ''' must read the same field that set the marker.
    ''' </summary>
    Public EmptyD As Double = 9999999997
    ''' <summary>
    ''' 9999999997 rounds to exactly 10000000000 as a Single, so this equals CSng(EmptyD). A Single
    ''' holding it widens to 10000000000 and does not compare equal to EmptyD, so Single values must
    ''' be checked against EmptySingle.
    ''' </summary>
    Public EmptySingle As Single = 10000000000
    ''' <summary>
    ''' This fits Integer's range of about ±2.1e9, so any Integer field can hold it.
    ''' </summary>
    Public EmptyI As Integer = -999999999
    ''' <summary>
    ''' Val(EmptyS) gives back EmptyD exactly, since 9999999997 fits a Double without rounding.
    ''' </summary>
    Public EmptyS As String = "9999999997"
    ''' <summary>
    ''' This is the negative of EmptyD, so the two markers never compare equal to each other.
    ''' </summary>
    Public EmptyOmega As Double = -9999999997

    ''' <summary>
    ''' Multiplying degrees by this gives radians: 90 * deg2pi = 1.5707963..., which is π/2, and 180
    ''' * deg2pi = π.
    ''' </summary>
    Public deg2pi As Double = 0.017453292519943295

    Public NoNode As Integer        '節點數目
    Public NodcV As Integer         '獨立電壓數目
    Public Nonpn As Integer         '(npn, pnp, m常數...)數目
    Public NosV As Integer          '受控電壓數目
    Public NoElement As Integer     '元件數目(其他各元件現為固定數量)
    Public RefGround As Integer     'Ground接點數目
    Public CalNo As Integer         'cal 計算次數
    Public NoCLic As Integer        '計算中NodeRowCount的計算次數
    ''' <summary>
    ''' Node(100) and ele(100) each hold 101 entries, indices 0 to 100, which matches the 0 to 100
    ''' range noted for L1iNo.
    ''' </summary>
    Public Node(100) As NodeInformation '建立NodeInformation操作用資訊
    Public ele(100) As elementInformation '建立All Element操作資訊
    Public eleTemp As elementInformation 'eleTemp元件需要時使用
    Public zy As TwoPortsParameter   'zy元件需要時使用

    Public FlagMode As Mode                 '模態旗號，由rbN_Click, rbD_Click, rbT_Click, rbName_Click, rbSS_Click, rbNT_Click, rbDT_Click決定
    Public FlagThevenin As Boolean          'mnuThevenin 打開按扭
    Public FlagResult As FlagResults        '結果
    Public TimeMarkFlag As Boolean      'Dot有Time mark旗號
    Public TimeSignFlag As Boolean   'Dot有Time sign旗號
    Public TimeStart As Integer         'Dot程式立即使用，無時間順序時，TimeMark(m)順序號碼
    Public MultiWavesNo As Integer         'Multi wave 數目
    ''' <summary>
    ''' MultiWaves and MultiWavesResult hold 11 entries each, indices 0 to 10.
    ''' </summary>
    Public MultiWaves(10) As String     'Multiwaves 組成
    Public MultiWavesResult(10) As String 'Multiwaves 組成結果
    Public NoNodeChange As Integer = 0         'cmd_convert按下次數是否大於0
    Public NodeChange(10) As NodeChangex          '可變節點資料
    Public FlagPrintS As Integer = 1     '計算中顯示(>0顯示, 0不顯示)
    Public TransF(10) As TransFun1             '轉移函數  Transfer function
    Public Psource As PeriodicS          '週期函數
    Public TransFno As Integer               '轉移函數數目
    '狀態
    Public simulate As Mathodx

    '        Line x1=x0+(y-y0)(xl-x0)/(yl-y0)
    Public xyT(5) As xyAxisx                   '4個軸
    ''' <summary>
    ''' xyT(5) and Bode(5) each hold six entries, indices 0 to 5. With x0 = 0, y0 = 0, xl = 10, yl =
    ''' 5 and y = 2, the line formula above gives x1 = 4. A yl equal to y0 divides by zero.
    ''' </summary>
    Public Bode(5) As BodeXY                   'Bode顯示
    Public xyTNo As Integer                  '軸數目
    Public xyTFocusNo As Integer             '現在軸編號(0 to 3)
    Public xyTFocus As Boolean               '軸旗號
    Public BodeNo As Integer                 'Bode顯示軸數目
    Public BodeFocusNo As Integer            'Bode顯示現在軸編號(0 to 3)
    Public BodeFocus As Boolean              'Bode顯示軸旗號
    Public AddNodeString As String = ""      '顯示計算中ALX話
    Public FdataNo As Integer                '計算中填入資料數目
    Public FdataIndex As Integer             '計算中填入資料現在編號
    ''' <summary>
    ''' Fdata(100, 2) has 101 rows, indices 0 to 100, and three columns, indices 0 to 2.
    ''' </summary>
    Public Fdata(100, 2) As String           '填入資料數目
    Public PrintNo As Integer       'PrintVariable可增加變數數目
    ''' <summary>
    ''' PrintVariable(20, 2) is 21 rows by 3 columns, and HsVariable below is 21 rows by 7 columns.
    ''' </summary>
    Public PrintVariable(20, 2) As String   '可display變數 full,phasor,laplace,transfer,....
    Public HsNo As Integer          'HsVariable可增加變數數目
    Public HsVariable(20, 6) As String     'Hs variable 表單資料
    Public MovePoint As Point           '顯示所在點位
    Public MovePointMe As Point           '顯示物件所在點位

    '送出計算選擇Mode
    Enum Mode
        ''' <summary>
        ''' Members take the values 0 to 14 in declaration order, and FlagMode starts as Normal.
        ''' Inserting a member shifts every later value, which matters wherever a number is stored
        ''' or compared instead of the name.
        ''' </summary>
        Normal          '0  一般計算
        Thevenin        '1  Thevenin 或 Norton計算
        TramsFormaer    '2
        Zparameter      '3
        Yparameter      '4
        Hparameter      '5
        Gparameter      '6
        Tparameter      '7
        Iparameter      '8
        Zflag           '9
        Yflag           '10
        Hflag           '11
        Gflag           '12
        Tflag           '13
        Iflag           '14
        none
        Zin
        GainCurrent
        pp875
    End Enum

    '結果旗號
    Enum FlagResults
        ''' <summary>
        ''' Members are 0 to 4 in declaration order, so FlagResult starts as None.
        ''' </summary>
        None        'None '  0
        Real        'Real '  1
        Complex     'Complex '2
        Laplace     ' Laplace ' 3
        phasor      '  Phasor '4
    End Enum

    '資料可變動數目
    Structure NodeChangex
        Dim replaceL As Integer         '可變動節點標號
        Dim L1 As Integer               '可變動節點標號號碼
        Dim L2 As Integer               '可變動節點標號號碼
        Dim L3 As Integer               '可變動節點標號號碼
    End Structure

    '節點資料
    Structure NodeInformation
        Dim Label As Integer        '節點標號
        Dim CNo As Integer          '連接元件編號
        Dim Voltage As Double       '節點電壓 (double)
        Dim connectionNo As Integer '連接其他節點數目
        Dim SuperNode As Boolean    '是否與此節點連接之節點為置於SuperNode用
        Dim UnderNode As Boolean    '節點是否在一群SuperNode之下用
        Dim npnNode As Boolean      '節點是否為npn用
        Dim pnpNode As Boolean      '節點是否為pnp用
        Dim OpAmpNode As Boolean    '節點是否為OpAmp用
        Dim SameCcno As Boolean     '詢問此節點是否已處理用
        ''' <summary>
        ''' Complex32 keeps single-precision parts, about seven significant digits. A Double such as
        ''' Voltage or a RealSolve result loses precision when copied into VComplex32, Vmag or
        ''' Vphase.
        ''' </summary>
        Dim VComplex32 As Complex32   '複數運算用
        Dim Vmag As Complex32         '極性m(真實數值) {val(m))}
        Dim Vphase As Complex32       '極性p(角度)    {Val(p)}
        Dim VLs As NDPolynomial     'La place的多項式
        Dim tVoltage As String      '電壓顯示
        Dim MultiIn As Integer      '有三個input不能計算，要給電路分先 MultiIn=Integer CircuitA.FunctionReduce3(1)先加"1", CircuitA.FunctionReduce3(3)再加"3"
    End Structure

    ''' <summary>
    ''' No values are given, so members count from 0 in declaration order. A fresh variable of this
    ''' type holds AllSources, and reordering changes every stored number.
    ''' </summary>
    Enum CircuitType

        AllSources              '還原所有電源，計算出totCalculate[i]
        IndividualSource        '計算單一電源, partCalculate[i, j], partName(1), Sources(1) ,  xi, xV
        SelectedSource          '把選擇的電源取出來計算
        Thevenin                '等效Thevenin及 Norton
        Test                    '測試計算
        TimeSerial                 'List時間順序分     
        Periodic                       '週期變化電源

    End Enum

    '週期函數
    Structure PeriodicS
        ''' <summary>
        ''' ps and pt start as Nothing and need ReDim before use. Copying Psource copies the array
        ''' references, not their contents.
        ''' </summary>
        Dim ps() As String
        Dim pt() As Double
        Dim xpNo As Integer
        Dim pstep As Integer
        Dim pCount As Integer
    End Structure

    '轉移函數
    Structure TransFun1
        Dim UpString As String
        Dim DownString As String
        Dim UpLs As NDPolynomial
        Dim DownLs As NDPolynomial
        Dim H As NDPolynomial
        Dim UpNo As Integer
        Dim DownNo As Integer
        Dim Upcom As Complex32
        Dim Downcom As Complex32
        Dim Hcom As Complex32
        Dim UpReal As Double
        Dim DownReal As Double
        Dim HReal As Double
    End Structure

    'Two ports parameter
    Structure TwoPortsParameter
        ''' <summary>
        ''' Every field is a Complex32 and starts at 0 + 0i in a new value. zy is a structure, so
        ''' assigning it to another variable copies all fields rather than sharing them.
        ''' </summary>
        Dim z11 As Complex32
        Dim z12 As Complex32
        Dim z21 As Complex32
        Dim z22 As Complex32
        Dim y11 As Complex32
        Dim y12 As Complex32
        Dim y21 As Complex32
        Dim y22 As Complex32
        Dim h11 As Complex32
        Dim h12 As Complex32
        Dim h21 As Complex32
        Dim h22 As Complex32
        Dim g11 As Complex32
        Dim g12 As Complex32
        Dim g21 As Complex32
        Dim g22 As Complex32
        Dim t11 As Complex32
        Dim t12 As Complex32
        Dim t21 As Complex32
        Dim t22 As Complex32
        Dim i11 As Complex32
        Dim i12 As Complex32
        Dim i21 As Complex32
        Dim i22 As Complex32
        Dim x11 As Complex32
        Dim x12 As Complex32
        Dim x21 As Complex32
        Dim x22 As Complex32
        Dim w11 As Complex32
        Dim w12 As Complex32
        Dim w21 As Complex32
        Dim w22 As Complex32
        Dim d As Complex32
        Dim temp As Complex32
    End Structure


    ' 元件資訊
    Structure elementInformation
        ''' <summary>
        ''' elementInformation is a Structure. Assigning to ele(i).Value writes into the array
        ''' element, but eleTemp = ele(i) makes a copy, and later changes to eleTemp do not reach
        ''' ele(i). Array fields are copied as references, so both copies share the same arrays.
        ''' </summary>
        Dim CheckOk As Boolean      '計算過元件  
        Dim L1 As Integer           '節點編號L1
        Dim L2 As Integer           '節點編號L2
        Dim L3 As Integer           '節點編號L3
        Dim L1Back As Integer       '節點編號L1Backup for Node replace
        Dim L2Back As Integer       '節點編號L2Backup for Node replace
        Dim L3Back As Integer       '節點編號L3Backup for Node replace
        Dim L1iNo As Integer        '節點編號L1在Node confirm過順序號碼用 (0 to 100)
        Dim L2iNo As Integer        '節點編號L2在Node confirm過順序號碼用 (0 to 100)
        Dim L3iNo As Integer        '節點編號L3在Node confirm過順序號碼用 (0 to 100)
        Dim Nx1 As Double           '顯示用x1
        Dim Ny1 As Double           '顯示用y1
        Dim Nx2 As Double           '顯示用x2
        Dim Ny2 As Double           '顯示用y2
        Dim Nx3 As Double           '顯示用x3
        Dim Ny3 As Double           '顯示用y3
        Dim CNo1 As Integer         '連接其他元件編號 'Previous     'Component Number Link 'Previous
        Dim CNo2 As Integer         '連接其他元件編號 'Post         'Component Number Link 'Post
        Dim CNo3 As Integer         '連接其他元件編號         'Component Number Link
        Dim Name As String          '元件名稱
        Dim ValueS As String      '數值 4Ohm, 3u, 2V, 0.01....
        Dim ValueSBack As String  '原送入數值
        Dim ValueSBackB As String '第二個原送入數值
        Dim ValueText As String  '求值數值 15.78kOhm (Value),  ..... (depValue)
        Dim ValueInI As String   '送入電壓、電流label表示
        Dim ValueInIBack As String '原送入電壓、電流label表示
        Dim ValueInIBackB As String
        Dim depValueString As String      '數值 3*Is4,  ..... (Some or no dependent sources)
        Dim Value As Double              '元件獨立數值   3700 (Value)
        Dim ValueBack As Double          '元件獨立數值備用   3700 (Value)
        Dim ValueBackB As Double          '元件獨立數值備用   3700 (Value)
        Dim depValue As Double        '相依元件在求解完後獨立求值，例如(Is4)數值計算
        Dim depValueInI As Double        '相依元件在求解完後獨立求值，為原獨立數值
        Dim ValueInIpreset As Double    '計算中用單位1Volt, 1Amp計算，為獨立數值
        Dim ValueComplex32 As Complex32  'Value2 Complex 複數運算用
        Dim depValueComplex32 As Complex32  'Value2 Complex 複數運算用
        Dim ValueLs As NDPolynomial '元件 ，laplace數值是多項式
        Dim depValueLs As NDPolynomial '元件 ，laplace數值是多項式
        Dim ValueLsBack As NDPolynomial '備份遞回計算用元件求值laplace數值是多項式
        Dim dcCccsR As Double        'CCCS
        Dim dcCcvsR As Double        'CCVS
        Dim dcCccsRtext As String        'CCCS
        Dim dcCcvsRtext As String        'CCVS
        Dim depName As String        '相依元件第一部份能通CCVS能控制, ......
        Dim Z As Complex32           '相依元件第一部分的複數值
        Dim depZ As Complex32        '相依元件第一部分的複數值(depName's depName)如果沒有depName's depName就是單位數0
        Dim TheveninZ As Complex32   '相依元件第一部分的複數值(depName's depName)如果沒有depName's depName 及 等效Z
        Dim freqVI As String          '各元件的頻率範圍內求值
        Dim TransformerText As String '改變電壓或電流轉變方向
        Dim ZLs As NDPolynomial       'Z第一部份多項式
        Dim depZLs As NDPolynomial
        Dim dcCccsCNo1 As Integer    'CCCS
        Dim dcCccsCNo2 As Integer    'CCCS
        Dim dcCccsLabel1 As Integer    'CCCS
        Dim dcCccsLabel2 As Integer    'CCCS
        Dim dcVccsCNo1 As Integer    'VCCS
        Dim dcVccsCNo2 As Integer    'VCCS
        Dim dcVccsLabel1 As Integer    'VCCS
        Dim dcVccsLabel2 As Integer    'VCCS
        Dim dcVcvsCNo1 As Integer    'VCVS
        Dim dcVcvsCNo2 As Integer    'VCVS
        Dim dcVcvsLabel1 As Integer    'VCVS
        Dim dcVcvsLabel2 As Integer    'VCVS
        Dim dcCcvsCNo1 As Integer    'CCVS
        Dim dcCcvsCNo2 As Integer    'CCVS
        Dim dcCcvsLabel1 As Integer    'CCVS
        Dim dcCcvsLabel2 As Integer    'CCVS
        Dim M2RLC As String          '設定元件種類 R, L, C, source, m, npn, F, V
        Dim CcvsFlag As Boolean      'D(CCVS) 目前的計算結果
        Dim CccsCNo1 As Integer    'CCCS
        Dim CccsCNo2 As Integer    'CCCS
        Dim CccsLabel1 As Integer    'CCCS
        Dim CccsLabel2 As Integer    'CCCS
        Dim VccsCNo1 As Integer    'VCCS
        Dim VccsCNo2 As Integer    'VCCS
        Dim VccsLabel1 As Integer    'VCCS
        Dim VccsLabel2 As Integer    'VCCS
        Dim VcvsCNo1 As Integer    'VCVS
        Dim VcvsCNo2 As Integer    'VCVS
        Dim VcvsLabel1 As Integer    'VCVS
        Dim VcvsLabel2 As Integer    'VCVS
        Dim CcvsCNo1 As Integer    'CCVS
        Dim CcvsCNo2 As Integer    'CCVS
        Dim CcvsLabel1 As Integer    'CCVS
        Dim CcvsLabel2 As Integer    'CCVS
        Dim Amplitude As Double     'Vm Im
        Dim Omega As Double         'wt
        Dim Phase As Double        ' p
        Dim acSin As String        'Aw Bw Vm...
        Dim wave As String         'A sin
        Dim SuperNode As Boolean     'Node中供應訊息 (未單一箱子時目前是無用)
        Dim SuperRow As Integer      '求解方程式(置入numb)中value list'暗示
        Dim npnCLabel As Integer    'npn
        Dim npnBLabel As Integer    'npn
        Dim npnELabel As Integer    'npn
        Dim npnBeta As Double       'npn
        Dim npnVbe As Double       'npn
        Dim pnpCLabel As Integer   'pnp
        Dim pnpBLabel As Integer   'pnp
        Dim pnpELabel As Integer   'pnp
        Dim pnpBeta As Double      'pnp
        Dim pnpVbe As Double       'pnp
        Dim nLabel As Double        'OpAmp 
        Dim pLabel As Double        'OpAmp
        Dim oLabel As Double        'OpAmp
        Dim OpenLoopGain As Double  'OpAmp
        Dim InputR As Double        'OpAmp
        Dim OutputR As Double       'OpAmp
        Dim MaximumV As Double      'OpAmp
        Dim OpAmpType As String     'ideal, finite, Rin, Ro, A0(w)
        Dim Current As Double       '元件的電流
        Dim tDropVoltage As String  'Element Voltage simbol with value
        Dim tCurrent As String     'Element Current simbol with value
        Dim TheveninV As Double     'Thevenin Voltage
        Dim TheveninR As Double     'Thevenin Impedance Zth
        Dim NortonC As Double       'Norton Current Value
        Dim PowerResistor As Double  'Recipient Resistor Power Value
        Dim PowerCurrent As Double   'Recipient Current Power Value
        Dim Power As Double         'Power Value
        Dim VDrop As Double         'Voltage Has Dropped Value
        Dim NameBack As String       'Name's的備份
        Dim NameBackB As String       'Name's的備份
        Dim CComplex32 As Complex32      'Complex with Real and Imaginary
        Dim VDropComplex32 As Complex32      'Complex with Real and Imaginary
        Dim VthComplex32 As Complex32      'Complex with Real and Imaginary
        Dim ZthComplex32 As Complex32      'Complex with Real and Imaginary
        Dim CnComplex32 As Complex32       'Complex with Real and Imaginary
        Dim PowerComplex32 As Complex32    'Complex with Real and Imaginary
        Dim PZComplex32 As Complex32    'Complex with Real and Imaginary
        Dim PCComplex32 As Complex32    'Complex with Real and Imaginary
        Dim CLs As NDPolynomial             'Polynomial
        Dim VDropLs As NDPolynomial             'Polynomial
        Dim PowerLs As NDPolynomial             'Polynomial
        Dim VthLs As NDPolynomial            'Polynomial
        Dim ZthLs As NDPolynomial            'Polynomial
        Dim CnLs As NDPolynomial             'Polynomial
        Dim TheveninPowerZLs As NDPolynomial 'Polynomial
        Dim VconnectedLs As NDPolynomial    'Polynomial
        Dim ZconnectedLs As NDPolynomial    'Polynomial
        Dim TheveninZtype As String          'Resistor --R, Inductance --L, Capacitor --C
        Dim VconnectedT As String
        Dim AveragePower As Double   'Recipient  Power's Ave. Value
        Dim MaxPower As Double       'Recipient  Power's Max. Value
        Dim MaxPowerR As Double      'Max. Power Resistor
        Dim MaxPowerRL As Double     'Max. Power Resistor& L
        Dim AveragePowerLs As NDPolynomial
        Dim MaxPowerLs As NDPolynomial
        '
        Dim CIn1 As Integer
        Dim COut1 As Integer
        Dim CIn2 As Integer
        Dim COut2 As Integer
        Dim CIv As Double
        Dim LIi As Double

        Dim CIvBack As Double         '旗號用（未使用）
        Dim LIiBack As Double         '旗號用（未使用）
        Dim CIvBackB As Double
        Dim LIiBackB As Double
        '
        Dim TheveninMark As Boolean
        Dim SelectedSourceMark As Boolean
        Dim SymbolSwitch As Boolean          'Switch旗號
        Dim Block As Boolean                 'OpAmp
        Dim TimeMark As Double                 'Switch等時間順序
        Dim TimeSign As String             'Switch
        Dim Used As Boolean          'Switch
        ''' <summary>
        ''' TimeMarkM, TimeSignM and Source are Nothing in a new element until they are ReDim'd.
        ''' Index them only after that.
        ''' </summary>
        Dim TimeMarkM() As Double    'Switch
        Dim TimeSignM() As String  'Switch
        Dim Source() As NDPolynomial    '電源各隔時間順序變化
        Dim STimeNo As Integer            '電源各隔時間項目數
        Dim Period As Boolean            'TimeMarkM(m)一定順暢
        Dim Block1X As Single       ' Operational   多方程式求出IC
        Dim Block1Y As Single       ' Operational   多方程式求出IC
        Dim Block2X As Single      ' Operational    多方程式求出IC
        Dim Block2Y As Single       ' Operational   多方程式求出IC
        Dim L2Negative As Boolean       'to print Vs=-V2 ( V3 direction)
        Dim L2Sign As Boolean       'vcvs, cccs V1=u(v2-v3)
        Dim LabelNode As String
        Dim LabelValue As String
        Dim LabelOther As String

    End Structure


    '----------------------------------------------
    Enum WaveFunction
        SquareWave              '方波
        RectangularPulseTrain        '矩形脉冲:A*(1.5*SQR(SIN(A0*TIME))+0.5)
        SawtoothWave            '锯齿波(1): 2*A*(TIME/P-INT(TIME/P+1/2))
        SawtoothWave1           '锯齿波(1): A*(2*TIME/P-1)
        TriangularWave          '三角波: 4*A*(ABS(TIME/P-INT(TIME/P+3/4))-1/4)
        HalfWaveRectifiedSine   '半波正弦整流: A*SIN(A0*TIME), A*SIN(A0*TIME)>=0; 0, A*SIN(A0*TIME)<0
        FullWaveRectifiedSine   '全波正弦整流: ABS(A*SIN(A0*TIME))

    End Enum

    ''' <summary>
    ''' Omega0 and Period are stored separately, and nothing here keeps Omega0 = 2π/Period. For
    ''' example, Period = 0.01 s pairs with Omega0 ≈ 628.3 rad/s.
    ''' </summary>
    Structure WaveFunctionParameter
        Dim A As Double             '电压幅度(V)
        Dim Omega0 As Double        '基频角频率(rad/s)或
        Dim Period As Double       'P:基频信号的周期
        Dim Tau As Double          '时间常数(s)
        Dim dc As Double          'DC Ofset
        Dim nWave As Integer        '波形全部元件数
        Dim tpoints As Integer     '显示点数
        Dim tB As Double           '起始时间
        Dim tE As Double           '结束时间
        Dim eDelta As Double        'error delta
        ''' <summary>
        ''' x and y start as Nothing. Copying a WaveFunctionParameter gives a second value that
        ''' shares the same two arrays.
        ''' </summary>
        Dim x() As Double           '资料数所
        Dim y() As Double           '资料数所
        Dim Flag As WaveFunction
    End Structure

    '------------------------------------------------------

    Structure Mathodx
        Dim RMS As Boolean
        Dim phasor As Boolean
        Dim ac As Boolean
        Dim ACm As Boolean    'Amplitude and Phase
        Dim dc As Boolean
        Dim s As Boolean
        Dim Thevenin As Boolean        '加Thevenin或Norton计算
        Dim selected As Boolean
        Dim sPeriod As Boolean
        Dim SuperPosition As Boolean   '叠加原理计算
        Dim TimeMark As Double
        Dim Switch As Boolean
        Dim CL As Boolean
        Dim Transformer As Boolean
        Dim SweepF As Boolean
        Dim SweepW As Boolean
        Dim Hs As Boolean
        Dim Block As Boolean
        Dim PeriodWave As Boolean
    End Structure

    '----------------------

    Structure BodeXY
        '---- set up variable
        Dim Type As String
        ''' <summary>
        ''' yHcom, xFreq and yHcomPhase start as Nothing until ReDim. Copying a Bode entry shares
        ''' these arrays with the copy.
        ''' </summary>
        Dim yHcom() As Complex32   'Complex
        Dim xFreq() As Double      'x freq
        Dim yHcomPhase() As Double  'Complex
        Dim Wgc As Double
        Dim Wpc As Double
        Dim PM As Double
        Dim GM As Double
        Dim Margin As Boolean
        Dim Nyquist As Boolean
        Dim Dot As Boolean
        Dim HsString As String
        Dim htString As String
        Dim VIString As String
        Dim UpString As String
        Dim DownString As String
        Dim SweepString As String
        Dim SweepWorF As String
        Dim Parameter As String

        Dim LabelX As String
        Dim LabelM As String
        Dim LabelP As String
        Dim LabelCaption As String
        Dim captionX As Double
        Dim captionY As Double
        Dim xyColor As System.Drawing.Color
        Dim TraceColor As System.Drawing.Color
        '---- LINE or LOG
        Dim xLINEorLOG As String
        Dim yLINEorLOGorDB As String
        '---- Original
        Dim x0 As Double
        Dim y0 As Double
        '---- New
        Dim xl As Double
        Dim yl As Double
        Dim ylMag As Double
        Dim ylPhase As Double
        '---- MIN Max
        Dim nXmax As Double
        Dim nXmin As Double
        Dim nMmax As Double
        Dim nMmin As Double
        Dim nPmax As Double
        Dim nPmin As Double
        Dim ndBMax As Double
        Dim ndBMin As Double
        Dim nYmax As Double
        Dim nYmin As Double
        '----- Points
        Dim ipx As Integer
        Dim ipMag As Integer
        Dim ipPhase As Integer
        Dim ipdB As Integer

        Dim ipy As Integer
        Dim ddx As Single
        Dim ddy As Single
        '--------------------------------
        Dim PlotYes As Boolean
        Dim VariableName As String
        Dim FlagPlotFrame As Boolean
        Dim FlagPlotData As Boolean
        Dim dk As Double
        Dim kstep As Integer
        Dim TimeDelay As Double
    End Structure

    ''' <summary>
    ''' The array fields yHcom, xFreq, yHcomPhase, p and MaxMin start as Nothing. Copying an xyT
    ''' entry to a local shares those arrays, while its scalar fields are copied.
    ''' </summary>
    Structure xyAxisx
        Dim RMS As Double
        Dim RmsT As Double
        Dim RmsC As Double
        Dim RmsSimpson2 As Integer
        Dim RmsYN As Boolean


        Dim Type As String
        Dim PlotYes As Boolean
        Dim TimeDelay As Double
        Dim Dot As Boolean
        '----   Phasor
        Dim yHcom() As Complex32   'Complex
        Dim xFreq() As Double      'x freq
        Dim yHcomPhase() As Double  'Complex
        Dim p() As System.Drawing.PointF
        Dim ct01 As Double
        Dim ct05 As Double
        Dim ct09 As Double
        Dim ct001 As Double
        Dim ctp As Double
        Dim ctr As Double
        Dim ct01M As Double
        Dim ct05M As Double
        Dim ct09M As Double
        Dim ct001M As Double
        Dim ctpM As Double
        Dim ctstable As Double
        Dim finalValue As Double
        Dim StepPoints As Boolean
        Dim MaxMinNo As Integer
        Dim MaxMin() As System.Drawing.PointF
        Dim HsString As String
        Dim htString As String
        Dim VIString As String
        Dim UpString As String
        Dim DownString As String
        Dim SweepString As String
        Dim SweepWorF As String
        '----   set up variable
        Dim VariableName As String
        Dim Parameter As String
        Dim LabelX As String
        Dim LabelY As String
        Dim LabelM As String
        Dim LabelP As String
        Dim LabelCaption As String
        Dim captionX As Double
        Dim captionY As Double
        Dim xyColor As System.Drawing.Color
        Dim TraceColor As System.Drawing.Color
        '---- LINE or LOG
        Dim xLINEorLOG As String
        Dim yLINEorLOGorDB As String
        '---- Original
        Dim x0 As Double
        Dim y0 As Double
        '---- New
        Dim xl As Double
        Dim yl As Double
        Dim ylMag As Double
        Dim ylPhase As Double
        Dim ddx As Single
        Dim ddy As Single
        '---- MIN Max
        Dim nXmax As Double
        Dim nXmin As Double
        Dim nMmax As Double
        Dim nMmin As Double
        Dim nPmax As Double
        Dim nPmin As Double
        Dim ndBMax As Double
        Dim ndBMin As Double
        Dim nYmax As Double
        Dim nYmin As Double
        '----- Points
        Dim ipx As Integer
        Dim ipMag As Integer
        Dim ipPhase As Integer
        Dim ipdB As Integer

        Dim ipy As Integer
        Dim WidthXY As Integer

        Dim WidthTrace As Integer
        Dim No As Integer
        Dim iNo As Integer
        Dim tB As Double
        Dim tE As Double
        Dim XperPoint As Double
        Dim dk As Double
        Dim kstep As Integer
        Dim FlagHadData As Boolean

    End Structure

    '-------------------------------------------------
    Structure DataAndFrame
        ''' <summary>
        ''' x and y start as Nothing and are shared, not duplicated, when a DataAndFrame value is
        ''' copied.
        ''' </summary>
        Dim x() As Double
        Dim y() As Double
        Dim iNo As Integer
        '---- X Y
        Dim LabelX As String
        Dim LabelY As String
        Dim LabelCaption As String

        '---- LINE or LOG
        Dim xLINEorLOG As String      '"LINEAR", if not equal to "LOG"take as linear
        Dim yLINEorLOGorDB As String     ' if not equal to "LOG" or "dB" take as linear
        '---- Original
        Dim x0 As Double
        Dim y0 As Double
        '---- Border Line
        Dim xE As Double        'end X
        Dim yE As Double        'end Y

        '---- Frame new scale max
        Dim xl As Double
        Dim yl As Double
        '---- Data max (Note: not MIN MAX scale function, as that Max & Min number are srand )
        Dim nXmax As Double
        Dim nXmin As Double
        Dim nYmax As Double
        Dim nYmin As Double
        Dim xMaxReserve As Double
        Dim xMinReserve As Double
        Dim SkipXSearch As Boolean
        '----- Points
        Dim ipx As Integer
        Dim ipy As Integer
        '----
        Dim ColorFrame As System.Drawing.Color
        Dim ColorTrace As System.Drawing.Color
        Dim ColorLabel As System.Drawing.Color
        Dim ColorCaption As System.Drawing.Color
        Dim WidthFrame As Integer
        Dim WidthTrace As Integer
        Dim SizeLabel As Integer
        Dim SizeCaption As Integer
        Dim CaptionX As Double
        Dim CaptionY As Double
        Dim FlagPlotFrame As Boolean        '1=Plot axis
        Dim FlagPlotData As Boolean         '0=Plot data
        '----
        ' (1) y=px0+(pxMin+x*pxRatio)/log(10),    where pxRatio is -- log/log, Lin/log,  log/Lin
        ' (2) y=px0+(pxMin+x)/log(10),            where pxRatio is -- Lin/log,  log/Lin
        ' (3) y=px0+x                         where pxRaio is -- Lin/Lin
        Dim px0 As Double
        Dim pxMin As Double
        Dim pxRatio As Double

        Dim py0 As Double
        Dim pyMin As Double
        Dim pyRatio As Double
        '-------------- bar or dot
        Dim Dot As Boolean        '0 is line and 1 is Dot
    End Structure


    ''' <summary>
    ''' Solves the real linear system a·x = b. a must be square, with as many rows as b has entries.
    ''' For a = {{2, 0}, {0, 4}} and b = {2, 8} the result is x = {1, 2}. a and b are only read
    ''' here.
    ''' </summary>
    Sub RealSolve(ByVal a(,) As Double, ByVal b() As Double, ByRef x() As Double)
        ' OfArray reads a(i, j) as row i, column j. The first index of a must therefore pick the
        ' equation and the second the unknown.
        Dim m = MathNet.Numerics.LinearAlgebra.Double.DenseMatrix.OfArray(a)
        Dim v = MathNet.Numerics.LinearAlgebra.Double.DenseVector.OfArray(b)
        FlagPrintS = 2
        ' Debug.Print calls are kept only in builds with DEBUG defined. In a release build these
        ' three lines, and the ToString work in their arguments, drop out whatever FlagPrintS
        ' holds.
        If FlagPrintS > 1 Then Debug.Print(m.ToString)
        If FlagPrintS > 1 Then Debug.Print(v.ToString)
        Dim r As MathNet.Numerics.LinearAlgebra.Vector(Of Double) = m.Solve(v)
        If FlagPrintS > 1 Then Debug.Print(r.ToString)
        ' x is rebound to a new array with one entry per unknown. An array the caller passed in is
        ' replaced rather than filled, so its old size does not matter.
        x = r.ToArray
    End Sub

End Module
