Namespace Controls
Partial Class ComboBoxTree
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents ComboBox As ComboBoxTree_ComboBox
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ComboBox = New CyraLia.Controls.ComboBoxTree_ComboBox()
        Me.SuspendLayout()
        '
        'ComboBox
        '
        Me.ComboBox.Dock = System.Windows.Forms.DockStyle.Top
        Me.ComboBox.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.ComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBox.ItemHeight = 16
        Me.ComboBox.Location = New System.Drawing.Point(0, 0)
        Me.ComboBox.Name = "ComboBox"
        Me.ComboBox.SelectedItem = Nothing
        Me.ComboBox.Size = New System.Drawing.Size(384, 22)
        Me.ComboBox.TabIndex = 0
        '
        'ComboBoxTree
        '
        Me.BackColor = System.Drawing.SystemColors.Window
        Me.Controls.Add(Me.ComboBox)
        Me.Name = "ComboBoxTree"
        Me.Size = New System.Drawing.Size(384, 72)
        Me.ResumeLayout(False)

    End Sub
End Class
End Namespace
