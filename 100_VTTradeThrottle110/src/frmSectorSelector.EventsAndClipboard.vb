' Swaps the captions on four group panels between symbol and group wording according to each
' panel's method selection. It also maps Ctrl+D, Ctrl+C and Ctrl+V to resetting, copying and
' pasting the settings of the tab currently shown. All three actions share one temporary ini file:
' reset writes placeholder values under a dummy section and loads them back, copy saves the tab
' under a fixed section and puts a marker string on the clipboard, and paste reloads that section
' only when the clipboard text starts with the marker. Every handler logs exceptions that pass the
' native exception filter.
Option Explicit On
Option Strict On

Imports VelnoMex
Imports VelnoMex.modAppUtils
Imports ZenveLor.modOTError

Partial Public Class frmSectorSelector
    Inherits VelnoMex.frmThrottleBase

    '==================================================================================================
    '== MULTI-SELECT EVENTS - SECTOR/GROUPs PAGE
    '==================================================================================================
    Private Sub cmdGroup4_Method_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tabControl.SelectedIndexChanged, cmdGroup4_Method.SelectedIndexChanged
        ' Starts empty; the When filter receives it before the Catch body puts it into the logged
        ' stack text.
        Dim nativeExceptionInfo As String = String.Empty
        Try
            ' Also runs on tabControl.SelectedIndexChanged, so switching tabs refreshes the
            ' captions. Only index 2 (the third method) gives symbol wording; any other index,
            ' including -1 with nothing selected, falls through to group wording.
            If cmdGroup4_Method.SelectedIndex = 2 Then
                optGroup4_MS_Simple.Text = "All Symbols:"
                optGroup4_MS_MultiPairs.Text = "Symbol Pairs:"
                optGroup4_MS_MultiETFs.Text = "Multiple Symbols:"
                lblGroup4_MS_MaxETFs.Text = "Max Symbols Selected:"
                ' Leaving here stops the group captions below from overwriting the symbol
                ' captions.
                Exit Sub
            End If
            optGroup4_MS_Simple.Text = "All Groups:"
            optGroup4_MS_MultiPairs.Text = "Group Pairs:"
            optGroup4_MS_MultiETFs.Text = "Multiple Groups:"
            lblGroup4_MS_MaxETFs.Text = "Max Groups Selected:"
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeExceptionInfo)
            ' Reached only when FilterNativeException returns True; otherwise this handler does
            ' not catch the exception and it propagates to the caller.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeExceptionInfo, True)
        End Try
    End Sub
    ''' <summary>
    ''' Same caption switch as the group 4 handler, applied to the group 3 controls.
    ''' </summary>
    Private Sub cmdGroup3_Method_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tabControl.SelectedIndexChanged, cmdGroup3_Method.SelectedIndexChanged
        Dim nativeExceptionInfo As String = String.Empty
        Try
            If cmdGroup3_Method.SelectedIndex = 2 Then
                optGroup3_MS_Simple.Text = "All Symbols:"
                optGroup3_MS_MultiPairs.Text = "Symbol Pairs:"
                optGroup3_MS_MultiETFs.Text = "Multiple Symbols:"
                lblGroup3_MS_MaxETFs.Text = "Max Symbols Selected:"
                Exit Sub
            End If
            optGroup3_MS_Simple.Text = "All Groups:"
            optGroup3_MS_MultiPairs.Text = "Group Pairs:"
            optGroup3_MS_MultiETFs.Text = "Multiple Groups:"
            lblGroup3_MS_MaxETFs.Text = "Max Groups Selected:"
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeExceptionInfo, True)
        End Try
    End Sub
    ''' <summary>
    ''' Same caption switch, applied to the group 2 controls.
    ''' </summary>
    Private Sub cmdGroup2_Method_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tabControl.SelectedIndexChanged, cmdGroup2_Method.SelectedIndexChanged
        Dim nativeExceptionInfo As String = String.Empty
        Try
            If cmdGroup2_Method.SelectedIndex = 2 Then
                optGroup2_MS_Simple.Text = "All Symbols:"
                optGroup2_MS_MultiPairs.Text = "Symbol Pairs:"
                optGroup2_MS_MultiETFs.Text = "Multiple Symbols:"
                lblGroup2_MS_MaxETFs.Text = "Max Symbols Selected:"
                Exit Sub
            End If
            optGroup2_MS_Simple.Text = "All Groups:"
            optGroup2_MS_MultiPairs.Text = "Group Pairs:"
            optGroup2_MS_MultiETFs.Text = "Multiple Groups:"
            lblGroup2_MS_MaxETFs.Text = "Max Groups Selected:"
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeExceptionInfo, True)
        End Try
    End Sub
    ''' <summary>
    ''' Same caption switch, applied to the group 1 controls.
    ''' </summary>
    Private Sub cmdGroup1_Method_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tabControl.SelectedIndexChanged, cmdGroup1_Method.SelectedIndexChanged
        Dim nativeExceptionInfo As String = String.Empty
        Try
            If cmdGroup1_Method.SelectedIndex = 2 Then
                optGroup1_MS_Simple.Text = "All Symbols:"
                optGroup1_MS_MultiPairs.Text = "Symbol Pairs:"
                optGroup1_MS_MultiETFs.Text = "Multiple Symbols:"
                lblGroup1_MS_MaxETFs.Text = "Max Symbols Selected:"
                Exit Sub
            End If
            optGroup1_MS_Simple.Text = "All Groups:"
            optGroup1_MS_MultiPairs.Text = "Group Pairs:"
            optGroup1_MS_MultiETFs.Text = "Multiple Groups:"
            lblGroup1_MS_MaxETFs.Text = "Max Groups Selected:"
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeExceptionInfo, True)
        End Try
    End Sub
    Private Sub frmSectorSelector_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Dim nativeExceptionInfo As String = String.Empty
        Try
            ' Any key pressed without Ctrl is ignored; with Ctrl, only D, C and V do anything.
            If (e.Control = False) Then Exit Sub

            'CTRL-D = RESET TO DEFAULT VALUES
            If (e.KeyCode = Keys.D) Then
                ResetToDefaultValues()

            'CTRL-C = Copy
            ElseIf (e.KeyCode = Keys.C) Then
                CopyValuesToClipboard()

            ElseIf (e.KeyCode = Keys.V) Then
                ' Ctrl+V pastes what an earlier Ctrl+C stored, possibly copied from a different
                ' tab.
                PasteValuesFromClipboard()

            End If
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeExceptionInfo, True)
        End Try
    End Sub
    Private Sub ResetToDefaultValues()
        ' Copy, paste and reset all use this same file, so a copy and a later paste exchange data
        ' through the file; the clipboard only carries a marker.
        Using ini As New CIni(AppPath() & "\PrivoTra\TempIni.otd", "Ini")

            'We need to make sure that the settings are posted to the ini file
            '(For the CURRENTLY selected tab) with default values 
            ini.SaveData("_DummyOmniFundResetToDefaultValues_", "Group0_MaxBP", 0) '0 as the last value will cause us to reset to default values...
            ' The zero count goes in the "__Group0" subsection, next to the zero MaxBP value
            ' written in the parent section above.
            ini.SaveData("_DummyOmniFundResetToDefaultValues__Group0", "NumSymbols", 0) '# of fund legs also causes the defaults to be set
            ini.SaveData("_DummyOmniFundResetToDefaultValues__Group0", "TradePlan", "(None)") '# of fund legs also causes the defaults to be set

            ' The tab is passed as SelectedIndex + 1, so the second tab (index 1) passes 2; only
            ' the selected tab is reloaded from the placeholder values.
            LoadCustomSettingsInternal(ini, "_DummyOmniFundResetToDefaultValues_", tabControl.SelectedIndex + 1, 0)
        End Using
    End Sub
    Private Sub CopyValuesToClipboard()
        Using ini As New CIni(AppPath() & "\PrivoTra\TempIni.otd", "Ini")
            ' The section name must match the one in PasteValuesFromClipboard character for
            ' character, or a paste reads a different section.
            SaveCustomSettingsInternal(ini, "_ClibpoardCopy_", tabControl.SelectedIndex + 1, 0)
            ' Replaces whatever text the clipboard held; paste later checks that the text starts
            ' with this marker.
            System.Windows.Forms.Clipboard.SetText("_##PRIVOTRA COPY/PASTE FEATURE##_") 'for valiting clipboard values when pasting
        End Using
    End Sub
    ''' <summary>
    ''' Exits without loading when the clipboard text does not start with the marker, for example
    ''' after another program has replaced it; Clipboard.GetText returns an empty string when no
    ''' text is present.
    ''' </summary>
    Private Sub PasteValuesFromClipboard()
        'IF THERE IS NO TEXT IN CLIPBOARD IN VALID FORMAT - THEN EXIT SUB...
        If System.Windows.Forms.Clipboard.GetText.StartsWith("_##PRIVOTRA COPY/PASTE FEATURE##_") = False Then Exit Sub
        Using ini As New CIni(AppPath() & "\PrivoTra\TempIni.otd", "Ini")
            ' Loads whatever the last copy saved into the tab that is selected now, not
            ' necessarily the tab it was copied from.
            LoadCustomSettingsInternal(ini, "_ClibpoardCopy_", tabControl.SelectedIndex + 1, 0)
        End Using
    End Sub
    '==================================================================================================


End Class
