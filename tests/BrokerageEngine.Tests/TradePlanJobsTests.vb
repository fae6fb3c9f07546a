Imports System.IO
Imports System.Windows.Forms
Imports Xunit
Imports ZenveLor
Imports VelnoMex
Imports VTTradePlanEngine110

''' <summary>
''' The trade plan engine's jobs on the paper broker, through its windows as a user fills them: a
''' template of two steps made in the editor, reopened and traded; a strategy block's template; a
''' Fulcrum block's settings and signals; a group's basket traded and closed; an option chain.
''' </summary>
Public Class TradePlanJobsTests

    Private Shared Function Ctl(ByVal oForm As Form, ByVal sName As String) As Control
        Return TradePlanWindowsTests.Ctl(oForm, sName)
    End Function

    Private Shared Sub Click(ByVal oForm As Form, ByVal sName As String)
        CType(Ctl(oForm, sName), Button).PerformClick()
    End Sub

    Private Shared Sub Choose(ByVal oForm As Form, ByVal sName As String, ByVal nIndex As Integer)
        CType(Ctl(oForm, sName), ComboBox).SelectedIndex = nIndex
    End Sub

    Private Shared Function Items(ByVal oForm As Form, ByVal sName As String) As String()
        Return CType(Ctl(oForm, sName), ListBox).Items.Cast(Of String).ToArray
    End Function

    ''' <summary>
    ''' aoSteps are pairs of a window's name and what to do in it: each is done once that window is
    ''' the last one shown; its own timer ticks in the loops of the modal windows before it.
    ''' </summary>
    Private Shared Sub Drive(ByVal ParamArray aoSteps() As Object)
        If aoSteps.Length = 0 Then Exit Sub
        Dim oTimer As New Timer With {.Interval = 50}
        AddHandler oTimer.Tick, Sub()
                                    Dim oForm As Form = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Visible)
                                    If oForm Is Nothing OrElse oForm.Name <> CStr(aoSteps(0)) Then Exit Sub
                                    oTimer.Dispose()
                                    Drive(aoSteps.Skip(2).ToArray)
                                    CType(aoSteps(1), [Delegate]).DynamicInvoke(oForm)
                                End Sub
        oTimer.Start()
    End Sub

    ''' <summary>The paper broker on a made market with an account "Practice", the program's default broker.</summary>
    Friend Shared Function PaperBroker(ByVal oMarket As CMadeMarket) As IBrokerClient
        Dim oClient As IBrokerClient = PaperTradingTests.ConnectedPaperBroker(NewBrokerageDB(), oMarket)
        PaperTradingTests.OpenAccount(oClient, "Practice")
        goBrokerManager = MadeObject(Of IBrokerManager).Make("DefaultBroker", oClient)
        Return oClient
    End Function

    <Fact>
    Public Sub ATemplateOfTwoStepsMadeInTheEditorIsReopenedAndTradedOnThePaperAccount()
        Dim oMarket As New CMadeMarket
        Dim oChart As CMadeDP = oMarket.AddStock("ACME", 20, 21, 22)
        Dim oClient As IBrokerClient = PaperBroker(oMarket)
        Dim oPlans As ITradePlanManager = oClient.TradePlanManager
        Dim asSteps(), asListed() As String
        ' Edit > Trade Plans: a new template, edited: a second step of two conditions, a stop 5 %
        ' below and a limit 10 % above the price, each selling the whole position.
        Drive("frmTradePlanTemplates", Sub(f)
                                           Ctl(f, "txtName").Text = "Swing"
                                           Click(f, "cmdNew")
                                           CType(Ctl(f, "lvwTemplates"), ListView).FindItemWithText("Swing").Selected = True
                                           Click(f, "cmdEdit")
                                       End Sub,
              "frmTradePlanEditor", Sub(f)
                                        Click(f, "cmdAddStep")
                                        Choose(f, "cboOrderType", 2)
                                        Ctl(f, "txtStopOffset").Text = "5"
                                        Choose(f, "cboOffsetUnit", 1)
                                        Click(f, "cmdAddCondition")
                                        Choose(f, "cboOrderType", 1)
                                        Ctl(f, "txtLimitOffset").Text = "10"
                                        Choose(f, "cboOffsetUnit", 1)
                                        asSteps = Items(f, "lstSteps")
                                        Click(f, "cmdOK")
                                    End Sub,
              "frmTradePlanTemplates", Sub(f)
                                           asListed = TradePlanWindowsTests.Rows(Ctl(f, "lvwTemplates"))
                                           Click(f, "cmdClose")
                                       End Sub)
        Dim sError As String = ""
        Assert.True(oPlans.ManageTemplates(True, sError), sError)
        Assert.Equal({"Step 1: Orders", "Step 2: Orders, Orders"}, asSteps)
        Assert.Equal({"Default|Stocks/Futures|1|Yes", "Swing|Stocks/Futures|2|"}, asListed)

        ' Reopened from its file: the entry goes on to step 2, whose conditions end the plan.
        oPlans.CacheTemplates()
        Dim oPlan As ITradePlan = oPlans.TradePlanTemplate("Swing").LongPlan
        Assert.Equal(1, oPlan.Steps(0).Conditions(0).NextStep)
        Dim oStop As ITradePlanOrder = oPlan.Steps(1).Conditions(0).Orders(0), oLimit As ITradePlanOrder = oPlan.Steps(1).Conditions(1).Orders(0)
        Assert.Equal({IOrder.enuOrderType.enuStopMarket, IOrder.enuOrderType.enuLimit}, {oStop.OrderType, oLimit.OrderType})
        Assert.Equal({IOrder.enuOrderAction.enuSell, IOrder.enuOrderAction.enuSell}, {oStop.OrderAction, oLimit.OrderAction})
        Assert.Equal({5.0, 10.0}, {oStop.StopOffset, oLimit.LimitOffset})
        Assert.Equal({0, 0}, {oPlan.Steps(1).Conditions(0).NextStep, oPlan.Steps(1).Conditions(1).NextStep})

        ' View > Quick Trade with the template chosen buys 100: the plan's entry.
        oPlans.ShowQuickTrade(oChart)
        Dim oWindow As Form = TradePlanWindowsTests.OpenWindow("frmQuickTrade")
        Assert.Equal({"(none)", "Default", "Swing"}, CType(Ctl(oWindow, "cboTemplate"), ComboBox).Items.Cast(Of String).ToArray)
        CType(Ctl(oWindow, "cboTemplate"), ComboBox).SelectedItem = "Swing"
        Ctl(oWindow, "txtQuantity").Text = "100"
        Click(oWindow, "cmdBuy")
        Assert.Equal("Trade plan 'Swing' started: buy 100 ACME in Practice.", Ctl(oWindow, "lblStatus").Text)
        oWindow.Close()
        Assert.Equal(IOrder.enuOrderAction.enuBuy, oClient.OpenOrderCollection.Orders.Single().OrderAction)

        ' Filled at the opening at 23: the second step sends the stop at 21.85 and the limit at 25.30.
        oMarket.DataManager.Tick("ACME", 23, oMarket.Opening.AddMinutes(1))
        Dim aoOrders() As IOrder = oClient.OpenOrderCollection.Orders.OrderBy(Function(o) o.OrderType).ToArray
        Assert.Equal({IOrder.enuOrderType.enuLimit, IOrder.enuOrderType.enuStopMarket}, aoOrders.Select(Function(o) o.OrderType).ToArray)
        Assert.Equal(25.3, aoOrders(0).LimitPrice, 6)
        Assert.Equal(21.85, aoOrders(1).StopPrice, 6)
        Assert.All(aoOrders, Sub(o) Assert.Equal(100.0F, o.Quantity))
        Assert.Equal(1, oClient.TradePlanManager.ActiveTradePlan("Practice", "ACME", "US", "NYSE", enuSymbolType.enuSymbolTypeStock).CurrentStep)
        Assert.Equal("", ErrorLog())
    End Sub

    ''' <summary>
    ''' Edit > Trade Plans > Default > Edit: the condition waits for a stop, whose parameters
    ''' fnType types in its grid (no new-row line) before OK; the parameters shown when the
    ''' template is edited again.
    ''' </summary>
    Private Shared Function StopParametersTypedAndReopened(ByVal oPlans As ITradePlanManager, ByVal fnType As Action(Of DataGridView)) As String()
        Dim asShown() As String = Nothing
        Dim fnEdit As Action(Of Form) = Sub(f)
                                            CType(Ctl(f, "lvwTemplates"), ListView).FindItemWithText("Default").Selected = True
                                            Click(f, "cmdEdit")
                                        End Sub
        Drive("frmTradePlanTemplates", fnEdit,
              "frmTradePlanEditor", Sub(f)
                                        Choose(f, "cboConditionType", 2)
                                        fnType(CType(Ctl(f, "grdStopParams"), DataGridView))
                                        Click(f, "cmdOK")
                                    End Sub,
              "frmTradePlanTemplates", fnEdit,
              "frmTradePlanEditor", Sub(f)
                                        asShown = CType(Ctl(f, "grdStopParams"), DataGridView).Rows.Cast(Of DataGridViewRow).Select(Function(r) r.Cells(0).Value.ToString & " " & r.Cells(1).Value.ToString).ToArray
                                        Click(f, "cmdCancel")
                                    End Sub,
              "frmTradePlanTemplates", Sub(f) Click(f, "cmdClose"))
        Dim sError As String = ""
        Assert.True(oPlans.ManageTemplates(True, sError), sError)
        Return asShown
    End Function

    ''' <summary>The current cell's value typed and entered with Enter.</summary>
    Private Shared Sub TypeAndEnter(ByVal oGrid As DataGridView, ByVal sValue As String)
        oGrid.BeginEdit(True)
        oGrid.EditingControl.Text = sValue
        oGrid.EditingControl.PreProcessMessage(Message.Create(oGrid.EditingControl.Handle, &H100, New IntPtr(Keys.Enter), IntPtr.Zero))
    End Sub

    <Fact>
    Public Sub StopParametersReachedWithTheArrowAndEnteredAreKeptAfterOKAndReopening()
        Dim oPlans As ITradePlanManager = PaperBroker(New CMadeMarket).TradePlanManager
        ' Each parameter in turn: the Down arrow (the grid's key handling, as its key message
        ' reaches it) from the one before, its value typed and entered with Enter.
        Dim asShown() As String = StopParametersTypedAndReopened(oPlans, Sub(oGrid)
                                                                             oGrid.CurrentCell = oGrid.Rows(0).Cells(1)
                                                                             For nRow As Integer = 0 To oGrid.RowCount - 1
                                                                                 If nRow > 0 Then GetType(Control).GetMethod("OnKeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(oGrid, {New KeyEventArgs(Keys.Down)})
                                                                                 TypeAndEnter(oGrid, CStr(nRow + 3))
                                                                             Next
                                                                         End Sub)
        Assert.Equal({"Threshold 3", "Stop 4", "ATR Period 5", "Maximum Bars 6"}, asShown)
        ' Read again from its file.
        oPlans.CacheTemplates()
        Assert.Equal({3.0F, 4.0F, 5.0F, 6.0F}, oPlans.TradePlanTemplate("Default").LongPlan.Steps(0).Conditions(0).StopInfo.afParamValues.Take(4).ToArray)
        Assert.Equal("", ErrorLog())
    End Sub

    <Fact>
    Public Sub AStopParameterTypedAfterSortingIsSavedToItsParameter()
        Dim oPlans As ITradePlanManager = PaperBroker(New CMadeMarket).TradePlanManager
        ' A click on the Value header sorts the rows (ATR Period's 14 last); 7 typed beside ATR Period.
        Dim asShown() As String = StopParametersTypedAndReopened(oPlans, Sub(oGrid)
                                                                             oGrid.Sort(oGrid.Columns(1), System.ComponentModel.ListSortDirection.Ascending)
                                                                             oGrid.CurrentCell = oGrid.Rows.Cast(Of DataGridViewRow).First(Function(r) CStr(r.Cells(0).Value) = "ATR Period").Cells(1)
                                                                             TypeAndEnter(oGrid, "7")
                                                                         End Sub)
        Assert.Equal({"Threshold 2", "Stop 0", "ATR Period 7", "Maximum Bars 0"}, asShown)
        Assert.Equal("", ErrorLog())
    End Sub

    <Fact>
    Public Sub AStrategysTradePlansBlockEditsItsTemplateInTheEditor()
        Dim oClient As IBrokerClient = PaperBroker(New CMadeMarket)
        Call New VTVotingEngine110.CVotingEngineLib().SetTradePlanManager(oClient.TradePlanManager)
        Dim oBlock As New VTVotingEngine110.CBlockTradePlans
        Dim sCaption As String = "", asSteps() As String = Nothing, sEntry As String = ""
        ' Longs only, and a second step that sells at market.
        Drive("frmTradePlanEditor", Sub(f)
                                        sCaption = f.Text
                                        Choose(f, "cboEntry", 0)
                                        Click(f, "cmdAddStep")
                                        Click(f, "cmdOK")
                                    End Sub,
              "frmTradePlanEditor", Sub(f)
                                        asSteps = Items(f, "lstSteps")
                                        sEntry = Ctl(f, "cboEntry").Text
                                        Click(f, "cmdCancel")
                                    End Sub)
        oBlock.EditSettingsEx("Made", Path.Combine(msDir, "Made.ots"), Nothing, Nothing)
        Assert.Equal("Trade Plan", sCaption)
        Assert.True(oBlock.Dirty)
        ' Opened again, the block's template is the edited one.
        oBlock.EditSettingsEx("Made", Path.Combine(msDir, "Made.ots"), Nothing, Nothing)
        Assert.Equal({"Step 1: Orders", "Step 2: Orders"}, asSteps)
        Assert.Equal("Longs", sEntry)
    End Sub

    ''' <summary>ACME's daily bars of the example profile (out/Data/ACME.csv).</summary>
    Private Shared Function ExampleACME(ByVal oMarket As CMadeMarket) As CMadeDP
        Dim oDP As New CMadeDP("ACME", "US", "NASDAQ", oMarket.TradePeriod)
        Dim asLines() As String = File.ReadAllLines(Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "out", "Data", "ACME.csv")))
        For nLine As Integer = 1 To asLines.Length - 1
            Dim af() As Single = asLines(nLine).Split(","c).Skip(2).Select(Function(s) Single.Parse(s, Globalization.CultureInfo.InvariantCulture)).ToArray
            oDP.AddBar(Date.ParseExact(asLines(nLine).Substring(0, 8), "yyyyMMdd", Nothing), nLine - 1, af(0), af(1), af(2), af(3), af(4), 0, True)
        Next
        Return oDP
    End Function

    <Fact>
    Public Sub AFulcrumBlocksSettingsAndSignalsOnACME()
        ' Behind the Fulcrum block's licence check, which refuses here: its settings window, then
        ' the block's analysis of ACME, a fulcrum at bar 90's high and low.
        Dim oMarket As New CMadeMarket
        Dim oDP As CMadeDP = ExampleACME(oMarket)
        Dim oFulcrums As IFulcrumManager = PaperBroker(oMarket).TradePlanManager.FulcrumManager
        Dim oFulcrum As IFulcrum = oFulcrums.InitializeFulcrum
        Dim oTemplate As ITradePlanTemplate = Nothing
        Dim nEntry As ITradePlan.enuEntryType = ITradePlan.enuEntryType.enuBoth
        Dim sLong As String = "C", sShort As String = "C"
        Drive("frmFulcrumSettings", Sub(f)
                                        CType(Ctl(f, "chkTradingCushion"), CheckBox).Checked = True
                                        Ctl(f, "txtTradingCushion").Text = "0.5"
                                        Choose(f, "cboTradingUnit", 0)
                                        Ctl(f, "txtPeriods").Text = "40"
                                        Ctl(f, "txtPositionLong").Text = "H"
                                        Ctl(f, "txtPositionShort").Text = "L"
                                        Click(f, "cmdOK")
                                    End Sub)
        Assert.True(oFulcrums.EditStrategyFulcrum(oFulcrum, oTemplate, nEntry, sLong, sShort, Path.Combine(msDir, "Made.ots"), "Fulcrum", Nothing, False))
        Assert.Equal({"H", "L"}, {sLong, sShort})
        Assert.True(oFulcrum.TradingCushionActive)
        Assert.Equal(0.5F, oFulcrum.TradingCushion)
        Assert.Equal(40, oFulcrum.PeriodsActive)

        ' As the block runs it: the levels from the fulcrum bar, then each later bar analysed for
        ' each side; the first signal of each side, its bar and its level.
        Dim fOrderLevel As Single
        Dim colSignals As New List(Of String)
        For Each nSide As IFulcrum.enuFulcrumTradeCondition In {IFulcrum.enuFulcrumTradeCondition.enuLong, IFulcrum.enuFulcrumTradeCondition.enuShort}
            oFulcrum.TradeCondition = nSide
            For nRec As Integer = 90 To 90 + oFulcrum.PeriodsActive - 1
                oFulcrums.EstablishFulcrumLevels(oDP, 90, oDP.High(90), oDP.Low(90), oFulcrum)
                Dim nAction As IOrder.enuOrderAction = oFulcrums.AnalyzeFulcrum(oFulcrum, oDP, 90, nRec, True, fOrderLevel)
                If nAction <> IOrder.enuOrderAction.enuNoAction Then
                    colSignals.Add(nAction.ToString & " " & oDP.Date(nRec).ToString("yyyy-MM-dd") & " " & fOrderLevel.ToString("0.00"))
                    Exit For
                End If
            Next
        Next
        ' Bar 90 (2023-05-08): high 27.59, low 26.97; 0.5 beyond them the levels are 28.09 and 26.47.
        ' The first bar to reach a level from a close on its near side signals; the fulcrum's own bar does not.
        Assert.Equal({"2023-05-08", "27.59", "26.97"}, {oDP.Date(90).ToString("yyyy-MM-dd"), oDP.High(90).ToString("0.00"), oDP.Low(90).ToString("0.00")})
        Assert.Equal({"enuBuy 2023-05-12 28.09", "enuSellShort 2023-05-24 26.47"}, colSignals)
        Assert.Equal(IOrder.enuOrderAction.enuNoAction, oFulcrums.AnalyzeFulcrum(oFulcrum, oDP, 90, 90, True, fOrderLevel))
    End Sub

    <Fact>
    Public Sub AGroupsBasketIsTradedShownAndClosed()
        Dim oMarket As New CMadeMarket
        oMarket.AddStock("ACME", 20)
        oMarket.AddStock("BETA", 50)
        oMarket.AddStock("CRUX", 10)
        Dim oClient As IBrokerClient = PaperBroker(oMarket)
        Dim fnTick = Sub(nMinute As Integer)
                         For Each sSymbol As String In {"ACME", "BETA", "CRUX"}
                             oMarket.DataManager.Tick(sSymbol, oMarket.DataManager.Series(sSymbol).Close(0), oMarket.Opening.AddMinutes(nMinute))
                         Next
                     End Sub
        ' Positions in no basket before it: 100 CRUX and 100 ACME bought at market, filled at the
        ' opening; Open Positions is open meanwhile.
        Dim sToken As String = ""
        For Each sSymbol As String In {"CRUX", "ACME"}
            Assert.True(oClient.PlaceOrder(New CTypePlaceOrderDetails With {.sSymbol = sSymbol, .nSymbolType = enuSymbolType.enuSymbolTypeStock, .nPeriodicity = enuPeriodicity.enuPeriodDaily,
                .nCompression = 1, .nOrderAction = IOrder.enuOrderAction.enuBuy, .nOrderType = IOrder.enuOrderType.enuMarket, .nOrderTIF = IOrder.enuTimeInForce.enuGTC,
                .sOrderRoute = "Default", .fQuantity = 100, .dLastPrice = 10, .sAccountName = "Practice"}, sToken, Nothing), sToken)
        Next
        fnTick(1)
        oClient.ShowPositionInfo()
        Dim oWindow As Form = TradePlanWindowsTests.OpenWindow("frmBrokerManager")
        CType(Ctl(oWindow, "optDisplayBasket"), RadioButton).Checked = True
        Dim oBaskets As C1.Win.C1TrueDBGrid.C1TrueDBGrid = CType(Ctl(oWindow, "tdbOPGrouping"), C1.Win.C1TrueDBGrid.C1TrueDBGrid)
        Dim fnRows = Function() Enumerable.Range(0, oBaskets.RowCount).Select(Function(n) String.Join("|", {"Grouping", "Num Longs", "Shares Long", "Value Longs"}.Select(Function(c) CStr(oBaskets.Columns(c).CellValue(n))))).ToArray
        Dim asQuantities() As String = Nothing, sStatus As String = ""
        ' Trade Basket of the focus list's group "Tech": 1,000 for each symbol, at market.
        Drive("frmBasket", Sub(f)
                               Choose(f, "cboMethod", 2)
                               Ctl(f, "txtAmount").Text = "1000"
                               asQuantities = CType(Ctl(f, "lvwSymbols"), ListView).Items.Cast(Of ListViewItem).Select(Function(i) i.Text & " " & i.SubItems(3).Text).ToArray
                               Click(f, "cmdTrade")
                               sStatus = Ctl(f, "lblStatus").Text
                               Click(f, "cmdClose")
                           End Sub)
        oClient.TradePlanManager.DisplayBasketUI("Tech", {"ACME", "BETA"}, {"US", "US"}, {"NYSE", "NYSE"}, {enuSymbolType.enuSymbolTypeStock, enuSymbolType.enuSymbolTypeStock}, {"Acme", "Beta"})
        Assert.Equal({"ACME 50", "BETA 20"}, asQuantities)
        Assert.Equal("2 of 2 trades of the basket 'Tech' placed in Practice.", sStatus)

        ' Filled on the next trades, the positions are the basket's; CRUX's is in none.
        fnTick(2)
        Dim fnPosition = Function(s As String) oClient.OpenPositionCollection.Position("Practice", s, "US", "NYSE", enuSymbolType.enuSymbolTypeStock)
        Assert.Equal({"Tech", "Tech", ""}, {"ACME", "BETA", "CRUX"}.Select(Function(s) oClient.TradePlanManager.GetBasketID(oClient.Broker, fnPosition(s).Positions(0))).ToArray)

        ' View > Brokerage > Open Positions > Basket: the basket's row, with its symbols' figures
        ' (ACME's row, held before, joined it).
        Assert.Equal({"Tech|2|170|4000"}, fnRows())

        ' The program started again: the basket, and what ACME held before it, are read back.
        oWindow.Close()
        oClient.Disconnect()
        oClient = PaperTradingTests.ConnectedPaperBroker(New DAO.DBEngine().OpenDatabase(CDBUtils.BrokerageDBPath), oMarket)
        goBrokerManager = MadeObject(Of IBrokerManager).Make("DefaultBroker", oClient)
        oClient.ShowPositionInfo()
        oWindow = TradePlanWindowsTests.OpenWindow("frmBrokerManager")
        CType(Ctl(oWindow, "optDisplayBasket"), RadioButton).Checked = True
        oBaskets = CType(Ctl(oWindow, "tdbOPGrouping"), C1.Win.C1TrueDBGrid.C1TrueDBGrid)
        Assert.Equal({"Tech|2|170|4000"}, fnRows())

        ' Close Basket sells what it bought at the last prices: BETA's position and 50 of ACME's,
        ' the 100 held before staying in no basket; both sales credited, the history holding BETA's.
        oClient.TradePlanManager.CloseBasket(False, "Tech", "Practice")
        Assert.Null(fnPosition("BETA"))
        Assert.Equal(100.0F, fnPosition("ACME").Positions(0).AggregateQuantity)
        Assert.Equal("", oClient.TradePlanManager.GetBasketID(oClient.Broker, fnPosition("ACME").Positions(0)))
        Assert.Empty(fnRows())
        Assert.Equal({47000.0, 50000.0}, {oClient.AccountCollection.Account("Practice").CurrentCash, oClient.AccountCollection.Account("Practice").CurrentEquity})
        Assert.Equal({"BETA 50"}, oClient.HistPositionCollection.PositionsByAccount("Practice").SelectMany(Function(m) m.Positions).Select(Function(p) p.Symbol & " " & p.ExitPrice).OrderBy(Function(s) s).ToArray)
        oClient.Disconnect()
        Assert.Equal("", ErrorLog())
    End Sub

    ''' <summary>
    ''' Close Basket where the basket's part was sold by hand and more: the position, under what it
    ''' held before the basket, stays as it is (no order) and leaves the basket, also after a restart.
    ''' </summary>
    <Fact>
    Public Sub CloseBasketAfterAHandSaleUnderTheQuantityHeldBeforeTradesNothing()
        Dim oMarket As New CMadeMarket
        oMarket.AddStock("ACME", 20)
        Dim oClient As IBrokerClient = PaperBroker(oMarket)
        Dim nMinute As Integer
        Dim fnTrade = Sub(nAction As IOrder.enuOrderAction, fQuantity As Single)
                          Dim sToken As String = ""
                          If fQuantity > 0 Then Assert.True(oClient.PlaceOrder(New CTypePlaceOrderDetails With {.sSymbol = "ACME", .nSymbolType = enuSymbolType.enuSymbolTypeStock, .nPeriodicity = enuPeriodicity.enuPeriodDaily,
                              .nCompression = 1, .nOrderAction = nAction, .nOrderType = IOrder.enuOrderType.enuMarket, .nOrderTIF = IOrder.enuTimeInForce.enuGTC,
                              .sOrderRoute = "Default", .fQuantity = fQuantity, .dLastPrice = 20, .sAccountName = "Practice"}, sToken, Nothing), sToken)
                          nMinute += 1
                          oMarket.DataManager.Tick("ACME", 20, oMarket.Opening.AddMinutes(nMinute))
                      End Sub
        Dim fnPosition = Function() oClient.OpenPositionCollection.Position("Practice", "ACME", "US", "NYSE", enuSymbolType.enuSymbolTypeStock).Positions(0)
        ' 100 held; the basket buys 50 (1,000 at 20); 120 sold by hand leave 30.
        fnTrade(IOrder.enuOrderAction.enuBuy, 100)
        Drive("frmBasket", Sub(f)
                               Choose(f, "cboMethod", 2)
                               Ctl(f, "txtAmount").Text = "1000"
                               Click(f, "cmdTrade")
                               Click(f, "cmdClose")
                           End Sub)
        oClient.TradePlanManager.DisplayBasketUI("Tech", {"ACME"}, {"US"}, {"NYSE"}, {enuSymbolType.enuSymbolTypeStock}, {"Acme"})
        fnTrade(IOrder.enuOrderAction.enuBuy, 0)
        Assert.Equal({"Tech", "150"}, {oClient.TradePlanManager.GetBasketID(oClient.Broker, fnPosition()), CStr(fnPosition().AggregateQuantity)})
        fnTrade(IOrder.enuOrderAction.enuSell, 120)

        ' View > Brokerage > Open Positions > Basket open; Close Basket from the focus list's popup
        ' (the group's basket in the default account): the view empties.
        oClient.ShowPositionInfo()
        Dim oWindow As Form = TradePlanWindowsTests.OpenWindow("frmBrokerManager")
        CType(Ctl(oWindow, "optDisplayBasket"), RadioButton).Checked = True
        Dim oBaskets As C1.Win.C1TrueDBGrid.C1TrueDBGrid = CType(Ctl(oWindow, "tdbOPGrouping"), C1.Win.C1TrueDBGrid.C1TrueDBGrid)
        Assert.Equal(1, oBaskets.RowCount)
        oClient.TradePlanManager.CloseBasket(False, "Tech", "Practice")
        Dim nRows As Integer = oBaskets.RowCount
        oWindow.Close()
        Assert.Equal(0, nRows)
        fnTrade(IOrder.enuOrderAction.enuBuy, 0)
        Assert.Equal({"", "30"}, {oClient.TradePlanManager.GetBasketID(oClient.Broker, fnPosition()), CStr(fnPosition().AggregateQuantity)})
        ' Also when the program starts again.
        oClient.Disconnect()
        oClient = PaperTradingTests.ConnectedPaperBroker(New DAO.DBEngine().OpenDatabase(CDBUtils.BrokerageDBPath), oMarket)
        Assert.Equal({"", "30"}, {oClient.TradePlanManager.GetBasketID(oClient.Broker, fnPosition()), CStr(fnPosition().AggregateQuantity)})
        oClient.Disconnect()
        Assert.Equal("", ErrorLog())
    End Sub

    ''' <summary>
    ''' Two baskets on opposite sides over a long position (100 held, a Buy basket of 100, then a Sell
    ''' Short basket of 150), the program started again between: the baskets together sold 50 short,
    ''' and Close Basket covers it, the 100 held before back.
    ''' </summary>
    <Fact>
    Public Sub CloseBasketCoversWhatABuyAndALargerSellShortBasketSoldBelowALongPosition()
        Dim oMarket As New CMadeMarket
        oMarket.AddStock("ACME", 20)
        Dim oClient As IBrokerClient = PaperBroker(oMarket)
        Dim nMinute As Integer
        Dim fnTick = Sub()
                         nMinute += 1
                         oMarket.DataManager.Tick("ACME", 20, oMarket.Opening.AddMinutes(nMinute))
                     End Sub
        Dim fnHeld = Function() {oClient.TradePlanManager.GetBasketID(oClient.Broker, oClient.OpenPositionCollection.Position("Practice", "ACME", "US", "NYSE", enuSymbolType.enuSymbolTypeStock).Positions(0)),
                                 CStr(oClient.OpenPositionCollection.Position("Practice", "ACME", "US", "NYSE", enuSymbolType.enuSymbolTypeStock).Positions(0).AggregateQuantity)}
        Dim sToken As String = ""
        Assert.True(oClient.PlaceOrder(New CTypePlaceOrderDetails With {.sSymbol = "ACME", .nSymbolType = enuSymbolType.enuSymbolTypeStock, .nPeriodicity = enuPeriodicity.enuPeriodDaily,
            .nCompression = 1, .nOrderAction = IOrder.enuOrderAction.enuBuy, .nOrderType = IOrder.enuOrderType.enuMarket, .nOrderTIF = IOrder.enuTimeInForce.enuGTC,
            .sOrderRoute = "Default", .fQuantity = 100, .dLastPrice = 20, .sAccountName = "Practice"}, sToken, Nothing), sToken)
        For Each nSide As Integer In {0, 1}
            fnTick()
            Drive("frmBasket", Sub(f)
                                   Choose(f, "cboSide", nSide)
                                   Choose(f, "cboMethod", 2)
                                   Ctl(f, "txtAmount").Text = If(nSide = 0, "2000", "3000")
                                   Click(f, "cmdTrade")
                                   Click(f, "cmdClose")
                               End Sub)
            oClient.TradePlanManager.DisplayBasketUI("Tech", {"ACME"}, {"US"}, {"NYSE"}, {enuSymbolType.enuSymbolTypeStock}, {"Acme"})
        Next
        fnTick()
        Assert.Equal({"Tech", "50"}, fnHeld())
        oClient.Disconnect()
        oClient = PaperTradingTests.ConnectedPaperBroker(New DAO.DBEngine().OpenDatabase(CDBUtils.BrokerageDBPath), oMarket)
        oClient.TradePlanManager.CloseBasket(False, "Tech", "Practice")
        fnTick()
        Assert.Equal({"", "100"}, fnHeld())
        oClient.Disconnect()
        Assert.Equal("", ErrorLog())
    End Sub

    <Fact>
    Public Sub ASymbolsOptionChainIsShownAndItsOptionsJoinTheFocusList()
        Dim oMarket As New CMadeMarket
        Dim oDP As CMadeDP = oMarket.AddStock("ACME", 29.75F)
        Dim oClient As IBrokerClient = PaperBroker(oMarket)
        Dim dExpiration As Date = Today.AddDays(30)
        ' The option data the program has for ACME (behind the options entitlement): two strikes' calls and puts.
        Dim fnContract = Function(bCall As Boolean, fStrike As Single, fLast As Single) MadeObject(Of IOptionContract).Make(
            "Contract", MadeObject(Of IOption).Make("Symbol", "ACME" & If(bCall, "C", "P") & fStrike, "StrikePrice", fStrike, "ExpirationDate", dExpiration, "Call", bCall),
            "Last", fLast, "Bid", fLast - 0.05F, "Ask", fLast + 0.05F, "Volume", 120.0F, "OpenInterest", 900.0F, "IV", 0.3F)
        oDP.OptionData = MadeObject(Of IOptionable).Make("HasChain", True, "Chain", New Func(Of Object(), Object)(
            Function(a) If(CBool(a(0)), New List(Of IOptionContract) From {fnContract(True, 30, 1.5F), fnContract(True, 35, 0.4F)},
                                        New List(Of IOptionContract) From {fnContract(False, 30, 1.7F), fnContract(False, 35, 5.3F)})))
        Dim asAdded As New List(Of String)
        goOTProcessCallback = MadeObject(Of IOTProcessCallback).Make("AddOptionSymbolToFocusList", New Func(Of Object(), Object)(Function(a)
                                                                                                                                   asAdded.Add(CStr(a(0)) & " " & CStr(a(2)))
                                                                                                                                   Return True
                                                                                                                               End Function))
        ' The focus list's Add Option Group: the chain, and the options of the strike chosen.
        oClient.TradePlanManager.ShowOptionChain(oDP, False, "ACME Options", "Acme", Nothing)
        Dim oWindow As Form = TradePlanWindowsTests.OpenWindow("frmOptionChain")
        Dim oChain As ListView = CType(Ctl(oWindow, "lvwChain"), ListView)
        Assert.Equal({"1.50|1.45|1.55|120|900|30.0|30.00|1.70|1.65|1.75|120|900|30.0", "0.40|0.35|0.45|120|900|30.0|35.00|5.30|5.25|5.35|120|900|30.0"},
                     oChain.Items.Cast(Of ListViewItem).Select(Function(i) String.Join("|", i.SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(s) s.Text))).ToArray)
        Assert.Equal(dExpiration.ToShortDateString, Ctl(oWindow, "cboExpiration").Text)
        oChain.Items(1).Selected = True
        Click(oWindow, "cmdAdd")
        Assert.Equal({"ACMEC35 ACME Options", "ACMEP35 ACME Options"}, asAdded)
        Assert.Equal("2 options added to the focus list.", Ctl(oWindow, "lblStatus").Text)
        oWindow.Close()
    End Sub

End Class
