Imports System.IO
Imports System.Windows.Forms
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' View > Trade Throttle from a first start (the shipped brokerage database: the paper broker's
''' default account of 100,000; no trade plan template yet), on the focus list's long signal.
''' </summary>
Public Class TradeThrottleTests

    ''' <summary>View > Trade Throttle: its window, once shown.</summary>
    Private Shared Function OpenThrottle() As frmThrottleBase
        Dim oThrottle As frmThrottleBase = Nothing
        Converted().mnuViewTradeThrottleClick()
        Assert.True(WaitFor(Function()
                                oThrottle = OpenForms(Of frmThrottleBase)().FirstOrDefault(Function(f) f.Visible AndAlso f.GetType().Name = "frmTradeThrottle")
                                Return oThrottle IsNot Nothing
                            End Function), LoggedErrors())
        Return oThrottle
    End Function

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
            oThrottle = OpenThrottle()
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
    ''' an Enter Long as a Pending Long, Exit and No Signal on neither side; none with a chart pattern.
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
                            Dim anPatternsLong() As enuPatternDirection = Nothing, anPatternsShort() As enuPatternDirection = Nothing
                            goBrokerManager.OTUtility.GetCurrentSignalsAndPatterns(atLong, anLong, anPatternsLong, Nothing, atShort, anShort, anPatternsShort, Nothing, False)
                            ' No symbol has a chart pattern (the throttle counts any other value as one).
                            Assert.All(anPatternsLong.Concat(anPatternsShort), Sub(n) Assert.Equal(enuPatternDirection.enuNone, n))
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

    ''' <summary>
    ''' The analysis of a symbol the open profile doesn't hold (ACME on NYSE; the profile's is on
    ''' NASDAQ) fails and keeps no reference: no analysis is left pending, which the throttle's
    ''' AutoTrade would wait for.
    ''' </summary>
    <Fact>
    Public Sub AFailedAnalysisKeepsNoReference()
        Program.Main()
        Converted().mnuFileOpenProfileClick("Default")
        Dim sErrors As String = LoggedErrors()
        Dim colAnalysis As SortedList(Of String, VTProcess110.CAnalyze) = CType(ChartMouseTests.Member(VTProcess110.modMain.goAnalyzeServer, "mcolAnalysis"), SortedList(Of String, VTProcess110.CAnalyze))
        Dim fnReferences As Func(Of Integer) = Function() If(colAnalysis.ContainsKey("ACME;US;NYSE;Stock"), colAnalysis("ACME;US;NYSE;Stock").ReferenceCount, 0)
        Dim nBefore As Integer = fnReferences()
        goOTProcessCallback.CmdRequestAddSymbolToAnalyze("", "", "ACME", "US", "NYSE", enuSymbolType.enuSymbolTypeStock, enuSymbolCommand.enuSymbolAnalyze,
                                                         enuSymbolTestPriority.enuPriorityBulk, enuProcessRequire.None, enuNeuralNetworkPass.enuAnalyze)
        goOTProcessCallback.ProcessCommands(False, True)
        Assert.Contains("Field Strategies not found", LoggedErrors().Substring(sErrors.Length))
        Assert.Equal(nBefore, fnReferences())
    End Sub

    ''' <summary>
    ''' Enable AutoTrade on a profile on the feed with Minutes 1 analysed, IBM's long and MSFT's short
    ''' signal, a trading window of a few seconds with Close Trades at End Time: the throttle's timer
    ''' places both trades at the window's start (the world's last 1-minute bar and its finished
    ''' analysis let it) and closes them at its end (in the session the positions are sold, outside it
    ''' the orders waiting for the open are cancelled).
    ''' </summary>
    <Fact>
    Public Sub AutoTradeEntersTheSignalsAtTheWindowsStartAndClosesThemAtItsEnd()
        Program.Main()
        Dim sErrors As String = LoggedErrors()
        Converted().mnuFileNewClick(Path.Combine(msDir, "PROFILES", "AutoTrade.vtp"))
        goGlobals.goIni.SaveData("Data Settings", "RTService", "omniData")
        Dim oBroker As IBrokerClient = goBrokerManager.DefaultBroker
        Dim sDefault As String = oBroker.DefaultAccount.AccountName
        oBroker.SetDefaultAccount("Paper Account")
        Dim asBefore() As String = oBroker.HistOrderCollection.Orders.Concat(oBroker.OpenOrderCollection.Orders).Select(Function(o) o.Token).ToArray()
        Dim oThrottle As frmThrottleBase = Nothing, bSecondList As Boolean
        Try
            For Each sSymbol As String In {"IBM", "MSFT"}
                WhenShown(Function(f) f.Text = "Add Symbol", Sub(f)
                                                                 Controls(f).OfType(Of TextBox)().Single().Text = sSymbol
                                                                 Controls(f).OfType(Of Button)().First(Function(b) b.Text.Replace("&", "") = "OK").PerformClick()
                                                             End Sub)
                Converted().mnuPopupAddSymbolClick()
            Next
            ' Edit > Timeframes: Minutes 1 analysed; the feed initialized (the world's last 1-minute bar comes); the analysis forced for all.
            StrategiesToDoListTests.WithWindows(New Dictionary(Of String, Action(Of Form)) From {
                {"frmTimeframes", Sub(oForm)
                                      oForm.Controls.OfType(Of DataGridView)().Single().Rows.Cast(Of DataGridViewRow)().First(Function(r) CStr(r.Cells(0).Value) = "Minutes" AndAlso CStr(r.Cells(1).Value) = "1").Cells(2).Value = True
                                      oForm.AcceptButton.PerformClick()
                                  End Sub}}, Sub() Item("mnuEditVotePCs").PerformClick())
            Item("mnuToolsInitializeDatafeed").PerformClick()
            Assert.True(WaitFor(Function() goWorld.DataLastBar(enuPeriodicity.enuPeriodMinutes, 1) > #1/1/1970# AndAlso goWorld.DataLastBar(enuPeriodicity.enuPeriodDaily, 1) > #1/1/1970#, 60), "no 1-minute bar")
            StrategiesToDoListTests.WithWindows(New Dictionary(Of String, Action(Of Form)) From {
                {"frmToDoList", Sub(oForm)
                                    CType(Ctl(oForm, "optForceForAll"), RadioButton).Checked = True
                                    CType(Ctl(oForm, "cmdAnalyze"), Button).PerformClick()
                                    oForm.Close()
                                End Sub}}, Sub() Item("mnuEditToDoList").PerformClick())
            goOTProcessCallback.ProcessCommands(False, True)
            Const TABLE As String = "[FocusList_All Strategies_2_1]"
            goGlobals.gdbProfile.Execute("DELETE FROM " & TABLE & " WHERE [Symbol] IN ('IBM', 'MSFT')")
            goGlobals.gdbProfile.Execute("INSERT INTO " & TABLE & " ([Symbol], [Sig]) VALUES ('IBM', " & ID_LONG & ")")
            goGlobals.gdbProfile.Execute("INSERT INTO " & TABLE & " ([Symbol], [Sig]) VALUES ('MSFT', " & ID_SHORT & ")")

            oThrottle = OpenThrottle()
            ' Longs and shorts at 1:1 (shorts need View > Second List, shown unless another test left it shown).
            bSecondList = Not VTProcess110.modMain.goUserInterface.FocusList2Visible
            If bSecondList Then Item("mnuViewList2").PerformClick()
            CType(Ctl(oThrottle, "trkLSRatio"), TrackBar).Value = 3
            ' "...": the window from 5 s ahead to 25 s ahead, its trades closed at its end.
            WhenShown(Function(f) f.GetType().Name = "frmThrottleAutoTradeSettings", Sub(f)
                                                                                          CType(Ctl(f, "dtStartTime"), DateTimePicker).Value = Now.AddSeconds(5)
                                                                                          CType(Ctl(f, "dtEndTime"), DateTimePicker).Value = Now.AddSeconds(25)
                                                                                          CType(Ctl(f, "chkCloseRTTrades"), CheckBox).Checked = True
                                                                                          CType(Ctl(f, "cmdOK"), Button).PerformClick()
                                                                                      End Sub)
            CType(Ctl(oThrottle, "cmdAutoTradeSettings"), Button).PerformClick()
            oThrottle.chkEnableAutoTrade.Checked = True
            Dim fnOrders = Function() oBroker.HistOrderCollection.Orders.Concat(oBroker.OpenOrderCollection.Orders).Where(Function(o) o.AccountName = "Paper Account" AndAlso Not asBefore.Contains(o.Token)).ToList()
            Assert.True(WaitFor(Function() fnOrders().Count >= 2, 20), LoggedErrors())
            Assert.Equal({"IBM enuBuy", "MSFT enuSellShort"}, fnOrders().Take(2).Select(Function(o) o.Symbol & " " & o.OrderAction.ToString()).OrderBy(Function(s) s).ToArray())
            Dim fnHeld = Function(s As String) oBroker.OpenOrderCollection.Orders.Any(Function(o) o.Symbol = s) OrElse
                             oBroker.OpenPositionCollection.SubPositionsByAccount("Paper Account").Any(Function(p) p.Symbol = s AndAlso p.AggregateQuantity <> 0)
            Assert.True(WaitFor(Function() goBrokerManager.TradePlanManager.ThrottleTrades.Count = 0 AndAlso Not fnHeld("IBM") AndAlso Not fnHeld("MSFT"), 40), LoggedErrors())
            Assert.Equal(sErrors, LoggedErrors())
        Finally
            If oThrottle IsNot Nothing Then CloseWindow(oThrottle)
            If bSecondList Then Item("mnuViewList2").PerformClick()
            oBroker.SetDefaultAccount(sDefault)
            Item("mnuToolsDisconnect").PerformClick()
            goGlobals.goIni.SaveData("Data Settings", "RTService", "None")
            Converted().mnuFileOpenProfileClick("Default")
        End Try
    End Sub

End Class
