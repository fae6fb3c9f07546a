<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmAISystemSelection
    Inherits ZenveLor.frmBase

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents lblSystem As System.Windows.Forms.Label
    Friend WithEvents cmbSystems As System.Windows.Forms.ComboBox
    Friend WithEvents lblTolerance As System.Windows.Forms.Label
    Friend WithEvents txtTolerance As System.Windows.Forms.TextBox
    Friend WithEvents tdbParameters As C1.Win.C1TrueDBGrid.C1TrueDBGrid
    Friend WithEvents cmdSymbol As System.Windows.Forms.Button
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmAISystemSelection))
        Me.lblSystem = New System.Windows.Forms.Label()
        Me.lblTolerance = New System.Windows.Forms.Label()
        Me.cmbSystems = New System.Windows.Forms.ComboBox()
        Me.txtTolerance = New System.Windows.Forms.TextBox()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.tdbParameters = New C1.Win.C1TrueDBGrid.C1TrueDBGrid()
        Me.cmdSymbol = New System.Windows.Forms.Button()
        CType(Me.tdbParameters, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblSystem
        '
        Me.lblSystem.Location = New System.Drawing.Point(8, 8)
        Me.lblSystem.Name = "lblSystem"
        Me.lblSystem.Size = New System.Drawing.Size(104, 16)
        Me.lblSystem.TabIndex = 0
        Me.lblSystem.Text = "System:"
        '
        'lblTolerance
        '
        Me.lblTolerance.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblTolerance.Location = New System.Drawing.Point(8, 176)
        Me.lblTolerance.Name = "lblTolerance"
        Me.lblTolerance.Size = New System.Drawing.Size(100, 16)
        Me.lblTolerance.TabIndex = 2
        Me.lblTolerance.Text = "Tolerance:"
        '
        'cmbSystems
        '
        Me.cmbSystems.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbSystems.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbSystems.Location = New System.Drawing.Point(112, 8)
        Me.cmbSystems.Name = "cmbSystems"
        Me.cmbSystems.Size = New System.Drawing.Size(208, 21)
        Me.cmbSystems.TabIndex = 0
        '
        'txtTolerance
        '
        Me.txtTolerance.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.txtTolerance.Location = New System.Drawing.Point(112, 172)
        Me.txtTolerance.Name = "txtTolerance"
        Me.txtTolerance.Size = New System.Drawing.Size(48, 20)
        Me.txtTolerance.TabIndex = 2
        Me.txtTolerance.Text = "0"
        Me.txtTolerance.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(184, 200)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(64, 24)
        Me.cmdCancel.TabIndex = 3
        Me.cmdCancel.Text = "&Cancel"
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.Location = New System.Drawing.Point(256, 200)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(64, 24)
        Me.cmdOK.TabIndex = 4
        Me.cmdOK.Text = "&OK"
        '
        'tdbParameters
        '
        Me.tdbParameters.AllowColMove = False
        Me.tdbParameters.AllowRowSelect = False
        Me.tdbParameters.AllowRowSizing = C1.Win.C1TrueDBGrid.RowSizingEnum.None
        Me.tdbParameters.AllowSort = False
        Me.tdbParameters.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tdbParameters.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.tdbParameters.ExtendRightColumn = True
        Me.tdbParameters.FlatStyle = C1.Win.C1TrueDBGrid.FlatModeEnum.Standard
        Me.tdbParameters.GroupByCaption = "Drag a column header here to group by that column"
        Me.tdbParameters.Images.Add(CType(resources.GetObject("tdbParameters.Images"), System.Drawing.Image))
        Me.tdbParameters.Location = New System.Drawing.Point(8, 40)
        Me.tdbParameters.MarqueeStyle = C1.Win.C1TrueDBGrid.MarqueeEnum.HighlightRow
        Me.tdbParameters.MultiSelect = C1.Win.C1TrueDBGrid.MultiSelectEnum.None
        Me.tdbParameters.Name = "tdbParameters"
        Me.tdbParameters.PreviewInfo.Location = New System.Drawing.Point(0, 0)
        Me.tdbParameters.PreviewInfo.Size = New System.Drawing.Size(0, 0)
        Me.tdbParameters.PreviewInfo.ZoomFactor = 75
        Me.tdbParameters.PrintInfo.PageSettings = CType(resources.GetObject("tdbParameters.PrintInfo.PageSettings"), System.Drawing.Printing.PageSettings)
        Me.tdbParameters.RecordSelectors = False
        Me.tdbParameters.Size = New System.Drawing.Size(312, 124)
        Me.tdbParameters.TabIndex = 1
        Me.tdbParameters.PropBag = resources.GetString("tdbParameters.PropBag")
        '
        'cmdSymbol
        '
        Me.cmdSymbol.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdSymbol.Location = New System.Drawing.Point(8, 200)
        Me.cmdSymbol.Name = "cmdSymbol"
        Me.cmdSymbol.Size = New System.Drawing.Size(64, 24)
        Me.cmdSymbol.TabIndex = 18
        Me.cmdSymbol.Text = "Symbol..."
        '
        'frmAISystemSelection
        '
        Me.AcceptButton = Me.cmdOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(324, 229)
        Me.Controls.Add(Me.cmdSymbol)
        Me.Controls.Add(Me.tdbParameters)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.txtTolerance)
        Me.Controls.Add(Me.cmbSystems)
        Me.Controls.Add(Me.lblTolerance)
        Me.Controls.Add(Me.lblSystem)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(260, 120)
        Me.Name = "frmAISystemSelection"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.Text = "Add system"
        CType(Me.tdbParameters, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
