<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmCustomGroupSettings
  Inherits ZenveLor.frmBase

  'Form overrides dispose to clean up the component list.
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    If disposing AndAlso components IsNot Nothing Then
      components.Dispose()
    End If
    MyBase.Dispose(disposing)
  End Sub
  Friend WithEvents txtName As System.Windows.Forms.TextBox
  Friend WithEvents txtSymbol As System.Windows.Forms.TextBox
  Friend WithEvents cmdOK As System.Windows.Forms.Button
  Friend WithEvents cmdCancel As System.Windows.Forms.Button
  Friend WithEvents lblName As System.Windows.Forms.Label
  Friend WithEvents lblSymbol As System.Windows.Forms.Label

  'Required by the Windows Form Designer
  Private components As System.ComponentModel.IContainer

  'NOTE: The following procedure is required by the Windows Form Designer
  'It can be modified using the Windows Form Designer.  
  'Do not modify it using the code editor.
  <System.Diagnostics.DebuggerStepThrough()> _
  Private Sub InitializeComponent()
    Me.lblName = New System.Windows.Forms.Label
    Me.txtName = New System.Windows.Forms.TextBox
    Me.txtSymbol = New System.Windows.Forms.TextBox
    Me.lblSymbol = New System.Windows.Forms.Label
    Me.cmdOK = New System.Windows.Forms.Button
    Me.cmdCancel = New System.Windows.Forms.Button
    Me.SuspendLayout()
    '
    'lblName
    '
    Me.lblName.Location = New System.Drawing.Point(12, 44)
    Me.lblName.Name = "lblName"
    Me.lblName.Size = New System.Drawing.Size(120, 16)
    Me.lblName.TabIndex = 0
    Me.lblName.Text = "Enter the group name:"
    '
    'txtName
    '
    Me.txtName.Location = New System.Drawing.Point(140, 40)
    Me.txtName.Name = "txtName"
    Me.txtName.Size = New System.Drawing.Size(232, 20)
    Me.txtName.TabIndex = 2
    '
    'txtSymbol
    '
    Me.txtSymbol.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
    Me.txtSymbol.Location = New System.Drawing.Point(140, 12)
    Me.txtSymbol.Name = "txtSymbol"
    Me.txtSymbol.Size = New System.Drawing.Size(72, 20)
    Me.txtSymbol.TabIndex = 1
    '
    'lblSymbol
    '
    Me.lblSymbol.Location = New System.Drawing.Point(12, 16)
    Me.lblSymbol.Name = "lblSymbol"
    Me.lblSymbol.Size = New System.Drawing.Size(124, 16)
    Me.lblSymbol.TabIndex = 2
    Me.lblSymbol.Text = "Enter the group symbol:"
    '
    'cmdOK
    '
    Me.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK
    Me.cmdOK.Location = New System.Drawing.Point(228, 68)
    Me.cmdOK.Name = "cmdOK"
    Me.cmdOK.Size = New System.Drawing.Size(72, 24)
    Me.cmdOK.TabIndex = 3
    Me.cmdOK.Text = "OK"
    '
    'cmdCancel
    '
    Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
    Me.cmdCancel.Location = New System.Drawing.Point(308, 68)
    Me.cmdCancel.Name = "cmdCancel"
    Me.cmdCancel.Size = New System.Drawing.Size(64, 24)
    Me.cmdCancel.TabIndex = 4
    Me.cmdCancel.Text = "Cancel"
    '
    'frmCustomGroupSettings
    '
    Me.AcceptButton = Me.cmdOK
    Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
    Me.CancelButton = Me.cmdCancel
    Me.ClientSize = New System.Drawing.Size(382, 100)
    Me.Controls.Add(Me.cmdCancel)
    Me.Controls.Add(Me.cmdOK)
    Me.Controls.Add(Me.txtSymbol)
    Me.Controls.Add(Me.txtName)
    Me.Controls.Add(Me.lblSymbol)
    Me.Controls.Add(Me.lblName)
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
    Me.MaximizeBox = False
    Me.MinimizeBox = False
    Me.Name = "frmCustomGroupSettings"
    Me.Text = "Custom Group Settings"
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub

End Class
