''' <summary>
''' Shows a modal, always-on-top prompt that offers an update to a named release and returns the
''' user's choice. UpdateRelease fills in the title and message, resets the choice, and then blocks
''' in ShowDialog. While the dialog is open, cmdUpdate_Click and cmdRemindMeLater_Click store into
''' mbUpdateNow and mnListIndex, which UpdateRelease reads after the dialog closes.
''' </summary>
<ComClass(frmUpdateReleaseClassID, frmUpdateReleaseInterfaceID)> _
Public Class frmUpdateRelease
    Inherits ZenveLor.frmBase

    Private mbUpdateNow As Boolean
    Private mnListIndex As Integer

    Public Function UpdateRelease(ByVal sRelease As String, ByVal bPreRelease As Boolean, ByRef nNumDays As Integer) As Boolean
        Dim sNativeStackDump As String = String.Empty
        Try
            Me.Text = ZenveLor.modLocalize.TL("Update to %1?", sRelease)
            Me.lblReleaseInfo.Text = ZenveLor.modLocalize.TL("A new %1 is available. " & vbNewLine & "Would you like to run the updater to get '%2'?", IIf(bPreRelease, "pre-release", "release"), sRelease)
            ' Reset before showing so that a choice left from an earlier call on the same instance
            ' is not returned again.
            mbUpdateNow = False
            ' Preselects the second entry, which the Select below maps to 7 days.
            Me.cmbRemindMeLater.SelectedIndex = 1
            VelnoMex.CUtility.MakeWindowStayOnTop(Me.Handle, True)
            Me.ShowDialog()
            UpdateRelease = mbUpdateNow
            ' mnListIndex changes only in cmdRemindMeLater_Click, so if that never ran it keeps
            ' its earlier value (0 at first, giving 0 days); an index outside 0 to 3 leaves
            ' nNumDays as passed in.
            Select Case mnListIndex
                Case 0
                    nNumDays = 0
                Case 1
                    nNumDays = 7
                Case 2
                    nNumDays = 14
                Case 3
                    nNumDays = 30
            End Select
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStackDump)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackDump, False)
        End Try
    End Function

    Private Sub cmdUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdUpdate.Click
        Dim sNativeStackDump As String = String.Empty
        Try
            mbUpdateNow = True
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStackDump)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackDump, True)
        End Try
    End Sub

    Private Sub cmdRemindMeLater_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRemindMeLater.Click
        Dim sNativeStackDump As String = String.Empty
        Try
            ' Reads the selection only at click time.
            mnListIndex = Me.cmbRemindMeLater.SelectedIndex
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStackDump)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackDump, True)
        End Try
    End Sub

    Protected Overrides Sub TranslateForm()

    End Sub
End Class
