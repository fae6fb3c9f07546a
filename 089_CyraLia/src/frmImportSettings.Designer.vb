<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmImportSettings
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

    Friend WithEvents cmdImport As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents chkDataSettings As System.Windows.Forms.CheckBox
    Friend WithEvents chkProfiles As System.Windows.Forms.CheckBox
    Friend WithEvents chkStrategies As System.Windows.Forms.CheckBox
    Friend WithEvents chkPortfolio As System.Windows.Forms.CheckBox
    Friend WithEvents cmbProduct As System.Windows.Forms.ComboBox
    Friend WithEvents chkChartTemplates As System.Windows.Forms.CheckBox
    Friend WithEvents lblProduct As System.Windows.Forms.Label
    Friend WithEvents chkTradePlans As System.Windows.Forms.CheckBox
    Friend WithEvents chkVBAScripts As System.Windows.Forms.CheckBox
    Friend WithEvents chkNotes As System.Windows.Forms.CheckBox
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.cmdImport = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.chkDataSettings = New System.Windows.Forms.CheckBox()
        Me.chkProfiles = New System.Windows.Forms.CheckBox()
        Me.chkStrategies = New System.Windows.Forms.CheckBox()
        Me.chkPortfolio = New System.Windows.Forms.CheckBox()
        Me.cmbProduct = New System.Windows.Forms.ComboBox()
        Me.lblProduct = New System.Windows.Forms.Label()
        Me.chkChartTemplates = New System.Windows.Forms.CheckBox()
        Me.chkTradePlans = New System.Windows.Forms.CheckBox()
        Me.chkVBAScripts = New System.Windows.Forms.CheckBox()
        Me.chkNotes = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'cmdImport
        '
        Me.cmdImport.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdImport.Location = New System.Drawing.Point(204, 120)
        Me.cmdImport.Name = "cmdImport"
        Me.cmdImport.Size = New System.Drawing.Size(72, 24)
        Me.cmdImport.TabIndex = 8
        Me.cmdImport.Text = "&Import"
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(128, 120)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(72, 24)
        Me.cmdCancel.TabIndex = 7
        Me.cmdCancel.Text = "&Cancel"
        '
        'chkDataSettings
        '
        Me.chkDataSettings.Location = New System.Drawing.Point(8, 40)
        Me.chkDataSettings.Name = "chkDataSettings"
        Me.chkDataSettings.Size = New System.Drawing.Size(112, 16)
        Me.chkDataSettings.TabIndex = 2
        Me.chkDataSettings.Text = "Data Settings"
        '
        'chkProfiles
        '
        Me.chkProfiles.Location = New System.Drawing.Point(8, 60)
        Me.chkProfiles.Name = "chkProfiles"
        Me.chkProfiles.Size = New System.Drawing.Size(112, 16)
        Me.chkProfiles.TabIndex = 4
        Me.chkProfiles.Text = "Profiles"
        '
        'chkStrategies
        '
        Me.chkStrategies.Location = New System.Drawing.Point(128, 60)
        Me.chkStrategies.Name = "chkStrategies"
        Me.chkStrategies.Size = New System.Drawing.Size(112, 16)
        Me.chkStrategies.TabIndex = 5
        Me.chkStrategies.Text = "Strategies"
        '
        'chkPortfolio
        '
        Me.chkPortfolio.Location = New System.Drawing.Point(8, 80)
        Me.chkPortfolio.Name = "chkPortfolio"
        Me.chkPortfolio.Size = New System.Drawing.Size(112, 16)
        Me.chkPortfolio.TabIndex = 6
        Me.chkPortfolio.Text = "Portfolio"
        '
        'cmbProduct
        '
        Me.cmbProduct.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbProduct.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbProduct.Location = New System.Drawing.Point(128, 8)
        Me.cmbProduct.Name = "cmbProduct"
        Me.cmbProduct.Size = New System.Drawing.Size(148, 21)
        Me.cmbProduct.TabIndex = 1
        '
        'lblProduct
        '
        Me.lblProduct.Location = New System.Drawing.Point(8, 12)
        Me.lblProduct.Name = "lblProduct"
        Me.lblProduct.Size = New System.Drawing.Size(120, 16)
        Me.lblProduct.TabIndex = 0
        Me.lblProduct.Text = "Import settings from:"
        '
        'chkChartTemplates
        '
        Me.chkChartTemplates.Location = New System.Drawing.Point(128, 40)
        Me.chkChartTemplates.Name = "chkChartTemplates"
        Me.chkChartTemplates.Size = New System.Drawing.Size(112, 16)
        Me.chkChartTemplates.TabIndex = 3
        Me.chkChartTemplates.Text = "Chart Templates"
        '
        'chkTradePlans
        '
        Me.chkTradePlans.Location = New System.Drawing.Point(128, 80)
        Me.chkTradePlans.Name = "chkTradePlans"
        Me.chkTradePlans.Size = New System.Drawing.Size(112, 16)
        Me.chkTradePlans.TabIndex = 9
        Me.chkTradePlans.Text = "Trade Plans"
        '
        'chkVBAScripts
        '
        Me.chkVBAScripts.Location = New System.Drawing.Point(8, 100)
        Me.chkVBAScripts.Name = "chkVBAScripts"
        Me.chkVBAScripts.Size = New System.Drawing.Size(112, 16)
        Me.chkVBAScripts.TabIndex = 10
        Me.chkVBAScripts.Text = "OmniScripts"
        '
        'chkNotes
        '
        Me.chkNotes.Location = New System.Drawing.Point(128, 100)
        Me.chkNotes.Name = "chkNotes"
        Me.chkNotes.Size = New System.Drawing.Size(112, 16)
        Me.chkNotes.TabIndex = 11
        Me.chkNotes.Text = "Chart Notes"
        '
        'frmImportSettings
        '
        Me.AcceptButton = Me.cmdImport
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(282, 148)
        Me.Controls.Add(Me.chkNotes)
        Me.Controls.Add(Me.chkVBAScripts)
        Me.Controls.Add(Me.chkTradePlans)
        Me.Controls.Add(Me.chkChartTemplates)
        Me.Controls.Add(Me.lblProduct)
        Me.Controls.Add(Me.cmbProduct)
        Me.Controls.Add(Me.chkPortfolio)
        Me.Controls.Add(Me.chkStrategies)
        Me.Controls.Add(Me.chkProfiles)
        Me.Controls.Add(Me.chkDataSettings)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdImport)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "frmImportSettings"
        Me.Text = "Import Settings"
        Me.ResumeLayout(False)

    End Sub
End Class
