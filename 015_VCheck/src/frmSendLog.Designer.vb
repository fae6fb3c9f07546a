Option Strict Off
Option Explicit On

Partial Friend Class frmSendLog
    Private components As System.ComponentModel.IContainer

    Public WithEvents cmdCancel As System.Windows.Forms.Button
    Public WithEvents cmdSubmit As System.Windows.Forms.Button
    Public WithEvents txtCustNum As System.Windows.Forms.TextBox
    Public WithEvents lblCustnum As System.Windows.Forms.Label
    Friend WithEvents lblProgress As System.Windows.Forms.Label
    Public WithEvents ttSendLog As System.Windows.Forms.ToolTip

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(Disposing)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmSendLog))
        Me.ttSendLog = New System.Windows.Forms.ToolTip(Me.components)
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdSubmit = New System.Windows.Forms.Button()
        Me.txtCustNum = New System.Windows.Forms.TextBox()
        Me.lblCustnum = New System.Windows.Forms.Label()
        Me.lblProgress = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'cmdCancel
        '
        Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
        Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCancel.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCancel.Location = New System.Drawing.Point(144, 96)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCancel.Size = New System.Drawing.Size(81, 25)
        Me.cmdCancel.TabIndex = 3
        Me.cmdCancel.Text = "&Cancel"
        '
        'cmdSubmit
        '
        Me.cmdSubmit.BackColor = System.Drawing.SystemColors.Control
        Me.cmdSubmit.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdSubmit.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdSubmit.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdSubmit.Location = New System.Drawing.Point(40, 96)
        Me.cmdSubmit.Name = "cmdSubmit"
        Me.cmdSubmit.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdSubmit.Size = New System.Drawing.Size(89, 25)
        Me.cmdSubmit.TabIndex = 2
        Me.cmdSubmit.Text = "&Submit"
        '
        'txtCustNum
        '
        Me.txtCustNum.AcceptsReturn = True
        Me.txtCustNum.AutoSize = False
        Me.txtCustNum.BackColor = System.Drawing.SystemColors.Info
        Me.txtCustNum.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtCustNum.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtCustNum.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtCustNum.Location = New System.Drawing.Point(80, 56)
        Me.txtCustNum.MaxLength = 0
        Me.txtCustNum.Name = "txtCustNum"
        Me.txtCustNum.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtCustNum.Size = New System.Drawing.Size(105, 19)
        Me.txtCustNum.TabIndex = 1
        Me.txtCustNum.Text = ""
        '
        'lblCustnum
        '
        Me.lblCustnum.BackColor = System.Drawing.SystemColors.InactiveCaption
        Me.lblCustnum.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblCustnum.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCustnum.ForeColor = System.Drawing.SystemColors.HighlightText
        Me.lblCustnum.Location = New System.Drawing.Point(8, 16)
        Me.lblCustnum.Name = "lblCustnum"
        Me.lblCustnum.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblCustnum.Size = New System.Drawing.Size(257, 33)
        Me.lblCustnum.TabIndex = 0
        Me.lblCustnum.Text = "Please confirm the following customer number with technical support before submit" &
    "ting."
        Me.lblCustnum.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lblProgress
        '
        Me.lblProgress.Location = New System.Drawing.Point(90, 136)
        Me.lblProgress.Name = "lblProgress"
        Me.lblProgress.TabIndex = 4
        '
        'frmSendLog
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.BackColor = System.Drawing.SystemColors.AppWorkspace
        Me.ClientSize = New System.Drawing.Size(296, 166)
        Me.Controls.Add(Me.lblProgress)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdSubmit)
        Me.Controls.Add(Me.txtCustNum)
        Me.Controls.Add(Me.lblCustnum)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ForeColor = System.Drawing.SystemColors.HighlightText
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(4, 23)
        Me.Name = "frmSendLog"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Text = "Customer Number Verification"
        Me.ResumeLayout(False)

    End Sub
End Class
