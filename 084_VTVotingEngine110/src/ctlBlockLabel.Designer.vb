Partial Class ctlBlockLabel
    Inherits ZenveLor.ctlBase

    'UserControl overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents lblBorder As System.Windows.Forms.Label
    Friend WithEvents lblBlockName As System.Windows.Forms.Label


    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblBorder = New System.Windows.Forms.Label
        Me.lblBlockName = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'lblBorder
        '
        Me.lblBorder.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.lblBorder.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblBorder.Location = New System.Drawing.Point(0, 0)
        Me.lblBorder.Name = "lblBorder"
        Me.lblBorder.Size = New System.Drawing.Size(104, 24)
        Me.lblBorder.TabIndex = 0
        '
        'lblBlockName
        '
        Me.lblBlockName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.lblBlockName.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblBlockName.Location = New System.Drawing.Point(4, 0)
        Me.lblBlockName.Name = "lblBlockName"
        Me.lblBlockName.Size = New System.Drawing.Size(96, 24)
        Me.lblBlockName.TabIndex = 1
        Me.lblBlockName.Text = "Block Name"
        Me.lblBlockName.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'ctlBlockLabel
        '
        Me.Controls.Add(Me.lblBlockName)
        Me.Controls.Add(Me.lblBorder)
        Me.Name = "ctlBlockLabel"
        Me.Size = New System.Drawing.Size(104, 24)
        Me.ResumeLayout(False)

    End Sub

End Class
