<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmBasket
    Inherits ZenveLor.frmBase

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lvwSymbols = New System.Windows.Forms.ListView
        Me.colSymbol = New System.Windows.Forms.ColumnHeader
        Me.colName = New System.Windows.Forms.ColumnHeader
        Me.colPrice = New System.Windows.Forms.ColumnHeader
        Me.colQuantity = New System.Windows.Forms.ColumnHeader
        Me.lblAccountCaption = New System.Windows.Forms.Label
        Me.lblAccount = New System.Windows.Forms.Label
        Me.lblSide = New System.Windows.Forms.Label
        Me.cboSide = New System.Windows.Forms.ComboBox
        Me.lblMethod = New System.Windows.Forms.Label
        Me.cboMethod = New System.Windows.Forms.ComboBox
        Me.txtAmount = New System.Windows.Forms.TextBox
        Me.lblTemplate = New System.Windows.Forms.Label
        Me.cboTemplate = New System.Windows.Forms.ComboBox
        Me.lblStatus = New System.Windows.Forms.Label
        Me.cmdTrade = New System.Windows.Forms.Button
        Me.cmdClose = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'lvwSymbols
        '
        Me.lvwSymbols.CheckBoxes = True
        Me.lvwSymbols.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colSymbol, Me.colName, Me.colPrice, Me.colQuantity})
        Me.lvwSymbols.FullRowSelect = True
        Me.lvwSymbols.Location = New System.Drawing.Point(8, 8)
        Me.lvwSymbols.Name = "lvwSymbols"
        Me.lvwSymbols.Size = New System.Drawing.Size(404, 160)
        Me.lvwSymbols.TabIndex = 0
        Me.lvwSymbols.View = System.Windows.Forms.View.Details
        Me.colSymbol.Width = 80
        Me.colName.Width = 170
        Me.colPrice.Width = 70
        Me.colQuantity.Width = 70
        '
        'the trade's settings
        '
        Me.lblAccountCaption.Location = New System.Drawing.Point(8, 179)
        Me.lblAccountCaption.Name = "lblAccountCaption"
        Me.lblAccountCaption.Size = New System.Drawing.Size(90, 16)
        Me.lblAccount.Location = New System.Drawing.Point(100, 179)
        Me.lblAccount.Name = "lblAccount"
        Me.lblAccount.Size = New System.Drawing.Size(312, 16)
        Me.lblSide.Location = New System.Drawing.Point(8, 205)
        Me.lblSide.Name = "lblSide"
        Me.lblSide.Size = New System.Drawing.Size(90, 16)
        Me.cboSide.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboSide.Location = New System.Drawing.Point(100, 202)
        Me.cboSide.Name = "cboSide"
        Me.cboSide.Size = New System.Drawing.Size(120, 21)
        Me.cboSide.TabIndex = 1
        Me.lblMethod.Location = New System.Drawing.Point(8, 232)
        Me.lblMethod.Name = "lblMethod"
        Me.lblMethod.Size = New System.Drawing.Size(90, 16)
        Me.cboMethod.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboMethod.Location = New System.Drawing.Point(100, 229)
        Me.cboMethod.Name = "cboMethod"
        Me.cboMethod.Size = New System.Drawing.Size(230, 21)
        Me.cboMethod.TabIndex = 2
        Me.txtAmount.Location = New System.Drawing.Point(336, 229)
        Me.txtAmount.Name = "txtAmount"
        Me.txtAmount.Size = New System.Drawing.Size(76, 20)
        Me.txtAmount.TabIndex = 3
        Me.txtAmount.Text = "10"
        Me.lblTemplate.Location = New System.Drawing.Point(8, 259)
        Me.lblTemplate.Name = "lblTemplate"
        Me.lblTemplate.Size = New System.Drawing.Size(90, 16)
        Me.cboTemplate.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboTemplate.Location = New System.Drawing.Point(100, 256)
        Me.cboTemplate.Name = "cboTemplate"
        Me.cboTemplate.Size = New System.Drawing.Size(230, 21)
        Me.cboTemplate.TabIndex = 4
        Me.lblStatus.Location = New System.Drawing.Point(8, 284)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(404, 32)
        '
        'cmdTrade and cmdClose
        '
        Me.cmdTrade.Location = New System.Drawing.Point(224, 320)
        Me.cmdTrade.Name = "cmdTrade"
        Me.cmdTrade.Size = New System.Drawing.Size(92, 24)
        Me.cmdTrade.TabIndex = 5
        Me.cmdClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdClose.Location = New System.Drawing.Point(320, 320)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Size = New System.Drawing.Size(92, 24)
        Me.cmdClose.TabIndex = 6
        '
        'frmBasket
        '
        Me.CancelButton = Me.cmdClose
        Me.ClientSize = New System.Drawing.Size(420, 352)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.lvwSymbols, Me.lblAccountCaption, Me.lblAccount, Me.lblSide, Me.cboSide, Me.lblMethod, Me.cboMethod, Me.txtAmount, Me.lblTemplate, Me.cboTemplate, Me.lblStatus, Me.cmdTrade, Me.cmdClose})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmBasket"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lvwSymbols As System.Windows.Forms.ListView
    Friend WithEvents colSymbol As System.Windows.Forms.ColumnHeader
    Friend WithEvents colName As System.Windows.Forms.ColumnHeader
    Friend WithEvents colPrice As System.Windows.Forms.ColumnHeader
    Friend WithEvents colQuantity As System.Windows.Forms.ColumnHeader
    Friend WithEvents lblAccountCaption As System.Windows.Forms.Label
    Friend WithEvents lblAccount As System.Windows.Forms.Label
    Friend WithEvents lblSide As System.Windows.Forms.Label
    Friend WithEvents cboSide As System.Windows.Forms.ComboBox
    Friend WithEvents lblMethod As System.Windows.Forms.Label
    Friend WithEvents cboMethod As System.Windows.Forms.ComboBox
    Friend WithEvents txtAmount As System.Windows.Forms.TextBox
    Friend WithEvents lblTemplate As System.Windows.Forms.Label
    Friend WithEvents cboTemplate As System.Windows.Forms.ComboBox
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents cmdTrade As System.Windows.Forms.Button
    Friend WithEvents cmdClose As System.Windows.Forms.Button
End Class
