' Handles the chart form's popup-menu commands for pasting symbols, alerts, sectors, groups,
' playback, positions, data reloads, chart book pages and leading indicators. Each handler
' forwards the click to a matching method on the shared modMain.goConverted object, so this part
' of the form keeps no state and does no work of its own. Each forwarded call sits in a Try whose
' Catch has a When filter: FilterNativeException receives Marshal.GetExceptionPointers() while the
' exception is still being dispatched, and strNativeInfo is passed to it. The exception is logged
' through LogError only when that filter returns True; otherwise it keeps propagating out of the
' click event.
Option Strict Off
Option Explicit On

Imports ZenveLor.modVTBase
Imports ZenveLor.modOTError
Imports ZenveLor.VT3DChart.mod3DChart
Imports System.Runtime.InteropServices

Imports ZenveLor.Interfaces.Risk
Imports ZenveLor.Interfaces.Risk.Objects
Imports ZenveLor.Interfaces.Risk.Factories



Partial Public Class frmDirectX
    Inherits ZenveLor.frmBase

    ''' <summary>
    ''' Pastes symbols into the current group. It is one of three paste handlers that share
    ''' mnuPopupFLPasteSymbolsClick and differ only in the enuPasteSymbolsAction value they pass.
    ''' </summary>
    Private Sub mnuPopulPasteSymbols_Click(sender As Object, e As EventArgs) Handles mnuPopupPasteSymbolsThisGroup.Click
        ' Starts empty so the log text in the Catch still concatenates to a valid string if the
        ' filter leaves it unchanged. The filter call is the only code here that receives it.
        Dim strNativeInfo As String = String.Empty
        Try
            ' enuCurrentGroup asks the shared paste routine to target the existing group rather
            ' than create one.
            modMain.goConverted.mnuPopupFLPasteSymbolsClick(ZenveLor.IVTMDIMain.enuPasteSymbolsAction.enuCurrentGroup)
        Catch exception As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
            ' Runs only when FilterNativeException returned True. The filter ran inside the When
            ' clause before the stack unwound, which is why GetExceptionPointers still referred to
            ' this exception. On entry to Catch, VB sets Err from the caught exception, so
            ' Err.Number and Err.Description describe it. The logged text is the managed stack
            ' trace, a blank line, a header line, then the native details.
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Same paste flow as the current-group handler, but requests that the pasted symbols go into a
    ''' new group.
    ''' </summary>
    Private Sub mnuPopupPasteSymbolsNewGroup_Click(sender As Object, e As EventArgs) Handles mnuPopupPasteSymbolsNewGroup.Click
        Dim strNativeInfo As String = String.Empty
        Try
            ' enuNewGroup is the only difference from the other two paste handlers.
            modMain.goConverted.mnuPopupFLPasteSymbolsClick(ZenveLor.IVTMDIMain.enuPasteSymbolsAction.enuNewGroup)
        Catch exception As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
            ' Same filter-then-log handling as every other handler here; a filter result of False
            ' skips this line and lets the exception escape the event.
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Third paste variant, which leaves the grouping decision to the shared routine through the
    ''' auto-group action.
    ''' </summary>
    Private Sub mnuPopupPasteSymbolsAutoGroup_Click(sender As Object, e As EventArgs) Handles mnuPopupPasteSymbolsAutoGroup.Click
        Dim strNativeInfo As String = String.Empty
        Try
            ' enuAutoGroup is passed; how the group is picked is decided entirely inside
            ' mnuPopupFLPasteSymbolsClick.
            modMain.goConverted.mnuPopupFLPasteSymbolsClick(ZenveLor.IVTMDIMain.enuPasteSymbolsAction.enuAutoGroup)
        Catch exception As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Public, so other code can call it directly as well as through the menu. It adds an alert by
    ''' delegating with a fixed argument.
    ''' </summary>
    Public Sub mnuPopupAddAlert_Click(eventSender As Object, eventArgs As EventArgs) Handles mnuPopupAddAlert.Click
        Dim strNativeInfo As String = String.Empty
        Try
            ' Always passes False; the meaning of that flag lives in mnuPopupAddAlertClick, and no
            ' path here passes True.
            modMain.goConverted.mnuPopupAddAlertClick(False)
        Catch exception As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the transform-multiplier edit through the shared object; this handler takes no input
    ''' from the click.
    ''' </summary>
    Public Sub mnuPopupEditTransformMultiplier_Click(eventSender As Object, eventArgs As EventArgs) Handles mnuPopupEditTransformMultiplier.Click
        Dim strNativeInfo As String = String.Empty
        Try
            modMain.goConverted.mnuPopupEditTransformMultiplierClick()
        Catch exception As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a sector; the sender and event arguments are not used, so the menu item alone selects
    ''' the action.
    ''' </summary>
    Private Sub mnuPopupAddSector_Click(sender As Object, e As EventArgs) Handles mnuPopupAddSector.Click
        Dim strNativeInfo As String = String.Empty
        Try

            modMain.goConverted.mnuPopupAddSectorClick()

        Catch exception As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Renames a sector through the shared object, with the same wrapping as the add and delete
    ''' handlers.
    ''' </summary>
    Private Sub mnuPopupRenameSector_Click(sender As Object, e As EventArgs) Handles mnuPopupRenameSector.Click
        Dim strNativeInfo As String = String.Empty
        Try

            modMain.goConverted.mnuPopupRenameSectorClick()

        Catch exception As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes a sector; any confirmation or selection check happens in mnuPopupDeleteSectorClick,
    ''' not here.
    ''' </summary>
    Private Sub mnuPopupDeleteSector_Click(sender As Object, e As EventArgs) Handles mnuPopupDeleteSector.Click
        Dim strNativeInfo As String = String.Empty
        Try

            modMain.goConverted.mnuPopupDeleteSectorClick()

        Catch exception As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Wired to the mnuPopupAddMarketScanGroup item despite its shorter handler name, and routes to
    ''' the market-scan group call.
    ''' </summary>
    Private Sub mnuPopupAddScanGroup_Click(sender As Object, e As EventArgs) Handles mnuPopupAddMarketScanGroup.Click
        Dim strNativeInfo As String = String.Empty
        Try

            modMain.goConverted.mnuPopupAddMarketScanGroupClick()

        Catch exception As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a correlated group by forwarding to the shared object.
    ''' </summary>
    Private Sub mnuPopupAddCorrelatedGroup_Click(sender As Object, e As EventArgs) Handles mnuPopupAddCorrelatedGroup.Click
        Dim strNativeInfo As String = String.Empty
        Try

            modMain.goConverted.mnuPopupAddCorrelatedGroupClick()

        Catch exception As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' The Handles clause names two menu items, so both run this same method. Because sender is
    ''' never inspected, the two items behave identically.
    ''' </summary>
    Private Sub mnuBuildETFGroupForSymbol_Click(sender As Object, e As EventArgs) Handles mnuBuildETFGroupForSymbol.Click, mnuBuildETFGroup.Click
        Dim strNativeInfo As String = String.Empty
        Try

            ' One call serves both menu items listed in the Handles clause.
            modMain.goConverted.mnuPopupBuildETFGroupClick()

        Catch exception As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Playback bookmarks command, forwarded unchanged.
    ''' </summary>
    Public Sub mnuPopupPlaybackBookmarks_Click(eventSender As Object, eventArgs As EventArgs) Handles mnuPopupPlaybackBookmarks.Click
        Dim strNativeInfo As String = String.Empty
        Try
            modMain.goConverted.mnuPopupPlaybackBookmarksClick()
        Catch exception As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Lab-mode playback command, forwarded unchanged.
    ''' </summary>
    Public Sub mnuPopupPlaybackLabmode_Click(eventSender As Object, eventArgs As EventArgs) Handles mnuPopupPlaybackLabmode.Click
        Dim strNativeInfo As String = String.Empty
        Try
            modMain.goConverted.mnuPopupPlaybackLabmodeClick()
        Catch exception As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Closes a position through the shared object; no position data is read on the form side.
    ''' </summary>
    Public Sub mnuPopupPositionsClosePosition_Click(eventSender As Object, eventArgs As EventArgs) Handles mnuPopupPositionsClosePosition.Click
        Dim strNativeInfo As String = String.Empty
        Try
            modMain.goConverted.mnuPopupPositionsClosePositionClick()
        Catch exception As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Shows position properties by forwarding the click.
    ''' </summary>
    Public Sub mnuPopupPositionsProperties_Click(eventSender As Object, eventArgs As EventArgs) Handles mnuPopupPositionsProperties.Click
        Dim strNativeInfo As String = String.Empty
        Try
            modMain.goConverted.mnuPopupPositionsPropertiesClick()
        Catch exception As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a chart book from positions through mnuPopupPositionsCreateChartBookClick.
    ''' </summary>
    Public Sub mnuPopupPositionsCreateChartBook_Click(eventSender As Object, eventArgs As EventArgs) Handles mnuPopupPositionsCreateChartBook.Click
        Dim strNativeInfo As String = String.Empty
        Try
            modMain.goConverted.mnuPopupPositionsCreateChartBookClick()
        Catch exception As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Edits an alert; this and the following alert handlers share the same wrapping and differ
    ''' only in the method they call.
    ''' </summary>
    Public Sub mnuPopupAlertsEdit_Click(eventSender As Object, eventArgs As EventArgs) Handles mnuPopupAlertsEdit.Click
        Dim strNativeInfo As String = String.Empty
        Try
            modMain.goConverted.mnuPopupAlertsEditClick()
        Catch exception As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes a single alert by forwarding the click.
    ''' </summary>
    Public Sub mnuPopupAlertsDelete_Click(eventSender As Object, eventArgs As EventArgs) Handles mnuPopupAlertsDelete.Click
        Dim strNativeInfo As String = String.Empty
        Try
            modMain.goConverted.mnuPopupAlertsDeleteClick()
        Catch exception As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes all alerts. The narrower delete-all variants further down each have their own
    ''' handler and callee.
    ''' </summary>
    Public Sub mnuPopupAlertsDeleteAll_Click(eventSender As Object, eventArgs As EventArgs) Handles mnuPopupAlertsDeleteAll.Click
        Dim strNativeInfo As String = String.Empty
        Try
            modMain.goConverted.mnuPopupAlertsDeleteAllClick()
        Catch exception As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Plots the alert's floating chart. The callee lacks the Click suffix but is invoked the same
    ''' way as the others.
    ''' </summary>
    Private Sub mnuPopupAlertsPlotFloatingChart_Click(sender As Object, e As EventArgs) Handles mnuPopupAlertsPlotFloatingChart.Click
        Dim strNativeInfo As String = String.Empty
        Try
            modMain.goConverted.mnuPopupAlertsPlotFloatingChart()
        Catch exception As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Loads all data through the shared object; whatever it runs is wrapped by the same filter and
    ''' log.
    ''' </summary>
    Public Sub mnuPopupLoadAllData_Click(eventSender As Object, eventArgs As EventArgs) Handles mnuPopupLoadAllData.Click
        Dim strNativeInfo As String = String.Empty
        Try

            modMain.goConverted.mnuPopupLoadAllDataClick()

        Catch exception As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes all watchlist items through a dedicated callee rather than a parameter on the
    ''' general delete-all.
    ''' </summary>
    Public Sub mnuPopupAlertsDeleteAllWatchlistItems_Click(eventSender As Object, eventArgs As EventArgs) Handles mnuPopupAlertsDeleteAllWatchlistItems.Click
        Dim strNativeInfo As String = String.Empty
        Try
            modMain.goConverted.mnuPopupAlertsDeleteAllWatchlistItemsClick()
        Catch exception As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes every fired alert. The Handles clause refers to the control with the lower-case
    ''' spelling mnupopupAlertsDeleteAllFired, which VB resolves regardless of case.
    ''' </summary>
    Public Sub mnuPopupAlertsDeleteAllFired_Click(eventSender As Object, eventArgs As EventArgs) Handles mnupopupAlertsDeleteAllFired.Click
        Dim strNativeInfo As String = String.Empty
        Try
            modMain.goConverted.mnuPopupAlertsDeleteAllFiredClick()
        Catch exception As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes all acknowledged alerts.
    ''' </summary>
    Public Sub mnuPopupAlertsDeleteAllAcknowledged_Click(eventSender As Object, eventArgs As EventArgs) Handles mnuPopupAlertsDeleteAllAcknowledged.Click
        Dim strNativeInfo As String = String.Empty
        Try
            modMain.goConverted.mnuPopupAlertsDeleteAllAcknowledgedClick()
        Catch exception As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes all unacknowledged alerts; together with the fired and acknowledged handlers it
    ''' gives each subset its own menu entry.
    ''' </summary>
    Public Sub mnuPopupAlertsDeleteAllUnacknowledged_Click(eventSender As Object, eventArgs As EventArgs) Handles mnuPopupAlertsDeleteAllUnacknowledged.Click
        Dim strNativeInfo As String = String.Empty
        Try
            modMain.goConverted.mnuPopupAlertsDeleteAllUnacknowledgedClick()
        Catch exception As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Reload command, forwarded to mnuPopupReloadClick.
    ''' </summary>
    Public Sub mnuPopupReload_Click(eventSender As Object, eventArgs As EventArgs) Handles mnuPopupReload.Click
        Dim strNativeInfo As String = String.Empty
        Try
            modMain.goConverted.mnuPopupReloadClick()
        Catch exception As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Reloads all data; kept separate from the plain reload handler above and routed to its own
    ''' callee.
    ''' </summary>
    Public Sub mnuPopupReloadAllData_Click(eventSender As Object, eventArgs As EventArgs) Handles mnuPopupReloadAllData.Click
        Dim strNativeInfo As String = String.Empty
        Try

            modMain.goConverted.mnuPopupReloadAllDataClick()

        Catch exception As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Creates a new leading-indicator clock.
    ''' </summary>
    Private Sub mnuPopupLeadingIndicatorNewClock_Click(sender As Object, e As EventArgs) Handles mnuPopupLeadingIndicatorNewClock.Click
        Dim strNativeInfo As String = String.Empty
        Try

            ' Checks goConverted before calling, so when it is Nothing the click does nothing.
            ' Handlers without this check would raise NullReferenceException instead, and that
            ' exception would pass through the same filter.
            If modMain.goConverted IsNot Nothing Then modMain.goConverted.mnuPopupLeadingIndicatorNewClockClick()

        Catch exception As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a new chart book page; like the new-clock handler, it is guarded against a missing
    ''' shared object.
    ''' </summary>
    Private Sub mnuPopupChartBookNewPage_Click(sender As Object, e As EventArgs) Handles mnuPopupChartBookNewPage.Click
        Dim strNativeInfo As String = String.Empty
        Try

            ' The single-line If skips the call when goConverted is Nothing, leaving the Catch
            ' unreached on that path.
            If modMain.goConverted IsNot Nothing Then modMain.goConverted.mnuPopupChartBookNewPageClick()

        Catch exception As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Opens leading-indicator properties. Unlike the new-clock handler, it calls goConverted
    ''' without a Nothing check.
    ''' </summary>
    Public Sub mnuPopupLeadingIndicatorProperties_Click(eventSender As Object, eventArgs As EventArgs) Handles mnuPopupLeadingIndicatorProperties.Click
        Dim strNativeInfo As String = String.Empty
        Try

            modMain.goConverted.mnuPopupLeadingIndicatorPropertiesClick()

        Catch exception As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Enables a leading indicator through the shared object.
    ''' </summary>
    Public Sub mnuPopupLeadingIndicatorEnable_Click(eventSender As Object, eventArgs As EventArgs) Handles mnuPopupLeadingIndicatorEnable.Click
        Dim strNativeInfo As String = String.Empty
        Try

            modMain.goConverted.mnuPopupLeadingIndicatorEnableClick()

        Catch exception As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Silences a leading indicator through the shared object.
    ''' </summary>
    Public Sub mnuPopupLeadingIndicatorSilence_Click(eventSender As Object, eventArgs As EventArgs) Handles mnuPopupLeadingIndicatorSilence.Click
        Dim strNativeInfo As String = String.Empty
        Try

            modMain.goConverted.mnuPopupLeadingIndicatorSilenceClick()

        Catch exception As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Enables all leading indicators in one call; the per-indicator enable above has its own
    ''' callee.
    ''' </summary>
    Private Sub mnuPopupLeadingIndicatorEnableAll_Click(sender As Object, e As EventArgs) Handles mnuPopupLeadingIndicatorEnableAll.Click
        Dim strNativeInfo As String = String.Empty
        Try

            modMain.goConverted.mnuPopupLeadingIndicatorEnableAllClick()

        Catch exception As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
            ' The last handler logs in the same format as the rest, so every entry from this menu
            ' set carries both the managed and the native stack information.
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, True)
        End Try
    End Sub

  End Class
