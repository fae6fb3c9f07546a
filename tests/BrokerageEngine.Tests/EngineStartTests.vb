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

    ''' <summary>Runs one step of the brokerage database's updates (modDBUpdates' UpdateTo...) on oDB.</summary>
    Private Shared Sub RunUpdate(ByVal sStep As String, ByVal oDB As DAO.Database)
        GetType(CBrokerManager).Assembly.GetType("VTBrokerageEngine110.modDBUpdates").GetMethod(sStep, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, New Object() {oDB, ""})
    End Sub

    ''' <summary>The 2007 PR4H update keeps the newest active plan of each account: two accounts' plans on one symbol and setup both stay.</summary>
    <Fact>
    Public Sub TheUpdateTo2007PR4HKeepsTheActivePlansOfEachAccount()
        NewBrokerageDB().Close()
        Dim oDB As DAO.Database = New DAO.DBEngine().CreateDatabase(IO.Path.Combine(msDir, "Old.otd"), DAO.LanguageConstants.dbLangGeneral)
        oDB.Execute("CREATE TABLE [Version] ([Number] TEXT(50))")
        oDB.Execute("INSERT INTO [Version] ([Number]) VALUES ('2007 PR4F')")
        oDB.Execute("CREATE TABLE [TradePlans] ([Brokerage] TEXT(50), [Symbol] TEXT(50), [Country] TEXT(50), [Exchange] TEXT(50), [SymbolType] INT, " &
                    "[Periodicity] INT, [Compression] INT, [AccountName] TEXT(50), [StartDate] DATETIME, [Active] BIT)")
        oDB.Execute("INSERT INTO [TradePlans] VALUES ('Paper', 'AAPL', 'US', 'NYSE', 1, 2, 1, 'Main', #1/5/2007#, True)")
        oDB.Execute("INSERT INTO [TradePlans] VALUES ('Paper', 'AAPL', 'US', 'NYSE', 1, 2, 1, 'Second', #1/9/2007#, True)")

        RunUpdate("UpdateTo2007PR4H", oDB)
        Dim oRS As DAO.Recordset = oDB.OpenRecordset("Select [AccountName] From [TradePlans] Order By [AccountName]")
        Dim asAccounts As New List(Of String)
        Do Until oRS.EOF
            asAccounts.Add(CStr(oRS.Fields("AccountName").Value))
            oRS.MoveNext()
        Loop
        oRS.Close()
        oDB.Close()
        Assert.Equal({"Main", "Second"}, asAccounts.ToArray())
    End Sub

    ''' <summary>The 2010 PR3J update runs to its end over an open position row that holds no position data.</summary>
    <Fact>
    Public Sub TheUpdateTo2010PR3JCompletesOverAPositionWithoutData()
        NewBrokerageDB().Close()
        goProcess = MadeObject(Of IOTProcessStatus).Make()
        Dim oDB As DAO.Database = New DAO.DBEngine().CreateDatabase(IO.Path.Combine(msDir, "Old.otd"), DAO.LanguageConstants.dbLangGeneral)
        oDB.Execute("CREATE TABLE [Version] ([Number] TEXT(50))")
        oDB.Execute("INSERT INTO [Version] ([Number]) VALUES ('2010 PR3H')")
        Const sColumns As String = "[Brokerage] TEXT(50), [AccountName] TEXT(50), [Symbol] TEXT(50), [Country] TEXT(50), [Exchange] TEXT(50), [SymbolType] INT, [Periodicity] INT, [Compression] INT, "
        For Each sTable As String In {"OpenPositions", "HistoricalPositions"}
            oDB.Execute("CREATE TABLE [" & sTable & "] (" & sColumns & "[EntryDate] DATETIME, [PositionData] LONGBINARY)")
        Next
        For Each sTable As String In {"OpenOrders", "HistoricalOrders"}
            oDB.Execute("CREATE TABLE [" & sTable & "] (" & sColumns & "[OrderNumber] TEXT(50), [Date] DATETIME, [Event] INT, [OrderData] LONGBINARY)")
        Next
        For Each sTable As String In {"OpenConfirmations", "HistoricalConfirmations"}
            oDB.Execute("CREATE TABLE [" & sTable & "] ([OrderData] LONGBINARY)")
        Next
        oDB.Execute("INSERT INTO [OpenPositions] ([Brokerage], [AccountName], [Symbol]) VALUES ('Paper', 'Main', 'AAPL')")

        RunUpdate("UpdateTo2010PR3J", oDB)
        Assert.Equal("2010 PR3J", CStr(oDB.OpenRecordset("Select [Number] From [Version]").Fields("Number").Value))
        oDB.Close()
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
