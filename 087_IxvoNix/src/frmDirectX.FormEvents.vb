' Relays this form's window, mouse, keyboard and paint events to goConverted, tagging each call
' with mnWindowID so the receiver knows which window raised it. Most form events first check that
' goConverted and goGlobals exist and that goGlobals.gbExit is not set, so nothing is forwarded
' once shutdown has begun. Mouse and key handlers turn WinForms enums into small Short codes
' before forwarding. Popup menu Opening handlers enable items from goGlobals.ServerGameMode or
' clipboard content, and Click handlers hand the command to goConverted. Every handler funnels
' exceptions through the same native-aware filter and LogError call.
Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports VelnoMex.modUtilityMain
Imports ZenveLor.modOTError
Imports VelnoMex.gleDllProc

Partial Public Class frmDirectX
    Inherits ZenveLor.frmBase
    Implements ZenveLor.IVTMDIMainUIPopup

    ''' <summary>
    ''' Tells goConverted which native window now backs this form, using the custom handle when one
    ''' is set and the form's own handle otherwise.
    ''' </summary>
    Private Sub mdiMain_HandleCreated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.HandleCreated

        ' Starts empty so the log text below is still well formed if the filter adds no native
        ' details.
        Dim nativeExceptionInfo As String = String.Empty

        ' The Catch uses an exception filter, which runs before the stack unwinds, while
        ' Marshal.GetExceptionPointers still describes the active exception. Only exceptions for
        ' which FilterNativeException returns True are caught and logged here; any others
        ' propagate out of the handler.
        Try

            If Not goConverted Is Nothing Then
                If goGlobals Is Nothing Then Exit Sub
                If goGlobals.gbExit Then Exit Sub

                ' A non-zero mnCustomWindowHandle takes priority over Me.Handle, so the handle
                ' passed on may belong to a different window than this form.
                If mnCustomWindowHandle <> 0 Then
                    goConverted.HandleCreated(mnWindowID, mnCustomWindowHandle)
                Else
                    goConverted.HandleCreated(mnWindowID, Me.Handle.ToInt32)
                End If
            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeExceptionInfo, True)
        End Try

    End Sub

    ''' <summary>
    ''' Forwards moves only while the application is not exiting; goConverted receives just the
    ''' window ID and must read the new position itself.
    ''' </summary>
    Private Sub mdiMain_Move(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Move

        Dim nativeExceptionInfo As String = String.Empty

        Try
            If Not goConverted Is Nothing Then
                If goGlobals Is Nothing Then Exit Sub
                If goGlobals.gbExit Then Exit Sub

                goConverted.FormMove(mnWindowID)
            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeExceptionInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Turns a user close into a minimize so the form survives and can be restored later.
    ''' </summary>
    Private Sub frmDirectX_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Dim nativeExceptionInfo As String = String.Empty

        Try
            ' When the sender is an mdiMain, the close is left untouched and nothing below runs.
            If TypeOf sender Is mdiMain Then Exit Sub

            ' Only UserClosing is cancelled; other close reasons, such as the MDI parent or the
            ' application shutting down, let the form close normally.
            If e.CloseReason = System.Windows.Forms.CloseReason.UserClosing Then
                'don't close child form - just minimize it
                e.Cancel = True
                Me.WindowState = System.Windows.Forms.FormWindowState.Minimized
            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeExceptionInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Like Move, forwards only the window ID, and only while goConverted and goGlobals exist and
    ''' gbExit is false.
    ''' </summary>
    Private Sub mdiMain_Resize(ByVal sender As Object, ByVal eventArgs As System.EventArgs) Handles Me.Resize

        Dim nativeExceptionInfo As String = String.Empty

        Try
            If Not goConverted Is Nothing Then
                If goGlobals Is Nothing Then Exit Sub
                If goGlobals.gbExit Then Exit Sub

                goConverted.FormResize(mnWindowID)
            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeExceptionInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Only goConverted is checked here, not goGlobals or gbExit, so frames are still presented
    ''' during shutdown as long as goConverted exists.
    ''' </summary>
    Private Sub mdiMain_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint

        Dim nativeExceptionInfo As String = String.Empty

        Try
            If Not goConverted Is Nothing Then
                goConverted.PresentDirectX()
            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeExceptionInfo, True)
        End Try
    End Sub


    ''' <summary>
    ''' Forwards double-clicks under the same null and exit checks as the other form events.
    ''' </summary>
    Public Sub mdiMain_DoubleClick(ByVal eventSender As Object, ByVal eventArgs As System.EventArgs) Handles Me.DoubleClick

        Dim nativeExceptionInfo As String = String.Empty

        Try

            If Not goConverted Is Nothing Then
                If goGlobals Is Nothing Then Exit Sub
                If goGlobals.gbExit Then Exit Sub

                goConverted.FormDblClick(mnWindowID)
            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeExceptionInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Tells goConverted the pointer has left this window, under the same guards.
    ''' </summary>
    Private Sub mdiMain_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MouseLeave

        Dim nativeExceptionInfo As String = String.Empty

        Try

            If Not goConverted Is Nothing Then
                If goGlobals Is Nothing Then Exit Sub
                If goGlobals.gbExit Then Exit Sub

                goConverted.FormMouseLeave(mnWindowID)
            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeExceptionInfo, True)
        End Try
    End Sub


    ''' <summary>
    ''' Unlike the other mouse handlers, modifiers here come from My.Computer.Keyboard rather than
    ''' Control.ModifierKeys, with different bit values.
    ''' </summary>
    Private Sub mdiMain_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseWheel

        Dim nativeExceptionInfo As String = String.Empty
        Dim nShift As Short = 0
        Dim nButton As Short
        Dim lDelta As Integer

        Try
            ' These guards run before any conversion, so nothing is computed once shutdown has
            ' begun.
            If goConverted Is Nothing Then Exit Sub
            If goGlobals Is Nothing Then Exit Sub
            If goGlobals.gbExit Then Exit Sub

            ' MouseButtons.Left is &H100000, Right &H200000 and Middle &H400000, so integer
            ' division gives 1, 2 or 4, and Left plus Right (&H300000) gives 3.
            nButton = CShort(e.Button \ &H100000)
            lDelta = e.Delta

            ' Shift sets bit 4 and Ctrl sets bit 8, so both held gives 12; Alt adds nothing.
            If My.Computer.Keyboard.ShiftKeyDown Then
                nShift = nShift Or 4S
            End If
            If My.Computer.Keyboard.CtrlKeyDown Then
                nShift = nShift Or 8S
            End If

            ' Delta keeps the sign from WinForms, and X and Y are client coordinates of this form.
            goConverted.FormMouseWheel(mnWindowID, nButton, nShift, lDelta, e.X, e.Y)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeExceptionInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Converts the button and modifiers to Short codes, then passes them with the client position
    ''' to goConverted.
    ''' </summary>
    Public Sub mdiMain_MouseDown(ByVal eventSender As Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown

        Dim nativeExceptionInfo As String = String.Empty
        Dim nShift, nButton As Short
        Dim sngX, sngY As Single

        Try

            ' Dividing by &H100000 maps Left to 1, Right to 2 and Middle to 4; for example, a
            ' right click (&H200000) gives 2.
            nButton = CShort(eventArgs.Button \ &H100000)
            ' Keys.Shift is &H10000, Control &H20000 and Alt &H40000, so the division yields 1, 2
            ' and 4; Shift with Ctrl (&H30000) gives 3.
            nShift = CShort(System.Windows.Forms.Control.ModifierKeys \ &H10000)
            sngX = eventArgs.X
            sngY = eventArgs.Y

            ' The conversions above happen before this guard, so they run even when the call is
            ' skipped.
            If Not goConverted Is Nothing Then
                If goGlobals Is Nothing Then Exit Sub
                If goGlobals.gbExit Then Exit Sub

                goConverted.FormMouseDown(mnWindowID, nButton, nShift, sngX, sngY)
            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeExceptionInfo, True)
        End Try


    End Sub

    ''' <summary>
    ''' Uses the same button and modifier encoding as MouseDown and reports every move while the
    ''' guards pass.
    ''' </summary>
    Public Sub mdiMain_MouseMove(ByVal eventSender As Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove

        Dim nativeExceptionInfo As String = String.Empty
        Dim sngX As Single
        Dim sngY As Single
        Dim nShift As Short
        Dim nButton As Short

        Try
            nButton = CShort(eventArgs.Button \ &H100000)
            nShift = CShort(System.Windows.Forms.Control.ModifierKeys \ &H10000)
            sngX = eventArgs.X
            sngY = eventArgs.Y

            If Not goConverted Is Nothing Then

                If goGlobals Is Nothing Then Exit Sub
                If goGlobals.gbExit Then Exit Sub

                goConverted.FormMouseMove(mnWindowID, nButton, nShift, sngX, sngY)
            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeExceptionInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors MouseDown with the same encoding, so goConverted can pair each press with its
    ''' release.
    ''' </summary>
    Public Sub mdiMain_MouseUp(ByVal eventSender As Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp

        Dim nativeExceptionInfo As String = String.Empty
        Dim nShift, nButton As Short
        Dim sngX, sngY As Single

        Try
            nButton = CShort(eventArgs.Button \ &H100000)
            nShift = CShort(System.Windows.Forms.Control.ModifierKeys \ &H10000)
            sngX = eventArgs.X
            sngY = eventArgs.Y
            If Not goConverted Is Nothing Then

                If goGlobals Is Nothing Then Exit Sub
                If goGlobals.gbExit Then Exit Sub

                goConverted.FormMouseUp(mnWindowID, nButton, nShift, sngX, sngY)
            End If
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeExceptionInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Passes the raw key code and a modifier code built the same way as in the mouse handlers.
    ''' </summary>
    Private Sub mdiMain_KeyDown(ByVal eventSender As Object, ByVal eventArgs As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown

        Dim nativeExceptionInfo As String = String.Empty

        Dim nKeyCode As Short
        Dim nShift As Short

        Try
            nKeyCode = eventArgs.KeyCode
            ' KeyData holds the key in its low 16 bits and modifiers above them, so integer
            ' division drops the key; Ctrl+A (&H20041) gives 2.
            nShift = eventArgs.KeyData \ &H10000

            If Not goConverted Is Nothing Then
                If goGlobals Is Nothing Then Exit Sub
                If goGlobals.gbExit Then Exit Sub

                goConverted.FormKeyDown(mnWindowID, nKeyCode, nShift)

            End If
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeExceptionInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Lets goConverted see each typed character and writes the resulting code back to the event.
    ''' </summary>
    Private Sub mdiMain_KeyPress(ByVal eventSender As Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress

        Dim nativeExceptionInfo As String = String.Empty
        Dim nKeyAscii As Short

        Try
            ' Asc gives the character's code in the current code page, held as a Short.
            nKeyAscii = Asc(eventArgs.KeyChar)

            ' The same three guards as the other handlers are folded into one condition, but here
            ' a failed guard still lets the write-back below run.
            If Not goConverted Is Nothing AndAlso Not goGlobals Is Nothing AndAlso Not goGlobals.gbExit Then
                goConverted.FormKeyPress(mnWindowID, nKeyAscii)
            End If

            ' Writes nKeyAscii back into KeyChar, so any change to it made during the call reaches
            ' the control.
            eventArgs.KeyChar = Chr(nKeyAscii)

            ' A code of 0 marks the key handled, so the control discards the character.
            If nKeyAscii = 0 Then
                eventArgs.Handled = True
            End If
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeExceptionInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Refreshes the Start Game Mode items each time the menu opens, so they reflect the current
    ''' server state.
    ''' </summary>
    Private Sub mnuPopupPlayback_Opening(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles mnuPopupPlayback.Opening

        Dim nativeExceptionInfo As String = String.Empty

        Try
            ' Both start entries are disabled while a server game mode is running, which blocks
            ' starting a second one.
            mnuPopupStartGameMode.Enabled = Not goGlobals.ServerGameMode
            mnuStartGameModeStudent.Enabled = Not goGlobals.ServerGameMode
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeExceptionInfo, True)
        End Try

    End Sub

    ''' <summary>
    ''' Sets the End Game and Start as Student items to opposite states from the same flag.
    ''' </summary>
    Private Sub mnuPopupTransformMultiplier_Opening(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles mnuPopupTransformMultiplier.Opening

        Dim nativeExceptionInfo As String = String.Empty

        Try
            ' End Game is enabled only during server game mode; Start as Student only outside it.
            mnuPopupTransformMultiplierEndGame.Enabled = goGlobals.ServerGameMode
            mnuPopupTransformMultiplierStartGameAsStudent.Enabled = Not goGlobals.ServerGameMode
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeExceptionInfo, True)
        End Try

    End Sub

    ''' <summary>
    ''' Enables the paste entries only when the clipboard holds symbols, checking once as the menu
    ''' opens.
    ''' </summary>
    Private Sub mnuPopupFL_Opening(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles mnuPopupFL.Opening
        Dim nativeExceptionInfo As String = String.Empty

        Try
            ' Read once so all three paste items share one result instead of querying the
            ' clipboard three times.
            Dim lClipboardContainsSymbols As Boolean = IsSymbolsClipboardContent()

            mnuPopupPasteSymbolsNewGroup.Enabled = lClipboardContainsSymbols
            mnuPopupPasteSymbolsThisGroup.Enabled = lClipboardContainsSymbols
            mnuPopupPasteSymbolsAutoGroup.Enabled = lClipboardContainsSymbols

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeExceptionInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' This and the following Click handlers call goConverted directly, without the goGlobals and
    ''' gbExit checks the form events use.
    ''' </summary>
    Private Sub mnuPopupFLPlot_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuPopupFLPlot.Click
        Dim nativeExceptionInfo As String = String.Empty

        Try
            goConverted.mnuPopupFLPlotClick()
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeExceptionInfo, True)
        End Try
    End Sub

    Private Sub mnuPopupFLPlotFloating_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuPopupFLPlotFloating.Click
        Dim nativeExceptionInfo As String = String.Empty

        Try
            goConverted.mnuPopupFLPlotFloatingClick()
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeExceptionInfo, True)
        End Try
    End Sub

    Private Sub mnuPopupFLCreateChartBook_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuPopupFLCreateChartBook.Click
        Dim nativeExceptionInfo As String = String.Empty

        Try
            goConverted.mnuPopupFLCreateChartBookClick()
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeExceptionInfo, True)
        End Try
    End Sub

    Private Sub mnuPopupFLPlotAllFloating_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuPopupFLPlotAllFloating.Click
        Dim nativeExceptionInfo As String = String.Empty

        Try
            goConverted.mnuPopupFLPlotAllFloatingClick()
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeExceptionInfo, True)
        End Try
    End Sub

    Public Sub mnuPopupAddSymbol_Click(ByVal eventSender As Object, ByVal eventArgs As System.EventArgs) Handles mnuPopupAddSymbol.Click
        Dim nativeExceptionInfo As String = String.Empty

        Try
            goConverted.mnuPopupAddSymbolClick()
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeExceptionInfo, True)
        End Try

    End Sub

    ''' <summary>
    ''' Routes to goConverted.mnuPopupFLCopySymbolsClick, whose name differs from this menu item's
    ''' name.
    ''' </summary>
    Private Sub mnuPopupCopySymbols_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuPopupCopySymbols.Click
        Dim nativeExceptionInfo As String = String.Empty

        Try
            goConverted.mnuPopupFLCopySymbolsClick()
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & nativeExceptionInfo, True)
        End Try
    End Sub

End Class
