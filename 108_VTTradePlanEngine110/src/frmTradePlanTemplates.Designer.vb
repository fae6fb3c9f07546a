<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmTradePlanTemplates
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
        Me.lvwTemplates = New System.Windows.Forms.ListView
        Me.colName = New System.Windows.Forms.ColumnHeader
        Me.colTarget = New System.Windows.Forms.ColumnHeader
        Me.colSteps = New System.Windows.Forms.ColumnHeader
        Me.colDefault = New System.Windows.Forms.ColumnHeader
        Me.lblName = New System.Windows.Forms.Label
        Me.txtName = New System.Windows.Forms.TextBox
        Me.cmdNew = New System.Windows.Forms.Button
        Me.cmdEdit = New System.Windows.Forms.Button
        Me.cmdDelete = New System.Windows.Forms.Button
        Me.cmdDefault = New System.Windows.Forms.Button
        Me.cmdClose = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'lvwTemplates
        '
        Me.lvwTemplates.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colName, Me.colTarget, Me.colSteps, Me.colDefault})
        Me.lvwTemplates.FullRowSelect = True
        Me.lvwTemplates.HideSelection = False
        Me.lvwTemplates.Location = New System.Drawing.Point(8, 8)
        Me.lvwTemplates.MultiSelect = False
        Me.lvwTemplates.Name = "lvwTemplates"
        Me.lvwTemplates.Size = New System.Drawing.Size(384, 200)
        Me.lvwTemplates.TabIndex = 0
        Me.lvwTemplates.View = System.Windows.Forms.View.Details
        Me.colName.Width = 180
        Me.colTarget.Width = 100
        Me.colSteps.Width = 44
        Me.colDefault.Width = 56
        '
        'lblName
        '
        Me.lblName.Location = New System.Drawing.Point(8, 219)
        Me.lblName.Name = "lblName"
        Me.lblName.Size = New System.Drawing.Size(80, 16)
        '
        'txtName
        '
        Me.txtName.Location = New System.Drawing.Point(92, 216)
        Me.txtName.Name = "txtName"
        Me.txtName.Size = New System.Drawing.Size(200, 20)
        Me.txtName.TabIndex = 1
        '
        'cmdNew
        '
        Me.cmdNew.Location = New System.Drawing.Point(300, 214)
        Me.cmdNew.Name = "cmdNew"
        Me.cmdNew.Size = New System.Drawing.Size(92, 24)
        Me.cmdNew.TabIndex = 2
        '
        'cmdEdit
        '
        Me.cmdEdit.Location = New System.Drawing.Point(8, 248)
        Me.cmdEdit.Name = "cmdEdit"
        Me.cmdEdit.Size = New System.Drawing.Size(92, 24)
        Me.cmdEdit.TabIndex = 3
        '
        'cmdDelete
        '
        Me.cmdDelete.Location = New System.Drawing.Point(106, 248)
        Me.cmdDelete.Name = "cmdDelete"
        Me.cmdDelete.Size = New System.Drawing.Size(92, 24)
        Me.cmdDelete.TabIndex = 3
        '
        'cmdDefault
        '
        Me.cmdDefault.Location = New System.Drawing.Point(204, 248)
        Me.cmdDefault.Name = "cmdDefault"
        Me.cmdDefault.Size = New System.Drawing.Size(92, 24)
        Me.cmdDefault.TabIndex = 4
        '
        'cmdClose
        '
        Me.cmdClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdClose.Location = New System.Drawing.Point(300, 248)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Size = New System.Drawing.Size(92, 24)
        Me.cmdClose.TabIndex = 5
        '
        'frmTradePlanTemplates
        '
        Me.AcceptButton = Me.cmdNew
        Me.CancelButton = Me.cmdClose
        Me.ClientSize = New System.Drawing.Size(400, 282)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.lvwTemplates, Me.lblName, Me.txtName, Me.cmdNew, Me.cmdEdit, Me.cmdDelete, Me.cmdDefault, Me.cmdClose})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmTradePlanTemplates"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lvwTemplates As System.Windows.Forms.ListView
    Friend WithEvents colName As System.Windows.Forms.ColumnHeader
    Friend WithEvents colTarget As System.Windows.Forms.ColumnHeader
    Friend WithEvents colSteps As System.Windows.Forms.ColumnHeader
    Friend WithEvents colDefault As System.Windows.Forms.ColumnHeader
    Friend WithEvents lblName As System.Windows.Forms.Label
    Friend WithEvents txtName As System.Windows.Forms.TextBox
    Friend WithEvents cmdNew As System.Windows.Forms.Button
    Friend WithEvents cmdEdit As System.Windows.Forms.Button
    Friend WithEvents cmdDelete As System.Windows.Forms.Button
    Friend WithEvents cmdDefault As System.Windows.Forms.Button
    Friend WithEvents cmdClose As System.Windows.Forms.Button
End Class
