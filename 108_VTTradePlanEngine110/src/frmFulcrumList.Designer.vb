<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmFulcrumList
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
        Me.lvwFulcrums = New System.Windows.Forms.ListView
        Me.colID = New System.Windows.Forms.ColumnHeader
        Me.colSymbol = New System.Windows.Forms.ColumnHeader
        Me.colAccount = New System.Windows.Forms.ColumnHeader
        Me.colState = New System.Windows.Forms.ColumnHeader
        Me.colLevel = New System.Windows.Forms.ColumnHeader
        Me.colTradePlan = New System.Windows.Forms.ColumnHeader
        Me.colActivated = New System.Windows.Forms.ColumnHeader
        Me.cmdDelete = New System.Windows.Forms.Button
        Me.cmdClose = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'lvwFulcrums
        '
        Me.lvwFulcrums.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colID, Me.colSymbol, Me.colAccount, Me.colState, Me.colLevel, Me.colTradePlan, Me.colActivated})
        Me.lvwFulcrums.FullRowSelect = True
        Me.lvwFulcrums.HideSelection = False
        Me.lvwFulcrums.Location = New System.Drawing.Point(8, 8)
        Me.lvwFulcrums.MultiSelect = False
        Me.lvwFulcrums.Name = "lvwFulcrums"
        Me.lvwFulcrums.Size = New System.Drawing.Size(544, 220)
        Me.lvwFulcrums.TabIndex = 0
        Me.lvwFulcrums.View = System.Windows.Forms.View.Details
        Me.colID.Width = 40
        Me.colSymbol.Width = 80
        Me.colAccount.Width = 90
        Me.colState.Width = 70
        Me.colLevel.Width = 70
        Me.colTradePlan.Width = 100
        Me.colActivated.Width = 80
        '
        'cmdDelete
        '
        Me.cmdDelete.Location = New System.Drawing.Point(8, 236)
        Me.cmdDelete.Name = "cmdDelete"
        Me.cmdDelete.Size = New System.Drawing.Size(92, 24)
        Me.cmdDelete.TabIndex = 1
        '
        'cmdClose
        '
        Me.cmdClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdClose.Location = New System.Drawing.Point(460, 236)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Size = New System.Drawing.Size(92, 24)
        Me.cmdClose.TabIndex = 2
        '
        'frmFulcrumList
        '
        Me.CancelButton = Me.cmdClose
        Me.ClientSize = New System.Drawing.Size(560, 268)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.lvwFulcrums, Me.cmdDelete, Me.cmdClose})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmFulcrumList"
        Me.ShowInTaskbar = False
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lvwFulcrums As System.Windows.Forms.ListView
    Friend WithEvents colID As System.Windows.Forms.ColumnHeader
    Friend WithEvents colSymbol As System.Windows.Forms.ColumnHeader
    Friend WithEvents colAccount As System.Windows.Forms.ColumnHeader
    Friend WithEvents colState As System.Windows.Forms.ColumnHeader
    Friend WithEvents colLevel As System.Windows.Forms.ColumnHeader
    Friend WithEvents colTradePlan As System.Windows.Forms.ColumnHeader
    Friend WithEvents colActivated As System.Windows.Forms.ColumnHeader
    Friend WithEvents cmdDelete As System.Windows.Forms.Button
    Friend WithEvents cmdClose As System.Windows.Forms.Button
End Class
