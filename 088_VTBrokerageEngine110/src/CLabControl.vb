' Runs a simulated lab trading session on a paper broker client, advancing it one lab bar at a
' time. StartLabSession resets the session dates, connects the client, clears fulcrums and
' accounts, and creates one account with a fixed commission schedule. AdvanceBar runs once per new
' goGlobals.LabMarketDate: it gathers the unique symbols from open orders, positions, active trade
' plans and fulcrums, then sends each one a vote through the client, its trade plan manager and
' its fulcrum manager. It then checks trendline alerts, updates the world, refreshes throttles and
' records the equity curve. mdLastLabDate and mdLastThrottleDate compare the current lab date with
' the last one handled, and most methods return silently unless StartLabSession or
' ContinueLabSession has connected the client.
Option Strict Off
Option Explicit On

Imports ZenveLor
Imports VelnoMex.modUtilityMain
Imports SyvaNo

Friend Partial Class CLabControl
    Implements ILabControl

    Private moPaperClient As ZenveLor.IBrokerClient
    Private moDataManager As ZenveLor.IDataManager
    Private moAnalyzeManager As ZenveLor.IAnalyzeManager
    Private moOTUtility As IOTUtility
    Private moNotifyManager As CNotificationManager
    Private moAlertManager As IAlertManager
    Private moBrokerageDB As DAO.Database
    ''' <summary>
    ''' Set by StartLabSession and passed to AddAccount as the lab account's opening balance.
    ''' </summary>
    Private mdStartBalance As Double
    ''' <summary>
    ''' 1/1/1970 is the "nothing processed yet" value. PrivoTraAutoTrade treats any date up to
    ''' 1/2/1970 as unset.
    ''' </summary>
    Private mdLastLabDate As Date = #1/1/1970#
    ''' <summary>
    ''' Last lab date PrivoTraAutoTrade has seen; it uses the same 1/1/1970 unset value as
    ''' mdLastLabDate.
    ''' </summary>
    Private mdLastThrottleDate As Date = #1/1/1970#

    ''' <summary>
    ''' Only stores the collaborators; nothing connects until StartLabSession or ContinueLabSession
    ''' is called.
    ''' </summary>
    Friend Sub New(ByVal oDataManager As ZenveLor.IDataManager, ByVal oAnalyzeManager As ZenveLor.IAnalyzeManager, _
                   ByVal oPaperClient As ZenveLor.IBrokerClient, ByVal oOTUtility As ZenveLor.IOTUtility, _
                   ByVal oNotifyManager As CNotificationManager, ByVal oAlertManager As IAlertManager, _
                   ByVal oBrokerageDB As DAO.Database)

        MyBase.New()

        moDataManager = oDataManager
        moAnalyzeManager = oAnalyzeManager
        moPaperClient = oPaperClient
        moOTUtility = oOTUtility
        moNotifyManager = oNotifyManager
        moAlertManager = oAlertManager
        moBrokerageDB = oBrokerageDB

    End Sub

    ''' <summary>
    ''' EndLabSession must run before moPaperClient is cleared, because it needs the client to
    ''' disconnect it; afterwards every guarded method returns at its Nothing check.
    ''' </summary>
    Private Sub IDisposable_Dispose() Implements ILabControl.Dispose

        ILabControl_EndLabSession()
        moDataManager = Nothing
        moAnalyzeManager = Nothing
        moPaperClient = Nothing
        moOTUtility = Nothing
        moNotifyManager = Nothing
        moBrokerageDB = Nothing

        GC.SuppressFinalize(Me)

    End Sub

    ''' <summary>
    ''' Builds a commission schedule with no minimum, maximum or incremental charges, wipes the
    ''' paper client's existing fulcrums and accounts, and opens a single fresh account dated
    ''' dStartDate.
    ''' </summary>
    Private Sub ILabControl_StartLabSession(ByVal sAccountName As String, ByVal dStartDate As DateTime, ByVal dStartingCapital As Double) Implements ILabControl.StartLabSession

        Dim oCommissions As ZenveLor.ICommissions

        ' Stored before AddAccount below, which reads this field rather than the parameter.
        mdStartBalance = dStartingCapital

        oCommissions = New VelnoMex.CCommissions
        oCommissions.MaxCommissionEnabled = False
        oCommissions.MinCommissionEnabled = False
        oCommissions.IncrementalCommissionEnabled = False
        oCommissions.CommissionStocks = 0.01
        oCommissions.CommissionTypeStocks = ZenveLor.enuCalculationMethod.enuCalculationMethodNet
        oCommissions.CommissionReferenceStocks = enuCommissionReference.enuShareContract
        oCommissions.CommissionFunds = 0
        oCommissions.CommissionTypeFunds = ZenveLor.enuCalculationMethod.enuCalculationMethodNet
        oCommissions.CommissionFutures = 2
        oCommissions.CommissionTypeFutures = ZenveLor.enuCalculationMethod.enuCalculationMethodNet
        oCommissions.CommissionReferenceFutures = enuCommissionReference.enuShareContract
        oCommissions.CommissionOptionsPerContract = 0.05
        oCommissions.CommissionOptionsPerTrade = 0

        ' Reset so the first PrivoTraAutoTrade call of the new session only records its date, and
        ' the new session's first bar is analysed also where the last session analysed that date.
        mdLastThrottleDate = #1/1/1970#
        mdLastLabDate = #1/1/1970#
        ' Same empty connection arguments as ContinueLabSession except the fifth, which is 1 here
        ' and 0 there.
        moPaperClient.Connect("", "", "", "", 1, 0, "", "", 0, 0, "", "", "", "", False, "")
        ' Fulcrums and accounts are cleared after connecting, so the session holds only the
        ' account added below; EnableEliteAccount relies on it being Accounts(0).
        moPaperClient.TradePlanManager.FulcrumManager.ClearFulcrums()
        moPaperClient.DeleteAllAccounts("")

        ' An empty name falls back to the shared lab account name.
        If sAccountName = vbNullString Then sAccountName = CAccountDatabase.LabModeAccountName

        moPaperClient.AddAccount(sAccountName, sAccountName, mdStartBalance, oCommissions, 0.5, True, dStartDate, "")
        moPaperClient.TradePlanManager.StartLabSession()

        Dim oIni As VelnoMex.CIni = New VelnoMex.CIni( _
            VelnoMex.CDBUtils.BrokerageDBPath(), _
            VelnoMex.CDBUtils.INITableName())

        ' Both settings are read from the INI table in the brokerage database, with False as the
        ' default; when Active is set, the throttle is shown from dStartDate with BaseThrottle as
        ' its base.
        If oIni.LoadData("PrivoTra", "Active", False) Then
            ' shows throttle and turns it on to initiate positions
            ' in legacy of privoTra hack
            moPaperClient.TradePlanManager.ShowTradeThrottle(dStartDate, oIni.LoadData("PrivoTra", "BaseThrottle", False), True)
        End If

        ' Released only after both LoadData calls, since the BaseThrottle read happens inside the
        ' If.
        oIni.Dispose()
    End Sub

    ''' <summary>
    ''' Reconnects without touching accounts, fulcrums or the two date fields, so a bar already
    ''' analysed stays skipped.
    ''' </summary>
    Private Sub ILabControl_ContinueLabSession() Implements ILabControl.ContinueLabSession

        If moPaperClient IsNot Nothing Then moPaperClient.Connect("", "", "", "", 0, 0, "", "", 0, 0, "", "", "", "", False, "")

    End Sub

    ''' <summary>
    ''' Returns early when the client is missing or not connected; otherwise it refreshes the trade
    ''' throttle with False before disconnecting.
    ''' </summary>
    Private Sub ILabControl_EndLabSession() Implements ILabControl.EndLabSession

        If moPaperClient Is Nothing Then Exit Sub
        If moPaperClient.Connected = False Then Exit Sub

        If moPaperClient.TradePlanManager Is Nothing = False Then
            moPaperClient.TradePlanManager.RefreshTradeThrottle(False)
        End If

        moPaperClient.Disconnect()

    End Sub

    ''' <summary>
    ''' Goes through the global broker manager, cast to CBrokerManager, and targets the first
    ''' account of the paper client, the one StartLabSession created.
    ''' </summary>
    Private Sub ILabControl_EnableEliteAccount(ByVal nEliteAccountId As Integer, ByVal sEliteAccountName As String) Implements ILabControl.EnableEliteAccount

        If moPaperClient Is Nothing Then Exit Sub
        If moPaperClient.Connected = False Then Exit Sub

        CType(goBrokerManager, CBrokerManager).EnableEliteAccount(moPaperClient, moPaperClient.AccountCollection.Accounts(0).AccountName, nEliteAccountId, sEliteAccountName, False)
    End Sub

    ''' <summary>
    ''' bFastest skips the indicator refresh for signal symbols and the trendline alert check, but
    ''' still votes, updates the world and refreshes throttles.
    ''' </summary>
    Private Sub ILabControl_AdvanceBar(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal bFastest As Boolean) Implements ILabControl.AdvanceBar
        Dim nSymbolTypes() As enuSymbolType = Nothing
        Dim sCountry() As String = Nothing
        Dim sExchange() As String = Nothing
        Dim sSymbol() As String = Nothing
        Dim atSymbols() As ZenveLor.TypeSymbolInfo = Nothing
        Dim atSignalSymbols As ZenveLor.tSymbol() = Nothing
        Dim sKey As String
        Dim tSymbolInfo As ZenveLor.TypeSymbolInfo
        Dim nSignalSymbols As Integer
        Dim nMaxBars As Integer
        Dim oAccount As IAccount
        Dim dLastBarDate As Date
        Dim dLastBarClose As Double
        Dim nA As Integer
        Dim nTotalSymbols As Integer
        Dim oAlert As CVTAlert
        Dim oAnalyze As VTProcess110.CAnalyze
        Dim oNSAnlayzeNotify As ZenveLor.INSAnalyzeNotify
        Dim oPrilaVikProvider As ZenveLor.CNSDPBase
        Dim oFulcrum As ZenveLor.IFulcrum
        Dim oFulAnalyzeNotify As ZenveLor.INSAnalyzeNotify
        Dim oOrder As ZenveLor.IOrder
        Dim oPos As ZenveLor.IPositionManager
        Dim oTPAnalyzeNotify As ZenveLor.INSAnalyzeNotify
        Dim tVoteSymbol As ZenveLor.TypeSymbolInfo

        If moPaperClient Is Nothing Then Exit Sub
        If moPaperClient.Connected = False Then Exit Sub

        ' One pass per lab date; mdLastLabDate is set only at the very end, so if the method
        ' leaves early at the trade plan manager check, the next call for the same date runs the
        ' whole pass again.
        If goGlobals.LabMarketDate = mdLastLabDate Then Exit Sub

        ' Keyed by CollectionKey, this only filters duplicates. atSymbols holds the order votes
        ' are sent in: order underlyers, then exercise-order underlyers, positions, active plans,
        ' fulcrums.
        Dim htSymbols As Collections.SortedList = New Collections.SortedList()

        ' Closes any open trade plan edit session before the plans' symbols are read and voted on.
        moPaperClient.TradePlanManager.CloseAnyEditSession()

        If bFastest Then
            GoTo AnalyzeSymbols
        End If

        ' Only the first output, the signal symbol array, is used here.
        moOTUtility.GetCurrentSignalsAndPatterns(atSignalSymbols, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, False)

        If atSignalSymbols Is Nothing = False Then nSignalSymbols = atSignalSymbols.Count

        ' Each analyzer borrowed with GetReference is handed back with FreeReference right after
        ' its indicator columns run, and only when a reference was returned.
        For nA = 0 To nSignalSymbols - 1
            oAnalyze = VTProcess110.modMain.goAnalyzeServer.GetReference(atSignalSymbols(nA).sSymbol, atSignalSymbols(nA).sCountry, atSignalSymbols(nA).sExchange, atSignalSymbols(nA).nSymbolType, Nothing)
            If oAnalyze Is Nothing = False Then
                oAnalyze.RunIndicatorColumns(True)
                VTProcess110.modMain.goAnalyzeServer.FreeReference(oAnalyze, Nothing)
            End If
        Next

        ' collect the unique symbols in the brokerage session
AnalyzeSymbols:

        ' all symbols involved in orders
        For Each oOrder In moPaperClient.OpenOrderCollection.Orders
            Select Case oOrder.OrderAction
                Case IOrder.enuOrderAction.enuNoAction, IOrder.enuOrderAction.enuNoAction
                    'Do nothing

                Case Else
                    ' Key joins the four fields with hyphens, for example symbol XYZ, country US,
                    ' exchange EX and type 2 give "XYZ-US-EX-2".
                    sKey = Me.CollectionKey(oOrder.UnderlyerSymbol, oOrder.UnderlyerCountry, oOrder.UnderlyerExchange, oOrder.UnderlyerSymbolType)

                    If htSymbols.Contains(sKey) = False Then
                        ' add to the array
                        tSymbolInfo = New ZenveLor.TypeSymbolInfo()
                        tSymbolInfo.sName = oOrder.UnderlyerSymbol
                        tSymbolInfo.sCountry = oOrder.UnderlyerCountry
                        tSymbolInfo.sExchange = oOrder.UnderlyerExchange
                        tSymbolInfo.nSymbolType = oOrder.UnderlyerSymbolType

                        htSymbols.Add(sKey, tSymbolInfo)

                        ' Grows the array by one per new symbol: the first add makes length 1, and
                        ' later a length of 3 becomes 4 with the new entry written at index 3.
                        If atSymbols Is Nothing Then
                            ReDim Preserve atSymbols(0)
                        Else
                            ReDim Preserve atSymbols(atSymbols.Length)
                        End If

                        atSymbols(atSymbols.Length - 1) = tSymbolInfo
                    End If
            End Select
        Next

        ' all symbols involved in exercise orders
        For Each oOrder In moPaperClient.OpenOrderCollection.Orders
            If oOrder.OrderAction = IOrder.enuOrderAction.enuNoAction OrElse _
                    oOrder.OrderAction = IOrder.enuOrderAction.enuNoAction Then
                sKey = Me.CollectionKey(oOrder.UnderlyerSymbol, oOrder.UnderlyerCountry, oOrder.UnderlyerExchange, oOrder.UnderlyerSymbolType)

                If htSymbols.Contains(sKey) = False Then
                    ' add to the array
                    tSymbolInfo = New ZenveLor.TypeSymbolInfo()
                    tSymbolInfo.sName = oOrder.UnderlyerSymbol
                    tSymbolInfo.sCountry = oOrder.UnderlyerCountry
                    tSymbolInfo.sExchange = oOrder.UnderlyerExchange
                    tSymbolInfo.nSymbolType = oOrder.UnderlyerSymbolType

                    htSymbols.Add(sKey, tSymbolInfo)

                    If atSymbols Is Nothing Then
                        ReDim Preserve atSymbols(0)
                    Else
                        ReDim Preserve atSymbols(atSymbols.Length)
                    End If

                    atSymbols(atSymbols.Length - 1) = tSymbolInfo
                End If
            End If
        Next
        ' all symbols involved in positions (does not cover underlyers for orders)
        For Each oPos In moPaperClient.OpenPositionCollection.Positions
            ' Positions are keyed on their own symbol, not on an underlyer as the order loops are.
            sKey = Me.CollectionKey(oPos.Symbol, oPos.Country, oPos.Exchange, oPos.SymbolType)

            If htSymbols.Contains(sKey) = False Then
                ' add to the array
                tSymbolInfo = New ZenveLor.TypeSymbolInfo()
                tSymbolInfo.sName = oPos.Symbol
                tSymbolInfo.sCountry = oPos.Country
                tSymbolInfo.sExchange = oPos.Exchange
                tSymbolInfo.nSymbolType = oPos.SymbolType

                htSymbols.Add(sKey, tSymbolInfo)

                If atSymbols Is Nothing Then
                    ReDim Preserve atSymbols(0)
                Else
                    ReDim Preserve atSymbols(atSymbols.Length)
                End If

                atSymbols(atSymbols.Length - 1) = tSymbolInfo
            End If
        Next
        ' all symbols involved in active tradeplans
        For Each oAccount In moPaperClient.AccountCollection.Accounts
            ' Fills the four parallel arrays and returns their count; the arrays are reused for
            ' every account, and only indexes 0 to count-1 are read.
            nTotalSymbols = moPaperClient.TradePlanManager.ActiveTradeplanSymbols(oAccount.AccountName, sSymbol, sCountry, sExchange, nSymbolTypes)

            For nA = 0 To nTotalSymbols - 1
                sKey = Me.CollectionKey(sSymbol(nA), sCountry(nA), sExchange(nA), nSymbolTypes(nA))

                If htSymbols.Contains(sKey) = False Then
                    ' add to the array
                    tSymbolInfo = New ZenveLor.TypeSymbolInfo()
                    tSymbolInfo.sName = sSymbol(nA)
                    tSymbolInfo.sCountry = sCountry(nA)
                    tSymbolInfo.sExchange = sExchange(nA)
                    tSymbolInfo.nSymbolType = nSymbolTypes(nA)

                    htSymbols.Add(sKey, tSymbolInfo)

                    If atSymbols Is Nothing Then
                        ReDim Preserve atSymbols(0)
                    Else
                        ReDim Preserve atSymbols(atSymbols.Length)
                    End If

                    atSymbols(atSymbols.Length - 1) = tSymbolInfo
                End If
            Next
        Next

        ' Iterates the fulcrum dictionary's values; its keys are not used.
        For Each oFulcrum In moPaperClient.TradePlanManager.FulcrumManager.Fulcrums().Values

            sKey = Me.CollectionKey(oFulcrum.Symbol, oFulcrum.Country, oFulcrum.Exchange, oFulcrum.SymbolType)

            If htSymbols.Contains(sKey) = False Then
                ' add to the array
                tSymbolInfo = New ZenveLor.TypeSymbolInfo()
                tSymbolInfo.sName = oFulcrum.Symbol
                tSymbolInfo.sCountry = oFulcrum.Country
                tSymbolInfo.sExchange = oFulcrum.Exchange
                tSymbolInfo.nSymbolType = oFulcrum.SymbolType

                htSymbols.Add(sKey, tSymbolInfo)

                If atSymbols Is Nothing Then
                    ReDim Preserve atSymbols(0)
                Else
                    ReDim Preserve atSymbols(atSymbols.Length)
                End If

                atSymbols(atSymbols.Length - 1) = tSymbolInfo
            End If

        Next

        ' cast ourselves to notify objects
        oNSAnlayzeNotify = Me.moPaperClient
        ' Every collected symbol is voted on by these three receivers in turn: client, trade plan
        ' manager, then fulcrum manager.
        oTPAnalyzeNotify = Me.moPaperClient.TradePlanManager
        oFulAnalyzeNotify = Me.moPaperClient.TradePlanManager.FulcrumManager

        ' With no symbols collected no votes are sent, but the alert check and the steps after it
        ' still run.
        If atSymbols Is Nothing = False Then
            ' notify to vote above stops and double check we are above signals
            For nA = 0 To atSymbols.Length - 1
                tVoteSymbol = atSymbols(nA)

                ' Only symbol identity, periodicity and compression are passed; the remaining
                ' string and numeric arguments are empty or zero.
                oNSAnlayzeNotify.NotifyVote(tVoteSymbol.sName, tVoteSymbol.sCountry, tVoteSymbol.sExchange, tVoteSymbol.nSymbolType, nPeriodicity, nCompression, "", "", 0, 0, 0, 0, 0, 0, 0, 0)
                oTPAnalyzeNotify.NotifyVote(tVoteSymbol.sName, tVoteSymbol.sCountry, tVoteSymbol.sExchange, tVoteSymbol.nSymbolType, nPeriodicity, nCompression, "", "", 0, 0, 0, 0, 0, 0, 0, 0)
                oFulAnalyzeNotify.NotifyVote(tVoteSymbol.sName, tVoteSymbol.sCountry, tVoteSymbol.sExchange, tVoteSymbol.nSymbolType, nPeriodicity, nCompression, "", "", 0, 0, 0, 0, 0, 0, 0, 0)
                moOTUtility.RefreshChart(tVoteSymbol.sName, tVoteSymbol.sCountry, tVoteSymbol.sExchange, tVoteSymbol.nSymbolType)
            Next
        End If
        ' check for alerts
        If bFastest = False Then
            ' Only trendline alerts are checked, each against the last bar of its data provider
            ' for the requested periodicity and compression.
            For Each oAlert In CType(moAlertManager, CVTAlertManager).Alerts.Values()
                If oAlert.Trendline = True Then
                    oPrilaVikProvider = CType(oAlert.RTData.DP(nPeriodicity, nCompression), CNSDPBase)

                    ' An alert without a provider for this periodicity is skipped for this bar.
                    If oPrilaVikProvider Is Nothing = False Then

                        ' Fills nMaxBars, dLastBarDate and dLastBarClose by reference; the close
                        ' is narrowed to Single for CheckAlert.
                        moDataManager.GetLastBarInfo(oPrilaVikProvider, False, nMaxBars, dLastBarDate, dLastBarClose)

                        oAlert.CheckAlert(CSng(dLastBarClose), dLastBarDate, enuMode.LAB_MODE)
                    End If
                End If
            Next
        End If

        ' update all script-objects because the state has changed
        goWorld.UpdateWorld(True)
        ' make each trade adjust throttle based on recent price changes
        Dim oTPM As ZenveLor.ITradePlanManager = goBrokerManager.TradePlanManager

        ' Without a trade plan manager the method ends here, skipping the equity curve and the
        ' mdLastLabDate update.
        If oTPM Is Nothing Then Exit Sub
        oTPM.RefreshTradeThrottle(True)

        ' Records equity only for the client's default account.
        moPaperClient.UpdateEquityCurve(moPaperClient.DefaultAccount.AccountName)

        ' set this so we don't analyze this lab bar again
        mdLastLabDate = goGlobals.LabMarketDate

    End Sub

    ''' <summary>
    ''' Sends at most one throttle notification per new lab date. Trace after StartLabSession: the
    ''' first call for date D1 finds 1/1/1970, sends nothing and stores D1; a repeat for D1 does
    ''' nothing; a call for D2 notifies and stores D2.
    ''' </summary>
    Private Sub ILabControl_PrivoTraAutoTrade() Implements ILabControl.PrivoTraAutoTrade

        If moPaperClient Is Nothing Then Exit Sub
        If moPaperClient.Connected = False Then Exit Sub

        Dim oNSAnlayzeNotify As ZenveLor.INSAnalyzeNotify

        moPaperClient.TradePlanManager.CloseAnyEditSession()

        If mdLastThrottleDate <> goGlobals.LabMarketDate Then

            ' In this single-line If, the cast and the NotifyThrottle call after the colon both
            ' run only when the condition holds.
            If mdLastThrottleDate > #1/2/1970# Then _
                oNSAnlayzeNotify = Me.moPaperClient.TradePlanManager: oNSAnlayzeNotify.NotifyThrottle()

            mdLastThrottleDate = goGlobals.LabMarketDate
        End If

    End Sub

    ''' <summary>
    ''' Like the other Show methods, passes straight through to the client only while it is
    ''' connected.
    ''' </summary>
    Private Sub ILabControl_ShowAccountInfo() Implements ILabControl.ShowAccountInfo

        If moPaperClient Is Nothing Then Exit Sub
        If moPaperClient.Connected = False Then Exit Sub
        moPaperClient.ShowAccountInfo()

    End Sub

    Private Sub ILabControl_ShowPositionInfo() Implements ILabControl.ShowPositionInfo

        If moPaperClient Is Nothing Then Exit Sub
        If moPaperClient.Connected = False Then Exit Sub
        moPaperClient.ShowPositionInfo()

    End Sub

    Private Sub ILabControl_ShowOrderInfo() Implements ILabControl.ShowOrderInfo

        If moPaperClient Is Nothing Then Exit Sub
        If moPaperClient.Connected = False Then Exit Sub
        moPaperClient.ShowOrderInfo()

    End Sub

    Private Sub ILabControl_ShowNotifications() Implements ILabControl.ShowNotifications

        If moPaperClient Is Nothing Then Exit Sub
        If moPaperClient.Connected = False Then Exit Sub
        moPaperClient.ShowNotifications()

    End Sub

    ''' <summary>
    ''' Returns Nothing after Dispose has cleared the client.
    ''' </summary>
    Private ReadOnly Property ILabControl_Client() As ZenveLor.IBrokerClient Implements ILabControl.Client
        Get
            ILabControl_Client = moPaperClient
        End Get
    End Property

    ''' <summary>
    ''' Builds the SortedList key that removes duplicate symbols in AdvanceBar; two entries match
    ''' only if all four parts match.
    ''' </summary>
    Private Function CollectionKey(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As String

        CollectionKey = sSymbol & "-" & sCountry & "-" & sExchange & "-" & CStr(nSymbolType)

    End Function

End Class
