<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmOptionChain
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
        Me.lblUnderlying = New System.Windows.Forms.Label
        Me.lblExpiration = New System.Windows.Forms.Label
        Me.cboExpiration = New System.Windows.Forms.ComboBox
        Me.lvwChain = New System.Windows.Forms.ListView
        Me.lblStatus = New System.Windows.Forms.Label
        Me.cmdAdd = New System.Windows.Forms.Button
        Me.cmdClose = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'lblUnderlying
        '
        Me.lblUnderlying.Location = New System.Drawing.Point(8, 11)
        Me.lblUnderlying.Name = "lblUnderlying"
        Me.lblUnderlying.Size = New System.Drawing.Size(330, 16)
        '
        'lblExpiration and cboExpiration
        '
        Me.lblExpiration.Location = New System.Drawing.Point(344, 11)
        Me.lblExpiration.Name = "lblExpiration"
        Me.lblExpiration.Size = New System.Drawing.Size(80, 16)
        Me.cboExpiration.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboExpiration.Location = New System.Drawing.Point(426, 8)
        Me.cboExpiration.Name = "cboExpiration"
        Me.cboExpiration.Size = New System.Drawing.Size(150, 21)
        Me.cboExpiration.TabIndex = 0
        '
        'lvwChain: the calls left of the strike, the puts right of it
        '
        Me.lvwChain.FullRowSelect = True
        Me.lvwChain.HideSelection = False
        Me.lvwChain.Location = New System.Drawing.Point(8, 36)
        Me.lvwChain.Name = "lvwChain"
        Me.lvwChain.Size = New System.Drawing.Size(568, 300)
        Me.lvwChain.TabIndex = 1
        Me.lvwChain.View = System.Windows.Forms.View.Details
        '
        'lblStatus
        '
        Me.lblStatus.Location = New System.Drawing.Point(8, 342)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(376, 32)
        '
        'cmdAdd and cmdClose
        '
        Me.cmdAdd.Location = New System.Drawing.Point(390, 344)
        Me.cmdAdd.Name = "cmdAdd"
        Me.cmdAdd.Size = New System.Drawing.Size(90, 24)
        Me.cmdAdd.TabIndex = 2
        Me.cmdClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdClose.Location = New System.Drawing.Point(486, 344)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Size = New System.Drawing.Size(90, 24)
        Me.cmdClose.TabIndex = 3
        '
        'frmOptionChain
        '
        Me.CancelButton = Me.cmdClose
        Me.ClientSize = New System.Drawing.Size(584, 378)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.lblUnderlying, Me.lblExpiration, Me.cboExpiration, Me.lvwChain, Me.lblStatus, Me.cmdAdd, Me.cmdClose})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "frmOptionChain"
        Me.ShowInTaskbar = False
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblUnderlying As System.Windows.Forms.Label
    Friend WithEvents lblExpiration As System.Windows.Forms.Label
    Friend WithEvents cboExpiration As System.Windows.Forms.ComboBox
    Friend WithEvents lvwChain As System.Windows.Forms.ListView
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents cmdAdd As System.Windows.Forms.Button
    Friend WithEvents cmdClose As System.Windows.Forms.Button
End Class
