' Shows a login dialog that collects a user ID and password and reports to its caller through
' DialogResult. The caller passes a window handle to Initialize before the form loads. On load the
' form restores its saved position, then passes that handle and its own handle to SetParentWindow.
' Clicking Login or pressing Enter validates the two text boxes and closes with OK only when both
' are non-empty, while Cancel closes without validating. After an OK result the caller reads the
' entered text through GetValues, and every close saves the form position back to the settings
' table.
Option Explicit On

Imports System.Runtime.InteropServices.Marshal
Imports ZenveLor.modLocalize
Imports ZenveLor.modOTError
Imports SyvaNo.CFormUtils

Public Class frmWELRITECLogin
    Inherits ZenveLor.frmBase
    ''' <summary>
    ''' Set only by Initialize and read once in the Load handler, so it stays zero if Initialize is
    ''' not called before the form is shown.
    ''' </summary>
    Private mnMainWindowHandle As Integer

    ''' <summary>
    ''' Runs every user-visible caption and tooltip through TL, so any new control text added here
    ''' must also go through TL to be localized.
    ''' </summary>
    Protected Overrides Sub TranslateForm()
        ' Localize the components.
        ' Localize the form and all controls.
        Me.Text = TL("GXTrader Login")
        lblUserID.Text = TL("User ID:")
        lblPassword.Text = TL("Password:")
        cmdCancel.Text = TL("&Cancel")
        cmdLogin.Text = TL("&Login")
        ttMain.SetToolTip(txtUserID, TL("User ID needed to log into GXTrader."))
        ttMain.SetToolTip(txtPassword, TL("Password needed to log into GXTrader."))
        ttMain.SetToolTip(cmdCancel, TL("Cancel the login to GXTrader."))
        ttMain.SetToolTip(cmdLogin, TL("Login to GXTrader."))
    End Sub

    Private Sub frmLogin_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim sNativeStackInfo As String = String.Empty

        Try
            ' The settings object is opened on the brokerage database's INI table and disposed in
            ' the Finally block, even when restoring the position throws.
            Dim oINI As New VelnoMex.CIni(VelnoMex.CDBUtils.BrokerageDBPath, VelnoMex.CDBUtils.INITableName)

            'Position the form.
            Try
                oINI.RestoreFormPosition(Me, Me.Location, Me.Size)
            Finally
                oINI.Dispose()
            End Try

            'set the parent window
            SetParentWindow(mnMainWindowHandle, Me.Handle.ToInt32)
            Exit Sub

        Catch ex As Exception When FilterNativeException(GetExceptionPointers, sNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackInfo, True)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Close() raises FormClosing, so this runs after OK, after Cancel and after a title-bar close,
    ''' saving the position every time.
    ''' </summary>
    Private Sub frmLogin_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        Dim sNativeStackInfo As String = String.Empty

        Try
            Dim oINI As New VelnoMex.CIni(VelnoMex.CDBUtils.BrokerageDBPath, VelnoMex.CDBUtils.INITableName)

            'Save the form location and size.
            Try
                oINI.SaveFormPosition(Me)
            Finally
                oINI.Dispose()
            End Try
            Exit Sub

        Catch ex As Exception When FilterNativeException(GetExceptionPointers, sNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackInfo, True)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Repeats the cmdLogin_Click logic for the Enter key, so any change to login validation must
    ''' be made in both places.
    ''' </summary>
    Private Sub frmLogin_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        Dim sNativeStackInfo As String = String.Empty
        Dim sError As String

        Try
            'Trap for Enter key.
            If e.KeyCode = Keys.Enter Then
                'Validate the data input.
                If ValidateInput(sError) Then
                    'Close the form.
                    Me.DialogResult = Windows.Forms.DialogResult.OK
                    ' DialogResult is set before Close so that ShowDialog returns OK to the
                    ' caller.
                    Me.Close()
                Else
                    'Give them a reason.
                    MsgBox(sError, MsgBoxStyle.Information, "Invalid Login Data")
                End If
            End If
            Exit Sub

        Catch ex As Exception When FilterNativeException(GetExceptionPointers, sNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackInfo, True)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' No validation is done here, so empty fields are allowed when the user cancels; the caller
    ''' sees DialogResult.Cancel.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Dim sNativeStackInfo As String = String.Empty

        Try
            'Cancel, don't validate and just close the form.
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
            Me.Close()
            Exit Sub

        Catch ex As Exception When FilterNativeException(GetExceptionPointers, sNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackInfo, True)
            Exit Sub
        End Try
    End Sub

    Private Sub cmdLogin_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdLogin.Click
        Dim sNativeStackInfo As String = String.Empty
        Dim sError As String

        Try
            'Validate the data input.
            If ValidateInput(sError) Then
                'Close the form.
                Me.DialogResult = Windows.Forms.DialogResult.OK
                Me.Close()
            Else
                'Give them a reason.
                MsgBox(sError, MsgBoxStyle.Information, "Invalid Login Data")
            End If
            Exit Sub

        Catch ex As Exception When FilterNativeException(GetExceptionPointers, sNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackInfo, True)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Only stores the handle; it takes effect when the Load handler calls SetParentWindow, so it
    ''' must be called before the form is shown.
    ''' </summary>
    Public Sub Initialize(ByVal nMainWindowHandle As Integer)
        Dim sNativeStackInfo As String = String.Empty

        Try
            mnMainWindowHandle = nMainWindowHandle
            Exit Sub

        Catch ex As Exception When FilterNativeException(GetExceptionPointers, sNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackInfo, False)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Returns the raw text box contents without trimming; callers should read them only after an
    ''' OK result, because ValidateInput has not checked them otherwise.
    ''' </summary>
    Public Sub GetValues(ByRef sUserID As String, ByRef sPassword As String)
        Dim sNativeStackInfo As String = String.Empty

        Try
            'Return all of the variable data entered by the Login.
            sUserID = txtUserID.Text
            sPassword = txtPassword.Text
            Exit Sub

        Catch ex As Exception When FilterNativeException(GetExceptionPointers, sNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackInfo, False)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Checks the user ID before the password, so when both are empty only the user ID message is
    ''' returned. Only the length is tested, so a single space (length 1) passes validation. sError
    ''' is left unassigned when the result is True.
    ''' </summary>
    Private Function ValidateInput(ByRef sError As String) As Boolean
        'The UserID must be entered.
        If txtUserID.Text.Length <= 0 Then
            sError = TL("You must enter a User ID.")
            Return False
        End If

        'The Password must be entered.
        If txtPassword.Text.Length <= 0 Then
            sError = TL("You must enter a Password.")
            Return False
        End If

        'In acceptable form.
        Return True
    End Function
End Class
