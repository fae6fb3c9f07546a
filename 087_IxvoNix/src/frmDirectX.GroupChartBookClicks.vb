' Routes each context-menu click on this form to a matching method on goConverted, which does the
' real work. The menus cover leading-indicator clocks and the geometry server, playback, alerts,
' groups and watch lists, option chains and baskets, chart books, and navigation columns. Every
' handler follows one pattern. A local string starts empty, the call runs inside Try, and an
' exception filter that calls FilterNativeException with Marshal.GetExceptionPointers() decides
' whether the Catch runs. Filters run before the stack unwinds, so the exception pointers are read
' while the faulting context is still current. A caught exception goes to LogError; one the filter
' rejects leaves the handler. No handler keeps state between calls.
Option Explicit On
Option Strict On

#Region "Imports"

Imports System.Runtime.InteropServices

Imports IxvoNix.modMain

Imports ZenveLor.DirectX
Imports ZenveLor.DirectX.StudyHelperLegacy
Imports ZenveLor.DirectX.StudyHelpers
Imports ZenveLor.enumGDI
Imports ZenveLor.gxGDIPlus
Imports ZenveLor.enumCursor
Imports ZenveLor.enumTool
Imports ZenveLor.frmBase
Imports ZenveLor.modDeclares
Imports ZenveLor.modDTUtils

Imports ZenveLor.modOTError
Imports ZenveLor.modSto
Imports ZenveLor.modTextUtility110
Imports ZenveLor.modUtilsPrinting110
Imports ZenveLor.modVTDeclares

Imports VelnoMex.modUtilities
Imports ZenveLor.modVTGDI
Imports ZenveLor.Widgets.GDIPlus.Rectangles
Imports VelnoMex.modVTGDI.enumGDIPlus
Imports VelnoMex.modVTGDI.gxGDIPlus
Imports VelnoMex.modWinProcs
Imports IxvoNix.modDirectXStudies
Imports ZenveLor
Imports ZenveLor.clsPortfolioManager
Imports ZenveLor.clsSymbol
Imports ZenveLor.modIDE

#End Region

Partial Public Class frmDirectX
	Inherits ZenveLor.frmBase
	Implements ZenveLor.IVTMDIMainUIPopup


#Region "Leading Indicator Popup Menu handling"
	''' <summary>
	''' Handles binds this routine to the Silence All item's Click event, so renaming that menu item
	''' means editing this clause too. Sender and e are ignored because the target takes no
	''' arguments.
	''' </summary>
	Private Sub mnuPopupLeadingIndicatorSilenceAll_Click _
		(ByVal sender As System.Object, ByVal e As System.EventArgs) _
			Handles mnuPopupLeadingIndicatorSilenceAll.Click

		' Declared before Try and local to this call, so whatever FilterNativeException leaves in
		' it is still in scope inside the Catch and is never shared with another click.
		Dim strNativeException As String = String.Empty
		' Everything the click does happens inside this Try. An exception the filter accepts is
		' logged and swallowed, so the Click event returns normally. One the filter rejects is not
		' caught here and travels on to whatever raised the event.
		Try
			goConverted.mnuPopupLeadingIndicatorSilenceAllClick()
		Catch ex As Exception When FilterNativeException(
				Marshal.GetExceptionPointers(), strNativeException)
			' VB fills Err from the caught exception on entry to Catch, which is why Err.Number
			' and Err.Description describe ex. The detail text is built as, for example, stack
			' trace S, then a blank line, then the heading line, then native text N.
			LogError(ex, Err.Number, Err.Description,
				ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf _
				& strNativeException, True)
		End Try
	End Sub

	''' <summary>
	''' This routine has no Handles clause. It is the form's implementation of the IVTMDIMainUIPopup
	''' member, so it runs for whatever item the interface's caller connects to it rather than for
	''' one fixed menu item.
	''' </summary>
	Public Sub mnuPopupLeadingIndicatorAddClock_Click _
		(ByVal sender As System.Object, ByVal eventArgs As System.EventArgs) _
			Implements ZenveLor.IVTMDIMainUIPopup.mnuPopupLeadingIndicatorAddClock_Click

		Dim strNativeException As String = String.Empty
		Try
			' The casts sit inside Try. A sender that is not a ToolStripItem, or a Tag that cannot
			' convert to String, throws into the same filter and log path. A Tag of Nothing
			' converts to Nothing rather than failing.
			Dim mnu As ToolStripItem = CType(sender, ToolStripItem),
					strIndSetupName As String = CType(mnu.Tag, String)

			' The item's Tag supplies the indicator setup name, so one handler can serve several
			' entries. For example, items tagged "A" and "B" reach this same call with different
			' names.
			goConverted.mnuPopupLeadingIndicatorAddClockClick(strIndSetupName)
		Catch ex As Exception When FilterNativeException(
				Marshal.GetExceptionPointers(), strNativeException)
			LogError(ex, Err.Number, Err.Description,
				ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf _
				& strNativeException, True)
		End Try

	End Sub

	''' <summary>
	''' Unlike Add Clock, this passes no name, so which clock goes is decided inside goConverted and
	''' not from the clicked item.
	''' </summary>
	Public Sub mnuPopupLeadingIndicatorRemoveClock_Click _
		(eventSender As Object, eventArgs As EventArgs) _
			Handles mnuPopupLeadingIndicatorRemoveClock.Click

		Dim strNativeException As String = String.Empty
		Try
			goConverted.mnuPopupLeadingIndicatorRemoveClockClick()
		Catch ex As Exception When FilterNativeException(
				Marshal.GetExceptionPointers(), strNativeException)
			LogError(ex, Err.Number, Err.Description,
				ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf _
				& strNativeException, True)
		End Try

	End Sub

	''' <summary>
	''' Enable and disable are separate items with separate targets. This handler only forwards the
	''' click and does not check whether the server is already on.
	''' </summary>
	Public Sub mnuPopupLeadingIndicatorEnableGeometryServer_Click _
		(eventSender As Object, eventArgs As EventArgs) _
			Handles mnuPopupLeadingIndicatorEnableGeometryServer.Click

		Dim strNativeException As String = String.Empty
		Try
			goConverted.mnuPopupLeadingIndicatorEnableGeometryServerClick()
		Catch ex As Exception When FilterNativeException(
				Marshal.GetExceptionPointers(), strNativeException)
			LogError(ex, Err.Number, Err.Description,
				ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf _
				& strNativeException, True)
		End Try
	End Sub

	''' <summary>
	''' Mirror of the enable handler. Neither handler changes the menu items' visibility or checked
	''' state, so any such update must come from the target.
	''' </summary>
	Public Sub mnuPopupLeadingIndicatorDisableGeometryServer_Click _
		(eventSender As Object, eventArgs As EventArgs) _
			Handles mnuPopupLeadingIndicatorDisableGeometryServer.Click

		Dim strNativeException As String = String.Empty
		Try
			goConverted.mnuPopupLeadingIndicatorDisableGeometryServerClick()
		Catch ex As Exception When FilterNativeException(
				Marshal.GetExceptionPointers(), strNativeException)
			LogError(ex, Err.Number, Err.Description,
				ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf _
				& strNativeException, True)
		End Try
	End Sub

	''' <summary>
	''' Each playback item (Properties, Pause, Play, Stop) maps one-to-one onto an argument-free
	''' goConverted method, so playback state is held entirely outside this form file.
	''' </summary>
	Public Sub mnuPopupPlaybackProperties_Click _
		(eventSender As Object, eventArgs As EventArgs) _
			Handles mnuPopupPlaybackProperties.Click

		Dim strNativeException As String = String.Empty
		Try
			goConverted.mnuPopupPlaybackPropertiesClick()
		Catch ex As Exception When FilterNativeException(
				Marshal.GetExceptionPointers(), strNativeException)
			LogError(ex, Err.Number, Err.Description,
				ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf _
				& strNativeException, True)
		End Try
	End Sub

	''' <summary>
	''' Pause is forwarded as is. Nothing here guards against pausing when playback is already
	''' stopped, so that rule belongs to the target.
	''' </summary>
	Public Sub mnuPopupPlaybackPause_Click _
		(eventSender As Object, eventArgs As EventArgs) _
			Handles mnuPopupPlaybackPause.Click

		Dim strNativeException As String = String.Empty
		Try
			goConverted.mnuPopupPlaybackPauseClick()
		Catch ex As Exception When FilterNativeException(
				Marshal.GetExceptionPointers(), strNativeException)
			LogError(ex, Err.Number, Err.Description,
				ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf _
				& strNativeException, True)
		End Try
	End Sub

	''' <summary>
	''' Play, Pause and Stop each get their own handler instead of a shared toggle, which keeps each
	''' menu item's meaning fixed regardless of current playback state.
	''' </summary>
	Public Sub mnuPopupPlaybackPlay_Click _
		(eventSender As Object, eventArgs As EventArgs) _
			Handles mnuPopupPlaybackPlay.Click

		Dim strNativeException As String = String.Empty
		Try
			goConverted.mnuPopupPlaybackPlayClick()
		Catch ex As Exception When FilterNativeException(
				Marshal.GetExceptionPointers(), strNativeException)
			LogError(ex, Err.Number, Err.Description,
				ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf _
				& strNativeException, True)
		End Try
	End Sub

	''' <summary>
	''' Stop forwards like Play and Pause, and an exception raised while stopping is logged the same
	''' way, leaving the form open.
	''' </summary>
	Public Sub mnuPopupPlaybackStop_Click _
		(eventSender As Object, eventArgs As EventArgs) _
			Handles mnuPopupPlaybackStop.Click

		Dim strNativeException As String = String.Empty
		Try
			goConverted.mnuPopupPlaybackStopClick()
		Catch ex As Exception When FilterNativeException(
				Marshal.GetExceptionPointers(), strNativeException)
			LogError(ex, Err.Number, Err.Description,
				ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf _
				& strNativeException, True)
		End Try
	End Sub

	''' <summary>
	''' The FL prefix exists only on the menu item. The target is the shared mnuPopupAddAlertClick,
	''' called with True; this and Add Clock are the only handlers here that pass an argument.
	''' </summary>
	Private Sub mnuPopupFLAddAlert_Click _
		(sender As Object, e As EventArgs) _
			Handles mnuPopupFLAddAlert.Click

		Dim strNativeException As String = String.Empty
		Try
			goConverted.mnuPopupAddAlertClick(True)
		Catch ex As Exception When FilterNativeException(
				Marshal.GetExceptionPointers(), strNativeException)
			LogError(ex, Err.Number, Err.Description,
				ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf _
				& strNativeException, True)
		End Try
	End Sub
#End Region

	''' <summary>
	''' These handlers sit outside the region but follow the same forwarding pattern. Each target is
	''' usually the menu name plus Click, with exceptions noted where they occur.
	''' </summary>
	Public Sub mnuPopupAddGroup_Click _
		(eventSender As Object, eventArgs As EventArgs) _
			Handles mnuPopupAddGroup.Click

		Dim strNativeException As String = String.Empty
		Try
			goConverted.mnuPopupAddGroupClick()
		Catch ex As Exception When FilterNativeException(
				Marshal.GetExceptionPointers(), strNativeException)
			LogError(ex, Err.Number, Err.Description,
				ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf _
				& strNativeException, True)
		End Try
	End Sub

	Public Sub mnuPopupAddOptionGroup_Click _
		(eventSender As Object, eventArgs As EventArgs) _
			Handles mnuPopupAddOptionGroup.Click

		Dim strNativeException As String = String.Empty
		Try
			' The target is spelled mnuPopupAddoptionGroupClick. VB names are case-insensitive, so
			' this binds to that member, but a case-sensitive text search for AddOptionGroupClick
			' will miss it.
			goConverted.mnuPopupAddoptionGroupClick()
		Catch ex As Exception When FilterNativeException(
				Marshal.GetExceptionPointers(), strNativeException)
			LogError(ex, Err.Number, Err.Description,
				ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf _
				& strNativeException, True)
		End Try
	End Sub

	Public Sub mnuPopupAddToWatchList_Click _
		(eventSender As Object, eventArgs As EventArgs) _
			Handles mnuPopupAddToWatchList.Click

		Dim strNativeException As String = String.Empty
		Try
			' Nothing is read from sender, so what gets added to the watch list is decided inside
			' goConverted.
			goConverted.mnuPopupAddToWatchListClick()
		Catch ex As Exception When FilterNativeException(
				Marshal.GetExceptionPointers(), strNativeException)
			LogError(ex, Err.Number, Err.Description,
				ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf _
				& strNativeException, True)
		End Try
	End Sub

	Public Sub mnuPopupRenameGroup_Click _
		(eventSender As Object, eventArgs As EventArgs) _
			Handles mnuPopupRenameGroup.Click

		Dim strNativeException As String = String.Empty
		Try
			' Rename takes no new name here, so any prompt for it and any check for duplicate or
			' empty names belongs to the target.
			goConverted.mnuPopupRenameGroupClick()
		Catch ex As Exception When FilterNativeException(
				Marshal.GetExceptionPointers(), strNativeException)
			LogError(ex, Err.Number, Err.Description,
				ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf _
				& strNativeException, True)
		End Try
	End Sub

	Public Sub mnuPopupShowDataSource_Click _
		(eventSender As Object, eventArgs As EventArgs) _
			Handles mnuPopupShowDataSource.Click

		Dim strNativeException As String = String.Empty
		Try
			' Forwarded without arguments. The data source shown depends on what goConverted
			' currently has selected, not on this click.
			goConverted.mnuPopupShowDataSourceClick()
		Catch ex As Exception When FilterNativeException(
				Marshal.GetExceptionPointers(), strNativeException)
			LogError(ex, Err.Number, Err.Description,
				ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf _
				& strNativeException, True)
		End Try
	End Sub

	Private Sub mnuPopupViewOptionChain_Click _
		(sender As Object, e As EventArgs) _
			Handles mnuPopupViewOptionChain.Click

		Dim strNativeException As String = String.Empty
		Try
			' Private, like the other handlers with sender and e parameters. Access does not
			' affect Handles wiring, which works from inside the class.
			goConverted.mnuPopupViewOptionChainClick()
		Catch ex As Exception When FilterNativeException(
				Marshal.GetExceptionPointers(), strNativeException)
			LogError(ex, Err.Number, Err.Description,
				ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf _
				& strNativeException, True)
		End Try
	End Sub

	Private Sub mnuPopupTradeBasket_Click _
		(sender As Object, e As EventArgs) _
			Handles mnuPopupTradeBasket.Click

		Dim strNativeException As String = String.Empty
		Try
			' Trade Basket and Close Basket are separate items, and this one forwards to
			' mnuPopupTradeBasketClick with no basket argument.
			goConverted.mnuPopupTradeBasketClick()
		Catch ex As Exception When FilterNativeException(
				Marshal.GetExceptionPointers(), strNativeException)
			LogError(ex, Err.Number, Err.Description,
				ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf _
				& strNativeException, True)
		End Try
	End Sub

	Private Sub mnuPopupCloseBasket_Click _
		(sender As Object, e As EventArgs) _
			Handles mnuPopupCloseBasket.Click

		Dim strNativeException As String = String.Empty
		Try
			' The menu item is CloseBasket, but the target is mnuPopupCloseBasketPositionsClick.
			' Search for that name when tracing what Close Basket does.
			goConverted.mnuPopupCloseBasketPositionsClick()
		Catch ex As Exception When FilterNativeException(
				Marshal.GetExceptionPointers(), strNativeException)
			LogError(ex, Err.Number, Err.Description,
				ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf _
				& strNativeException, True)
		End Try
	End Sub

	Public Sub mnuPopupFindSymbol_Click _
		(eventSender As Object, eventArgs As EventArgs) _
			Handles mnuPopupFindSymbol.Click

		Dim strNativeException As String = String.Empty
		Try
			' The symbol search is started by the target. A failure there, such as a dialog error,
			' surfaces as an exception into the shared log path.
			goConverted.mnuPopupFindSymbolClick()
		Catch ex As Exception When FilterNativeException(
				Marshal.GetExceptionPointers(), strNativeException)
			LogError(ex, Err.Number, Err.Description,
				ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf _
				& strNativeException, True)
		End Try
	End Sub

	Public Sub mnuRemoveGroupOrSymbol_Click _
		(eventSender As Object, eventArgs As EventArgs) _
			Handles mnuRemoveGroupOrSymbol.Click

		Dim strNativeException As String = String.Empty
		Try
			' One item covers both groups and symbols. Which of the two is removed is decided by
			' goConverted, since the handler passes no selection.
			goConverted.mnuRemoveGroupOrSymbolClick()
		Catch ex As Exception When FilterNativeException(
				Marshal.GetExceptionPointers(), strNativeException)
			LogError(ex, Err.Number, Err.Description,
				ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf _
				& strNativeException, True)
		End Try
	End Sub

	Private Sub mnuAddCorrelatedGroup_Click _
		(sender As Object, e As EventArgs) _
			Handles mnuAddCorrelatedGroup.Click

		Dim strNativeException As String = String.Empty
		Try
			' The item name lacks the Popup prefix, but the target has it:
			' mnuPopupAddCorrelatedGroupClick.
			goConverted.mnuPopupAddCorrelatedGroupClick()
		Catch ex As Exception When FilterNativeException(
				Marshal.GetExceptionPointers(), strNativeException)
			LogError(ex, Err.Number, Err.Description,
				ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf _
				& strNativeException, True)
		End Try
	End Sub

	Private Sub mnuAddMarketScansGroup_Click _
		(sender As Object, e As EventArgs) _
			Handles mnuAddMarketScansGroup.Click

		Dim strNativeException As String = String.Empty
		Try
			' The item says MarketScans and the target says MarketScan (singular), so search for
			' the target name exactly.
			goConverted.mnuPopupAddMarketScanGroupClick()
		Catch ex As Exception When FilterNativeException(
				Marshal.GetExceptionPointers(), strNativeException)
			LogError(ex, Err.Number, Err.Description,
				ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf _
				& strNativeException, True)
		End Try
	End Sub

	Public Sub mnuPopupChartBookAdd_Click _
		(eventSender As Object, eventArgs As EventArgs) _
			Handles mnuPopupChartBookAdd.Click

		Dim strNativeException As String = String.Empty
		Try
			' The chart book actions (Add, Delete, Copy Layout, Rename, Print) all forward with no
			' arguments, so the chart book acted on is chosen inside goConverted.
			goConverted.mnuPopupChartBookAddClick()
		Catch ex As Exception When FilterNativeException(
				Marshal.GetExceptionPointers(), strNativeException)
			LogError(ex, Err.Number, Err.Description,
				ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf _
				& strNativeException, True)
		End Try
	End Sub

	Public Sub mnuPopupChartBookDelete_Click _
		(eventSender As Object, eventArgs As EventArgs) _
			Handles mnuPopupChartBookDelete.Click

		Dim strNativeException As String = String.Empty
		Try
			' Delete is not confirmed in this handler, so any confirmation step must live in the
			' target.
			goConverted.mnuPopupChartBookDeleteClick()
		Catch ex As Exception When FilterNativeException(
				Marshal.GetExceptionPointers(), strNativeException)
			LogError(ex, Err.Number, Err.Description,
				ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf _
				& strNativeException, True)
		End Try
	End Sub

	Public Sub mnuPopupChartBookCopyLayout_Click _
		(eventSender As Object, eventArgs As EventArgs) _
			Handles mnuPopupChartBookCopyLayout.Click

		Dim strNativeException As String = String.Empty
		Try
			' Copy Layout passes no source or destination, so both are settled by goConverted.
			goConverted.mnuPopupChartBookCopyLayoutClick()
		Catch ex As Exception When FilterNativeException(
				Marshal.GetExceptionPointers(), strNativeException)
			LogError(ex, Err.Number, Err.Description,
				ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf _
				& strNativeException, True)
		End Try
	End Sub

	Public Sub mnuPopupChartBookRename_Click _
		(eventSender As Object, eventArgs As EventArgs) _
			Handles mnuPopupChartBookRename.Click

		Dim strNativeException As String = String.Empty
		Try
			' Like group rename, any name entry and validation happen in the target, not here.
			goConverted.mnuPopupChartBookRenameClick()
		Catch ex As Exception When FilterNativeException(
				Marshal.GetExceptionPointers(), strNativeException)
			LogError(ex, Err.Number, Err.Description,
				ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf _
				& strNativeException, True)
		End Try
	End Sub

	Public Sub mnuPopupChartBookPrint_Click _
		(eventSender As Object, eventArgs As EventArgs) _
			Handles mnuPopupChartBookPrint.Click

		Dim strNativeException As String = String.Empty
		Try
			' A printing exception reaches the same filter. If it is accepted it is only logged,
			' so the user sees no message from this handler.
			goConverted.mnuPopupChartBookPrintClick()
		Catch ex As Exception When FilterNativeException(
				Marshal.GetExceptionPointers(), strNativeException)
			LogError(ex, Err.Number, Err.Description,
				ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf _
				& strNativeException, True)
		End Try
	End Sub

	' Navigation popup Columns menu event handling
	Private Sub mnuPopupColumnsRemove_Click _
		(sender As Object, e As EventArgs) _
			Handles mnuPopupColumnsRemove.Click

		' Remove, Above, Below, Body, Last Price and Leading Comp each forward without arguments.
		' Column state therefore lives in goConverted, and each item only names its action.
		Dim strNativeException As String = String.Empty
		Try
			goConverted.mnuPopupColumnsRemoveClick()
		Catch ex As Exception When FilterNativeException(
				Marshal.GetExceptionPointers(), strNativeException)
			LogError(ex, Err.Number, Err.Description,
				ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf _
				& strNativeException, True)
		End Try
	End Sub

	Private Sub mnuPopupColumnsAbove_Click _
		(sender As Object, e As EventArgs) _
			Handles mnuPopupColumnsAbove.Click

		Dim strNativeException As String = String.Empty
		Try
			' Above and Below are separate targets rather than one method with a position flag, so
			' adding a new placement means adding a handler and a target.
			goConverted.mnuPopupColumnsAboveClick()
		Catch ex As Exception When FilterNativeException(
				Marshal.GetExceptionPointers(), strNativeException)
			LogError(ex, Err.Number, Err.Description,
				ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf _
				& strNativeException, True)
		End Try
	End Sub

	Private Sub mnuPopupColumnsBelow_Click _
		(sender As Object, e As EventArgs) _
			Handles mnuPopupColumnsBelow.Click

		Dim strNativeException As String = String.Empty
		Try
			goConverted.mnuPopupColumnsBelowClick()
		Catch ex As Exception When FilterNativeException(
				Marshal.GetExceptionPointers(), strNativeException)
			LogError(ex, Err.Number, Err.Description,
				ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf _
				& strNativeException, True)
		End Try
	End Sub

	Private Sub mnuPopupColumnsBody_Click _
		(sender As Object, e As EventArgs) _
			Handles mnuPopupColumnsBody.Click

		Dim strNativeException As String = String.Empty
		Try
			' Body forwards exactly like Above and Below and shares their error path.
			goConverted.mnuPopupColumnsBodyClick()
		Catch ex As Exception When FilterNativeException(
				Marshal.GetExceptionPointers(), strNativeException)
			LogError(ex, Err.Number, Err.Description,
				ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf _
				& strNativeException, True)
		End Try
	End Sub

	Private Sub mnuPopupColumnsLastPrice_Click _
		(sender As Object, e As EventArgs) _
			Handles mnuPopupColumnsLastPrice.Click

		Dim strNativeException As String = String.Empty
		Try
			' Last Price forwards to its own target, mnuPopupColumnsLastPriceClick.
			goConverted.mnuPopupColumnsLastPriceClick()
		Catch ex As Exception When FilterNativeException(
				Marshal.GetExceptionPointers(), strNativeException)
			LogError(ex, Err.Number, Err.Description,
				ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf _
				& strNativeException, True)
		End Try
	End Sub

	Private Sub mnuPopupColumnsLeadingComp_Click _
		(sender As Object, e As EventArgs) _
			Handles mnuPopupColumnsLeadingComp.Click

		Dim strNativeException As String = String.Empty
		Try
			' The item is LeadingComp, but the target is mnuPopupColumnsCompClick; the Leading
			' part is dropped from the target name.
			goConverted.mnuPopupColumnsCompClick()
		Catch ex As Exception When FilterNativeException(
				Marshal.GetExceptionPointers(), strNativeException)
			LogError(ex, Err.Number, Err.Description,
				ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf _
				& strNativeException, True)
		End Try
	End Sub


End Class
