Partial Class frmFileImportDataAdvanced
#Region "Windows Form Designer generated code "
    Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
        'Add any initialization after the InitializeComponent() call

    End Sub
    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub
    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents lblDelimiter As System.Windows.Forms.Label
    Friend WithEvents lblGroupSymbol As System.Windows.Forms.Label
    Friend WithEvents lblBarsAt As System.Windows.Forms.Label
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmbBarsAt As System.Windows.Forms.ComboBox
    Friend WithEvents cmbDelimiter As System.Windows.Forms.ComboBox
    Friend WithEvents cmbGroupSymbol As System.Windows.Forms.ComboBox
    Friend WithEvents cmbSeparator As System.Windows.Forms.ComboBox
    Friend WithEvents lblSeparator As System.Windows.Forms.Label
    Friend WithEvents cmbDateFormat As System.Windows.Forms.ComboBox
    Friend WithEvents lblDateFormat As System.Windows.Forms.Label
    Friend WithEvents txtFileHeader As System.Windows.Forms.TextBox
    Friend WithEvents lblFileHeader As System.Windows.Forms.Label
    Friend WithEvents lblTimeZone As System.Windows.Forms.Label
    Friend WithEvents cmbTimeZone As System.Windows.Forms.ComboBox
    Friend WithEvents chkAutoDetectDate As System.Windows.Forms.CheckBox
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmFileImportDataAdvanced))
        Me.lblDelimiter = New System.Windows.Forms.Label()
        Me.lblGroupSymbol = New System.Windows.Forms.Label()
        Me.lblBarsAt = New System.Windows.Forms.Label()
        Me.cmbDelimiter = New System.Windows.Forms.ComboBox()
        Me.cmbGroupSymbol = New System.Windows.Forms.ComboBox()
        Me.cmbBarsAt = New System.Windows.Forms.ComboBox()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.cmbSeparator = New System.Windows.Forms.ComboBox()
        Me.lblSeparator = New System.Windows.Forms.Label()
        Me.cmbDateFormat = New System.Windows.Forms.ComboBox()
        Me.lblDateFormat = New System.Windows.Forms.Label()
        Me.txtFileHeader = New System.Windows.Forms.TextBox()
        Me.lblFileHeader = New System.Windows.Forms.Label()
        Me.chkAutoDetectDate = New System.Windows.Forms.CheckBox()
        Me.lblTimeZone = New System.Windows.Forms.Label()
        Me.cmbTimeZone = New System.Windows.Forms.ComboBox()
        Me.SuspendLayout()
        '
        'lblDelimiter
        '
        Me.lblDelimiter.Location = New System.Drawing.Point(8, 64)
        Me.lblDelimiter.Name = "lblDelimiter"
        Me.lblDelimiter.Size = New System.Drawing.Size(128, 16)
        Me.lblDelimiter.TabIndex = 2
        Me.lblDelimiter.Text = "Data Decimal Delimiter :"
        '
        'lblGroupSymbol
        '
        Me.lblGroupSymbol.Location = New System.Drawing.Point(8, 88)
        Me.lblGroupSymbol.Name = "lblGroupSymbol"
        Me.lblGroupSymbol.Size = New System.Drawing.Size(136, 16)
        Me.lblGroupSymbol.TabIndex = 4
        Me.lblGroupSymbol.Text = "Data Digit Group Symbol :"
        '
        'lblBarsAt
        '
        Me.lblBarsAt.Location = New System.Drawing.Point(8, 112)
        Me.lblBarsAt.Name = "lblBarsAt"
        Me.lblBarsAt.Size = New System.Drawing.Size(136, 16)
        Me.lblBarsAt.TabIndex = 6
        Me.lblBarsAt.Text = "Data Bars Timestamp At :"
        '
        'cmbDelimiter
        '
        Me.cmbDelimiter.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbDelimiter.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbDelimiter.Items.AddRange(New Object() {".", ",", "SPACE"})
        Me.cmbDelimiter.Location = New System.Drawing.Point(220, 60)
        Me.cmbDelimiter.Name = "cmbDelimiter"
        Me.cmbDelimiter.Size = New System.Drawing.Size(260, 21)
        Me.cmbDelimiter.TabIndex = 3
        '
        'cmbGroupSymbol
        '
        Me.cmbGroupSymbol.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbGroupSymbol.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbGroupSymbol.Items.AddRange(New Object() {"NO", ",", "."})
        Me.cmbGroupSymbol.Location = New System.Drawing.Point(220, 84)
        Me.cmbGroupSymbol.Name = "cmbGroupSymbol"
        Me.cmbGroupSymbol.Size = New System.Drawing.Size(260, 21)
        Me.cmbGroupSymbol.TabIndex = 5
        '
        'cmbBarsAt
        '
        Me.cmbBarsAt.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbBarsAt.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbBarsAt.Items.AddRange(New Object() {"Open", "Close"})
        Me.cmbBarsAt.Location = New System.Drawing.Point(220, 108)
        Me.cmbBarsAt.Name = "cmbBarsAt"
        Me.cmbBarsAt.Size = New System.Drawing.Size(260, 21)
        Me.cmbBarsAt.TabIndex = 7
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmdOK.Location = New System.Drawing.Point(424, 188)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(56, 21)
        Me.cmdOK.TabIndex = 11
        Me.cmdOK.Text = "OK"
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(360, 188)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(56, 21)
        Me.cmdCancel.TabIndex = 10
        Me.cmdCancel.Text = "Cancel"
        '
        'cmbSeparator
        '
        Me.cmbSeparator.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbSeparator.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbSeparator.Items.AddRange(New Object() {",", "|", "TAB"})
        Me.cmbSeparator.Location = New System.Drawing.Point(220, 132)
        Me.cmbSeparator.Name = "cmbSeparator"
        Me.cmbSeparator.Size = New System.Drawing.Size(260, 21)
        Me.cmbSeparator.TabIndex = 9
        '
        'lblSeparator
        '
        Me.lblSeparator.Location = New System.Drawing.Point(8, 136)
        Me.lblSeparator.Name = "lblSeparator"
        Me.lblSeparator.Size = New System.Drawing.Size(128, 16)
        Me.lblSeparator.TabIndex = 8
        Me.lblSeparator.Text = "File Fields Separator"
        '
        'cmbDateFormat
        '
        Me.cmbDateFormat.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbDateFormat.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbDateFormat.Items.AddRange(New Object() {"Windows Format", "YYYYMMDD", "YYMMDD", "DDMMYY", "d/M/YYYY", "d/MM/YYYY", "dd/MM/YYYY"})
        Me.cmbDateFormat.Location = New System.Drawing.Point(220, 156)
        Me.cmbDateFormat.Name = "cmbDateFormat"
        Me.cmbDateFormat.Size = New System.Drawing.Size(260, 21)
        Me.cmbDateFormat.TabIndex = 13
        '
        'lblDateFormat
        '
        Me.lblDateFormat.Location = New System.Drawing.Point(8, 160)
        Me.lblDateFormat.Name = "lblDateFormat"
        Me.lblDateFormat.Size = New System.Drawing.Size(118, 16)
        Me.lblDateFormat.TabIndex = 12
        Me.lblDateFormat.Text = "Date Field Format:"
        '
        'txtFileHeader
        '
        Me.txtFileHeader.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtFileHeader.Location = New System.Drawing.Point(164, 12)
        Me.txtFileHeader.Name = "txtFileHeader"
        Me.txtFileHeader.Size = New System.Drawing.Size(316, 20)
        Me.txtFileHeader.TabIndex = 14
        '
        'lblFileHeader
        '
        Me.lblFileHeader.Location = New System.Drawing.Point(8, 16)
        Me.lblFileHeader.Name = "lblFileHeader"
        Me.lblFileHeader.Size = New System.Drawing.Size(164, 16)
        Me.lblFileHeader.TabIndex = 15
        Me.lblFileHeader.Text = "Use this header, if not provided:"
        '
        'chkAutoDetectDate
        '
        Me.chkAutoDetectDate.Location = New System.Drawing.Point(132, 156)
        Me.chkAutoDetectDate.Name = "chkAutoDetectDate"
        Me.chkAutoDetectDate.Size = New System.Drawing.Size(84, 20)
        Me.chkAutoDetectDate.TabIndex = 16
        Me.chkAutoDetectDate.Text = "Auto Detect"
        '
        'lblTimeZone
        '
        Me.lblTimeZone.Location = New System.Drawing.Point(8, 40)
        Me.lblTimeZone.Name = "lblTimeZone"
        Me.lblTimeZone.Size = New System.Drawing.Size(128, 16)
        Me.lblTimeZone.TabIndex = 0
        Me.lblTimeZone.Text = "Data TimeZone :"
        '
        'cmbTimeZone
        '
        Me.cmbTimeZone.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbTimeZone.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbTimeZone.Location = New System.Drawing.Point(220, 36)
        Me.cmbTimeZone.Name = "cmbTimeZone"
        Me.cmbTimeZone.Size = New System.Drawing.Size(260, 21)
        Me.cmbTimeZone.TabIndex = 1
        '
        'frmFileImportDataAdvanced
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.ClientSize = New System.Drawing.Size(488, 218)
        Me.Controls.Add(Me.chkAutoDetectDate)
        Me.Controls.Add(Me.txtFileHeader)
        Me.Controls.Add(Me.cmbDateFormat)
        Me.Controls.Add(Me.lblDateFormat)
        Me.Controls.Add(Me.cmbSeparator)
        Me.Controls.Add(Me.lblSeparator)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.cmbBarsAt)
        Me.Controls.Add(Me.cmbGroupSymbol)
        Me.Controls.Add(Me.cmbDelimiter)
        Me.Controls.Add(Me.cmbTimeZone)
        Me.Controls.Add(Me.lblBarsAt)
        Me.Controls.Add(Me.lblGroupSymbol)
        Me.Controls.Add(Me.lblDelimiter)
        Me.Controls.Add(Me.lblTimeZone)
        Me.Controls.Add(Me.lblFileHeader)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmFileImportDataAdvanced"
        Me.Text = "Advanced Settings for File Import Data"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
#End Region
End Class
