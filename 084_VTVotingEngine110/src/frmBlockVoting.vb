' Dialog that hosts a block voting control and reports whether the user accepted it. OK closes the
' form with DialogResult.OK only when the control's own validation passes. Cancel simply closes
' it. Captions and tooltips are localized through TL. Both button handlers catch only exceptions
' that FilterNativeException accepts, and they log those together with the native stack text it
' returns.
Imports ZenveLor.modLocalize
Imports ZenveLor.modOTError
Imports ZenveLor.modTypes
Imports VelnoMex.modAppUtils

Friend Class frmBlockVoting
    Inherits ZenveLor.frmBase

    '=========================================================================
    '
    ' CLASS: frmBlockVoting 
    '
    ' DESCRIPTION:
    ' Form that provides specialized Block Voting functionality.
    '
    ' NOTES:
    ' Form must not expose any methods or properties requiring interface to other forms/classes.
    '
    '=========================================================================

    Public Sub New()
        InitializeComponent()
        ' The icon is loaded from the Bitmaps folder under AppPath each time the form is
        ' constructed.
        Me.Icon = New System.Drawing.Icon(AppPath + "\Bitmaps\VelmeVik.ico")
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click

        Const sPROCEDURE As String = "cmdOK_Click"
        Dim sNativeExceptionStackTrace As String = String.Empty

        Try

            ' When validation fails the form stays open, so the user can correct the input.
            ' DialogResult is set before Close so the caller reads OK.
            If ValidateInput() Then
                Me.DialogResult = Windows.Forms.DialogResult.OK
                Me.Close()
            End If

        Catch exception As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionStackTrace)

            ' This runs only when the When filter returned True. The filter runs before the stack
            ' unwinds, while GetExceptionPointers still describes the current exception.
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                     "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeExceptionStackTrace, True)

        End Try

    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click

        Const sPROCEDURE As String = "cmdCancel_Click"
        Dim sNativeExceptionStackTrace As String = String.Empty

        Try

            ' Closes without assigning DialogResult.OK, so the caller does not see acceptance.
            Me.Close()

        Catch exception As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionStackTrace)

            LogError(exception, Err.Number, Err.Description, exception.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                     "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeExceptionStackTrace, True)

        End Try

    End Sub

    Protected Overrides Sub InitializeNSComponents()
        ' Sizes the voting control in relation to its companion label.
        ctlBlockVoting1.SetControlSize(lblctlBlockVoting1)
    End Sub

    Protected Overrides Sub TranslateForm()

        Me.Text = TL("Vote")
        cmdOK.Text = TL("&OK")
        cmdCancel.Text = TL("&Cancel")

        ToolTip1.SetToolTip(cmdOK, TL("Accept the changes."))
        ToolTip1.SetToolTip(cmdCancel, TL("Cancel any changes made."))

    End Sub

    Private Function ValidateInput() As Boolean
        ' Acceptance depends entirely on the hosted control's ValidateInput result.
        Return ctlBlockVoting1.ValidateInput
    End Function
End Class
