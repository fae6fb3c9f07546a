Option Strict Off
Option Explicit On

Imports System.Drawing
Imports System.Windows.Forms
Imports ZenveLor

''' <summary>
''' The to-do list of the end of the day: the tasks of ctlEODActions (download the data, train,
''' analyse, update the portfolio, confirm orders, update COT data) with the date each last ran.
''' The form passes the control's requests on as its own events for the main program to carry out.
''' </summary>
Public Class frmToDoList
    Inherits ZenveLor.frmBase

    Public Event DownloadData(ByVal bDownloadAll As Boolean)
    Public Event Train()
    Public Event Analyze(ByVal bAnalyzeAll As Boolean)
    Public Event UpdatePortfolio()
    Public Event ConfirmOrders()
    Public Event UpdateCOT()
    Public Event RunTasks(ByVal bDownloadData As Boolean, ByVal bTrain As Boolean, ByVal bAnalyze As Boolean, ByVal bDoAll As Boolean, ByVal bUpdatePortfolio As Boolean)

    Friend WithEvents ctlActions As New ctlEODActions
    Friend WithEvents cmdClose As New Button

    Public Sub New()
        MyBase.New()
        Name = "frmToDoList"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        ctlActions.Location = New Point(4, 4)
        ctlActions.Name = "ctlActions"
        ClientSize = New Size(ctlActions.Width + 8, ctlActions.Height + 44)
        cmdClose.Name = "cmdClose"
        cmdClose.SetBounds(ClientSize.Width - 92, ctlActions.Bottom + 8, 86, 26)
        cmdClose.DialogResult = DialogResult.Cancel
        Controls.AddRange(New Control() {ctlActions, cmdClose})
        CancelButton = cmdClose
        Dim sIcon As String = VelnoMex.modAppUtils.AppPath & "\Bitmaps\VelmeVik.ico"
        If IO.File.Exists(sIcon) Then Icon = New Icon(sIcon)
        TranslateForm()
    End Sub

    Protected Overrides Sub TranslateForm()
        Text = TL("ToDo List")
        cmdClose.Text = TL("&Close")
        ctlActions.Translate()
    End Sub

    ''' <summary>The dates the tasks last ran, and which of them apply (see ctlEODActions.Initialize).</summary>
    Public Sub Initialize(ByVal bTrainable As Boolean, ByVal dTrainable As Date, ByVal dDownloadDataDate As Date, ByVal dAnalyzeDate As Date, ByVal dUpdatePortfolioDate As Date, ByVal dConfirmOrdersDate As Date, ByVal bAuthorizedForCOT As Boolean, ByVal dCOTDate As Date)
        ctlActions.Initialize(bTrainable, dTrainable, dDownloadDataDate, dAnalyzeDate, dUpdatePortfolioDate, dConfirmOrdersDate, bAuthorizedForCOT, dCOTDate)
    End Sub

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
        RaiseEvent RunTasks(bDownloadData, bTrain, bAnalyze, bDoAll, bUpdatePortfolio)
    End Sub

End Class
