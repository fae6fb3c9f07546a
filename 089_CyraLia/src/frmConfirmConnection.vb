' Shows a modal prompt asking whether to connect to a named data feed and returns the answer as a
' Boolean. ConfirmConnection fills in the label and resets the shared mouse pointer before
' ShowDialog. After the dialog returns, it calls goMouse.Done and counts only an OK result as yes.
' Whenever the form closes, the inverse of the always-connect check box is saved as the
' ConfirmConnection option in the shared ini store, so checking the box turns future prompts off.
' The ComClass attribute also exposes the class to COM under the listed identifiers.
Option Explicit On

Imports VelnoMex.modUtilityMain
Imports ZenveLor.modOTMain
Imports ZenveLor.modMain
Imports ZenveLor.modLocalize
Imports ZenveLor.modOTError

<ComClass("BBE037D1-1748-4D24-95BC-C2DCAE02C46B", "06856708-E74F-493B-BA85-554CA52ECBBE")> _
Public Class frmConfirmConnection
    Inherits ZenveLor.frmBase

    Public Function ConfirmConnection(sDataFeed As String) As Boolean
        Const sPROCEDURE As String = "ConfirmConnection"

        Dim sNative As String = String.Empty

        Try

            ' TL puts sDataFeed in place of %1 in the translated text, so a feed named Alpha gives
            ' "Connect to Alpha?".
            lblConnect.Text = TL("Connect to %1?", sDataFeed)
            goMouse.Pointer = enuMousePointers.enuDefault
            Me.ShowDialog()
            goMouse.Done()

            ' Any result other than OK, such as Cancel or closing the window, gives False. If an
            ' exception is caught and logged, the function is never assigned and returns its
            ' default of False.
            ConfirmConnection = (Me.DialogResult = System.Windows.Forms.DialogResult.OK)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNative)
            'Log the error. LogError will take care of displaying it to the user if appropriate
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf _
                  & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" _
                  & vbCrLf & sNative, False)

        End Try
    End Function

    Private Sub frmConfirmConnection_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Const sPROCEDURE As String = "frmConfirmConnection_FormClosing"

        Dim sNative As String = String.Empty

        Try

            ' Runs on every close, whichever button was pressed, so the preference is saved even
            ' when the user answers No.
            goGlobals.goIni.SaveData("Options", "ConfirmConnection", Not chkAlwaysConnect.Checked)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNative)
            'Log the error. Logerror will take care of displaying it to the user if appropriate
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf _
                 & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" _
                  & vbCrLf & sNative, True)

        End Try

    End Sub

    Protected Overrides Sub TranslateForm()

        Me.Text = TL("Confirm datafeed connection")

        cmdOK.Text = TL("&Yes")
        cmdCancel.Text = TL("&No")

        chkAlwaysConnect.Text = TL("Don't ask again. Always connect.")

        ToolTip1.SetToolTip(cmdOK, TL("Accept the changes."))
        ToolTip1.SetToolTip(cmdCancel, TL("Cancel the changes."))
        ToolTip1.SetToolTip(chkAlwaysConnect, TL("Don't ask again. On startup automatically connect to the datafeed."))

    End Sub

End Class
