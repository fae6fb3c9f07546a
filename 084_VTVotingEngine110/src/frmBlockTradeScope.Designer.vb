Partial Class frmBlockTradeScope
    Inherits ZenveLor.frmBase

    'Form overrides dispose to clean up the component list.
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
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.fraFilter = New System.Windows.Forms.GroupBox()
        Me.lblScopeBase = New System.Windows.Forms.Label()
        Me.optMarket = New System.Windows.Forms.RadioButton()
        Me.optSymbol = New System.Windows.Forms.RadioButton()
        Me.lblMinSamples = New System.Windows.Forms.Label()
        Me.txtLongMinSamples = New System.Windows.Forms.TextBox()
        Me.lblGreater = New System.Windows.Forms.Label()
        Me.fraLongFilter = New System.Windows.Forms.GroupBox()
        Me.txtLongCutoffBottom = New System.Windows.Forms.TextBox()
        Me.txtLongSegmentBottom = New System.Windows.Forms.TextBox()
        Me.lblLessThan = New System.Windows.Forms.Label()
        Me.lblLongSegmentBottom = New System.Windows.Forms.Label()
        Me.lblLongSegmentTop = New System.Windows.Forms.Label()
        Me.txtLongCutoffTop = New System.Windows.Forms.TextBox()
        Me.txtLongSegmentTop = New System.Windows.Forms.TextBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.txtShortCutoffTop = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtShortMinSamples = New System.Windows.Forms.TextBox()
        Me.txtShortSegmentTop = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtShortCutoffBottom = New System.Windows.Forms.TextBox()
        Me.txtShortSegmentBottom = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.cmdSettings = New System.Windows.Forms.Button()
        Me.fraFilter.SuspendLayout()
        Me.fraLongFilter.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(126, 250)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(64, 24)
        Me.cmdCancel.TabIndex = 1
        Me.cmdCancel.Text = "&Cancel"
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.Location = New System.Drawing.Point(197, 250)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(64, 24)
        Me.cmdOK.TabIndex = 0
        Me.cmdOK.Text = "&OK"
        '
        'fraFilter
        '
        Me.fraFilter.Controls.Add(Me.lblScopeBase)
        Me.fraFilter.Controls.Add(Me.optMarket)
        Me.fraFilter.Controls.Add(Me.optSymbol)
        Me.fraFilter.Location = New System.Drawing.Point(3, 0)
        Me.fraFilter.Name = "fraFilter"
        Me.fraFilter.Size = New System.Drawing.Size(257, 39)
        Me.fraFilter.TabIndex = 4
        Me.fraFilter.TabStop = False
        Me.fraFilter.Text = "TradeScope Settings"
        '
        'lblScopeBase
        '
        Me.lblScopeBase.Location = New System.Drawing.Point(6, 18)
        Me.lblScopeBase.Name = "lblScopeBase"
        Me.lblScopeBase.Size = New System.Drawing.Size(92, 16)
        Me.lblScopeBase.TabIndex = 18
        Me.lblScopeBase.Text = "Based on:"
        '
        'optMarket
        '
        Me.optMarket.AutoSize = True
        Me.optMarket.Location = New System.Drawing.Point(195, 18)
        Me.optMarket.Name = "optMarket"
        Me.optMarket.Size = New System.Drawing.Size(55, 17)
        Me.optMarket.TabIndex = 17
        Me.optMarket.Text = "Global"
        Me.optMarket.UseVisualStyleBackColor = True
        '
        'optSymbol
        '
        Me.optSymbol.AutoSize = True
        Me.optSymbol.Location = New System.Drawing.Point(109, 18)
        Me.optSymbol.Name = "optSymbol"
        Me.optSymbol.Size = New System.Drawing.Size(59, 17)
        Me.optSymbol.TabIndex = 16
        Me.optSymbol.Text = "Symbol"
        Me.optSymbol.UseVisualStyleBackColor = True
        '
        'lblMinSamples
        '
        Me.lblMinSamples.Location = New System.Drawing.Point(10, 75)
        Me.lblMinSamples.Name = "lblMinSamples"
        Me.lblMinSamples.Size = New System.Drawing.Size(92, 16)
        Me.lblMinSamples.TabIndex = 3
        Me.lblMinSamples.Text = "Min Samples:"
        '
        'txtLongMinSamples
        '
        Me.txtLongMinSamples.Location = New System.Drawing.Point(150, 72)
        Me.txtLongMinSamples.MaxLength = 10
        Me.txtLongMinSamples.Name = "txtLongMinSamples"
        Me.txtLongMinSamples.Size = New System.Drawing.Size(34, 20)
        Me.txtLongMinSamples.TabIndex = 4
        Me.txtLongMinSamples.Tag = ""
        '
        'lblGreater
        '
        Me.lblGreater.Location = New System.Drawing.Point(190, 22)
        Me.lblGreater.Name = "lblGreater"
        Me.lblGreater.Size = New System.Drawing.Size(26, 16)
        Me.lblGreater.TabIndex = 2
        Me.lblGreater.Text = ">="
        '
        'fraLongFilter
        '
        Me.fraLongFilter.Controls.Add(Me.txtLongCutoffBottom)
        Me.fraLongFilter.Controls.Add(Me.lblMinSamples)
        Me.fraLongFilter.Controls.Add(Me.txtLongMinSamples)
        Me.fraLongFilter.Controls.Add(Me.txtLongSegmentBottom)
        Me.fraLongFilter.Controls.Add(Me.lblLessThan)
        Me.fraLongFilter.Controls.Add(Me.lblLongSegmentBottom)
        Me.fraLongFilter.Controls.Add(Me.lblLongSegmentTop)
        Me.fraLongFilter.Controls.Add(Me.txtLongCutoffTop)
        Me.fraLongFilter.Controls.Add(Me.txtLongSegmentTop)
        Me.fraLongFilter.Controls.Add(Me.lblGreater)
        Me.fraLongFilter.Location = New System.Drawing.Point(3, 38)
        Me.fraLongFilter.Name = "fraLongFilter"
        Me.fraLongFilter.Size = New System.Drawing.Size(259, 100)
        Me.fraLongFilter.TabIndex = 5
        Me.fraLongFilter.TabStop = False
        Me.fraLongFilter.Text = "Long Filter"
        '
        'txtLongCutoffBottom
        '
        Me.txtLongCutoffBottom.AcceptsReturn = True
        Me.txtLongCutoffBottom.BackColor = System.Drawing.SystemColors.Window
        Me.txtLongCutoffBottom.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtLongCutoffBottom.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtLongCutoffBottom.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtLongCutoffBottom.Location = New System.Drawing.Point(210, 46)
        Me.txtLongCutoffBottom.MaxLength = 6
        Me.txtLongCutoffBottom.Name = "txtLongCutoffBottom"
        Me.txtLongCutoffBottom.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtLongCutoffBottom.Size = New System.Drawing.Size(42, 20)
        Me.txtLongCutoffBottom.TabIndex = 10
        '
        'txtLongSegmentBottom
        '
        Me.txtLongSegmentBottom.Location = New System.Drawing.Point(150, 47)
        Me.txtLongSegmentBottom.MaxLength = 10
        Me.txtLongSegmentBottom.Name = "txtLongSegmentBottom"
        Me.txtLongSegmentBottom.Size = New System.Drawing.Size(34, 20)
        Me.txtLongSegmentBottom.TabIndex = 9
        Me.txtLongSegmentBottom.Tag = ""
        '
        'lblLessThan
        '
        Me.lblLessThan.Location = New System.Drawing.Point(190, 50)
        Me.lblLessThan.Name = "lblLessThan"
        Me.lblLessThan.Size = New System.Drawing.Size(26, 16)
        Me.lblLessThan.TabIndex = 8
        Me.lblLessThan.Text = "<="
        '
        'lblLongSegmentBottom
        '
        Me.lblLongSegmentBottom.Location = New System.Drawing.Point(10, 50)
        Me.lblLongSegmentBottom.Name = "lblLongSegmentBottom"
        Me.lblLongSegmentBottom.Size = New System.Drawing.Size(134, 16)
        Me.lblLongSegmentBottom.TabIndex = 7
        Me.lblLongSegmentBottom.Text = "Segments Down:"
        '
        'lblLongSegmentTop
        '
        Me.lblLongSegmentTop.Location = New System.Drawing.Point(10, 23)
        Me.lblLongSegmentTop.Name = "lblLongSegmentTop"
        Me.lblLongSegmentTop.Size = New System.Drawing.Size(107, 16)
        Me.lblLongSegmentTop.TabIndex = 3
        Me.lblLongSegmentTop.Text = "Segments Up:"
        '
        'txtLongCutoffTop
        '
        Me.txtLongCutoffTop.AcceptsReturn = True
        Me.txtLongCutoffTop.BackColor = System.Drawing.SystemColors.Window
        Me.txtLongCutoffTop.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtLongCutoffTop.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtLongCutoffTop.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtLongCutoffTop.Location = New System.Drawing.Point(210, 18)
        Me.txtLongCutoffTop.MaxLength = 6
        Me.txtLongCutoffTop.Name = "txtLongCutoffTop"
        Me.txtLongCutoffTop.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtLongCutoffTop.Size = New System.Drawing.Size(42, 20)
        Me.txtLongCutoffTop.TabIndex = 6
        '
        'txtLongSegmentTop
        '
        Me.txtLongSegmentTop.Location = New System.Drawing.Point(150, 19)
        Me.txtLongSegmentTop.MaxLength = 10
        Me.txtLongSegmentTop.Name = "txtLongSegmentTop"
        Me.txtLongSegmentTop.Size = New System.Drawing.Size(34, 20)
        Me.txtLongSegmentTop.TabIndex = 4
        Me.txtLongSegmentTop.Tag = ""
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.txtShortCutoffTop)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.txtShortMinSamples)
        Me.GroupBox1.Controls.Add(Me.txtShortSegmentTop)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.Label4)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.txtShortCutoffBottom)
        Me.GroupBox1.Controls.Add(Me.txtShortSegmentBottom)
        Me.GroupBox1.Controls.Add(Me.Label5)
        Me.GroupBox1.Location = New System.Drawing.Point(3, 142)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(259, 100)
        Me.GroupBox1.TabIndex = 6
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Short Filter"
        '
        'txtShortCutoffTop
        '
        Me.txtShortCutoffTop.AcceptsReturn = True
        Me.txtShortCutoffTop.BackColor = System.Drawing.SystemColors.Window
        Me.txtShortCutoffTop.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtShortCutoffTop.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtShortCutoffTop.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtShortCutoffTop.Location = New System.Drawing.Point(210, 46)
        Me.txtShortCutoffTop.MaxLength = 6
        Me.txtShortCutoffTop.Name = "txtShortCutoffTop"
        Me.txtShortCutoffTop.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtShortCutoffTop.Size = New System.Drawing.Size(42, 20)
        Me.txtShortCutoffTop.TabIndex = 10
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(10, 75)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(92, 16)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "Min Samples:"
        '
        'txtShortMinSamples
        '
        Me.txtShortMinSamples.Location = New System.Drawing.Point(150, 72)
        Me.txtShortMinSamples.MaxLength = 10
        Me.txtShortMinSamples.Name = "txtShortMinSamples"
        Me.txtShortMinSamples.Size = New System.Drawing.Size(34, 20)
        Me.txtShortMinSamples.TabIndex = 4
        Me.txtShortMinSamples.Tag = ""
        '
        'txtShortSegmentTop
        '
        Me.txtShortSegmentTop.Location = New System.Drawing.Point(150, 47)
        Me.txtShortSegmentTop.MaxLength = 10
        Me.txtShortSegmentTop.Name = "txtShortSegmentTop"
        Me.txtShortSegmentTop.Size = New System.Drawing.Size(34, 20)
        Me.txtShortSegmentTop.TabIndex = 9
        Me.txtShortSegmentTop.Tag = ""
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(190, 50)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(26, 16)
        Me.Label2.TabIndex = 8
        Me.Label2.Text = "<="
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(10, 49)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(107, 16)
        Me.Label4.TabIndex = 3
        Me.Label4.Text = "Segments Up:"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(10, 23)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(134, 16)
        Me.Label3.TabIndex = 7
        Me.Label3.Text = "Segments Down:"
        '
        'txtShortCutoffBottom
        '
        Me.txtShortCutoffBottom.AcceptsReturn = True
        Me.txtShortCutoffBottom.BackColor = System.Drawing.SystemColors.Window
        Me.txtShortCutoffBottom.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtShortCutoffBottom.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtShortCutoffBottom.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtShortCutoffBottom.Location = New System.Drawing.Point(210, 18)
        Me.txtShortCutoffBottom.MaxLength = 6
        Me.txtShortCutoffBottom.Name = "txtShortCutoffBottom"
        Me.txtShortCutoffBottom.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtShortCutoffBottom.Size = New System.Drawing.Size(42, 20)
        Me.txtShortCutoffBottom.TabIndex = 6
        '
        'txtShortSegmentBottom
        '
        Me.txtShortSegmentBottom.Location = New System.Drawing.Point(150, 19)
        Me.txtShortSegmentBottom.MaxLength = 10
        Me.txtShortSegmentBottom.Name = "txtShortSegmentBottom"
        Me.txtShortSegmentBottom.Size = New System.Drawing.Size(34, 20)
        Me.txtShortSegmentBottom.TabIndex = 4
        Me.txtShortSegmentBottom.Tag = ""
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(190, 22)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(26, 16)
        Me.Label5.TabIndex = 2
        Me.Label5.Text = ">="
        '
        'cmdSettings
        '
        Me.cmdSettings.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdSettings.Location = New System.Drawing.Point(55, 250)
        Me.cmdSettings.Name = "cmdSettings"
        Me.cmdSettings.Size = New System.Drawing.Size(64, 24)
        Me.cmdSettings.TabIndex = 7
        Me.cmdSettings.Text = "&Settings"
        '
        'frmBlockTradeScope
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.ClientSize = New System.Drawing.Size(264, 279)
        Me.Controls.Add(Me.cmdSettings)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.fraLongFilter)
        Me.Controls.Add(Me.fraFilter)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.Name = "frmBlockTradeScope"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.Text = "TradeScope"
        Me.fraFilter.ResumeLayout(False)
        Me.fraFilter.PerformLayout()
        Me.fraLongFilter.ResumeLayout(False)
        Me.fraLongFilter.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents fraFilter As System.Windows.Forms.GroupBox
    Friend WithEvents lblGreater As System.Windows.Forms.Label
    Friend WithEvents lblMinSamples As System.Windows.Forms.Label
    Friend WithEvents fraLongFilter As System.Windows.Forms.GroupBox
    Public WithEvents txtLongCutoffBottom As System.Windows.Forms.TextBox
    Friend WithEvents txtLongSegmentBottom As System.Windows.Forms.TextBox
    Friend WithEvents lblLessThan As System.Windows.Forms.Label
    Friend WithEvents lblLongSegmentBottom As System.Windows.Forms.Label
    Friend WithEvents lblLongSegmentTop As System.Windows.Forms.Label
    Public WithEvents txtLongCutoffTop As System.Windows.Forms.TextBox
    Friend WithEvents txtLongSegmentTop As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Public WithEvents txtShortCutoffTop As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtShortMinSamples As System.Windows.Forms.TextBox
    Friend WithEvents txtShortSegmentTop As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Public WithEvents txtShortCutoffBottom As System.Windows.Forms.TextBox
    Friend WithEvents txtShortSegmentBottom As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents lblScopeBase As System.Windows.Forms.Label
    Friend WithEvents optMarket As System.Windows.Forms.RadioButton
    Friend WithEvents optSymbol As System.Windows.Forms.RadioButton
    Friend WithEvents cmdSettings As System.Windows.Forms.Button
    Friend WithEvents txtLongMinSamples As System.Windows.Forms.TextBox
End Class
