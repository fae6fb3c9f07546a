' Shows a probe dialog that holds a voting probe control and an advisor filtering probe control,
' and hands both back to the caller through ByRef arguments so the caller can work with them while
' the form is open. OK simply closes the form.
Option Strict On
Option Explicit On

Imports ZenveLor.modLocalize
Imports VelnoMex.modAppUtils
Imports ZenveLor.modOTError
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System

Friend Class frmBlockClassicOTVotingProbe
    Inherits ZenveLor.frmBase

    Public Sub New(ByRef oVotingProbe As ctlBlockVotingProbe, ByRef oAdvisorFilterProbe As ctlBlockAdvisorFilteringProbe)
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        ' add icon
        Me.Icon = New System.Drawing.Icon(AppPath() & "\Bitmaps\VelmeVik.ico")

        ' return the objects
        oAdvisorFilterProbe = ctlBlockAdvisorFilteringProbe1
        ' The caller's variables now refer to the controls created by InitializeComponent, so
        ' these assignments must stay after that call.
        oVotingProbe = ctlBlockVotingProbe1

    End Sub

    ''' <summary>
    ''' Each probe control takes its size from its paired label.
    ''' </summary>
    Protected Overrides Sub InitializeNSComponents()
        ctlBlockAdvisorFilteringProbe1.SetControlSize(lblctlBlockAdvisorFilteringProbe1)
        ctlBlockVotingProbe1.SetControlSize(lblctlBlockVotingProbe1)
    End Sub

    Protected Overrides Sub TranslateForm()
        cmdOK.Text = TL("&OK")
    End Sub

    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdOK.Click

        Dim sOTFilter As String = String.Empty

        Try
            Me.Close()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sOTFilter)
            LogError(ex, err.Number, err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sOTFilter, True)
        End Try
 
    End Sub

 
End Class
