Imports ZenveLor
Imports VelnoMex
Imports VTBrokerageUI110
Imports SyvaNo

Partial Public Class CPaperClient
    Implements IBrokerClient, IOTDataNotifyTicks, INSAnalyzeNotify

    'Storage collections...

    'Our classes...


#Region " Broker UI Support "


    ' IMPORTANT NOTE: These functions are only used when 'PaperClient' is TRUE!!!


#Region " Account Update Support "

    Private Sub UpdateAccount(ByVal oAccount As IAccount, ByVal bForceDBUpdate As Boolean)

        ' The snapshot must be taken before the With block changes anything. Otherwise
        ' CompareTo below would compare the account with itself and never see a change.
        Dim oOldAccountInfo As IAccount = oAccount.Clone

        With oAccount

            'Update total positions value and current equity / current buying power...
            .LongPositionsValue = LongPositionsValue(.AccountName)
            .ShortPositionsValue = ShortPositionsValue(.AccountName)

            'Current total management...
            .TotalPositionsValue = Math.Abs(.LongPositionsValue) + Math.Abs(.ShortPositionsValue)
            .CurrentEquity = .CurrentCash + .LongPositionsValue + .ShortPositionsValue

            'Calculate current BP (position based)...
            If .Margin > 0 And .CurrentEquity > 0 Then 'Margin based account...
                ' Equity is scaled by Margin, which is only used when both Margin and equity
                ' are above zero, so there is no division by zero. Worked example: equity
                ' 10000, Margin 0.5, long 4000, short 0 gives 20000 - 4000 = 16000.
                .CurrentBP = (.CurrentEquity / .Margin) - (.LongPositionsValue - .ShortPositionsValue)
            Else 'Cash account...
                ' Used for cash accounts and for any account whose equity is zero or negative.
                ' Example: equity 10000, long 4000, short 0 gives 6000.
                .CurrentBP = (.CurrentEquity - (.LongPositionsValue - .ShortPositionsValue))
            End If

        End With

        'Add account to our collection...
        mcolAccounts.Account(oAccount.AccountName) = oAccount

        'The account was updated...resave it to the DB & notify everyone as needed...
        If Not (oAccount.CompareTo(oOldAccountInfo) = 0) Or bForceDBUpdate = True Then
            ' The account is saved and a notification sent only when a recalculated value
            ' differs from the snapshot, or when the caller forces it.
            moAccountData.Update(oAccount)
            moNotifyManager.NotifyAccountEvent(Broker, CNotificationManager.enuAccountEvent.enuAccountUpdated, oAccount)
        End If
    End Sub

    Private Sub moNSManager_OnAccountAdd() Handles moNSManager.OnAccountAdd

        Dim sMsg As String = String.Empty

        Try

            Dim frmA As New frmAccountSetup
            Dim oAccount As IAccount
            Dim asAccounts() As String
            Dim asAccountNumber() As String
            Dim nCount As Integer
            Dim eResult As System.Windows.Forms.DialogResult

            'Get a list of the broker accounts...
            asAccounts = Nothing
            asAccountNumber = Nothing
            ' Both arrays grow by one slot per account and stay Nothing when no accounts
            ' exist. Index n in one array matches index n in the other.
            For Each oAccount In mcolAccounts.Accounts
                'Copy our account list into our string array...
                ReDim Preserve asAccounts(nCount)
                ReDim Preserve asAccountNumber(nCount)
                asAccounts(nCount) = oAccount.AccountName
                asAccountNumber(nCount) = oAccount.AccountNumber
                nCount = nCount + 1
            Next oAccount
            frmA.Initialize(asAccounts, asAccountNumber, Nothing, False)
            eResult = frmA.ShowDialog(moNSManager)
            ' vbOK and DialogResult.OK have the same value, so this compares as the dialog's
            ' OK result.
            If eResult = vbOK Then

                'Create a new account...
                oAccount = New CAccount

                'Get user input values...
                frmA.GetValues(oAccount)

                '******************************************
                'Seamless PaperTrade support...

                'Add an initial opening balance transaction for this account...
                oAccount.CurrentCash = oAccount.OpeningBalance
                ' This must be the first transaction. The transaction handlers treat index 0
                ' as the opening balance and read its date.
                oAccount.AddTransaction(Now, IAccount.enuTransactionType.enuDeposit, oAccount.OpeningBalance, "Opening balance")

                '******************************************

                'Add the account to our database...
                moAccountData.Add(oAccount)

                'Add to our Account collection...
                mcolAccounts.AddAccount(oAccount.AccountName, oAccount)

                moNotifyManager.NotifyAccountEvent(Broker, CNotificationManager.enuAccountEvent.enuAccountAdded, oAccount)

            End If

        Catch oEx As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sMsg)
            'If we have an exception...log it...
            modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, True)
        End Try

    End Sub

    Private Sub moNSManager_OnAccountUpdate(ByVal sAccountName As String) Handles moNSManager.OnAccountUpdate

        Dim sMsg As String = String.Empty

        Try

            Dim frmA As New frmAccountSetup
            Dim oAccount As IAccount
            Dim eResult As System.Windows.Forms.DialogResult

            ' GetValues below writes straight into the stored account before UpdateAccount
            ' takes its snapshot. For this reason the update is forced, since user edits alone
            ' would not show up as a difference.
            oAccount = mcolAccounts.Account(sAccountName)
            'Load the account for maintenance...
            frmA.Initialize(Nothing, Nothing, oAccount, False)
            eResult = frmA.ShowDialog(moNSManager)
            If eResult = vbOK Then

                'Get user input values...
                frmA.GetValues(oAccount)

                'Update the account...
                UpdateAccount(oAccount, True)

            End If

        Catch oEx As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sMsg)
            'If we have an exception...log it...
            modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, True)
        End Try

    End Sub

    Private Sub moNSManager_OnAccountChanged(ByVal sAccountName As String) Handles moNSManager.OnAccountChanged
        Dim sMsg As String = String.Empty

        Try

            Dim oAccount As IAccount
            Dim oIni As CIni

            For Each oAccount In mcolAccounts.Accounts

                ' Names are matched case-insensitively and only the first match is used.
                If StrComp(oAccount.AccountName, sAccountName, CompareMethod.Text) = 0 Then
                    ' if we are connected save the current default broker account to the database Settings table  
                    If mbConnected = True Then
                        oIni = New CIni(CDBUtils.BrokerageDBPath(), CDBUtils.INITableName())
                        oIni.SaveData("Paper", INI_ITEM_DEFAULT_ACCOUNT, oAccount.AccountName) ' save the account name
                        oIni.Dispose()
                    End If
                    'Notify the account manager...also causes the BP label to update on the order ticket..
                    moNotifyManager.NotifyAccountEvent(Broker, CNotificationManager.enuAccountEvent.enuAccountUpdated, oAccount)
                    SetDefaultAccount(sAccountName)
                    Exit For
                End If

            Next oAccount

        Catch oEx As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sMsg)
            'If we have an exception...log it...
            modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, True)
        End Try
    End Sub

    Private Sub moNSManager_OnAccountRemove(ByVal sAccountName As String) Handles moNSManager.OnAccountRemove
        Dim sMsg As String = String.Empty

        Try

            Dim sResp As String
            'Remove the account...
            DeleteAccount(sAccountName, sResp)

        Catch oEx As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sMsg)
            'If we have an exception...log it...
            modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, True)
        End Try

    End Sub

    Private Sub moNSManager_OnAccountImport(ByVal sAccountName As String) Handles moNSManager.OnAccountImport

        Dim sMsg As String = String.Empty

        Try

            Dim sResp As String
            'Load the transactions...
            ImportTransactions(sAccountName, sResp)

        Catch oEx As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sMsg)
            'If we have an exception...log it...
            modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, True)
        End Try
    End Sub

    Private Sub moNSManager_OnTransactionAdd(ByVal sAccountName As String) Handles moNSManager.OnTransactionAdd

        Dim sMsg As String = String.Empty

        Try

            Dim frmC As frmCash
            Dim eResult As System.Windows.Forms.DialogResult
            Dim oAccount As IAccount
            Dim typTrans As IAccount.TypeAccountTransaction

            frmC = New frmCash
            'Confirm the account is valid...
            If mcolAccounts.ContainsAccount(sAccountName) Then
                oAccount = mcolAccounts.Account(sAccountName)
                ' Transaction 0 always exists here because account creation records the
                ' opening balance as the first transaction. Its date is passed as the form's
                ' base date.
                frmC.Initialize(Nothing, oAccount.CurrentCash, False, False, oAccount.Transactions(0).dTransDate)
                eResult = frmC.ShowDialog(moNSManager)
                If eResult = Windows.Forms.DialogResult.OK Then
                    frmC.GetValues(typTrans)

                    '************************************************
                    'PAPERTRADE:Adjust our current 'bank balance' for our new transaction type...
                    Select Case typTrans.nTransType
                        Case IAccount.enuTransactionType.enuDeposit
                            ' Deposits add to cash, while withdrawals and debits subtract.
                            ' Other transaction types are recorded without changing cash.
                            oAccount.CurrentCash += typTrans.dAmount
                        Case IAccount.enuTransactionType.enuWithdrawal, IAccount.enuTransactionType.enuFee
                            oAccount.CurrentCash -= typTrans.dAmount
                    End Select
                    'PAPERTRADE:Add the transaction...
                    oAccount.AddTransaction(typTrans.dTransDate, typTrans.nTransType, typTrans.dAmount, typTrans.sMemo)
                    '************************************************

                    UpdateAccount(oAccount, False)

                End If
            End If

        Catch oEx As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sMsg)
            'If we have an exception...log it...
            modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, True)
        End Try

    End Sub

    Private Sub moNSManager_OnTransactionDelete(ByVal sAccountName As String, ByVal nTransactionNumber As Integer) Handles moNSManager.OnTransactionDelete

        Dim sMsg As String = String.Empty

        Try

            Dim oAccount As IAccount
            If mcolAccounts.ContainsAccount(sAccountName) Then
                oAccount = mcolAccounts.Account(sAccountName)
                '************************************************
                'PAPERTRADE:Adjust our current 'bank balance' accordingly...
                Select Case oAccount.Transactions(nTransactionNumber).nTransType
                    Case IAccount.enuTransactionType.enuDeposit
                        ' This reverses the effect the transaction had when it was added, e.g.
                        ' deleting a 500 deposit lowers cash by 500. It must run before
                        ' DeleteTransaction, which removes the values it reads.
                        oAccount.CurrentCash -= oAccount.Transactions(nTransactionNumber).dAmount
                    Case IAccount.enuTransactionType.enuWithdrawal, IAccount.enuTransactionType.enuFee
                        oAccount.CurrentCash += oAccount.Transactions(nTransactionNumber).dAmount
                End Select
                'PAPERTRADE:Remove the appropriate transaction information...
                oAccount.DeleteTransaction(nTransactionNumber)

                UpdateAccount(oAccount, False)

            End If

        Catch oEx As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sMsg)
            'If we have an exception...log it...
            modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, True)
        End Try

    End Sub

    Private Sub moNSManager_OnTransactionEdit(ByVal sAccountName As String, ByVal nTransactionNumber As Integer) Handles moNSManager.OnTransactionEdit

        Dim sMsg As String = String.Empty

        Try

            Dim frmC As frmCash
            Dim eResult As System.Windows.Forms.DialogResult
            Dim oAccount As IAccount
            Dim dBaseDate As Date
            Dim bIsInitalTransaction As Boolean
            Dim typTrans As IAccount.TypeAccountTransaction

            frmC = New frmCash
            'Confirm the account is valid...
            If mcolAccounts.ContainsAccount(sAccountName) Then
                oAccount = mcolAccounts.Account(sAccountName)
                ' Transaction 0 is always the opening balance that account creation adds
                ' first.
                bIsInitalTransaction = (nTransactionNumber = 0)
                'Set the date minimum on the transaction to be the date of the
                'NEXT transaction (if user changes type/amount their BP will never be below 0)...
                'Set the minimum date on the initial transaction to today (since changes will
                'result in current BP being incorrect) (this also stops the initial transaction date
                'from being future dated)...
                If bIsInitalTransaction = True Then
                    ' For the opening balance, the base date is the date of transaction 1, or
                    ' Now when it is the only transaction. For any later transaction it is the
                    ' opening balance's date.
                    If oAccount.NumTransactions > 1 Then
                        dBaseDate = oAccount.Transactions(1).dTransDate
                    Else
                        dBaseDate = Now
                    End If
                Else
                    dBaseDate = oAccount.Transactions(0).dTransDate
                End If
                frmC.Initialize(oAccount.Transactions(nTransactionNumber), oAccount.CurrentCash, True, bIsInitalTransaction, dBaseDate)
                eResult = frmC.ShowDialog(moNSManager)
                If eResult = Windows.Forms.DialogResult.OK Then
                    frmC.GetValues(typTrans)

                    '************************************************
                    'PAPERTRADE: Adjust our opening balance if this is the first transaction...
                    If nTransactionNumber = 0 Then
                        ' Transaction 0 is the opening-balance record, so OpeningBalance is
                        ' kept equal to its amount whatever type the user now gives it.
                        oAccount.OpeningBalance = typTrans.dAmount
                    End If
                    'Adjust our current 'bank balance' for our new transaction type...
                    Select Case typTrans.nTransType
                        ' The new amount is applied here and the old one is backed out below,
                        ' so the order of the two blocks does not change the result. Only
                        ' Deposit, Withdrawal and Debit move cash; any other type leaves it as
                        ' it is on both sides.
                        Case IAccount.enuTransactionType.enuDeposit
                            oAccount.CurrentCash += typTrans.dAmount
                        Case IAccount.enuTransactionType.enuWithdrawal, IAccount.enuTransactionType.enuFee
                            oAccount.CurrentCash -= typTrans.dAmount
                    End Select

                    'Revert the old transaction amounts before committing the new values...
                    With oAccount.Transactions(nTransactionNumber)
                        Select Case .nTransType
                            Case IAccount.enuTransactionType.enuDeposit
                                oAccount.CurrentCash -= .dAmount
                            Case IAccount.enuTransactionType.enuWithdrawal, IAccount.enuTransactionType.enuFee
                                oAccount.CurrentCash += .dAmount
                        End Select
                    End With
                    'PAPERTRADE:Update the transaction...
                    oAccount.EditTransaction(nTransactionNumber, typTrans.dTransDate, typTrans.nTransType, typTrans.dAmount, typTrans.sMemo)
                    '************************************************

                    UpdateAccount(oAccount, True)

                End If
            End If

        Catch oEx As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sMsg)
            'If we have an exception...log it...
            modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, True)
        End Try

    End Sub

    Private Sub moNSManager_OnCancelAllOrdersByAcct(ByVal sAccountName As String) Handles moNSManager.OnCancelAllOrdersByAcct
        Dim sMsg As String = String.Empty

        Try

            Dim oOrders As List(Of IOrder)
            Dim oOrder As IOrder
            Dim sErrorMsg As String
            oOrders = mcolOpenOrders.OrdersByAccount(sAccountName)
            For Each oOrder In oOrders
                ' The order is marked as asked to cancel; CancelOrder then cancels it and moves
                ' it to the history.
                oOrder.OrderEvent = IOrder.enuOrderEvent.enuOrderPendingCancel
                CancelOrder(oOrder.OrderNumber, sErrorMsg)
            Next oOrder

        Catch oEx As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sMsg)
            'If we have an exception...log it...
            modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, True)
        End Try
    End Sub

    Private Sub moNSManager_OnPlaceOrder(ByVal sAccountName As String) Handles moNSManager.OnPlaceOrder
        Dim sMsg As String = String.Empty

        Try

            Dim bOption As Boolean, dtExpDate As Date, dStrike As Single, sMessage As String
            Dim oItem As IOptionable, oContract As IOptionContract
            Dim oOrder As IOrder, sBuildSymbol As String
            Dim typPODetails As New CTypePlaceOrderDetails
            Dim sErrorMsg As String, oResultSymbol As ZenveLor.INSSymbol = Nothing
            Dim eResult As System.Windows.Forms.DialogResult
            Dim frmOrd As New frmOrderSetup
            oOrder = New COrder
            oOrder.AccountName = sAccountName
            frmOrd.Initialize(oOrder, OrderSupport(), False, False, True)
            eResult = frmOrd.ShowDialog(moNSManager)
            If eResult = vbOK Then
                frmOrd.GetValues(oOrder)
                Dim nPeriodicity As enuPeriodicity, nCompression As Short
                Dim oTriadSymbol As ZenveLor.INSSymbol
                'Check to ensure that the symbol in question actually exists...
                moOTUtility.GetSymbolInfo(oOrder.Symbol, Me.Country, oTriadSymbol)
                If oTriadSymbol Is Nothing = False Then 'Valid symbol... 
                    'Get the current charting period...
                    moOTUtility.GetCurrentPC(nPeriodicity, nCompression)
                    'Add continued values...
                    oOrder.Country = oTriadSymbol.Country
                    oOrder.Exchange = oTriadSymbol.Exchange
                    oOrder.SymbolType = oTriadSymbol.SymbolType
                    oOrder.Periodicity = nPeriodicity
                    oOrder.Compression = nCompression
                    oOrder.Token = ""
                    'Now check if we successfully got option structure from the symbol info...
                    If oTriadSymbol.SymbolType = enuSymbolType.enuSymbolTypeOption Then
                        'Determine if we managed to parse our option symbol...
                        If ParseOptionSymbol(oTriadSymbol.Symbol, bOption, sBuildSymbol, dtExpDate, dStrike) = True Then
                            'Get the security stock symbol info...
                            moOTUtility.GetSymbolInfo(sBuildSymbol, Me.Country, oResultSymbol)
                            If Not oResultSymbol Is Nothing Then
                                'Now get the optionable object that represents our 'option chain'...
                                oItem = goOptionsDataManager.LoadOptionable _
                                        (oResultSymbol.Symbol, _
                                         oResultSymbol.Country, _
                                         oResultSymbol.Exchange, _
                                         oResultSymbol.SymbolType)
                                'Confirm that we successfully got our chain...
                                If Not (oItem Is Nothing) Then
                                    'Build our OSI option symbol for lookups...
                                    sMessage = BuildOptionSymbolOSI(bOption, sBuildSymbol, dtExpDate, dStrike)
                                    'Get the corresponding optioncontract object from the chain to use for placing our option order...
                                    oContract = oItem.GetOptionContract(sMessage)
                                    'Valid result?
                                    If oContract Is Nothing = False Then
                                        typPODetails.OptionContract = oContract.Contract
                                    End If
                                End If
                            End If
                        End If
                        'Now check if we were successful getting our contract...
                        If typPODetails.OptionContract Is Nothing = True Then
                            'ooooops..no go..
                            If moNSManager Is Nothing = False Then
                                moNSManager.ShowError(TL("Information for option symbol '%1' could not be found, ensure option is in chain.", oOrder.Symbol))
                            End If
                            'Get out of here...
                            Exit Sub
                        ElseIf oOrder.Quantity Mod typPODetails.OptionContract.Unit <> 0 Then
                            'Ensure the user is dealing in 'lots' when trading options...
                            If moNSManager Is Nothing = False Then
                                moNSManager.ShowError(TL("You must trade in lot sizes of (%1) to trade options.", typPODetails.OptionContract.Unit))
                            End If
                            'Get out of here...
                            Exit Sub
                        Else
                            'Assign our options structures...
                            typPODetails.sSymbol = oResultSymbol.Symbol
                        End If
                    Else
                        typPODetails.sSymbol = oOrder.Symbol
                    End If
                    'Get the balance of the trade-ticket information for our new order...
                    typPODetails.sAccountName = oOrder.AccountName
                    typPODetails.nPeriodicity = oOrder.Periodicity
                    typPODetails.nCompression = oOrder.Compression
                    typPODetails.nOrderAction = oOrder.OrderAction
                    typPODetails.nOrderType = oOrder.OrderType
                    typPODetails.nOrderTIF = oOrder.TimeInForce
                    typPODetails.sOrderRoute = oOrder.Route
                    typPODetails.dStopPrice = oOrder.StopPrice
                    typPODetails.dLimitPrice = oOrder.LimitPrice
                    typPODetails.fQuantity = oOrder.Quantity
                    'FORWARD ORDER FOR PROCESSING...
                    If PlaceOrder(typPODetails, sErrorMsg, Nothing) = False Then
                        If moNSManager Is Nothing = False Then
                            moNSManager.ShowError(TL("Order could not be place for the following reason: '%1'", sErrorMsg))
                        End If
                    End If
                Else

                    If moNSManager Is Nothing = False Then
                        moNSManager.ShowError(TL("The entered symbol '%1' could not be found.", oOrder.Symbol))
                    End If

                End If
            End If
        Catch oEx As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sMsg)
            'If we have an exception...log it...
            modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, True)
        End Try
    End Sub

    Private Sub moNSManager_OnEditOrder(ByVal sOrderNumber As String) Handles moNSManager.OnEditOrder
        '****************
        ' EDIT THE ORDER
        '****************
        Dim sMsg As String = String.Empty

        Try

            Dim frmOrd As New frmOrderSetup, eResult As Windows.Forms.DialogResult
            Dim oOrder As IOrder, oQueue As CNSDPBase, nIdx As Integer
            ' The order may have left the open collection while the handler was waiting, so
            ' the handler returns without a message.
            If mcolOpenOrders.ContainsOrder(sOrderNumber) = False Then Exit Sub
            oOrder = mcolOpenOrders.Order(sOrderNumber)
            frmOrd.Initialize(oOrder, OrderSupport(), True, False, False)
            eResult = frmOrd.ShowDialog(moNSManager)
            If eResult = vbOK Then
                ' GetValues edits the stored order object in place.
                frmOrd.GetValues(oOrder)
                'call into our sub to process our order type logic! ...then resort to update the UI...
                If SetOrder(oOrder, oQueue, nIdx, False) = True Then
                    EditOrder(oOrder)
                    ProcessOrder(oOrder, oQueue, nIdx, Now)
                    ' P&L is refreshed by the underlyer, so an option order refreshes
                    ' positions on its underlying symbol.
                    UpdatePositionsPL(oOrder.UnderlyerSymbol, oOrder.UnderlyerCountry, oOrder.UnderlyerExchange, oOrder.UnderlyerSymbolType)
                End If
            End If
        Catch oEx As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sMsg)
            'If we have an exception...log it...
            modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, True)
        End Try
    End Sub

    Private Sub moNSManager_OnCancelOrder(ByVal sOrderNumber As String) Handles moNSManager.OnCancelOrder
        '*****************
        ' CANCEL AN ORDER
        '*****************
        Dim sMsg As String = String.Empty

        Try

            Dim oOrder As IOrder, sErrorMsg As String
            If mcolOpenOrders.ContainsOrder(sOrderNumber) = True Then
                oOrder = mcolOpenOrders.Order(sOrderNumber)
                ' Only open orders can be cancelled. Unknown numbers are ignored.
                oOrder.OrderEvent = IOrder.enuOrderEvent.enuOrderPendingCancel
                CancelOrder(sOrderNumber, sErrorMsg)
            End If
        Catch oEx As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sMsg)
            'If we have an exception...log it...
            modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, True)
        End Try
    End Sub

    Private Sub moNSManager_OnDeleteOrder(ByVal sOrderNumber As String) Handles moNSManager.OnDeleteOrder

        Dim sMsg As String = String.Empty

        Try

            Dim oOrder As IOrder
            ' Only historical orders are deleted here. The check below covers a number that is
            ' not found.
            oOrder = mcolHistOrders.Order(sOrderNumber)
            If oOrder Is Nothing = False Then
                ' The order is removed from the database before the collection, and the
                ' removed object is passed to the notification.
                moOrderData.Remove(oOrder, True)
                mcolHistOrders.RemoveOrder(oOrder.OrderNumber)
                moNotifyManager.NotifyOrderEvent(Broker, CNotificationManager.enuOrderEvent.enuOrderHistoryDeleted, oOrder)
            End If

        Catch oEx As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sMsg)
            'If we have an exception...log it...
            modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, True)
        End Try

    End Sub

    Private Sub moNSManager_OnOpenPosition(ByVal sAccountName As String, ByVal bHistorical As Boolean) Handles moNSManager.OnOpenPosition

        Dim sMsg As String = String.Empty

        Dim frmN As frmNewPosition
        Dim dtDate As Date, dLast As Double, nIdx As Integer
        Dim nCompression As Short, nPeriodicityEnum As ZenveLor.enuPeriodicity

        Try

            frmN = New frmNewPosition
            Dim eResult As Windows.Forms.DialogResult
            Dim oData As CNSDPBase
            Dim oPosition As IPosition = New CPosition
            'Get the input for a new position...
            'Attempt to get the account name based on the currently selected account filter...
            If mcolAccounts.ContainsAccount(sAccountName) Then
                oPosition.AccountName = sAccountName
            Else
                Exit Sub
            End If
            ' This is set before Initialize so the form is set up for paper trading.
            frmN.PaperClient = True
            frmN.Initialize(oPosition, moOTUtility, moDataManager, bHistorical, False)
            eResult = frmN.ShowDialog(moNSManager)
            If eResult = vbOK Then
                frmN.GetValues(oPosition)

                ' A live position takes its price and date from the last bar of the current
                ' chart period. A historical one keeps the values entered in the form.
                If bHistorical = False Then
                    'Now get the current symbols OHLC data to determine the latest available
                    'price and date to use for our paper trade position...
                    'First get the current charting period...
                    moOTUtility.GetCurrentPC(nPeriodicityEnum, nCompression)
                    oPosition.Periodicity = nPeriodicityEnum
                    oPosition.Compression = nCompression
                    oData = moDataManager.GetDP(oPosition.Symbol, oPosition.Country, oPosition.Exchange, oPosition.SymbolType, oPosition.Periodicity, oPosition.Compression)

                    ' If no bars are loaded, LastPrice and ExitDate stay as the form set them,
                    ' and the entry-date check is skipped.
                    If oData Is Nothing = False AndAlso oData.NumRec > 0 Then
                        'Get the last bar info for our symbol...
                        Call moDataManager.GetLastBarInfo(oData, True, nIdx, dtDate, dLast)
                        'Set our position exit price and date from our symbols current close...
                        oPosition.LastPrice = dLast
                        oPosition.ExitDate = dtDate
                        ' An entry dated after the last loaded bar is rejected before anything
                        ' is added.
                        If oPosition.EntryDate > dtDate Then
                            MsgBox(TL("The entry date you entered is past the end of the loaded data!"), MsgBoxStyle.OkOnly, TL("Open Position Failure"))
                            frmN = Nothing
                            Exit Sub
                        End If
                    End If
                End If

                With oPosition
                    'Ensure we do not already have an open position
                    'for this account...
                    If mcolOpenPositions.ContainsPosition(.AccountName, .Symbol, .Country, .Exchange, .SymbolType) = False Then
                        AddPosition(oPosition, True, bHistorical)
                    Else
                        MsgBox(TL("An open position for '%1' already exists, please close existing open position first.", .Symbol), MsgBoxStyle.OkOnly, TL("Open Position Failure"))
                    End If
                End With
            End If

        Catch oEx As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sMsg)
            'If we have an exception...log it...
            modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, True)
        End Try
    End Sub

#End Region

#End Region

End Class
