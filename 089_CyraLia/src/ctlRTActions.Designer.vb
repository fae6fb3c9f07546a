<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ctlRTActions
    Inherits ZenveLor.ctlBase

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents fraRealTime As System.Windows.Forms.GroupBox
    Friend WithEvents lblTrainDate As System.Windows.Forms.Label
    Friend WithEvents cmdTrain As System.Windows.Forms.Button
    Friend WithEvents lblTrain As System.Windows.Forms.Label
    Friend WithEvents lblStatusTitle As System.Windows.Forms.Label
    Friend WithEvents lblStatusLeft As System.Windows.Forms.Label
    Friend WithEvents lblStatusRight As System.Windows.Forms.Label

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.fraRealTime = New System.Windows.Forms.GroupBox
        Me.lblStatusRight = New System.Windows.Forms.Label
        Me.lblStatusLeft = New System.Windows.Forms.Label
        Me.lblStatusTitle = New System.Windows.Forms.Label
        Me.lblTrain = New System.Windows.Forms.Label
        Me.lblTrainDate = New System.Windows.Forms.Label
        Me.cmdTrain = New System.Windows.Forms.Button
        Me.fraRealTime.SuspendLayout()
        Me.SuspendLayout()
        '
        'fraRealTime
        '
        Me.fraRealTime.Controls.Add(Me.lblStatusRight)
        Me.fraRealTime.Controls.Add(Me.lblStatusLeft)
        Me.fraRealTime.Controls.Add(Me.lblStatusTitle)
        Me.fraRealTime.Controls.Add(Me.lblTrain)
        Me.fraRealTime.Controls.Add(Me.lblTrainDate)
        Me.fraRealTime.Controls.Add(Me.cmdTrain)
        Me.fraRealTime.Dock = System.Windows.Forms.DockStyle.Fill
        Me.fraRealTime.Location = New System.Drawing.Point(0, 0)
        Me.fraRealTime.Name = "fraRealTime"
        Me.fraRealTime.Size = New System.Drawing.Size(396, 320)
        Me.fraRealTime.TabIndex = 0
        Me.fraRealTime.TabStop = False
        Me.fraRealTime.Text = "RT Provider"
        '
        'lblStatusRight
        '
        Me.lblStatusRight.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblStatusRight.Location = New System.Drawing.Point(136, 48)
        Me.lblStatusRight.Name = "lblStatusRight"
        Me.lblStatusRight.Size = New System.Drawing.Size(248, 220)
        Me.lblStatusRight.TabIndex = 25
        Me.lblStatusRight.Text = "Failed"
        '
        'lblStatusLeft
        '
        Me.lblStatusLeft.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblStatusLeft.Location = New System.Drawing.Point(8, 48)
        Me.lblStatusLeft.Name = "lblStatusLeft"
        Me.lblStatusLeft.Size = New System.Drawing.Size(120, 220)
        Me.lblStatusLeft.TabIndex = 24
        Me.lblStatusLeft.Text = "- Historical Server:"
        '
        'lblStatusTitle
        '
        Me.lblStatusTitle.Location = New System.Drawing.Point(8, 24)
        Me.lblStatusTitle.Name = "lblStatusTitle"
        Me.lblStatusTitle.Size = New System.Drawing.Size(224, 20)
        Me.lblStatusTitle.TabIndex = 23
        Me.lblStatusTitle.Text = "RT Services is currently Connected"
        '
        'lblTrain
        '
        Me.lblTrain.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblTrain.Location = New System.Drawing.Point(86, 280)
        Me.lblTrain.Name = "lblTrain"
        Me.lblTrain.Size = New System.Drawing.Size(224, 20)
        Me.lblTrain.TabIndex = 22
        Me.lblTrain.Text = "&Train A.I. components"
        Me.lblTrain.Visible = False
        '
        'lblTrainDate
        '
        Me.lblTrainDate.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblTrainDate.Location = New System.Drawing.Point(328, 280)
        Me.lblTrainDate.Name = "lblTrainDate"
        Me.lblTrainDate.Size = New System.Drawing.Size(56, 20)
        Me.lblTrainDate.TabIndex = 21
        Me.lblTrainDate.Text = "00/00/00"
        Me.lblTrainDate.Visible = False
        '
        'cmdTrain
        '
        Me.cmdTrain.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdTrain.Location = New System.Drawing.Point(12, 276)
        Me.cmdTrain.Name = "cmdTrain"
        Me.cmdTrain.Size = New System.Drawing.Size(48, 24)
        Me.cmdTrain.TabIndex = 20
        Me.cmdTrain.Text = "Now!"
        Me.cmdTrain.Visible = False
        '
        'ctlRTActions
        '
        Me.Controls.Add(Me.fraRealTime)
        Me.Name = "ctlRTActions"
        Me.Size = New System.Drawing.Size(396, 320)
        Me.fraRealTime.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
