' Sets up an alert's sound and message options. On load it lists the .wav files from the WAV
' folder under AppPath() without their extension and preselects the one matching SoundFile,
' ignoring case. Choosing a different entry plays it as a preview, but only once mbLoaded is True.
' Programmatic selections clear that flag first so they stay silent. Closing with OK is refused
' while Play Sound is checked and no sound is chosen. Each handler logs, through LogError, the
' exceptions that its FilterNativeException filter accepts.
Imports VelnoMex
Imports ZenveLor
Imports System.IO
Public Class frmTradeViewTraderAlert
    Inherits ZenveLor.frmBase

    ''' <summary>
    ''' Gates the preview in lstWAVFile_SelectedIndexChanged. It stays False until Load finishes and
    ''' is cleared briefly around programmatic selections.
    ''' </summary>
    Private mbLoaded As Boolean
    ''' <summary>
    ''' Sound name without the .wav extension, set by the caller before the form loads so that Load
    ''' can preselect it.
    ''' </summary>
    Public SoundFile As String

    Private Sub frmTradeViewTraderAlert_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Const csFUNCTION As String = "frmTradeViewTraderAlert_Load"

        Dim sBT_ExceptionStack As String = String.Empty
        Try

            Dim di As New DirectoryInfo((AppPath() & "\WAV\").Trim)
            Dim fi As FileInfo
            Dim lIdx As Integer

            For Each fi In di.GetFiles("*.wav")

                ' Removes the last four characters, the ".wav" suffix: "Bell.wav" becomes "Bell".
                ' cmdTestWAV_Click adds the suffix back to build the path.
                lstWAVFile.Items.Add(fi.Name.Substring(0, fi.Name.Length - 4))

            Next

            ' The loop does not stop at a match, so on several case-insensitive matches the last
            ' one stays selected. With no match the selection is left unchanged.
            For lIdx = 0 To lstWAVFile.Items.Count - 1

                If StrComp(lstWAVFile.Items(lIdx), SoundFile, CompareMethod.Text) = 0 Then

                    lstWAVFile.SelectedIndex = lIdx

                End If

            Next

            ' Set only after preselection, so the SelectedIndex assignment above plays no preview.
            ' If an exception is caught earlier, the flag stays False and changing the selection
            ' never previews.
            mbLoaded = True

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sBT_ExceptionStack)
            Const lEH_ID As Integer = 90340
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sBT_ExceptionStack, True)
        End Try
    End Sub

    Private Sub cmdBrowseSoundFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdBrowseSoundFile.Click

        Const csFUNCTION As String = "cmdBrowseSoundFile_Click"

        Dim sBT_ExceptionStack As String = String.Empty
        Try

            Dim lIdx As Integer
            Dim frm As New frmAlertSounds
            Dim sFilename As String = ""

            ' The chooser is initialized before it is shown and disposed on both the cancel path
            ' and the accept path.
            frm.Initialize()

            If frm.ShowDialog <> Windows.Forms.DialogResult.OK Then

                frm.Dispose()
                Exit Sub

            End If

            frm.GetValue(sFilename)
            frm.Dispose()

            ' An empty name means nothing was picked, so the current selection is kept.
            If sFilename.Length = 0 Then

                Exit Sub

            End If

            ' The returned name must equal a list entry, ignoring case. If none matches, the
            ' method ends without changing the selection.
            For lIdx = 0 To lstWAVFile.Items.Count - 1

                If StrComp(lstWAVFile.Items(lIdx), sFilename, CompareMethod.Text) = 0 Then

                    ' Clearing the flag around the assignment keeps this selection from triggering
                    ' a preview.
                    mbLoaded = False

                    lstWAVFile.SelectedIndex = lIdx

                    mbLoaded = True

                    Exit Sub

                End If

            Next

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sBT_ExceptionStack)
            Const lEH_ID As Integer = 90341
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sBT_ExceptionStack, True)
        End Try
    End Sub

    Protected Overrides Sub TranslateForm()

        Me.Text = TL("TradeView Trader Alert")

    End Sub

    Private Sub frmTradeViewTraderAlert_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing

        Const csFUNCTION As String = "frmTradeViewTraderAlert_FormClosing"

        Dim sBT_ExceptionStack As String = String.Empty
        Try

            ' Validation applies only to an OK close; any other close skips it.
            If Me.DialogResult <> Windows.Forms.DialogResult.OK Then Exit Sub

            If chkPlaySound.Checked Then

                ' Text is empty when no entry is selected. Setting e.Cancel keeps the dialog open
                ' so the user can fix the choice.
                If lstWAVFile.Text = String.Empty Then

                    MessageBox.Show(TL("Please enter or select a valid sound, or uncheck ""Play Sound""."), TL("TradeView Alert Error"), MessageBoxButtons.OK, MessageBoxIcon.Error)
                    e.Cancel = True

                End If

            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sBT_ExceptionStack)
            Const lEH_ID As Integer = 90379
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sBT_ExceptionStack, True)
        End Try
    End Sub

    Private Sub lstWAVFile_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstWAVFile.SelectedIndexChanged

        Const csFUNCTION As String = "lstWAVFile_SelectedIndexChanged"

        Dim sBT_ExceptionStack As String = String.Empty
        Try
            If Not mbLoaded Then Exit Sub

            ' Reuses the test handler, which ignores its sender and e arguments, so passing
            ' Nothing is harmless.
            cmdTestWAV_Click(Nothing, Nothing)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sBT_ExceptionStack)
            Const lEH_ID As Integer = 90380
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sBT_ExceptionStack, True)
        End Try
    End Sub

    Private Sub cmdTestWAV_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdTestWAV.Click

        Const csFUNCTION As String = "cmdTestWAV_Click()"

        Dim sBT_ExceptionStack As String = String.Empty
        Try

            ' Rebuilds the path from the selected name, so "Bell" plays AppPath()\WAV\Bell.wav.
            ' With no selection the name part is empty.
            CUtility.PlaySound(AppPath() & "\WAV\" & lstWAVFile.Text & ".wav")

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sBT_ExceptionStack)
            Const lEH_ID As Integer = 90343
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sBT_ExceptionStack, True)
        End Try
    End Sub

    Private Sub chkDisplayMessage_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkDisplayMessage.CheckedChanged

        Const csFUNCTION As String = "chkDisplayMesasge_CheckedChanged()"

        Dim sBT_ExceptionStack As String = String.Empty
        Try

            ' The auto-close checkbox, the seconds box and their label are only usable while a
            ' message is set to display.
            chkAutoClose.Enabled = chkDisplayMessage.Checked
            numAutoCloseSeconds.Enabled = chkDisplayMessage.Checked
            lblSeconds.Enabled = chkDisplayMessage.Checked

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sBT_ExceptionStack)
            Const lEH_ID As Integer = 90345
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sBT_ExceptionStack, True)
        End Try
    End Sub

End Class
