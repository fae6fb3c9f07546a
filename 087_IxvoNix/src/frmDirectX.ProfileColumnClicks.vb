' Forwards Click events from the column popup menu items of frmDirectX to matching methods on
' goConverted, one handler per menu item. Eleven handlers, the STime ones, pass the clicked item's
' Text as the only argument. The other twenty-two call a parameterless method and ignore sender.
' Every handler guards its single call with the same Try/Catch. The When filter hands the native
' exception pointers to modOTError.FilterNativeException while the exception is still being
' dispatched. Only if that returns True does the Catch run and pass the managed stack plus the
' collected native information to modOTError.LogError; exceptions the filter rejects leave the
' handler uncaught.
Imports ZenveLor

Partial Public Class frmDirectX
    Inherits frmBase
    Implements IVTMDIMainUIPopup



#Region "Popup Menu Events"
    ''' <summary>
    ''' Handles binds this method to the Click event of mnuPopupColumnsSTime4PName, so renaming that
    ''' item means updating the clause. The forwarded value is the caption of whichever item raised
    ''' the event, so editing the item's Text changes what goConverted receives.
    ''' </summary>
    Private Sub mnuPopupColumnsSTime4PName_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuPopupColumnsSTime4PName.Click
        ' Declared outside the Try so that the When clause and the Catch block share the same
        ' variable; starting at String.Empty gives the log text a defined value before the filter
        ' runs.
        Dim nativeStack As String = String.Empty

        ' The When clause is evaluated before the stack unwinds, which is why GetExceptionPointers
        ' is read there: the native context still describes the point of the throw. If the filter
        ' returns False, this Catch is skipped, LogError is not called, and the exception keeps
        ' propagating out of the Click handler to whatever raised the event.
        Try
            ' DirectCast throws InvalidCastException if sender is not a ToolStripMenuItem, and a
            ' Nothing sender makes .Text throw NullReferenceException; both happen inside the Try
            ' and go through the same filter as a failure inside goConverted.
            goConverted.mnuPopupColumnsSTime4PNameClick(DirectCast(sender, ToolStripMenuItem).Text)
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeStack)
            ' Entering a Catch block in Visual Basic sets the Err object from ex, so Err.Number
            ' and Err.Description here describe this same exception rather than an earlier error.
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Identical to the STime4PName handler except for the event it handles and the goConverted
    ''' method it calls; the guard is copied into each handler, so a change to the logging format
    ''' has to be made in all thirty-three.
    ''' </summary>
    Private Sub mnuPopupColumnsSTime5PName_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuPopupColumnsSTime5PName.Click
        Dim nativeStack As String = String.Empty

        Try
            ' Text is read at click time, not stored, so a caption changed while the form is
            ' running is the value forwarded.
            goConverted.mnuPopupColumnsSTime5PNameClick(DirectCast(sender, ToolStripMenuItem).Text)
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeStack)
            ' vbNewLine is a carriage return plus line feed, so the message is the managed stack,
            ' one blank line, the header, then nativeStack; for example a two-frame stack gives
            ' four lines (two frames, blank, header) before the native text starts.
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Order among these handlers has no effect: each runs only when its own item is clicked, and
    ''' none reads state set by another handler in this file.
    ''' </summary>
    Private Sub mnuPopupColumnsSTime6PName_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuPopupColumnsSTime6PName.Click
        Dim nativeStack As String = String.Empty

        Try
            goConverted.mnuPopupColumnsSTime6PNameClick(DirectCast(sender, ToolStripMenuItem).Text)
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeStack)
            ' The & operator treats a Nothing string as empty, so the message is still built if
            ' StackTrace or nativeStack is Nothing.
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' The digit in the item name matches the digit in the goConverted method name, so pairing a
    ''' handler with the wrong method silently sends the click to a different method with no error.
    ''' </summary>
    Private Sub mnuPopupColumnsSTime7PName_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuPopupColumnsSTime7PName.Click
        Dim nativeStack As String = String.Empty

        Try
            goConverted.mnuPopupColumnsSTime7PNameClick(DirectCast(sender, ToolStripMenuItem).Text)
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' First of the Str handlers. A Str item and a PName item with the same digit call different
    ''' goConverted methods, so one handler cannot serve both items without changing which method
    ''' runs.
    ''' </summary>
    Private Sub mnuPopupColumnsSTime1Str_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuPopupColumnsSTime1Str.Click
        Dim nativeStack As String = String.Empty

        Try
            ' As with the PName items, the argument is the caption text, not an index or the item
            ' object, so goConverted gets no reference back to the menu item.
            goConverted.mnuPopupColumnsSTime1StrClick(DirectCast(sender, ToolStripMenuItem).Text)
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeStack, True)
        End Try
    End Sub

    Private Sub mnuPopupColumnsSTime2Str_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuPopupColumnsSTime2Str.Click
        Dim nativeStack As String = String.Empty

        Try
            goConverted.mnuPopupColumnsSTime2StrClick(DirectCast(sender, ToolStripMenuItem).Text)
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' The filter and the Catch both run on the thread that raised Click, so LogError has finished
    ''' before this handler returns.
    ''' </summary>
    Private Sub mnuPopupColumnsSTime3Str_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuPopupColumnsSTime3Str.Click
        Dim nativeStack As String = String.Empty

        Try
            goConverted.mnuPopupColumnsSTime3StrClick(DirectCast(sender, ToolStripMenuItem).Text)
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeStack, True)
        End Try
    End Sub

    Private Sub mnuPopupColumnsSTime4Str_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuPopupColumnsSTime4Str.Click
        Dim nativeStack As String = String.Empty

        Try
            goConverted.mnuPopupColumnsSTime4StrClick(DirectCast(sender, ToolStripMenuItem).Text)
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeStack, True)
        End Try
    End Sub

    Private Sub mnuPopupColumnsSTime5Str_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuPopupColumnsSTime5Str.Click
        Dim nativeStack As String = String.Empty

        Try
            goConverted.mnuPopupColumnsSTime5StrClick(DirectCast(sender, ToolStripMenuItem).Text)
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeStack, True)
        End Try
    End Sub

    Private Sub mnuPopupColumnsSTime6Str_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuPopupColumnsSTime6Str.Click
        Dim nativeStack As String = String.Empty

        Try
            goConverted.mnuPopupColumnsSTime6StrClick(DirectCast(sender, ToolStripMenuItem).Text)
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Last handler that forwards an argument; every handler after this one calls a goConverted
    ''' method that takes none.
    ''' </summary>
    Private Sub mnuPopupColumnsSTime7Str_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuPopupColumnsSTime7Str.Click
        Dim nativeStack As String = String.Empty

        Try
            goConverted.mnuPopupColumnsSTime7StrClick(DirectCast(sender, ToolStripMenuItem).Text)
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' sender and e are never read in this and the remaining handlers, so they can also be called
    ''' directly with Nothing for both without failing before goConverted is reached.
    ''' </summary>
    Private Sub mnuPopupColumnsPattern_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuPopupColumnsPattern.Click
        Dim nativeStack As String = String.Empty

        Try
            goConverted.mnuPopupColumnsPatternClick()
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeStack, True)
        End Try
    End Sub

    Private Sub mnuPopupColumnsPatternName_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuPopupColumnsPatternName.Click
        Dim nativeStack As String = String.Empty

        Try
            goConverted.mnuPopupColumnsPatternNameClick()
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' If goConverted itself is Nothing, the call raises NullReferenceException, which goes through
    ''' the filter and LogError like any other failure.
    ''' </summary>
    Private Sub mnuPopupColumnsRoof_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuPopupColumnsRoof.Click
        Dim nativeStack As String = String.Empty

        Try
            goConverted.mnuPopupColumnsRoofClick()
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeStack, True)
        End Try
    End Sub


    Private Sub mnuPopupColumnsSetup_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuPopupColumnsSetup.Click
        Dim nativeStack As String = String.Empty

        Try
            ' The Catch only logs; if goConverted has partly applied a change before throwing,
            ' nothing here undoes it.
            goConverted.mnuPopupColumnsSetupClick()
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeStack, True)
        End Try
    End Sub

    Private Sub mnuPopupColumnsPosition_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuPopupColumnsPosition.Click
        Dim nativeStack As String = String.Empty

        Try
            ' Nothing follows the call inside the Try, so a normal return leaves nativeStack
            ' unused and still empty.
            goConverted.mnuPopupColumnsPositionClick()
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeStack, True)
        End Try
    End Sub


    Private Sub mnuPopupColumnsIndicator_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuPopupColumnsIndicator.Click
        Dim nativeStack As String = String.Empty

        Try
            goConverted.mnuPopupColumnsIndicatorClick()
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeStack, True)
        End Try
    End Sub

    Private Sub mnuPopupColumnsStrategyName_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuPopupColumnsStrategyName.Click
        Dim nativeStack As String = String.Empty

        Try
            goConverted.mnuPopupColumnsStrategyNameClick()
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' The handler name follows the designer default for AdvToolStripMenuItem while the called
    ''' method is mnuPopupColumnsAdvClick, so search by the goConverted method name to find the
    ''' handler for a given action.
    ''' </summary>
    Private Sub AdvToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles AdvToolStripMenuItem.Click
        Dim nativeStack As String = String.Empty

        Try
            goConverted.mnuPopupColumnsAdvClick()
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeStack, True)
        End Try
    End Sub

    Private Sub BarsToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BarsToolStripMenuItem.Click
        Dim nativeStack As String = String.Empty

        Try
            goConverted.mnuPopupColumnsBarsClick()
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' BTNT through BTProf form a group of six handlers, each calling the mnuPopupColumnsBT method
    ''' whose suffix matches its menu item.
    ''' </summary>
    Private Sub BTNTToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BTNTToolStripMenuItem.Click
        Dim nativeStack As String = String.Empty

        Try
            goConverted.mnuPopupColumnsBTNTClick()
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeStack, True)
        End Try
    End Sub

    Private Sub BTNLToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BTNLToolStripMenuItem.Click
        Dim nativeStack As String = String.Empty

        Try
            goConverted.mnuPopupColumnsBTNLClick()
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeStack, True)
        End Try
    End Sub

    Private Sub BTNSToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BTNSToolStripMenuItem.Click
        Dim nativeStack As String = String.Empty

        Try
            goConverted.mnuPopupColumnsBTNSClick()
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' The order of handlers in this file does not set the order of items in the menu; that comes
    ''' from where the items are placed in the menu itself.
    ''' </summary>
    Private Sub BTHRToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BTHRToolStripMenuItem.Click
        Dim nativeStack As String = String.Empty

        Try
            goConverted.mnuPopupColumnsBTHRClick()
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeStack, True)
        End Try
    End Sub

    Private Sub BTAPRToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BTAPRToolStripMenuItem.Click
        Dim nativeStack As String = String.Empty

        Try
            goConverted.mnuPopupColumnsBTAPRClick()
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeStack, True)
        End Try
    End Sub

    Private Sub BTProfToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BTProfToolStripMenuItem.Click
        Dim nativeStack As String = String.Empty

        Try
            goConverted.mnuPopupColumnsBTProfClick()
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' This group mirrors the BT group: six handlers with the same suffixes NT, NL, NS, HR, APR and
    ''' Prof, calling the mnuPopupColumnsFT methods instead.
    ''' </summary>
    Private Sub FTNTToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles FTNTToolStripMenuItem.Click
        Dim nativeStack As String = String.Empty

        Try
            goConverted.mnuPopupColumnsFTNTClick()
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeStack, True)
        End Try
    End Sub

    Private Sub FTNLToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles FTNLToolStripMenuItem.Click
        Dim nativeStack As String = String.Empty

        Try
            goConverted.mnuPopupColumnsFTNLClick()
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeStack, True)
        End Try
    End Sub

    Private Sub FTNSToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles FTNSToolStripMenuItem.Click
        Dim nativeStack As String = String.Empty

        Try
            goConverted.mnuPopupColumnsFTNSClick()
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeStack, True)
        End Try
    End Sub

    Private Sub FTHRToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles FTHRToolStripMenuItem.Click
        Dim nativeStack As String = String.Empty

        Try
            goConverted.mnuPopupColumnsFTHRClick()
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeStack, True)
        End Try
    End Sub

    Private Sub FTAPRToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles FTAPRToolStripMenuItem.Click
        Dim nativeStack As String = String.Empty

        Try
            goConverted.mnuPopupColumnsFTAPRClick()
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeStack, True)
        End Try
    End Sub

    Private Sub FTProfToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles FTProfToolStripMenuItem.Click
        Dim nativeStack As String = String.Empty

        Try
            goConverted.mnuPopupColumnsFTProfClick()
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Close is forwarded like the others; this handler does nothing to the menu or the form
    ''' itself, so any closing behaviour lies entirely in goConverted.mnuPopupColumnsCloseClick.
    ''' </summary>
    Private Sub CloseToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles CloseToolStripMenuItem.Click
        Dim nativeStack As String = String.Empty

        Try
            goConverted.mnuPopupColumnsCloseClick()
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeStack)
            ' Every handler in this file passes True as the last argument, so all of these errors
            ' are logged with the same LogError setting.
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeStack, True)
        End Try
    End Sub

#End Region


End Class
