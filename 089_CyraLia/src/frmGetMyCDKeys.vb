' A dialog that asks for a user ID and password and passes them back to the caller. ShowUI fills
' the two text boxes from its ByRef arguments and shows the form modally. On OK it writes the
' trimmed text back and returns True, leaving the form visible but disabled with a wait cursor.
' The two TextChanged handlers keep the OK button enabled only while both fields have non-blank
' text. HideUI closes and disposes the form, so it must come after the last ShowUI.
Imports System.Runtime.InteropServices
Imports ZenveLor

<ComClass("921748F1-FB4E-41A9-B1D1-45014D4D438E", "5A6A24BC-AF08-4D00-8A1E-5A2CE8D8C33E")> _
Partial Public Class frmGetMyCDKeys
    Inherits ZenveLor.frmBase

    Public Function ShowUI(ByRef sDalrizaID As String, ByRef sPassword As String) As Boolean

        Const sPROC As String = "_frmGetMyCDKeys_ShowUI"

        Dim sWork As String = String.Empty

        Try

            ' ShowDialog cannot be called on a form that is already visible, so a form left busy
            ' by an earlier OK is first re-enabled, hidden and given its normal cursor.
            If Me.Visible Then
                Me.Enabled = True
                Me.Hide()
                Me.Cursor = Cursors.Arrow
            End If

            txtDalrizaID.Text = sDalrizaID
            txtPassword.Text = sPassword

            ' On Cancel or close the function keeps its default False and the ByRef arguments are
            ' left unchanged.
            If Me.ShowDialog() = System.Windows.Forms.DialogResult.OK Then

                ' The form is shown again non-modally and locked, so it stays on screen in a busy
                ' state until HideUI or another ShowUI is called.
                Me.Show()
                Me.Enabled = False
                Me.Refresh()
                Me.Focus()
                Me.Cursor = System.Windows.Forms.Cursors.WaitCursor

                ' Surrounding spaces are dropped, so "  abc " comes back as "abc".
                sDalrizaID = txtDalrizaID.Text.Trim
                sPassword = txtPassword.Text.Trim

                ShowUI = True

            End If

        Catch ex As Exception When _
            ZenveLor.modOTError.FilterNativeException( _
            Marshal.GetExceptionPointers(), _
            sWork)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sWork, False)

        End Try

    End Function

    Public Sub HideUI()

        Const sPROC As String = "HideUI"

        Dim sWork As String = String.Empty

        Try

            ' The form is disposed right after closing, so this instance cannot be shown again.
            Me.Close()

            Dispose()

        Catch ex As Exception When _
            ZenveLor.modOTError.FilterNativeException( _
            Marshal.GetExceptionPointers(), _
            sWork)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sWork, False)

        End Try

    End Sub

    Private Sub txtDalrizaID_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtDalrizaID.TextChanged

        Const sPROC As String = "txtDalrizaID_Change"

        Dim sWork As String = String.Empty

        Try

            ' Whitespace counts as empty, so "   " in either box keeps the button disabled. The
            ' password handler repeats this same check, so editing either box updates the button.
            cmdGetMyCDKeys.Enabled = (txtDalrizaID.Text.Trim.Length > 0 AndAlso txtPassword.Text.Trim.Length > 0)

        Catch ex As Exception When _
            ZenveLor.modOTError.FilterNativeException( _
            Marshal.GetExceptionPointers(), _
            sWork)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sWork, True)

        End Try

    End Sub

    Private Sub txtPassword_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtPassword.TextChanged

        Const sPROC As String = "txtPassword_Change"

        Dim sWork As String = String.Empty

        Try

            cmdGetMyCDKeys.Enabled = (txtDalrizaID.Text.Trim.Length > 0 AndAlso txtPassword.Text.Trim.Length > 0)

        Catch ex As Exception When _
            ZenveLor.modOTError.FilterNativeException( _
            Marshal.GetExceptionPointers(), _
            sWork)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sWork, True)

        End Try

    End Sub

    ''' <summary>
    ''' Every caption and tooltip text goes through TL, so the strings here are lookup keys as well
    ''' as the default text.
    ''' </summary>
    Protected Overrides Sub TranslateForm()

        Me.Text = TL("Get My CD Keys")
        With Me.cmdGetMyCDKeys
            .Text = TL("&Ok")
        End With
        Me.cmdCancel.Text = TL("&Cancel")
        Me.lblInfo.Text = TL("Please enter your User ID and Password to complete the registration. They can be found on the original packaging of the product.")
        Me.lblDalrizaID.Text = TL("User ID:")
        Me.lblPassword.Text = TL("Password:")

        Me.ToolTip1.SetToolTip(Me.cmdCancel, TL("Cancel to proceed with manual registration."))
        Me.ToolTip1.SetToolTip(Me.cmdGetMyCDKeys, TL("Retrieve product registration automatically."))
        Me.ToolTip1.SetToolTip(Me.txtDalrizaID, TL("Enter your User ID."))
        Me.ToolTip1.SetToolTip(Me.txtPassword, TL("Enter your Password."))

    End Sub

End Class
