' Forwards clicks on the Help and Test menu items of the main MDI form to methods of goConverted
' named after each item plus Click, so this partial class only routes and guards. Every handler
' makes its call inside one Try whose When clause gives Marshal.GetExceptionPointers and a
' per-call string to FilterNativeException; only if that returns True does the Catch pass the
' exception, the Err values and a combined managed and native trace to LogError. Beyond
' goConverted and the two members they call, the handlers share no state, and none needs another
' to have run first. Option Strict Off allows implicit narrowing conversions and late binding
' throughout this file.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports ZenveLor

Partial Public Class mdiMain
    Inherits frmDirectX

    ''' <summary>
    ''' One handler can serve several manual items, because the sender's Tag is the only value
    ''' passed on to tell them apart. It has no Handles clause, so it runs only for items attached
    ''' to it with AddHandler, and every such item has to be a ToolStripItem.
    ''' </summary>
    Public Sub mnuHelpManual_Click(ByVal Sender As Object, ByVal eventArgs As EventArgs)
        ' strMore is declared outside the Try so that the When clause and the Catch body share one
        ' variable. It starts empty, so if nothing is added to it the native section of the log is
        ' empty.
        Dim strMore As String = String.Empty
        ' The When filter runs before the stack unwinds, while the thread state from the moment of
        ' the fault still exists. That is why Marshal.GetExceptionPointers is called in the filter
        ' and not in the Catch body. If FilterNativeException returns False, the exception is not
        ' caught here and propagates to whatever raised this event.
        Try
            ' DirectCast throws InvalidCastException for a sender that is not a ToolStripItem. A
            ' sender of Nothing fails on the Tag access below. Both failures happen inside the Try
            ' and go through the same filter as any other exception.
            Dim mnuSender As ToolStripItem = DirectCast(Sender, ToolStripItem)
            ' CStr of a Tag left as Nothing gives Nothing, not an empty string, so an item without
            ' a Tag passes Nothing on.
            goConverted.mnuHelpManualClick(CStr(mnuSender.Tag))
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strMore)
            ' Entering a Catch block sets the Err object from ex, so Err.Number and
            ' Err.Description describe this same exception. The log text puts the managed stack
            ' first, then a blank line, the native marker line, and whatever the filter left in
            ' strMore.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strMore, True)
        End Try
    End Sub

    ''' <summary>
    ''' This and every handler below use the same wrapper and differ only in the goConverted method
    ''' they call. A change to the filtering or logging has to be repeated in each one.
    ''' </summary>
    Public Sub mnuHelpContents_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuHelpContents.Click
        ' A fresh empty strMore for each call means text gathered for one failure can never show
        ' up in the log of a later click, even when the same handler runs twice.
        Dim strMore As String = String.Empty
        ' The Try covers the whole call, so an exception from any depth inside
        ' mnuHelpContentsClick reaches the same filter, as does a NullReferenceException if
        ' goConverted is Nothing.
        Try
            ' Unlike the manual handler, nothing from the sender is passed on, so the Tag of this
            ' menu item plays no part.
            goConverted.mnuHelpContentsClick()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strMore)
            ' Only exceptions for which the filter returned True get here, and every handler
            ' passes the same final True argument; what that flag selects is decided inside
            ' LogError.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strMore, True)
        End Try
    End Sub

    ''' <summary>
    ''' The Handles clause needs mnuHelpIndicatorsSystems to be declared WithEvents, and renaming
    ''' that item without updating this clause is a compile error.
    ''' </summary>
    Public Sub mnuHelpIndicatorsSystems_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuHelpIndicatorsSystems.Click
        Dim strMore As String = String.Empty
        ' If FilterNativeException itself throws, the runtime treats the filter as False and the
        ' original exception keeps propagating, so a faulty filter never replaces the exception
        ' being reported.
        Try
            ' The sender and event args are not used, so this call is the same whichever item
            ' raised the event.
            goConverted.mnuHelpIndicatorsSystemsClick()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strMore)
            ' ex.StackTrace lists only the frames between the throw point and this handler, so
            ' callers above the click handler, such as the message loop, are absent from the
            ' managed part of the log.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strMore, True)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike its neighbours this handler has no Handles clause, so it runs only if it is attached
    ''' with AddHandler.
    ''' </summary>
    Public Sub mnuWhatsNew_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
        ' Attaching this handler twice with AddHandler makes one click run it twice, and each run
        ' gets its own strMore and its own log entry.
        Dim strMore As String = String.Empty
        Try
            goConverted.mnuWhatsNewClick()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strMore)
            ' An exception thrown by LogError is not caught here and leaves the handler, because a
            ' Catch block is not covered by its own Try.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strMore, True)
        End Try
    End Sub

    Public Sub mnuHelpTutorials_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuHelpTutorials.Click
        Dim strMore As String = String.Empty
        Try
            ' A failure inside mnuHelpTutorialsClick ends that call at the throw point and skips
            ' whatever it had left to do; this handler adds no retry.
            goConverted.mnuHelpTutorialsClick()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strMore)
            ' Err.Number and Err.Description are read while the argument list is built, before
            ' LogError runs, so nothing LogError does to Err changes the values passed in.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strMore, True)
        End Try
    End Sub

    Public Sub mnuHelpVelmeVikHome_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuHelpVelmeVikHome.Click
        Dim strMore As String = String.Empty
        Try
            ' goConverted is read at the moment of each click, so replacing that object between
            ' clicks changes what the next click runs without any edit here.
            goConverted.mnuHelpVelmeVikHomeClick()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strMore)
            ' The vbCrLf pair leaves one empty line between the managed trace and the marker. If
            ' ex.StackTrace is Nothing, & treats it as an empty string, so the text then begins
            ' with the two line breaks.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strMore, True)
        End Try
    End Sub

    Public Sub mnuHelpTechnicalSupport_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuHelpTechnicalSupport.Click
        Dim strMore As String = String.Empty
        Try
            ' Any result of the call is not used, and a call that returns normally leaves Err
            ' untouched by this handler and writes nothing to the log.
            goConverted.mnuHelpTechnicalSupportClick()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strMore)
            ' If FilterNativeException leaves strMore empty, the log text still ends with the
            ' marker line and its line break, with nothing after it.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strMore, True)
        End Try
    End Sub

    Public Sub mnuHelpForum_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuHelpForum.Click
        Dim strMore As String = String.Empty
        Try
            ' As with the other Help items, a click while goConverted is still Nothing raises
            ' inside the Try and is logged through the same path.
            goConverted.mnuHelpForumClick()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strMore)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strMore, True)
        End Try
    End Sub

    Public Sub mnuHelpRegistration_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuHelpRegistration.Click
        Dim strMore As String = String.Empty
        Try
            ' Whatever mnuHelpRegistrationClick shows or changes happens inside that call; this
            ' handler only forwards the click and logs a failure.
            goConverted.mnuHelpRegistrationClick()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strMore)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strMore, True)
        End Try
    End Sub

    Public Sub mnuHelpAbout_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuHelpAbout.Click
        Dim strMore As String = String.Empty
        Try
            ' An exception the filter rejects leaves this handler unlogged here, so its reporting
            ' depends entirely on handling further up the call chain.
            goConverted.mnuHelpAboutClick()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strMore)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strMore, True)
        End Try
    End Sub

    ''' <summary>
    ''' The Test menu handlers from here on use the same wrapper. A failing test run is logged
    ''' exactly like a failing Help action, with the same arguments to LogError and nothing in the
    ''' log call to tell the two apart.
    ''' </summary>
    Public Sub mnuTestAllFullRun_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuTestAllFullRun.Click
        Dim strMore As String = String.Empty
        Try
            ' An exception escaping the full run stops it at that point; this handler neither
            ' resumes the run nor records which step failed, beyond what the two traces show.
            goConverted.mnuTestAllFullRunClick()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strMore)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strMore, True)
        End Try
    End Sub

    Public Sub mnuTestAllShortRun_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuTestAllShortRun.Click
        Dim strMore As String = String.Empty
        Try
            ' The short run calls a separate method, and nothing in these two handlers links them,
            ' so either can be clicked first or alone.
            goConverted.mnuTestAllShortRunClick()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strMore)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strMore, True)
        End Try
    End Sub

    Public Sub mnuTestAlerts_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuTestAlerts.Click
        Dim strMore As String = String.Empty
        Try
            ' The handler returns only after mnuTestAlertsClick returns or throws, so the click
            ' does not finish until the test call does.
            goConverted.mnuTestAlertsClick()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strMore)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strMore, True)
        End Try
    End Sub

    Public Sub mnuTestChartBook_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuTestChartBook.Click
        Dim strMore As String = String.Empty
        Try
            ' A failure from mnuTestChartBookClick yields the same log layout as any Help failure,
            ' so only the stack traces show which item was clicked.
            goConverted.mnuTestChartBookClick()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strMore)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strMore, True)
        End Try
    End Sub

    Public Sub mnuTestCharting_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuTestCharting.Click
        Dim strMore As String = String.Empty
        Try
            ' Each Test handler makes exactly one call, so one click runs one test entry point and
            ' nothing is chained after it here.
            goConverted.mnuTestChartingClick()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strMore)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strMore, True)
        End Try
    End Sub

    Public Sub mnuTestDataFeeds_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuTestDataFeeds.Click
        Dim strMore As String = String.Empty
        Try
            ' An exception caught here is not rethrown, so after logging, control returns to the
            ' caller as if the click had completed.
            goConverted.mnuTestDataFeedsClick()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strMore)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strMore, True)
        End Try
    End Sub

    Public Sub mnuTestSizing_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuTestSizing.Click
        Dim strMore As String = String.Empty
        Try
            ' Because strMore is a local, a second handler that starts while this one is still
            ' running has its own buffer and cannot mix native text with this one.
            goConverted.mnuTestSizingClick()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strMore)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strMore, True)
        End Try
    End Sub

    Public Sub mnuTestSmoke_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuTestSmoke.Click
        Dim strMore As String = String.Empty
        Try
            ' Nothing is done after the call on success, so any cleanup after the smoke run has to
            ' happen inside mnuTestSmokeClick.
            goConverted.mnuTestSmokeClick()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strMore)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strMore, True)
        End Try
    End Sub

    Public Sub mnuTestFullTest_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuTestFullTest.Click
        Dim strMore As String = String.Empty
        Try
            ' The Try begins only at this call, so an exception raised before the handler is
            ' entered does not pass through this filter.
            goConverted.mnuTestFullTestClick()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strMore)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strMore, True)
        End Try
    End Sub

    Public Sub mnuTestTBOs_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuTestTBOs.Click
        Dim strMore As String = String.Empty
        Try
            ' mnuTestTBOsClick is reached only through this handler in this file; the Handles
            ' clause is its sole wiring here.
            goConverted.mnuTestTBOsClick()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strMore)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strMore, True)
        End Try
    End Sub

    Public Sub mnuTestProfiles_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuTestProfiles.Click
        Dim strMore As String = String.Empty
        Try
            ' A failing profile test is logged and swallowed, so it does not stop later clicks on
            ' any other Test item.
            goConverted.mnuTestProfilesClick()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strMore)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strMore, True)
        End Try
    End Sub

    Public Sub mnuTestLocaleSetToInternational_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuTestLocaleSetToInternational.Click
        Dim strMore As String = String.Empty
        Try
            ' Setting and resetting are separate handlers, and this one undoes nothing on failure,
            ' so whatever state the call had reached before the throw stays in place.
            goConverted.mnuTestLocaleSetToInternationalClick()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strMore)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strMore, True)
        End Try
    End Sub

    Public Sub mnuTestLocaleResetToEnglish_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuTestLocaleResetToEnglish.Click
        Dim strMore As String = String.Empty
        Try
            ' The reset can be clicked with no earlier set; any check for that has to live in the
            ' called method, since this handler makes none.
            goConverted.mnuTestLocaleResetToEnglishClick()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strMore)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strMore, True)
        End Try
    End Sub

    Public Sub mnuTestEditList_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuTestEditList.Click
        Dim strMore As String = String.Empty
        Try
            ' As in every handler, the event args are ignored, so nothing about the click itself
            ' reaches mnuTestEditListClick.
            goConverted.mnuTestEditListClick()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strMore)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strMore, True)
        End Try
    End Sub

    Public Sub mnuTestErrorHandlingSolved_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuTestErrorHandlingSolved.Click
        Dim strMore As String = String.Empty
        Try
            ' The Solved and Unsolved items are wired the same way, so any exception escaping
            ' either is filtered and logged identically; what separates them lies only in the
            ' method called.
            goConverted.mnuTestErrorHandlingSolvedClick()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strMore)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strMore, True)
        End Try
    End Sub

    Public Sub mnuTestErrorHandlingUnsolved_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuTestErrorHandlingUnsolved.Click
        Dim strMore As String = String.Empty
        Try
            ' If the called method handles its own error and returns normally, this Catch never
            ' runs and nothing is logged for that click.
            goConverted.mnuTestErrorHandlingUnsolvedClick()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strMore)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strMore, True)
        End Try
    End Sub

    Public Sub mnuTestErrorHandlingExchangeMgrSolved_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuTestErrorHandlingExchangeMgrSolved.Click
        Dim strMore As String = String.Empty
        Try
            goConverted.mnuTestErrorHandlingExchangeMgrSolvedClick()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strMore)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strMore, True)
        End Try
    End Sub

    ''' <summary>
    ''' VB identifiers are case-insensitive, so spelling UnSolved with a capital S, unlike its
    ''' neighbours, has no effect on binding to the menu item or the method.
    ''' </summary>
    Public Sub mnuTestErrorHandlingExchangeMgrUnSolved_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuTestErrorHandlingExchangeMgrUnSolved.Click
        Dim strMore As String = String.Empty
        Try
            goConverted.mnuTestErrorHandlingExchangeMgrUnSolvedClick()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strMore)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strMore, True)
        End Try
    End Sub

    Public Sub mnuTestErrorHandlingGraphsSolved_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuTestErrorHandlingGraphsSolved.Click
        Dim strMore As String = String.Empty
        Try
            ' The Graphs pair follows the same pattern as the other Solved and Unsolved pairs,
            ' with one call each and nothing shared between them here.
            goConverted.mnuTestErrorHandlingGraphsSolvedClick()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strMore)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strMore, True)
        End Try
    End Sub

    Public Sub mnuTestErrorHandlingGraphsUnsolved_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuTestErrorHandlingGraphsUnsolved.Click
        Dim strMore As String = String.Empty
        Try
            goConverted.mnuTestErrorHandlingGraphsUnsolvedClick()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strMore)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strMore, True)
        End Try
    End Sub

    Public Sub mnuTestErrorHandlingIndicatorSolved_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuTestErrorHandlingIndicatorSolved.Click
        Dim strMore As String = String.Empty
        Try
            ' Only the called method differs from the Graphs handlers above, so a change to the
            ' wrapper has to be made here as well.
            goConverted.mnuTestErrorHandlingIndicatorSolvedClick()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strMore)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strMore, True)
        End Try
    End Sub

    Public Sub mnuTestErrorHandlingIndicatorUnsolved_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuTestErrorHandlingIndicatorUnsolved.Click
        Dim strMore As String = String.Empty
        Try
            goConverted.mnuTestErrorHandlingIndicatorUnsolvedClick()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strMore)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strMore, True)
        End Try
    End Sub

    Public Sub mnuTestErrorHandlingMeasureSolved_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuTestErrorHandlingMeasureSolved.Click
        Dim strMore As String = String.Empty
        Try
            ' This last handler ends the set; a new Test item needs its own copy of the wrapper,
            ' since no shared helper exists in this file.
            goConverted.mnuTestErrorHandlingMeasureSolvedClick()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strMore)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strMore, True)
        End Try
    End Sub

End Class
