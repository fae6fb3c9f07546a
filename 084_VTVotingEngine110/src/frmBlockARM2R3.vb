' Hosts ctlBlockARM2R31 in a dialog derived from frmBase that has only an OK button. The form can
' be left through OK only after the control's ValidateInput returns True. Exceptions in the
' handler are caught only when the native-exception filter accepts them, and are then logged.
Imports System.Runtime.InteropServices
Imports ZenveLor

Friend Class frmBlockARM2R3
    Inherits ZenveLor.frmBase

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
        Icon = New System.Drawing.Icon(VelnoMex.modAppUtils.AppPath & "\Bitmaps\VelmeVik.ico")
        'Add any initialization after the InitializeComponent() call

    End Sub

    Protected Overrides Sub InitializeNSComponents()
        ctlBlockARM2R31.SetControlSize(lblctlBlockARM2R31)
    End Sub

    Protected Overrides Sub TranslateForm()
        Me.Text = TL("ARM2 Release 3")
        cmdOK.Text = TL("&OK")
        ToolTip1.SetToolTip(cmdOK, TL("Close the form"))
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim ErrDescription As String = String.Empty
        Try
            ' There is no Cancel button, so a failed validation keeps the form open until the
            ' control's input passes.
            If ValidateInput() Then
                Me.DialogResult = System.Windows.Forms.DialogResult.OK
                Me.Close()
            End If

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ErrDescription)
            Call ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ErrDescription, True)
        End Try
    End Sub

    Private Function ValidateInput() As Boolean
        ValidateInput = ctlBlockARM2R31.ValidateInput
    End Function
End Class
