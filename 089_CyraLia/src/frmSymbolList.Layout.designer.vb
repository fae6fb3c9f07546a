<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSymbolList
    Inherits System.Windows.Forms.Form
#Region "Windows Form Designer generated code "
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmSymbolList))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(components)
        Me.fraSymbolList = New System.Windows.Forms.GroupBox
        Me.cmdAddSymbol = New System.Windows.Forms.Button
        Me.cmdAddGroup = New System.Windows.Forms.Button
        Me.cmdSetDataSource = New System.Windows.Forms.Button
        Me.txtAddSymbol = New System.Windows.Forms.TextBox
        Me.txtAddGroup = New System.Windows.Forms.TextBox
        Me.txtFindProfileSymbol = New System.Windows.Forms.TextBox
        Me.otlProfile = New AxMSOutl.AxOutline
        Me.lblAddSymbol = New System.Windows.Forms.Label
        Me.lblAddGroup = New System.Windows.Forms.Label
        Me.lblFind1 = New System.Windows.Forms.Label
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.cmdSave = New System.Windows.Forms.Button
        Me.fraSymbolDB = New System.Windows.Forms.GroupBox
        Me.cmdEditListSymbol = New System.Windows.Forms.Button
        Me.cmdRemoveListSym = New System.Windows.Forms.Button
        Me.cmdAddListSymbol = New System.Windows.Forms.Button
        Me.fraListSelection = New System.Windows.Forms.GroupBox
        Me.cmdEditPaths = New System.Windows.Forms.Button
        Me.cmbDataSource = New System.Windows.Forms.ComboBox
        Me.cmbCountry = New System.Windows.Forms.ComboBox
        Me.cmbList = New System.Windows.Forms.ComboBox
        Me.lblDataSource = New System.Windows.Forms.Label
        Me.lblList = New System.Windows.Forms.Label
        Me.txtFindSourceSymbol = New System.Windows.Forms.TextBox
        Me.otlSource = New AxMSOutl.AxOutline
        Me.lblFind2 = New System.Windows.Forms.Label
        Me.cmdRemoveAll = New System.Windows.Forms.Button
        Me.cmdAddAll = New System.Windows.Forms.Button
        Me.cmdAdd = New System.Windows.Forms.Button
        Me.cmdRemove = New System.Windows.Forms.Button
        Me.lblRemoveAll = New System.Windows.Forms.Label
        Me.lblAddAll = New System.Windows.Forms.Label
        Me.lblAdd = New System.Windows.Forms.Label
        Me.lblRemove = New System.Windows.Forms.Label
        Me.lblNumSymbols = New System.Windows.Forms.Label
        Me.picRecycleBin = New System.Windows.Forms.PictureBox
        Me.fraSymbolList.SuspendLayout()
        CType(Me.otlProfile, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.fraSymbolDB.SuspendLayout()
        Me.fraListSelection.SuspendLayout()
        CType(Me.otlSource, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picRecycleBin, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'fraSymbolList
        '
        Me.fraSymbolList.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.fraSymbolList.BackColor = System.Drawing.SystemColors.Control
        Me.fraSymbolList.Controls.Add(Me.cmdAddSymbol)
        Me.fraSymbolList.Controls.Add(Me.cmdAddGroup)
        Me.fraSymbolList.Controls.Add(Me.cmdSetDataSource)
        Me.fraSymbolList.Controls.Add(Me.txtAddSymbol)
        Me.fraSymbolList.Controls.Add(Me.txtAddGroup)
        Me.fraSymbolList.Controls.Add(Me.txtFindProfileSymbol)
        Me.fraSymbolList.Controls.Add(Me.otlProfile)
        Me.fraSymbolList.Controls.Add(Me.lblAddSymbol)
        Me.fraSymbolList.Controls.Add(Me.lblAddGroup)
        Me.fraSymbolList.Controls.Add(Me.lblFind1)
        Me.fraSymbolList.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fraSymbolList.ForeColor = System.Drawing.SystemColors.ControlText
        Me.fraSymbolList.Location = New System.Drawing.Point(8, 0)
        Me.fraSymbolList.Name = "fraSymbolList"
        Me.fraSymbolList.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fraSymbolList.Size = New System.Drawing.Size(296, 577)
        Me.fraSymbolList.TabIndex = 0
        Me.fraSymbolList.TabStop = False
        Me.fraSymbolList.Text = "Focus List"
        '
        'cmdAddSymbol
        '
        Me.cmdAddSymbol.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdAddSymbol.BackColor = System.Drawing.SystemColors.Control
        Me.cmdAddSymbol.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdAddSymbol.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdAddSymbol.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdAddSymbol.Location = New System.Drawing.Point(250, 52)
        Me.cmdAddSymbol.Name = "cmdAddSymbol"
        Me.cmdAddSymbol.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdAddSymbol.Size = New System.Drawing.Size(38, 21)
        Me.cmdAddSymbol.TabIndex = 3
        Me.cmdAddSymbol.Text = "Add Symbol"
        Me.cmdAddSymbol.UseVisualStyleBackColor = False
        '
        'cmdAddGroup
        '
        Me.cmdAddGroup.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdAddGroup.BackColor = System.Drawing.SystemColors.Control
        Me.cmdAddGroup.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdAddGroup.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdAddGroup.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdAddGroup.Location = New System.Drawing.Point(250, 28)
        Me.cmdAddGroup.Name = "cmdAddGroup"
        Me.cmdAddGroup.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdAddGroup.Size = New System.Drawing.Size(38, 21)
        Me.cmdAddGroup.TabIndex = 1
        Me.cmdAddGroup.Text = "Add"
        Me.cmdAddGroup.UseVisualStyleBackColor = False
        '
        'cmdSetDataSource
        '
        Me.cmdSetDataSource.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdSetDataSource.BackColor = System.Drawing.SystemColors.Control
        Me.cmdSetDataSource.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdSetDataSource.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdSetDataSource.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdSetDataSource.Location = New System.Drawing.Point(8, 548)
        Me.cmdSetDataSource.Name = "cmdSetDataSource"
        Me.cmdSetDataSource.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdSetDataSource.Size = New System.Drawing.Size(121, 25)
        Me.cmdSetDataSource.TabIndex = 5
        Me.cmdSetDataSource.Text = "Set DataSource"
        Me.cmdSetDataSource.UseVisualStyleBackColor = False
        '
        'txtAddSymbol
        '
        Me.txtAddSymbol.AcceptsReturn = True
        Me.txtAddSymbol.BackColor = System.Drawing.SystemColors.Window
        Me.txtAddSymbol.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtAddSymbol.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtAddSymbol.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtAddSymbol.Location = New System.Drawing.Point(64, 53)
        Me.txtAddSymbol.MaxLength = 0
        Me.txtAddSymbol.Name = "txtAddSymbol"
        Me.txtAddSymbol.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtAddSymbol.Size = New System.Drawing.Size(180, 20)
        Me.txtAddSymbol.TabIndex = 2
        '
        'txtAddGroup
        '
        Me.txtAddGroup.AcceptsReturn = True
        Me.txtAddGroup.BackColor = System.Drawing.SystemColors.Window
        Me.txtAddGroup.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtAddGroup.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtAddGroup.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtAddGroup.Location = New System.Drawing.Point(64, 29)
        Me.txtAddGroup.MaxLength = 0
        Me.txtAddGroup.Name = "txtAddGroup"
        Me.txtAddGroup.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtAddGroup.Size = New System.Drawing.Size(180, 20)
        Me.txtAddGroup.TabIndex = 0
        '
        'txtFindProfileSymbol
        '
        Me.txtFindProfileSymbol.AcceptsReturn = True
        Me.txtFindProfileSymbol.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtFindProfileSymbol.BackColor = System.Drawing.SystemColors.Window
        Me.txtFindProfileSymbol.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtFindProfileSymbol.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtFindProfileSymbol.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtFindProfileSymbol.Location = New System.Drawing.Point(208, 552)
        Me.txtFindProfileSymbol.MaxLength = 0
        Me.txtFindProfileSymbol.Name = "txtFindProfileSymbol"
        Me.txtFindProfileSymbol.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtFindProfileSymbol.Size = New System.Drawing.Size(81, 20)
        Me.txtFindProfileSymbol.TabIndex = 6
        '
        'otlProfile
        '
        Me.otlProfile.AllowDrop = True
        Me.otlProfile.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.otlProfile.Location = New System.Drawing.Point(8, 92)
        Me.otlProfile.Name = "otlProfile"
        Me.otlProfile.OcxState = CType(resources.GetObject("otlProfile.OcxState"), System.Windows.Forms.AxHost.State)
        Me.otlProfile.Size = New System.Drawing.Size(280, 452)
        Me.otlProfile.TabIndex = 4
        '
        'lblAddSymbol
        '
        Me.lblAddSymbol.BackColor = System.Drawing.SystemColors.Control
        Me.lblAddSymbol.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblAddSymbol.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAddSymbol.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblAddSymbol.Location = New System.Drawing.Point(8, 56)
        Me.lblAddSymbol.Name = "lblAddSymbol"
        Me.lblAddSymbol.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblAddSymbol.Size = New System.Drawing.Size(50, 17)
        Me.lblAddSymbol.TabIndex = 8
        Me.lblAddSymbol.Text = "Symbol:"
        '
        'lblAddGroup
        '
        Me.lblAddGroup.BackColor = System.Drawing.SystemColors.Control
        Me.lblAddGroup.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblAddGroup.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAddGroup.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblAddGroup.Location = New System.Drawing.Point(8, 32)
        Me.lblAddGroup.Name = "lblAddGroup"
        Me.lblAddGroup.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblAddGroup.Size = New System.Drawing.Size(50, 17)
        Me.lblAddGroup.TabIndex = 7
        Me.lblAddGroup.Text = "Group:"
        '
        'lblFind1
        '
        Me.lblFind1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblFind1.BackColor = System.Drawing.SystemColors.Control
        Me.lblFind1.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblFind1.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFind1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblFind1.Location = New System.Drawing.Point(172, 552)
        Me.lblFind1.Name = "lblFind1"
        Me.lblFind1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblFind1.Size = New System.Drawing.Size(32, 17)
        Me.lblFind1.TabIndex = 9
        Me.lblFind1.Text = "Find:"
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
        Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCancel.Location = New System.Drawing.Point(520, 584)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCancel.Size = New System.Drawing.Size(81, 25)
        Me.cmdCancel.TabIndex = 6
        Me.cmdCancel.Text = "&Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = False
        '
        'cmdSave
        '
        Me.cmdSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdSave.BackColor = System.Drawing.SystemColors.Control
        Me.cmdSave.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdSave.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmdSave.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdSave.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdSave.Location = New System.Drawing.Point(608, 584)
        Me.cmdSave.Name = "cmdSave"
        Me.cmdSave.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdSave.Size = New System.Drawing.Size(81, 25)
        Me.cmdSave.TabIndex = 7
        Me.cmdSave.Text = "&Save"
        Me.cmdSave.UseVisualStyleBackColor = False
        '
        'fraSymbolDB
        '
        Me.fraSymbolDB.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraSymbolDB.Controls.Add(Me.cmdEditListSymbol)
        Me.fraSymbolDB.Controls.Add(Me.cmdRemoveListSym)
        Me.fraSymbolDB.Controls.Add(Me.cmdAddListSymbol)
        Me.fraSymbolDB.Controls.Add(Me.fraListSelection)
        Me.fraSymbolDB.Controls.Add(Me.txtFindSourceSymbol)
        Me.fraSymbolDB.Controls.Add(Me.otlSource)
        Me.fraSymbolDB.Controls.Add(Me.lblFind2)
        Me.fraSymbolDB.Location = New System.Drawing.Point(376, 0)
        Me.fraSymbolDB.Name = "fraSymbolDB"
        Me.fraSymbolDB.Size = New System.Drawing.Size(320, 577)
        Me.fraSymbolDB.TabIndex = 1
        Me.fraSymbolDB.TabStop = False
        Me.fraSymbolDB.Text = "Symbol's Database"
        '
        'cmdEditListSymbol
        '
        Me.cmdEditListSymbol.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdEditListSymbol.Location = New System.Drawing.Point(132, 548)
        Me.cmdEditListSymbol.Name = "cmdEditListSymbol"
        Me.cmdEditListSymbol.Size = New System.Drawing.Size(56, 24)
        Me.cmdEditListSymbol.TabIndex = 4
        Me.cmdEditListSymbol.Text = "Edit"
        '
        'cmdRemoveListSym
        '
        Me.cmdRemoveListSym.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdRemoveListSym.Location = New System.Drawing.Point(72, 548)
        Me.cmdRemoveListSym.Name = "cmdRemoveListSym"
        Me.cmdRemoveListSym.Size = New System.Drawing.Size(56, 24)
        Me.cmdRemoveListSym.TabIndex = 3
        Me.cmdRemoveListSym.Text = "Remove"
        '
        'cmdAddListSymbol
        '
        Me.cmdAddListSymbol.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdAddListSymbol.Location = New System.Drawing.Point(12, 548)
        Me.cmdAddListSymbol.Name = "cmdAddListSymbol"
        Me.cmdAddListSymbol.Size = New System.Drawing.Size(56, 24)
        Me.cmdAddListSymbol.TabIndex = 2
        Me.cmdAddListSymbol.Text = "Add"
        '
        'fraListSelection
        '
        Me.fraListSelection.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraListSelection.BackColor = System.Drawing.SystemColors.Control
        Me.fraListSelection.Controls.Add(Me.cmdEditPaths)
        Me.fraListSelection.Controls.Add(Me.cmbDataSource)
        Me.fraListSelection.Controls.Add(Me.cmbCountry)
        Me.fraListSelection.Controls.Add(Me.cmbList)
        Me.fraListSelection.Controls.Add(Me.lblDataSource)
        Me.fraListSelection.Controls.Add(Me.lblList)
        Me.fraListSelection.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fraListSelection.ForeColor = System.Drawing.SystemColors.ControlText
        Me.fraListSelection.Location = New System.Drawing.Point(8, 16)
        Me.fraListSelection.Name = "fraListSelection"
        Me.fraListSelection.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fraListSelection.Size = New System.Drawing.Size(304, 68)
        Me.fraListSelection.TabIndex = 0
        Me.fraListSelection.TabStop = False
        Me.fraListSelection.Text = "List Selection"
        '
        'cmdEditPaths
        '
        Me.cmdEditPaths.BackColor = System.Drawing.SystemColors.Control
        Me.cmdEditPaths.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdEditPaths.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdEditPaths.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdEditPaths.Location = New System.Drawing.Point(64, 40)
        Me.cmdEditPaths.Name = "cmdEditPaths"
        Me.cmdEditPaths.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdEditPaths.Size = New System.Drawing.Size(21, 21)
        Me.cmdEditPaths.TabIndex = 3
        Me.cmdEditPaths.Text = "..."
        Me.cmdEditPaths.UseVisualStyleBackColor = False
        '
        'cmbDataSource
        '
        Me.cmbDataSource.BackColor = System.Drawing.SystemColors.Window
        Me.cmbDataSource.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmbDataSource.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbDataSource.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmbDataSource.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cmbDataSource.Items.AddRange(New Object() {"Australia", "US"})
        Me.cmbDataSource.Location = New System.Drawing.Point(86, 16)
        Me.cmbDataSource.Name = "cmbDataSource"
        Me.cmbDataSource.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmbDataSource.Size = New System.Drawing.Size(154, 22)
        Me.cmbDataSource.Sorted = True
        Me.cmbDataSource.TabIndex = 0
        '
        'cmbCountry
        '
        Me.cmbCountry.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbCountry.BackColor = System.Drawing.SystemColors.Window
        Me.cmbCountry.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmbCountry.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbCountry.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmbCountry.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cmbCountry.Items.AddRange(New Object() {"Australia", "US"})
        Me.cmbCountry.Location = New System.Drawing.Point(246, 16)
        Me.cmbCountry.Name = "cmbCountry"
        Me.cmbCountry.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmbCountry.Size = New System.Drawing.Size(50, 22)
        Me.cmbCountry.Sorted = True
        Me.cmbCountry.TabIndex = 1
        '
        'cmbList
        '
        Me.cmbList.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbList.BackColor = System.Drawing.SystemColors.Window
        Me.cmbList.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmbList.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbList.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmbList.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cmbList.Items.AddRange(New Object() {"All Indexes", "All Major Indexes", "All Stocks", "Dow30", "Nasdaq100", "Dalriza500", "SP100", "SP500"})
        Me.cmbList.Location = New System.Drawing.Point(86, 40)
        Me.cmbList.Name = "cmbList"
        Me.cmbList.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmbList.Size = New System.Drawing.Size(210, 22)
        Me.cmbList.TabIndex = 2
        '
        'lblDataSource
        '
        Me.lblDataSource.BackColor = System.Drawing.SystemColors.Control
        Me.lblDataSource.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblDataSource.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDataSource.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblDataSource.Location = New System.Drawing.Point(8, 20)
        Me.lblDataSource.Name = "lblDataSource"
        Me.lblDataSource.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblDataSource.Size = New System.Drawing.Size(72, 17)
        Me.lblDataSource.TabIndex = 4
        Me.lblDataSource.Text = "Data Source:"
        '
        'lblList
        '
        Me.lblList.BackColor = System.Drawing.SystemColors.Control
        Me.lblList.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblList.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblList.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblList.Location = New System.Drawing.Point(8, 44)
        Me.lblList.Name = "lblList"
        Me.lblList.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblList.Size = New System.Drawing.Size(52, 17)
        Me.lblList.TabIndex = 5
        Me.lblList.Text = "List:"
        '
        'txtFindSourceSymbol
        '
        Me.txtFindSourceSymbol.AcceptsReturn = True
        Me.txtFindSourceSymbol.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtFindSourceSymbol.BackColor = System.Drawing.SystemColors.Window
        Me.txtFindSourceSymbol.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtFindSourceSymbol.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtFindSourceSymbol.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtFindSourceSymbol.Location = New System.Drawing.Point(232, 552)
        Me.txtFindSourceSymbol.MaxLength = 0
        Me.txtFindSourceSymbol.Name = "txtFindSourceSymbol"
        Me.txtFindSourceSymbol.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtFindSourceSymbol.Size = New System.Drawing.Size(81, 20)
        Me.txtFindSourceSymbol.TabIndex = 5
        '
        'otlSource
        '
        Me.otlSource.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.otlSource.Location = New System.Drawing.Point(8, 92)
        Me.otlSource.Name = "otlSource"
        Me.otlSource.OcxState = CType(resources.GetObject("otlSource.OcxState"), System.Windows.Forms.AxHost.State)
        Me.otlSource.Size = New System.Drawing.Size(304, 452)
        Me.otlSource.TabIndex = 1
        '
        'lblFind2
        '
        Me.lblFind2.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblFind2.BackColor = System.Drawing.SystemColors.Control
        Me.lblFind2.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblFind2.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFind2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblFind2.Location = New System.Drawing.Point(196, 552)
        Me.lblFind2.Name = "lblFind2"
        Me.lblFind2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblFind2.Size = New System.Drawing.Size(36, 17)
        Me.lblFind2.TabIndex = 6
        Me.lblFind2.Text = "Find:"
        '
        'cmdRemoveAll
        '
        Me.cmdRemoveAll.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdRemoveAll.BackColor = System.Drawing.SystemColors.Control
        Me.cmdRemoveAll.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdRemoveAll.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdRemoveAll.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdRemoveAll.Image = CType(resources.GetObject("cmdRemoveAll.Image"), System.Drawing.Image)
        Me.cmdRemoveAll.Location = New System.Drawing.Point(316, 352)
        Me.cmdRemoveAll.Name = "cmdRemoveAll"
        Me.cmdRemoveAll.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdRemoveAll.Size = New System.Drawing.Size(49, 25)
        Me.cmdRemoveAll.TabIndex = 5
        Me.cmdRemoveAll.Tag = "Remove Symbols (Alt-R)"
        Me.cmdRemoveAll.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.cmdRemoveAll.UseVisualStyleBackColor = False
        '
        'cmdAddAll
        '
        Me.cmdAddAll.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdAddAll.BackColor = System.Drawing.SystemColors.Control
        Me.cmdAddAll.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdAddAll.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdAddAll.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdAddAll.Image = CType(resources.GetObject("cmdAddAll.Image"), System.Drawing.Image)
        Me.cmdAddAll.Location = New System.Drawing.Point(316, 304)
        Me.cmdAddAll.Name = "cmdAddAll"
        Me.cmdAddAll.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdAddAll.Size = New System.Drawing.Size(49, 25)
        Me.cmdAddAll.TabIndex = 4
        Me.cmdAddAll.Tag = "Add Symbols (Alt-A)"
        Me.cmdAddAll.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.cmdAddAll.UseVisualStyleBackColor = False
        '
        'cmdAdd
        '
        Me.cmdAdd.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdAdd.BackColor = System.Drawing.SystemColors.Control
        Me.cmdAdd.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdAdd.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdAdd.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdAdd.Image = CType(resources.GetObject("cmdAdd.Image"), System.Drawing.Image)
        Me.cmdAdd.Location = New System.Drawing.Point(316, 184)
        Me.cmdAdd.Name = "cmdAdd"
        Me.cmdAdd.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdAdd.Size = New System.Drawing.Size(49, 25)
        Me.cmdAdd.TabIndex = 2
        Me.cmdAdd.Tag = "Add Symbols (Alt-A)"
        Me.cmdAdd.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.cmdAdd.UseVisualStyleBackColor = False
        '
        'cmdRemove
        '
        Me.cmdRemove.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdRemove.BackColor = System.Drawing.SystemColors.Control
        Me.cmdRemove.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdRemove.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdRemove.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdRemove.Image = CType(resources.GetObject("cmdRemove.Image"), System.Drawing.Image)
        Me.cmdRemove.Location = New System.Drawing.Point(316, 232)
        Me.cmdRemove.Name = "cmdRemove"
        Me.cmdRemove.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdRemove.Size = New System.Drawing.Size(49, 25)
        Me.cmdRemove.TabIndex = 3
        Me.cmdRemove.Tag = "Remove Symbols (Alt-R)"
        Me.cmdRemove.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.cmdRemove.UseVisualStyleBackColor = False
        '
        'lblRemoveAll
        '
        Me.lblRemoveAll.BackColor = System.Drawing.SystemColors.Control
        Me.lblRemoveAll.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblRemoveAll.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblRemoveAll.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblRemoveAll.Location = New System.Drawing.Point(316, 376)
        Me.lblRemoveAll.Name = "lblRemoveAll"
        Me.lblRemoveAll.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblRemoveAll.Size = New System.Drawing.Size(47, 31)
        Me.lblRemoveAll.TabIndex = 11
        Me.lblRemoveAll.Text = "Remove All"
        Me.lblRemoveAll.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lblAddAll
        '
        Me.lblAddAll.BackColor = System.Drawing.SystemColors.Control
        Me.lblAddAll.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblAddAll.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAddAll.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblAddAll.Location = New System.Drawing.Point(316, 328)
        Me.lblAddAll.Name = "lblAddAll"
        Me.lblAddAll.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblAddAll.Size = New System.Drawing.Size(47, 23)
        Me.lblAddAll.TabIndex = 10
        Me.lblAddAll.Text = "Add All"
        Me.lblAddAll.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lblAdd
        '
        Me.lblAdd.BackColor = System.Drawing.SystemColors.Control
        Me.lblAdd.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblAdd.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAdd.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblAdd.Location = New System.Drawing.Point(316, 208)
        Me.lblAdd.Name = "lblAdd"
        Me.lblAdd.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblAdd.Size = New System.Drawing.Size(47, 15)
        Me.lblAdd.TabIndex = 8
        Me.lblAdd.Text = "Add"
        Me.lblAdd.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lblRemove
        '
        Me.lblRemove.BackColor = System.Drawing.SystemColors.Control
        Me.lblRemove.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblRemove.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblRemove.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblRemove.Location = New System.Drawing.Point(316, 256)
        Me.lblRemove.Name = "lblRemove"
        Me.lblRemove.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblRemove.Size = New System.Drawing.Size(47, 29)
        Me.lblRemove.TabIndex = 9
        Me.lblRemove.Text = "Remove"
        Me.lblRemove.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lblNumSymbols
        '
        Me.lblNumSymbols.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblNumSymbols.BackColor = System.Drawing.SystemColors.Control
        Me.lblNumSymbols.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblNumSymbols.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblNumSymbols.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblNumSymbols.Location = New System.Drawing.Point(16, 584)
        Me.lblNumSymbols.Name = "lblNumSymbols"
        Me.lblNumSymbols.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblNumSymbols.Size = New System.Drawing.Size(152, 17)
        Me.lblNumSymbols.TabIndex = 12
        Me.lblNumSymbols.Text = "Number of Symbols: "
        '
        'picRecycleBin
        '
        Me.picRecycleBin.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.picRecycleBin.BackColor = System.Drawing.SystemColors.Control
        Me.picRecycleBin.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.picRecycleBin.Cursor = System.Windows.Forms.Cursors.Default
        Me.picRecycleBin.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.picRecycleBin.ForeColor = System.Drawing.SystemColors.ControlText
        Me.picRecycleBin.Image = CType(resources.GetObject("picRecycleBin.Image"), System.Drawing.Image)
        Me.picRecycleBin.Location = New System.Drawing.Point(320, 536)
        Me.picRecycleBin.Name = "picRecycleBin"
        Me.picRecycleBin.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.picRecycleBin.Size = New System.Drawing.Size(41, 41)
        Me.picRecycleBin.TabIndex = 36
        Me.picRecycleBin.TabStop = False
        '
        'frmSymbolList
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(702, 615)
        Me.Controls.Add(Me.picRecycleBin)
        Me.Controls.Add(Me.lblNumSymbols)
        Me.Controls.Add(Me.cmdRemoveAll)
        Me.Controls.Add(Me.cmdAddAll)
        Me.Controls.Add(Me.cmdAdd)
        Me.Controls.Add(Me.cmdRemove)
        Me.Controls.Add(Me.lblRemoveAll)
        Me.Controls.Add(Me.lblAddAll)
        Me.Controls.Add(Me.lblAdd)
        Me.Controls.Add(Me.lblRemove)
        Me.Controls.Add(Me.fraSymbolDB)
        Me.Controls.Add(Me.fraSymbolList)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdSave)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(3, 22)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmSymbolList"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.fraSymbolList.ResumeLayout(False)
        Me.fraSymbolList.PerformLayout()
        CType(Me.otlProfile, System.ComponentModel.ISupportInitialize).EndInit()
        Me.fraSymbolDB.ResumeLayout(False)
        Me.fraSymbolDB.PerformLayout()
        Me.fraListSelection.ResumeLayout(False)
        CType(Me.otlSource, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picRecycleBin, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
#End Region
End Class
