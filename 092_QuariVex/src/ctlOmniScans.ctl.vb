' Declares the state behind a tree-based scan and list editor control exposed to COM: two public
' events, two private window message identifiers, references to the current folder and list tree
' nodes, splitter sizing values, status flags, the selected timeframe and its filter settings, a
' mutex, and the designer's panels, buttons, labels and context menus. The PostMessage import lets
' the control place messages in a window's queue without waiting for them to be handled.
Option Strict Off
Option Explicit On

Imports VTNDSServices110.ListMaintenance
Imports VTVBA110.frmFormulaBuilder

<ComClass("537B437B-089E-433A-8450-8820500F8B8B", "3BE21EC9-CC3C-48AF-8DC7-8C89E1EC57B7", "AE341FD7-C903-4026-A6B0-58D613119CF9")>
Partial Public Class ctlOmniScans
    Inherits ZenveLor.ctlVB6UserControlBase

    ''' <summary>
    ''' Because of the ComClass attribute, these events are exposed to COM clients, and their
    ''' delegate types fix the arguments each handler receives.
    ''' </summary>
    Public Event CopySymbolsToList As CopySymbolsToListEventHandler
    Public Event ListRecompile As ListRecompileEventHandler

    'folder events


    Private Const WM_APP As Integer = &H8000
    ''' <summary>
    ''' WM_APP is 32768, so OS_RENAME_LIST is 32769 and OS_ADDNEW_LIST is 32770; values from WM_APP
    ''' upward are set aside by Windows for an application's private messages, so they do not clash
    ''' with system messages.
    ''' </summary>
    Private Const OS_RENAME_LIST As Integer = WM_APP + 1
    Private Const OS_ADDNEW_LIST As Integer = WM_APP + 2

    ''' <summary>
    ''' Both node fields are Nothing until a node is assigned, so any code that reads them must
    ''' allow for that case.
    ''' </summary>
    Private mnodCurrentFolderNode As System.Windows.Forms.TreeNode
    Private mnodCurrentListNode As System.Windows.Forms.TreeNode
    Private masFundamentalFields As System.Collections.ArrayList

    'these values are used by the splitters
    'to determine how big the regions will be while resizing
    Private mnTreeViewMinWidth As Integer
    ''' <summary>
    ''' The proportions are Double fractions of the available width, while the minimum widths are
    ''' pixel counts that a region is not meant to shrink below.
    ''' </summary>
    Private mdblTreeViewWidthProportion As Double
    Private mnTabListDefinitionMinWidth As Integer
    Private mdblTabCriteriaWidthProportion As Double
    ''' <summary>
    ''' These Boolean flags start as False, so until code sets them the control counts as not
    ''' initialized, not processing and not positioned.
    ''' </summary>
    Private mbCriteriaRuleUpdating As Boolean
    Private mbIsInitialized As Boolean
    Private mbIsProcessing As Boolean
    Private mbPositionInitialized As Boolean

    Private moSelectedTimeframe As VelnoMex.CPeriod
    ''' <summary>
    ''' The selected period is paired with a filter kind and a strict flag, which together decide
    ''' how the timeframe choice is matched.
    ''' </summary>
    Private mnTimeframeFilter As enuTimeframeFilter
    Private mbStrictTimeframeFilter As Boolean

    Private mbVisible As Boolean

    Friend WithEvents pnlSortValue As System.Windows.Forms.Panel
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents cmdSortTechnical As System.Windows.Forms.Button
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents cmdClear As System.Windows.Forms.Button
    Friend WithEvents cmdReset As System.Windows.Forms.Button
    Friend WithEvents pnlUpdateFrequency As System.Windows.Forms.Panel
    Friend WithEvents fraUpdateInterval As System.Windows.Forms.GroupBox
    Friend WithEvents lblUpdateMinute As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label

    ''' <summary>
    ''' A Mutex is owned by the thread that acquires it, so it must be released on that same thread.
    ''' </summary>
    Private moOmniScanUILock As System.Threading.Mutex

    ''' <summary>
    ''' This is the designer's container, which holds components so they can be disposed together
    ''' with the control.
    ''' </summary>
    Private components As System.ComponentModel.IContainer

    Friend WithEvents ctlRangeFinder As ctlRangeFinder
    Friend WithEvents pnlListDefinition As System.Windows.Forms.Panel
    Friend WithEvents splListSplitter As System.Windows.Forms.Splitter
    Friend WithEvents mnuStartLists As System.Windows.Forms.ContextMenu
    Friend WithEvents mnuCriteriaRules As System.Windows.Forms.ContextMenu
    Friend WithEvents MenuItem5 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuAddCriteriaRule As System.Windows.Forms.MenuItem
    Friend WithEvents mnuDeleteCriteriaRule As System.Windows.Forms.MenuItem
    Friend WithEvents mnuMoveCriteriaRuleUp As System.Windows.Forms.MenuItem
    Friend WithEvents mnuMoveCriteriaRuleDown As System.Windows.Forms.MenuItem
    Friend WithEvents mnuAddFundamentalRangeRule As System.Windows.Forms.MenuItem
    Friend WithEvents mnuAddTechFormulaRule As System.Windows.Forms.MenuItem
    Friend WithEvents Splitter1 As System.Windows.Forms.Splitter
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList

    Friend WithEvents mnuFolder_NewFolder As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFolder_DeleteFolder As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFolder_RenameFolder As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem8 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSeparator2 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEditCriteriaRule As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem1 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuList_ListMaintenance As System.Windows.Forms.MenuItem
    Friend WithEvents mnuList_BackupLists As System.Windows.Forms.MenuItem
    Friend WithEvents mnuList_RestoreLists As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem2 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFolder_ListMaintenance As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFolder_BackupLists As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFolder_RestoreLists As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem7 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuList_AddScanList As System.Windows.Forms.MenuItem
    Friend WithEvents mnuList_AddStaticList As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFolder_AddScanList As System.Windows.Forms.MenuItem

    ''' <summary>
    ''' Bound to the ANSI entry point PostMessageA; the parameter named Int32 carries lParam.
    ''' </summary>
    Private Declare Ansi Function PostMessage Lib "user32" Alias "PostMessageA" (ByVal hWnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal Int32 As Integer) As Long

End Class
