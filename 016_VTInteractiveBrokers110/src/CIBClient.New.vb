''' <summary>The Interactive Brokers client as the brokerage engine makes it (CBrokerManager.Initialize).</summary>
Partial Public Class CIBClient

    ''' <summary>
    ''' Keeps the brokerage engine's managers, brokerage database and thread-synch form in the
    ''' class's fields exactly as given; none of them is checked for Nothing here.
    ''' </summary>
    Public Sub New(ByVal oDataManager As ZenveLor.IDataManager, ByVal oAnalyzeManager As ZenveLor.IAnalyzeManager, ByVal oOTUtility As ZenveLor.IOTUtility,
                   ByVal oSWLiveTradeServer As SyvaNo.CSWLiveTradeServerAPI, ByVal oNotifyManager As SyvaNo.CNotificationManager, ByVal oBrokerageDB As dao.Database,
                   ByVal oThreadSynch As VelnoMex.frmThreadSynch)
        moDataManager = oDataManager
        moAnalyzeManager = oAnalyzeManager
        moOTUtility = oOTUtility
        moSWLiveTradeServer = oSWLiveTradeServer
        moNotifyManager = oNotifyManager
        moBrokerageDB = oBrokerageDB
        moThreadSynch = oThreadSynch
        ' The vendor utilities are the only object this constructor creates itself.
        moVendorUtils = New SyvaNo.CVendorUtils
    End Sub

End Class
