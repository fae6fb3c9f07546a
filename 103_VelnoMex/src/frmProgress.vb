' Shows a progress dialog that a long-running caller drives from outside. Initialize must come
' before the form loads: it sets the bar's range, the title and Cancel visibility, and it stores
' the parent handle that the Load handler uses to re-parent and center the dialog. The caller then
' advances the bar with UpdateProgress and may change Message. Cancel stops nothing by itself. It
' sets a flag readable through ProcessCanceled and raises OnCancel, so the caller can either poll
' the flag or listen for the event.
Imports ZenveLor
Public Class frmProgress
    Inherits ZenveLor.frmBase

    'Declare a event for canceling
    Public Event OnCancel(ByVal frmProgress As frmProgress)

    'Store the handle of the parent form, so we can
    '  sit nicely centered over it
    Dim mnParentHandle As IntPtr

    'Flag denoting that the process has been canceled
    Dim mbProcessCanceled As Boolean

    Protected Overrides Sub TranslateForm()
        cmdCancel.Text = TL("&Cancel")
    End Sub

    ''' <summary>
    ''' Reads mnParentHandle, so it relies on Initialize having run first; otherwise the handle is
    ''' still IntPtr.Zero.
    ''' </summary>
    Private Sub frmProgress_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Const sPROCEDURE_NAME As String = "frmProgress_Load"
        Dim sNativeErrorInfo As String = String.Empty

        Try
            'Need to avoid appearing in Alt + Tab shortcut (requires complex tread sharing)
            '  so used parent/child relationship with parent hidden instead
            SetParent(Me.Handle, mnParentHandle)

            'Center over the parent
            CenterWindow(Me.Handle, mnParentHandle, True)
        Catch exc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrorInfo)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrorInfo, True)
        End Try
    End Sub

    'Report the cancel condition to the parent form
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Const sPROCEDURE_NAME As String = "cmdCancel_Click"
        Dim sNativeErrorInfo As String = String.Empty

        ' The flag is set before the event is raised, so an OnCancel handler already sees
        ' ProcessCanceled as True. Nothing in this class clears the flag, so after one click the
        ' form stays cancelled.
        Try

            'Set the flag
            mbProcessCanceled = True

            'Raise the event
            RaiseEvent OnCancel(Me)
        Catch exc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrorInfo)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrorInfo, True)
        End Try
    End Sub

    Public Sub Initialize(ByVal nMinValue As Int32, ByVal nMaxValue As Int32, ByVal nParentHandle As IntPtr, ByVal sTitle As String, ByVal bShowCancel As Boolean)
        Const sPROCEDURE_NAME As String = "Initialize"
        Dim sNativeErrorInfo As String = String.Empty

        ' Values go straight to the ProgressBar, which throws ArgumentOutOfRangeException for a
        ' negative Minimum or Maximum.
        Try
            'Setup the progress bar
            pbMainProgress.Minimum = nMinValue
            pbMainProgress.Maximum = nMaxValue

            'Store the parent form handle for centering purposes
            mnParentHandle = nParentHandle

            'Setup the title and cancel button
            Me.Text = sTitle
            ' With Cancel hidden, this form offers no way to set the cancel flag.
            cmdCancel.Visible = bShowCancel

        Catch exc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrorInfo)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrorInfo, False)
        End Try
    End Sub

    Public Sub UpdateProgress(ByVal nStep As Int32)
        Const sPROCEDURE_NAME As String = "UpdateProgress"
        Dim sNativeErrorInfo As String = String.Empty

        Try
            ' nStep is an absolute position, not an increment. A value outside Minimum..Maximum,
            ' e.g. 150 with a range of 0..100, makes the ProgressBar throw
            ' ArgumentOutOfRangeException.
            pbMainProgress.Value = nStep
        Catch exc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrorInfo)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrorInfo, False)
        End Try
    End Sub

    'Change the message in the form
    Public Property Message() As String
        Get
            Const sPROCEDURE_NAME As String = "Message.Get"
            Dim sNativeErrorInfo As String = String.Empty

            ' If the filter catches an exception, the getter ends without a Return and yields
            ' Nothing.
            Try
                Return lblMessage.Text
            Catch exc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrorInfo)
                LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrorInfo, False)
            End Try
        End Get
        Set(ByVal Value As String)
            ' There is no Try block here, so an exception from the label reaches the caller.
            lblMessage.Text = Value
        End Set
    End Property

    Public ReadOnly Property ProcessCanceled() As Boolean
        Get
            Const sPROCEDURE_NAME As String = "ProcessCanceled"
            Dim sNativeErrorInfo As String = String.Empty

            ' On a caught exception the getter falls through and returns False, the same as not
            ' cancelled.
            Try
                Return mbProcessCanceled
            Catch exc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrorInfo)
                LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrorInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property CurrentProgress() As Integer
        Get
            Const sPROCEDURE_NAME As String = "CurrentProgress"
            Dim sNativeErrorInfo As String = String.Empty
            ' Gives whatever UpdateProgress last set, or Minimum before any update; a caught
            ' exception yields 0.
            Try
                Return pbMainProgress.Value
            Catch exc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrorInfo)
                LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrorInfo, False)
            End Try
        End Get
    End Property

End Class
