' Shows the end-of-day tasks together with the profile's strategies and carries out nothing
' itself: every request becomes one of its own events for the owner to handle. The task side is
' the ctlEODActions control, whose events are re-raised here one for one with the same arguments,
' and whose dates and tasks come from Initialize. The strategy side is a list filled by
' SetStrategies whose buttons raise EditStrategy with the selected name, EditVoting or
' ViewReports. The layout is worked out from the task control's size when the form is built.
Option Strict Off
Option Explicit On

Imports System.Drawing
Imports System.Windows.Forms
Imports ZenveLor

''' <summary>
''' The to-do list of the end of the day: the tasks of ctlEODActions (download the data, train,
''' analyse, update the portfolio, confirm orders, update COT data) with the date each last ran,
''' and the profile's strategies (one edited in the strategy editor, the voting of all strategies,
''' the strategies' reports). The form passes the requests on as its own events for the main
''' program to carry out.
''' </summary>
Public Class frmToDoList
    Inherits ZenveLor.frmBase

    ''' <summary>
    ''' The events the owner handles; all but the last three mirror ctlEODActions events with the
    ''' same signatures.
    ''' </summary>
    Public Event DownloadData(ByVal bDownloadAll As Boolean)
    Public Event Train()
    Public Event Analyze(ByVal bAnalyzeAll As Boolean)
    Public Event UpdatePortfolio()
    Public Event ConfirmOrders()
    Public Event UpdateCOT()
    Public Event RunTasks(ByVal bDownloadData As Boolean, ByVal bTrain As Boolean, ByVal bAnalyze As Boolean, ByVal bDoAll As Boolean, ByVal bUpdatePortfolio As Boolean)
    Public Event EditStrategy(ByVal sStrategy As String)
    Public Event EditVoting()
    Public Event ViewReports()

    Friend WithEvents ctlActions As New ctlEODActions
    Friend WithEvents cmdClose As New Button
    Friend WithEvents fraStrategies As New GroupBox
    Friend WithEvents lstStrategies As New ListBox
    Friend WithEvents cmdEditStrategy As New Button
    Friend WithEvents cmdVoting As New Button
    Friend WithEvents cmdReports As New Button

    Public Sub New()
        MyBase.New()
        Name = "frmToDoList"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        ' Everything else is placed from ctlActions' size, so its size must be settled before the
        ' bounds below are computed.
        ctlActions.Location = New Point(4, 4)
        ctlActions.Name = "ctlActions"
        ' The dates take the width their text needs (a four-digit year is wider than the designer's labels).
        For Each oDate As Label In New Label() {ctlActions.lblDownloadDataDate, ctlActions.lblTrainDate, ctlActions.lblAnalyzeDate, ctlActions.lblUpdatePortfolioDate, ctlActions.lblConfirmOrdersDate, ctlActions.lblUpdateCOTDate}
            oDate.AutoSize = True
        Next
        fraStrategies.Name = "fraStrategies"
        ' The strategies group sits 4 pixels right of the task control and is as tall as it.
        fraStrategies.SetBounds(ctlActions.Right + 4, 4, 220, ctlActions.Height)
        lstStrategies.Name = "lstStrategies"
        ' The list leaves room below for the three buttons: it starts at 20 and is H - 130 tall
        ' for a control height H, and with gaps of 8, 6 and 6 pixels and three 26-pixel buttons
        ' the last ends at 20 + H - 130 + 98 = H - 12, inside the group's height H.
        lstStrategies.SetBounds(8, 20, 204, ctlActions.Height - 130)
        cmdEditStrategy.Name = "cmdEditStrategy"
        cmdVoting.Name = "cmdVoting"
        cmdReports.Name = "cmdReports"
        cmdEditStrategy.SetBounds(8, lstStrategies.Bottom + 8, 204, 26)
        cmdVoting.SetBounds(8, cmdEditStrategy.Bottom + 6, 204, 26)
        cmdReports.SetBounds(8, cmdVoting.Bottom + 6, 204, 26)
        fraStrategies.Controls.AddRange(New Control() {lstStrategies, cmdEditStrategy, cmdVoting, cmdReports})
        ' The window is 4 pixels wider than the group's right edge and 44 taller than the task
        ' control, which starts at y 4 and so ends at H + 4; the close button placed at H + 12
        ' ends at H + 38, leaving 6 pixels below it.
        ClientSize = New Size(fraStrategies.Right + 4, ctlActions.Height + 44)
        cmdClose.Name = "cmdClose"
        ' Right-aligned with a 6-pixel margin: 92 from the right edge less its 86-pixel width.
        cmdClose.SetBounds(ClientSize.Width - 92, ctlActions.Bottom + 8, 86, 26)
        ' Close simply ends the form with Cancel; nothing is returned, because all work goes out
        ' through the events.
        cmdClose.DialogResult = DialogResult.Cancel
        Controls.AddRange(New Control() {ctlActions, fraStrategies, cmdClose})
        CancelButton = cmdClose
        Dim sIcon As String = VelnoMex.modAppUtils.AppPath & "\Bitmaps\VelmeVik.ico"
        If IO.File.Exists(sIcon) Then Icon = New Icon(sIcon)
        TranslateForm()
    End Sub

    Protected Overrides Sub TranslateForm()
        Text = TL("ToDo List")
        cmdClose.Text = TL("&Close")
        fraStrategies.Text = TL("Strategies")
        cmdEditStrategy.Text = TL("&Edit Strategy...")
        cmdVoting.Text = TL("All Strategy &Voting...")
        cmdReports.Text = TL("Re&ports...")
        ' The task control's own texts are translated by the control itself.
        ctlActions.Translate()
    End Sub

    ''' <summary>The profile's strategies, the first selected.</summary>
    Public Sub SetStrategies(ByVal asStrategies() As String)
        ' Nothing gives an empty list; selecting the first item lets Edit Strategy work without a
        ' click in the list, and it is disabled only while the list is empty. Voting and Reports
        ' stay enabled either way.
        lstStrategies.Items.Clear()
        If Not asStrategies Is Nothing Then lstStrategies.Items.AddRange(asStrategies)
        If lstStrategies.Items.Count > 0 Then lstStrategies.SelectedIndex = 0
        cmdEditStrategy.Enabled = lstStrategies.Items.Count > 0
    End Sub

    ''' <summary>
    ''' Serves both the button and a double click in the list; the index check covers a double click
    ''' with nothing selected.
    ''' </summary>
    Private Sub cmdEditStrategy_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdEditStrategy.Click, lstStrategies.DoubleClick
        If lstStrategies.SelectedIndex >= 0 Then RaiseEvent EditStrategy(CStr(lstStrategies.SelectedItem))
    End Sub

    Private Sub cmdVoting_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdVoting.Click
        RaiseEvent EditVoting()
    End Sub

    Private Sub cmdReports_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdReports.Click
        RaiseEvent ViewReports()
    End Sub

    ''' <summary>The dates the tasks last ran, and which of them apply (see ctlEODActions.Initialize).</summary>
    Public Sub Initialize(ByVal bTrainable As Boolean, ByVal dTrainable As Date, ByVal dDownloadDataDate As Date, ByVal dAnalyzeDate As Date, ByVal dUpdatePortfolioDate As Date, ByVal dConfirmOrdersDate As Date, ByVal bAuthorizedForCOT As Boolean, ByVal dCOTDate As Date)
        ' Only forwards to the task control; nothing of this is kept on the form.
        ctlActions.Initialize(bTrainable, dTrainable, dDownloadDataDate, dAnalyzeDate, dUpdatePortfolioDate, dConfirmOrdersDate, bAuthorizedForCOT, dCOTDate)
    End Sub

    ''' <summary>
    ''' Each handler below re-raises the task control's event with its arguments unchanged, so the
    ''' owner needs to subscribe only to this form.
    ''' </summary>
    Private Sub ctlActions_DownloadData(ByVal bDownloadAll As Boolean) Handles ctlActions.DownloadData
        RaiseEvent DownloadData(bDownloadAll)
    End Sub

    Private Sub ctlActions_Train() Handles ctlActions.Train
        RaiseEvent Train()
    End Sub

    Private Sub ctlActions_Analyze(ByVal bAnalyzeAll As Boolean) Handles ctlActions.Analyze
        RaiseEvent Analyze(bAnalyzeAll)
    End Sub

    Private Sub ctlActions_UpdatePortfolio() Handles ctlActions.UpdatePortfolio
        RaiseEvent UpdatePortfolio()
    End Sub

    Private Sub ctlActions_ConfirmOrders() Handles ctlActions.ConfirmOrders
        RaiseEvent ConfirmOrders()
    End Sub

    Private Sub ctlActions_UpdateCOT() Handles ctlActions.UpdateCOT
        RaiseEvent UpdateCOT()
    End Sub

    Private Sub ctlActions_RunTasks(ByVal bDownloadData As Boolean, ByVal bTrain As Boolean, ByVal bAnalyze As Boolean, ByVal bDoAll As Boolean, ByVal bUpdatePortfolio As Boolean) Handles ctlActions.RunTasks
        ' The five flags pass through in the same order as they arrive.
        RaiseEvent RunTasks(bDownloadData, bTrain, bAnalyze, bDoAll, bUpdatePortfolio)
    End Sub

End Class
