Imports System.IO
Imports System.Reflection
Imports Xunit
Imports ZenveLor
Imports VelnoMex
Imports VTBrokerageEngine110

''' <summary>The alert manager: a price line on a chart, and a trade through it.</summary>
Public Class AlertTests

    ''' <summary>
    ''' The profile database's alerts table, as the alert manager keeps its alerts in the open
    ''' profile (the profile's template is not part of the brokerage engine).
    ''' </summary>
    Private Shared Sub NewProfileDB()
        goGlobals.gdbProfile = New DAO.DBEngine().CreateDatabase(Path.Combine(msDir, "Stocks.vtp"), DAO.LanguageConstants.dbLangGeneral)
        goGlobals.gdbProfile.Execute("CREATE TABLE [Alerts] ([AlertID] LONG, [Symbol] TEXT(50), [Country] TEXT(50), [Exchange] TEXT(50), [Type] INT, " &
            "[Periodicity] INT, [Compression] INT, [CreationDate] DATETIME, [NumBands] INT, [Date1] DATETIME, [Price1] SINGLE, [Date2] DATETIME, " &
            "[Price2] SINGLE, [PriceAbove] BIT, [LastLimit] SINGLE, [Fired] BIT, [FiredAt] SINGLE, [DateFired] DATETIME, [Acknowledged] BIT, " &
            "[DateAcknowledged] DATETIME, [Mode] INT, [TrendLine] BIT, [WAVPath] TEXT(255), [RTField] INT, [GTC] BIT, [AlertType] INT, [Status] INT, " &
            "[AlwaysActive] BIT, [SigDirection] INT, [SigType] INT, [Patterns] MEMO, [Timeout] DOUBLE, [ShowChart] BIT, [LongIndicator] MEMO, " &
            "[ShortIndicator] MEMO, [PlayTimes] DOUBLE, [Strategy] TEXT(255))")
    End Sub

    <Fact>
    Public Sub APriceLineAlertFiresWhenATradeCrossesIt()
        NewBrokerageDB()
        NewProfileDB()
        ' A market open round the clock since midnight, and its daily periods loaded.
        Dim oMarket As New CMadeMarket(Date.Today, True)
        oMarket.AddStock("AAPL", 100, 102, 104)
        goIDataServer = MadeObject(Of IDataServer).Make("PCLoadedEx", True)
        Dim oAlerts As CVTAlertManager = CType(Activator.CreateInstance(GetType(CVTAlertManager), BindingFlags.Instance Or BindingFlags.NonPublic, Nothing,
            New Object() {oMarket.DataManager, MadeObject(Of IAnalyzeManager).Make(), oMarket.Utility(enuMode.REAL_MODE)}, Nothing), CVTAlertManager)

        ' A level line at 110 over the last two days, drawn now: above the last close of 104.
        Dim nBand As Short
        Dim bPriceAbove As Boolean
        Dim nAlertID As Integer = oAlerts.AddTrendlineAlert("AAPL", "US", "NYSE", enuSymbolType.enuSymbolTypeStock, enuPeriodicity.enuPeriodDaily, 1, Now,
                                                            Date.Today.AddDays(-2).AddHours(9.5), 110, Date.Today.AddDays(-1).AddHours(9.5), 110, 0, nBand, bPriceAbove)
        Dim oAlert As CVTAlert = oAlerts.GetAlert(nAlertID)
        Assert.True(oAlert.PriceAbove)
        Assert.False(oAlert.Fired)

        oMarket.DataManager.Tick("AAPL", 108, Now.AddSeconds(1))
        Assert.False(oAlert.Fired)

        oMarket.DataManager.Tick("AAPL", 111.5F, Now.AddSeconds(2))
        Assert.True(oAlert.Fired)
        Assert.Equal(111.5F, oAlert.FiredAt)
        ' The alert is kept as fired.
        Dim oRS As DAO.Recordset = goGlobals.gdbProfile.OpenRecordset("Select [Fired], [FiredAt] From [Alerts] Where [AlertID] = " & nAlertID)
        Assert.True(CBool(oRS.Fields("Fired").Value))
        Assert.Equal(111.5F, CSng(oRS.Fields("FiredAt").Value))
        oRS.Close()
        Assert.Equal("", ErrorLog())
    End Sub

    <Fact>
    Public Sub APriceAlertMadeInTheAlertWindowFiresWhenATradeReachesItsLimit()
        NewBrokerageDB()
        NewProfileDB()
        ' The profile's daily timeframe, which the alert window offers.
        Dim oIni As New CIni(CDBUtils.BrokerageDBPath, "INI")
        oIni.SaveData("Timeframes", "NumTimeframes", 1S)
        oIni.SaveData("Timeframes", "Periodicity_0", CInt(enuPeriodicity.enuPeriodDaily))
        oIni.SaveData("Timeframes", "BasePeriodicity_0", CInt(enuPeriodicity.enuPeriodDaily))
        goGlobals.Utility = New CUtility
        goGlobals.Utility.LoadAllTimeFrames(oIni)
        Dim oMarket As New CMadeMarket(Date.Today, True)
        oMarket.AddStock("AAPL", 100, 102, 104)
        goIDataServer = MadeObject(Of IDataServer).Make("PCLoadedEx", True, "Period", New CPeriod(enuPeriodicity.enuPeriodDaily, 1, enuPeriodicity.enuPeriodDaily, 1, ""))
        Dim oAlerts As IAlertManager = CType(Activator.CreateInstance(GetType(CVTAlertManager), BindingFlags.Instance Or BindingFlags.NonPublic, Nothing,
            New Object() {oMarket.DataManager, MadeObject(Of IAnalyzeManager).Make(), oMarket.Utility(enuMode.REAL_MODE)}, Nothing), CVTAlertManager)

        ' A price alert on the last trade, as the chart's popup asks for it: the window opens on the
        ' last price; the user sets 110, at or above, and OK.
        Dim oTimer As New Windows.Forms.Timer With {.Interval = 50}
        AddHandler oTimer.Tick, Sub()
                                    Dim oForm As Windows.Forms.Form = Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form)().FirstOrDefault(Function(f) f.Visible AndAlso f.GetType().Name = "frmEditAlert")
                                    If oForm Is Nothing Then Exit Sub
                                    oTimer.Dispose()
                                    Dim fnField = Function(sName As String) CType(oForm.GetType().GetField(sName, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).GetValue(oForm), Windows.Forms.Control)
                                    fnField("txtLimit").Text = "110"
                                    CType(oForm.AcceptButton, Windows.Forms.Button).PerformClick()
                                End Sub
        oTimer.Start()
        Dim nAlertID As Integer
        Assert.True(oAlerts.AddRegularAlert(oMarket.SymbolInfo("AAPL"), 104, True, nAlertID))
        Dim oAlert As CVTAlert = CType(oAlerts, CVTAlertManager).GetAlert(1)
        Assert.Equal(IAlertManager.enuAlertType.ALERT_rtLast, oAlert.RTField)

        oMarket.DataManager.Tick("AAPL", 108, Now.AddSeconds(1))
        Assert.False(oAlert.Fired)
        oMarket.DataManager.Tick("AAPL", 110.25F, Now.AddSeconds(2))
        Assert.True(oAlert.Fired)
        Assert.Equal(110.25F, oAlert.FiredAt)
        Assert.Equal("", ErrorLog())
    End Sub

    ''' <summary>A pattern alert on a group fires for a pattern found on a symbol of that group.</summary>
    <Fact>
    Public Sub AGroupPatternAlertFiresForAPatternOfASymbolInTheGroup()
        NewBrokerageDB()
        modUtilityMain.goOTProcessCallback = MadeObject(Of IOTProcessCallback).Make("GetPatternPower", enuPatternPower.enuPatternPower1)
        Dim oRTData As IOTRTData = MadeObject(Of IOTRTData).Make("Symbol", "AAPL", "Country", "US", "Exchange", "NYSE", "SymbolType", enuSymbolType.enuSymbolTypeStock, "Group", "Tech")
        Dim oAlerts As CVTAlertManager = CType(Activator.CreateInstance(GetType(CVTAlertManager), BindingFlags.Instance Or BindingFlags.NonPublic, Nothing,
            New Object() {MadeObject(Of IDataManager).Make("ContainsDataObject", True, "GetDataObject", oRTData), MadeObject(Of IAnalyzeManager).Make(),
                          New CMadeMarket().Utility(enuMode.REAL_MODE)}, Nothing), CVTAlertManager)
        oAlerts.UserInterface = MadeObject(Of IVTUserInterface).Make("PatternPower", enuPatternPower.enuPatternPower1)
        ' A daily alert on the group Tech for the pattern HM.
        Dim oAlert As New CVTAlert(oAlerts) With {.AlertID = 1, .Symbol = "Tech", .RTField = IAlertManager.enuAlertType.ALERT_NewPatternByGroup, .GTC = True,
                                                  .Periodicity = enuPeriodicity.enuPeriodDaily, .Compression = 1, .AlertPatterns = {"HM"}}
        ' Kept as the manager keeps a loaded alert (its list and the last ID given).
        CType(GetType(CVTAlertManager).GetField("mcolAlerts", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(oAlerts), CNSCollection).Add(1, oAlert)
        GetType(CVTAlertManager).GetField("mnAlertID", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(oAlerts, 1)

        ' HM found today on AAPL, of the group Tech.
        Dim atPatterns(5) As TypePatternInfo
        atPatterns(1).sShortName = "HM" : atPatterns(1).nDirection = enuPatternDirection.enuLongCurrent
        atPatterns(1).nStrength = enuPatternPower.enuPatternPower3 : atPatterns(1).dDate = Date.Today
        CType(oAlerts, INSAnalyzeNotify).NotifyPattern("AAPL", "US", "NYSE", enuSymbolType.enuSymbolTypeStock, enuPeriodicity.enuPeriodDaily, 1, "", atPatterns)
        ' The group alert stays active and the hit is kept as a fired alert of AAPL.
        Assert.Equal(IAlertManager.enuAlertStatus.Alert_Active, oAlert.Status)
        Dim oHit As CVTAlert = oAlerts.GetAlert(2)
        Assert.NotNull(oHit)
        Assert.True(oHit.Fired)
        Assert.Equal("AAPL", oHit.Symbol)
    End Sub

End Class
