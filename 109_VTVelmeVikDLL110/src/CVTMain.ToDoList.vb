Option Strict Off
Option Explicit On

Imports VTProcess110

''' <summary>
''' Edit > Strategies (mdiMain's To Do list command, which the process layer's enuViewTODOList and
''' enuContinueTODOList name too): 089's To Do list of the end of the day, each task with the date
''' it last ran (kept in the profile's To Do List settings, where CProfile and the voting engine
''' read the analysis and training dates), and the profile's strategies: one is edited in the
''' strategy editor (enuProfile_EditStrategy), and the voting of all strategies and the reports open
''' from there.
''' </summary>
Partial Public Class CVTMain
    Private Const TODO_DOWNLOAD As String = "Download Date"
    Private Const TODO_ANALYZE As String = "Signal Date Long"
    Private Const TODO_TRAIN As String = "NeuralNetwork Training Date"
    Private Const TODO_PORTFOLIO As String = "Portfolio Date"
    Private Const TODO_CONFIRM_ORDERS As String = "Confirm Orders Date"
    Private Const TODO_COT As String = "COT Date"

    Private WithEvents mfrmToDoList As CyraLia.frmToDoList

    Friend Sub ShowToDoList()
        mfrmToDoList = New CyraLia.frmToDoList
        InitToDoList()
        ShowDialogForm(mfrmToDoList)
        mfrmToDoList.Dispose()
        mfrmToDoList = Nothing
    End Sub

    Private Sub InitToDoList()
        Dim bTrainable As Boolean = CType(goVote, CStrategyBlockBase).Trainable <> enuAITrain.enuAITrainNone
        mfrmToDoList.Initialize(bTrainable, TaskDate(TODO_TRAIN), TaskDate(TODO_DOWNLOAD), TaskDate(TODO_ANALYZE), TaskDate(TODO_PORTFOLIO), TaskDate(TODO_CONFIRM_ORDERS),
                                moLaunch.moSecurity.AuthorizedFutures, TaskDate(TODO_COT))
        Dim asStrategies() As String = Nothing
        goVote.GetStrategyNames(asStrategies)
        mfrmToDoList.SetStrategies(asStrategies)
    End Sub

    Private Shared Function TaskDate(ByVal sItem As String) As Date
        Return goProfileIni.LoadData(INI_SECT_TASK_LIST, sItem, Date.MinValue)
    End Function

    ''' <summary>The task ran now: its date is kept and shown.</summary>
    Private Sub TaskDone(ByVal sItem As String)
        goProfileIni.SaveData(INI_SECT_TASK_LIST, sItem, goGlobals.OT_Now())
        If Not mfrmToDoList Is Nothing Then InitToDoList()
    End Sub

    ''' <summary>The data of the symbols is downloaded (092's batch download, a symbol at a time) and reloaded, as needed or for all.</summary>
    Private Sub mfrmToDoList_DownloadData(ByVal bDownloadAll As Boolean) Handles mfrmToDoList.DownloadData
        Dim atSymbols() As tSymbol = Nothing
        For nIndex As Integer = 0 To goWorld.GetAllSymbols(atSymbols) - 1
            QueueSymbol(atSymbols(nIndex), goGlobals.MainPeriodicity, goGlobals.MainCompression, If(bDownloadAll, enuSymbolCommand.enuSymbolDownloadDataForced, enuSymbolCommand.enuSymbolDownloadDataOnDemand))
        Next
        TaskDone(TODO_DOWNLOAD)
    End Sub

    ''' <summary>The strategies' training pass over the symbols.</summary>
    Private Sub mfrmToDoList_Train() Handles mfrmToDoList.Train
        RunTestsAndSignals(True, enuNeuralNetworkPass.enuTrain)
        TaskDone(TODO_TRAIN)
    End Sub

    ''' <summary>The analysis of the symbols (their strategies and signals; the back-test forced for all).</summary>
    Private Sub mfrmToDoList_Analyze(ByVal bAnalyzeAll As Boolean) Handles mfrmToDoList.Analyze
        RunTestsAndSignals(bAnalyzeAll, enuNeuralNetworkPass.enuAnalyze)
        TaskDone(TODO_ANALYZE)
    End Sub

    Private Sub RunTestsAndSignals(ByVal bDoTests As Boolean, ByVal nPass As enuNeuralNetworkPass)
        CType(moLaunch, IOTProcessCallback).RunTestsAndSignals(bDoTests, True, goGlobals.OT_Now(), goGlobals.OT_Now(), 0, False, nPass, goProfile.AnalyzeGroupComponents, False, False)
    End Sub

    Private Sub mfrmToDoList_UpdatePortfolio() Handles mfrmToDoList.UpdatePortfolio
        goBrokerManager.UpdatePortfolio()
        TaskDone(TODO_PORTFOLIO)
    End Sub

    ''' <summary>The orders the strategies made are shown in the brokerage's orders window to be confirmed.</summary>
    Private Sub mfrmToDoList_ConfirmOrders() Handles mfrmToDoList.ConfirmOrders
        goBrokerManager.ShowOrderInfo()
        TaskDone(TODO_CONFIRM_ORDERS)
    End Sub

    ''' <summary>The COT data is read anew from its database (the button stays off without the futures licence).</summary>
    Private Sub mfrmToDoList_UpdateCOT() Handles mfrmToDoList.UpdateCOT
        Call New CProcessGlobals().COTData.Reload()
        TaskDone(TODO_COT)
    End Sub

    Private Sub mfrmToDoList_RunTasks(ByVal bDownloadData As Boolean, ByVal bTrain As Boolean, ByVal bAnalyze As Boolean, ByVal bDoAll As Boolean, ByVal bUpdatePortfolio As Boolean) Handles mfrmToDoList.RunTasks
        If bDownloadData Then mfrmToDoList_DownloadData(bDoAll)
        If bTrain Then mfrmToDoList_Train()
        If bAnalyze Then mfrmToDoList_Analyze(bDoAll)
        If bUpdatePortfolio Then mfrmToDoList_UpdatePortfolio()
    End Sub

    Private Sub mfrmToDoList_EditStrategy(ByVal sStrategy As String) Handles mfrmToDoList.EditStrategy
        EditStrategy(sStrategy)
    End Sub

    Private Sub mfrmToDoList_EditVoting() Handles mfrmToDoList.EditVoting
        EditStrategy(String.Empty)
    End Sub

    Private Sub mfrmToDoList_ViewReports() Handles mfrmToDoList.ViewReports
        CType(moLaunch, IOTProcessCallback).EditPrintSetup()
    End Sub

    ''' <summary>
    ''' A strategy of the profile (Strategies\name.ots) in the strategy editor, or with no name the
    ''' voting of all strategies (the strategy manager's window); the strategies are loaded anew.
    ''' </summary>
    Friend Sub EditStrategy(ByVal sStrategy As String)
        Dim sPath As String = If(Len(sStrategy) = 0, String.Empty, UserAppPath & "\Strategies\" & sStrategy & ".ots")
        CType(goVote, VTVotingEngine110.CStrategyManager).EditSettings(goProfile.Name, sPath, Nothing)
        goVote.LoadStrategies(goProfile.ProfileDatabase, goProfile.ProfileMode, Nothing, False)
        goWorld.UpdatePlots()
    End Sub
End Class
