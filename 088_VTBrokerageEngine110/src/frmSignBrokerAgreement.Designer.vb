<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSignBrokerAgreement
    Inherits System.Windows.Forms.Form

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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmSignBrokerAgreement))
        Me.btnSignNow = New System.Windows.Forms.Button()
        Me.btnSignLater = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.tmrCheckAgreement = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'btnSignNow
        '
        Me.btnSignNow.Location = New System.Drawing.Point(47, 135)
        Me.btnSignNow.Name = "btnSignNow"
        Me.btnSignNow.Size = New System.Drawing.Size(114, 33)
        Me.btnSignNow.TabIndex = 0
        Me.btnSignNow.Text = "Sign Now"
        Me.btnSignNow.UseVisualStyleBackColor = True
        '
        'btnSignLater
        '
        Me.btnSignLater.DialogResult = System.Windows.Forms.DialogResult.No
        Me.btnSignLater.Location = New System.Drawing.Point(207, 135)
        Me.btnSignLater.Name = "btnSignLater"
        Me.btnSignLater.Size = New System.Drawing.Size(114, 33)
        Me.btnSignLater.TabIndex = 0
        Me.btnSignLater.Text = "Sign Later"
        Me.btnSignLater.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(23, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(322, 113)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "To access the Integrated Brokerage functionality you need to digitally sign the br" & _
            "okerage agreement. Click the 'Sign Now' button to access the agreement."
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'btnClose
        '
        Me.btnClose.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnClose.Location = New System.Drawing.Point(207, 136)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(114, 33)
        Me.btnClose.TabIndex = 0
        Me.btnClose.Text = "Close"
        Me.btnClose.UseVisualStyleBackColor = True
        Me.btnClose.Visible = False
        '
        'tmrCheckAgreement
        '
        Me.tmrCheckAgreement.Interval = 3000
        '
        'frmSignBrokerAgreement
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(370, 190)
        Me.Controls.Add(Me.btnSignLater)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.btnSignNow)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmSignBrokerAgreement"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Sign Brokerage Agreement"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btnSignNow As System.Windows.Forms.Button
    Friend WithEvents btnSignLater As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents tmrCheckAgreement As System.Windows.Forms.Timer
End Class
