Imports VelnoMex.modAppUtils

Partial Class frmEditTerm
#Region "Windows Form Designer generated code "
    Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
        'Add any initialization after the InitializeComponent() call
        Me.Icon = New System.Drawing.Icon(AppPath() & "\Bitmaps\VelmeVik.ico")
    End Sub
    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub
    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    Friend WithEvents chkShort As System.Windows.Forms.CheckBox
    Friend WithEvents chkMedium As System.Windows.Forms.CheckBox
    Friend WithEvents chkLong As System.Windows.Forms.CheckBox
    Friend WithEvents cmdClose As System.Windows.Forms.Button
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.chkShort = New System.Windows.Forms.CheckBox
        Me.chkMedium = New System.Windows.Forms.CheckBox
        Me.chkLong = New System.Windows.Forms.CheckBox
        Me.cmdClose = New System.Windows.Forms.Button
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.SuspendLayout()
        '
        'chkShort
        '
        Me.chkShort.Location = New System.Drawing.Point(4, 8)
        Me.chkShort.Name = "chkShort"
        Me.chkShort.Size = New System.Drawing.Size(80, 16)
        Me.chkShort.TabIndex = 0
        Me.chkShort.Text = "Short"
        '
        'chkMedium
        '
        Me.chkMedium.Location = New System.Drawing.Point(88, 8)
        Me.chkMedium.Name = "chkMedium"
        Me.chkMedium.Size = New System.Drawing.Size(80, 16)
        Me.chkMedium.TabIndex = 1
        Me.chkMedium.Text = "Medium"
        '
        'chkLong
        '
        Me.chkLong.Location = New System.Drawing.Point(172, 8)
        Me.chkLong.Name = "chkLong"
        Me.chkLong.Size = New System.Drawing.Size(52, 16)
        Me.chkLong.TabIndex = 2
        Me.chkLong.Text = "Long"
        '
        'cmdClose
        '
        Me.cmdClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdClose.Location = New System.Drawing.Point(152, 30)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Size = New System.Drawing.Size(64, 24)
        Me.cmdClose.TabIndex = 3
        Me.cmdClose.Text = "&Close"
        '
        'frmEditTerm
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(220, 58)
        Me.Controls.Add(Me.cmdClose)
        Me.Controls.Add(Me.chkLong)
        Me.Controls.Add(Me.chkMedium)
        Me.Controls.Add(Me.chkShort)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmEditTerm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Edit Term"
        Me.ResumeLayout(False)

    End Sub

#End Region
End Class
