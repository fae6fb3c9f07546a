Imports System.Runtime.InteropServices

''' <summary>
''' Asks which of the GA's stored results to delete: the knowledge bases with their fitness
''' curves, the data samples, or both. Only what exists can be chosen.
''' </summary>
Public Class frmGAReset

    Public Sub Initialize(ByVal bKBs As Boolean, ByVal bSamples As Boolean)
        chkResetKBs.Enabled = bKBs
        chkResetSamples.Enabled = bSamples
    End Sub

    Public Sub GetValues(ByRef bReset As Boolean, ByRef bResample As Boolean)
        bReset = chkResetKBs.Checked
        bResample = chkResetSamples.Checked
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim sNativeError As String = String.Empty

        Try
            ' With nothing checked the dialog closes without OK, so the caller deletes nothing.
            If Not chkResetKBs.Checked And Not chkResetSamples.Checked Then
                Close()
                Exit Sub
            End If
            If MsgBox(TL("You are about to delete the %1. Are you sure?", _
                         IIf(chkResetKBs.Checked And chkResetSamples.Checked, TL("knowledge bases and data samples"), _
                             IIf(chkResetKBs.Checked, TL("knowledge bases"), TL("data samples")))), MsgBoxStyle.YesNo, TL("Reset")) = MsgBoxResult.Yes Then
                DialogResult = System.Windows.Forms.DialogResult.OK
                Close()
            End If

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try
    End Sub

End Class
