<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSelectSymbolList
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub
	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub
	Private components As System.ComponentModel.IContainer
	Friend WithEvents cmdOK As System.Windows.Forms.Button
	Friend WithEvents cmdCancel As System.Windows.Forms.Button
	Friend WithEvents cboFolders As System.Windows.Forms.ComboBox
	Friend WithEvents lblFolders As System.Windows.Forms.Label
	'Note: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
	Friend WithEvents lvSymbolLists As System.Windows.Forms.ListView
    Friend WithEvents clnListName As System.Windows.Forms.ColumnHeader
    Friend WithEvents clnCount As System.Windows.Forms.ColumnHeader
#End Region 
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.cmdOK = New System.Windows.Forms.Button
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.cboFolders = New System.Windows.Forms.ComboBox
        Me.lblFolders = New System.Windows.Forms.Label
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.lvSymbolLists = New System.Windows.Forms.ListView
        Me.clnListName = New System.Windows.Forms.ColumnHeader
        Me.clnCount = New System.Windows.Forms.ColumnHeader
        Me.SuspendLayout()
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.Location = New System.Drawing.Point(240, 220)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(60, 24)
        Me.cmdOK.TabIndex = 2
        Me.cmdOK.Text = "OK"
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(172, 220)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(60, 24)
        Me.cmdCancel.TabIndex = 1
        Me.cmdCancel.Text = "Cancel"
        '
        'cboFolders
        '
        Me.cboFolders.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboFolders.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboFolders.Location = New System.Drawing.Point(8, 20)
        Me.cboFolders.Name = "cboFolders"
        Me.cboFolders.Size = New System.Drawing.Size(292, 21)
        Me.cboFolders.TabIndex = 3
        '
        'lblFolders
        '
        Me.lblFolders.Location = New System.Drawing.Point(8, 4)
        Me.lblFolders.Name = "lblFolders"
        Me.lblFolders.Size = New System.Drawing.Size(100, 16)
        Me.lblFolders.TabIndex = 4
        Me.lblFolders.Text = "Folder:"
        '
        'lvSymbolLists
        '
        Me.lvSymbolLists.Anchor = (((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right)
        Me.lvSymbolLists.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.clnListName, Me.clnCount})
        Me.lvSymbolLists.FullRowSelect = True
        Me.lvSymbolLists.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.lvSymbolLists.Location = New System.Drawing.Point(8, 44)
        Me.lvSymbolLists.Name = "lvSymbolLists"
        Me.lvSymbolLists.Size = New System.Drawing.Size(292, 168)
        Me.lvSymbolLists.TabIndex = 5
        Me.lvSymbolLists.View = System.Windows.Forms.View.Details
        '
        'clnListName
        '
        Me.clnListName.Text = "List Name"
        Me.clnListName.Width = 215
        '
        'clnCount
        '
        Me.clnCount.Text = "Count"
        '
        'frmSelectSymbolList
        '
        Me.AcceptButton = Me.cmdOK
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(306, 247)
        Me.Controls.Add(Me.lvSymbolLists)
        Me.Controls.Add(Me.lblFolders)
        Me.Controls.Add(Me.cboFolders)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(200, 225)
        Me.Name = "frmSelectSymbolList"
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Add To Starting Population"
        Me.ResumeLayout(False)

    End Sub
End Class
