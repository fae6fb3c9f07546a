Option Strict Off
Option Explicit On

''' <summary>
''' The progress window of the OmniData downloads and history updates (CBatchDownload, COneHistoryFile,
''' the OmniScan list import): a status line, a minor status line, the file's and the overall
''' progress, and a Cancel button that calls back the caller's cancel routine. The download threads
''' call the Set* members, so each one runs on the window's own thread.
''' </summary>
Public Class frmBatchDownload
    Inherits System.Windows.Forms.Form

    ''' <summary>bFormClosed is True when the user closed the window, False for the Cancel button.</summary>
    Public Delegate Sub DelegateCancel(ByVal bFormClosed As Boolean)

    Friend WithEvents cmdCancel As Button
    Private WithEvents tmrAutoClose As Timer
    Private lblStatus As Label
    Private lblStatusMinor As Label
    Private prgFile As ProgressBar
    Private prgOverall As ProgressBar

    Private mdelCancel As DelegateCancel
    Private mbTerminated As Boolean

    ''' <summary>Set when nobody looks on: the window is never shown, the progress is still kept.</summary>
    Public Silent As Boolean

    ''' <summary>The transfer status last reported by the download.</summary>
    Public Status As Integer

    Public Sub New()
        lblStatus = New Label With {.Location = New Point(12, 12), .Size = New Size(360, 18)}
        lblStatusMinor = New Label With {.Location = New Point(12, 34), .Size = New Size(360, 32)}
        prgFile = New ProgressBar With {.Location = New Point(12, 70), .Size = New Size(360, 16)}
        prgOverall = New ProgressBar With {.Location = New Point(12, 92), .Size = New Size(360, 16)}
        cmdCancel = New Button With {.Location = New Point(297, 116), .Size = New Size(75, 23), .Text = TL("&Cancel")}
        tmrAutoClose = New Timer With {.Interval = 3000}
        Controls.AddRange(New Control() {lblStatus, lblStatusMinor, prgFile, prgOverall, cmdCancel})
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        ClientSize = New Size(384, 150)
    End Sub

    Public Sub Initialize(ByVal sTitle As String, ByVal delCancel As DelegateCancel)
        Text = sTitle
        mdelCancel = delCancel
    End Sub

    Public Shadows Sub Show()
        If Not Silent Then MyBase.Show()
    End Sub

    Public Sub SetStatusMessage(ByVal sMessage As String)
        OnFormThread(Sub() lblStatus.Text = sMessage)
    End Sub

    Public Sub SetStatusMessageMinor(ByVal sMessage As String)
        OnFormThread(Sub() lblStatusMinor.Text = sMessage)
    End Sub

    Public Sub SetProgressFile(ByVal nPercent As Integer)
        OnFormThread(Sub() prgFile.Value = Math.Max(0, Math.Min(100, nPercent)))
    End Sub

    Public Sub SetProgressOverall(ByVal nPercent As Integer)
        OnFormThread(Sub() prgOverall.Value = Math.Max(0, Math.Min(100, nPercent)))
    End Sub

    Public ReadOnly Property ProgressFile() As Integer
        Get
            Return prgFile.Value
        End Get
    End Property

    Public ReadOnly Property ProgressOverall() As Integer
        Get
            Return prgOverall.Value
        End Get
    End Property

    Public Property ProgressFileEnabled() As Boolean
        Get
            Return prgFile.Visible
        End Get
        Set(ByVal Value As Boolean)
            prgFile.Visible = Value
        End Set
    End Property

    Public Sub SetCancelable(ByVal bCancelable As Boolean)
        OnFormThread(Sub() cmdCancel.Enabled = bCancelable)
    End Sub

    Public Sub SetCancelVisible(ByVal bVisible As Boolean)
        OnFormThread(Sub() cmdCancel.Visible = bVisible)
    End Sub

    ''' <summary>Closes the window a few seconds after the last message, so the user can read it.</summary>
    Public Sub EnableAutoCloseTimer(ByVal bEnable As Boolean)
        OnFormThread(Sub() tmrAutoClose.Enabled = bEnable)
    End Sub

    ''' <summary>Closes the window without calling the cancel routine back.</summary>
    Public Sub Terminate()
        mbTerminated = True
        OnFormThread(Sub() Close())
        Dispose()
    End Sub

    Private Sub OnFormThread(ByVal oAction As MethodInvoker)
        If IsDisposed Then Return
        If IsHandleCreated AndAlso InvokeRequired Then
            Invoke(oAction)
        Else
            oAction()
        End If
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdCancel.Click
        If mdelCancel Is Nothing OrElse cmdCancel.Text = TL("&Close") Then
            Terminate()
        Else
            mdelCancel(False)
        End If
    End Sub

    Private Sub frmBatchDownload_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        If Not mbTerminated AndAlso mdelCancel IsNot Nothing Then
            mbTerminated = True
            mdelCancel(True)
        End If
    End Sub

    Private Sub tmrAutoClose_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmrAutoClose.Tick
        tmrAutoClose.Enabled = False
        Terminate()
    End Sub

End Class
