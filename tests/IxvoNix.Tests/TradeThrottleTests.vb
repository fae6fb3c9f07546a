Imports System.Windows.Forms
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' View > Trade Throttle from a first start (the shipped brokerage database: the paper broker's
''' default account of 100,000; no trade plan template yet), on the focus list's long signal.
''' </summary>
Public Class TradeThrottleTests

    ''' <summary>
    ''' ENTER Trades, longs only, on ACME's long signal (the analysis' all-strategies table) shows
    ''' the trades' window: 5% of the default account's 100,000 over ACME's last close (29.75) is
    ''' 168 shares. Submit places that order in the default account; nothing is logged as an error.
    ''' </summary>
    <Fact>
    Public Sub EnterTradesShowsAndSubmitsTheSignalsQuantityInTheDefaultAccount()
        Program.Main()
        Converted().mnuFileOpenProfileClick("Default")
        Dim sErrors As String = LoggedErrors()
        ' The shipped default account (other tests may have made another the default since).
        Dim oBroker As IBrokerClient = goBrokerManager.DefaultBroker
        Dim sDefault As String = oBroker.DefaultAccount.AccountName
        oBroker.SetDefaultAccount("Paper Account")
        Assert.Equal(100000.0, oBroker.DefaultAccount.CurrentEquity)
        ' (Orders other tests placed in the account before are left out.)
        Dim asBefore() As String = oBroker.HistOrderCollection.Orders.Concat(oBroker.OpenOrderCollection.Orders).Select(Function(o) o.Token).ToArray()
        ' ACME's long signal in the analysis' all-strategies table (made when no analysis made it yet).
        Const TABLE As String = "[FocusList_All Strategies_2_1]"
        Dim bTable As Boolean = goGlobals.gdbProfile.TableDefs.Cast(Of DAO.TableDef)().Any(Function(o) String.Compare(o.Name, "FocusList_All Strategies_2_1", True) = 0)
        If Not bTable Then goGlobals.gdbProfile.Execute("CREATE TABLE " & TABLE & " ([Symbol] TEXT(50), [Sig] LONG)")
        goGlobals.gdbProfile.Execute("DELETE FROM " & TABLE & " WHERE [Symbol] = 'ACME'")
        goGlobals.gdbProfile.Execute("INSERT INTO " & TABLE & " ([Symbol], [Sig]) VALUES ('ACME', " & ID_LONG & ")")
        Dim oThrottle As frmThrottleBase = Nothing
        Try
            Converted().mnuViewTradeThrottleClick()
            Assert.True(WaitFor(Function()
                                    oThrottle = OpenForms(Of frmThrottleBase)().FirstOrDefault(Function(f) f.Visible AndAlso f.GetType().Name = "frmTradeThrottle")
                                    Return oThrottle IsNot Nothing
                                End Function), LoggedErrors())
            CType(Ctl(oThrottle, "trkLSRatio"), TrackBar).Value = 6
            Dim sShown As String = Nothing
            Dim oTimer As New Timer With {.Interval = 100}
            AddHandler oTimer.Tick, Sub()
                                        Dim oShown As Form = OpenForms(Of Form)().FirstOrDefault(Function(f) f.Visible AndAlso f.Modal)
                                        If oShown Is Nothing Then Exit Sub
                                        oTimer.Stop()
                                        ' (Another window, such as a message, is closed as it is.)
                                        sShown = oShown.Text
                                        If oShown.GetType().Name = "frmThrottleOrders" Then
                                            sShown &= ": " & Ctl(oShown, "lblAccountSource").Text
                                            CType(Ctl(oShown, "cmdSubmitOrders"), Button).PerformClick()
                                        End If
                                        oShown.Close()
                                    End Sub
            oTimer.Start()
            oThrottle.cmdTrade.PerformClick()
            oTimer.Dispose()
            Assert.Equal("Trade Throttle Trades: Paper Account", sShown)
            Dim colOrders As List(Of IOrder) = oBroker.HistOrderCollection.Orders.Concat(oBroker.OpenOrderCollection.Orders).Where(Function(o) o.AccountName = "Paper Account" AndAlso Not asBefore.Contains(o.Token)).ToList()
            Assert.Equal({"ACME 168"}, colOrders.Select(Function(o) o.Symbol & " " & o.Quantity).ToArray())
            Assert.Equal(sErrors, LoggedErrors())
        Finally
            If oThrottle IsNot Nothing Then CloseWindow(oThrottle)
            If bTable Then goGlobals.gdbProfile.Execute("DELETE FROM " & TABLE & " WHERE [Symbol] = 'ACME'") Else goGlobals.gdbProfile.Execute("DROP TABLE " & TABLE)
            oBroker.SetDefaultAccount(sDefault)
        End Try
    End Sub

    ''' <summary>
    ''' The analysis' masked codes in the strategy's table (103 modSignals' ID_ codes) are read as
    ''' their signals by the throttle's signal watch and by the group statistics: a short as a short,
    ''' an Enter Long as a Pending Long, Exit and No Signal on neither side.
    ''' </summary>
    <Fact>
    Public Sub TheAnalysisSignalCodesAreReadAsTheirSignals()
        Program.Main()
        Converted().mnuFileOpenProfileClick("Default")
        Const TABLE As String = "[FocusList_All Strategies_2_1]"
        Dim bTable As Boolean = goGlobals.gdbProfile.TableDefs.Cast(Of DAO.TableDef)().Any(Function(o) String.Compare(o.Name, "FocusList_All Strategies_2_1", True) = 0)
        If Not bTable Then goGlobals.gdbProfile.Execute("CREATE TABLE " & TABLE & " ([Symbol] TEXT(50), [Sig] LONG)")
        Dim fnSignals = Function(nAcme As Integer, nBolt As Integer) As String()
                            goGlobals.gdbProfile.Execute("DELETE FROM " & TABLE & " WHERE [Symbol] IN ('ACME', 'BOLT')")
                            goGlobals.gdbProfile.Execute("INSERT INTO " & TABLE & " ([Symbol], [Sig]) VALUES ('ACME', " & nAcme & ")")
                            goGlobals.gdbProfile.Execute("INSERT INTO " & TABLE & " ([Symbol], [Sig]) VALUES ('BOLT', " & nBolt & ")")
                            Dim atLong() As tSymbol = Nothing, atShort() As tSymbol = Nothing, anLong() As enuSignals = Nothing, anShort() As enuSignals = Nothing
                            goBrokerManager.OTUtility.GetCurrentSignalsAndPatterns(atLong, anLong, Nothing, Nothing, atShort, anShort, Nothing, Nothing, False)
                            Dim tStats As New TSTATS
                            goOTProcessCallback.CalculateGroupStatisticsPC("Made", "", "", enuSymbolType.enuSymbolTypeStock, enuSymbolClass.enuGroup, "", enuPeriodicity.enuPeriodDaily, 1, "All Strategies", False, Nothing, tStats)
                            Return atLong.Select(Function(t, n) "L " & t.sSymbol & " " & anLong(n).ToString()).Concat(atShort.Select(Function(t, n) "S " & t.sSymbol & " " & anShort(n).ToString())) _
                                .Where(Function(x) x.Contains(" ACME ") OrElse x.Contains(" BOLT ")).Concat({"Made " & tStats.sig}).ToArray()
                        End Function
        Try
            Assert.Equal({"L BOLT enuSignalsPendingLong", "S ACME enuSignalsShort", "Made 0"}, fnSignals(ID_SHORT, ID_ENTER_LONG))
            Assert.Equal({"L ACME enuSignalsTradingLong", "Made 1"}, fnSignals(ID_IN_LONG, ID_EXIT))
            Assert.Equal({"Made 0"}, fnSignals(ID_NOSIG, ID_DASH))
        Finally
            If bTable Then goGlobals.gdbProfile.Execute("DELETE FROM " & TABLE & " WHERE [Symbol] IN ('ACME', 'BOLT')") Else goGlobals.gdbProfile.Execute("DROP TABLE " & TABLE)
        End Try
    End Sub

End Class
