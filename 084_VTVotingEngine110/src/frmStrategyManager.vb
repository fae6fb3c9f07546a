' A dialog that holds two embedded block controls (system ranking and voting) and two
' signal-option checkboxes, with all captions and tooltips localized. A caller loads the checkbox
' flags with SetValues and reads them back with GetValues. OK closes the form with DialogResult.OK
' only after both embedded controls validate. Cancel closes the form without validating.
Option Strict Off
Option Explicit On

Friend Class frmStrategyManager
    Inherits ZenveLor.frmBase


    ''' <summary>
    ''' Both block controls are created along with the form. InitializeNSComponents then hands each
    ''' one its matching placeholder label.
    ''' </summary>
    Friend ctlBlockSystemRanking1 As New ctlBlockSystemRanking
    Friend ctlBlockVoting1 As New ctlBlockVoting


    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
        ' The icon file is read from the Bitmaps folder under the application path, during
        ' construction.
        Me.Icon = New System.Drawing.Icon(VelnoMex.modAppUtils.AppPath & "\Bitmaps\VelmeVik.ico")

    End Sub

    Protected Overloads Overrides Sub InitializeNSComponents()
        ctlBlockSystemRanking1.SetControlSize(Me.lblctlBlockSystemRanking1)
        ctlBlockVoting1.SetControlSize(Me.lblctlBlockVoting1)
    End Sub

    Protected Overrides Sub TranslateForm()
        Me.Text = ZenveLor.modLocalize.TL("All Strategy Voting")
        Me.cmdOK.Text = ZenveLor.modLocalize.TL("&OK")
        Me.cmdCancel.Text = ZenveLor.modLocalize.TL("&Cancel")
        Me.fraExitGeneration.Text = ZenveLor.modLocalize.TL("Signal Options")
        Me.chkExitOnReversingSignals.Text = ZenveLor.modLocalize.TL("Use Reversing Signals")
        Me.chkExitOnReinforcingSignals.Text = ZenveLor.modLocalize.TL("Use Reinforcing Signals")
        Me.ToolTip1.SetToolTip(Me.cmdOK, ZenveLor.modLocalize.TL("Accept the changes."))
        Me.ToolTip1.SetToolTip(Me.cmdCancel, ZenveLor.modLocalize.TL("Cancel any changes made."))
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click

        Dim ErrorString As String = String.Empty

        Try

            ' When validation fails, the form stays open and DialogResult is left unchanged, so
            ' the user can correct the input.
            If ValidateInput() Then
                Me.DialogResult = System.Windows.Forms.DialogResult.OK
                Me.Close()
            End If

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, ErrorString)

            ' Only exceptions that FilterNativeException accepts reach here. It fills ErrorString
            ' with native details, which are appended to the logged stack trace. Any other
            ' exception propagates.
            Call ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ErrorString, True)

        End Try

    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click

        Dim ErrorString As String = String.Empty

        Try

            ' DialogResult is not set here, so WinForms reports Cancel to a modal caller.
            Me.Close()

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, ErrorString)

            Call ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ErrorString, True)

        End Try

    End Sub

    Public Sub SetValues(ByVal bExitOnReversingSignals As Boolean, ByVal bExitOnReinforcingSignals As Boolean)
        Me.chkExitOnReversingSignals.Checked = bExitOnReversingSignals
        Me.chkExitOnReinforcingSignals.Checked = bExitOnReinforcingSignals
    End Sub
    ''' <summary>
    ''' The flags are written through ByRef, reflecting the checkbox state at the time of the call,
    ''' whether or not the user confirmed.
    ''' </summary>
    Public Sub GetValues(ByRef bExitOnReversingSignals As Boolean, ByRef bExitOnReinforcingSignals As Boolean)
        bExitOnReversingSignals = Me.chkExitOnReversingSignals.Checked
        bExitOnReinforcingSignals = Me.chkExitOnReinforcingSignals.Checked
    End Sub
    Private Function ValidateInput() As Boolean


        ' The ranking control is checked first, and the voting control is validated only if
        ' ranking passes. Any failure falls through to the function's default False.
        If ctlBlockSystemRanking1.ValidateInput = True Then
            If ctlBlockVoting1.ValidateInput = True Then
                Return True
            End If
        End If

    End Function


End Class
