' Routes clicks on the column popup menu's timeframe items to the shared goConverted object,
' passing the clicked item's caption text as the only argument. There are 31 handlers: seven each
' for the LTime, STime Sig, STime PD and STime Pat items, plus three STime PName items. They
' differ only in which control they handle and which goConverted method they call, and each target
' name is the handler name without its underscore. Every handler uses the same guard. An exception
' filter collects native exception details into a local string before the stack unwinds, and the
' catch block then writes one log entry through modOTError. No state carries over between clicks.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports ZenveLor
Imports ZenveLor.VTElements110
Imports VelnoMex
Imports CyraLia
Imports CyraLia.basElements110
Imports VTProcess110


Partial Public Class frmDirectX
    Inherits ZenveLor.frmBase
    Implements ZenveLor.IVTMDIMainUIPopup

#Region " Common Portfolio Class Events "

#Region " Resources "

    ''' <summary>
    ''' The Handles clause binds this method to mnuPopupColumnsLTime1's Click event, so no
    ''' AddHandler call is needed. Renaming that control without updating the clause stops the code
    ''' compiling rather than silently losing the wiring.
    ''' </summary>
    Private Sub mnuPopupColumnsLTime1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPopupColumnsLTime1.Click

        ' Starts empty on every click. The exception filter receives it and may fill it with
        ' native details, and whatever it holds ends up after the heading in the logged text.
        Dim strStack As String = String.Empty

        ' The cast and the forwarded call both sit inside this block, so one filtered catch covers
        ' both. The When filter runs before the stack unwinds, which is why
        ' Marshal.GetExceptionPointers can still reach the exception's native record there. If
        ' FilterNativeException returns False, the exception is not caught here and passes on out
        ' of the Click event.
        Try

            ' DirectCast does no conversion. A sender that is not a ToolStripMenuItem raises
            ' InvalidCastException before goConverted is reached, and that goes through the same
            ' filter. Text is the caption exactly as set, including any '&' access-key marker, so
            ' changing the caption changes what goConverted receives.
            goConverted.mnuPopupColumnsLTime1Click(DirectCast(sender, ToolStripMenuItem).Text)

        Catch exError As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), strStack)

            ' Visual Basic sets Err.Number and Err.Description from the caught exception on entry
            ' to this block, so they describe exError. The message is the managed stack trace, a
            ' blank line (two CR+LF pairs), the fixed heading, a line break and strStack. With an
            ' empty strStack, the text ends right after the heading. Nothing is rethrown, so the
            ' click finishes normally once the error is logged.
            modOTError.LogError(exError, Err.Number, Err.Description, (exError.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strStack), True)

        End Try

    End Sub

    ''' <summary>
    ''' Same guard as the LTime1 handler, wired to mnuPopupColumnsLTime2. Only the caption string is
    ''' forwarded, so goConverted gets no reference to the menu item itself.
    ''' </summary>
    Private Sub mnuPopupColumnsLTime2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPopupColumnsLTime2.Click

        Dim strStack As String = String.Empty

        Try

            goConverted.mnuPopupColumnsLTime2Click(DirectCast(sender, ToolStripMenuItem).Text)

        Catch exError As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), strStack)

            modOTError.LogError(exError, Err.Number, Err.Description, (exError.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strStack), True)

        End Try

    End Sub

    ''' <summary>
    ''' Each handler declares its own strStack, so native details captured for one failing click are
    ''' never carried into the log of another.
    ''' </summary>
    Private Sub mnuPopupColumnsLTime3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPopupColumnsLTime3.Click

        Dim strStack As String = String.Empty

        Try

            goConverted.mnuPopupColumnsLTime3Click(DirectCast(sender, ToolStripMenuItem).Text)

        Catch exError As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), strStack)

            modOTError.LogError(exError, Err.Number, Err.Description, (exError.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strStack), True)

        End Try

    End Sub

    ''' <summary>
    ''' LTime4 targets mnuPopupColumnsLTime4Click. Keeping the handler name and target name in step
    ''' makes a mismatched pair easy to spot when items are added or renumbered.
    ''' </summary>
    Private Sub mnuPopupColumnsLTime4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPopupColumnsLTime4.Click

        Dim strStack As String = String.Empty

        Try

            goConverted.mnuPopupColumnsLTime4Click(DirectCast(sender, ToolStripMenuItem).Text)

        Catch exError As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), strStack)

            modOTError.LogError(exError, Err.Number, Err.Description, (exError.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strStack), True)

        End Try

    End Sub

    ''' <summary>
    ''' When the filter declines an exception, nothing is logged here for LTime5, and the exception
    ''' leaves this method during the menu's click processing.
    ''' </summary>
    Private Sub mnuPopupColumnsLTime5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPopupColumnsLTime5.Click

        Dim strStack As String = String.Empty

        Try

            goConverted.mnuPopupColumnsLTime5Click(DirectCast(sender, ToolStripMenuItem).Text)

        Catch exError As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), strStack)

            modOTError.LogError(exError, Err.Number, Err.Description, (exError.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strStack), True)

        End Try

    End Sub

    ''' <summary>
    ''' An empty caption on LTime6 is still forwarded unchanged, because this side does no check on
    ''' the text before calling goConverted.
    ''' </summary>
    Private Sub mnuPopupColumnsLTime6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPopupColumnsLTime6.Click

        Dim strStack As String = String.Empty

        Try

            goConverted.mnuPopupColumnsLTime6Click(DirectCast(sender, ToolStripMenuItem).Text)

        Catch exError As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), strStack)

            modOTError.LogError(exError, Err.Number, Err.Description, (exError.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strStack), True)

        End Try

    End Sub

    ''' <summary>
    ''' Last of the seven LTime items. The handlers that follow serve the STime families with the
    ''' same guard but different targets.
    ''' </summary>
    Private Sub mnuPopupColumnsLTime7_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPopupColumnsLTime7.Click

        Dim strStack As String = String.Empty

        Try

            goConverted.mnuPopupColumnsLTime7Click(DirectCast(sender, ToolStripMenuItem).Text)

        Catch exError As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), strStack)

            modOTError.LogError(exError, Err.Number, Err.Description, (exError.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strStack), True)

        End Try

    End Sub

    ''' <summary>
    ''' First of the seven STime Sig items. It forwards the clicked item's caption to
    ''' mnuPopupColumnsSTime1SigClick.
    ''' </summary>
    Private Sub mnuPopupColumnsSTime1Sig_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPopupColumnsSTime1Sig.Click

        Dim strStack As String = String.Empty

        Try

            ' The cast uses sender, not the mnuPopupColumnsSTime1Sig field. The body therefore
            ' still works if another ToolStripMenuItem is added to this Handles list, and it then
            ' forwards that item's caption.
            goConverted.mnuPopupColumnsSTime1SigClick(DirectCast(sender, ToolStripMenuItem).Text)

        Catch exError As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), strStack)

            modOTError.LogError(exError, Err.Number, Err.Description, (exError.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strStack), True)

        End Try

    End Sub

    ''' <summary>
    ''' The Try covers the whole call, so failures thrown anywhere inside goConverted's STime2Sig
    ''' handling reach this filter, not only failures on this line.
    ''' </summary>
    Private Sub mnuPopupColumnsSTime2Sig_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPopupColumnsSTime2Sig.Click

        Dim strStack As String = String.Empty

        Try

            goConverted.mnuPopupColumnsSTime2SigClick(DirectCast(sender, ToolStripMenuItem).Text)

        Catch exError As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), strStack)

            modOTError.LogError(exError, Err.Number, Err.Description, (exError.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strStack), True)

        End Try

    End Sub

    ''' <summary>
    ''' Err.Description reflects the exception's message, so the STime3Sig log entry carries the
    ''' same text the exception was raised with.
    ''' </summary>
    Private Sub mnuPopupColumnsSTime3Sig_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPopupColumnsSTime3Sig.Click

        Dim strStack As String = String.Empty

        Try

            goConverted.mnuPopupColumnsSTime3SigClick(DirectCast(sender, ToolStripMenuItem).Text)

        Catch exError As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), strStack)

            modOTError.LogError(exError, Err.Number, Err.Description, (exError.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strStack), True)

        End Try

    End Sub

    ''' <summary>
    ''' If goConverted is Nothing, this call raises NullReferenceException. That goes through the
    ''' same filter and log path as any other failure.
    ''' </summary>
    Private Sub mnuPopupColumnsSTime4Sig_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPopupColumnsSTime4Sig.Click

        Dim strStack As String = String.Empty

        Try

            goConverted.mnuPopupColumnsSTime4SigClick(DirectCast(sender, ToolStripMenuItem).Text)

        Catch exError As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), strStack)

            modOTError.LogError(exError, Err.Number, Err.Description, (exError.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strStack), True)

        End Try

    End Sub

    ''' <summary>
    ''' The catch block holds a single LogError call and there is no Finally, so a failing STime5Sig
    ''' click produces at most one log entry and no cleanup step.
    ''' </summary>
    Private Sub mnuPopupColumnsSTime5Sig_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPopupColumnsSTime5Sig.Click

        Dim strStack As String = String.Empty

        Try

            goConverted.mnuPopupColumnsSTime5SigClick(DirectCast(sender, ToolStripMenuItem).Text)

        Catch exError As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), strStack)

            modOTError.LogError(exError, Err.Number, Err.Description, (exError.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strStack), True)

        End Try

    End Sub

    ''' <summary>
    ''' The EventArgs parameter is never read. Everything passed on to goConverted comes from the
    ''' sender's caption.
    ''' </summary>
    Private Sub mnuPopupColumnsSTime6Sig_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPopupColumnsSTime6Sig.Click

        Dim strStack As String = String.Empty

        Try

            goConverted.mnuPopupColumnsSTime6SigClick(DirectCast(sender, ToolStripMenuItem).Text)

        Catch exError As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), strStack)

            modOTError.LogError(exError, Err.Number, Err.Description, (exError.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strStack), True)

        End Try

    End Sub

    ''' <summary>
    ''' Last Sig item. Like LTime, the Sig family has slots numbered 1 to 7, each with its own
    ''' handler and target.
    ''' </summary>
    Private Sub mnuPopupColumnsSTime7Sig_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPopupColumnsSTime7Sig.Click

        Dim strStack As String = String.Empty

        Try

            goConverted.mnuPopupColumnsSTime7SigClick(DirectCast(sender, ToolStripMenuItem).Text)

        Catch exError As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), strStack)

            modOTError.LogError(exError, Err.Number, Err.Description, (exError.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strStack), True)

        End Try

    End Sub


    ''' <summary>
    ''' First of the seven STime PD items. The structure is unchanged and the target is
    ''' mnuPopupColumnsSTime1PDClick.
    ''' </summary>
    Private Sub mnuPopupColumnsSTime1PD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPopupColumnsSTime1PD.Click

        Dim strStack As String = String.Empty

        Try

            goConverted.mnuPopupColumnsSTime1PDClick(DirectCast(sender, ToolStripMenuItem).Text)

        Catch exError As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), strStack)

            modOTError.LogError(exError, Err.Number, Err.Description, (exError.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strStack), True)

        End Try

    End Sub

    ''' <summary>
    ''' The handler is Private and matches the EventHandler signature. It is reached only through
    ''' the Click event wiring, not by calls from outside the class.
    ''' </summary>
    Private Sub mnuPopupColumnsSTime2PD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPopupColumnsSTime2PD.Click

        Dim strStack As String = String.Empty

        Try

            goConverted.mnuPopupColumnsSTime2PDClick(DirectCast(sender, ToolStripMenuItem).Text)

        Catch exError As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), strStack)

            modOTError.LogError(exError, Err.Number, Err.Description, (exError.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strStack), True)

        End Try

    End Sub

    ''' <summary>
    ''' The order matters for STime3PD. The filter runs first and fills strStack, and only then does
    ''' the catch body read it, so the log sees whatever the filter collected.
    ''' </summary>
    Private Sub mnuPopupColumnsSTime3PD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPopupColumnsSTime3PD.Click

        Dim strStack As String = String.Empty

        Try

            goConverted.mnuPopupColumnsSTime3PDClick(DirectCast(sender, ToolStripMenuItem).Text)

        Catch exError As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), strStack)

            modOTError.LogError(exError, Err.Number, Err.Description, (exError.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strStack), True)

        End Try

    End Sub

    ''' <summary>
    ''' STime4PD: an exception the filter lets through is not logged here. It is up to code further
    ''' up the call chain whether it is reported at all.
    ''' </summary>
    Private Sub mnuPopupColumnsSTime4PD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPopupColumnsSTime4PD.Click

        Dim strStack As String = String.Empty

        Try

            goConverted.mnuPopupColumnsSTime4PDClick(DirectCast(sender, ToolStripMenuItem).Text)

        Catch exError As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), strStack)

            modOTError.LogError(exError, Err.Number, Err.Description, (exError.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strStack), True)

        End Try

    End Sub

    ''' <summary>
    ''' STime5PD forwards to its own target. Sharing one handler across PD items would need the
    ''' caption alone to identify the slot, which this code does not assume.
    ''' </summary>
    Private Sub mnuPopupColumnsSTime5PD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPopupColumnsSTime5PD.Click

        Dim strStack As String = String.Empty

        Try

            goConverted.mnuPopupColumnsSTime5PDClick(DirectCast(sender, ToolStripMenuItem).Text)

        Catch exError As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), strStack)

            modOTError.LogError(exError, Err.Number, Err.Description, (exError.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strStack), True)

        End Try

    End Sub

    ''' <summary>
    ''' Any return value from the goConverted call is ignored. The STime6PD handler does nothing
    ''' after the call except leave the Try block.
    ''' </summary>
    Private Sub mnuPopupColumnsSTime6PD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPopupColumnsSTime6PD.Click

        Dim strStack As String = String.Empty

        Try

            goConverted.mnuPopupColumnsSTime6PDClick(DirectCast(sender, ToolStripMenuItem).Text)

        Catch exError As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), strStack)

            modOTError.LogError(exError, Err.Number, Err.Description, (exError.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strStack), True)

        End Try

    End Sub

    ''' <summary>
    ''' Last PD item. Seven PD handlers mirror the seven Sig and seven LTime handlers above.
    ''' </summary>
    Private Sub mnuPopupColumnsSTime7PD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPopupColumnsSTime7PD.Click

        Dim strStack As String = String.Empty

        Try

            goConverted.mnuPopupColumnsSTime7PDClick(DirectCast(sender, ToolStripMenuItem).Text)

        Catch exError As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), strStack)

            modOTError.LogError(exError, Err.Number, Err.Description, (exError.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strStack), True)

        End Try

    End Sub

    ''' <summary>
    ''' First of the seven STime Pat items. It forwards the caption to mnuPopupColumnsSTime1PatClick
    ''' under the same filtered catch.
    ''' </summary>
    Private Sub mnuPopupColumnsSTime1Pat_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPopupColumnsSTime1Pat.Click

        Dim strStack As String = String.Empty

        Try

            goConverted.mnuPopupColumnsSTime1PatClick(DirectCast(sender, ToolStripMenuItem).Text)

        Catch exError As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), strStack)

            modOTError.LogError(exError, Err.Number, Err.Description, (exError.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strStack), True)

        End Try

    End Sub

    ''' <summary>
    ''' STime2Pat: the exception filter is evaluated once per thrown exception and receives strStack
    ''' by argument. strStack is not reset between the filter and the catch body.
    ''' </summary>
    Private Sub mnuPopupColumnsSTime2Pat_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPopupColumnsSTime2Pat.Click

        Dim strStack As String = String.Empty

        Try

            goConverted.mnuPopupColumnsSTime2PatClick(DirectCast(sender, ToolStripMenuItem).Text)

        Catch exError As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), strStack)

            modOTError.LogError(exError, Err.Number, Err.Description, (exError.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strStack), True)

        End Try

    End Sub

    ''' <summary>
    ''' STime3Pat: the stack trace comes first in the logged text, so the managed call path is
    ''' visible even when the native section is empty.
    ''' </summary>
    Private Sub mnuPopupColumnsSTime3Pat_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPopupColumnsSTime3Pat.Click

        Dim strStack As String = String.Empty

        Try

            goConverted.mnuPopupColumnsSTime3PatClick(DirectCast(sender, ToolStripMenuItem).Text)

        Catch exError As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), strStack)

            modOTError.LogError(exError, Err.Number, Err.Description, (exError.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strStack), True)

        End Try

    End Sub

    ''' <summary>
    ''' STime4Pat: the final True is passed unchanged to LogError on every failure path. Each
    ''' handler in this class passes the same value.
    ''' </summary>
    Private Sub mnuPopupColumnsSTime4Pat_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPopupColumnsSTime4Pat.Click

        Dim strStack As String = String.Empty

        Try

            goConverted.mnuPopupColumnsSTime4PatClick(DirectCast(sender, ToolStripMenuItem).Text)

        Catch exError As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), strStack)

            modOTError.LogError(exError, Err.Number, Err.Description, (exError.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strStack), True)

        End Try

    End Sub

    ''' <summary>
    ''' STime5Pat: the cast result is used only to read Text. The handler does not change the menu
    ''' item's state, such as its checked mark, before forwarding.
    ''' </summary>
    Private Sub mnuPopupColumnsSTime5Pat_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPopupColumnsSTime5Pat.Click

        Dim strStack As String = String.Empty

        Try

            goConverted.mnuPopupColumnsSTime5PatClick(DirectCast(sender, ToolStripMenuItem).Text)

        Catch exError As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), strStack)

            modOTError.LogError(exError, Err.Number, Err.Description, (exError.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strStack), True)

        End Try

    End Sub

    ''' <summary>
    ''' STime6Pat follows the same pattern. Any change to the logging format would need repeating
    ''' across all 31 handlers, since none share a helper.
    ''' </summary>
    Private Sub mnuPopupColumnsSTime6Pat_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPopupColumnsSTime6Pat.Click

        Dim strStack As String = String.Empty

        Try

            goConverted.mnuPopupColumnsSTime6PatClick(DirectCast(sender, ToolStripMenuItem).Text)

        Catch exError As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), strStack)

            modOTError.LogError(exError, Err.Number, Err.Description, (exError.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strStack), True)

        End Try

    End Sub

    ''' <summary>
    ''' Last Pat item. The next group, PName, has only three slots instead of seven.
    ''' </summary>
    Private Sub mnuPopupColumnsSTime7Pat_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPopupColumnsSTime7Pat.Click

        Dim strStack As String = String.Empty

        Try

            goConverted.mnuPopupColumnsSTime7PatClick(DirectCast(sender, ToolStripMenuItem).Text)

        Catch exError As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), strStack)

            modOTError.LogError(exError, Err.Number, Err.Description, (exError.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strStack), True)

        End Try

    End Sub

    ''' <summary>
    ''' First of the three STime PName items. It forwards the caption to
    ''' mnuPopupColumnsSTime1PNameClick.
    ''' </summary>
    Private Sub mnuPopupColumnsSTime1PName_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPopupColumnsSTime1PName.Click

        Dim strStack As String = String.Empty

        Try

            goConverted.mnuPopupColumnsSTime1PNameClick(DirectCast(sender, ToolStripMenuItem).Text)

        Catch exError As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), strStack)

            modOTError.LogError(exError, Err.Number, Err.Description, (exError.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strStack), True)

        End Try

    End Sub

    ''' <summary>
    ''' STime2PName: the error details and heading text are identical to every other handler, so log
    ''' entries from this item can be told apart only by their stack traces.
    ''' </summary>
    Private Sub mnuPopupColumnsSTime2PName_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPopupColumnsSTime2PName.Click

        Dim strStack As String = String.Empty

        Try

            goConverted.mnuPopupColumnsSTime2PNameClick(DirectCast(sender, ToolStripMenuItem).Text)

        Catch exError As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), strStack)

            modOTError.LogError(exError, Err.Number, Err.Description, (exError.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strStack), True)

        End Try

    End Sub

    ''' <summary>
    ''' Last handler in the class, for STime3PName. There are no PName slots 4 to 7 here, and adding
    ''' one means a new control, a new handler and a matching goConverted method.
    ''' </summary>
    Private Sub mnuPopupColumnsSTime3PName_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPopupColumnsSTime3PName.Click

        Dim strStack As String = String.Empty

        Try

            goConverted.mnuPopupColumnsSTime3PNameClick(DirectCast(sender, ToolStripMenuItem).Text)

        Catch exError As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), strStack)

            ' A failure here is logged exactly like the others, and the click then returns without
            ' further action.
            modOTError.LogError(exError, Err.Number, Err.Description, (exError.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strStack), True)

        End Try

    End Sub

#End Region

#End Region


End Class
