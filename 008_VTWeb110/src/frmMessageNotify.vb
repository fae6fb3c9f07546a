Option Strict On
Option Explicit On

''' <summary>
''' The message centre's notice: how many new messages of each kind wait for the customer, shown
''' at the bottom right corner of the main window, with a link that opens the message centre page.
''' </summary>
Public Class frmMessageNotify
    Inherits System.Windows.Forms.Form

    Private WithEvents lblMessages As New Label
    Private WithEvents lnkOpen As New LinkLabel
    Private msURL As String

    Public Sub New()
        Text = "Message Center"
        FormBorderStyle = FormBorderStyle.FixedToolWindow
        StartPosition = FormStartPosition.Manual
        ShowInTaskbar = False
        TopMost = True
        ClientSize = New Size(260, 110)
        lblMessages.SetBounds(10, 10, 240, 70)
        lnkOpen.SetBounds(10, 84, 240, 18)
        lnkOpen.Text = "Open the message center"
        Controls.Add(lblMessages)
        Controls.Add(lnkOpen)
    End Sub

    ''' <summary>
    ''' nBottom and nRight are the main window's bottom and right edges; only the kinds with new
    ''' messages are listed.
    ''' </summary>
    Public Sub ShowNotification(ByVal nBottom As Integer, ByVal nRight As Integer, ByVal lSubscriptionMessages As Integer, ByVal lAdministrativeMessages As Integer, ByVal lEducationMessages As Integer, ByVal lOffers As Integer, ByVal sURL As String)
        Dim asLines As New List(Of String)

        If lAdministrativeMessages > 0 Then asLines.Add(String.Format("{0} new administrative message(s)", lAdministrativeMessages))
        If lSubscriptionMessages > 0 Then asLines.Add(String.Format("{0} new subscription message(s)", lSubscriptionMessages))
        If lEducationMessages > 0 Then asLines.Add(String.Format("{0} new education message(s)", lEducationMessages))
        If lOffers > 0 Then asLines.Add(String.Format("{0} new offer(s)", lOffers))

        lblMessages.Text = String.Join(Environment.NewLine, asLines)
        msURL = sURL
        Location = New Point(nRight - Width, nBottom - Height)
        Show()
    End Sub

    Private Sub lnkOpen_LinkClicked(ByVal sender As Object, ByVal e As LinkLabelLinkClickedEventArgs) Handles lnkOpen.LinkClicked
        Try
            Process.Start(msURL)
        Catch ex As Exception
            modOTError.LogException(ex)
        End Try
        Close()
    End Sub

End Class
