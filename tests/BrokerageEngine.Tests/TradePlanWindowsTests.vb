' Starts the brokerage engine the way the launcher does and drives three of its windows through
' their named controls: trade plan templates, quick trade and the fulcrum list. StartedEngine
' builds a fresh brokerage database and lets a test add rows to it before closing it. It then
' stores the engine in goBrokerManager and initializes it with made objects, so each window finds
' that engine. Ctl, OpenWindow and Rows locate controls and flatten ListView rows to text for the
' assertions. The template test drives its window from a timer while ManageTemplates runs, and
' checks the results only after that call returns.
Imports System.IO
Imports System.Windows.Forms
Imports Xunit
Imports ZenveLor
Imports VelnoMex
Imports VTBrokerageEngine110

''' <summary>
''' The trade plan engine's windows as the launcher's menus open them through goBrokerManager:
''' Edit > Trade Plans, View > Quick Trade and View > Fulcrum Manager.
''' </summary>
Public Class TradePlanWindowsTests

    ''' <summary>
    ''' Find searches nested containers too; Single throws when the name is missing or repeated, so
    ''' a renamed control fails the test right here.
    ''' </summary>
    Friend Shared Function Ctl(ByVal oForm As Form, ByVal sName As String) As Control
        Return oForm.Controls.Find(sName, True).Single()
    End Function

    Friend Shared Function OpenWindow(ByVal sName As String) As Form
        ' Only a visible form counts, and Single throws on zero or several matches, so a window
        ' left open by an earlier test makes this fail.
        Return Application.OpenForms.Cast(Of Form)().Single(Function(f) f.Name = sName AndAlso f.Visible)
    End Function

    Friend Shared Function Rows(ByVal oList As Control) As String()
        ' Each item becomes its subitems' texts joined by "|", e.g. "Swing|Stocks/Futures|1|Yes";
        ' an empty last column leaves a trailing "|".
        Return CType(oList, ListView).Items.Cast(Of ListViewItem)().Select(Function(i) String.Join("|", i.SubItems.Cast(Of ListViewItem.ListViewSubItem)().Select(Function(s) s.Text))).ToArray()
    End Function

    ''' <summary>
    ''' The engine started as the launcher starts it, on the shipped database that fnPrepare may add
    ''' to first; its signal watch knows the made market's symbols and hands out their data.
    ''' </summary>
    Private Shared Function StartedEngine(ByVal oMarket As CMadeMarket, ByVal fnPrepare As Action(Of DAO.Database)) As IBrokerManager
        Dim oDB As DAO.Database = NewBrokerageDB()
        ' Runs on the still-open database so any rows it adds are on file before the engine
        ' starts.
        fnPrepare(oDB)
        ' Closed before Initialize, so the engine reads the prepared file rather than sharing this
        ' handle.
        oDB.Close()
        goProcess = MadeObject(Of IOTProcessStatus).Make()
        ' Each named member is a Func that receives its call's arguments as an array.
        Dim oSignalWatch As IOTSignalWatch = MadeObject(Of IOTSignalWatch).Make("Mode", enuMode.REAL_MODE, "Periodicity", enuPeriodicity.enuPeriodDaily, "Compression", 1S,
            "MainWindowDetails", New Func(Of Object(), Object)(Function(a)
                                                                   ' Fills the first argument with a window info of
                                                                   ' handle 0 and returns nothing.
                                                                   a(0) = MadeObject(Of IWindowInfo).Make("Handle", 0)
                                                                   Return Nothing
                                                               End Function),
            "GetSymbol", New Func(Of Object(), Object)(Function(a) oMarket.SymbolInfo(CStr(a(0)))),
            "GetDataReferenceEx", New Func(Of Object(), Object)(Function(a)
                                                                    ' The symbol in a(0) selects the made market's
                                                                    ' series, and the returned data hands that same
                                                                    ' series back as its DP.
                                                                    Dim oDP As CMadeDP = oMarket.DataManager.Series(CStr(a(0)))
                                                                    Return MadeObject(Of IOTRTData).Make("Symbol", oDP.Symbol, "Country", oDP.Country, "Exchange", oDP.Exchange,
                                                                        "DP", New Func(Of Object(), Object)(Function(b) oDP))
                                                                End Function))
        Dim oEngine As IBrokerManager = New CBrokerManager
        ' Set before Initialize so the windows opened through the manager reach this engine.
        modUtilityMain.goBrokerManager = oEngine
        modUtilityMain.goOTProcessCallback = MadeObject(Of IOTProcessCallback).Make()
        oEngine.Initialize(oSignalWatch, MadeObject(Of IOTDPMgr).Make(), MadeObject(Of IAlertNotify).Make(), MadeObject(Of IFulcrumNotify).Make(),
                           MadeObject(Of IOrderEventsNotify).Make(), MadeObject(Of IPositionEventsNotify).Make(),
                           MadeObject(Of IOrderNotificationEventsNotify).Make(), MadeObject(Of IBrokerEventsNotify).Make(), 0)
        Return oEngine
    End Function

    <Fact>
    Public Sub EditTradePlansMakesDeletesAndChoosesTheDefaultTemplate()
        Dim oEngine As IBrokerManager = StartedEngine(New CMadeMarket, Sub(d)
                                                                           End Sub)
        Dim asAfterNew(), asAfterDefault(), asAfterDelete() As String
        Dim sDefault As String = ""
        ' A Windows Forms timer ticks on the UI thread, so it keeps running while the template
        ' window's message loop holds ManageTemplates.
        Dim oTimer As New Timer With {.Interval = 50}
        AddHandler oTimer.Tick, Sub()
                                    Dim oWindow As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Name = "frmTradePlanTemplates" AndAlso f.Visible)
                                    ' Until the window is visible, each tick does nothing.
                                    If oWindow Is Nothing Then Exit Sub
                                    ' Disposed at once, so the scripted clicks run only on the
                                    ' first tick that finds the window.
                                    oTimer.Dispose()
                                    Dim oList As ListView = CType(Ctl(oWindow, "lvwTemplates"), ListView)
                                    Ctl(oWindow, "txtName").Text = "Swing"
                                    ' The text in txtName becomes the new template's name.
                                    CType(Ctl(oWindow, "cmdNew"), Button).PerformClick()
                                    Ctl(oWindow, "txtName").Text = "Breakout"
                                    CType(Ctl(oWindow, "cmdNew"), Button).PerformClick()
                                    asAfterNew = Rows(oList)
                                    oList.FindItemWithText("Swing").Selected = True
                                    CType(Ctl(oWindow, "cmdDefault"), Button).PerformClick()
                                    asAfterDefault = Rows(oList)
                                    ' Read just after the Default click, while the window is still
                                    ' open.
                                    sDefault = oEngine.GlobalTradePlanManager.DefaultTemplate
                                    oList.FindItemWithText("Breakout").Selected = True
                                    CType(Ctl(oWindow, "cmdDelete"), Button).PerformClick()
                                    asAfterDelete = Rows(oList)
                                    ' Closing the window lets ManageTemplates return, so the
                                    ' assertions below see every captured array.
                                    CType(Ctl(oWindow, "cmdClose"), Button).PerformClick()
                                End Sub
        oTimer.Start()

        Dim sError As String = ""
        ' The timer's handler drives the window during this call.
        Assert.True(oEngine.GlobalTradePlanManager.ManageTemplates(True, sError), sError)

        ' Both made (one step each), listed by name beside the first start's default template.
        Assert.Equal({"Breakout|Stocks/Futures|1|", "Default|Stocks/Futures|1|Yes", "Swing|Stocks/Futures|1|"}, asAfterNew)
        Assert.Equal({"Breakout|Stocks/Futures|1|", "Default|Stocks/Futures|1|", "Swing|Stocks/Futures|1|Yes"}, asAfterDefault)
        Assert.Equal("Swing", sDefault)
        Assert.Equal({"Default|Stocks/Futures|1|", "Swing|Stocks/Futures|1|Yes"}, asAfterDelete)
        ' The folder keeps what the window did, and the broker's plans read it: a plan made from the default enters at market.
        Assert.Equal({"Default", "Swing"}, Directory.GetFiles(Path.Combine(msDir, "TradePlans")).Select(Function(f) Path.GetFileNameWithoutExtension(f)).OrderBy(Function(s) s).ToArray())
        ' Reloaded so the broker's plan manager reads the files the window wrote.
        oEngine.TradePlanManager.CacheTemplates()
        Assert.Equal({"Default", "Swing"}, oEngine.TradePlanManager.TemplateNames().ToArray())
        Dim oPlan As ITradePlan = oEngine.TradePlanManager.TradePlanTemplate(oEngine.TradePlanManager.DefaultTemplate).LongPlan
        Assert.Equal(IOrder.enuOrderType.enuMarket, oPlan.Steps(0).Conditions(0).Orders(0).OrderType)
        Assert.Equal(100.0F, oPlan.Steps(0).Conditions(0).Orders(0).QuantityPercent)
        Assert.Equal("", ErrorLog())
    End Sub

    <Fact>
    Public Sub QuickTradeBuysTheChartsSymbolInTheDefaultAccount()
        Dim oMarket As New CMadeMarket
        Dim oChart As CMadeDP = oMarket.AddStock("ACME", 20, 21, 22)
        ' The quick trade window needs goWorld; the Finally block clears it so later tests don't
        ' inherit it.
        goWorld = MadeObject(Of IWorld).Make()
        Try
            Dim oEngine As IBrokerManager = StartedEngine(oMarket, Sub(d)
                                                                   End Sub)
            Dim sError As String = ""
            ' The account's name shows as "Practice (Paper)" in the window, and the order below
            ' goes to it.
            Assert.True(oEngine.DefaultBroker.AddAccount("", "Practice", 50000, New CCommissions, 0.5, True, Now, sError), sError)

            ' Opened for the chart's series, so the window's symbol is ACME.
            oEngine.GlobalTradePlanManager.ShowQuickTrade(oChart)
            Dim oWindow As Form = OpenWindow("frmQuickTrade")
            Assert.Equal("ACME", Ctl(oWindow, "lblSymbol").Text)
            Assert.Equal("Practice (Paper)", Ctl(oWindow, "lblAccount").Text)
            Ctl(oWindow, "txtQuantity").Text = "300"
            CType(Ctl(oWindow, "cmdBuy"), Button).PerformClick()

            ' The status line repeats action, quantity, symbol and account of the order just
            ' placed.
            Assert.Equal("Order placed: buy 300 ACME in Practice.", Ctl(oWindow, "lblStatus").Text)
            Dim oOrder As IOrder = oEngine.DefaultBroker.OpenOrderCollection.Orders.Single()
            Assert.Equal({"Practice", "ACME", "NYSE"}, {oOrder.AccountName, oOrder.Symbol, oOrder.Exchange})
            Assert.Equal(IOrder.enuOrderAction.enuBuy, oOrder.OrderAction)
            Assert.Equal(300.0F, oOrder.Quantity)
            oWindow.Close()
            Assert.Equal("", ErrorLog())
        Finally
            goWorld = Nothing
        End Try
    End Sub

    <Fact>
    Public Sub FulcrumManagerListsTheBrokersFulcrumsAndDeletesOne()
        ' AddFulcrum runs as fnPrepare, so the fulcrum row is in the database before the engine
        ' starts.
        Dim oEngine As IBrokerManager = StartedEngine(New CMadeMarket, AddressOf AddFulcrum)

        oEngine.GlobalFulcrumManager.ShowFulcrumList()
        Dim oWindow As Form = OpenWindow("frmFulcrumList")
        ' Columns are ID, symbol, account, state, level with two decimals, plan and the activation
        ' date in the current culture's short date format.
        Assert.Equal({"1|IBM|Practice|Armed|101.50|Swing|" & #3/2/2026#.ToShortDateString}, Rows(Ctl(oWindow, "lvwFulcrums")))
        ' The delete is checked in three places below: the list, the manager's collection and the
        ' Fulcrums table.
        CType(Ctl(oWindow, "cmdDelete"), Button).PerformClick()

        Assert.Empty(Rows(Ctl(oWindow, "lvwFulcrums")))
        Assert.Equal(0, oEngine.GlobalFulcrumManager.Fulcrums.Count)
        ' A fresh connection reads what the engine wrote, not this test's earlier handle.
        Dim oDB As DAO.Database = New DAO.DBEngine().OpenDatabase(CDBUtils.BrokerageDBPath)
        Assert.True(oDB.OpenRecordset("Select * From [Fulcrums]").EOF)
        oDB.Close()
        oWindow.Close()
        Assert.Equal("", ErrorLog())
    End Sub

    ''' <summary>An armed fulcrum of the Paper broker on IBM, as the brokerage database keeps it.</summary>
    Private Shared Sub AddFulcrum(ByVal oDB As DAO.Database)
        ' A dynaset is opened so AddNew and Update can add the row.
        Dim oRS As DAO.Recordset = oDB.OpenRecordset("Select * From [Fulcrums]", DAO.RecordsetTypeEnum.dbOpenDynaset)
        oRS.AddNew()
        ' Every field first gets a value of its type, so no column is left without one; FulcrumID
        ' is left for the database to fill, and the list shows it as 1.
        For Each oField As DAO.Field In oRS.Fields
            Select Case CType(oField.Type, DAO.DataTypeEnum)
                Case DAO.DataTypeEnum.dbText, DAO.DataTypeEnum.dbMemo : oField.Value = ""
                Case DAO.DataTypeEnum.dbDate : oField.Value = #3/1/2026#
                Case DAO.DataTypeEnum.dbBoolean : oField.Value = False
                Case Else : If oField.Name <> "FulcrumID" Then oField.Value = 0
            End Select
        Next
        ' Then the fields the list shows are set over those defaults.
        oRS.Fields("Broker").Value = "Paper"
        oRS.Fields("AccountName").Value = "Practice"
        oRS.Fields("Symbol").Value = "IBM"
        oRS.Fields("Country").Value = "US"
        oRS.Fields("Exchange").Value = "NYSE"
        oRS.Fields("State").Value = IFulcrum.enuFulcrumState.enuArmed
        oRS.Fields("FulcrumLevel").Value = 101.5
        oRS.Fields("TradePlan").Value = "Swing"
        ' The list shows this date; other date fields keep 1 March.
        oRS.Fields("DateActivated").Value = #3/2/2026#
        oRS.Update()
        oRS.Close()
    End Sub

End Class
