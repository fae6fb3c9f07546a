<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmAddIndicatorColumn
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.cmbLibrary = New System.Windows.Forms.ComboBox
        Me.cmdAdd = New System.Windows.Forms.Button
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.txtName = New System.Windows.Forms.TextBox
        Me.lblName = New System.Windows.Forms.Label
        Me.cmdParameters = New System.Windows.Forms.Button
        Me.lblLibrary = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'cmbLibrary
        '
        Me.cmbLibrary.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbLibrary.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbLibrary.FormattingEnabled = True
        Me.cmbLibrary.Location = New System.Drawing.Point(56, 51)
        Me.cmbLibrary.Name = "cmbLibrary"
        Me.cmbLibrary.Size = New System.Drawing.Size(199, 21)
        Me.cmbLibrary.Sorted = True
        Me.cmbLibrary.TabIndex = 2
        '
        'cmdAdd
        '
        Me.cmdAdd.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdAdd.Location = New System.Drawing.Point(181, 84)
        Me.cmdAdd.Name = "cmdAdd"
        Me.cmdAdd.Size = New System.Drawing.Size(74, 26)
        Me.cmdAdd.TabIndex = 4
        Me.cmdAdd.Text = "Add"
        Me.cmdAdd.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(262, 84)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(77, 26)
        Me.cmdCancel.TabIndex = 5
        Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'txtName
        '
        Me.txtName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtName.Location = New System.Drawing.Point(56, 17)
        Me.txtName.Name = "txtName"
        Me.txtName.Size = New System.Drawing.Size(285, 20)
        Me.txtName.TabIndex = 7
        '
        'lblName
        '
        Me.lblName.AutoSize = True
        Me.lblName.Location = New System.Drawing.Point(12, 20)
        Me.lblName.Name = "lblName"
        Me.lblName.Size = New System.Drawing.Size(38, 13)
        Me.lblName.TabIndex = 8
        Me.lblName.Text = "Name:"
        '
        'cmdParameters
        '
        Me.cmdParameters.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdParameters.Location = New System.Drawing.Point(262, 49)
        Me.cmdParameters.Name = "cmdParameters"
        Me.cmdParameters.Size = New System.Drawing.Size(79, 23)
        Me.cmdParameters.TabIndex = 9
        Me.cmdParameters.Text = "Parameters..."
        Me.cmdParameters.UseVisualStyleBackColor = True
        '
        'lblLibrary
        '
        Me.lblLibrary.AutoSize = True
        Me.lblLibrary.Location = New System.Drawing.Point(12, 54)
        Me.lblLibrary.Name = "lblLibrary"
        Me.lblLibrary.Size = New System.Drawing.Size(41, 13)
        Me.lblLibrary.TabIndex = 10
        Me.lblLibrary.Text = "Library:"
        '
        'frmAddIndicatorColumn
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(367, 122)
        Me.Controls.Add(Me.lblLibrary)
        Me.Controls.Add(Me.cmdParameters)
        Me.Controls.Add(Me.lblName)
        Me.Controls.Add(Me.txtName)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdAdd)
        Me.Controls.Add(Me.cmbLibrary)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmAddIndicatorColumn"
        Me.Text = "Add Indicator Column"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cmbLibrary As System.Windows.Forms.ComboBox
    Friend WithEvents cmdAdd As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents txtName As System.Windows.Forms.TextBox
    Friend WithEvents lblName As System.Windows.Forms.Label
    Friend WithEvents cmdParameters As System.Windows.Forms.Button
    Friend WithEvents lblLibrary As System.Windows.Forms.Label
End Class
