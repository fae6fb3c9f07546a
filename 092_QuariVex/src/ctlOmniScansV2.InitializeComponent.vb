Option Strict Off
Option Explicit On


Imports System
Imports System.Data
Imports System.ComponentModel
Imports ZenveLor.SharedEnums
Imports ZenveLor.VTException
Imports VelnoMex.VTPath
Imports VelnoMex.General
Imports VelnoMex.DAO
Imports VelnoMex.VTWin32
Imports VelnoMex.VTRegistry
Imports VelnoMex.FileListDialog

Imports VTNDSServices110.UserAccount
Imports VTNDSServices110.UserAccount.SharedEnums


Partial Public Class ctlOmniScansV2
    Inherits ZenveLor.ctlVB6UserControlBase


#Region "User Control Initialization"


    <System.Diagnostics.DebuggerStepThrough()> _
        Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ctlOmniScansV2))
        Me.pnlListDefinition = New System.Windows.Forms.Panel
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.splitCriteriaSort = New System.Windows.Forms.SplitContainer
        Me.grpCriteriaRules = New System.Windows.Forms.GroupBox
        Me.ctlLibrary = New VelnoMex.ctlDropDownButton
        Me.mnuLibrary = New System.Windows.Forms.ContextMenu
        Me.cmdAddTechRule = New System.Windows.Forms.Button
        Me.cmdAddFundRule = New System.Windows.Forms.Button
        Me.lblNewRule = New System.Windows.Forms.Label
        Me.cmdDeleteRule = New System.Windows.Forms.Button
        Me.cmdMoveCriteriaUp = New System.Windows.Forms.Button
        Me.cmdMoveCriteriaDown = New System.Windows.Forms.Button
        Me.lvCriteriaRules = New System.Windows.Forms.ListView
        Me.colRuleText = New System.Windows.Forms.ColumnHeader
        Me.colSymbol = New System.Windows.Forms.ColumnHeader
        Me.colTimeframe = New System.Windows.Forms.ColumnHeader
        Me.colCount = New System.Windows.Forms.ColumnHeader
        Me.mnuCriteriaRules = New System.Windows.Forms.ContextMenu
        Me.mnuAddCriteriaRule = New System.Windows.Forms.MenuItem
        Me.mnuAddFundamentalRangeRule = New System.Windows.Forms.MenuItem
        Me.mnuAddTechFormulaRule = New System.Windows.Forms.MenuItem
        Me.mnuEditCriteriaRule = New System.Windows.Forms.MenuItem
        Me.mnuDeleteCriteriaRule = New System.Windows.Forms.MenuItem
        Me.MenuItem5 = New System.Windows.Forms.MenuItem
        Me.mnuMoveCriteriaRuleUp = New System.Windows.Forms.MenuItem
        Me.mnuMoveCriteriaRuleDown = New System.Windows.Forms.MenuItem
        Me.cmdEditRule = New System.Windows.Forms.Button
        Me.fraUpdateInterval = New System.Windows.Forms.GroupBox
        Me.btnApplyUpdateFrequency = New System.Windows.Forms.Button
        Me.Label3 = New System.Windows.Forms.Label
        Me.upDownUpdateIntervalMinutes = New System.Windows.Forms.NumericUpDown
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.upDownUpdateIntervalSeconds = New System.Windows.Forms.NumericUpDown
        Me.grpSortValue = New System.Windows.Forms.GroupBox
        Me.lblEditorSize = New System.Windows.Forms.Label
        Me.cmdSortOrder = New System.Windows.Forms.Button
        Me.cmdSortFundamental = New System.Windows.Forms.Button
        Me.cmdApplySort = New System.Windows.Forms.Button
        Me.cmdSortTechnical = New System.Windows.Forms.Button
        Me.Label4 = New System.Windows.Forms.Label
        Me.Splitter1 = New System.Windows.Forms.Splitter
        Me.Panel2 = New System.Windows.Forms.Panel
        Me.grpStartLists = New System.Windows.Forms.GroupBox
        Me.lvStartLists = New System.Windows.Forms.ListView
        Me.colListName = New System.Windows.Forms.ColumnHeader
        Me.colStartCount = New System.Windows.Forms.ColumnHeader
        Me.mnuStartLists = New System.Windows.Forms.ContextMenu
        Me.mnuAddStartList = New System.Windows.Forms.MenuItem
        Me.mnuDeleteStartList = New System.Windows.Forms.MenuItem
        Me.cmdAddStartList = New System.Windows.Forms.Button
        Me.cmdDeleteStartList = New System.Windows.Forms.Button
        Me.mnuSortFundamentals = New System.Windows.Forms.ContextMenu
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.splListSplitter = New System.Windows.Forms.Splitter
        Me.pnlTreeViewControls = New System.Windows.Forms.Panel
        Me.lblSymbolListsHeader = New System.Windows.Forms.Label
        Me.cmdScanAll = New System.Windows.Forms.Button
        Me.cmdScanSelected = New System.Windows.Forms.Button
        Me.cmdCloneList = New System.Windows.Forms.Button
        Me.lblCountHeader = New System.Windows.Forms.Label
        Me.cmdDeleteList = New System.Windows.Forms.Button
        Me.cmdNewList = New System.Windows.Forms.Button
        Me.ctlNSTreeview = New ctlNSTreeview
        Me.mnuFolderMenu = New System.Windows.Forms.ContextMenu
        Me.mnuFolder_AddGroupList = New System.Windows.Forms.MenuItem
        Me.mnuFolder_AddStaticList = New System.Windows.Forms.MenuItem
        Me.mnuFolder_AddScanList = New System.Windows.Forms.MenuItem
        Me.MenuItem8 = New System.Windows.Forms.MenuItem
        Me.mnuFolder_NewFolder = New System.Windows.Forms.MenuItem
        Me.mnuFolder_DeleteFolder = New System.Windows.Forms.MenuItem
        Me.mnuFolder_RenameFolder = New System.Windows.Forms.MenuItem
        Me.MenuItem2 = New System.Windows.Forms.MenuItem
        Me.mnuFolder_ListMaintenance = New System.Windows.Forms.MenuItem
        Me.mnuFolder_BackupLists = New System.Windows.Forms.MenuItem
        Me.mnuFolder_RestoreLists = New System.Windows.Forms.MenuItem
        Me.mnuFolder_RestoreListsManual = New System.Windows.Forms.MenuItem
        Me.mnuFolder_RestoreListsAuto = New System.Windows.Forms.MenuItem
        Me.mnuListMenu = New System.Windows.Forms.ContextMenu
        Me.mnuList_AddStaticList = New System.Windows.Forms.MenuItem
        Me.mnuList_AddGroup = New System.Windows.Forms.MenuItem
        Me.mnuList_AddScanList = New System.Windows.Forms.MenuItem
        Me.mnuList_DeleteList = New System.Windows.Forms.MenuItem
        Me.mnuList_CloneList = New System.Windows.Forms.MenuItem
        Me.mnuList_DuplicateAsTechnical = New System.Windows.Forms.MenuItem
        Me.mnuList_DuplicateAsMySymbols = New System.Windows.Forms.MenuItem
        Me.mnuList_SaveAsSeparator = New System.Windows.Forms.MenuItem
        Me.mnuList_SaveSymbolsAs = New System.Windows.Forms.MenuItem
        Me.mnuList_ConvertToStatic = New System.Windows.Forms.MenuItem
        Me.mnuList_ConvertToGroup = New System.Windows.Forms.MenuItem
        Me.mnuSeparator2 = New System.Windows.Forms.MenuItem
        Me.mnuList_RenameList = New System.Windows.Forms.MenuItem
        Me.mnuList_MoveSeparator = New System.Windows.Forms.MenuItem
        Me.mnuList_MoveList = New System.Windows.Forms.MenuItem
        Me.MenuItem7 = New System.Windows.Forms.MenuItem
        Me.mnuList_MoveToNew = New System.Windows.Forms.MenuItem
        Me.mnuList_ImportSeparator = New System.Windows.Forms.MenuItem
        Me.mnuList_Import = New System.Windows.Forms.MenuItem
        Me.mnuList_Export = New System.Windows.Forms.MenuItem
        Me.MenuItem1 = New System.Windows.Forms.MenuItem
        Me.mnuList_ListMaintenance = New System.Windows.Forms.MenuItem
        Me.mnuList_BackupLists = New System.Windows.Forms.MenuItem
        Me.mnuList_RestoreLists = New System.Windows.Forms.MenuItem
        Me.mnuList_RestoreListsManual = New System.Windows.Forms.MenuItem
        Me.mnuList_RestoreListsAuto = New System.Windows.Forms.MenuItem
        Me.mnuList_RestoreOTListsManual = New System.Windows.Forms.MenuItem
        Me.mnuList_RestoreOTListsAuto = New System.Windows.Forms.MenuItem
        Me.ttOmniScan = New System.Windows.Forms.ToolTip(Me.components)
        Me.pnlListDefinition.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.splitCriteriaSort.Panel1.SuspendLayout()
        Me.splitCriteriaSort.Panel2.SuspendLayout()
        Me.splitCriteriaSort.SuspendLayout()
        Me.grpCriteriaRules.SuspendLayout()
        Me.fraUpdateInterval.SuspendLayout()
        CType(Me.upDownUpdateIntervalMinutes, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.upDownUpdateIntervalSeconds, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpSortValue.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.grpStartLists.SuspendLayout()
        Me.pnlTreeViewControls.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlListDefinition
        '
        Me.pnlListDefinition.Controls.Add(Me.Panel1)
        Me.pnlListDefinition.Controls.Add(Me.Splitter1)
        Me.pnlListDefinition.Controls.Add(Me.Panel2)
        Me.pnlListDefinition.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlListDefinition.Enabled = False
        Me.pnlListDefinition.Location = New System.Drawing.Point(382, 0)
        Me.pnlListDefinition.Name = "pnlListDefinition"
        Me.pnlListDefinition.Size = New System.Drawing.Size(405, 535)
        Me.pnlListDefinition.TabIndex = 32
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.splitCriteriaSort)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel1.Location = New System.Drawing.Point(0, 165)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(405, 370)
        Me.Panel1.TabIndex = 24
        '
        'splitCriteriaSort
        '
        Me.splitCriteriaSort.Dock = System.Windows.Forms.DockStyle.Fill
        Me.splitCriteriaSort.Location = New System.Drawing.Point(0, 0)
        Me.splitCriteriaSort.Name = "splitCriteriaSort"
        Me.splitCriteriaSort.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'splitCriteriaSort.Panel1
        '
        Me.splitCriteriaSort.Panel1.Controls.Add(Me.grpCriteriaRules)
        Me.splitCriteriaSort.Panel1.Controls.Add(Me.fraUpdateInterval)
        '
        'splitCriteriaSort.Panel2
        '
        Me.splitCriteriaSort.Panel2.Controls.Add(Me.grpSortValue)
        Me.splitCriteriaSort.Size = New System.Drawing.Size(405, 370)
        Me.splitCriteriaSort.SplitterDistance = 247
        Me.splitCriteriaSort.TabIndex = 0
        '
        'grpCriteriaRules
        '
        Me.grpCriteriaRules.Controls.Add(Me.ctlLibrary)
        Me.grpCriteriaRules.Controls.Add(Me.cmdAddTechRule)
        Me.grpCriteriaRules.Controls.Add(Me.cmdAddFundRule)
        Me.grpCriteriaRules.Controls.Add(Me.lblNewRule)
        Me.grpCriteriaRules.Controls.Add(Me.cmdDeleteRule)
        Me.grpCriteriaRules.Controls.Add(Me.cmdMoveCriteriaUp)
        Me.grpCriteriaRules.Controls.Add(Me.cmdMoveCriteriaDown)
        Me.grpCriteriaRules.Controls.Add(Me.lvCriteriaRules)
        Me.grpCriteriaRules.Controls.Add(Me.cmdEditRule)
        Me.grpCriteriaRules.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grpCriteriaRules.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.grpCriteriaRules.Location = New System.Drawing.Point(0, 41)
        Me.grpCriteriaRules.Name = "grpCriteriaRules"
        Me.grpCriteriaRules.Size = New System.Drawing.Size(405, 206)
        Me.grpCriteriaRules.TabIndex = 38
        Me.grpCriteriaRules.TabStop = False
        Me.grpCriteriaRules.Text = "Criteria Rules"
        '
        'ctlLibrary
        '
        Me.ctlLibrary.Anchor = (System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right)
        Me.ctlLibrary.ButtonText = "&Lib"
        Me.ctlLibrary.ContextMenu = Me.mnuLibrary
        Me.ctlLibrary.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!)
        Me.ctlLibrary.Location = New System.Drawing.Point(343, 132)
        Me.ctlLibrary.Name = "ctlLibrary"
        Me.ctlLibrary.Size = New System.Drawing.Size(59, 21)
        Me.ctlLibrary.TabIndex = 28
        Me.ctlLibrary.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'cmdAddTechRule
        '
        Me.cmdAddTechRule.Anchor = (System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right)
        Me.cmdAddTechRule.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdAddTechRule.Location = New System.Drawing.Point(343, 179)
        Me.cmdAddTechRule.Name = "cmdAddTechRule"
        Me.cmdAddTechRule.Size = New System.Drawing.Size(59, 21)
        Me.cmdAddTechRule.TabIndex = 25
        Me.cmdAddTechRule.Text = "&Tech"
        '
        'cmdAddFundRule
        '
        Me.cmdAddFundRule.Anchor = (System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right)
        Me.cmdAddFundRule.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdAddFundRule.ImageAlign = System.Drawing.ContentAlignment.BottomRight
        Me.cmdAddFundRule.Location = New System.Drawing.Point(343, 155)
        Me.cmdAddFundRule.Name = "cmdAddFundRule"
        Me.cmdAddFundRule.Size = New System.Drawing.Size(59, 21)
        Me.cmdAddFundRule.TabIndex = 24
        Me.cmdAddFundRule.Text = "&Fund"
        '
        'lblNewRule
        '
        Me.lblNewRule.Anchor = (System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left)
        Me.lblNewRule.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblNewRule.Location = New System.Drawing.Point(4, 206)
        Me.lblNewRule.Name = "lblNewRule"
        Me.lblNewRule.Size = New System.Drawing.Size(60, 16)
        Me.lblNewRule.TabIndex = 22
        Me.lblNewRule.Text = "Add Rule:"
        '
        'cmdDeleteRule
        '
        Me.cmdDeleteRule.Anchor = (System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right)
        Me.cmdDeleteRule.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdDeleteRule.Location = New System.Drawing.Point(343, 39)
        Me.cmdDeleteRule.Name = "cmdDeleteRule"
        Me.cmdDeleteRule.Size = New System.Drawing.Size(59, 21)
        Me.cmdDeleteRule.TabIndex = 20
        Me.cmdDeleteRule.Text = "&Delete"
        '
        'cmdMoveCriteriaUp
        '
        Me.cmdMoveCriteriaUp.Anchor = (System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right)
        Me.cmdMoveCriteriaUp.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdMoveCriteriaUp.Location = New System.Drawing.Point(343, 74)
        Me.cmdMoveCriteriaUp.Name = "cmdMoveCriteriaUp"
        Me.cmdMoveCriteriaUp.Size = New System.Drawing.Size(59, 21)
        Me.cmdMoveCriteriaUp.TabIndex = 19
        Me.cmdMoveCriteriaUp.Text = "&Up"
        '
        'cmdMoveCriteriaDown
        '
        Me.cmdMoveCriteriaDown.Anchor = (System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right)
        Me.cmdMoveCriteriaDown.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdMoveCriteriaDown.Location = New System.Drawing.Point(343, 97)
        Me.cmdMoveCriteriaDown.Name = "cmdMoveCriteriaDown"
        Me.cmdMoveCriteriaDown.Size = New System.Drawing.Size(59, 21)
        Me.cmdMoveCriteriaDown.TabIndex = 18
        Me.cmdMoveCriteriaDown.Text = "Do&wn"
        '
        'lvCriteriaRules
        '
        Me.lvCriteriaRules.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvCriteriaRules.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colRuleText, Me.colSymbol, Me.colTimeframe, Me.colCount})
        Me.lvCriteriaRules.ContextMenu = Me.mnuCriteriaRules
        Me.lvCriteriaRules.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lvCriteriaRules.FullRowSelect = True
        Me.lvCriteriaRules.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.lvCriteriaRules.HideSelection = False
        Me.lvCriteriaRules.Location = New System.Drawing.Point(8, 16)
        Me.lvCriteriaRules.Name = "lvCriteriaRules"
        Me.lvCriteriaRules.Size = New System.Drawing.Size(329, 185)
        Me.lvCriteriaRules.TabIndex = 2
        Me.lvCriteriaRules.UseCompatibleStateImageBehavior = False
        Me.lvCriteriaRules.View = System.Windows.Forms.View.Details
        '
        'colRuleText
        '
        Me.colRuleText.Text = "Rules"
        Me.colRuleText.Width = 150
        '
        'colSymbol
        '
        Me.colSymbol.Text = "Symbol"
        Me.colSymbol.Width = 46
        '
        'colTimeframe
        '
        Me.colTimeframe.Text = "Timeframe"
        '
        'colCount
        '
        Me.colCount.Text = "Count"
        Me.colCount.Width = 30
        '
        'mnuCriteriaRules
        '
        Me.mnuCriteriaRules.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuAddCriteriaRule, Me.mnuEditCriteriaRule, Me.mnuDeleteCriteriaRule, Me.MenuItem5, Me.mnuMoveCriteriaRuleUp, Me.mnuMoveCriteriaRuleDown})
        '
        'mnuAddCriteriaRule
        '
        Me.mnuAddCriteriaRule.Index = 0
        Me.mnuAddCriteriaRule.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuAddFundamentalRangeRule, Me.mnuAddTechFormulaRule})
        Me.mnuAddCriteriaRule.Text = "&Add Rule"
        '
        'mnuAddFundamentalRangeRule
        '
        Me.mnuAddFundamentalRangeRule.Index = 0
        Me.mnuAddFundamentalRangeRule.Text = "Fundamental Range"
        '
        'mnuAddTechFormulaRule
        '
        Me.mnuAddTechFormulaRule.Index = 1
        Me.mnuAddTechFormulaRule.Text = "Technical Formula"
        '
        'mnuEditCriteriaRule
        '
        Me.mnuEditCriteriaRule.Index = 1
        Me.mnuEditCriteriaRule.Text = "&Edit Rule"
        '
        'mnuDeleteCriteriaRule
        '
        Me.mnuDeleteCriteriaRule.Index = 2
        Me.mnuDeleteCriteriaRule.Text = "&Delete Rule"
        '
        'MenuItem5
        '
        Me.MenuItem5.Index = 3
        Me.MenuItem5.Text = "-"
        '
        'mnuMoveCriteriaRuleUp
        '
        Me.mnuMoveCriteriaRuleUp.Index = 4
        Me.mnuMoveCriteriaRuleUp.Text = "Move Rule &Up"
        '
        'mnuMoveCriteriaRuleDown
        '
        Me.mnuMoveCriteriaRuleDown.Index = 5
        Me.mnuMoveCriteriaRuleDown.Text = "&Move Rule Down"
        '
        'cmdEditRule
        '
        Me.cmdEditRule.Anchor = (System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right)
        Me.cmdEditRule.Enabled = False
        Me.cmdEditRule.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdEditRule.Location = New System.Drawing.Point(343, 16)
        Me.cmdEditRule.Name = "cmdEditRule"
        Me.cmdEditRule.Size = New System.Drawing.Size(59, 21)
        Me.cmdEditRule.TabIndex = 21
        Me.cmdEditRule.Text = "&Edit"
        '
        'fraUpdateInterval
        '
        Me.fraUpdateInterval.Controls.Add(Me.btnApplyUpdateFrequency)
        Me.fraUpdateInterval.Controls.Add(Me.Label3)
        Me.fraUpdateInterval.Controls.Add(Me.upDownUpdateIntervalMinutes)
        Me.fraUpdateInterval.Controls.Add(Me.Label2)
        Me.fraUpdateInterval.Controls.Add(Me.Label1)
        Me.fraUpdateInterval.Controls.Add(Me.upDownUpdateIntervalSeconds)
        Me.fraUpdateInterval.Dock = System.Windows.Forms.DockStyle.Top
        Me.fraUpdateInterval.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fraUpdateInterval.Location = New System.Drawing.Point(0, 0)
        Me.fraUpdateInterval.Name = "fraUpdateInterval"
        Me.fraUpdateInterval.Size = New System.Drawing.Size(405, 41)
        Me.fraUpdateInterval.TabIndex = 37
        Me.fraUpdateInterval.TabStop = False
        Me.fraUpdateInterval.Text = "Update Frequency"
        '
        'btnApplyUpdateFrequency
        '
        Me.btnApplyUpdateFrequency.Anchor = (System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right)
        Me.btnApplyUpdateFrequency.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnApplyUpdateFrequency.Location = New System.Drawing.Point(343, 13)
        Me.btnApplyUpdateFrequency.Name = "btnApplyUpdateFrequency"
        Me.btnApplyUpdateFrequency.Size = New System.Drawing.Size(59, 21)
        Me.btnApplyUpdateFrequency.TabIndex = 27
        Me.btnApplyUpdateFrequency.Text = "Apply"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(118, 17)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(43, 13)
        Me.Label3.TabIndex = 25
        Me.Label3.Text = "minutes"
        '
        'upDownUpdateIntervalMinutes
        '
        Me.upDownUpdateIntervalMinutes.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.upDownUpdateIntervalMinutes.Location = New System.Drawing.Point(78, 15)
        Me.upDownUpdateIntervalMinutes.Maximum = New Decimal(New Integer() {300, 0, 0, 0})
        Me.upDownUpdateIntervalMinutes.Name = "upDownUpdateIntervalMinutes"
        Me.upDownUpdateIntervalMinutes.Size = New System.Drawing.Size(39, 20)
        Me.upDownUpdateIntervalMinutes.TabIndex = 25
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(6, 17)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(71, 13)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Update every"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(208, 17)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(47, 13)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "seconds"
        '
        'upDownUpdateIntervalSeconds
        '
        Me.upDownUpdateIntervalSeconds.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.upDownUpdateIntervalSeconds.Location = New System.Drawing.Point(163, 15)
        Me.upDownUpdateIntervalSeconds.Maximum = New Decimal(New Integer() {59, 0, 0, 0})
        Me.upDownUpdateIntervalSeconds.Name = "upDownUpdateIntervalSeconds"
        Me.upDownUpdateIntervalSeconds.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.upDownUpdateIntervalSeconds.Size = New System.Drawing.Size(43, 20)
        Me.upDownUpdateIntervalSeconds.TabIndex = 26
        '
        'grpSortValue
        '
        Me.grpSortValue.Controls.Add(Me.lblEditorSize)
        Me.grpSortValue.Controls.Add(Me.cmdSortOrder)
        Me.grpSortValue.Controls.Add(Me.cmdSortFundamental)
        Me.grpSortValue.Controls.Add(Me.cmdApplySort)
        Me.grpSortValue.Controls.Add(Me.cmdSortTechnical)
        Me.grpSortValue.Controls.Add(Me.Label4)
        Me.grpSortValue.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grpSortValue.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.grpSortValue.Location = New System.Drawing.Point(0, 0)
        Me.grpSortValue.Name = "grpSortValue"
        Me.grpSortValue.Size = New System.Drawing.Size(405, 119)
        Me.grpSortValue.TabIndex = 39
        Me.grpSortValue.TabStop = False
        Me.grpSortValue.Text = "Sort Value"
        '
        'lblEditorSize
        '
        Me.lblEditorSize.Anchor = (((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right)
        Me.lblEditorSize.BackColor = System.Drawing.Color.White
        Me.lblEditorSize.Location = New System.Drawing.Point(7, 17)
        Me.lblEditorSize.Name = "lblEditorSize"
        Me.lblEditorSize.Size = New System.Drawing.Size(329, 94)
        Me.lblEditorSize.TabIndex = 31
        Me.lblEditorSize.Visible = False
        '
        'cmdSortOrder
        '
        Me.cmdSortOrder.Anchor = (System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right)
        Me.cmdSortOrder.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdSortOrder.Location = New System.Drawing.Point(342, 92)
        Me.cmdSortOrder.Name = "cmdSortOrder"
        Me.cmdSortOrder.Size = New System.Drawing.Size(59, 21)
        Me.cmdSortOrder.TabIndex = 25
        Me.cmdSortOrder.Text = "ASC"
        '
        'cmdSortFundamental
        '
        Me.cmdSortFundamental.Anchor = (System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right)
        Me.cmdSortFundamental.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdSortFundamental.Location = New System.Drawing.Point(343, 16)
        Me.cmdSortFundamental.Name = "cmdSortFundamental"
        Me.cmdSortFundamental.Size = New System.Drawing.Size(59, 21)
        Me.cmdSortFundamental.TabIndex = 25
        Me.cmdSortFundamental.Text = "Fund"
        '
        'cmdApplySort
        '
        Me.cmdApplySort.Anchor = (System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right)
        Me.cmdApplySort.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdApplySort.Location = New System.Drawing.Point(343, 62)
        Me.cmdApplySort.Name = "cmdApplySort"
        Me.cmdApplySort.Size = New System.Drawing.Size(59, 21)
        Me.cmdApplySort.TabIndex = 25
        Me.cmdApplySort.Text = "Apply"
        '
        'cmdSortTechnical
        '
        Me.cmdSortTechnical.Anchor = (System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right)
        Me.cmdSortTechnical.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdSortTechnical.Location = New System.Drawing.Point(343, 39)
        Me.cmdSortTechnical.Name = "cmdSortTechnical"
        Me.cmdSortTechnical.Size = New System.Drawing.Size(59, 21)
        Me.cmdSortTechnical.TabIndex = 25
        Me.cmdSortTechnical.Text = "Tech"
        '
        'Label4
        '
        Me.Label4.Anchor = (System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left)
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(4, 119)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(60, 16)
        Me.Label4.TabIndex = 22
        Me.Label4.Text = "Add Rule:"
        '
        'Splitter1
        '
        Me.Splitter1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Splitter1.Location = New System.Drawing.Point(0, 161)
        Me.Splitter1.MinExtra = 150
        Me.Splitter1.MinSize = 100
        Me.Splitter1.Name = "Splitter1"
        Me.Splitter1.Size = New System.Drawing.Size(405, 4)
        Me.Splitter1.TabIndex = 36
        Me.Splitter1.TabStop = False
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.grpStartLists)
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel2.Location = New System.Drawing.Point(0, 0)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(405, 161)
        Me.Panel2.TabIndex = 37
        '
        'grpStartLists
        '
        Me.grpStartLists.Controls.Add(Me.lvStartLists)
        Me.grpStartLists.Controls.Add(Me.cmdAddStartList)
        Me.grpStartLists.Controls.Add(Me.cmdDeleteStartList)
        Me.grpStartLists.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grpStartLists.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.grpStartLists.Location = New System.Drawing.Point(0, 0)
        Me.grpStartLists.Name = "grpStartLists"
        Me.grpStartLists.Size = New System.Drawing.Size(405, 161)
        Me.grpStartLists.TabIndex = 34
        Me.grpStartLists.TabStop = False
        Me.grpStartLists.Text = "Starting Population"
        '
        'lvStartLists
        '
        Me.lvStartLists.AllowDrop = True
        Me.lvStartLists.Anchor = (((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right)
        Me.lvStartLists.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colListName, Me.colStartCount})
        Me.lvStartLists.ContextMenu = Me.mnuStartLists
        Me.lvStartLists.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lvStartLists.FullRowSelect = True
        Me.lvStartLists.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.lvStartLists.HideSelection = False
        Me.lvStartLists.Location = New System.Drawing.Point(6, 19)
        Me.lvStartLists.Name = "lvStartLists"
        Me.lvStartLists.Size = New System.Drawing.Size(331, 138)
        Me.lvStartLists.TabIndex = 1
        Me.lvStartLists.UseCompatibleStateImageBehavior = False
        Me.lvStartLists.View = System.Windows.Forms.View.Details
        '
        'colListName
        '
        Me.colListName.Text = "List Names"
        Me.colListName.Width = 190
        '
        'colStartCount
        '
        Me.colStartCount.Text = "Count"
        Me.colStartCount.Width = 56
        '
        'mnuStartLists
        '
        Me.mnuStartLists.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuAddStartList, Me.mnuDeleteStartList})
        '
        'mnuAddStartList
        '
        Me.mnuAddStartList.Index = 0
        Me.mnuAddStartList.Text = "&Add List"
        '
        'mnuDeleteStartList
        '
        Me.mnuDeleteStartList.Index = 1
        Me.mnuDeleteStartList.Text = "&Delete List"
        '
        'cmdAddStartList
        '
        Me.cmdAddStartList.Anchor = (System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right)
        Me.cmdAddStartList.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdAddStartList.Location = New System.Drawing.Point(343, 18)
        Me.cmdAddStartList.Name = "cmdAddStartList"
        Me.cmdAddStartList.Size = New System.Drawing.Size(59, 21)
        Me.cmdAddStartList.TabIndex = 22
        Me.cmdAddStartList.Text = "&Add"
        '
        'cmdDeleteStartList
        '
        Me.cmdDeleteStartList.Anchor = (System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right)
        Me.cmdDeleteStartList.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdDeleteStartList.Location = New System.Drawing.Point(343, 43)
        Me.cmdDeleteStartList.Name = "cmdDeleteStartList"
        Me.cmdDeleteStartList.Size = New System.Drawing.Size(59, 21)
        Me.cmdDeleteStartList.TabIndex = 23
        Me.cmdDeleteStartList.Text = "&Delete"
        '
        'ImageList1
        '
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList1.Images.SetKeyName(0, "")
        '
        'splListSplitter
        '
        Me.splListSplitter.Location = New System.Drawing.Point(377, 0)
        Me.splListSplitter.MinExtra = 312
        Me.splListSplitter.MinSize = 288
        Me.splListSplitter.Name = "splListSplitter"
        Me.splListSplitter.Size = New System.Drawing.Size(5, 535)
        Me.splListSplitter.TabIndex = 33
        Me.splListSplitter.TabStop = False
        '
        'pnlTreeViewControls
        '
        Me.pnlTreeViewControls.BackColor = System.Drawing.SystemColors.Control
        Me.pnlTreeViewControls.Controls.Add(Me.lblSymbolListsHeader)
        Me.pnlTreeViewControls.Controls.Add(Me.cmdScanAll)
        Me.pnlTreeViewControls.Controls.Add(Me.cmdScanSelected)
        Me.pnlTreeViewControls.Controls.Add(Me.cmdCloneList)
        Me.pnlTreeViewControls.Controls.Add(Me.lblCountHeader)
        Me.pnlTreeViewControls.Controls.Add(Me.cmdDeleteList)
        Me.pnlTreeViewControls.Controls.Add(Me.cmdNewList)
        Me.pnlTreeViewControls.Controls.Add(Me.ctlNSTreeview)
        Me.pnlTreeViewControls.Dock = System.Windows.Forms.DockStyle.Left
        Me.pnlTreeViewControls.Location = New System.Drawing.Point(0, 0)
        Me.pnlTreeViewControls.Name = "pnlTreeViewControls"
        Me.pnlTreeViewControls.Padding = New System.Windows.Forms.Padding(0, 0, 1, 0)
        Me.pnlTreeViewControls.Size = New System.Drawing.Size(377, 535)
        Me.pnlTreeViewControls.TabIndex = 34
        '
        'lblSymbolListsHeader
        '
        Me.lblSymbolListsHeader.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSymbolListsHeader.Location = New System.Drawing.Point(6, 2)
        Me.lblSymbolListsHeader.Name = "lblSymbolListsHeader"
        Me.lblSymbolListsHeader.Size = New System.Drawing.Size(90, 16)
        Me.lblSymbolListsHeader.TabIndex = 29
        Me.lblSymbolListsHeader.Text = "Symbol Lists:"
        '
        'cmdScanAll
        '
        Me.cmdScanAll.Anchor = (System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left)
        Me.cmdScanAll.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdScanAll.Location = New System.Drawing.Point(206, 505)
        Me.cmdScanAll.Name = "cmdScanAll"
        Me.cmdScanAll.Size = New System.Drawing.Size(58, 24)
        Me.cmdScanAll.TabIndex = 28
        Me.cmdScanAll.Text = "Scan All"
        Me.ttOmniScan.SetToolTip(Me.cmdScanAll, "Updates all technical scans")
        '
        'cmdScanSelected
        '
        Me.cmdScanSelected.Anchor = (System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left)
        Me.cmdScanSelected.Enabled = False
        Me.cmdScanSelected.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdScanSelected.Location = New System.Drawing.Point(267, 505)
        Me.cmdScanSelected.Name = "cmdScanSelected"
        Me.cmdScanSelected.Size = New System.Drawing.Size(87, 24)
        Me.cmdScanSelected.TabIndex = 28
        Me.cmdScanSelected.Text = "Scan Checked"
        Me.ttOmniScan.SetToolTip(Me.cmdScanSelected, "Updates all technical scans that are checked")
        '
        'cmdCloneList
        '
        Me.cmdCloneList.Anchor = (System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left)
        Me.cmdCloneList.Enabled = False
        Me.cmdCloneList.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdCloneList.Location = New System.Drawing.Point(141, 505)
        Me.cmdCloneList.Name = "cmdCloneList"
        Me.cmdCloneList.Size = New System.Drawing.Size(62, 24)
        Me.cmdCloneList.TabIndex = 28
        Me.cmdCloneList.Text = "Duplicate"
        Me.ttOmniScan.SetToolTip(Me.cmdCloneList, "Creates an editable copy of the selected list or scan")
        '
        'lblCountHeader
        '
        Me.lblCountHeader.Anchor = (System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right)
        Me.lblCountHeader.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCountHeader.Location = New System.Drawing.Point(300, 2)
        Me.lblCountHeader.Name = "lblCountHeader"
        Me.lblCountHeader.Size = New System.Drawing.Size(53, 16)
        Me.lblCountHeader.TabIndex = 26
        Me.lblCountHeader.Text = "Count:"
        '
        'cmdDeleteList
        '
        Me.cmdDeleteList.Anchor = (System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left)
        Me.cmdDeleteList.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdDeleteList.Location = New System.Drawing.Point(71, 505)
        Me.cmdDeleteList.Name = "cmdDeleteList"
        Me.cmdDeleteList.Size = New System.Drawing.Size(67, 24)
        Me.cmdDeleteList.TabIndex = 23
        Me.cmdDeleteList.Text = "Delete List"
        Me.ttOmniScan.SetToolTip(Me.cmdDeleteList, "Deletes the selected list or scan")
        '
        'cmdNewList
        '
        Me.cmdNewList.Anchor = (System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left)
        Me.cmdNewList.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdNewList.Location = New System.Drawing.Point(9, 505)
        Me.cmdNewList.Name = "cmdNewList"
        Me.cmdNewList.Size = New System.Drawing.Size(59, 24)
        Me.cmdNewList.TabIndex = 24
        Me.cmdNewList.Text = "New List"
        Me.ttOmniScan.SetToolTip(Me.cmdNewList, "Creates a new list or scan")
        '
        'ctlNSTreeview
        '
        Me.ctlNSTreeview.AllowDrop = True
        Me.ctlNSTreeview.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ctlNSTreeview.LoadingTreeview = False
        Me.ctlNSTreeview.Location = New System.Drawing.Point(8, 18)
        Me.ctlNSTreeview.Name = "ctlNSTreeview"
        Me.ctlNSTreeview.Size = New System.Drawing.Size(360, 483)
        Me.ctlNSTreeview.TabIndex = 27
        Me.ctlNSTreeview.TriStateEnabled = False
        '
        'mnuFolderMenu
        '
        Me.mnuFolderMenu.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuFolder_AddGroupList, Me.mnuFolder_AddStaticList, Me.mnuFolder_AddScanList, Me.MenuItem8, Me.mnuFolder_NewFolder, Me.mnuFolder_DeleteFolder, Me.mnuFolder_RenameFolder, Me.MenuItem2, Me.mnuFolder_ListMaintenance})
        '
        'mnuFolder_AddGroupList
        '
        Me.mnuFolder_AddGroupList.Index = 0
        Me.mnuFolder_AddGroupList.Text = "&New Custom Group"
        '
        'mnuFolder_AddStaticList
        '
        Me.mnuFolder_AddStaticList.Index = 1
        Me.mnuFolder_AddStaticList.Text = "&New Global ""My Symbols"" List"
        '
        'mnuFolder_AddScanList
        '
        Me.mnuFolder_AddScanList.Index = 2
        Me.mnuFolder_AddScanList.Text = "&New OmniScan List"
        '
        'MenuItem8
        '
        Me.MenuItem8.Index = 3
        Me.MenuItem8.Text = "-"
        '
        'mnuFolder_NewFolder
        '
        Me.mnuFolder_NewFolder.Index = 4
        Me.mnuFolder_NewFolder.Text = "New Folder"
        '
        'mnuFolder_DeleteFolder
        '
        Me.mnuFolder_DeleteFolder.Index = 5
        Me.mnuFolder_DeleteFolder.Text = "Delete Folder"
        '
        'mnuFolder_RenameFolder
        '
        Me.mnuFolder_RenameFolder.Index = 6
        Me.mnuFolder_RenameFolder.Text = "Rename Folder"
        '
        'MenuItem2
        '
        Me.MenuItem2.Index = 7
        Me.MenuItem2.Text = "-"
        '
        'mnuFolder_ListMaintenance
        '
        Me.mnuFolder_ListMaintenance.Index = 8
        Me.mnuFolder_ListMaintenance.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuFolder_BackupLists, Me.mnuFolder_RestoreLists})
        Me.mnuFolder_ListMaintenance.Text = "List Maintenance"
        '
        'mnuFolder_BackupLists
        '
        Me.mnuFolder_BackupLists.Index = 0
        Me.mnuFolder_BackupLists.Text = "Backup Custom Lists"
        '
        'mnuFolder_RestoreLists
        '
        Me.mnuFolder_RestoreLists.Index = 1
        Me.mnuFolder_RestoreLists.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuFolder_RestoreListsManual, Me.mnuFolder_RestoreListsAuto})
        Me.mnuFolder_RestoreLists.Text = "Restore Custom Lists"
        '
        'mnuFolder_RestoreListsManual
        '
        Me.mnuFolder_RestoreListsManual.Index = 0
        Me.mnuFolder_RestoreListsManual.Text = "From Manual Backup"
        '
        'mnuFolder_RestoreListsAuto
        '
        Me.mnuFolder_RestoreListsAuto.Index = 1
        Me.mnuFolder_RestoreListsAuto.Text = "From Automatic Backup"
        '
        'mnuListMenu
        '
        Me.mnuListMenu.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuList_AddStaticList, Me.mnuList_AddGroup, Me.mnuList_AddScanList, Me.mnuList_DeleteList, Me.mnuList_CloneList, Me.mnuList_SaveAsSeparator, Me.mnuList_SaveSymbolsAs, Me.mnuSeparator2, Me.mnuList_RenameList, Me.mnuList_MoveSeparator, Me.mnuList_MoveList, Me.mnuList_ImportSeparator, Me.mnuList_Import, Me.mnuList_Export, Me.MenuItem1, Me.mnuList_ListMaintenance})
        '
        'mnuList_AddStaticList
        '
        Me.mnuList_AddStaticList.Index = 0
        Me.mnuList_AddStaticList.Text = "&New Global ""My Symbols"" List"
        '
        'mnuList_AddGroup
        '
        Me.mnuList_AddGroup.Index = 1
        Me.mnuList_AddGroup.Text = "&New Custom Group"
        '
        'mnuList_AddScanList
        '
        Me.mnuList_AddScanList.Index = 2
        Me.mnuList_AddScanList.Text = "&New OmniScan List"
        '
        'mnuList_DeleteList
        '
        Me.mnuList_DeleteList.Index = 3
        Me.mnuList_DeleteList.Text = "&Delete List"
        '
        'mnuList_CloneList
        '
        Me.mnuList_CloneList.Index = 4
        Me.mnuList_CloneList.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuList_DuplicateAsTechnical, Me.mnuList_DuplicateAsMySymbols})
        Me.mnuList_CloneList.Text = "D&uplicate List"
        '
        'mnuList_DuplicateAsTechnical
        '
        Me.mnuList_DuplicateAsTechnical.Index = 0
        Me.mnuList_DuplicateAsTechnical.Text = "As Custom Technical Scan"
        '
        'mnuList_DuplicateAsMySymbols
        '
        Me.mnuList_DuplicateAsMySymbols.Index = 1
        Me.mnuList_DuplicateAsMySymbols.Text = "As ""My Symbols"" List"
        '
        'mnuList_SaveAsSeparator
        '
        Me.mnuList_SaveAsSeparator.Index = 5
        Me.mnuList_SaveAsSeparator.Text = "-"
        '
        'mnuList_SaveSymbolsAs
        '
        Me.mnuList_SaveSymbolsAs.Index = 6
        Me.mnuList_SaveSymbolsAs.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuList_ConvertToStatic, Me.mnuList_ConvertToGroup})
        Me.mnuList_SaveSymbolsAs.Text = "Save Symbols As..."
        '
        'mnuList_ConvertToStatic
        '
        Me.mnuList_ConvertToStatic.Index = 0
        Me.mnuList_ConvertToStatic.Text = "New ""My Symbols"" List"
        '
        'mnuList_ConvertToGroup
        '
        Me.mnuList_ConvertToGroup.Index = 1
        Me.mnuList_ConvertToGroup.Text = "New Custom Group"
        '
        'mnuSeparator2
        '
        Me.mnuSeparator2.Index = 7
        Me.mnuSeparator2.Text = "-"
        '
        'mnuList_RenameList
        '
        Me.mnuList_RenameList.Index = 8
        Me.mnuList_RenameList.Text = "&Rename"
        '
        'mnuList_MoveSeparator
        '
        Me.mnuList_MoveSeparator.Index = 9
        Me.mnuList_MoveSeparator.Text = "-"
        '
        'mnuList_MoveList
        '
        Me.mnuList_MoveList.Index = 10
        Me.mnuList_MoveList.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.MenuItem7, Me.mnuList_MoveToNew})
        Me.mnuList_MoveList.Text = "Move To Folder"
        '
        'MenuItem7
        '
        Me.MenuItem7.Index = 0
        Me.MenuItem7.Text = "-"
        '
        'mnuList_MoveToNew
        '
        Me.mnuList_MoveToNew.Index = 1
        Me.mnuList_MoveToNew.Text = "[New Folder]"
        '
        'mnuList_ImportSeparator
        '
        Me.mnuList_ImportSeparator.Index = 11
        Me.mnuList_ImportSeparator.Text = "-"
        '
        'mnuList_Import
        '
        Me.mnuList_Import.Index = 12
        Me.mnuList_Import.Text = "&Import List"
        '
        'mnuList_Export
        '
        Me.mnuList_Export.Index = 13
        Me.mnuList_Export.Text = "&Export List"
        '
        'MenuItem1
        '
        Me.MenuItem1.Index = 14
        Me.MenuItem1.Text = "-"
        '
        'mnuList_ListMaintenance
        '
        Me.mnuList_ListMaintenance.Index = 15
        Me.mnuList_ListMaintenance.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuList_BackupLists, Me.mnuList_RestoreLists})
        Me.mnuList_ListMaintenance.Text = "List Maintenance"
        '
        'mnuList_BackupLists
        '
        Me.mnuList_BackupLists.Index = 0
        Me.mnuList_BackupLists.Text = "Backup OmniScan Lists"
        '
        'mnuList_RestoreLists
        '
        Me.mnuList_RestoreLists.Index = 1
        Me.mnuList_RestoreLists.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuList_RestoreListsManual, Me.mnuList_RestoreListsAuto, Me.mnuList_RestoreOTListsManual, Me.mnuList_RestoreOTListsAuto})
        Me.mnuList_RestoreLists.Text = "Restore OmniScan Lists"
        '
        'mnuList_RestoreListsManual
        '
        Me.mnuList_RestoreListsManual.Index = 0
        Me.mnuList_RestoreListsManual.Text = "From Manual Backup"
        '
        'mnuList_RestoreListsAuto
        '
        Me.mnuList_RestoreListsAuto.Index = 1
        Me.mnuList_RestoreListsAuto.Text = "From Automatic Backup"
        '
        'mnuList_RestoreOTListsManual
        '
        Me.mnuList_RestoreOTListsManual.Index = 2
        Me.mnuList_RestoreOTListsManual.Text = "From OmniTrader Manual Backup"
        '
        'mnuList_RestoreOTListsAuto
        '
        Me.mnuList_RestoreOTListsAuto.Index = 3
        Me.mnuList_RestoreOTListsAuto.Text = "From OmniTrader Automatic Backup"
        '
        'ctlOmniScansV2
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.Controls.Add(Me.pnlListDefinition)
        Me.Controls.Add(Me.splListSplitter)
        Me.Controls.Add(Me.pnlTreeViewControls)
        Me.Name = "ctlOmniScansV2"
        Me.Size = New System.Drawing.Size(787, 535)
        Me.pnlListDefinition.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.splitCriteriaSort.Panel1.ResumeLayout(False)
        Me.splitCriteriaSort.Panel2.ResumeLayout(False)
        Me.splitCriteriaSort.ResumeLayout(False)
        Me.grpCriteriaRules.ResumeLayout(False)
        Me.fraUpdateInterval.ResumeLayout(False)
        Me.fraUpdateInterval.PerformLayout()
        CType(Me.upDownUpdateIntervalMinutes, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.upDownUpdateIntervalSeconds, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpSortValue.ResumeLayout(False)
        Me.Panel2.ResumeLayout(False)
        Me.grpStartLists.ResumeLayout(False)
        Me.pnlTreeViewControls.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub


#End Region
End Class
