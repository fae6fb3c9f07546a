' Forwards the main window's menu clicks and timer ticks to matching methods on goConverted. Only
' the measurement handler passes anything on: the clicked item's caption. Each handler repeats one
' error pattern. A local string starts empty, the controller call runs inside a Try, and a When
' filter hands the current exception pointers to modOTError.FilterNativeException before the stack
' unwinds. If the filter returns True, modOTError.LogError records the exception together with the
' collected native text. The handlers keep no state of their own between calls, and only the exit
' handler does work before its controller call, saving the form position through goGlobals.goIni.
Imports ZenveLor
Imports VelnoMex

Partial Class mdiMain
	Inherits frmDirectX
#Region "Methods"
	''' <summary>
	''' Main window. Each handler in this region is a thin wrapper that passes the click or tick to
	''' goConverted and keeps only error handling here. Behaviour belongs in the controller, not in
	''' the form.
	''' </summary>
	Public Sub mnuTestErrorHandlingMeasureUnsolved_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuTestErrorHandlingMeasureUnsolved.Click
		' This is declared outside the Try so the When filter and the Catch block share one
		' variable. It starts as an empty string, so the log text still has a value when the
		' filter adds no native details.
		Dim lsNativeExceptionInfo As String = String.Empty
		' The When filter runs before the stack unwinds. Only at that point does
		' Marshal.GetExceptionPointers() still describe the failing exception, so moving the call
		' into the Catch body would lose the native details.
		Try



			' Any exception the controller raises ends this handler at once, whether or not the
			' filter accepts it, and the form holds nothing that would need restoring afterwards.
			goConverted.mnuTestErrorHandlingMeasureUnsolvedClick()
		Catch oException As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), lsNativeExceptionInfo)
			' Visual Basic fills Err.Number and Err.Description from the exception being caught,
			' so they describe oException here.
			modOTError.LogError(oException, Err.Number, Err.Description, oException.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & lsNativeExceptionInfo, True)
		End Try
	End Sub
	''' <summary>
	''' The Handles clause needs mnuTestErrorHandlingLoadSaveSolved to be a WithEvents field of this
	''' class, so renaming that control without updating the clause stops the build.
	''' </summary>
	Public Sub mnuTestErrorHandlingLoadSaveSolved_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuTestErrorHandlingLoadSaveSolved.Click
		' This string is created fresh on every click, so native text gathered during an earlier
		' failure can never appear in this click's log entry.
		Dim lsNativeExceptionInfo As String = String.Empty
		Try



			' No arguments are passed, so whatever the controller needs for this test must come
			' from its own state or from globals, not from the menu item.
			goConverted.mnuTestErrorHandlingLoadSaveSolvedClick()
		Catch oException As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), lsNativeExceptionInfo)
			' The last text argument is the managed stack trace, a blank line, a fixed header and
			' then the native text. If the filter left the string empty, the entry ends with the
			' header, e.g. StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf
			' & "".
			modOTError.LogError(oException, Err.Number, Err.Description, oException.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & lsNativeExceptionInfo, True)
		End Try
	End Sub
	Public Sub mnuTestErrorHandlingLoadSaveUnsolved_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuTestErrorHandlingLoadSaveUnsolved.Click
		Dim lsNativeExceptionInfo As String = String.Empty
		' If FilterNativeException itself throws, the runtime treats the filter as having returned
		' False, and the original exception carries on upward without being caught here.
		Try



			goConverted.mnuTestErrorHandlingLoadSaveUnsolvedClick()
		Catch oException As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), lsNativeExceptionInfo)
			' When the filter returns False this Catch is skipped entirely, nothing is logged by
			' this handler, and the exception leaves the click handler.
			modOTError.LogError(oException, Err.Number, Err.Description, oException.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & lsNativeExceptionInfo, True)
		End Try
	End Sub
	''' <summary>
	''' The Solved and Unsolved items for controls go to two separate controller methods, so each
	''' item keeps its own path even though the two names differ by one word.
	''' </summary>
	Public Sub mnuTestErrorHandlingControlsSolved_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuTestErrorHandlingControlsSolved.Click
		Dim lsNativeExceptionInfo As String = String.Empty
		Try



			' This handler and the Unsolved one below differ only in the controller method they
			' call; the error handling around them is identical.
			goConverted.mnuTestErrorHandlingControlsSolvedClick()
		Catch oException As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), lsNativeExceptionInfo)
			modOTError.LogError(oException, Err.Number, Err.Description, oException.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & lsNativeExceptionInfo, True)
		End Try
	End Sub
	Public Sub mnuTestErrorHandlingControlsUnsolved_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuTestErrorHandlingControlsUnsolved.Click
		Dim lsNativeExceptionInfo As String = String.Empty
		Try



			goConverted.mnuTestErrorHandlingControlsUnsolvedClick()
		Catch oException As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), lsNativeExceptionInfo)
			modOTError.LogError(oException, Err.Number, Err.Description, oException.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & lsNativeExceptionInfo, True)
		End Try
	End Sub
	Public Sub mnuTestErrorHandlingReportingEngineSolved_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuTestErrorHandlingReportingEngineSolved.Click
		Dim lsNativeExceptionInfo As String = String.Empty
		Try



			goConverted.mnuTestErrorHandlingReportingEngineSolvedClick()
		Catch oException As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), lsNativeExceptionInfo)
			modOTError.LogError(oException, Err.Number, Err.Description, oException.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & lsNativeExceptionInfo, True)
		End Try
	End Sub
	''' <summary>
	''' The method name spells Unsolved, but the Handles clause names
	''' mnuTestErrorHandlingReportingEngineUnSolved. Visual Basic identifiers ignore case, so both
	''' refer to the same control and the binding still works.
	''' </summary>
	Public Sub mnuTestErrorHandlingReportingEngineUnsolved_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuTestErrorHandlingReportingEngineUnSolved.Click
		Dim lsNativeExceptionInfo As String = String.Empty
		Try



			' Although the control name differs in case, the controller method called here uses
			' the same casing as the handler's own name.
			goConverted.mnuTestErrorHandlingReportingEngineUnsolvedClick()
		Catch oException As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), lsNativeExceptionInfo)
			modOTError.LogError(oException, Err.Number, Err.Description, oException.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & lsNativeExceptionInfo, True)
		End Try
	End Sub
	Public Sub mnuTestExchangeInfo_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuTestExchangeInfo.Click
		Dim lsNativeExceptionInfo As String = String.Empty
		Try



			' No data from the form reaches the controller, so the exchange test depends only on
			' state held elsewhere.
			goConverted.mnuTestExchangeInfoClick()
		Catch oException As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), lsNativeExceptionInfo)
			modOTError.LogError(oException, Err.Number, Err.Description, oException.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & lsNativeExceptionInfo, True)
		End Try
	End Sub
	Public Sub mnuTestFileMenus_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuTestFileMenus.Click
		Dim lsNativeExceptionInfo As String = String.Empty
		Try



			' Like the other test items, this one passes no arguments and relies on the filtered
			' Catch for all of its error reporting.
			goConverted.mnuTestFileMenusClick()
		Catch oException As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), lsNativeExceptionInfo)
			modOTError.LogError(oException, Err.Number, Err.Description, oException.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & lsNativeExceptionInfo, True)
		End Try
	End Sub
	Public Sub mnuTestGraphicalObjects_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuTestGraphicalObjects.Click
		Dim lsNativeExceptionInfo As String = String.Empty
		Try



			' A failure here is logged and then absorbed when the filter accepts it, so the menu
			' stays usable for another click.
			goConverted.mnuTestGraphicalObjectsClick()
		Catch oException As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), lsNativeExceptionInfo)
			modOTError.LogError(oException, Err.Number, Err.Description, oException.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & lsNativeExceptionInfo, True)
		End Try
	End Sub
	Public Sub mnuTestIndicators_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuTestIndicators.Click
		Dim lsNativeExceptionInfo As String = String.Empty
		Try



			goConverted.mnuTestIndicatorsClick()
		Catch oException As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), lsNativeExceptionInfo)
			modOTError.LogError(oException, Err.Number, Err.Description, oException.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & lsNativeExceptionInfo, True)
		End Try
	End Sub
	Public Sub mnuTestLinks_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuTestLinks.Click
		Dim lsNativeExceptionInfo As String = String.Empty
		Try



			' The controller method is named from the menu item with its underscore dropped, the
			' same mapping every click handler in this file uses.
			goConverted.mnuTestLinksClick()
		Catch oException As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), lsNativeExceptionInfo)
			modOTError.LogError(oException, Err.Number, Err.Description, oException.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & lsNativeExceptionInfo, True)
		End Try
	End Sub
	Public Sub mnuTestTransforms_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuTestTransforms.Click
		Dim lsNativeExceptionInfo As String = String.Empty
		Try



			goConverted.mnuTestTransformsClick()
		Catch oException As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), lsNativeExceptionInfo)
			modOTError.LogError(oException, Err.Number, Err.Description, oException.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & lsNativeExceptionInfo, True)
		End Try
	End Sub
	''' <summary>
	''' Short and full runs go to two distinct controller methods. The form passes no run length, so
	''' the whole difference lies in those methods.
	''' </summary>
	Public Sub mnuTestMeasurementsAllShortRun_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuTestMeasurementsAllShortRun.Click
		Dim lsNativeExceptionInfo As String = String.Empty
		Try



			goConverted.mnuTestMeasurementsAllShortRunClick()
		Catch oException As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), lsNativeExceptionInfo)
			modOTError.LogError(oException, Err.Number, Err.Description, oException.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & lsNativeExceptionInfo, True)
		End Try
	End Sub
	Public Sub mnuTestMeasurementsAllFullRun_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuTestMeasurementsAllFullRun.Click
		Dim lsNativeExceptionInfo As String = String.Empty
		Try



			' A full run goes through the same single call as a short run, so the form adds no
			' timeout or progress handling of its own around it.
			goConverted.mnuTestMeasurementsAllFullRunClick()
		Catch oException As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), lsNativeExceptionInfo)
			modOTError.LogError(oException, Err.Number, Err.Description, oException.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & lsNativeExceptionInfo, True)
		End Try
	End Sub
	''' <summary>
	''' This method has no Handles clause, so it runs only for items attached to it with AddHandler.
	''' That lets one method serve any number of measurement items.
	''' </summary>
	Public Sub mnuTestMeasurementSpecific_Click(ByVal Sender As System.Object, ByVal eventArgs As System.EventArgs)
		' One method serves every item attached to it, but each invocation still gets its own
		' local, so items that fail one after another log separate native texts.
		Dim lsNativeExceptionInfo As String = String.Empty
		Try

			' A Sender that is not a ToolStripItem makes the cast throw. A Sender of Nothing
			' passes the cast and fails on .Text instead. Either error goes to the filtered Catch
			' below.
			Dim loMenuItem As System.Windows.Forms.ToolStripItem = CType(Sender, System.Windows.Forms.ToolStripItem)

			' The caption is the only value passed on, so the item's visible text is all that
			' tells one item from another here. Renaming an item changes what the controller
			' receives.
			goConverted.mnuTestMeasurementSpecificClick(loMenuItem.Text)
		Catch oException As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), lsNativeExceptionInfo)
			' An invalid Sender is logged through this same path, so a wiring mistake appears as
			' an ordinary log entry rather than as a separate message.
			modOTError.LogError(oException, Err.Number, Err.Description, oException.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & lsNativeExceptionInfo, True)
		End Try
	End Sub
	Public Sub mnuTestUserInterfaceRandom_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuTestUserInterfaceRandom.Click
		Dim lsNativeExceptionInfo As String = String.Empty
		Try



			' The random and specific-random interface tests are separate entries, and neither
			' receives any input from the form.
			goConverted.mnuTestUserInterfaceRandomClick()
		Catch oException As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), lsNativeExceptionInfo)
			modOTError.LogError(oException, Err.Number, Err.Description, oException.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & lsNativeExceptionInfo, True)
		End Try
	End Sub
	Public Sub mnuTestUserInterfaceSpecificRandom_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuTestUserInterfaceSpecificRandom.Click
		Dim lsNativeExceptionInfo As String = String.Empty
		Try



			goConverted.mnuTestUserInterfaceSpecificRandomClick()
		Catch oException As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), lsNativeExceptionInfo)
			modOTError.LogError(oException, Err.Number, Err.Description, oException.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & lsNativeExceptionInfo, True)
		End Try
	End Sub
	Public Sub mnuTestPageUpDown_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuTestPageUpDown.Click
		Dim lsNativeExceptionInfo As String = String.Empty
		Try



			' The page up/down test follows the same wrapper pattern; any key or scroll handling
			' it performs lives in the controller.
			goConverted.mnuTestPageUpDownClick()
		Catch oException As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), lsNativeExceptionInfo)
			modOTError.LogError(oException, Err.Number, Err.Description, oException.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & lsNativeExceptionInfo, True)
		End Try
	End Sub
	''' <summary>
	''' This handler never stops the timer, so an error that keeps recurring is logged again on
	''' every tick rather than once.
	''' </summary>
	Private Sub tmrEODUpdate_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles tmrEODUpdate.Tick
		Dim lsNativeExceptionInfo As String = String.Empty
		Try


			' The controller gets no arguments, so this call gives it no way to tell which tick it
			' is or how many ticks have passed.
			goConverted.tmrEODUpdateTimer()
		Catch oException As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), lsNativeExceptionInfo)
			modOTError.LogError(oException, Err.Number, Err.Description, oException.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & lsNativeExceptionInfo, True)
		End Try
	End Sub
	''' <summary>
	''' As with the other tick handler, the timer is left running after a failure, so a repeating
	''' error produces one log entry per tick.
	''' </summary>
	Private Sub tmrTesting_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles tmrTesting.Tick
		Dim lsNativeExceptionInfo As String = String.Empty
		Try

			' The timer's enabled state is not changed here, so this handler neither starts nor
			' stops tmrTesting.
			goConverted.tmrTestingTimer()
		Catch oException As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), lsNativeExceptionInfo)
			modOTError.LogError(oException, Err.Number, Err.Description, oException.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & lsNativeExceptionInfo, True)
		End Try
	End Sub
	''' <summary>
	''' The window position is saved before the exit call, while the form is still open. If saving
	''' throws, the exit call is skipped whether or not the filter accepts the error.
	''' </summary>
	Public Sub mnuFileExit_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuFileExit.Click
		Dim lsNativeExceptionInfo As String = String.Empty
		Try

			' Only the form itself is passed. Where and in what format the position is stored is
			' decided inside goGlobals.goIni.
			goGlobals.goIni.SaveFormPosition(Me)
			' This is the handler's second and last call. If it throws, the position has already
			' been saved, so a failed exit still leaves the saved position in place.
			goConverted.mnuFileExitClick()
		Catch oException As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), lsNativeExceptionInfo)
			modOTError.LogError(oException, Err.Number, Err.Description, oException.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & lsNativeExceptionInfo, True)
		End Try
	End Sub
	Public Sub mnuViewCheckSpeed_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuViewCheckSpeed.Click
		Dim lsNativeExceptionInfo As String = String.Empty
		Try



			' The speed check runs through a single controller call with no timing done in the
			' form, so any measurement is taken inside that method.
			goConverted.mnuViewCheckSpeedClick()
		Catch oException As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), lsNativeExceptionInfo)
			modOTError.LogError(oException, Err.Number, Err.Description, oException.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & lsNativeExceptionInfo, True)
		End Try
	End Sub
	Public Sub mnuEditDataSettings_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuEditDataSettings.Click
		Dim lsNativeExceptionInfo As String = String.Empty
		Try



			' The form supplies no values, so reading and applying the data settings happens
			' entirely in the controller.
			goConverted.mnuEditDataSettingsClick()
		Catch oException As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), lsNativeExceptionInfo)
			modOTError.LogError(oException, Err.Number, Err.Description, oException.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & lsNativeExceptionInfo, True)
		End Try
	End Sub
	Public Sub mnuEditBackupGroupsLocation_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuEditBackupGroupsLocation.Click
		Dim lsNativeExceptionInfo As String = String.Empty
		Try



			' Backup, restore and reset of the groups location are three separate controller
			' entries, and the form passes no path to any of them.
			goConverted.mnuEditBackupGroupsLocationClick()
		Catch oException As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), lsNativeExceptionInfo)
			modOTError.LogError(oException, Err.Number, Err.Description, oException.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & lsNativeExceptionInfo, True)
		End Try
	End Sub
	Public Sub mnuEditRestoreGroupsLocation_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuEditRestoreGroupsLocation.Click
		Dim lsNativeExceptionInfo As String = String.Empty
		Try



			goConverted.mnuEditRestoreGroupsLocationClick()
		Catch oException As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), lsNativeExceptionInfo)
			modOTError.LogError(oException, Err.Number, Err.Description, oException.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & lsNativeExceptionInfo, True)
		End Try
	End Sub
	Public Sub mnuEditResetGroupsLocation_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuEditResetGroupsLocation.Click
		Dim lsNativeExceptionInfo As String = String.Empty
		Try



			' Reset is wired exactly like backup and restore, so a failure during a reset is
			' logged the same way and leaves the form open.
			goConverted.mnuEditResetGroupsLocationClick()
		Catch oException As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), lsNativeExceptionInfo)
			modOTError.LogError(oException, Err.Number, Err.Description, oException.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & lsNativeExceptionInfo, True)
		End Try
	End Sub
	Public Sub mnuEditServerSettings_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuEditServerSettings.Click
		Dim lsNativeExceptionInfo As String = String.Empty
		Try



			' The server settings item shares the common wrapper, so an error while editing
			' settings is logged rather than ending the program, as long as the filter accepts it.
			goConverted.mnuEditServerSettingsClick()
		Catch oException As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), lsNativeExceptionInfo)
			modOTError.LogError(oException, Err.Number, Err.Description, oException.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & lsNativeExceptionInfo, True)
		End Try
	End Sub
	Public Sub mnuViewCharts_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuViewCharts.Click
		Dim lsNativeExceptionInfo As String = String.Empty
		Try



			goConverted.mnuViewChartsClick()
		Catch oException As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), lsNativeExceptionInfo)
			modOTError.LogError(oException, Err.Number, Err.Description, oException.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & lsNativeExceptionInfo, True)
		End Try
	End Sub
	Public Sub mnuViewList_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuViewList.Click
		Dim lsNativeExceptionInfo As String = String.Empty
		Try



			' mnuViewList and mnuViewList2 call two different controller methods, so changing one
			' view item has no effect on the other.
			goConverted.mnuViewListClick()
		Catch oException As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), lsNativeExceptionInfo)
			modOTError.LogError(oException, Err.Number, Err.Description, oException.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & lsNativeExceptionInfo, True)
		End Try
	End Sub
	Public Sub mnuViewList2_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuViewList2.Click
		Dim lsNativeExceptionInfo As String = String.Empty
		Try



			' The List2 item is bound by its own Handles clause and its own controller method,
			' kept apart from mnuViewListClick above.
			goConverted.mnuViewList2Click()
		Catch oException As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), lsNativeExceptionInfo)
			modOTError.LogError(oException, Err.Number, Err.Description, oException.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & lsNativeExceptionInfo, True)
		End Try
	End Sub
	Public Sub mnuEditMapOptions_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuEditMapOptions.Click
		Dim lsNativeExceptionInfo As String = String.Empty
		Try



			' The map options item follows the same pattern: one controller call, with logging
			' only when the filter accepts the exception.
			goConverted.mnuEditMapOptionsClick()
		Catch oException As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), lsNativeExceptionInfo)
			modOTError.LogError(oException, Err.Number, Err.Description, oException.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & lsNativeExceptionInfo, True)
		End Try
	End Sub
	Public Sub mnuEditChartOptions_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuEditChartOptions.Click
		Dim lsNativeExceptionInfo As String = String.Empty
		Try



			' The chart options call is the last handler in the region, and its error handling
			' matches every handler above.
			goConverted.mnuEditChartOptionsClick()
		Catch oException As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), lsNativeExceptionInfo)
			modOTError.LogError(oException, Err.Number, Err.Description, oException.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & lsNativeExceptionInfo, True)
		End Try
	End Sub
#End Region
End Class
