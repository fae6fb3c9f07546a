<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmQuickTrade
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
        Me.lblSymbolCaption = New System.Windows.Forms.Label
        Me.lblSymbol = New System.Windows.Forms.Label
        Me.lblAccountCaption = New System.Windows.Forms.Label
        Me.lblAccount = New System.Windows.Forms.Label
        Me.lblQuantity = New System.Windows.Forms.Label
        Me.txtQuantity = New System.Windows.Forms.TextBox
        Me.lblTemplate = New System.Windows.Forms.Label
        Me.cboTemplate = New System.Windows.Forms.ComboBox
        Me.cmdBuy = New System.Windows.Forms.Button
        Me.cmdSell = New System.Windows.Forms.Button
        Me.lblStatus = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'lblSymbolCaption
        '
        Me.lblSymbolCaption.Location = New System.Drawing.Point(8, 10)
        Me.lblSymbolCaption.Name = "lblSymbolCaption"
        Me.lblSymbolCaption.Size = New System.Drawing.Size(70, 16)
        '
        'lblSymbol
        '
        Me.lblSymbol.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold)
        Me.lblSymbol.Location = New System.Drawing.Point(80, 10)
        Me.lblSymbol.Name = "lblSymbol"
        Me.lblSymbol.Size = New System.Drawing.Size(160, 16)
        '
        'lblAccountCaption
        '
        Me.lblAccountCaption.Location = New System.Drawing.Point(8, 32)
        Me.lblAccountCaption.Name = "lblAccountCaption"
        Me.lblAccountCaption.Size = New System.Drawing.Size(70, 16)
        '
        'lblAccount
        '
        Me.lblAccount.Location = New System.Drawing.Point(80, 32)
        Me.lblAccount.Name = "lblAccount"
        Me.lblAccount.Size = New System.Drawing.Size(160, 16)
        '
        'lblQuantity
        '
        Me.lblQuantity.Location = New System.Drawing.Point(8, 57)
        Me.lblQuantity.Name = "lblQuantity"
        Me.lblQuantity.Size = New System.Drawing.Size(70, 16)
        '
        'txtQuantity
        '
        Me.txtQuantity.Location = New System.Drawing.Point(80, 54)
        Me.txtQuantity.Name = "txtQuantity"
        Me.txtQuantity.Size = New System.Drawing.Size(80, 20)
        Me.txtQuantity.TabIndex = 0
        Me.txtQuantity.Text = "100"
        '
        'lblTemplate
        '
        Me.lblTemplate.Location = New System.Drawing.Point(8, 83)
        Me.lblTemplate.Name = "lblTemplate"
        Me.lblTemplate.Size = New System.Drawing.Size(70, 16)
        '
        'cboTemplate
        '
        Me.cboTemplate.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboTemplate.Location = New System.Drawing.Point(80, 80)
        Me.cboTemplate.Name = "cboTemplate"
        Me.cboTemplate.Size = New System.Drawing.Size(160, 21)
        Me.cboTemplate.TabIndex = 1
        '
        'cmdBuy
        '
        Me.cmdBuy.Location = New System.Drawing.Point(8, 110)
        Me.cmdBuy.Name = "cmdBuy"
        Me.cmdBuy.Size = New System.Drawing.Size(112, 28)
        Me.cmdBuy.TabIndex = 2
        '
        'cmdSell
        '
        Me.cmdSell.Location = New System.Drawing.Point(128, 110)
        Me.cmdSell.Name = "cmdSell"
        Me.cmdSell.Size = New System.Drawing.Size(112, 28)
        Me.cmdSell.TabIndex = 3
        '
        'lblStatus
        '
        Me.lblStatus.Location = New System.Drawing.Point(8, 144)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(232, 44)
        '
        'frmQuickTrade
        '
        Me.ClientSize = New System.Drawing.Size(248, 194)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.lblSymbolCaption, Me.lblSymbol, Me.lblAccountCaption, Me.lblAccount, Me.lblQuantity, Me.txtQuantity, Me.lblTemplate, Me.cboTemplate, Me.cmdBuy, Me.cmdSell, Me.lblStatus})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmQuickTrade"
        Me.ShowInTaskbar = False
        Me.TopMost = True
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblSymbolCaption As System.Windows.Forms.Label
    Friend WithEvents lblSymbol As System.Windows.Forms.Label
    Friend WithEvents lblAccountCaption As System.Windows.Forms.Label
    Friend WithEvents lblAccount As System.Windows.Forms.Label
    Friend WithEvents lblQuantity As System.Windows.Forms.Label
    Friend WithEvents txtQuantity As System.Windows.Forms.TextBox
    Friend WithEvents lblTemplate As System.Windows.Forms.Label
    Friend WithEvents cboTemplate As System.Windows.Forms.ComboBox
    Friend WithEvents cmdBuy As System.Windows.Forms.Button
    Friend WithEvents cmdSell As System.Windows.Forms.Button
    Friend WithEvents lblStatus As System.Windows.Forms.Label
End Class
