<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmEasySetupChooseColor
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmEasySetupChooseColor))
        Me.ctlPanelRed = New NSControls.ColorPanel
        Me.lblColorDisplay = New System.Windows.Forms.Label
        Me.ctlPanelGray = New NSControls.ColorPanel
        Me.ctlPanelOrange = New NSControls.ColorPanel
        Me.ctlPanelYellow = New NSControls.ColorPanel
        Me.ctlPanelGreen = New NSControls.ColorPanel
        Me.ctlPanelBlue = New NSControls.ColorPanel
        Me.ctlPanelViolet = New NSControls.ColorPanel
        Me.Button1 = New System.Windows.Forms.Button
        Me.Button2 = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'ctlPanelRed
        '
        Me.ctlPanelRed.Color = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.ctlPanelRed.ColorSet = NSControls.ColorSet.Basic
        Me.ctlPanelRed.ColorSortOrder = NSControls.ColorSortOrder.ByColor
        Me.ctlPanelRed.ColorWellSize = New System.Drawing.Size(30, 20)
        Me.ctlPanelRed.CustomColors = New System.Drawing.Color() {System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer)), System.Drawing.Color.Maroon, System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer)), System.Drawing.Color.Red, System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer)), System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer))}
        Me.ctlPanelRed.Location = New System.Drawing.Point(12, 212)
        Me.ctlPanelRed.Name = "ctlPanelRed"
        Me.ctlPanelRed.Size = New System.Drawing.Size(184, 24)
        Me.ctlPanelRed.TabIndex = 0
        Me.ctlPanelRed.Tag = "7"
        '
        'lblColorDisplay
        '
        Me.lblColorDisplay.BackColor = System.Drawing.Color.Red
        Me.lblColorDisplay.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblColorDisplay.Location = New System.Drawing.Point(72, 7)
        Me.lblColorDisplay.Name = "lblColorDisplay"
        Me.lblColorDisplay.Size = New System.Drawing.Size(65, 21)
        Me.lblColorDisplay.TabIndex = 1
        '
        'ctlPanelGray
        '
        Me.ctlPanelGray.Color = System.Drawing.Color.White
        Me.ctlPanelGray.ColorSet = NSControls.ColorSet.Basic
        Me.ctlPanelGray.ColorSortOrder = NSControls.ColorSortOrder.ByColor
        Me.ctlPanelGray.ColorWellSize = New System.Drawing.Size(30, 20)
        Me.ctlPanelGray.CustomColors = New System.Drawing.Color() {System.Drawing.Color.Black, System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer)), System.Drawing.Color.Gray, System.Drawing.Color.Silver, System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer)), System.Drawing.Color.White}
        Me.ctlPanelGray.Location = New System.Drawing.Point(12, 122)
        Me.ctlPanelGray.Name = "ctlPanelGray"
        Me.ctlPanelGray.Size = New System.Drawing.Size(184, 24)
        Me.ctlPanelGray.TabIndex = 5
        Me.ctlPanelGray.Tag = "4"
        '
        'ctlPanelOrange
        '
        Me.ctlPanelOrange.Color = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.ctlPanelOrange.ColorSet = NSControls.ColorSet.Basic
        Me.ctlPanelOrange.ColorSortOrder = NSControls.ColorSortOrder.ByColor
        Me.ctlPanelOrange.ColorWellSize = New System.Drawing.Size(30, 20)
        Me.ctlPanelOrange.CustomColors = New System.Drawing.Color() {System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer)), System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(0, Byte), Integer)), System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(0, Byte), Integer)), System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(0, Byte), Integer)), System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(128, Byte), Integer)), System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(192, Byte), Integer))}
        Me.ctlPanelOrange.Location = New System.Drawing.Point(12, 152)
        Me.ctlPanelOrange.Name = "ctlPanelOrange"
        Me.ctlPanelOrange.Size = New System.Drawing.Size(184, 24)
        Me.ctlPanelOrange.TabIndex = 6
        Me.ctlPanelOrange.Tag = "5"
        '
        'ctlPanelYellow
        '
        Me.ctlPanelYellow.Color = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.ctlPanelYellow.ColorSet = NSControls.ColorSet.Basic
        Me.ctlPanelYellow.ColorSortOrder = NSControls.ColorSortOrder.ByColor
        Me.ctlPanelYellow.ColorWellSize = New System.Drawing.Size(30, 20)
        Me.ctlPanelYellow.CustomColors = New System.Drawing.Color() {System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(0, Byte), Integer)), System.Drawing.Color.Olive, System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer)), System.Drawing.Color.Yellow, System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer)), System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))}
        Me.ctlPanelYellow.Location = New System.Drawing.Point(12, 62)
        Me.ctlPanelYellow.Name = "ctlPanelYellow"
        Me.ctlPanelYellow.Size = New System.Drawing.Size(184, 24)
        Me.ctlPanelYellow.TabIndex = 3
        Me.ctlPanelYellow.Tag = "2"
        '
        'ctlPanelGreen
        '
        Me.ctlPanelGreen.Color = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.ctlPanelGreen.ColorSet = NSControls.ColorSet.Basic
        Me.ctlPanelGreen.ColorSortOrder = NSControls.ColorSortOrder.ByColor
        Me.ctlPanelGreen.ColorWellSize = New System.Drawing.Size(30, 20)
        Me.ctlPanelGreen.CustomColors = New System.Drawing.Color() {System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(0, Byte), Integer)), System.Drawing.Color.Green, System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer)), System.Drawing.Color.Lime, System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer)), System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))}
        Me.ctlPanelGreen.Location = New System.Drawing.Point(12, 32)
        Me.ctlPanelGreen.Name = "ctlPanelGreen"
        Me.ctlPanelGreen.Size = New System.Drawing.Size(184, 24)
        Me.ctlPanelGreen.TabIndex = 2
        Me.ctlPanelGreen.Tag = "1"
        '
        'ctlPanelBlue
        '
        Me.ctlPanelBlue.Color = System.Drawing.Color.Blue
        Me.ctlPanelBlue.ColorSet = NSControls.ColorSet.Basic
        Me.ctlPanelBlue.ColorSortOrder = NSControls.ColorSortOrder.ByColor
        Me.ctlPanelBlue.ColorWellSize = New System.Drawing.Size(30, 20)
        Me.ctlPanelBlue.CustomColors = New System.Drawing.Color() {System.Drawing.Color.Blue, System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(255, Byte), Integer)), System.Drawing.Color.Teal, System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer)), System.Drawing.Color.Cyan, System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))}
        Me.ctlPanelBlue.Location = New System.Drawing.Point(12, 92)
        Me.ctlPanelBlue.Name = "ctlPanelBlue"
        Me.ctlPanelBlue.Size = New System.Drawing.Size(184, 24)
        Me.ctlPanelBlue.TabIndex = 4
        Me.ctlPanelBlue.Tag = "3"
        '
        'ctlPanelViolet
        '
        Me.ctlPanelViolet.Color = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.ctlPanelViolet.ColorSet = NSControls.ColorSet.Basic
        Me.ctlPanelViolet.ColorSortOrder = NSControls.ColorSortOrder.ByColor
        Me.ctlPanelViolet.ColorWellSize = New System.Drawing.Size(30, 20)
        Me.ctlPanelViolet.CustomColors = New System.Drawing.Color() {System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(64, Byte), Integer)), System.Drawing.Color.Purple, System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer)), System.Drawing.Color.Fuchsia, System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(255, Byte), Integer)), System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))}
        Me.ctlPanelViolet.Location = New System.Drawing.Point(12, 182)
        Me.ctlPanelViolet.Name = "ctlPanelViolet"
        Me.ctlPanelViolet.Size = New System.Drawing.Size(184, 24)
        Me.ctlPanelViolet.TabIndex = 7
        Me.ctlPanelViolet.Tag = "6"
        '
        'Button1
        '
        Me.Button1.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Button1.Location = New System.Drawing.Point(114, 244)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(64, 24)
        Me.Button1.TabIndex = 9
        Me.Button1.Text = "Cancel"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'Button2
        '
        Me.Button2.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Button2.Location = New System.Drawing.Point(34, 244)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(65, 24)
        Me.Button2.TabIndex = 9
        Me.Button2.Text = "OK"
        Me.Button2.UseVisualStyleBackColor = True
        '
        'frmEasySetupChooseColor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(208, 274)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.ctlPanelViolet)
        Me.Controls.Add(Me.ctlPanelBlue)
        Me.Controls.Add(Me.ctlPanelGreen)
        Me.Controls.Add(Me.ctlPanelYellow)
        Me.Controls.Add(Me.ctlPanelOrange)
        Me.Controls.Add(Me.ctlPanelGray)
        Me.Controls.Add(Me.lblColorDisplay)
        Me.Controls.Add(Me.ctlPanelRed)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmEasySetupChooseColor"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Choose Color"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ctlPanelRed As NSControls.ColorPanel
    Friend WithEvents lblColorDisplay As System.Windows.Forms.Label
    Friend WithEvents ctlPanelGray As NSControls.ColorPanel
    Friend WithEvents ctlPanelOrange As NSControls.ColorPanel
    Friend WithEvents ctlPanelYellow As NSControls.ColorPanel
    Friend WithEvents ctlPanelGreen As NSControls.ColorPanel
    Friend WithEvents ctlPanelBlue As NSControls.ColorPanel
    Friend WithEvents ctlPanelViolet As NSControls.ColorPanel
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Button2 As System.Windows.Forms.Button
End Class
