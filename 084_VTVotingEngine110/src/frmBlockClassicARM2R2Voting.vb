' A modal OK/Cancel dialog that holds a block voting control and an ARM2 R2 control, and returns
' OK only when both accept their input. On load, mbBlockReadOnly is checked: when it is set, a
' single button captioned Cancel is shown, and clicking it ends the dialog as Cancel without any
' validation. Otherwise OK runs ValidateInput, which checks the voting control and then the ARM2
' R2 control. The form closes with DialogResult.OK only when both pass, and a failed check leaves
' the form open.
Imports VelnoMex.modAppUtils
Imports ZenveLor.modLocalize
Imports ZenveLor.modOTError

Friend Class frmBlockClassicARM2R2Voting
    Inherits ZenveLor.frmBase
#Region " Windows Form Designer generated code "
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
        Me.Icon = New System.Drawing.Icon(AppPath() & "\Bitmaps\VelmeVik.ico")
    End Sub

#End Region

    Protected Overrides Sub InitializeNSComponents()

        ctlBlockARM2R21.SetControlSize(lblctlBlockARM2R21)
        ctlBlockVoting1.SetControlSize(lblctlBlockVoting1)

    End Sub
#Region " Localization code. "

    '**
    ' Description:
    '   Add any code that is needed to change the captions on your form to be
    '   localized for different international markets.
    Protected Overrides Sub TranslateForm()

        Me.Text = TL("ARM2 Release 2")

        cmdOK.Text = TL("&OK")
        cmdCancel.Text = TL("&Cancel")

        ToolTip1.SetToolTip(cmdOK, TL("Accept the changes."))
        ToolTip1.SetToolTip(cmdCancel, TL("Cancel any changes made."))

    End Sub
#End Region

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim SZPROCNAME As String = String.Empty
        Const SZPROCNAME_NO_CONST As String = "cmdOK_Click"
        Try
            ' Setting DialogResult on a form shown with ShowDialog closes it, so no Close call is
            ' needed here.
            If mbBlockReadOnly Then
                Me.DialogResult = Windows.Forms.DialogResult.Cancel
                Exit Sub
            End If

            ' When validation fails, DialogResult and the form are left as they are, so the user
            ' can correct the input and press OK again.
            If ValidateInput() Then
                Me.DialogResult = Windows.Forms.DialogResult.OK
                Me.Close()
            End If
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), SZPROCNAME)
            LogError(ex, Err().Number, Err().Description, _
                     ex.StackTrace & vbCrLf & vbCrLf & _
                     "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                     SZPROCNAME, True)
        End Try
    End Sub

    Private Sub frmBlockClassicARM2R2Voting_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim SZPROCNAME As String = String.Empty
        Const SZPROCNAME_NO_CONST As String = "frmBlockClassicARM2R2Voting_Load"

        Try
            If mbBlockReadOnly Then
                ' The OK button is relabelled rather than replaced, so the read-only branch in
                ' cmdOK_Click is what makes it act as Cancel.
                cmdOK.Text = TL("Cancel")
                cmdCancel.Visible = False
            End If
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), SZPROCNAME)
            LogError(ex, Err().Number, Err().Description, _
                     ex.StackTrace & vbCrLf & vbCrLf & _
                     "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                     SZPROCNAME, True)
        End Try
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Dim SZPROCNAME As String = String.Empty
        Const SZPROCNAME_NO_CONST As String = "cmdCancel_Click"
        Try
            ' Closing a modal form without setting DialogResult returns DialogResult.Cancel to the
            ' caller.
            Me.Close()
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), SZPROCNAME)
            LogError(ex, Err().Number, Err().Description, _
                     ex.StackTrace & vbCrLf & vbCrLf & _
                     "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                     SZPROCNAME, True)
        End Try
    End Sub

    Private Function ValidateInput() As Boolean
        ' AndAlso short-circuits, so the ARM2 R2 control is not checked once the voting control
        ' fails. On the False path there is no Return, so the function yields the Boolean default,
        ' False.
        If ctlBlockVoting1.ValidateInput() AndAlso
                ctlBlockARM2R21.ValidateInput() Then
            Return True
        End If
    End Function
End Class
