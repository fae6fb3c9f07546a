Option Strict On
Option Explicit On

Imports ZenveLor.modLocalize
Imports VelnoMex.modAppUtils
Imports ZenveLor.modOTError
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System

''' <summary>
''' Display-only dialog that hosts one confirmation probe control, sized from a hidden placeholder
''' label.
''' </summary>
Friend Class frmBlockClassicConfirmationProbe
    Inherits ZenveLor.frmBase

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

        ' add icon
        Me.Icon = New System.Drawing.Icon(AppPath() & "\Bitmaps\VelmeVik.ico")

    End Sub

    ''' <summary>
    ''' On return the caller's variable refers to this form's own probe control, so whatever the
    ''' caller puts in it is shown here; any object passed in is discarded.
    ''' </summary>
    Public Sub New(ByRef oConfirmationProbe As ctlBlockConfirmationProbe)
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

        ' add icon
        Me.Icon = New System.Drawing.Icon(AppPath() & "\Bitmaps\VelmeVik.ico")

        ' add the objects
        oConfirmationProbe = ctlBlockConfirmationProbe1
    End Sub

    Protected Overrides Sub InitializeNSComponents()
        ' The designer label is invisible and only marks where the probe control goes.
        ctlBlockConfirmationProbe1.SetControlSize(lblctlBlockConfirmationProbe1)
    End Sub

    Protected Overrides Sub TranslateForm()
        Me.Text = TL("Confirmation Vote Probe")
        cmdOK.Text = TL("&OK")
    End Sub

    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdOK.Click

        Dim sOTFilter As String = String.Empty

        ' Only exceptions that FilterNativeException accepts are logged here; others propagate.
        Try
            Me.Close()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sOTFilter)
            LogError(ex, err.Number, err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sOTFilter, True)
        End Try
 
    End Sub

  
End Class
