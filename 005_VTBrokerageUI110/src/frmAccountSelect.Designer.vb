<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmAccountSelect
    Inherits ZenveLor.frmBase

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdOk As System.Windows.Forms.Button
    Friend WithEvents fraDetails As System.Windows.Forms.GroupBox
    Friend WithEvents lblAccount As System.Windows.Forms.Label
    Friend WithEvents cmbAccount As System.Windows.Forms.ComboBox
    Friend WithEvents lblFolio As System.Windows.Forms.Label
    Friend WithEvents cmbFolio As System.Windows.Forms.ComboBox

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.fraDetails = New System.Windows.Forms.GroupBox()
        Me.lblFolio = New System.Windows.Forms.Label()
        Me.cmbFolio = New System.Windows.Forms.ComboBox()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdOk = New System.Windows.Forms.Button()
        Me.lblAccount = New System.Windows.Forms.Label()
        Me.cmbAccount = New System.Windows.Forms.ComboBox()
        Me.fraDetails.SuspendLayout()
        Me.SuspendLayout()
        '
        'fraDetails
        '
        Me.fraDetails.Controls.Add(Me.lblFolio)
        Me.fraDetails.Controls.Add(Me.cmbFolio)
        Me.fraDetails.Location = New System.Drawing.Point(4, 0)
        Me.fraDetails.Name = "fraDetails"
        Me.fraDetails.Size = New System.Drawing.Size(228, 72)
        Me.fraDetails.TabIndex = 1
        Me.fraDetails.TabStop = False
        Me.fraDetails.Text = "Import Details"
        '
        'lblFolio
        '
        Me.lblFolio.Location = New System.Drawing.Point(8, 46)
        Me.lblFolio.Name = "lblFolio"
        Me.lblFolio.Size = New System.Drawing.Size(68, 16)
        Me.lblFolio.TabIndex = 6
        Me.lblFolio.Text = "Folio:"
        '
        'cmbFolio
        '
        Me.cmbFolio.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbFolio.Location = New System.Drawing.Point(84, 44)
        Me.cmbFolio.Name = "cmbFolio"
        Me.cmbFolio.Size = New System.Drawing.Size(140, 21)
        Me.cmbFolio.TabIndex = 7
        '
        'cmdCancel
        '
        Me.cmdCancel.Location = New System.Drawing.Point(92, 76)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(64, 24)
        Me.cmdCancel.TabIndex = 2
        Me.cmdCancel.Text = "&Cancel"
        '
        'cmdOk
        '
        Me.cmdOk.Location = New System.Drawing.Point(164, 76)
        Me.cmdOk.Name = "cmdOk"
        Me.cmdOk.Size = New System.Drawing.Size(64, 24)
        Me.cmdOk.TabIndex = 3
        Me.cmdOk.Text = "&OK"
        '
        'lblAccount
        '
        Me.lblAccount.Location = New System.Drawing.Point(12, 18)
        Me.lblAccount.Name = "lblAccount"
        Me.lblAccount.Size = New System.Drawing.Size(68, 16)
        Me.lblAccount.TabIndex = 4
        Me.lblAccount.Text = "Account:"
        '
        'cmbAccount
        '
        Me.cmbAccount.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbAccount.Location = New System.Drawing.Point(88, 16)
        Me.cmbAccount.Name = "cmbAccount"
        Me.cmbAccount.Size = New System.Drawing.Size(140, 21)
        Me.cmbAccount.TabIndex = 5
        '
        'frmAccountSelect
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(234, 103)
        Me.Controls.Add(Me.lblAccount)
        Me.Controls.Add(Me.cmbAccount)
        Me.Controls.Add(Me.cmdOk)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.fraDetails)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "frmAccountSelect"
        Me.Text = "Select Account and Folio"
        Me.fraDetails.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
