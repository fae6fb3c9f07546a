' Hosts ctlBlockARM2R21 in a dialog derived from frmBase, and sets its caption, button texts and
' tooltips through TL. OK closes the form with DialogResult.OK only when the control's
' ValidateInput returns True; otherwise the form stays open. Cancel closes the form without
' validating.
Imports System.Runtime.InteropServices
Imports ZenveLor

Friend Class frmBlockARM2R2
    Inherits ZenveLor.frmBase

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
        ' The icon is loaded from the Bitmaps folder under AppPath with no handler around it, so a
        ' missing icon file makes the constructor throw.
        Icon = New System.Drawing.Icon(VelnoMex.modAppUtils.AppPath & "\Bitmaps\VelmeVik.ico")
        'Add any initialization after the InitializeComponent() call

    End Sub

    Protected Overrides Sub InitializeNSComponents()
        ctlBlockARM2R21.SetControlSize(lblctlBlockARM2R21)
    End Sub

    Protected Overrides Sub TranslateForm()
        Me.Text = TL("ARM2 Release 2")
        cmdOK.Text = TL("&OK")
        cmdCancel.Text = TL("&Cancel")
        ToolTip1.SetToolTip(cmdOK, TL("Accept the changes."))
        ToolTip1.SetToolTip(cmdCancel, TL("Cancel any changes made."))
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim ErrDescription As String = String.Empty
        Try
            If ValidateInput() Then
                Me.DialogResult = System.Windows.Forms.DialogResult.OK
                Me.Close()
            End If

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ErrDescription)
            Call ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ErrDescription, True)
        End Try
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Dim ErrDescription As String = String.Empty
        Try
            ' A modal dialog closed this way reports DialogResult.Cancel to its caller.
            Me.Close()
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ErrDescription)
            Call ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ErrDescription, True)
        End Try
    End Sub

    Private Function ValidateInput() As Boolean
        ValidateInput = ctlBlockARM2R21.ValidateInput
    End Function
End Class
