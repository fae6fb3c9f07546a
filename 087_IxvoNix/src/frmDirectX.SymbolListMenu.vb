' Holds the form's context-menu controls: a symbol-list popup with alert-deletion, group, symbol,
' watch-list and data-loading items, and a separate column popup with add and remove items. Each
' is a WithEvents field, so every Handles clause on the class naming it is bound to whatever
' instance the field currently holds. The fields stay Nothing until assigned, and an event raised
' before that reaches no handler.
Partial Public Class frmDirectX ' HYPERLINKS, POPUPS, MNU EVENTS
    Inherits ZenveLor.frmBase

    ' *******************************************************
    ' POPUP MENU
    ' *******************************************************
    Public WithEvents mnuPopupFL As ContextMenuStrip
    ' *******************************************************
    ' LEVEL ONE
    ' *******************************************************
    ''' <summary>
    ''' These are Public, so code outside this assembly can reach them, unlike the Friend plot items
    ''' above; narrowing their access can break such callers.
    ''' </summary>
    Public WithEvents mnuPopupAlertsDeleteAllUnacknowledged As ToolStripMenuItem
    ''' <summary>
    ''' Being Public, these fields can be reassigned from outside the class, and doing so moves the
    ''' Handles-bound handlers from the old item to the new one.
    ''' </summary>
    Public WithEvents mnuPopupAlertsDeleteAllAcknowledged As ToolStripMenuItem
    Public WithEvents mnuPopupAlertsDeleteAllWatchlistItems As ToolStripMenuItem
    ' ********************************************************************************
    ' LEVEL TWO
    ' ********************************************************************************
    Public WithEvents mnuRemoveGroupOrSymbol As ToolStripMenuItem
    Public WithEvents mnuPopupFindSymbol As ToolStripMenuItem
    Public WithEvents mnuPopupRenameGroup As ToolStripMenuItem
    Public WithEvents mnuPopupSeparator02 As ToolStripSeparator
    Public WithEvents mnuPopupAddGroup As ToolStripMenuItem
    Public WithEvents mnuPopupAddSymbol As ToolStripMenuItem
    Public WithEvents mnuPopupSeparator04 As ToolStripSeparator
    Public WithEvents mnuPopupAddToWatchList As ToolStripMenuItem
    ' ********************************************************************************
    Public WithEvents mnuPopupShowDataSource As ToolStripMenuItem
    Public WithEvents mnuPopupSeparator07 As ToolStripSeparator
    Public WithEvents mnuPopupLoadAllData As ToolStripMenuItem
    Public WithEvents mnuPopupReload As ToolStripMenuItem
    Public WithEvents mnuPopupReloadAllData As ToolStripMenuItem
    ' *******************************************************
    ' *******************************************************
#Region "COLUMNS"
    ' ****************************************
    Public WithEvents mnuPopupColumns As ContextMenuStrip
    ''' <summary>
    ''' These column items are declared apart from mnuPopupFL fields.
    ''' </summary>
    Public WithEvents mnuPopupColumnsAdd As ToolStripMenuItem
    Public WithEvents mnuPopupColumnsRemove As ToolStripMenuItem
#End Region
    ' *******************************************************
End Class
