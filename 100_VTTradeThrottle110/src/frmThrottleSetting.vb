' Runs a dialog that edits one numeric setting within an inclusive range. The caller calls
' Initialize with a title, current value, min and max, shows the dialog, and after OK reads the
' result with GetValue. ValidateUI checks the text box against the stored bounds and is used by
' both OK and GetValue. Each handler and public method sends exceptions through
' FilterNativeException and LogError.
Imports System.Windows.Forms
Imports System.ComponentModel
Imports ZenveLor
Imports VTProcess110

Public Class frmThrottleSetting

    Private msTitle As String
    Private mfMin As Single
    Private mfMax As Single

    Protected Overrides Sub TranslateForm()
        ' Translate the UI
        Me.Text = TL("")
        Me.cmdCancel.Text = TL("&Cancel")
        Me.cmdSave.Text = TL("&OK")
    End Sub

    Private Sub cmdSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSave.Click

        Dim sNativeCallStack As String = String.Empty

        Try
            ' If validation fails, ValidateUI has already shown a message and DialogResult stays
            ' unset, so the dialog stays open for the user to correct the entry.
            If ValidateUI() = True Then
                'ENSURE VALID UI BEFORE ALLOWING A SAVE
                Me.DialogResult = Windows.Forms.DialogResult.OK
            End If
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeCallStack, True)
        End Try

    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click

        Dim sNativeCallStack As String = String.Empty

        Try
            'DONT SAVE, JUST CLOSE THE DIALOG
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
            Me.Close()
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeCallStack, True)
        End Try

    End Sub
    Public Sub Initialize(ByVal sTitle As String, ByVal fValue As Single, ByVal fMin As Single, ByVal fMax As Single)

        Dim sNativeCallStack As String = String.Empty

        Try
            ' The title is kept so ValidateUI can name the setting in its error message.
            msTitle = sTitle

            lblTitle.Text = sTitle & ":"

            ' The bounds are inclusive. For example, with min 0 and max 100, "100" passes but
            ' "100.5" fails.
            mfMin = fMin
            mfMax = fMax
            txtValue.Text = fValue.ToString
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeCallStack, False)
        End Try
    End Sub

    Public Function GetValue() As Single

        Dim sNativeCallStack As String = String.Empty

        Try
            If ValidateUI() = True Then
                ' Validation runs again here, so invalid text shows the message a second time. The
                ' function then returns the Single default of 0 instead of a parsed value.
                GetValue = CSng(txtValue.Text)
                Exit Function
            End If
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeCallStack, False)
        End Try

    End Function
    Public Function ValidateUI() As Boolean

        Dim sNativeCallStack As String = String.Empty

        Try
            ' OrElse short-circuits, so CSng only runs on text that IsNumeric accepts. For
            ' example, "abc" fails at the first test without throwing.
            If Not (IsNumeric(txtValue.Text)) OrElse CSng(txtValue.Text) < mfMin OrElse CSng(txtValue.Text) > mfMax Then
                MsgBox(TL(msTitle & " must be a number between " & mfMin.ToString & " and " & mfMax.ToString & "."), , TL("Invalid settting"))
                ValidateUI = False
                Exit Function
            End If

            ValidateUI = True
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeCallStack, False)
        End Try

    End Function
End Class
