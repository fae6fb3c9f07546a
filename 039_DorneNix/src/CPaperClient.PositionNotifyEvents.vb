' Handles the events raised by the position manager window and the notification/confirmation
' window of the paper trading client, and supplies per-account position valuation helpers and an
' account import from a DAO portfolio database. Each event handler turns a user action (edit,
' close, remove, re-add, chart, acknowledge, submit, delete) into changes on the shared open and
' historical collections of positions, orders, confirmations and notifications. It keeps account
' cash, stored data and the windows in step through helpers such as UpdateAccount,
' UpdateOpenPosition, ProcessEntry and ProcessExit. Every event handler wraps its work in a Try
' whose exception filter passes the native exception pointers to FilterNativeException, which can
' fill sNativeErrorInfo before LogError records the managed stack and that native text together.
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VTBrokerageUI110
Imports SyvaNo
Imports VelnoMex

Partial Public Class CPaperClient
    Implements ZenveLor.IBrokerClient
    Implements ZenveLor.IOTDataNotifyTicks
    Implements ZenveLor.INSAnalyzeNotify

#Region " Manager Form Events "
    ''' <summary>
    ''' Edits an open or historical position and reapplies its effect on the owning account. The
    ''' stored position is looked up by manager ID, then by symbol and symbol type, and the handler
    ''' exits silently if either lookup fails. The dialog is initialized from the stored position
    ''' but writes its results into oPosition, so the stored object is untouched unless the user
    ''' presses OK.
    ''' </summary>
    Private Sub moNSManager_OnEditPosition(ByVal oPosition As IPosition, ByVal bHistorical As Boolean) Handles moNSManager.OnEditPosition '2.0.45
        Dim sNativeErrorInfo As String

        sNativeErrorInfo = String.Empty
        Dim oFrm As frmNewPosition = Nothing
        Try
            oFrm = New frmNewPosition
            Dim nPosition As Integer
            Dim nResult As DialogResult
            Dim oAccount As IAccount
            Dim oPositionOld As IPosition
            Dim oPosMgr As IPositionManager

            If bHistorical Then
                oPosMgr = mcolHistPositions.Position(oPosition.ManagerID)
            Else
                oPosMgr = mcolOpenPositions.Position(oPosition.ManagerID)
            End If
            If oPosMgr Is Nothing Then Exit Sub
            oPositionOld = oPosMgr.Position(oPosition.Symbol, oPosition.SymbolType)
            If oPositionOld Is Nothing Then Exit Sub

            ' Brings the incoming object in line with the stored position before it is used as the
            ' scratch copy that GetValues fills.
            oPosition.CopyProperties(oPositionOld)

            oAccount = mcolAccounts.Account(oPositionOld.AccountName)

            oFrm.Initialize(oPositionOld, moOTUtility, moDataManager, bHistorical, True)
            nResult = oFrm.ShowDialog(moNSManager)
            If nResult = DialogResult.OK Then
                oFrm.GetValues(oPosition)

                ' Historical positions affect cash only through RealizedPL. The old value is
                ' backed out of cash, the edits are applied, RealizedPL is rebuilt from the
                ' transactions, and the new value is added back. Example: cash 10,000 with old
                ' RealizedPL 150 becomes 9,850; transactions of -1,000 and +1,200 give RealizedPL
                ' 200, and cash ends at 10,050.
                If bHistorical Then
                    oPosition.CurrentPL = 0
                    oAccount.CurrentCash -= oPositionOld.RealizedPL
                    oPositionOld.CopyProperties(oPosition)
                    ' Reset before summing so the total reflects only the edited transactions;
                    ' with no transactions the realized P/L stays 0.
                    oPositionOld.RealizedPL = 0
                    For nPosition = 0 To oPositionOld.Transactions.Length - 1
                        oPositionOld.RealizedPL += oPositionOld.Transactions(nPosition).dAmount
                    Next
                    UpdateHistoricalPosition(oPositionOld)

                    oAccount.CurrentCash += oPositionOld.RealizedPL
                    UpdateAccount(oAccount, True)
                Else
                    ' The old value must be removed before CopyProperties overwrites the position;
                    ' doing it afterwards would subtract the new value and leave the old one
                    ' counted in the account.
                    RemovePositionValueFromAccount(oPositionOld, oAccount) '2.0.52
                    oPositionOld.CopyProperties(oPosition)
                    ' Recomputes P/L for every position on this underlyer, then publishes the
                    ' update and refreshes the position value before adding it back to the
                    ' account.
                    UpdatePositionsPL(oPositionOld.UnderlyerSymbol, oPositionOld.UnderlyerCountry, oPositionOld.UnderlyerExchange, oPositionOld.UnderlyerSymbolType) '2.0.52
                    UpdateOpenPosition(oPositionOld, CNotificationManager.enuPositionEvent.enuPositionUpdated)

                    moOTUtility.SetFLPositionValue(oPositionOld)
                    AddPositionValueToAccount(oPositionOld, oAccount) '2.0.52
                    UpdateAccount(oAccount, True)
                End If
            End If
        Catch oErr As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrorInfo)
            LogError(oErr, Err.Number, Err.Description, oErr.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorInfo, True) 'V2.1.8
        Finally
            ' Runs on every path, including the early Exit Sub branches above, so the dialog is
            ' released even when the position is not found.
            If Not oFrm Is Nothing Then oFrm.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Closes an open position at a user-confirmed price and time by building a market-on-close
    ''' exit order, marking it executed, and running it through ProcessExit. Nothing happens if the
    ''' manager ID is not among the open positions or the symbol is not in that manager.
    ''' </summary>
    Private Sub moNSManager_OnClosePosition(ByVal sAccountName As String, ByVal sManagerID As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) Handles moNSManager.OnClosePosition '2.0.46
        Dim sNativeErrorInfo As String

        sNativeErrorInfo = String.Empty
        Dim dTimeNow As Date
        Dim dBarDate As Date
        Dim dData As Double
        Dim nBar As Integer
        Dim oDP As CNSDPBase

        Dim oFrm As frmClosePosition
        Dim oResult As DialogResult
        Dim pordDetails As CTypePlaceOrderDetails
        Dim oOrder As IOrder
        Dim oPosMgr As IPositionManager
        Dim oPosition As IPosition
        Dim oPeriod As INSTradePeriodPC
        Dim sMsg As String

        Try
            oFrm = Nothing
            pordDetails = New CTypePlaceOrderDetails
            If mcolOpenPositions.ContainsPosition(sManagerID) Then
                oPosMgr = mcolOpenPositions.Position(sManagerID)
                oPosition = oPosMgr.Position(sSymbol, nSymbolType)
                If Not oPosition Is Nothing Then

                    'Get Default Execution Date
                    If moOTUtility.SimMode Then
                        oDP = moDataManager.GetDP(oPosMgr.Symbol, oPosMgr.Country, oPosMgr.Exchange, oPosMgr.SymbolType, oPosition.Periodicity, oPosition.Compression)
                        If oDP Is Nothing Then
                            sMsg = TL("No data could be loaded for symbol '%1'.", oPosition.Symbol)
                            moNSManager.ShowError(sMsg) '2.0.46
                            Exit Sub
                        End If
                        moDataManager.GetLastBarInfo(oDP, True, nBar, dBarDate, dData)
                        oPeriod = oDP.TradePeriod(oPosition.Periodicity, oPosition.Compression)
                        dTimeNow = oPeriod.SessionClose(dBarDate, oPeriod.SessionNumber(dBarDate))
                    Else
                        dTimeNow = Now
                    End If

                    'Prompt For Costs and Execution Time
                    oFrm = New frmClosePosition
                    oFrm.Initialize(oPosition, dTimeNow)
                    oResult = oFrm.ShowDialog(moNSManager)
                    ' Cancelling the dialog stops here, before trade plans or orders are touched.
                    If oResult <> DialogResult.OK Then Exit Sub

                    If Not moTradePlanManager Is Nothing Then
                        ' The trade plan is unapplied and pending orders are cancelled before the
                        ' exit is created. A failure in either shows its message and abandons the
                        ' close with the position unchanged.
                        If Not (moTradePlanManager.UnapplyTradePlan(oPosMgr.AccountName, oPosMgr.Symbol, oPosMgr.Country, oPosMgr.Exchange, oPosMgr.SymbolType, sMsg)) Then
                            If Not moNSManager Is Nothing Then moNSManager.ShowError(sMsg) '2.0.46
                            Exit Sub
                        End If
                    End If

                    If Not CancelOrders(sAccountName, oPosition.Symbol, oPosition.Country, oPosition.Exchange, oPosition.SymbolType, sMsg) Then
                        If Not moNSManager Is Nothing Then moNSManager.ShowError(sMsg) '2.0.46
                        Exit Sub
                    End If

                    ' With nothing left to close, the position is simply removed and no exit order
                    ' is created.
                    If oPosition.CloseableQuantity = 0 Then '2.0.71
                        RemoveOpenPositionEx(oPosition, True)
                        Exit Sub
                    End If

                    'Create Exiting Order
                    pordDetails.sAccountName = sAccountName
                    ' The order is keyed on the underlyer symbol plus the option contract, so
                    ' option positions exit through their underlyer.
                    pordDetails.sSymbol = oPosition.UnderlyerSymbol '2.0.65
                    pordDetails.OptionContract = oPosition.OptionContract '2.0.65

                    pordDetails.nPeriodicity = oPosition.Periodicity
                    pordDetails.nCompression = oPosition.Compression
                    ' The sign of the closeable quantity picks the side. Example: +300 sells 300,
                    ' and -200 covers 200, since the quantity below is the absolute value.
                    If oPosition.CloseableQuantity > 0 Then
                        pordDetails.nOrderAction = IOrder.enuOrderAction.enuSell
                    Else
                        pordDetails.nOrderAction = IOrder.enuOrderAction.enuCover
                    End If
                    pordDetails.nOrderType = IOrder.enuOrderType.enuMarketClose
                    pordDetails.nOrderTIF = IOrder.enuTimeInForce.enuGTC
                    pordDetails.sOrderRoute = COrderUtils.DefaultRoute
                    pordDetails.fQuantity = Math.Abs(oPosition.CloseableQuantity) '2.0.76

                    ' Writes the dialog's entries into the position; the exit price and exit date
                    ' used below are read from the position after this call.
                    oFrm.GetValues(oPosition)

                    ' Registers this client for ticks on the symbol, then loads the data provider
                    ' again for the position's periodicity and compression, because the order and
                    ' exit need its last bar.
                    moDataManager.NotifyTicks(oPosMgr.Symbol, oPosMgr.Country, oPosMgr.Exchange, oPosMgr.SymbolType, Me)
                    oDP = moDataManager.GetDP(oPosMgr.Symbol, oPosMgr.Country, oPosMgr.Exchange, oPosMgr.SymbolType, oPosition.Periodicity, oPosition.Compression)
                    If oDP Is Nothing Then
                        sMsg = TL("No data could be loaded for symbol '%1'.", oPosition.Symbol)
                        moNSManager.ShowError(sMsg) '2.0.46
                        Exit Sub
                    End If
                    moDataManager.GetLastBarInfo(oDP, True, nBar, dBarDate, dData)

                    oPeriod = oDP.TradePeriod(oPosition.Periodicity, oPosition.Compression)

                    ' An exit time outside the trading session is moved to the next trade date;
                    ' one inside is mapped onto its own trade date.
                    If Not oPeriod.InSession(oPosition.ExitDate) Then
                        oPosition.BarExitDate = oPeriod.NextTradeDate(oPosition.ExitDate)
                    Else
                        oPosition.BarExitDate = oPeriod.MakeTradeDate(oPosition.ExitDate)
                    End If
                    oOrder = CreateOrder(pordDetails, oDP, nBar, dBarDate, dTimeNow)

                    ' The order is created already executed at the user's exit price and date. It
                    ' goes straight to history after ProcessExit without passing through the open
                    ' order list.
                    oOrder.OrderEvent = IOrder.enuOrderEvent.enuOrderExecuted
                    oOrder.LastPrice = oPosition.ExitPrice
                    oOrder.ExecutionPrice = oPosition.ExitPrice
                    oOrder.ExecutionDate = oPosition.ExitDate

                    ProcessExit(oOrder, oDP.ProfitData, oDP, nBar, oPosition.ExitPrice)

                    AddHistOrder(oOrder)
                End If
            End If
        Catch oErr As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrorInfo)
            LogError(oErr, Err.Number, Err.Description, oErr.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorInfo, True) 'V2.1.8
        End Try
    End Sub

    ''' <summary>
    ''' Requests a full close of each open position through CloseEntirePosition. Any message
    ''' returned in sMsg is discarded, so failures are not shown to the user.
    ''' </summary>
    Private Sub moNSManager_OnCloseAllPositions() Handles moNSManager.OnCloseAllPositions '2.0.59
        Dim sNativeErrorInfo As String

        sNativeErrorInfo = String.Empty
        Dim oPosition As IPosition
        Dim sMsg As String

        Try
            For Each oPosition In mcolOpenPositions.Positions
                With oPosition
                    CloseEntirePosition(.AccountName, .UnderlyerSymbol, .UnderlyerCountry, .UnderlyerExchange, .UnderlyerSymbolType, False, sMsg)
                End With
            Next
        Catch oErr As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrorInfo)
            LogError(oErr, Err.Number, Err.Description, oErr.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorInfo, True) 'V2.1.8
        End Try
    End Sub

    ''' <summary>
    ''' Delegates to CloseAllPositionsInAccount; its message output is likewise dropped.
    ''' </summary>
    Private Sub moNSManager_OnCloseAllPositionsByAcct(ByVal sAccountName As String) Handles moNSManager.OnCloseAllPositionsByAcct '2.0.64
        Dim sNativeErrorInfo As String

        sNativeErrorInfo = String.Empty
        Dim sMsg As String

        Try
            CloseAllPositionsInAccount(sAccountName, sMsg)
        Catch oErr As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrorInfo)
            LogError(oErr, Err.Number, Err.Description, oErr.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorInfo, True) 'V2.1.8
        End Try
    End Sub

    ''' <summary>
    ''' Adds the position as historical, matching the third argument of AddPosition used for
    ''' bHistorical elsewhere.
    ''' </summary>
    Private Sub moNSManager_OnHistoricalPositionAdded(ByVal oPosition As ZenveLor.IPosition) Handles moNSManager.OnHistoricalPositionAdded
        Dim sNativeErrorInfo As String

        sNativeErrorInfo = String.Empty
        Try
            AddPosition(oPosition, True, True)
        Catch oErr As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrorInfo)
            LogError(oErr, Err.Number, Err.Description, oErr.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorInfo, True) 'V2.1.8
        End Try
    End Sub

    ''' <summary>
    ''' Removes an open or historical position. When bConfirm is set, removal happens only on a Yes
    ''' answer; otherwise it happens at once through the same calls.
    ''' </summary>
    Private Sub moNSManager_OnPositionRemoved(ByVal oPosition As IPosition, ByVal bHistorical As Boolean, ByVal bConfirm As Boolean) Handles moNSManager.OnPositionRemoved
        Dim sNativeErrorInfo As String

        sNativeErrorInfo = String.Empty
        Try
            If bConfirm Then
                If MsgBox(TL("Are you sure you want to remove the selected position?"), vbYesNo, TL("Confirm Position Removal")) = vbYes Then
                    If bHistorical Then
                        RemoveHistPosition(oPosition, True)
                    Else
                        RemoveOpenPosition(oPosition, True)
                    End If
                End If
            Else
                If bHistorical Then
                    RemoveHistPosition(oPosition, True)
                Else
                    RemoveOpenPosition(oPosition, True)
                End If
            End If
        Catch oErr As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrorInfo)
            LogError(oErr, Err.Number, Err.Description, oErr.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorInfo, True) 'V2.1.8
        End Try
    End Sub

    ''' <summary>
    ''' Replaces a position by removing it and adding it back. Before being re-added it takes the
    ''' periodicity and compression returned by GetCurrentPC, which replace whatever the position
    ''' carried.
    ''' </summary>
    Private Sub moNSManager_OnPositionUpdated(ByVal oPosition As IPosition, ByVal bHistorical As Boolean) Handles moNSManager.OnPositionUpdated
        Dim sNativeErrorInfo As String

        sNativeErrorInfo = String.Empty
        Dim nCompression As Short
        Dim nPeriodicity As enuPeriodicity

        Try
            If bHistorical Then
                RemoveHistPosition(oPosition, True)
            Else
                RemoveOpenPosition(oPosition, True)
            End If

            moOTUtility.GetCurrentPC(nPeriodicity, nCompression)
            oPosition.Periodicity = nPeriodicity
            oPosition.Compression = nCompression

            AddPosition(oPosition, True, bHistorical)
        Catch oErr As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrorInfo)
            LogError(oErr, Err.Number, Err.Description, oErr.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorInfo, True) 'V2.1.8
        End Try
    End Sub

    ''' <summary>
    ''' Opens the symbol's chart only when a trade plan manager exists. An active trade plan's
    ''' periodicity and compression win; otherwise the current ones from moOTUtility are used. If
    ''' both are missing the chart is not replaced.
    ''' </summary>
    Private Sub moNSManager_OnChartSymbol(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) Handles moNSManager.OnChartSymbol '2.0.67
        Dim sNativeErrorInfo As String

        sNativeErrorInfo = String.Empty
        Dim nPeriodicity As enuPeriodicity
        Dim nCompression As Short

        Try
            If Not moTradePlanManager Is Nothing Then
                Dim oTP As ITradePlan = moTradePlanManager.ActiveTradePlan(sAccountName, sSymbol, sCountry, sExchange, nSymbolType)
                If Not oTP Is Nothing Then
                    nPeriodicity = oTP.Periodicity
                    nCompression = oTP.Compression
                ElseIf Not moOTUtility Is Nothing Then
                    moOTUtility.GetCurrentPC(nPeriodicity, nCompression)
                End If

                If Not moOTUtility Is Nothing Then moOTUtility.ReplaceChart(sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression, True)
            End If
        Catch oErr As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrorInfo)
            LogError(oErr, Err.Number, Err.Description, oErr.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorInfo, True) 'V2.1.8
        End Try
    End Sub

    ''' <summary>
    ''' Delegates the equity curve rebuild for the named account.
    ''' </summary>
    Private Sub moNSManager_OnCalculateEquity(ByVal sAccountName As String) Handles moNSManager.OnCalculateEquity
        Dim sNativeErrorInfo As String

        sNativeErrorInfo = String.Empty
        Try
            UpdateEquityCurve(sAccountName)
        Catch oErr As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrorInfo)
            LogError(oErr, Err.Number, Err.Description, oErr.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorInfo, True) 'V2.1.8
        End Try
    End Sub

#End Region

#Region " Notification/Confirmation Form Events "
    ''' <summary>
    ''' Replaces the chart using the periodicity and compression supplied by the event, passing
    ''' False where the position manager's chart request passes True.
    ''' </summary>
    Private Sub moOrderNotifyMgr_OnReplaceChart(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) Handles moNotifyConfirm.OnReplaceChart
        Dim sNativeErrorInfo As String

        sNativeErrorInfo = String.Empty
        Try
            moOTUtility.ReplaceChart(sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression, False)
        Catch oErr As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrorInfo)
            LogError(oErr, Err.Number, Err.Description, oErr.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorInfo, True) 'V2.1.8
        End Try
    End Sub

    ''' <summary>
    ''' Moves an acknowledged notification from the open set to the historical set. The handler acts
    ''' on the stored instance found by account, symbol, country, exchange, symbol type and date,
    ''' not on the argument, and ignores notifications not found under that key.
    ''' </summary>
    Private Sub moNotifyConfirm_OnNotificationAcknowledged(ByVal oNotification As ZenveLor.IOrderNotification) Handles moNotifyConfirm.OnNotificationAcknowledged
        Dim sNativeErrorInfo As String

        sNativeErrorInfo = String.Empty
        Try
            Dim oTempNotification As IOrderNotification

            With oNotification
                If mcolOpenNotifications.ContainsNotification(.AccountName, .Symbol, .Country, .Exchange, .SymbolType, .Date) Then
                    oTempNotification = mcolOpenNotifications.Notification(.AccountName, .Symbol, .Country, .Exchange, .SymbolType, .Date)
                    oTempNotification.Acknowledged = True
                    ' The steps run in a fixed order: out of the data store, the open collection
                    ' and the window, then back into the store, the historical collection and the
                    ' window. The flag passed on the re-added entry differs from the one used on
                    ' removal.
                    moNotificationData.Remove(oTempNotification, False)
                    mcolOpenNotifications.RemoveNotification(.AccountName, .Symbol, .Country, .Exchange, .SymbolType, .Date)
                    moNotifyConfirm.RemoveNotification(oTempNotification, True)
                    moNotificationData.Insert(oTempNotification, True)
                    mcolHistNotifications.AddNotification(oTempNotification)
                    moNotifyConfirm.AddNotification(oTempNotification, False)
                End If
            End With
        Catch oErr As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrorInfo)
            LogError(oErr, Err.Number, Err.Description, oErr.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorInfo, True) 'V2.1.8
        End Try
    End Sub

    ''' <summary>
    ''' Processes an open confirmation as a real execution once the user supplies an execution date
    ''' and price. The order is taken from the open confirmations by number and ignored if absent.
    ''' </summary>
    Private Sub moOrderNotifyMgr_OnSubmitOrder(ByVal sOrderNumber As String) Handles moNotifyConfirm.OnSubmitOrder
        Dim sNativeErrorInfo As String

        sNativeErrorInfo = String.Empty
        Dim dExecDate As Date, nResult As DialogResult, nBar As Integer, dData As Double

        Try
            Dim oDP As CNSDPBase
            Dim oFrm As New frmOrderConfirm
            Dim oOrder As IOrder

            If mcolOpenConfirmations.ContainsOrder(sOrderNumber) Then
                oOrder = mcolOpenConfirmations.Order(sOrderNumber).Clone
                oFrm.Initialize(oOrder.Symbol, oOrder.OrderDate)
                nResult = oFrm.ShowDialog(moNSManager)
                If nResult = DialogResult.OK Then
                    moDataManager.NotifyTicks(oOrder.Symbol, oOrder.Country, oOrder.Exchange, oOrder.SymbolType, Me)
                    oDP = moDataManager.GetDP(oOrder.Symbol, oOrder.Country, oOrder.Exchange, oOrder.SymbolType, oOrder.Periodicity, oOrder.Compression)
                    ' Without a data provider holding at least one record, the user's input is
                    ' dropped and the confirmation stays open.
                    If oDP Is Nothing OrElse oDP.NumRec <= 0 Then
                        moNSManager.ShowError(TL("No data is currently available for '%1' to process open confirmation.", oOrder.Symbol)) '2.0.46
                        Exit Sub
                    End If
                    oFrm.GetValues(oOrder.ExecutionDate, oOrder.ExecutionPrice)

                    ' The bar execution date is the last loaded bar's date, independent of the
                    ' execution date the user entered.
                    moDataManager.GetLastBarInfo(oDP, True, nBar, dExecDate, dData)

                    ' The confirmation moves to history before the order enters the open list, and
                    ' the order is marked submitted so that the entry or exit runs against a
                    ' submitted open order.
                    RemoveOpenConfirmation(oOrder)
                    AddHistConfirmation(oOrder)

                    oOrder.Submitted = True
                    oOrder.BarExecutedDate = dExecDate

                    AddOpenOrder(oOrder)

                    ' Buy and sell short open or add to a position and go through ProcessEntry;
                    ' every other action is treated as an exit.
                    If oOrder.OrderAction = IOrder.enuOrderAction.enuBuy Or oOrder.OrderAction = IOrder.enuOrderAction.enuSellShort Then
                        ProcessEntry(oOrder, oDP.ProfitData, oDP, nBar, oOrder.ExecutionPrice, True)
                    Else
                        ProcessExit(oOrder, oDP.ProfitData, oDP, nBar, oOrder.ExecutionPrice)
                    End If

                    ' After processing, the order is recorded in history and removed from the open
                    ' list, so it stays open only for the duration of the entry or exit.
                    AddHistOrder(oOrder)
                    RemoveOpenOrder(oOrder)

                    UpdatePositionsPL(oOrder.UnderlyerSymbol, oOrder.UnderlyerCountry, oOrder.UnderlyerExchange, oOrder.UnderlyerSymbolType) '2.0.52

                End If
            End If
        Catch oErr As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrorInfo)
            LogError(oErr, Err.Number, Err.Description, oErr.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorInfo, True) 'V2.1.8
        End Try
    End Sub

    ''' <summary>
    ''' Deletes a historical confirmation. Listeners are notified first while the order still
    ''' exists, and then it is removed from the data store and the collection; unknown numbers do
    ''' nothing.
    ''' </summary>
    Private Sub moOrderNotifyMgr_OnDeleteOrderConfirmation(ByVal sOrderNumber As String) Handles moNotifyConfirm.OnDeleteOrderConfirmation
        Dim sNativeErrorInfo As String

        sNativeErrorInfo = String.Empty
        Try
            Dim oOrder As IOrder

            oOrder = mcolHistConfirmations.Order(sOrderNumber)
            If Not oOrder Is Nothing Then
                moNotifyManager.NotifyOrderNotificationEvent(Me.Broker, CNotificationManager.enuOrderNotificationEvent.enuOrderHistoryDeleted, oOrder)
                moConfirmationData.Remove(oOrder, True)
                mcolHistConfirmations.RemoveOrder(sOrderNumber)
            End If
        Catch oErr As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrorInfo)
            LogError(oErr, Err.Number, Err.Description, oErr.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorInfo, True) 'V2.1.8
        End Try
    End Sub

    ''' <summary>
    ''' Deletes a historical notification from the window, the data store and the historical
    ''' collection, in that order. Nothing happens when the key matches no notification.
    ''' </summary>
    Private Sub moOrderNotifyMgr_OnDeleteOrderNotification(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal dDate As Date) Handles moNotifyConfirm.OnDeleteOrderNotification
        Dim sNativeErrorInfo As String

        sNativeErrorInfo = String.Empty
        Try
            Dim oNotification As IOrderNotification

            oNotification = mcolHistNotifications.Notification(sAccountName, sSymbol, sCountry, sExchange, nSymbolType, dDate)
            If Not oNotification Is Nothing Then
                moNotifyConfirm.RemoveNotification(oNotification, False)
                moNotificationData.Remove(oNotification, True)
                mcolHistNotifications.RemoveNotification(sAccountName, sSymbol, sCountry, sExchange, nSymbolType, dDate)
            End If
        Catch oErr As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrorInfo)
            LogError(oErr, Err.Number, Err.Description, oErr.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorInfo, True) 'V2.1.8
        End Try
    End Sub
#End Region

#Region " Utility Functions "
    ''' <summary>
    ''' Sums AllPositionsValue over every open position manager of the account, valued with the
    ''' shared utility and data manager. The function result starts at 0, so an account with no
    ''' managers returns 0.
    ''' </summary>
    Private Function AllPositionsValue(ByVal sAccountName As String) As Double

        Dim osPositions As List(Of IPositionManager)
        Dim oPosition As IPositionManager

        osPositions = mcolOpenPositions.PositionsByAccount(sAccountName)
        For Each oPosition In osPositions
            AllPositionsValue += oPosition.AllPositionsValue(moOTUtility, moDataManager)
        Next

    End Function

    ''' <summary>
    ''' Same accumulation as AllPositionsValue, restricted to each manager's long side.
    ''' </summary>
    Private Function LongPositionsValue(ByVal sAccountName As String) As Double

        Dim osPositions As List(Of IPositionManager)
        Dim oPosition As IPositionManager

        osPositions = mcolOpenPositions.PositionsByAccount(sAccountName)
        For Each oPosition In osPositions
            LongPositionsValue += oPosition.LongPositionsValue(moOTUtility, moDataManager)
        Next

    End Function

    ''' <summary>
    ''' Same accumulation, restricted to each manager's short side.
    ''' </summary>
    Private Function ShortPositionsValue(ByVal sAccountName As String) As Double

        Dim osPositions As List(Of IPositionManager)
        Dim oPosition As IPositionManager

        osPositions = mcolOpenPositions.PositionsByAccount(sAccountName)
        For Each oPosition In osPositions
            ShortPositionsValue += oPosition.ShortPositionsValue(moOTUtility, moDataManager)
        Next

    End Function

    ''' <summary>
    ''' True when any account holds an open order on the underlyer or an open position on the
    ''' symbol; each account is checked in turn, and with no accounts the result is False.
    ''' </summary>
    Private Function CurrentlyOpen(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As Boolean
        For Each oAcct As IAccount In mcolAccounts.Accounts
            If mcolOpenOrders.ContainsOrdersByUnderlyer(oAcct.AccountName, sSymbol, sCountry, sExchange, nSymbolType) Then Return True '2.0.73
            If mcolOpenPositions.ContainsPosition(oAcct.AccountName, sSymbol, sCountry, sExchange, nSymbolType) Then '2.0.73
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Creates accounts from the portfolio database's Account Information table. Rows whose names
    ''' are already loaded are skipped, so running the import twice adds nothing new.
    ''' </summary>
    Private Sub ImportAccountsPortfolio(ByVal oPortfolioDB As dao.Database)
        Dim rs As dao.Recordset
        Dim sSQL As String
        Dim sAcctName As String
        Dim oAcct As IAccount
        Dim oComms As ICommissions

        ' UCase on both sides makes the LabMode exclusion case-insensitive.
        sSQL = "Select * From [Account Information]" & _
                " Where UCase([Account Name]) <> '" & "LabMode".ToUpper & "'"

        rs = oPortfolioDB.OpenRecordset(sSQL, dao.RecordsetTypeEnum.dbOpenForwardOnly)

        Do While Not rs.EOF

            sAcctName = CStr(ScreenForNull(rs.Fields("Account Name").Value, ""))
            ' Names containing the Lab Mode suffix, in any letter case, are rejected with a
            ' message and not imported.
            If InStr(sAcctName, " (Lab Mode)", CompareMethod.Text) > 0 Then
                MsgBox(TL("Could not import account: '%1'.", sAcctName), vbInformation, TL("Invalid Account Name"))
            Else
                If Not mcolAccounts.ContainsAccount(sAcctName) Then

                    oAcct = New CAccount

                    oAcct.AccountName = sAcctName
                    oAcct.AccountNumber = sAcctName
                    ' The stored margin is a percentage scaled to a fraction. Example: 50 becomes
                    ' 0.5, and a null field becomes 0.
                    oAcct.Margin = CDbl(ScreenForNull(rs.Fields("Margin Percent").Value, 0)) / 100

                    oAcct.TaxType = IAccount.enuTaxType.enuTaxable
                    oComms = InitializeCommissions()
                    oAcct.Commissions.SetCommissions(oComms)

                    ImportAccountTotals(oAcct, oPortfolioDB)

                    ' A null or empty name still reaches this point through ScreenForNull, but
                    ' only non-empty names are stored, registered and announced to listeners.
                    If oAcct.AccountName.Length > 0 Then
                        moAccountData.Add(oAcct)
                        mcolAccounts.AddAccount(oAcct.AccountName, oAcct)
                        moNotifyManager.NotifyAccountEvent(Broker, CNotificationManager.enuAccountEvent.enuAccountAdded, oAcct)
                    End If
                End If
            End If
            ' Advances on every branch, including rejected and duplicate names, so the
            ' forward-only loop always ends at EOF.
            rs.MoveNext()
        Loop
        rs.Close()
    End Sub

#End Region

End Class
