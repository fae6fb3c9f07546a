Imports System.IO
Imports System.Windows.Forms
Imports ZenveLor
Imports VelnoMex

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A program folder of its own with the brokerage database and the vendors database the build
''' ships, the program's globals, and what the brokerage engine hands a broker client: the
''' utility that knows the symbols of a made market, a notification manager and the window whose
''' thread the clients' events are posted to.
''' </summary>
Friend Module BrokerFolder
    Friend msDir As String

    Private Function OutPath(ByVal ParamArray asParts() As String) As String
        Return Path.GetFullPath(Path.Combine({AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "out"}.Concat(asParts).ToArray()))
    End Function

    Friend Function NewBrokerageDB() As DAO.Database
        msDir = Path.Combine(Path.GetTempPath(), "broker-clients-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(msDir, "Brokerage"))
        Directory.CreateDirectory(Path.Combine(msDir, "Dlls"))
        File.Copy(OutPath("Brokerage", "Brokerage.otd"), Path.Combine(msDir, "Brokerage", "Brokerage.otd"))
        File.Copy(OutPath("Dlls", "Vendors.otd"), Path.Combine(msDir, "Dlls", "Vendors.otd"))
        VelnoMex.modAppUtils.AppPath = msDir
        goGlobals = New CGlobals
        goGlobals.Mode = enuMode.REAL_MODE
        Dim oBusy As New CBusy
        Call New CBaseLib().InitError(msDir, "Brokerage.log", oBusy, oBusy)
        ' The clients wait for their servers' answers while the program's process pumps messages.
        goProcess = MadeObject(Of IOTProcessStatus).Make("DoEvents", New Func(Of Object(), Object)(Function(a)
                                                                                                       Application.DoEvents()
                                                                                                       Return Nothing
                                                                                                   End Function))
        ' The data server, which has no broker mappings of its own symbols here.
        goIDataServer = MadeObject(Of IDataServer).Make()
        Return New DAO.DBEngine().OpenDatabase(CDBUtils.BrokerageDBPath)
    End Function

    ''' <summary>The errors logged (modOTError.LogError's "Error n: ..." lines).</summary>
    Friend Function ErrorLog() As String
        Dim sLog As String = Path.Combine(msDir, "Brokerage.log")
        If Not File.Exists(sLog) Then Return ""
        Return String.Join(vbCrLf, Text.RegularExpressions.Regex.Matches(File.ReadAllText(sLog), " Error -?\d+: [^\r\n]*\r?\n[^\r\n]*").Cast(Of Text.RegularExpressions.Match).Select(Function(m) m.Value))
    End Function

    ''' <summary>The engine's synchronizing window, its handle made as when the program shows it.</summary>
    Friend Function ThreadSynch() As frmThreadSynch
        Dim oSynch As New frmThreadSynch
        Dim hHandle As IntPtr = oSynch.ctlThreadSynchronization.Handle
        Return oSynch
    End Function

    ''' <summary>The program's utility as far as a broker client asks it: the stocks named, on NYSE, and the main window.</summary>
    Friend Function Utility(ByVal ParamArray asStocks() As String) As IOTUtility
        Return MadeObject(Of IOTUtility).Make(
            "Mode", enuMode.REAL_MODE,
            "MainWindowDetails", New Func(Of Object(), Object)(Function(a)
                                                                   a(0) = MadeObject(Of IWindowInfo).Make("Handle", 0)
                                                                   Return Nothing
                                                               End Function),
            "GetSymbolInfo", New Func(Of Object(), Object)(Function(a)
                                                               If Not asStocks.Contains(CStr(a(0))) Then Return False
                                                               a(2) = MadeObject(Of INSSymbol).Make("Symbol", CStr(a(0)), "Country", "US", "Exchange", "NYSE",
                                                                   "SymbolType", enuSymbolType.enuSymbolTypeStock, "Margin", 1.0, "PriceFactor", 1.0)
                                                               Return True
                                                           End Function))
    End Function

    ''' <summary>Lets the posted events run until bDone holds (or 20 seconds pass).</summary>
    Friend Function PumpUntil(ByVal bDone As Func(Of Boolean)) As Boolean
        Dim dEnd As Date = Now.AddSeconds(20)
        Do Until bDone()
            If Now > dEnd Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
        Return True
    End Function

    ''' <summary>An order listener that records the orders it is told of, by event.</summary>
    Friend Function OrderListener(ByVal colEvents As List(Of String)) As IOrderEventsNotify
        Dim fnNote = Function(sEvent As String) New Func(Of Object(), Object)(Function(a)
                                                                                   SyncLock colEvents
                                                                                       colEvents.Add(sEvent & " " & CType(a(0), IOrder).OrderNumber)
                                                                                   End SyncLock
                                                                                   Return Nothing
                                                                               End Function)
        Return MadeObject(Of IOrderEventsNotify).Make("OrderSubmitted", fnNote("Submitted"), "OrderAcknowledged", fnNote("Acknowledged"),
                                                      "OrderRemoved", fnNote("Removed"), "OrderExecuted", fnNote("Executed"))
    End Function

    ''' <summary>A stock order as the order window makes it.</summary>
    Friend Function StockOrder(ByVal sSymbol As String, ByVal sAccount As String, ByVal nType As IOrder.enuOrderType, ByVal dLimit As Double) As CTypePlaceOrderDetails
        Return New CTypePlaceOrderDetails With {.sSymbol = sSymbol, .nSymbolType = enuSymbolType.enuSymbolTypeStock, .nPeriodicity = enuPeriodicity.enuPeriodDaily,
            .nCompression = 1, .nOrderAction = IOrder.enuOrderAction.enuBuy, .nOrderType = nType, .nOrderTIF = IOrder.enuTimeInForce.enuDay,
            .sOrderRoute = COrderUtils.DefaultRoute, .fQuantity = 100, .dLimitPrice = dLimit, .dLastPrice = 102, .sAccountName = sAccount}
    End Function
End Module
