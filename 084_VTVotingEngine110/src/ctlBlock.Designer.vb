Partial Class ctlBlock
#Region "Windows Form Designer generated code "
    'UserControl overrides dispose to clean up the component list.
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
    Friend WithEvents cmPopupMenu As System.Windows.Forms.ContextMenu
    Friend WithEvents mnuCopy As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPaste As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem1 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuDelete As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEdit As System.Windows.Forms.MenuItem
    Friend WithEvents lblDescription As System.Windows.Forms.Label
    Friend WithEvents chkType As System.Windows.Forms.CheckBox
    Friend WithEvents lblType As System.Windows.Forms.Label
    Friend WithEvents fraBorder As System.Windows.Forms.Panel
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.cmPopupMenu = New System.Windows.Forms.ContextMenu
        Me.mnuEdit = New System.Windows.Forms.MenuItem
        Me.mnuCopy = New System.Windows.Forms.MenuItem
        Me.mnuPaste = New System.Windows.Forms.MenuItem
        Me.MenuItem1 = New System.Windows.Forms.MenuItem
        Me.mnuDelete = New System.Windows.Forms.MenuItem
        Me.lblDescription = New System.Windows.Forms.Label
        Me.lblType = New System.Windows.Forms.Label
        Me.fraBorder = New System.Windows.Forms.Panel
        Me.chkType = New System.Windows.Forms.CheckBox
        Me.fraBorder.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmPopupMenu
        '
        Me.cmPopupMenu.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuEdit, Me.mnuCopy, Me.mnuPaste, Me.MenuItem1, Me.mnuDelete})
        '
        'mnuEdit
        '
        Me.mnuEdit.Index = 0
        Me.mnuEdit.Text = "Edit"
        '
        'mnuCopy
        '
        Me.mnuCopy.Index = 1
        Me.mnuCopy.Text = "Copy"
        '
        'mnuPaste
        '
        Me.mnuPaste.Index = 2
        Me.mnuPaste.Text = "Paste"
        '
        'MenuItem1
        '
        Me.MenuItem1.Index = 3
        Me.MenuItem1.Text = "-"
        '
        'mnuDelete
        '
        Me.mnuDelete.Index = 4
        Me.mnuDelete.Text = "Delete"
        '
        'lblDescription
        '
        Me.lblDescription.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblDescription.BackColor = System.Drawing.Color.White
        Me.lblDescription.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblDescription.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDescription.Location = New System.Drawing.Point(3, 0)
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.Size = New System.Drawing.Size(112, 75)
        Me.lblDescription.TabIndex = 8
        Me.lblDescription.Text = "Description"
        '
        'lblType
        '
        Me.lblType.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblType.BackColor = System.Drawing.Color.White
        Me.lblType.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.5!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblType.Location = New System.Drawing.Point(0, 0)
        Me.lblType.Name = "lblType"
        Me.lblType.Size = New System.Drawing.Size(120, 16)
        Me.lblType.TabIndex = 6
        Me.lblType.Text = "Type"
        '
        'fraBorder
        '
        Me.fraBorder.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraBorder.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.fraBorder.Controls.Add(Me.lblDescription)
        Me.fraBorder.Location = New System.Drawing.Point(0, 17)
        Me.fraBorder.Name = "fraBorder"
        Me.fraBorder.Size = New System.Drawing.Size(120, 77)
        Me.fraBorder.TabIndex = 0
        '
        'chkType
        '
        Me.chkType.AutoSize = True
        Me.chkType.Location = New System.Drawing.Point(35, 0)
        Me.chkType.Name = "chkType"
        Me.chkType.Size = New System.Drawing.Size(15, 14)
        Me.chkType.TabIndex = 7
        Me.chkType.UseVisualStyleBackColor = True
        Me.chkType.Visible = False
        '
        'ctlBlock
        '
        Me.BackColor = System.Drawing.Color.White
        Me.ContextMenu = Me.cmPopupMenu
        Me.Controls.Add(Me.chkType)
        Me.Controls.Add(Me.fraBorder)
        Me.Controls.Add(Me.lblType)
        Me.Name = "ctlBlock"
        Me.Size = New System.Drawing.Size(120, 94)
        Me.fraBorder.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
#End Region
End Class
