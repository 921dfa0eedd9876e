Imports MathNet.Numerics
Imports System.IO
Imports System.Drawing.Imaging
Imports System.Drawing.Text

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' When disposing is False the call comes from the finalizer, so other managed objects
            ' must not be touched. InitializeComponent does not assign components, so the Nothing
            ' check is required.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' This runs in Finally so the base form still releases its window handle and child
            ' controls even if disposing the container throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.MenuCircuit = New System.Windows.Forms.MenuStrip()
        Me.FileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.OpenFileToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.NewFileToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.SaveFileToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.EditToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CreatANewCircuitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DeleteACircuitToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.SaveAsANewCircuitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SaveTheCircuitsFigureToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.LoadTheCircuitsFigureToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.DeleteTheCircuitsFigureToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CopyCircuitTextToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PastCircuitTextToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CutCircuitTextToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AnalysisToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.AnalysisSimulateToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CircuitText = New System.Windows.Forms.RichTextBox()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.GroundBox = New System.Windows.Forms.TextBox()
        Me.GBCircuit = New System.Windows.Forms.GroupBox()
        Me.ModeText = New System.Windows.Forms.Button()
        Me.CircuitName = New System.Windows.Forms.Label()
        Me.ButExpand = New System.Windows.Forms.Button()
        Me.ButClosed = New System.Windows.Forms.Button()
        Me.PlotMode = New System.Windows.Forms.Button()
        Me.CircuitComboBox = New System.Windows.Forms.ComboBox()
        Me.GroundNode = New System.Windows.Forms.Label()
        Me.SuPicture = New System.Windows.Forms.PictureBox()
        Me.MenuCircuit.SuspendLayout()
        Me.GBCircuit.SuspendLayout()
        CType(Me.SuPicture, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'MenuCircuit
        '
        Me.MenuCircuit.Font = New System.Drawing.Font("Microsoft JhengHei UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.MenuCircuit.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileToolStripMenuItem, Me.EditToolStripMenuItem, Me.AnalysisToolStripMenuItem1})
        Me.MenuCircuit.Location = New System.Drawing.Point(0, 0)
        Me.MenuCircuit.Name = "MenuCircuit"
        Me.MenuCircuit.Padding = New System.Windows.Forms.Padding(7, 2, 0, 2)
        Me.MenuCircuit.Size = New System.Drawing.Size(1068, 38)
        Me.MenuCircuit.TabIndex = 39
        Me.MenuCircuit.Text = "MenuStrip1"
        '
        'FileToolStripMenuItem
        '
        Me.FileToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.OpenFileToolStripMenuItem1, Me.NewFileToolStripMenuItem1, Me.SaveFileToolStripMenuItem1})
        Me.FileToolStripMenuItem.Name = "FileToolStripMenuItem"
        Me.FileToolStripMenuItem.Size = New System.Drawing.Size(64, 34)
        Me.FileToolStripMenuItem.Text = "File"
        '
        'OpenFileToolStripMenuItem1
        '
        Me.OpenFileToolStripMenuItem1.Name = "OpenFileToolStripMenuItem1"
        Me.OpenFileToolStripMenuItem1.Size = New System.Drawing.Size(195, 34)
        Me.OpenFileToolStripMenuItem1.Text = "Open File"
        '
        'NewFileToolStripMenuItem1
        '
        Me.NewFileToolStripMenuItem1.Name = "NewFileToolStripMenuItem1"
        Me.NewFileToolStripMenuItem1.Size = New System.Drawing.Size(195, 34)
        Me.NewFileToolStripMenuItem1.Text = "New File"
        '
        'SaveFileToolStripMenuItem1
        '
        Me.SaveFileToolStripMenuItem1.Name = "SaveFileToolStripMenuItem1"
        Me.SaveFileToolStripMenuItem1.Size = New System.Drawing.Size(195, 34)
        Me.SaveFileToolStripMenuItem1.Text = "Save File"
        '
        'EditToolStripMenuItem
        '
        Me.EditToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CreatANewCircuitToolStripMenuItem, Me.DeleteACircuitToolStripMenuItem1, Me.SaveAsANewCircuitToolStripMenuItem, Me.SaveTheCircuitsFigureToolStripMenuItem, Me.LoadTheCircuitsFigureToolStripMenuItem1, Me.DeleteTheCircuitsFigureToolStripMenuItem, Me.CopyCircuitTextToolStripMenuItem, Me.PastCircuitTextToolStripMenuItem, Me.CutCircuitTextToolStripMenuItem})
        Me.EditToolStripMenuItem.Name = "EditToolStripMenuItem"
        Me.EditToolStripMenuItem.Size = New System.Drawing.Size(68, 34)
        Me.EditToolStripMenuItem.Text = "Edit"
        '
        'CreatANewCircuitToolStripMenuItem
        '
        Me.CreatANewCircuitToolStripMenuItem.Name = "CreatANewCircuitToolStripMenuItem"
        Me.CreatANewCircuitToolStripMenuItem.Size = New System.Drawing.Size(379, 34)
        Me.CreatANewCircuitToolStripMenuItem.Text = "Creat a New Circuit"
        '
        'DeleteACircuitToolStripMenuItem1
        '
        Me.DeleteACircuitToolStripMenuItem1.Name = "DeleteACircuitToolStripMenuItem1"
        Me.DeleteACircuitToolStripMenuItem1.Size = New System.Drawing.Size(379, 34)
        Me.DeleteACircuitToolStripMenuItem1.Text = "Delete the Circuit"
        '
        'SaveAsANewCircuitToolStripMenuItem
        '
        Me.SaveAsANewCircuitToolStripMenuItem.Name = "SaveAsANewCircuitToolStripMenuItem"
        Me.SaveAsANewCircuitToolStripMenuItem.Size = New System.Drawing.Size(379, 34)
        Me.SaveAsANewCircuitToolStripMenuItem.Text = "Save as a New Circuit"
        '
        'SaveTheCircuitsFigureToolStripMenuItem
        '
        Me.SaveTheCircuitsFigureToolStripMenuItem.Name = "SaveTheCircuitsFigureToolStripMenuItem"
        Me.SaveTheCircuitsFigureToolStripMenuItem.Size = New System.Drawing.Size(379, 34)
        Me.SaveTheCircuitsFigureToolStripMenuItem.Text = "Save the Circuit's Figure"
        '
        'LoadTheCircuitsFigureToolStripMenuItem1
        '
        Me.LoadTheCircuitsFigureToolStripMenuItem1.Name = "LoadTheCircuitsFigureToolStripMenuItem1"
        Me.LoadTheCircuitsFigureToolStripMenuItem1.Size = New System.Drawing.Size(379, 34)
        Me.LoadTheCircuitsFigureToolStripMenuItem1.Text = "Load the Circuit's Figure"
        '
        'DeleteTheCircuitsFigureToolStripMenuItem
        '
        Me.DeleteTheCircuitsFigureToolStripMenuItem.Name = "DeleteTheCircuitsFigureToolStripMenuItem"
        Me.DeleteTheCircuitsFigureToolStripMenuItem.Size = New System.Drawing.Size(379, 34)
        Me.DeleteTheCircuitsFigureToolStripMenuItem.Text = "Delete the Circuit's Figure"
        '
        'CopyCircuitTextToolStripMenuItem
        '
        Me.CopyCircuitTextToolStripMenuItem.Name = "CopyCircuitTextToolStripMenuItem"
        Me.CopyCircuitTextToolStripMenuItem.Size = New System.Drawing.Size(379, 34)
        Me.CopyCircuitTextToolStripMenuItem.Text = "Copy CircuitText"
        '
        'PastCircuitTextToolStripMenuItem
        '
        Me.PastCircuitTextToolStripMenuItem.Name = "PastCircuitTextToolStripMenuItem"
        Me.PastCircuitTextToolStripMenuItem.Size = New System.Drawing.Size(379, 34)
        Me.PastCircuitTextToolStripMenuItem.Text = "Paste CircuitText"
        '
        'CutCircuitTextToolStripMenuItem
        '
        Me.CutCircuitTextToolStripMenuItem.Name = "CutCircuitTextToolStripMenuItem"
        Me.CutCircuitTextToolStripMenuItem.Size = New System.Drawing.Size(379, 34)
        Me.CutCircuitTextToolStripMenuItem.Text = "Cut CircuitText"
        '
        'AnalysisToolStripMenuItem1
        '
        Me.AnalysisToolStripMenuItem1.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.AnalysisSimulateToolStripMenuItem})
        Me.AnalysisToolStripMenuItem1.Name = "AnalysisToolStripMenuItem1"
        Me.AnalysisToolStripMenuItem1.Size = New System.Drawing.Size(116, 34)
        Me.AnalysisToolStripMenuItem1.Text = "Analysis"
        '
        'AnalysisSimulateToolStripMenuItem
        '
        Me.AnalysisSimulateToolStripMenuItem.Name = "AnalysisSimulateToolStripMenuItem"
        Me.AnalysisSimulateToolStripMenuItem.Size = New System.Drawing.Size(286, 34)
        Me.AnalysisSimulateToolStripMenuItem.Text = "Analysis/Simulate"
        '
        'CircuitText
        '
        Me.CircuitText.Font = New System.Drawing.Font("Consolas", 16.2!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CircuitText.ForeColor = System.Drawing.Color.Black
        Me.CircuitText.Location = New System.Drawing.Point(6, 55)
        Me.CircuitText.Name = "CircuitText"
        Me.CircuitText.Size = New System.Drawing.Size(337, 205)
        Me.CircuitText.TabIndex = 40
        Me.CircuitText.Text = ""
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'GroundBox
        '
        Me.GroundBox.Font = New System.Drawing.Font("Consolas", 7.8!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroundBox.Location = New System.Drawing.Point(106, 268)
        Me.GroundBox.Margin = New System.Windows.Forms.Padding(0)
        Me.GroundBox.Name = "GroundBox"
        Me.GroundBox.Size = New System.Drawing.Size(34, 26)
        Me.GroundBox.TabIndex = 43
        Me.GroundBox.Text = "0"
        Me.GroundBox.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'GBCircuit
        '
        Me.GBCircuit.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.GBCircuit.Controls.Add(Me.ModeText)
        Me.GBCircuit.Controls.Add(Me.CircuitName)
        Me.GBCircuit.Controls.Add(Me.ButExpand)
        Me.GBCircuit.Controls.Add(Me.ButClosed)
        Me.GBCircuit.Controls.Add(Me.PlotMode)
        Me.GBCircuit.Controls.Add(Me.CircuitComboBox)
        Me.GBCircuit.Controls.Add(Me.GroundNode)
        Me.GBCircuit.Controls.Add(Me.CircuitText)
        Me.GBCircuit.Controls.Add(Me.GroundBox)
        Me.GBCircuit.Font = New System.Drawing.Font("Consolas", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GBCircuit.ForeColor = System.Drawing.Color.Black
        Me.GBCircuit.Location = New System.Drawing.Point(9, 53)
        Me.GBCircuit.Margin = New System.Windows.Forms.Padding(0)
        Me.GBCircuit.Name = "GBCircuit"
        Me.GBCircuit.Size = New System.Drawing.Size(353, 335)
        Me.GBCircuit.TabIndex = 46
        Me.GBCircuit.TabStop = False
        Me.GBCircuit.Text = "Circuit Information"
        '
        'ModeText
        '
        Me.ModeText.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.ModeText.Font = New System.Drawing.Font("Consolas", 7.8!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ModeText.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.ModeText.Location = New System.Drawing.Point(171, 265)
        Me.ModeText.Name = "ModeText"
        Me.ModeText.Size = New System.Drawing.Size(66, 22)
        Me.ModeText.TabIndex = 54
        Me.ModeText.Text = "textMode"
        Me.ModeText.UseVisualStyleBackColor = True
        '
        'CircuitName
        '
        Me.CircuitName.AutoSize = True
        Me.CircuitName.Font = New System.Drawing.Font("Consolas", 10.2!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CircuitName.Location = New System.Drawing.Point(7, 28)
        Me.CircuitName.Name = "CircuitName"
        Me.CircuitName.Size = New System.Drawing.Size(154, 24)
        Me.CircuitName.TabIndex = 53
        Me.CircuitName.Text = "Circuit Name"
        '
        'ButExpand
        '
        Me.ButExpand.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.ButExpand.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.ButExpand.FlatAppearance.BorderSize = 0
        Me.ButExpand.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.ButExpand.Location = New System.Drawing.Point(280, 0)
        Me.ButExpand.Name = "ButExpand"
        Me.ButExpand.Size = New System.Drawing.Size(23, 23)
        Me.ButExpand.TabIndex = 52
        Me.ButExpand.Text = "□"
        Me.ButExpand.UseVisualStyleBackColor = False
        '
        'ButClosed
        '
        Me.ButClosed.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.ButClosed.FlatAppearance.BorderSize = 0
        Me.ButClosed.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.ButClosed.Location = New System.Drawing.Point(260, 0)
        Me.ButClosed.Name = "ButClosed"
        Me.ButClosed.Size = New System.Drawing.Size(23, 23)
        Me.ButClosed.TabIndex = 51
        Me.ButClosed.Text = "━"
        Me.ButClosed.UseVisualStyleBackColor = True
        '
        'PlotMode
        '
        Me.PlotMode.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.PlotMode.Font = New System.Drawing.Font("Consolas", 7.8!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.PlotMode.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.PlotMode.Location = New System.Drawing.Point(260, 265)
        Me.PlotMode.Name = "PlotMode"
        Me.PlotMode.Size = New System.Drawing.Size(66, 22)
        Me.PlotMode.TabIndex = 50
        Me.PlotMode.Text = "NodeMark"
        Me.PlotMode.UseVisualStyleBackColor = True
        '
        'CircuitComboBox
        '
        Me.CircuitComboBox.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.CircuitComboBox.FormattingEnabled = True
        Me.CircuitComboBox.Location = New System.Drawing.Point(143, 25)
        Me.CircuitComboBox.Name = "CircuitComboBox"
        Me.CircuitComboBox.Size = New System.Drawing.Size(183, 36)
        Me.CircuitComboBox.TabIndex = 48
        '
        'GroundNode
        '
        Me.GroundNode.AutoSize = True
        Me.GroundNode.Font = New System.Drawing.Font("Consolas", 7.8!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroundNode.Location = New System.Drawing.Point(6, 271)
        Me.GroundNode.Name = "GroundNode"
        Me.GroundNode.Size = New System.Drawing.Size(108, 19)
        Me.GroundNode.TabIndex = 46
        Me.GroundNode.Text = "Ground Node"
        '
        'SuPicture
        '
        Me.SuPicture.BackColor = System.Drawing.Color.White
        Me.SuPicture.Location = New System.Drawing.Point(549, 43)
        Me.SuPicture.Name = "SuPicture"
        Me.SuPicture.Size = New System.Drawing.Size(127, 170)
        Me.SuPicture.TabIndex = 47
        Me.SuPicture.TabStop = False
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(10.0!, 22.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(1068, 532)
        Me.Controls.Add(Me.GBCircuit)
        Me.Controls.Add(Me.MenuCircuit)
        Me.Controls.Add(Me.SuPicture)
        Me.Font = New System.Drawing.Font("Consolas", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MainMenuStrip = Me.MenuCircuit
        Me.Name = "Form1"
        Me.Text = " "
        Me.MenuCircuit.ResumeLayout(False)
        Me.MenuCircuit.PerformLayout()
        Me.GBCircuit.ResumeLayout(False)
        Me.GBCircuit.PerformLayout()
        CType(Me.SuPicture, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    ''' <summary>
    ''' WithEvents lets Handles clauses in other parts of this partial class attach to these
    ''' controls. Renaming a field here breaks those handlers.
    ''' </summary>
    Friend WithEvents MenuCircuit As System.Windows.Forms.MenuStrip
    ''' <summary>
    ''' Top-level menu whose drop-down is filled in InitializeComponent with the Open, New and Save
    ''' file items, so those three items appear only under this parent.
    ''' </summary>
    Friend WithEvents FileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents EditToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CircuitText As System.Windows.Forms.RichTextBox
    ''' <summary>
    ''' InitializeComponent sets FileName to "OpenFileDialog1", so the dialog shows that text as the
    ''' default file name unless code resets FileName before showing it.
    ''' </summary>
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    ''' <summary>
    ''' Starts with the text "0" from InitializeComponent; as a plain TextBox it holds any typed
    ''' string, so code that reads it gets text, not a number.
    ''' </summary>
    Friend WithEvents GroundBox As System.Windows.Forms.TextBox
    Friend WithEvents AnalysisToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' Nine controls sit in this group box's Controls, and their Locations are relative to the box,
    ''' so moving or resizing the box carries all of them together.
    ''' </summary>
    Friend WithEvents GBCircuit As System.Windows.Forms.GroupBox
    Friend WithEvents GroundNode As System.Windows.Forms.Label
    Friend WithEvents CircuitComboBox As System.Windows.Forms.ComboBox
    ''' <summary>
    ''' Added to the form itself rather than to GBCircuit, so its Location of (549, 43) is in form
    ''' client coordinates.
    ''' </summary>
    Friend WithEvents SuPicture As System.Windows.Forms.PictureBox
    Friend WithEvents PlotMode As System.Windows.Forms.Button
    ''' <summary>
    ''' Placed at x = 280 with width 23 while ButClosed sits at x = 260 with width 23, so the two
    ''' buttons overlap by 3 pixels (260 + 23 = 283) on the caption row of the group box.
    ''' </summary>
    Friend WithEvents ButExpand As System.Windows.Forms.Button
    Friend WithEvents ButClosed As System.Windows.Forms.Button
    Friend WithEvents CircuitName As System.Windows.Forms.Label
    Friend WithEvents NewFileToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents OpenFileToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CreatANewCircuitToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SaveFileToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DeleteACircuitToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SaveTheCircuitsFigureToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents LoadTheCircuitsFigureToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AnalysisSimulateToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CopyCircuitTextToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PastCircuitTextToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SaveAsANewCircuitToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DeleteTheCircuitsFigureToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CutCircuitTextToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ModeText As System.Windows.Forms.Button

    Private NewVersion As Boolean 'ファイルのversion
    Private PathFile As String 'ファイルのパス
    Private PathResult As String '結果を読み込むパス
    Private ErrorText As String '{代入するために
    '-----解析に使うフラッグ-------
    Private ErrorFlagParse As Boolean
    Private FlagBlockL2 As Boolean
    '-----Node_split---------------
    Private IncNode As Integer '-> Rich text box 
    '-----Figure
    Private FullPathFig As String '図のパス
    Private FullPath As String
    Private pF As ClassPlotBuffer.PlotAttributes
    Private MyPlot As PlotBufferSu
    Private PlotSourceNo As Integer '電源の経路番号
    '-----結果の文字列保存場所,フラグ----
    Private FileResultText As String '結果の文字列
    Private SuperpositionText As String '重ね合わせの文字列
    Private ResultText As String '直接表示の結果
    Private ResultTextFlag As Boolean
    '-----描画場所のセット------------
    Private currentContext As BufferedGraphicsContext
    ''' <summary>
    ''' BufferedGraphics draws off screen: drawing goes to myBuffer.Graphics and appears only when
    ''' Render copies it to the target, so myBuffer must be allocated from currentContext before any
    ''' drawing.
    ''' </summary>
    Private myBuffer As BufferedGraphics
    Private penSet As Pen
    Private BrushSet As Brush
    ''' <summary>
    ''' The field initializer creates this FontFamily once for each form instance when the form is
    ''' constructed.
    ''' </summary>
    Private fontFamily As FontFamily = New FontFamily("Consolas")
    Private FontSu As Font
    Private Sp As Point
    ''' <summary>
    ''' Drawing multiplies unit coordinates by this factor; for example, a value of 20 draws a
    ''' length of 3 units as 60 pixels.
    ''' </summary>
    Private AllScale As Single   'グラフ全体の倍率pixel/unit
    '-----
    Private FormText As String 'Titleを代入するため
    Private CopyText As String 'Copy用
    '-----ルンケッタプロセスのデータ
    Private Rdata(,) As Double '　K-Branchのoriginal ddata 
    Private rDataNo As Integer
    Private rBranch As Integer
    ''' <summary>
    ''' The As clause applies to every name in the list, so all four bounds are Double.
    ''' </summary>
    Private rxmax, rxmin, rymax, rymin As Double 'Maxの大きさ
    Private CrossRealZeroK() As String
    Private CrossRealZeroKNo As Integer
    '-----連立方程式を解く際に用いるデータ
    Private A As Double(,)
    ''' <summary>
    ''' With A as the coefficient matrix, this is the right-hand side and x the unknowns, so for n
    ''' unknowns A is n by n and b and x each have n entries.
    ''' </summary>
    Private b As Double()
    Private x As Double()
    ''' <summary>
    ''' Complex32 keeps single-precision parts, so complex solutions carry less precision than the
    ''' Double real path in A, b and x.
    ''' </summary>
    Private cA As Complex32(,)
    Private cb As Complex32()
    Private cx As Complex32()
    '-----連立方程式を解く際に用いるラプラス関数用データ
    Private LsA As NDPolynomial(,)
    Private Lsb As NDPolynomial()
    Private Lsx As NDPolynomial()
    ''' <summary>
    ''' Both the real and imaginary parts are EmptySingle, so an equality test against Empty is True
    ''' only when both parts of the other value match.
    ''' </summary>
    Private Empty As Complex32 = New Complex32(EmptySingle, EmptySingle)
    Private NDPEmpty As NDPolynomial
    Private tempNDP As NDPolynomial
    Private tempIL As InverseLaplace
    '-----CircuitCombobox
    Private GBcircuitWidth As Integer
    ''' <summary>
    ''' This is a Double while AllScale is a Single, so a product of the two is a Double and narrows
    ''' when stored back into AllScale.
    ''' </summary>
    Private zoomfactor As Double

End Class
