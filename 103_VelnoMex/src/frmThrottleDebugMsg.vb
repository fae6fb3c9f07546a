' Shows a detail dialog whose only actions are closing itself and setting its translated caption
' and button text.
Imports ZenveLor
Imports System.Windows.Forms
Imports System.Runtime.InteropServices

Public Class frmThrottleDebugMsg

    Private Sub cmdClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClose.Click
        Dim sProcName As String = "cmdClose_click"
        Dim sNativeInfo As String = String.Empty

        Try

            Me.Close()
        Catch exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    Protected Overrides Sub TranslateForm()
        Me.Text = TL("PrivoTra Detailed Information")
        cmdClose.Text = TL("&Close")
    End Sub

End Class
