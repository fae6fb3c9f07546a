<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmPatterns
    Inherits ZenveLor.frmBase

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents cmdEditPattern As System.Windows.Forms.Button
    Friend WithEvents tdbPatterns As C1.Win.C1TrueDBGrid.C1TrueDBGrid
    Friend WithEvents cmdClose As System.Windows.Forms.Button
    Friend WithEvents optTagVisibilityNone As System.Windows.Forms.RadioButton
    Friend WithEvents optTagVisibilityRightEdge As System.Windows.Forms.RadioButton
    Friend WithEvents optTagVisibilityAll As System.Windows.Forms.RadioButton
    Friend WithEvents optPatternVisibilityNone As System.Windows.Forms.RadioButton
    Friend WithEvents optPatternVisibilityRightEdge As System.Windows.Forms.RadioButton
    Friend WithEvents optPatternVisibilityAll As System.Windows.Forms.RadioButton
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents fraPatterns As System.Windows.Forms.GroupBox
    Friend WithEvents fraTags As System.Windows.Forms.GroupBox
    Friend WithEvents optPatternVisibilityMostRecent As System.Windows.Forms.RadioButton
    Friend WithEvents optTagVisibilityMostRecent As System.Windows.Forms.RadioButton
    Friend WithEvents cmdStrength As Button
    Friend WithEvents fraPivots As GroupBox
    Friend WithEvents chkPivotsST As CheckBox
    Friend WithEvents chkPivotsMT As CheckBox
    Friend WithEvents chkPivotsLT As CheckBox
    Friend WithEvents fraAssistantDisplay As GroupBox
    Friend WithEvents cmdChangeTextColor As Button
    Friend WithEvents dlgColor As ColorDialog
    Friend WithEvents lblAssistantTextColor As Label
    Friend WithEvents lblAssistantText As Label
    Friend WithEvents fraFibonacci As GroupBox
    Friend WithEvents chkFibST As CheckBox
    Friend WithEvents chkFibMT As CheckBox
    Friend WithEvents chkFibLT As CheckBox
    Friend WithEvents txtBarsToRun As TextBox
    Friend WithEvents fraAnalyzeSettings As GroupBox
    Friend WithEvents lblAnalyzeBars As Label
    Friend WithEvents lblNumBarsToAnalyze As Label
    Friend WithEvents fraRightEdge As GroupBox
    Friend WithEvents lblDisplayBars As Label
    Friend WithEvents txtRightEdge As TextBox
    Friend WithEvents lblRightEdge As Label
    Friend WithEvents chkDisplayForming As CheckBox
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmPatterns))
        Me.cmdEditPattern = New System.Windows.Forms.Button()
        Me.tdbPatterns = New C1.Win.C1TrueDBGrid.C1TrueDBGrid()
        Me.cmdClose = New System.Windows.Forms.Button()
        Me.fraPatterns = New System.Windows.Forms.GroupBox()
        Me.optPatternVisibilityMostRecent = New System.Windows.Forms.RadioButton()
        Me.optPatternVisibilityNone = New System.Windows.Forms.RadioButton()
        Me.optPatternVisibilityRightEdge = New System.Windows.Forms.RadioButton()
        Me.optPatternVisibilityAll = New System.Windows.Forms.RadioButton()
        Me.fraTags = New System.Windows.Forms.GroupBox()
        Me.optTagVisibilityMostRecent = New System.Windows.Forms.RadioButton()
        Me.optTagVisibilityNone = New System.Windows.Forms.RadioButton()
        Me.optTagVisibilityRightEdge = New System.Windows.Forms.RadioButton()
        Me.optTagVisibilityAll = New System.Windows.Forms.RadioButton()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.cmdStrength = New System.Windows.Forms.Button()
        Me.fraPivots = New System.Windows.Forms.GroupBox()
        Me.chkPivotsLT = New System.Windows.Forms.CheckBox()
        Me.chkPivotsMT = New System.Windows.Forms.CheckBox()
        Me.chkPivotsST = New System.Windows.Forms.CheckBox()
        Me.fraAssistantDisplay = New System.Windows.Forms.GroupBox()
        Me.cmdChangeTextColor = New System.Windows.Forms.Button()
        Me.lblAssistantTextColor = New System.Windows.Forms.Label()
        Me.lblAssistantText = New System.Windows.Forms.Label()
        Me.dlgColor = New System.Windows.Forms.ColorDialog()
        Me.fraFibonacci = New System.Windows.Forms.GroupBox()
        Me.chkFibLT = New System.Windows.Forms.CheckBox()
        Me.chkFibMT = New System.Windows.Forms.CheckBox()
        Me.chkFibST = New System.Windows.Forms.CheckBox()
        Me.fraAnalyzeSettings = New System.Windows.Forms.GroupBox()
        Me.lblNumBarsToAnalyze = New System.Windows.Forms.Label()
        Me.lblAnalyzeBars = New System.Windows.Forms.Label()
        Me.txtBarsToRun = New System.Windows.Forms.TextBox()
        Me.fraRightEdge = New System.Windows.Forms.GroupBox()
        Me.chkDisplayForming = New System.Windows.Forms.CheckBox()
        Me.lblDisplayBars = New System.Windows.Forms.Label()
        Me.txtRightEdge = New System.Windows.Forms.TextBox()
        Me.lblRightEdge = New System.Windows.Forms.Label()
        CType(Me.tdbPatterns, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.fraPatterns.SuspendLayout()
        Me.fraTags.SuspendLayout()
        Me.fraPivots.SuspendLayout()
        Me.fraAssistantDisplay.SuspendLayout()
        Me.fraFibonacci.SuspendLayout()
        Me.fraAnalyzeSettings.SuspendLayout()
        Me.fraRightEdge.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdEditPattern
        '
        Me.cmdEditPattern.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdEditPattern.Location = New System.Drawing.Point(372, 4)
        Me.cmdEditPattern.Name = "cmdEditPattern"
        Me.cmdEditPattern.Size = New System.Drawing.Size(64, 24)
        Me.cmdEditPattern.TabIndex = 2
        Me.cmdEditPattern.Text = "&Edit"
        '
        'tdbPatterns
        '
        Me.tdbPatterns.AllowRowSelect = False
        Me.tdbPatterns.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tdbPatterns.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.tdbPatterns.FetchRowStyles = True
        Me.tdbPatterns.FlatStyle = C1.Win.C1TrueDBGrid.FlatModeEnum.Standard
        Me.tdbPatterns.GroupByCaption = "Drag a column header here to group by that column"
        Me.tdbPatterns.Images.Add(CType(resources.GetObject("tdbPatterns.Images"), System.Drawing.Image))
        Me.tdbPatterns.Location = New System.Drawing.Point(4, 4)
        Me.tdbPatterns.MultiSelect = C1.Win.C1TrueDBGrid.MultiSelectEnum.None
        Me.tdbPatterns.Name = "tdbPatterns"
        Me.tdbPatterns.PreviewInfo.Location = New System.Drawing.Point(0, 0)
        Me.tdbPatterns.PreviewInfo.Size = New System.Drawing.Size(0, 0)
        Me.tdbPatterns.PreviewInfo.ZoomFactor = 75.0R
        Me.tdbPatterns.PrintInfo.PageSettings = CType(resources.GetObject("tdbPatterns.PrintInfo.PageSettings"), System.Drawing.Printing.PageSettings)
        Me.tdbPatterns.RecordSelectors = False
        Me.tdbPatterns.Size = New System.Drawing.Size(364, 168)
        Me.tdbPatterns.TabIndex = 1
        Me.tdbPatterns.Text = "C1TrueDBGrid1"
        Me.tdbPatterns.PropBag = resources.GetString("tdbPatterns.PropBag")
        '
        'cmdClose
        '
        Me.cmdClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdClose.Location = New System.Drawing.Point(372, 512)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Size = New System.Drawing.Size(64, 24)
        Me.cmdClose.TabIndex = 0
        Me.cmdClose.Text = "&Close"
        '
        'fraPatterns
        '
        Me.fraPatterns.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraPatterns.Controls.Add(Me.optPatternVisibilityMostRecent)
        Me.fraPatterns.Controls.Add(Me.optPatternVisibilityNone)
        Me.fraPatterns.Controls.Add(Me.optPatternVisibilityRightEdge)
        Me.fraPatterns.Controls.Add(Me.optPatternVisibilityAll)
        Me.fraPatterns.Location = New System.Drawing.Point(4, 224)
        Me.fraPatterns.Name = "fraPatterns"
        Me.fraPatterns.Size = New System.Drawing.Size(433, 40)
        Me.fraPatterns.TabIndex = 3
        Me.fraPatterns.TabStop = False
        Me.fraPatterns.Text = "Patterns to Display"
        '
        'optPatternVisibilityMostRecent
        '
        Me.optPatternVisibilityMostRecent.Location = New System.Drawing.Point(220, 20)
        Me.optPatternVisibilityMostRecent.Name = "optPatternVisibilityMostRecent"
        Me.optPatternVisibilityMostRecent.Size = New System.Drawing.Size(120, 16)
        Me.optPatternVisibilityMostRecent.TabIndex = 2
        Me.optPatternVisibilityMostRecent.Text = "&Most Recent"
        '
        'optPatternVisibilityNone
        '
        Me.optPatternVisibilityNone.Location = New System.Drawing.Point(344, 20)
        Me.optPatternVisibilityNone.Name = "optPatternVisibilityNone"
        Me.optPatternVisibilityNone.Size = New System.Drawing.Size(84, 16)
        Me.optPatternVisibilityNone.TabIndex = 3
        Me.optPatternVisibilityNone.Text = "&None"
        '
        'optPatternVisibilityRightEdge
        '
        Me.optPatternVisibilityRightEdge.Location = New System.Drawing.Point(88, 20)
        Me.optPatternVisibilityRightEdge.Name = "optPatternVisibilityRightEdge"
        Me.optPatternVisibilityRightEdge.Size = New System.Drawing.Size(128, 16)
        Me.optPatternVisibilityRightEdge.TabIndex = 1
        Me.optPatternVisibilityRightEdge.Text = "&Right Edge Only"
        '
        'optPatternVisibilityAll
        '
        Me.optPatternVisibilityAll.Location = New System.Drawing.Point(8, 20)
        Me.optPatternVisibilityAll.Name = "optPatternVisibilityAll"
        Me.optPatternVisibilityAll.Size = New System.Drawing.Size(76, 16)
        Me.optPatternVisibilityAll.TabIndex = 0
        Me.optPatternVisibilityAll.Text = "&All"
        '
        'fraTags
        '
        Me.fraTags.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraTags.Controls.Add(Me.optTagVisibilityMostRecent)
        Me.fraTags.Controls.Add(Me.optTagVisibilityNone)
        Me.fraTags.Controls.Add(Me.optTagVisibilityRightEdge)
        Me.fraTags.Controls.Add(Me.optTagVisibilityAll)
        Me.fraTags.Location = New System.Drawing.Point(4, 268)
        Me.fraTags.Name = "fraTags"
        Me.fraTags.Size = New System.Drawing.Size(433, 40)
        Me.fraTags.TabIndex = 4
        Me.fraTags.TabStop = False
        Me.fraTags.Text = "Assistant Tags to Display"
        '
        'optTagVisibilityMostRecent
        '
        Me.optTagVisibilityMostRecent.Location = New System.Drawing.Point(220, 20)
        Me.optTagVisibilityMostRecent.Name = "optTagVisibilityMostRecent"
        Me.optTagVisibilityMostRecent.Size = New System.Drawing.Size(120, 16)
        Me.optTagVisibilityMostRecent.TabIndex = 2
        Me.optTagVisibilityMostRecent.Text = "&Most Recent"
        '
        'optTagVisibilityNone
        '
        Me.optTagVisibilityNone.Location = New System.Drawing.Point(344, 20)
        Me.optTagVisibilityNone.Name = "optTagVisibilityNone"
        Me.optTagVisibilityNone.Size = New System.Drawing.Size(84, 16)
        Me.optTagVisibilityNone.TabIndex = 3
        Me.optTagVisibilityNone.Text = "&None"
        '
        'optTagVisibilityRightEdge
        '
        Me.optTagVisibilityRightEdge.Location = New System.Drawing.Point(88, 20)
        Me.optTagVisibilityRightEdge.Name = "optTagVisibilityRightEdge"
        Me.optTagVisibilityRightEdge.Size = New System.Drawing.Size(128, 16)
        Me.optTagVisibilityRightEdge.TabIndex = 1
        Me.optTagVisibilityRightEdge.Text = "&Right Edge Only"
        '
        'optTagVisibilityAll
        '
        Me.optTagVisibilityAll.Location = New System.Drawing.Point(8, 20)
        Me.optTagVisibilityAll.Name = "optTagVisibilityAll"
        Me.optTagVisibilityAll.Size = New System.Drawing.Size(76, 16)
        Me.optTagVisibilityAll.TabIndex = 0
        Me.optTagVisibilityAll.Text = "&All"
        '
        'cmdStrength
        '
        Me.cmdStrength.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdStrength.Location = New System.Drawing.Point(302, 512)
        Me.cmdStrength.Name = "cmdStrength"
        Me.cmdStrength.Size = New System.Drawing.Size(64, 24)
        Me.cmdStrength.TabIndex = 9
        Me.cmdStrength.Text = "&Strength"
        '
        'fraPivots
        '
        Me.fraPivots.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraPivots.Controls.Add(Me.chkPivotsLT)
        Me.fraPivots.Controls.Add(Me.chkPivotsMT)
        Me.fraPivots.Controls.Add(Me.chkPivotsST)
        Me.fraPivots.Location = New System.Drawing.Point(4, 406)
        Me.fraPivots.Name = "fraPivots"
        Me.fraPivots.Size = New System.Drawing.Size(433, 56)
        Me.fraPivots.TabIndex = 7
        Me.fraPivots.TabStop = False
        Me.fraPivots.Text = "Pivot Points to Display"
        '
        'chkPivotsLT
        '
        Me.chkPivotsLT.Appearance = System.Windows.Forms.Appearance.Button
        Me.chkPivotsLT.Image = CType(resources.GetObject("chkPivotsLT.Image"), System.Drawing.Image)
        Me.chkPivotsLT.Location = New System.Drawing.Point(292, 16)
        Me.chkPivotsLT.Name = "chkPivotsLT"
        Me.chkPivotsLT.Size = New System.Drawing.Size(44, 36)
        Me.chkPivotsLT.TabIndex = 2
        '
        'chkPivotsMT
        '
        Me.chkPivotsMT.Appearance = System.Windows.Forms.Appearance.Button
        Me.chkPivotsMT.Image = CType(resources.GetObject("chkPivotsMT.Image"), System.Drawing.Image)
        Me.chkPivotsMT.Location = New System.Drawing.Point(190, 16)
        Me.chkPivotsMT.Name = "chkPivotsMT"
        Me.chkPivotsMT.Size = New System.Drawing.Size(44, 36)
        Me.chkPivotsMT.TabIndex = 1
        '
        'chkPivotsST
        '
        Me.chkPivotsST.Appearance = System.Windows.Forms.Appearance.Button
        Me.chkPivotsST.Image = CType(resources.GetObject("chkPivotsST.Image"), System.Drawing.Image)
        Me.chkPivotsST.Location = New System.Drawing.Point(90, 16)
        Me.chkPivotsST.Name = "chkPivotsST"
        Me.chkPivotsST.Size = New System.Drawing.Size(44, 36)
        Me.chkPivotsST.TabIndex = 0
        '
        'fraAssistantDisplay
        '
        Me.fraAssistantDisplay.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraAssistantDisplay.Controls.Add(Me.cmdChangeTextColor)
        Me.fraAssistantDisplay.Controls.Add(Me.lblAssistantTextColor)
        Me.fraAssistantDisplay.Controls.Add(Me.lblAssistantText)
        Me.fraAssistantDisplay.Location = New System.Drawing.Point(4, 356)
        Me.fraAssistantDisplay.Name = "fraAssistantDisplay"
        Me.fraAssistantDisplay.Size = New System.Drawing.Size(433, 45)
        Me.fraAssistantDisplay.TabIndex = 6
        Me.fraAssistantDisplay.TabStop = False
        Me.fraAssistantDisplay.Text = "Assistant Display Settings"
        '
        'cmdChangeTextColor
        '
        Me.cmdChangeTextColor.Location = New System.Drawing.Point(222, 17)
        Me.cmdChangeTextColor.Name = "cmdChangeTextColor"
        Me.cmdChangeTextColor.Size = New System.Drawing.Size(64, 24)
        Me.cmdChangeTextColor.TabIndex = 2
        Me.cmdChangeTextColor.Text = "&Change.."
        '
        'lblAssistantTextColor
        '
        Me.lblAssistantTextColor.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblAssistantTextColor.Location = New System.Drawing.Point(124, 18)
        Me.lblAssistantTextColor.Name = "lblAssistantTextColor"
        Me.lblAssistantTextColor.Size = New System.Drawing.Size(92, 22)
        Me.lblAssistantTextColor.TabIndex = 1
        '
        'lblAssistantText
        '
        Me.lblAssistantText.Location = New System.Drawing.Point(8, 22)
        Me.lblAssistantText.Name = "lblAssistantText"
        Me.lblAssistantText.Size = New System.Drawing.Size(112, 16)
        Me.lblAssistantText.TabIndex = 0
        Me.lblAssistantText.Text = "Assistant Text Color: "
        '
        'fraFibonacci
        '
        Me.fraFibonacci.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraFibonacci.Controls.Add(Me.chkFibLT)
        Me.fraFibonacci.Controls.Add(Me.chkFibMT)
        Me.fraFibonacci.Controls.Add(Me.chkFibST)
        Me.fraFibonacci.Location = New System.Drawing.Point(4, 466)
        Me.fraFibonacci.Name = "fraFibonacci"
        Me.fraFibonacci.Size = New System.Drawing.Size(433, 40)
        Me.fraFibonacci.TabIndex = 8
        Me.fraFibonacci.TabStop = False
        Me.fraFibonacci.Text = "Fibonacci Indicators to Display"
        '
        'chkFibLT
        '
        Me.chkFibLT.Location = New System.Drawing.Point(344, 20)
        Me.chkFibLT.Name = "chkFibLT"
        Me.chkFibLT.Size = New System.Drawing.Size(84, 16)
        Me.chkFibLT.TabIndex = 2
        Me.chkFibLT.Text = "Long"
        '
        'chkFibMT
        '
        Me.chkFibMT.Location = New System.Drawing.Point(176, 20)
        Me.chkFibMT.Name = "chkFibMT"
        Me.chkFibMT.Size = New System.Drawing.Size(108, 16)
        Me.chkFibMT.TabIndex = 1
        Me.chkFibMT.Text = "Medium"
        '
        'chkFibST
        '
        Me.chkFibST.Location = New System.Drawing.Point(8, 20)
        Me.chkFibST.Name = "chkFibST"
        Me.chkFibST.Size = New System.Drawing.Size(108, 16)
        Me.chkFibST.TabIndex = 0
        Me.chkFibST.Text = "Short"
        '
        'fraAnalyzeSettings
        '
        Me.fraAnalyzeSettings.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraAnalyzeSettings.BackColor = System.Drawing.SystemColors.Control
        Me.fraAnalyzeSettings.Controls.Add(Me.lblNumBarsToAnalyze)
        Me.fraAnalyzeSettings.Controls.Add(Me.lblAnalyzeBars)
        Me.fraAnalyzeSettings.Controls.Add(Me.txtBarsToRun)
        Me.fraAnalyzeSettings.Location = New System.Drawing.Point(4, 180)
        Me.fraAnalyzeSettings.Name = "fraAnalyzeSettings"
        Me.fraAnalyzeSettings.Size = New System.Drawing.Size(433, 40)
        Me.fraAnalyzeSettings.TabIndex = 2
        Me.fraAnalyzeSettings.TabStop = False
        Me.fraAnalyzeSettings.Text = "Analyze Settings"
        '
        'lblNumBarsToAnalyze
        '
        Me.lblNumBarsToAnalyze.Location = New System.Drawing.Point(8, 20)
        Me.lblNumBarsToAnalyze.Name = "lblNumBarsToAnalyze"
        Me.lblNumBarsToAnalyze.Size = New System.Drawing.Size(152, 16)
        Me.lblNumBarsToAnalyze.TabIndex = 3
        Me.lblNumBarsToAnalyze.Text = "Number of Bars to Analyze:"
        '
        'lblAnalyzeBars
        '
        Me.lblAnalyzeBars.Location = New System.Drawing.Point(204, 20)
        Me.lblAnalyzeBars.Name = "lblAnalyzeBars"
        Me.lblAnalyzeBars.Size = New System.Drawing.Size(32, 16)
        Me.lblAnalyzeBars.TabIndex = 2
        Me.lblAnalyzeBars.Text = "bars"
        '
        'txtBarsToRun
        '
        Me.txtBarsToRun.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtBarsToRun.Location = New System.Drawing.Point(163, 16)
        Me.txtBarsToRun.MaxLength = 4
        Me.txtBarsToRun.Name = "txtBarsToRun"
        Me.txtBarsToRun.Size = New System.Drawing.Size(33, 20)
        Me.txtBarsToRun.TabIndex = 1
        Me.txtBarsToRun.Text = "500"
        '
        'fraRightEdge
        '
        Me.fraRightEdge.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraRightEdge.BackColor = System.Drawing.SystemColors.Control
        Me.fraRightEdge.Controls.Add(Me.chkDisplayForming)
        Me.fraRightEdge.Controls.Add(Me.lblDisplayBars)
        Me.fraRightEdge.Controls.Add(Me.txtRightEdge)
        Me.fraRightEdge.Controls.Add(Me.lblRightEdge)
        Me.fraRightEdge.Location = New System.Drawing.Point(4, 312)
        Me.fraRightEdge.Name = "fraRightEdge"
        Me.fraRightEdge.Size = New System.Drawing.Size(433, 40)
        Me.fraRightEdge.TabIndex = 5
        Me.fraRightEdge.TabStop = False
        Me.fraRightEdge.Text = "Focus List && Charts Display Tolerance (Right Edge Only)"
        '
        'chkDisplayForming
        '
        Me.chkDisplayForming.Location = New System.Drawing.Point(280, 20)
        Me.chkDisplayForming.Name = "chkDisplayForming"
        Me.chkDisplayForming.Size = New System.Drawing.Size(148, 16)
        Me.chkDisplayForming.TabIndex = 4
        Me.chkDisplayForming.Text = "&Display Forming Patterns"
        '
        'lblDisplayBars
        '
        Me.lblDisplayBars.Location = New System.Drawing.Point(248, 20)
        Me.lblDisplayBars.Name = "lblDisplayBars"
        Me.lblDisplayBars.Size = New System.Drawing.Size(32, 16)
        Me.lblDisplayBars.TabIndex = 3
        Me.lblDisplayBars.Text = "bars"
        '
        'txtRightEdge
        '
        Me.txtRightEdge.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtRightEdge.Location = New System.Drawing.Point(216, 16)
        Me.txtRightEdge.MaxLength = 3
        Me.txtRightEdge.Name = "txtRightEdge"
        Me.txtRightEdge.Size = New System.Drawing.Size(32, 20)
        Me.txtRightEdge.TabIndex = 1
        Me.txtRightEdge.Text = "5"
        '
        'lblRightEdge
        '
        Me.lblRightEdge.Location = New System.Drawing.Point(8, 20)
        Me.lblRightEdge.Name = "lblRightEdge"
        Me.lblRightEdge.Size = New System.Drawing.Size(224, 16)
        Me.lblRightEdge.TabIndex = 0
        Me.lblRightEdge.Text = "Display Patterns&&Tags Found Within Last:"
        '
        'frmPatterns
        '
        Me.AcceptButton = Me.cmdClose
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(440, 540)
        Me.Controls.Add(Me.fraRightEdge)
        Me.Controls.Add(Me.fraAnalyzeSettings)
        Me.Controls.Add(Me.fraFibonacci)
        Me.Controls.Add(Me.fraAssistantDisplay)
        Me.Controls.Add(Me.fraPivots)
        Me.Controls.Add(Me.cmdStrength)
        Me.Controls.Add(Me.fraTags)
        Me.Controls.Add(Me.fraPatterns)
        Me.Controls.Add(Me.cmdClose)
        Me.Controls.Add(Me.cmdEditPattern)
        Me.Controls.Add(Me.tdbPatterns)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmPatterns"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "frmPatterns"
        CType(Me.tdbPatterns, System.ComponentModel.ISupportInitialize).EndInit()
        Me.fraPatterns.ResumeLayout(False)
        Me.fraTags.ResumeLayout(False)
        Me.fraPivots.ResumeLayout(False)
        Me.fraAssistantDisplay.ResumeLayout(False)
        Me.fraFibonacci.ResumeLayout(False)
        Me.fraAnalyzeSettings.ResumeLayout(False)
        Me.fraAnalyzeSettings.PerformLayout()
        Me.fraRightEdge.ResumeLayout(False)
        Me.fraRightEdge.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

End Class
