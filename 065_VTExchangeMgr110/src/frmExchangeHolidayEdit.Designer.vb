Option Strict Off
Option Explicit On
Partial Class frmExchangeHolidayEdit
#Region "Windows Form Designer generated code "
	Public Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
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
	Public ToolTip1 As System.Windows.Forms.ToolTip
	Public WithEvents cmdClose As System.Windows.Forms.Button
	Public WithEvents cmdRemove As System.Windows.Forms.Button
	Public WithEvents cmdAdd As System.Windows.Forms.Button
	Public WithEvents lstHolidays As System.Windows.Forms.ListBox
	Public WithEvents lstExchanges As System.Windows.Forms.ListBox
	Public WithEvents lstCountries As System.Windows.Forms.ListBox
	Public WithEvents lblHolidays As System.Windows.Forms.Label
	Public WithEvents lblExchanges As System.Windows.Forms.Label
	Public WithEvents lblCountries As System.Windows.Forms.Label
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmExchangeHolidayEdit))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.cmdRemove = New System.Windows.Forms.Button()
        Me.cmdAdd = New System.Windows.Forms.Button()
        Me.cmdClose = New System.Windows.Forms.Button()
        Me.lstHolidays = New System.Windows.Forms.ListBox()
        Me.lstExchanges = New System.Windows.Forms.ListBox()
        Me.lstCountries = New System.Windows.Forms.ListBox()
        Me.lblHolidays = New System.Windows.Forms.Label()
        Me.lblExchanges = New System.Windows.Forms.Label()
        Me.lblCountries = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'cmdRemove
        '
        Me.cmdRemove.BackColor = System.Drawing.SystemColors.Control
        Me.cmdRemove.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdRemove.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdRemove.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdRemove.Location = New System.Drawing.Point(384, 216)
        Me.cmdRemove.Name = "cmdRemove"
        Me.cmdRemove.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdRemove.Size = New System.Drawing.Size(81, 25)
        Me.cmdRemove.TabIndex = 6
        Me.cmdRemove.Text = "&Remove"
        Me.ToolTip1.SetToolTip(Me.cmdRemove, "Removed Selected Holiday")
        '
        'cmdAdd
        '
        Me.cmdAdd.BackColor = System.Drawing.SystemColors.Control
        Me.cmdAdd.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdAdd.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdAdd.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdAdd.Location = New System.Drawing.Point(296, 216)
        Me.cmdAdd.Name = "cmdAdd"
        Me.cmdAdd.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdAdd.Size = New System.Drawing.Size(81, 25)
        Me.cmdAdd.TabIndex = 7
        Me.cmdAdd.Text = "&Add New"
        Me.ToolTip1.SetToolTip(Me.cmdAdd, "Add New Holiday")
        '
        'cmdClose
        '
        Me.cmdClose.BackColor = System.Drawing.SystemColors.Control
        Me.cmdClose.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdClose.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdClose.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdClose.Location = New System.Drawing.Point(472, 216)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdClose.Size = New System.Drawing.Size(81, 25)
        Me.cmdClose.TabIndex = 8
        Me.cmdClose.Text = "Close"
        '
        'lstHolidays
        '
        Me.lstHolidays.BackColor = System.Drawing.SystemColors.Window
        Me.lstHolidays.Cursor = System.Windows.Forms.Cursors.Default
        Me.lstHolidays.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lstHolidays.ForeColor = System.Drawing.SystemColors.WindowText
        Me.lstHolidays.ItemHeight = 14
        Me.lstHolidays.Location = New System.Drawing.Point(280, 24)
        Me.lstHolidays.Name = "lstHolidays"
        Me.lstHolidays.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lstHolidays.Size = New System.Drawing.Size(273, 186)
        Me.lstHolidays.TabIndex = 5
        '
        'lstExchanges
        '
        Me.lstExchanges.BackColor = System.Drawing.SystemColors.Window
        Me.lstExchanges.Cursor = System.Windows.Forms.Cursors.Default
        Me.lstExchanges.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lstExchanges.ForeColor = System.Drawing.SystemColors.WindowText
        Me.lstExchanges.ItemHeight = 14
        Me.lstExchanges.Location = New System.Drawing.Point(128, 24)
        Me.lstExchanges.Name = "lstExchanges"
        Me.lstExchanges.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lstExchanges.Size = New System.Drawing.Size(145, 186)
        Me.lstExchanges.TabIndex = 3
        '
        'lstCountries
        '
        Me.lstCountries.BackColor = System.Drawing.SystemColors.Window
        Me.lstCountries.Cursor = System.Windows.Forms.Cursors.Default
        Me.lstCountries.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lstCountries.ForeColor = System.Drawing.SystemColors.WindowText
        Me.lstCountries.ItemHeight = 14
        Me.lstCountries.Location = New System.Drawing.Point(7, 24)
        Me.lstCountries.Name = "lstCountries"
        Me.lstCountries.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lstCountries.Size = New System.Drawing.Size(113, 186)
        Me.lstCountries.TabIndex = 1
        '
        'lblHolidays
        '
        Me.lblHolidays.BackColor = System.Drawing.SystemColors.Control
        Me.lblHolidays.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblHolidays.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblHolidays.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblHolidays.Location = New System.Drawing.Point(280, 8)
        Me.lblHolidays.Name = "lblHolidays"
        Me.lblHolidays.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblHolidays.Size = New System.Drawing.Size(145, 17)
        Me.lblHolidays.TabIndex = 4
        Me.lblHolidays.Text = "Holidays (Exchange timezone)"
        '
        'lblExchanges
        '
        Me.lblExchanges.BackColor = System.Drawing.SystemColors.Control
        Me.lblExchanges.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblExchanges.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblExchanges.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblExchanges.Location = New System.Drawing.Point(128, 8)
        Me.lblExchanges.Name = "lblExchanges"
        Me.lblExchanges.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblExchanges.Size = New System.Drawing.Size(145, 17)
        Me.lblExchanges.TabIndex = 2
        Me.lblExchanges.Text = "Exchanges"
        '
        'lblCountries
        '
        Me.lblCountries.BackColor = System.Drawing.SystemColors.Control
        Me.lblCountries.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblCountries.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCountries.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblCountries.Location = New System.Drawing.Point(8, 8)
        Me.lblCountries.Name = "lblCountries"
        Me.lblCountries.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblCountries.Size = New System.Drawing.Size(145, 17)
        Me.lblCountries.TabIndex = 0
        Me.lblCountries.Text = "Countries"
        '
        'frmExchangeHolidayEdit
        '
        Me.AcceptButton = Me.cmdClose
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.CancelButton = Me.cmdClose
        Me.ClientSize = New System.Drawing.Size(561, 250)
        Me.Controls.Add(Me.cmdClose)
        Me.Controls.Add(Me.cmdRemove)
        Me.Controls.Add(Me.cmdAdd)
        Me.Controls.Add(Me.lstHolidays)
        Me.Controls.Add(Me.lstExchanges)
        Me.Controls.Add(Me.lstCountries)
        Me.Controls.Add(Me.lblHolidays)
        Me.Controls.Add(Me.lblExchanges)
        Me.Controls.Add(Me.lblCountries)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(3, 22)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmExchangeHolidayEdit"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Edit Exchange Holidays"
        Me.ResumeLayout(False)

    End Sub
#End Region 
End Class
