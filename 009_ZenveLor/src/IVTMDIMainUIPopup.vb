''' <summary>
''' Declares the popup side of the MDI window: each Popup method shows one context menu, and the
''' Visible, Enabled and Checked properties let the caller shape individual items. PopupAlertsMenu
''' is the only one that receives item states as arguments; the others take none, so any item state
''' for them is set through the properties. The clicks themselves arrive through IVTMDIMain's
''' mnuPopup methods.
''' </summary>
<System.Runtime.InteropServices.Guid("5CF477E1-17AB-4795-B825-2ACC8AD1EF0F")> _
Public Interface IVTMDIMainUIPopup

   'Popup menus
   Sub PopupAlertsMenu(ByVal bDeleteEnabled As Boolean, ByVal bDeleteAllVisible As Boolean, ByVal bDeleteAllEnabled As Boolean, ByVal bDeleteAllAcknowledgedVisible As Boolean, ByVal bDeleteAllAcknowledgedEnabled As Boolean, ByVal bDeleteAllUnAcknowledgedVisible As Boolean, ByVal bDeleteAllUnAcknowledgedEnabled As Boolean, ByVal bDeleteAllWatchlistItemsVisible As Boolean, ByVal bDeleteAllWatchlistItemsEnabled As Boolean)
   Sub PopupTransformMultiplierMenu()
   Sub PopupPositionsMenu()
   Sub PopupPlaybackMenu()
   Sub PopupFLMenu()
   Sub PopupColumnsMenu()
   Sub PopupChartBookMenu()
   Sub PopupLeadingIndicatorMenu()

   'Menu
   Property mnuPopupVisible() As Boolean
   Property mnuPopupColumnsVisible() As Boolean
   Property mnuPopupPlotVisible() As Boolean
   Property mnuPopupAddOptionsVisible() As Boolean
   Property mnuPopupAddToWatchListVisible() As Boolean
   Property mnuPopupAddAlertVisible() As Boolean
   Property mnuPopupRenameGroupVisible() As Boolean
   Property mnuPopupRemoveSymbolVisible() As Boolean
   Property mnuPopupBuildGroupForSymbolVisible() As Boolean
   Property mnuPopupShowDataSourceVisible() As Boolean
   Property mnuPopupReloadDataVisible() As Boolean
   Property mnuPopupTradeBasketVisible() As Boolean
   Property mnuPopupPositionsClosePositionVisible() As Boolean
   Property mnuPopupPasteSymbolsThisGroupVisible() As Boolean
   Property mnuPopupAlertsVisible() As Boolean
   Property mnuPopupChartBookVisible() As Boolean
   Property mnuPopupLeadingIndicatorVisible() As Boolean
   Property mnuPopupPlaybackVisible() As Boolean
   Property mnuPopupTransformMultiplierVisible() As Boolean
   Property mnuPopupDeleteSectorVisible() As Boolean
   Property mnuPopupRenameSectorVisible() As Boolean
   Property mnuPopupPositionsVisible() As Boolean
   Property mnuPopupPlaybackLabmodeChecked() As Boolean
   Property mnuPopupPlaybackSeparator2Visible() As Boolean
   Property mnuPopupPlaybackLabmodeVisible() As Boolean
   Property mnuPopupAddToWatchListEnabled() As Boolean
   Property mnuPopupRenameGroupEnabled() As Boolean
   Property mnuPopupViewOptionChainEnabled() As Boolean
   ''' <summary>
   ''' VB names are case-insensitive, so implementers match mnuPopupAddoptionsEnabled and
   ''' mnuPopupAddOptionsVisible whatever case they use.
   ''' </summary>
   Property mnuPopupAddoptionsEnabled() As Boolean
   Property mnuPopupTradeBasketEnabled() As Boolean
   Property mnuPopupLeadingIndicatorEnableEnabled() As Boolean
   Property mnuPopupLeadingIndicatorSilenceEnabled() As Boolean
   Property mnuPopupLeadingIndicatorEnableAllEnabled() As Boolean
   Property mnuPopupLeadingIndicatorSilenceAllEnabled() As Boolean
   Property mnuPopupLeadingIndicatorPropertiesEnabled() As Boolean
   Property mnuPopupLeadingIndicatorRemoveClockEnabled() As Boolean
   Property mnuPopupLeadingIndicatorEnableChecked() As Boolean
   Property mnuPopupLeadingIndicatorEnableAllChecked() As Boolean
   Property mnuPopupLeadingIndicatorEnableGeometryServerVisible() As Boolean
   Property mnuPopupLeadingIndicatorDisableGeometryServerVisible() As Boolean
   Property mnuPopupChartBookRenameEnabled() As Boolean
   Property mnuPopupChartBookDeleteEnabled() As Boolean
   Property mnuPopupChartBookCopyLayoutEnabled() As Boolean
   Property mnuPopupPositionsPlotAllFloatingChartsVisible() As Boolean
   'The click of a leading-indicator clock item added at run time (its Tag is the map):
   Sub mnuPopupLeadingIndicatorAddClock_Click(ByVal sender As System.Object, ByVal eventArgs As System.EventArgs)

End Interface
