' Declares the events this scan-list user control raises and the WithEvents fields for its
' editors, dialogs, menus, buttons and list views, so it can handle their events through Handles
' clauses. It inherits its base behaviour from ctlVB6UserControlBase.
Imports Microsoft.Win32
Imports WTD = VTOmniVestAPI110
Imports QuariVex.OVsharedcomponents
Imports VelnoMex
Imports VTVBA110

Partial Public Class ctlOmniScans
    Inherits ZenveLor.ctlVB6UserControlBase

    ''' <summary>
    ''' Each event uses a named delegate type, so a listener's handler must match that delegate's
    ''' signature.
    ''' </summary>
    Public Event FolderRenamed As FolderRenamedEventHandler

    Public Event UpdateSymbolCount As UpdateSymbolCountEventHandler

    Public Event StaticSymbolAdded As StaticSymbolAddedEventHandler

    Public Event StaticSymbolDeleted As StaticSymbolDeletedEventHandler

    Public Event MessageBox As MessageBoxEventHandler

    ''' <summary>
    ''' ReleaseDatabaseObjects and ReOpenDatabaseObjects are declared as separate events, so a
    ''' listener subscribes to each one on its own.
    ''' </summary>
    Public Event ReleaseDatabaseObjects As ReleaseDatabaseObjectsEventHandler
    Public Event ReOpenDatabaseObjects As ReOpenDatabaseObjectsEventHandler

    Public Event ListUpdateFrequencyChanged As ListUpdateFrequencyChangedEventHandler

    Public Event RestoreLists As RestoreListsEventHandler

    '-------- Editor declarations ----------
    Private WithEvents txtSortCriteria As Editor.TextEditorControl
    Private WithEvents moTreeView As System.Windows.Forms.TreeView

    ''' <summary>
    ''' At class level Dim makes the field Private, so it has the same access as the sort editor
    ''' field on the next line.
    ''' </summary>
    Dim WithEvents mfrmTechFormulaEditor As VTVBA110.frmFormulaBuilder
    ''' <summary>
    ''' Two separate formula builder fields let each instance's events go to their own handlers.
    ''' </summary>
    Private WithEvents mfrmTechFormulaEditorSort As VTVBA110.frmFormulaBuilder
    Private WithEvents mfrmFundamentalEditor As frmFundamentalRuleEditor  'don't dim the new form just once.
    Private WithEvents mfrmSaveAsDlg As VTVBA110.frmSaveAs

    Friend WithEvents mnuList_RestoreOTListsManual As System.Windows.Forms.MenuItem
    Friend WithEvents mnuList_RestoreOTListsAuto As System.Windows.Forms.MenuItem

    Friend WithEvents grpStartLists As System.Windows.Forms.GroupBox
    Friend WithEvents lvStartLists As System.Windows.Forms.ListView
    Friend WithEvents colListName As System.Windows.Forms.ColumnHeader
    Friend WithEvents colStartCount As System.Windows.Forms.ColumnHeader
    Friend WithEvents cmdAddStartList As System.Windows.Forms.Button

    Friend WithEvents cmdDeleteStartList As System.Windows.Forms.Button

    ''' <summary>
    ''' WithEvents lets events from the rule library be handled with Handles clauses in this class.
    ''' </summary>
    Private WithEvents moCriteriaLibrary As CCriteriaRuleLibrary
    Friend WithEvents cmdScanNow As System.Windows.Forms.Button
    Friend WithEvents mnulist_AddPairTrader As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFolder_AddPairTrader As System.Windows.Forms.MenuItem
    Friend WithEvents mnuList_DeleteList As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSortFundamentals As System.Windows.Forms.ContextMenu
    Friend WithEvents pnlCriteriaRules As System.Windows.Forms.Panel
    Friend WithEvents grpCriteriaRules As System.Windows.Forms.GroupBox
    Friend WithEvents ctlLibrary As VelnoMex.ctlDropDownButton
    Friend WithEvents cmdAddTechRule As System.Windows.Forms.Button
    Friend WithEvents cmdAddFundRule As System.Windows.Forms.Button
    Friend WithEvents lblNewRule As System.Windows.Forms.Label
    Friend WithEvents cmdDeleteRule As System.Windows.Forms.Button
    Friend WithEvents cmdMoveCriteriaUp As System.Windows.Forms.Button
    Friend WithEvents cmdMoveCriteriaDown As System.Windows.Forms.Button
    ''' <summary>
    ''' The criteria rules list view pairs with the four column headers declared after it.
    ''' </summary>
    Friend WithEvents lvCriteriaRules As System.Windows.Forms.ListView
    Friend WithEvents colRuleText As System.Windows.Forms.ColumnHeader
    Friend WithEvents colSymbol As System.Windows.Forms.ColumnHeader
    Friend WithEvents colTimeframe As System.Windows.Forms.ColumnHeader
    Friend WithEvents colCount As System.Windows.Forms.ColumnHeader

End Class
