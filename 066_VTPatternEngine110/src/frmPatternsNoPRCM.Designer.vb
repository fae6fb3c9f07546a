<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmPatternsNoPRCM
    Inherits ZenveLor.frmBase

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmPatternsNoPRCM))
        Me.cmdClose = New System.Windows.Forms.Button()
        Me.fraTrendLines = New System.Windows.Forms.GroupBox()
        Me.chkTrendLineLong = New System.Windows.Forms.CheckBox()
        Me.chkTrendLineMedium = New System.Windows.Forms.CheckBox()
        Me.chkTrendLineShort = New System.Windows.Forms.CheckBox()
        Me.fraSupport = New System.Windows.Forms.GroupBox()
        Me.chkSupportLong = New System.Windows.Forms.CheckBox()
        Me.chkSupportMedium = New System.Windows.Forms.CheckBox()
        Me.chkSupportShort = New System.Windows.Forms.CheckBox()
        Me.fraCandles = New System.Windows.Forms.GroupBox()
        Me.optCandlesAll = New System.Windows.Forms.RadioButton()
        Me.optCandlesNone = New System.Windows.Forms.RadioButton()
        Me.fraFibonacci = New System.Windows.Forms.GroupBox()
        Me.chkFibonacciLong = New System.Windows.Forms.CheckBox()
        Me.chkFibonacciMedium = New System.Windows.Forms.CheckBox()
        Me.chkFibonacciShort = New System.Windows.Forms.CheckBox()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.fraPivots = New System.Windows.Forms.GroupBox()
        Me.chkPivotsLT = New System.Windows.Forms.CheckBox()
        Me.chkPivotsMT = New System.Windows.Forms.CheckBox()
        Me.chkPivotsST = New System.Windows.Forms.CheckBox()
        Me.fraAssistantDisplay = New System.Windows.Forms.GroupBox()
        Me.chkShowTags = New System.Windows.Forms.CheckBox()
        Me.cmdChangeTextColor = New System.Windows.Forms.Button()
        Me.lblAssistantTextColor = New System.Windows.Forms.Label()
        Me.lblAssistantText = New System.Windows.Forms.Label()
        Me.dlgColor = New System.Windows.Forms.ColorDialog()
        Me.fraFibonacciIndi = New System.Windows.Forms.GroupBox()
        Me.chkFibLT = New System.Windows.Forms.CheckBox()
        Me.chkFibMT = New System.Windows.Forms.CheckBox()
        Me.chkFibST = New System.Windows.Forms.CheckBox()
        Me.fraRightEdge = New System.Windows.Forms.GroupBox()
        Me.lblDisplayBars = New System.Windows.Forms.Label()
        Me.chkDisplayForming = New System.Windows.Forms.CheckBox()
        Me.txtRightEdge = New System.Windows.Forms.TextBox()
        Me.lblRightEdge = New System.Windows.Forms.Label()
        Me.fraTrendLines.SuspendLayout()
        Me.fraSupport.SuspendLayout()
        Me.fraCandles.SuspendLayout()
        Me.fraFibonacci.SuspendLayout()
        Me.fraPivots.SuspendLayout()
        Me.fraAssistantDisplay.SuspendLayout()
        Me.fraFibonacciIndi.SuspendLayout()
        Me.fraRightEdge.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdClose
        '
        Me.cmdClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdClose.Location = New System.Drawing.Point(240, 436)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Size = New System.Drawing.Size(64, 24)
        Me.cmdClose.TabIndex = 5
        Me.cmdClose.Text = "&Close"
        '
        'fraTrendLines
        '
        Me.fraTrendLines.Controls.Add(Me.chkTrendLineLong)
        Me.fraTrendLines.Controls.Add(Me.chkTrendLineMedium)
        Me.fraTrendLines.Controls.Add(Me.chkTrendLineShort)
        Me.fraTrendLines.Location = New System.Drawing.Point(4, 4)
        Me.fraTrendLines.Name = "fraTrendLines"
        Me.fraTrendLines.Size = New System.Drawing.Size(301, 44)
        Me.fraTrendLines.TabIndex = 0
        Me.fraTrendLines.TabStop = False
        Me.fraTrendLines.Text = "Trend Lines"
        '
        'chkTrendLineLong
        '
        Me.chkTrendLineLong.Location = New System.Drawing.Point(208, 20)
        Me.chkTrendLineLong.Name = "chkTrendLineLong"
        Me.chkTrendLineLong.Size = New System.Drawing.Size(88, 20)
        Me.chkTrendLineLong.TabIndex = 2
        Me.chkTrendLineLong.Text = "Long"
        '
        'chkTrendLineMedium
        '
        Me.chkTrendLineMedium.Location = New System.Drawing.Point(108, 20)
        Me.chkTrendLineMedium.Name = "chkTrendLineMedium"
        Me.chkTrendLineMedium.Size = New System.Drawing.Size(96, 20)
        Me.chkTrendLineMedium.TabIndex = 1
        Me.chkTrendLineMedium.Text = "Medium"
        '
        'chkTrendLineShort
        '
        Me.chkTrendLineShort.Location = New System.Drawing.Point(8, 20)
        Me.chkTrendLineShort.Name = "chkTrendLineShort"
        Me.chkTrendLineShort.Size = New System.Drawing.Size(96, 20)
        Me.chkTrendLineShort.TabIndex = 0
        Me.chkTrendLineShort.Text = "Short"
        '
        'fraSupport
        '
        Me.fraSupport.Controls.Add(Me.chkSupportLong)
        Me.fraSupport.Controls.Add(Me.chkSupportMedium)
        Me.fraSupport.Controls.Add(Me.chkSupportShort)
        Me.fraSupport.Location = New System.Drawing.Point(4, 52)
        Me.fraSupport.Name = "fraSupport"
        Me.fraSupport.Size = New System.Drawing.Size(301, 44)
        Me.fraSupport.TabIndex = 1
        Me.fraSupport.TabStop = False
        Me.fraSupport.Text = "Support/Resistance Lines"
        '
        'chkSupportLong
        '
        Me.chkSupportLong.Location = New System.Drawing.Point(208, 20)
        Me.chkSupportLong.Name = "chkSupportLong"
        Me.chkSupportLong.Size = New System.Drawing.Size(88, 20)
        Me.chkSupportLong.TabIndex = 2
        Me.chkSupportLong.Text = "Long"
        '
        'chkSupportMedium
        '
        Me.chkSupportMedium.Location = New System.Drawing.Point(108, 20)
        Me.chkSupportMedium.Name = "chkSupportMedium"
        Me.chkSupportMedium.Size = New System.Drawing.Size(96, 20)
        Me.chkSupportMedium.TabIndex = 1
        Me.chkSupportMedium.Text = "Medium"
        '
        'chkSupportShort
        '
        Me.chkSupportShort.Location = New System.Drawing.Point(8, 20)
        Me.chkSupportShort.Name = "chkSupportShort"
        Me.chkSupportShort.Size = New System.Drawing.Size(96, 20)
        Me.chkSupportShort.TabIndex = 0
        Me.chkSupportShort.Text = "Short"
        '
        'fraCandles
        '
        Me.fraCandles.Controls.Add(Me.optCandlesAll)
        Me.fraCandles.Controls.Add(Me.optCandlesNone)
        Me.fraCandles.Location = New System.Drawing.Point(4, 148)
        Me.fraCandles.Name = "fraCandles"
        Me.fraCandles.Size = New System.Drawing.Size(301, 40)
        Me.fraCandles.TabIndex = 3
        Me.fraCandles.TabStop = False
        Me.fraCandles.Text = "Candles"
        '
        'optCandlesAll
        '
        Me.optCandlesAll.Location = New System.Drawing.Point(108, 20)
        Me.optCandlesAll.Name = "optCandlesAll"
        Me.optCandlesAll.Size = New System.Drawing.Size(188, 16)
        Me.optCandlesAll.TabIndex = 1
        Me.optCandlesAll.Text = "All"
        '
        'optCandlesNone
        '
        Me.optCandlesNone.Location = New System.Drawing.Point(8, 20)
        Me.optCandlesNone.Name = "optCandlesNone"
        Me.optCandlesNone.Size = New System.Drawing.Size(92, 16)
        Me.optCandlesNone.TabIndex = 0
        Me.optCandlesNone.Text = "None"
        '
        'fraFibonacci
        '
        Me.fraFibonacci.Controls.Add(Me.chkFibonacciLong)
        Me.fraFibonacci.Controls.Add(Me.chkFibonacciMedium)
        Me.fraFibonacci.Controls.Add(Me.chkFibonacciShort)
        Me.fraFibonacci.Location = New System.Drawing.Point(4, 100)
        Me.fraFibonacci.Name = "fraFibonacci"
        Me.fraFibonacci.Size = New System.Drawing.Size(301, 44)
        Me.fraFibonacci.TabIndex = 2
        Me.fraFibonacci.TabStop = False
        Me.fraFibonacci.Text = "Fibonacci Retracements"
        '
        'chkFibonacciLong
        '
        Me.chkFibonacciLong.Location = New System.Drawing.Point(208, 20)
        Me.chkFibonacciLong.Name = "chkFibonacciLong"
        Me.chkFibonacciLong.Size = New System.Drawing.Size(88, 20)
        Me.chkFibonacciLong.TabIndex = 2
        Me.chkFibonacciLong.Text = "Long"
        '
        'chkFibonacciMedium
        '
        Me.chkFibonacciMedium.Location = New System.Drawing.Point(108, 20)
        Me.chkFibonacciMedium.Name = "chkFibonacciMedium"
        Me.chkFibonacciMedium.Size = New System.Drawing.Size(96, 20)
        Me.chkFibonacciMedium.TabIndex = 1
        Me.chkFibonacciMedium.Text = "Medium"
        '
        'chkFibonacciShort
        '
        Me.chkFibonacciShort.Location = New System.Drawing.Point(8, 20)
        Me.chkFibonacciShort.Name = "chkFibonacciShort"
        Me.chkFibonacciShort.Size = New System.Drawing.Size(96, 20)
        Me.chkFibonacciShort.TabIndex = 0
        Me.chkFibonacciShort.Text = "Short"
        '
        'fraPivots
        '
        Me.fraPivots.Controls.Add(Me.chkPivotsLT)
        Me.fraPivots.Controls.Add(Me.chkPivotsMT)
        Me.fraPivots.Controls.Add(Me.chkPivotsST)
        Me.fraPivots.Location = New System.Drawing.Point(4, 332)
        Me.fraPivots.Name = "fraPivots"
        Me.fraPivots.Size = New System.Drawing.Size(301, 56)
        Me.fraPivots.TabIndex = 6
        Me.fraPivots.TabStop = False
        Me.fraPivots.Text = "Pivot Points"
        '
        'chkPivotsLT
        '
        Me.chkPivotsLT.Appearance = System.Windows.Forms.Appearance.Button
        Me.chkPivotsLT.Image = CType(resources.GetObject("chkPivotsLT.Image"), System.Drawing.Image)
        Me.chkPivotsLT.Location = New System.Drawing.Point(216, 16)
        Me.chkPivotsLT.Name = "chkPivotsLT"
        Me.chkPivotsLT.Size = New System.Drawing.Size(44, 36)
        Me.chkPivotsLT.TabIndex = 2
        '
        'chkPivotsMT
        '
        Me.chkPivotsMT.Appearance = System.Windows.Forms.Appearance.Button
        Me.chkPivotsMT.Image = CType(resources.GetObject("chkPivotsMT.Image"), System.Drawing.Image)
        Me.chkPivotsMT.Location = New System.Drawing.Point(128, 16)
        Me.chkPivotsMT.Name = "chkPivotsMT"
        Me.chkPivotsMT.Size = New System.Drawing.Size(44, 36)
        Me.chkPivotsMT.TabIndex = 1
        '
        'chkPivotsST
        '
        Me.chkPivotsST.Appearance = System.Windows.Forms.Appearance.Button
        Me.chkPivotsST.Image = CType(resources.GetObject("chkPivotsST.Image"), System.Drawing.Image)
        Me.chkPivotsST.Location = New System.Drawing.Point(40, 16)
        Me.chkPivotsST.Name = "chkPivotsST"
        Me.chkPivotsST.Size = New System.Drawing.Size(44, 36)
        Me.chkPivotsST.TabIndex = 0
        '
        'fraAssistantDisplay
        '
        Me.fraAssistantDisplay.Controls.Add(Me.chkShowTags)
        Me.fraAssistantDisplay.Controls.Add(Me.cmdChangeTextColor)
        Me.fraAssistantDisplay.Controls.Add(Me.lblAssistantTextColor)
        Me.fraAssistantDisplay.Controls.Add(Me.lblAssistantText)
        Me.fraAssistantDisplay.Location = New System.Drawing.Point(4, 260)
        Me.fraAssistantDisplay.Name = "fraAssistantDisplay"
        Me.fraAssistantDisplay.Size = New System.Drawing.Size(301, 68)
        Me.fraAssistantDisplay.TabIndex = 9
        Me.fraAssistantDisplay.TabStop = False
        Me.fraAssistantDisplay.Text = "Assistant Display Settings"
        '
        'chkShowTags
        '
        Me.chkShowTags.Location = New System.Drawing.Point(8, 20)
        Me.chkShowTags.Name = "chkShowTags"
        Me.chkShowTags.Size = New System.Drawing.Size(132, 16)
        Me.chkShowTags.TabIndex = 107
        Me.chkShowTags.Text = "Show Assistant Tags"
        '
        'cmdChangeTextColor
        '
        Me.cmdChangeTextColor.Location = New System.Drawing.Point(208, 40)
        Me.cmdChangeTextColor.Name = "cmdChangeTextColor"
        Me.cmdChangeTextColor.Size = New System.Drawing.Size(64, 24)
        Me.cmdChangeTextColor.TabIndex = 106
        Me.cmdChangeTextColor.Text = "&Change.."
        '
        'lblAssistantTextColor
        '
        Me.lblAssistantTextColor.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblAssistantTextColor.Location = New System.Drawing.Point(124, 40)
        Me.lblAssistantTextColor.Name = "lblAssistantTextColor"
        Me.lblAssistantTextColor.Size = New System.Drawing.Size(72, 22)
        Me.lblAssistantTextColor.TabIndex = 105
        '
        'lblAssistantText
        '
        Me.lblAssistantText.Location = New System.Drawing.Point(8, 44)
        Me.lblAssistantText.Name = "lblAssistantText"
        Me.lblAssistantText.Size = New System.Drawing.Size(112, 16)
        Me.lblAssistantText.TabIndex = 0
        Me.lblAssistantText.Text = "Assistant Text Color: "
        '
        'fraFibonacciIndi
        '
        Me.fraFibonacciIndi.Controls.Add(Me.chkFibLT)
        Me.fraFibonacciIndi.Controls.Add(Me.chkFibMT)
        Me.fraFibonacciIndi.Controls.Add(Me.chkFibST)
        Me.fraFibonacciIndi.Location = New System.Drawing.Point(4, 392)
        Me.fraFibonacciIndi.Name = "fraFibonacciIndi"
        Me.fraFibonacciIndi.Size = New System.Drawing.Size(301, 40)
        Me.fraFibonacciIndi.TabIndex = 10
        Me.fraFibonacciIndi.TabStop = False
        Me.fraFibonacciIndi.Text = "Fibonacci Indicators"
        '
        'chkFibLT
        '
        Me.chkFibLT.Location = New System.Drawing.Point(208, 20)
        Me.chkFibLT.Name = "chkFibLT"
        Me.chkFibLT.Size = New System.Drawing.Size(86, 16)
        Me.chkFibLT.TabIndex = 2
        Me.chkFibLT.Text = "Long"
        '
        'chkFibMT
        '
        Me.chkFibMT.Location = New System.Drawing.Point(108, 20)
        Me.chkFibMT.Name = "chkFibMT"
        Me.chkFibMT.Size = New System.Drawing.Size(94, 16)
        Me.chkFibMT.TabIndex = 1
        Me.chkFibMT.Text = "Medium"
        '
        'chkFibST
        '
        Me.chkFibST.Location = New System.Drawing.Point(8, 20)
        Me.chkFibST.Name = "chkFibST"
        Me.chkFibST.Size = New System.Drawing.Size(94, 16)
        Me.chkFibST.TabIndex = 0
        Me.chkFibST.Text = "Short"
        '
        'fraRightEdge
        '
        Me.fraRightEdge.BackColor = System.Drawing.SystemColors.Control
        Me.fraRightEdge.Controls.Add(Me.lblDisplayBars)
        Me.fraRightEdge.Controls.Add(Me.chkDisplayForming)
        Me.fraRightEdge.Controls.Add(Me.txtRightEdge)
        Me.fraRightEdge.Controls.Add(Me.lblRightEdge)
        Me.fraRightEdge.Location = New System.Drawing.Point(4, 192)
        Me.fraRightEdge.Name = "fraRightEdge"
        Me.fraRightEdge.Size = New System.Drawing.Size(301, 64)
        Me.fraRightEdge.TabIndex = 11
        Me.fraRightEdge.TabStop = False
        Me.fraRightEdge.Text = "Focus List && Charts Display Tolerance"
        '
        'lblDisplayBars
        '
        Me.lblDisplayBars.Location = New System.Drawing.Point(240, 20)
        Me.lblDisplayBars.Name = "lblDisplayBars"
        Me.lblDisplayBars.Size = New System.Drawing.Size(32, 16)
        Me.lblDisplayBars.TabIndex = 4
        Me.lblDisplayBars.Text = "bars"
        '
        'chkDisplayForming
        '
        Me.chkDisplayForming.Location = New System.Drawing.Point(8, 44)
        Me.chkDisplayForming.Name = "chkDisplayForming"
        Me.chkDisplayForming.Size = New System.Drawing.Size(152, 16)
        Me.chkDisplayForming.TabIndex = 3
        Me.chkDisplayForming.Text = "&Display Forming Patterns"
        '
        'txtRightEdge
        '
        Me.txtRightEdge.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtRightEdge.Location = New System.Drawing.Point(196, 16)
        Me.txtRightEdge.MaxLength = 3
        Me.txtRightEdge.Name = "txtRightEdge"
        Me.txtRightEdge.Size = New System.Drawing.Size(40, 20)
        Me.txtRightEdge.TabIndex = 1
        Me.txtRightEdge.Text = "5"
        '
        'lblRightEdge
        '
        Me.lblRightEdge.Location = New System.Drawing.Point(8, 20)
        Me.lblRightEdge.Name = "lblRightEdge"
        Me.lblRightEdge.Size = New System.Drawing.Size(184, 16)
        Me.lblRightEdge.TabIndex = 0
        Me.lblRightEdge.Text = "Display Patterns Found Within Last:"
        '
        'frmPatternsNoPRCM
        '
        Me.AcceptButton = Me.cmdClose
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(308, 464)
        Me.Controls.Add(Me.fraRightEdge)
        Me.Controls.Add(Me.fraFibonacciIndi)
        Me.Controls.Add(Me.fraAssistantDisplay)
        Me.Controls.Add(Me.fraPivots)
        Me.Controls.Add(Me.fraCandles)
        Me.Controls.Add(Me.fraSupport)
        Me.Controls.Add(Me.fraTrendLines)
        Me.Controls.Add(Me.cmdClose)
        Me.Controls.Add(Me.fraFibonacci)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmPatternsNoPRCM"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.Text = "Edit Pattern Settings"
        Me.fraTrendLines.ResumeLayout(False)
        Me.fraSupport.ResumeLayout(False)
        Me.fraCandles.ResumeLayout(False)
        Me.fraFibonacci.ResumeLayout(False)
        Me.fraPivots.ResumeLayout(False)
        Me.fraAssistantDisplay.ResumeLayout(False)
        Me.fraFibonacciIndi.ResumeLayout(False)
        Me.fraRightEdge.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents cmdClose As System.Windows.Forms.Button
    Friend WithEvents optCandlesAll As System.Windows.Forms.RadioButton
    Friend WithEvents optCandlesNone As System.Windows.Forms.RadioButton
    Friend WithEvents chkTrendLineShort As System.Windows.Forms.CheckBox
    Friend WithEvents chkTrendLineMedium As System.Windows.Forms.CheckBox
    Friend WithEvents chkTrendLineLong As System.Windows.Forms.CheckBox
    Friend WithEvents chkSupportLong As System.Windows.Forms.CheckBox
    Friend WithEvents chkSupportMedium As System.Windows.Forms.CheckBox
    Friend WithEvents chkSupportShort As System.Windows.Forms.CheckBox
    Friend WithEvents chkFibonacciLong As System.Windows.Forms.CheckBox
    Friend WithEvents chkFibonacciMedium As System.Windows.Forms.CheckBox
    Friend WithEvents chkFibonacciShort As System.Windows.Forms.CheckBox
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents fraTrendLines As System.Windows.Forms.GroupBox
    Friend WithEvents fraSupport As System.Windows.Forms.GroupBox
    Friend WithEvents fraCandles As System.Windows.Forms.GroupBox
    Friend WithEvents fraFibonacci As System.Windows.Forms.GroupBox
    Friend WithEvents fraPivots As System.Windows.Forms.GroupBox
    Friend WithEvents chkPivotsLT As System.Windows.Forms.CheckBox
    Friend WithEvents chkPivotsMT As System.Windows.Forms.CheckBox
    Friend WithEvents chkPivotsST As System.Windows.Forms.CheckBox
    Friend WithEvents fraAssistantDisplay As System.Windows.Forms.GroupBox
    Friend WithEvents cmdChangeTextColor As System.Windows.Forms.Button
    Friend WithEvents lblAssistantTextColor As System.Windows.Forms.Label
    Friend WithEvents lblAssistantText As System.Windows.Forms.Label
    Friend WithEvents chkShowTags As System.Windows.Forms.CheckBox
    Friend WithEvents dlgColor As System.Windows.Forms.ColorDialog
    'Frame for the Fibonacci indicators
    Friend WithEvents fraFibonacciIndi As System.Windows.Forms.GroupBox
    Friend WithEvents chkFibLT As System.Windows.Forms.CheckBox
    Friend WithEvents chkFibMT As System.Windows.Forms.CheckBox
    Friend WithEvents chkFibST As System.Windows.Forms.CheckBox
    Friend WithEvents fraRightEdge As System.Windows.Forms.GroupBox
    Friend WithEvents txtRightEdge As System.Windows.Forms.TextBox
    Friend WithEvents lblRightEdge As System.Windows.Forms.Label
    Friend WithEvents chkDisplayForming As System.Windows.Forms.CheckBox
    Friend WithEvents lblDisplayBars As System.Windows.Forms.Label
End Class
