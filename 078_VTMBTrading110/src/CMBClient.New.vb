''' <summary>
''' The MB Trading client as the brokerage engine makes it (CBrokerManager.Initialize), and the MB
''' Desktop objects that Connect creates and Disconnect releases.
''' </summary>
Partial Public Class CMBClient

    Public Sub New(ByVal oDataManager As ZenveLor.IDataManager, ByVal oAnalyzeManager As ZenveLor.IAnalyzeManager, ByVal oOTUtility As ZenveLor.IOTUtility,
                   ByVal oSWLiveTradeServer As SyvaNo.CSWLiveTradeServerAPI, ByVal oNotifyManager As SyvaNo.CNotificationManager, ByVal oBrokerageDB As DAO.Database,
                   ByVal oThreadSynch As VelnoMex.frmThreadSynch)
        moDataManager = oDataManager
        moAnalyzeManager = oAnalyzeManager
        moOTUtility = oOTUtility
        moSWLiveTradeServer = oSWLiveTradeServer
        moNotifyManager = oNotifyManager
        moBrokerageDB = oBrokerageDB
        moThreadSynch = oThreadSynch
        moVendorUtils = New SyvaNo.CVendorUtils
    End Sub

    ''' <summary>The communication manager with its order and quote clients, whose events the client handles.</summary>
    Private Function InitMBObjects(ByRef sError As String) As Boolean
        Try
            mcolServerStatus = New SortedList
            moMBCommManager = New MBTCOMLib.MbtComMgr
            moMBOrderClient = moMBCommManager.OrderClient
            moMBQuotesClient = moMBCommManager.Quotes
            Return True
        Catch ex As Exception
            sError = TL("The MB Trading Desktop objects could not be created: %1", ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>Closes the manager window, signs out of both servers and releases the MB Desktop objects.</summary>
    Private Sub TerminateMBObjects()
        If moMBTManager IsNot Nothing Then
            RemoveHandler moMBTManager.OnSavePrefs, AddressOf moMBTManager_OnSavePrefs
            moMBTManager.Shutdown()
            moMBTManager = Nothing
        End If
        If moMBCommManager IsNot Nothing Then
            moMBCommManager.Logout()
            WaitDisconnect(TimeSpan.FromSeconds(mnTimeout), MBTCOMLib.enumServerIndex.Index_Orders)
            WaitDisconnect(TimeSpan.FromSeconds(mnTimeout), MBTCOMLib.enumServerIndex.Index_Quotes)
        End If
        moMBOrderClient = Nothing
        moMBQuotesClient = Nothing
        moMBCommManager = Nothing
        mcolServerStatus = Nothing
    End Sub

    ''' <summary>
    ''' The parts of an MB Trading option symbol, which is the vendor translation of the OSI symbol
    ''' (PlaceOrder); ParseOptionSymbol reads OSI and the program's own form, with or without a
    ''' leading '.'. False when the symbol is neither.
    ''' </summary>
    Private Function ParseOptionSymbolMB(ByVal sMBSymbol As String, ByRef bCall As Boolean, ByRef sUnderlyingSymbol As String, ByRef dExpirationDate As Date, ByRef fStrikePrice As Single) As Boolean
        Return VelnoMex.modOptionsUtils.ParseOptionSymbol(sMBSymbol, bCall, sUnderlyingSymbol, dExpirationDate, fStrikePrice)
    End Function

End Class
