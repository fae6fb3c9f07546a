''' <summary>The paper broker as the brokerage engine makes it (CBrokerManager.Initialize).</summary>
Partial Public Class CPaperClient

    ''' <summary>
    ''' sName is the broker's name ("Simulation", "SimulationMode", "Paper-GameMode"), empty for
    ''' the Paper broker itself. The program mode it serves (nMode) is read from oOTUtility.Mode
    ''' whenever it matters (SupportedMode). bVirtualMode shows the Portfolio window as the
    ''' simulation's.
    ''' </summary>
    Public Sub New(ByVal oDataManager As ZenveLor.IDataManager, ByVal oAnalyzeManager As ZenveLor.IAnalyzeManager, ByVal oOTUtility As ZenveLor.IOTUtility,
                   ByVal oSWLiveTradeServer As SyvaNo.CSWLiveTradeServerAPI, ByVal oNotifyManager As SyvaNo.CNotificationManager, ByVal oBrokerageDB As dao.Database,
                   ByVal oThreadSynch As VelnoMex.frmThreadSynch, ByVal sName As String, ByVal nMode As ZenveLor.enuMode, ByVal bVirtualMode As Boolean)
        moDataManager = oDataManager
        moAnalyzeManager = oAnalyzeManager
        moOTUtility = oOTUtility
        moSWLiveTradeServer = oSWLiveTradeServer
        moNotifyManager = oNotifyManager
        moBrokerageDB = oBrokerageDB
        moThreadSynch = oThreadSynch
        msName = If(String.IsNullOrEmpty(sName), BROKER_NAME, sName)
        mbVirtualMode = bVirtualMode
    End Sub

End Class
