Imports Xunit
Imports ZenveLor
Imports VelnoMex
Imports VTBrokerageEngine110

''' <summary>The brokerage engine as the program starts it, on the brokerage database the build ships.</summary>
Public Class EngineStartTests

    ''' <summary>The engine started as the launcher starts it (goBrokerManager).</summary>
    Friend Shared Function StartedEngine(Optional ByVal oDataReference As Func(Of Object(), Object) = Nothing) As IBrokerManager
        NewBrokerageDB().Close()
        goProcess = MadeObject(Of IOTProcessStatus).Make()
        Dim oSignalWatch As IOTSignalWatch = MadeObject(Of IOTSignalWatch).Make("Mode", enuMode.REAL_MODE, "Periodicity", enuPeriodicity.enuPeriodDaily, "Compression", 1S,
            "GetDataReferenceEx", oDataReference,
            "MainWindowDetails", New Func(Of Object(), Object)(Function(a)
                                                                   a(0) = MadeObject(Of IWindowInfo).Make("Handle", 0)
                                                                   Return Nothing
                                                               End Function))
        Dim oEngine As IBrokerManager = New CBrokerManager
        modUtilityMain.goBrokerManager = oEngine
        modUtilityMain.goOTProcessCallback = MadeObject(Of IOTProcessCallback).Make()

        oEngine.Initialize(oSignalWatch, MadeObject(Of IOTDPMgr).Make(), MadeObject(Of IAlertNotify).Make(), MadeObject(Of IFulcrumNotify).Make(),
                           MadeObject(Of IOrderEventsNotify).Make(), MadeObject(Of IPositionEventsNotify).Make(),
                           MadeObject(Of IOrderNotificationEventsNotify).Make(), MadeObject(Of IBrokerEventsNotify).Make(), 0)
        Return oEngine
    End Function

    <Fact>
    Public Sub TheEngineStartsOnTheShippedDatabaseWithThePaperBrokerConnected()
        Dim oEngine As IBrokerManager = StartedEngine()

        ' The paper brokers of each mode are there; without a brokerage licence no live broker is.
        Assert.Equal({"Paper", "Paper-GameMode", "Simulation", "SimulationMode"},
                     oEngine.BrokerClients.Clients.Select(Function(c) c.Broker).OrderBy(Function(s) s, StringComparer.Ordinal).ToArray())
        ' A new database has no broker chosen: the Paper broker is the default, connected, with the
        ' shipped default account (100,000) that a first start trades in.
        Assert.Equal("Paper", oEngine.DefaultBroker.Broker)
        Assert.True(oEngine.DefaultBroker.Connected)
        Assert.Equal(1, oEngine.DefaultBroker.AccountCollection.NumAccounts)
        Assert.Equal("Paper Account", oEngine.DefaultBroker.DefaultAccount.AccountName)
        Assert.Equal(100000.0, oEngine.DefaultBroker.DefaultAccount.CurrentEquity)
        ' And the default trade plan template, an entry at market, under [TradePlans] DefaultPlan.
        Assert.Equal("Default", oEngine.TradePlanManager.DefaultTemplate)
        Assert.Equal(IOrder.enuOrderType.enuMarket, oEngine.TradePlanManager.TradePlanTemplate("Default").LongPlan.Steps(0).Conditions(0).Orders(0).OrderType)
        ' The broker clients' threads hand their server messages to the engine's thread synch: its window is there.
        Assert.True(CType(GetType(CBrokerManager).GetField("moThreadSynch", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(oEngine), frmThreadSynch).IsHandleCreated)
        ' The database updates found it current.
        Dim oDB As DAO.Database = New DAO.DBEngine().OpenDatabase(CDBUtils.BrokerageDBPath)
        Assert.Equal("2016 PR3D", CStr(oDB.OpenRecordset("Select [Number] From [Version]").Fields("Number").Value))
        oDB.Close()
        Assert.Equal("", ErrorLog())
    End Sub

    ''' <summary>A listener's symbol that the signal watch has no data object for (no feed or file holds it) keeps none, and the symbols registered after it get theirs.</summary>
    <Fact>
    Public Sub ASymbolWithoutDataDoesNotStopTheSymbolsRegisteredAfterIt()
        Dim oData As IDataManager = StartedEngine(Function(a) If(CStr(a(0)) = "BOLT", MadeObject(Of IOTRTData).Make("Symbol", "BOLT"), Nothing)).DataManager
        Dim oListener As IOTDataNotify = MadeObject(Of IOTDataNotify).Make("Name", "Alerts")
        oData.AddNotify(oListener)

        oData.Notify("ACME", "US", "NYSE", enuSymbolType.enuSymbolTypeStock, oListener)
        oData.Notify("BOLT", "US", "NYSE", enuSymbolType.enuSymbolTypeStock, oListener)
        Assert.False(oData.ContainsDataObject("ACME", "US", "NYSE", enuSymbolType.enuSymbolTypeStock))
        Assert.True(oData.ContainsDataObject("BOLT", "US", "NYSE", enuSymbolType.enuSymbolTypeStock))
    End Sub

    ''' <summary>At the end, as at the start, the engine removes the trade plans' script folder (what compiling a block's rules left).</summary>
    <Fact>
    Public Sub TheEnginesEndClearsTheTradePlansScriptFolder()
        Dim oEngine As IBrokerManager = StartedEngine()
        Dim sFolder As String = IO.Path.Combine(msDir, "VBA", "TradePlans", "_Plans_1")
        IO.Directory.CreateDirectory(sFolder)
        IO.File.WriteAllText(IO.Path.Combine(sFolder, "_Plans_1_LongPlan_0_0.vb"), "Return Close > Open")

        CType(oEngine, IDisposable).Dispose()
        Assert.False(IO.Directory.Exists(IO.Path.Combine(msDir, "VBA", "TradePlans")))
        Assert.True(IO.Directory.Exists(IO.Path.Combine(msDir, "VBA")))
    End Sub

End Class
