Imports VelnoMex.modAppUtils

Partial Class frmStrengthDefinition
#Region "Windows Form Designer generated code "
    Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
        'Add any initialization after the InitializeComponent() call
        Me.Icon = New System.Drawing.Icon(AppPath() & "\Bitmaps\VelmeVik.ico")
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
    Friend WithEvents lblPattern As System.Windows.Forms.Label
    Friend WithEvents cboPattern As System.Windows.Forms.ComboBox
    Friend WithEvents chkCustom As System.Windows.Forms.CheckBox
    Friend WithEvents grdStrength As System.Windows.Forms.DataGridView
    Friend WithEvents colStrength As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colMinHits As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colMinProfit As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.lblPattern = New System.Windows.Forms.Label
        Me.cboPattern = New System.Windows.Forms.ComboBox
        Me.chkCustom = New System.Windows.Forms.CheckBox
        Me.grdStrength = New System.Windows.Forms.DataGridView
        Me.colStrength = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.colMinHits = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.colMinProfit = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.cmdOK = New System.Windows.Forms.Button
        Me.cmdCancel = New System.Windows.Forms.Button
        CType(Me.grdStrength, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblPattern
        '
        Me.lblPattern.Location = New System.Drawing.Point(4, 11)
        Me.lblPattern.Name = "lblPattern"
        Me.lblPattern.Size = New System.Drawing.Size(56, 16)
        Me.lblPattern.TabIndex = 0
        Me.lblPattern.Text = "Pattern:"
        '
        'cboPattern
        '
        Me.cboPattern.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboPattern.Location = New System.Drawing.Point(64, 8)
        Me.cboPattern.Name = "cboPattern"
        Me.cboPattern.Size = New System.Drawing.Size(276, 21)
        Me.cboPattern.TabIndex = 1
        '
        'chkCustom
        '
        Me.chkCustom.Location = New System.Drawing.Point(4, 36)
        Me.chkCustom.Name = "chkCustom"
        Me.chkCustom.Size = New System.Drawing.Size(336, 18)
        Me.chkCustom.TabIndex = 2
        Me.chkCustom.Text = "Define my own strengths"
        '
        'grdStrength
        '
        Me.grdStrength.AllowUserToAddRows = False
        Me.grdStrength.AllowUserToDeleteRows = False
        Me.grdStrength.AllowUserToResizeRows = False
        Me.grdStrength.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.grdStrength.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colStrength, Me.colMinHits, Me.colMinProfit})
        Me.grdStrength.Location = New System.Drawing.Point(4, 60)
        Me.grdStrength.Name = "grdStrength"
        Me.grdStrength.RowHeadersVisible = False
        Me.grdStrength.Size = New System.Drawing.Size(336, 134)
        Me.grdStrength.TabIndex = 3
        '
        'colStrength
        '
        Me.colStrength.Name = "colStrength"
        Me.colStrength.ReadOnly = True
        Me.colStrength.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.colStrength.Width = 90
        '
        'colMinHits
        '
        Me.colMinHits.Name = "colMinHits"
        Me.colMinHits.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.colMinHits.ValueType = GetType(Integer)
        Me.colMinHits.Width = 100
        '
        'colMinProfit
        '
        Me.colMinProfit.Name = "colMinProfit"
        Me.colMinProfit.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.colMinProfit.ValueType = GetType(Single)
        Me.colMinProfit.Width = 140
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.Location = New System.Drawing.Point(208, 200)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(64, 24)
        Me.cmdOK.TabIndex = 4
        Me.cmdOK.Text = "&OK"
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(276, 200)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(64, 24)
        Me.cmdCancel.TabIndex = 5
        Me.cmdCancel.Text = "&Cancel"
        '
        'frmStrengthDefinition
        '
        Me.AcceptButton = Me.cmdOK
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(344, 228)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.grdStrength)
        Me.Controls.Add(Me.chkCustom)
        Me.Controls.Add(Me.cboPattern)
        Me.Controls.Add(Me.lblPattern)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmStrengthDefinition"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Pattern Strength"
        CType(Me.grdStrength, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

#End Region
End Class
