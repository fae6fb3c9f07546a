' A confirmation dialog that pairs a system-testing control with a confirmation control and keeps
' the confirmation control's tolerance display in step with the testing control's timeframe
' through an event. When the testing control's mdelAddParam is set, the dialog switches to a
' close-only mode: OK becomes Close, Cancel is hidden, and OK returns Cancel. Read-only mode also
' makes OK return Cancel. In the other cases, both controls must validate before OK is returned.
' Whenever the form closes, the testing control is terminated.
Option Strict Off
Option Explicit On

Imports ZenveLor.modLocalize
Imports ZenveLor.modOTError
Imports ZenveLor.frmBase

Friend Class frmBlockClassicConfirmation
    Inherits ZenveLor.frmBase

    ''' <summary>
    ''' WithEvents is what allows the Handles clauses below to receive Click and TimeframeChanged
    ''' from this control.
    ''' </summary>
    Friend WithEvents ctlBlockSystemTesting1 As ctlBlockSystemTesting = New ctlBlockSystemTesting
    Friend ctlBlockConfirmation1 As ctlBlockConfirmation = New ctlBlockConfirmation

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        Me.Icon = New System.Drawing.Icon(VelnoMex.modAppUtils.AppPath() & "\Bitmaps\VelmeVik.ico")
    End Sub

    Protected Overloads Overrides Sub InitializeNSComponents()

        ctlBlockSystemTesting1.SetControlSize(lblctlBlockSystemTesting1)
        ctlBlockConfirmation1.SetControlSize(lblctlBlockConfirmation1)

    End Sub

    Protected Overloads Overrides Sub TranslateForm()

        Text = TL("Confirm")
        ' A non-null mdelAddParam selects the close-only mode. It has to be set before this method
        ' runs, or the captions will not match what cmdOK_Click does.
        If (ctlBlockSystemTesting1.mdelAddParam Is Nothing) Then
            cmdOK.Text = TL("&OK")
            cmdCancel.Text = TL("&Cancel")
            ToolTip1.SetToolTip(cmdOK, TL("Accept the changes."))
            ToolTip1.SetToolTip(cmdCancel, TL("Cancel any changes made."))
        Else
            cmdOK.Text = TL("&Close")
            cmdCancel.Visible = False
            ToolTip1.SetToolTip(cmdOK, TL("Closes the form."))
            ToolTip1.SetToolTip(cmdCancel, TL("Cancel any changes made."))
        End If

    End Sub

    ''' <summary>
    ''' This handler runs on every close path, whether OK, Cancel or the title-bar button, so the
    ''' testing control is terminated whichever way the dialog ends.
    ''' </summary>
    Private Sub frmSystemTestingBlock_Closed(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Closed
        Dim sNStackTrace As String = String.Empty
        Try
            ctlBlockSystemTesting1.Terminate()
        Catch excep As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNStackTrace)
            Call LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNStackTrace, True)
        End Try
    End Sub

    Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
        Dim sNStackTrace As String = String.Empty
        Try
            ' Read-only mode is checked before the close-only mode, and both return Cancel without
            ' validating anything.
            If mbBlockReadOnly Then
                DialogResult = System.Windows.Forms.DialogResult.Cancel
            ElseIf ctlBlockSystemTesting1.mdelAddParam IsNot Nothing Then
                DialogResult = System.Windows.Forms.DialogResult.Cancel
            ElseIf (ctlBlockSystemTesting1.ValidateInput And ctlBlockConfirmation1.ValidateInput) Then
                DialogResult = System.Windows.Forms.DialogResult.OK
            End If
        Catch excep As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNStackTrace)
            Call LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNStackTrace, True)
        End Try
    End Sub

    Private Sub frmBlockClassicConfirmation_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        Dim sNStackTrace As String = String.Empty
        Try
            ' Here OK is relabelled as Cancel and the real Cancel button is hidden, which matches
            ' the Cancel result that cmdOK_Click returns in read-only mode.
            If mbBlockReadOnly Then
                cmdOK.Text = TL("Cancel")
                cmdCancel.Visible = False
            End If
        Catch excep As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNStackTrace)
            Call LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNStackTrace, True)
        End Try
    End Sub

    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        Dim sNStackTrace As String = String.Empty
        Try
            DialogResult = System.Windows.Forms.DialogResult.Cancel
        Catch excep As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNStackTrace)
            Call LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNStackTrace, True)
        End Try
    End Sub

    ''' <summary>
    ''' Clicking anywhere on the control gives it focus.
    ''' </summary>
    Private Sub ctlBlockSystemTesting1_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles ctlBlockSystemTesting1.Click
        Dim sNStackTrace As String = String.Empty
        Try
            ctlBlockSystemTesting1.Select()
        Catch excep As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNStackTrace)
            Call LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNStackTrace, True)
        End Try
    End Sub

    ''' <summary>
    ''' Passes the new timeframe to the confirmation control so that its tolerance display follows
    ''' the testing control's setting.
    ''' </summary>
    Private Sub ctlBlockSystemTesting1_TimeframeChanged(ByVal nNewTimeframe As Integer) Handles ctlBlockSystemTesting1.TimeframeChanged
        Dim sNStackTrace As String = String.Empty
        Try
            ctlBlockConfirmation1.UpdateToleranceUI(nNewTimeframe)
        Catch excep As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNStackTrace)
            Call LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNStackTrace, True)
        End Try
    End Sub

    ''' <summary>
    ''' Checks only the system-testing control, whereas cmdOK_Click validates both controls
    ''' directly.
    ''' </summary>
    Private Function ValidateInput() As Boolean
        ValidateInput = ctlBlockSystemTesting1.ValidateInput()
    End Function

End Class
