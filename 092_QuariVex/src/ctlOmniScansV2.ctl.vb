Imports VelnoMex
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports ZenveLor
Imports VTNDSServices110
Imports VTWeb110
Imports VTOmniVestAPI110
Imports VTVendorUtils110
<ComClass("32C8CC79-0210-4EB2-9267-93B7AFBB4B05", "50A3CF41-A072-4D6F-AF5B-5A3118A81B95", "0498F7C7-C94A-4DFD-92DC-1015053FAB47")>
Partial Public Class ctlOmniScansV2
    Inherits ZenveLor.ctlVB6UserControlBase

    Public Event CopySymbolsToList As CopySymbolsToListEventHandler
    Public Event ListRenamed As ListRenamedEventHandler
    Public Event ListSelected As ListSelectedEventHandler

    Public Event FolderAdded As FolderAddedEventHandler
    Public Event FolderDeleted As FolderDeletedEventHandler
    Public Event FolderRenamed As FolderRenamedEventHandler
    Public Event UpdateSymbolCount As UpdateSymbolCountEventHandler

#Region "Constants"
    ''' <summary>
    ''' WM_APP (0x8000) starts the Windows range reserved for application-private messages, which
    ''' runs up to 0xBFFF. Building the custom codes from it keeps them clear of system message
    ''' numbers.
    ''' </summary>
    Const WM_APP As Integer = &H8000
    ''' <summary>
    ''' This works out to 0x8001. Each private code must be unique within this control's window and
    ''' stay below 0xC000.
    ''' </summary>
    Const OS_RENAME_LIST As Integer = WM_APP + 1
    ''' <summary>
    ''' This works out to 0x8002. Add any new code at WM_APP + 3 or above rather than reusing one of
    ''' these.
    ''' </summary>
    Const OS_ADDNEW_LIST As Integer = WM_APP + 2
#End Region

    ''' <summary>
    ''' PostMessage only queues the message and returns at once, so its handler runs after the
    ''' current event handler has finished. It is not a synchronous call like SendMessage. The
    ''' return value reports only whether queuing succeeded.
    ''' </summary>
    Private Declare Function PostMessage Lib "user32" Alias "PostMessageA" (ByVal hWnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal Int32 As Integer) As Integer

    Private mnodCurrentFolderNode As TreeNode       'The folder node that the currently selected node is contained in (either a folder node or a list node)
    Private mnodCurrentListNode As TreeNode         'Keeps track of the current list node, the Treeview control handles the currently selected node
    Private masFundamentalFields As ArrayList
    Private mnTreeViewMinWidth As Integer
    Private mdblTreeViewWidthProportion As Double
    Private mnTabListDefinitionMinWidth As Integer
    Private mdblTabCriteriaWidthProportion As Double
    Private mbCriteriaRuleUpdating As Boolean        'Passed to the treeview control to signal that a criteria rule is being updating and that the active list has changed.  The treeview selected node does not change when it's populated, but the list does change
    Private mbIsInitialized As Boolean
    Private mbIsProcessing As Boolean
    Private mbSuspendSetSelectedList As Boolean         'Used to temporarily suspend setting the selected list on non-user related procedures (SelectList() called in ValidateMenuAndToolbar() since list that is being deleteing is still selected.)
    Private mbSuspendTreeViewMouseMove As Boolean       'Sets False when edit screen shows to re-enabel mouse move events
    Private mbPositionInitialized As Boolean            'Used to jump to position when frmEditOptions is first loaded and being shown (used in the Treeview_MouseMove procedure)
    Private moListTimeframes As List(Of CPeriod)
    Private moSelectedTimeframe As CPeriod
    Private mnTimeframeFilter As enuTimeframeFilter
    ' The fundamental fields the sort menus leave out (none are known: the list that filled it is lost).
    Private mcolIgnoreFundFields As New Specialized.StringCollection
    ''' <summary>
    ''' This item is WithEvents like the other menu items, so its Click handler stays attached only
    ''' while this field refers to the same MenuItem.
    ''' </summary>
    Friend WithEvents mnuList_RestoreOTListsManual As System.Windows.Forms.MenuItem
    Friend WithEvents mnuList_RestoreOTListsAuto As System.Windows.Forms.MenuItem
    Friend WithEvents grpStartLists As System.Windows.Forms.GroupBox
    Friend WithEvents colListName As System.Windows.Forms.ColumnHeader
    Friend WithEvents colStartCount As System.Windows.Forms.ColumnHeader
    Friend WithEvents cmdAddStartList As System.Windows.Forms.Button
    Friend WithEvents cmdDeleteStartList As System.Windows.Forms.Button
    Friend WithEvents cmdScanSelected As System.Windows.Forms.Button
    Friend WithEvents splitCriteriaSort As System.Windows.Forms.SplitContainer
    Friend WithEvents grpCriteriaRules As System.Windows.Forms.GroupBox
    Friend WithEvents ctlLibrary As VelnoMex.ctlDropDownButton
    Friend WithEvents cmdAddTechRule As System.Windows.Forms.Button
    Friend WithEvents cmdAddFundRule As System.Windows.Forms.Button
    Friend WithEvents lblNewRule As System.Windows.Forms.Label
    Friend WithEvents cmdDeleteRule As System.Windows.Forms.Button
    Friend WithEvents cmdMoveCriteriaUp As System.Windows.Forms.Button
    Friend WithEvents cmdMoveCriteriaDown As System.Windows.Forms.Button
    Friend WithEvents colRuleText As System.Windows.Forms.ColumnHeader
    Friend WithEvents colSymbol As System.Windows.Forms.ColumnHeader
    Friend WithEvents colTimeframe As System.Windows.Forms.ColumnHeader
    Friend WithEvents colCount As System.Windows.Forms.ColumnHeader
    Friend WithEvents cmdEditRule As System.Windows.Forms.Button
    Friend WithEvents fraUpdateInterval As System.Windows.Forms.GroupBox
    Friend WithEvents btnApplyUpdateFrequency As System.Windows.Forms.Button
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents upDownUpdateIntervalMinutes As System.Windows.Forms.NumericUpDown
    Private mbUISetFromCode As Boolean
    Private components As System.ComponentModel.IContainer

End Class
