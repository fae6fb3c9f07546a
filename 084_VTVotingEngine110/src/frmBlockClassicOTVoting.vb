' Shows a vote dialog that holds a block voting control and an advisor filtering control,
' localizes its captions, and sizes each control from its paired label. OK closes with
' DialogResult.OK only after both controls validate their input. In read-only mode the form hides
' Cancel, relabels OK as Cancel, and OK returns DialogResult.Cancel without validating. Each
' handler catches an exception only when FilterNativeException accepts it, then logs it with the
' native details that the filter writes into sOTFilter.
Option Strict On
Option Explicit On

Imports ZenveLor.modLocalize
Imports VelnoMex.modAppUtils
Imports ZenveLor.modOTError
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System

Friend Class frmBlockClassicOTVoting
    Inherits ZenveLor.frmBase

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        ' add icon
        Me.Icon = New System.Drawing.Icon(AppPath() & "\Bitmaps\VelmeVik.ico")

    End Sub

    Protected Overrides Sub InitializeNSComponents()
        ctlBlockVoting1.SetControlSize(lblctlBlockVoting1)
        ctlAdvisorFiltering1.SetControlSize(lblctlAdvisorFiltering1)
    End Sub

    Protected Overrides Sub TranslateForm()
        Me.Text = TL("Vote")
        cmdCancel.Text = TL("&Cancel")
        ToolTip1.SetToolTip(cmdOK, TL("Accept the changes."))
        ToolTip1.SetToolTip(cmdCancel, TL("Cancel any changes made."))
    End Sub

    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdOK.Click

        Dim sOTFilter As String = String.Empty

        Try
            ' Read-only mode skips validation. Setting DialogResult on a modal form ends
            ' ShowDialog, so no Close call is needed here.
            If mbBlockReadOnly = True Then
                Me.DialogResult = Windows.Forms.DialogResult.Cancel
                Exit Sub
            End If

            ' If validation fails, the form stays open so the user can correct the input.
            If ValidateInput() = True Then
                Me.DialogResult = Windows.Forms.DialogResult.OK
                Me.Close()
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sOTFilter)
            LogError(ex, err.Number, err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sOTFilter, True)
        End Try
 
    End Sub

    Private Sub frmBlockClassicOTVoting_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim sOTFilter As String = String.Empty

        Try
            ' This leaves a single button that means Cancel, which matches the read-only branch in
            ' cmdOK_Click.
            If mbBlockReadOnly = True Then
                cmdOK.Text = TL("Cancel")
                cmdCancel.Visible = False
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sOTFilter)
            LogError(ex, err.Number, err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sOTFilter, True)
        End Try

     End Sub

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCancel.Click

        Dim sOTFilter As String = String.Empty

        Try
            Me.Close()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sOTFilter)
            LogError(ex, err.Number, err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sOTFilter, True)
        End Try
 
    End Sub

    Private Function ValidateInput() As Boolean

        ' Exit Function returns the Boolean default of False. The advisor control is never checked
        ' once the voting control fails.
        If ctlBlockVoting1.ValidateInput = False Then
            Exit Function
        End If

        If ctlAdvisorFiltering1.ValidateInput = False Then
            Exit Function
        End If

        Return True

    End Function

End Class
