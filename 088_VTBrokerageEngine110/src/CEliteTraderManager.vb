' Sends a trading account's orders and positions to a strategy server through the shared
' goStrategyRunnerAPI object, and reconciles what that server holds against the broker's open
' positions and live orders. Callers turn broker IOrder and IPosition objects into PublisherOrder
' and PublisherPosition objects and wrap them in a CEliteThreadMessage. Each message then either
' runs at once through ExecuteEliteMethod or goes into a queue that the thread started in the
' constructor drains in arrival order. The queue is shared between callers and that thread under
' one lock. Server failures are appended to an error text under a second lock;
' PublishSystemStarted clears that text and PublishSystemFinished reports it. LoadEliteStrategies
' has to run before GetEnabledEliteAccounts, whose account-to-strategy list Connect consumes, and
' Shutdown stops the thread before disconnecting.
Option Strict Off
Option Explicit On

Imports System.Threading
Imports System.Text
Imports System.Windows.Forms
Imports TELDAREL
Imports ZenveLor
Imports VelnoMex
Imports SyvaNo
Imports StrategyRunner

Friend Class CEliteTraderManager
    ''' <summary>
    ''' Only presizes the queue; the Queue grows past this many pending messages if producers
    ''' outpace the worker thread.
    ''' </summary>
    Private Const INITIALQUEUECAPACITY As Integer = 1000

    ''' <summary>
    ''' Selects which server call ExecuteEliteMethod makes for a message. Each CEliteThreadMessage
    ''' constructor overload sets its own value, so the method always matches the fields that
    ''' overload filled.
    ''' </summary>
    Friend Enum enuEliteTraderMethod
        enuVerifyOpenPositions = 0
        enuSaveOrder = 1
        enuSavePosition = 2
        enuSaveOrderAndPosition = 3
    End Enum

    ''' <summary>
    ''' One unit of work for ExecuteEliteMethod. The constructor overload chosen decides nMethod,
    ''' and fields that overload does not assign keep their defaults (Nothing, False or 0). For that
    ''' reason ExecuteEliteMethod reads only the fields that belong to the message's method.
    ''' </summary>
    Private Class CEliteThreadMessage
        Friend nMethod As enuEliteTraderMethod

        Friend sBroker As String
        Friend sAccount As String
        Friend nStrategyID As Integer

        Friend oOrder As PublisherOrder
        ''' <summary>
        ''' True when the broker held an active position in the order's symbol at the moment
        ''' SaveEliteTraderOrder built the message.
        ''' </summary>
        Friend bOpenPosition As Boolean
        ''' <summary>
        ''' Account equity captured when the message was built, not when it is sent; it is 0 for
        ''' messages built in Connect.
        ''' </summary>
        Friend dCurrentEquity As Double

        Friend oPosition As PublisherPosition

        ''' <summary>
        ''' Broker-side snapshot sent to the server for comparison; set only by the reconciliation
        ''' overload.
        ''' </summary>
        Friend oOpenPositions As List(Of PublisherPosition)
        Friend oLiveOrders As List(Of PublisherOrder)

        ''' <summary>
        ''' Kept on the message so the worker thread can later pass it as the historical flag, and
        ''' its negation as the notify flag, to ExecuteEliteMethod.
        ''' </summary>
        Friend bHistorical As Boolean

        ''' <summary>
        ''' Single-order message; ExecuteEliteMethod publishes oOrder alone.
        ''' </summary>
        Friend Sub New(ByVal sBroker As String, ByVal sAccount As String, ByVal nStrategyID As Integer, ByVal oOrder As PublisherOrder, ByVal bOpenPosition As Boolean, ByVal dCurrentEquity As Double, ByVal bHistorical As Boolean)
            nMethod = enuEliteTraderMethod.enuSaveOrder
            Me.sBroker = sBroker
            Me.sAccount = sAccount
            Me.nStrategyID = nStrategyID
            Me.oOrder = oOrder
            Me.bOpenPosition = bOpenPosition
            Me.dCurrentEquity = dCurrentEquity
            Me.bHistorical = bHistorical
        End Sub

        ''' <summary>
        ''' Single-position message; oOrder stays Nothing.
        ''' </summary>
        Friend Sub New(ByVal sBroker As String, ByVal sAccount As String, ByVal nStrategyID As Integer, ByVal oPosition As PublisherPosition, ByVal dCurrentEquity As Double, ByVal bHistorical As Boolean)
            nMethod = enuEliteTraderMethod.enuSavePosition
            Me.sBroker = sBroker
            Me.sAccount = sAccount
            Me.nStrategyID = nStrategyID
            Me.oPosition = oPosition
            Me.dCurrentEquity = dCurrentEquity
            Me.bHistorical = bHistorical
        End Sub

        ''' <summary>
        ''' Combined message, published to the server in one call so the order and the position it
        ''' changed arrive together.
        ''' </summary>
        Friend Sub New(ByVal sBroker As String, ByVal sAccount As String, ByVal nStrategyID As Integer, ByVal oOrder As PublisherOrder, ByVal oPosition As PublisherPosition, ByVal dCurrentEquity As Double, ByVal bHistorical As Boolean)
            nMethod = enuEliteTraderMethod.enuSaveOrderAndPosition
            Me.sBroker = sBroker
            Me.sAccount = sAccount
            Me.nStrategyID = nStrategyID
            Me.oPosition = oPosition
            Me.oOrder = oOrder
            Me.dCurrentEquity = dCurrentEquity
            Me.bHistorical = bHistorical
        End Sub

        ''' <summary>
        ''' Reconciliation message. It carries no equity or historical flag because
        ''' ExecuteEliteMethod gets those from its caller for this method.
        ''' </summary>
        Friend Sub New(ByVal sBroker As String, ByVal sAccount As String, ByVal nStrategyID As Integer, ByVal oListOpenPositions As List(Of PublisherPosition), ByVal oListLiveOrders As List(Of PublisherOrder))
            nMethod = enuEliteTraderMethod.enuVerifyOpenPositions
            Me.sBroker = sBroker
            Me.sAccount = sAccount
            Me.nStrategyID = nStrategyID
            Me.oOpenPositions = oListOpenPositions
            Me.oLiveOrders = oListLiveOrders
        End Sub
    End Class

    ''' <summary>
    ''' Kept informed by Connect of whether the default account is enabled, and read by FundingStyle
    ''' to detect sim mode.
    ''' </summary>
    Friend moOTUtility As IOTUtility
    ''' <summary>
    ''' Credentials come from the Registration section of the main INI in the constructor and are
    ''' reloaded by ValidateUser while the user ID is still empty.
    ''' </summary>
    Private msUserID As String
    Private msPassword As String
    ''' <summary>
    ''' Worker that runs DoEliteTraderSend; Shutdown joins it and then clears this reference.
    ''' </summary>
    Private moThreadElite As Thread
    ''' <summary>
    ''' Messages waiting for the worker thread. Every read or write goes through moEliteLock,
    ''' because AddToEliteQueue runs on caller threads.
    ''' </summary>
    Private moEliteQueue As Queue(Of CEliteThreadMessage)
    Private moEliteLock As ReaderWriterLockSlim
    ''' <summary>
    ''' Set only by Shutdown. The worker checks it before each message and at the end of every loop
    ''' pass.
    ''' </summary>
    Private mbExit As Boolean

    'OmniVest Errors
    Private mbTradeViewEnabled As Boolean
    ''' <summary>
    ''' Guards msOmniVestErrors, which ExecuteEliteMethod writes from both the worker thread and
    ''' caller threads.
    ''' </summary>
    Private moOmniVestErrorsLock As ReaderWriterLockSlim
    ''' <summary>
    ''' Newline-separated failure text, each entry prefixed with ORDER, POSITION or VERIFY OPEN
    ''' POSITIONS, covering the period since the last PublishSystemStarted.
    ''' </summary>
    Private msOmniVestErrors As String

    ''' <summary>
    ''' Number of strategies the user owns on the server, filled by LoadEliteStrategies;
    ''' GetEnabledEliteAccounts does nothing while it is 0.
    ''' </summary>
    Private mnEliteStrategyCount As Integer
    ''' <summary>
    ''' IDs of the owned strategies. After LoadEliteStrategies this array is never Nothing, only
    ''' possibly empty.
    ''' </summary>
    Private manEliteStrategyIDs() As Integer

    Public mbEliteDeferredCompleted As Boolean

    ''' <summary>
    ''' The worker thread starts before the constructor returns, so queued messages can be sent as
    ''' soon as the object exists. IsBackground is left at its default, so the thread is a
    ''' foreground thread and keeps the process running until Shutdown sets the exit flag.
    ''' </summary>
    Public Sub New(ByVal oOTUtility As IOTUtility)
        Dim oUtils As New CUtility

        moOTUtility = oOTUtility
        msUserID = goGlobals.goIni.LoadData("Registration", "UserID", "")
        msPassword = goGlobals.goIni.LoadData("Registration", "Password", "")

        moEliteQueue = New Queue(Of CEliteThreadMessage)(INITIALQUEUECAPACITY)
        moEliteLock = New ReaderWriterLockSlim()
        msOmniVestErrors = String.Empty
        moOmniVestErrorsLock = New ReaderWriterLockSlim()

        moThreadElite = New Thread(AddressOf DoEliteTraderSend)
        moThreadElite.Name = "EliteTrader"
        moThreadElite.Start()
    End Sub

    Friend Sub CreateObjects()

    End Sub

    ''' <summary>
    ''' Called during broker login when the default (first) portfolio is loaded.
    ''' </summary>
    Friend Sub Connect(ByVal oBroker As IBrokerClient, ByVal listEliteAccounts As SortedList(Of String, Integer))
        Try
            If oBroker Is Nothing Then Exit Sub

            Dim sBroker As String
            Dim sAccount As String

            'Get the account
            sAccount = oBroker.DefaultAccount.AccountName

            'Is the account one of the selected accounts the user wants to send info to EliteTrader for?
            Dim bEliteAccount As Boolean = False
            ' A Nothing or empty list means the account is not enabled. Otherwise the default
            ' account's name must be a key exactly as stored by GetEnabledEliteAccounts.
            If listEliteAccounts IsNot Nothing AndAlso listEliteAccounts.Count > 0 Then bEliteAccount = listEliteAccounts.ContainsKey(sAccount)

            'Keep the OT Utility informed
            moOTUtility.SetEliteTraderConnection(bEliteAccount)

            'Only send the information if the account is configured for EliteTrader.
            If bEliteAccount Then
                ' Only when the account is enabled does Connect build a snapshot and run
                ' reconciliation. It runs synchronously on the calling thread, so the
                ' reconciliation dialogs appear there and block login until answered.
                sBroker = oBroker.Broker
                ' The strategy ID is the value GetEnabledEliteAccounts stored for this account
                ' name.
                Dim nStrategyID As Integer = listEliteAccounts.Item(sAccount)

                'Get the open positions
                Dim oOpenPositions As New List(Of PublisherPosition)
                ' Each position manager for the account can hold several positions, and each of
                ' them is converted with equity 0, so no percentage fields are computed for this
                ' snapshot.
                For Each oPositionManager As IPositionManager In oBroker.OpenPositionCollection.PositionsByAccount(sAccount)
                    For Each oPosition As IPosition In oPositionManager.Positions
                        oOpenPositions.Add(CreateOmniVestPositionFromOTPosition(oPosition, sBroker, sAccount, nStrategyID, 0))
                    Next
                Next

                'Now get the live orders...
                Dim oLiveOrders As New List(Of PublisherOrder)
                ' Every open order of the broker is collected here, not filtered by account.
                For Each oOrder As IOrder In oBroker.OpenOrderCollection.Orders
                    oLiveOrders.Add(CreateOmniVestOrderFromOTOrder(oOrder, sBroker, nStrategyID, 0))
                Next

                'Execute the method
                ExecuteEliteMethod(New CEliteThreadMessage(sBroker, sAccount, nStrategyID, oOpenPositions, oLiveOrders), False, False)
            End If
        Catch ex As Exception
            LogError(ex, Err.Number, Err.Description, True)
        End Try
    End Sub

    ''' <summary>
    ''' Chooses the trading-game mode or the publisher mode from the server game flag. It returns
    ''' early when the API object already exists in that mode and bForce is False. Otherwise it
    ''' refreshes the web INI, creates the API object once, and reinitializes it with the stored
    ''' credentials and the timeout.
    ''' </summary>
    Friend Sub InitializeStrategyRunner(ByVal bForce As Boolean)
        Dim oMode As modCommDataFeed.enuDataMode
        oMode = If(goGlobals.ServerGameMode, modCommDataFeed.enuDataMode.enuTradingGame, modCommDataFeed.enuDataMode.enuOmniVestPublisher)

        If goStrategyRunnerAPI IsNot Nothing AndAlso goStrategyRunnerAPI.Mode = oMode AndAlso bForce = False Then Return

        goOTProcessCallback.DownloadWEBIniFile(False)

        If goStrategyRunnerAPI Is Nothing Then
            goStrategyRunnerAPI = New StrategyRunnerAPI
        End If

        ' The timeout defaults to "180" when the key is absent. Integer.Parse throws on a
        ' non-numeric value, and ConnectStrategyRunner turns that into a failed connection.
        Dim sTimeout As String = CIni.LoadStringFromIni(New CUtility().GetDirectoryCommonApplicationData & "\Dalriza.INI", "OmniVest", "Timeout", "180")
        Dim nTimeout As Integer = Integer.Parse(sTimeout)
        goStrategyRunnerAPI.Initialize(msUserID, msPassword, Application.ProductName, Application.ProductVersion, nTimeout, oMode, String.Empty)
    End Sub

    ''' <summary>
    ''' Always forces reinitialization, so credentials and mode changes take effect before Connect.
    ''' On any failure it fills sError, logs the full exception, shows a modal message box and
    ''' returns False; ValidateConnection depends on this to report failure without throwing.
    ''' </summary>
    Friend Function ConnectStrategyRunner(ByRef sError As String) As Boolean
        Try
            goProcess.ProcessMajor = TL("Connecting to Elite Trader server...")
            ' Called both before and after the connect; the argument is True in both places.
            goOTProcessCallback.PreventShadows(True)
            InitializeStrategyRunner(True)
            goStrategyRunnerAPI.Connect()
            goProcess.ProcessMajor = TL("Connect to Elite Trader server succeeded.")
            goOTProcessCallback.PreventShadows(True)
            Return True
        Catch ex As Exception
            sError = ex.Message
            Log("Can't connect to Elite Trader server: " & ex.ToString)
            MessageBox.Show("Can't connect to Elite Trader server: " & vbNewLine & sError, "Elite Trader Connection Error")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Errors from Disconnect are logged rather than thrown, so Shutdown always finishes.
    ''' </summary>
    Friend Sub DisconnectStrategyRunner()
        Try
            If goStrategyRunnerAPI IsNot Nothing Then goStrategyRunnerAPI.Disconnect()
        Catch ex As Exception
            LogError(ex, Err.Number, Err.Description, True)
        End Try
    End Sub

    ''' <summary>
    ''' False when neither the publisher nor the trade-view feature is on, even if the API object is
    ''' connected.
    ''' </summary>
    Friend ReadOnly Property Connected() As Boolean
        Get
            If goGlobals.OmniVestPublisher = False AndAlso goGlobals.TradeViewFeature = False Then Return False
            If goStrategyRunnerAPI Is Nothing Then Return False
            If goStrategyRunnerAPI.Connected = False Then Return False
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Fills the owned-strategy count and IDs used by GetEnabledEliteAccounts; the names are
    ''' fetched but not kept. A failure is logged rather than thrown.
    ''' </summary>
    Friend Sub LoadEliteStrategies()
        Dim vStrategyNames() As String = Nothing
        Dim sError As String = Nothing
        If GetStrategyNames(mnEliteStrategyCount, manEliteStrategyIDs, vStrategyNames, sError) = False Then
            Log(
                TL("Elite Trader Settings Error: '%1'", sError)
            )
        End If
        ' ReDim to -1 makes a zero-length array, so the Contains call in GetEnabledEliteAccounts
        ' works even after GetStrategyNames failed early.
        If manEliteStrategyIDs Is Nothing Then ReDim manEliteStrategyIDs(-1)
    End Sub

    ''' <summary>
    ''' Adds to listAccounts each broker account that is enabled in the brokerage database and
    ''' mapped to a strategy the user owns. The caller must pass a non-null list.
    ''' </summary>
    Friend Sub GetEnabledEliteAccounts(ByVal oBroker As IBrokerClient, ByRef listAccounts As SortedList(Of String, Integer))
        Try
            If oBroker Is Nothing Then Exit Sub

            ' Needs a connected broker with at least one account and at least one owned strategy;
            ' otherwise the list is left untouched.
            If oBroker.Connected = True AndAlso oBroker.AccountCollection.NumAccounts > 0 AndAlso mnEliteStrategyCount > 0 Then
                Dim oINI As New CIni(CDBUtils.BrokerageDBPath, CDBUtils.INITableName)
                Dim sBroker As String = oBroker.Broker
                For Each oAccount As IAccount In oBroker.AccountCollection.Accounts
                    ' Settings live in a section named after the broker. For broker "B" and
                    ' account "A1", the enable flag is key "A1" and the strategy ID is key
                    ' "A1_EliteAccountID" in section "TradeProcessor_EliteTrader_B".
                    If oINI.LoadData("TradeProcessor_EliteTrader_" & sBroker, oAccount.AccountName, False) = True Then
                        Dim nAcctID As Integer = oINI.LoadData("TradeProcessor_EliteTrader_" & sBroker, oAccount.AccountName & "_EliteAccountID", -1)
                        ' An ID of 0 or the default -1, or an ID not among the owned strategies,
                        ' is skipped. SortedList.Add throws ArgumentException if the account name
                        ' is already a key, and the Catch below logs it.
                        If nAcctID > 0 AndAlso manEliteStrategyIDs.Contains(nAcctID) Then listAccounts.Add(oAccount.AccountName, nAcctID)
                    End If
                Next
                oINI.Dispose()
            End If
        Catch ex As Exception
            LogError(ex, Err.Number, Err.Description, True)
        End Try
    End Sub

    ''' <summary>
    ''' Validates the connection and the user first, so this call may reconnect and show a message
    ''' box. It then copies StrategiesOwned into two parallel arrays in the same index order. A
    ''' count of 0 gives zero-length arrays. When neither feature flag is set, it only logs and
    ''' returns True with the outputs unchanged.
    ''' </summary>
    Friend Function GetStrategyNames(ByRef nStrategyCount As Integer, ByRef anStrategyIDs() As Integer, ByRef asStrategyNames() As String, ByRef sError As String) As Boolean
        Try
            If ValidateConnection(sError) = False Then Return False
            If ValidateUser(sError) = False Then Return False
            If goGlobals.OmniVestPublisher OrElse goGlobals.TradeViewFeature Then
                Try
                    nStrategyCount = goStrategyRunnerAPI.StrategiesOwned.Count
                    ReDim anStrategyIDs(nStrategyCount - 1)
                    ReDim asStrategyNames(anStrategyIDs.Count - 1)

                    For nIndex As Integer = 0 To nStrategyCount - 1
                        anStrategyIDs(nIndex) = goStrategyRunnerAPI.StrategiesOwned(nIndex).Id
                        asStrategyNames(nIndex) = goStrategyRunnerAPI.StrategiesOwned(nIndex).Name
                    Next
                Catch ex As Exception
                    sError = ex.Message
                    LogError(ex, Err.Number, Err.Description, True)
                    Return False
                End Try
            Else
                Log("Not OmniVest, nor EliteServer is set in Dalriza.INI file. Some OmniVest/Elite funtions may not work properly.")
            End If
        Catch ex As Exception
            ' When no error text exists yet, the failure is reported as a missing connection
            ' without logging. Otherwise the exception is logged and the existing text is kept.
            If sError Is Nothing OrElse sError.Length = 0 Then
                sError = TL("Elite Connection not detected.")
                Return False
            Else
                LogError(ex, Err.Number, Err.Description, True)
                Return False
            End If
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Any failure, including a failed validation, returns False with sError filled; exceptions are
    ''' also logged.
    ''' </summary>
    Friend Function CleanupSystem(ByVal nSystemId As Integer, ByVal dStartDate As Date, ByRef sError As String) As Boolean
        Try
            If ValidateConnection(sError) = False Then Return False
            goStrategyRunnerAPI.CleanupSystem(nSystemId, dStartDate, False)
            Return True
        Catch ex As Exception
            LogError(ex, Err.Number, Err.Description, True)
            sError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Clears the accumulated error text before anything else, so what PublishSystemFinished later
    ''' reports covers only failures after this call, even when validation then fails.
    ''' </summary>
    Public Function PublishSystemStarted(ByVal nSystemId As Integer, ByRef sErrors As String) As Boolean
        Try
            moOmniVestErrorsLock.EnterWriteLock()
            Try
                msOmniVestErrors = String.Empty
            Finally
                moOmniVestErrorsLock.ExitWriteLock()
            End Try

            If ValidateConnection(sErrors) = False Then Return False
            goStrategyRunnerAPI.PublishSystemStarted(nSystemId)
            Return True
        Catch ex As Exception
            sErrors = ex.Message
            LogError(ex, Err.Number, Err.Description, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reports success only if every part of the run was clean. sServerErrors starts from the
    ''' accumulated text and gains either the validation failure or the exception text returned by
    ''' the server call.
    ''' </summary>
    Public Function PublishSystemFinished(ByVal nSystemId As Integer, ByVal dStartDate As Date, ByVal dEndDate As Date, ByVal oClientOrders As List(Of PublisherOrder), ByVal oClientPositions As List(Of PublisherPosition), ByVal sClientErrors As String, ByRef sServerErrors As String) As Boolean
        Try
            ' Read without taking the errors lock.
            sServerErrors = msOmniVestErrors

            Dim sExceptionText As String
            ' The same variable first receives the validation error and is then passed by
            ' reference to the server call, which fills it with its own exception text.
            If ValidateConnection(sExceptionText) = False Then
                moOmniVestErrorsLock.EnterWriteLock()
                Try
                    sServerErrors &= vbNewLine & sExceptionText & vbNewLine
                Finally
                    moOmniVestErrorsLock.ExitWriteLock()
                End Try
                Return False
            End If
            Dim nRet As Boolean = goStrategyRunnerAPI.PublishSystemFinished(nSystemId, dStartDate, dEndDate, oClientOrders, oClientPositions, sClientErrors, sExceptionText)
            If sExceptionText <> String.Empty Then
                sServerErrors &= vbNewLine & sExceptionText
            End If

            ' Example: the server call returns True, the accumulated text is empty and
            ' sClientErrors is empty, so the result is True. If sClientErrors holds any text, the
            ' result is False even though the server accepted the data.
            Return Not (nRet = False OrElse msOmniVestErrors <> String.Empty OrElse sClientErrors <> String.Empty)
        Catch ex As Exception
            LogError(ex, Err.Number, Err.Description, True)
            moOmniVestErrorsLock.EnterWriteLock()
            Try
                ' The accumulated text plus the exception message replaces whatever sServerErrors
                ' had collected so far.
                sServerErrors = msOmniVestErrors & ex.Message & vbNewLine
            Finally
                moOmniVestErrorsLock.ExitWriteLock()
            End Try
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Validation runs outside the Try, so a failed connection returns its own reason. After that
    ''' only the symbol is checked, and any exception from the check becomes the reason.
    ''' </summary>
    Friend Function SupportsOrder(ByVal nOrderType As IOrder.enuOrderType, ByVal sSymbol As String, ByVal nSymbolType As enuSymbolType, ByRef sReason As String) As Boolean
        If ValidateConnection(sReason) = False Then Return False

        Try
            If goStrategyRunnerAPI.SupportsSymbol(sSymbol, nSymbolType) = False Then
                sReason = TL("Symbol not supported by the Elite server.")
                Return False
            End If

            Return True
        Catch ex As Exception
            sReason = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The flag is stored before the connection is validated, so it remains set when the
    ''' ApplicationException is thrown. nSystemId and sSystemName are passed by reference straight
    ''' through to StartTradeViewSession.
    ''' </summary>
    Public Sub EnableTradeView(ByVal bEnable As Boolean, ByVal sAccountName As String, ByRef nSystemId As Integer, ByRef sSystemName As String)
        mbTradeViewEnabled = bEnable

        If (mbTradeViewEnabled) Then
            Dim sError As String = ""
            If Not ValidateConnection(sError) Then
                Throw New ApplicationException(sError)
            End If

            goStrategyRunnerAPI.StartTradeViewSession(sAccountName, nSystemId, sSystemName)
        End If
    End Sub

    Friend ReadOnly Property TradeViewEnabled() As Boolean
        Get
            Return mbTradeViewEnabled
        End Get
    End Property

    ''' <summary>
    ''' Unlike the Save methods, this reports a failed connection by throwing ApplicationException
    ''' instead of returning an error.
    ''' </summary>
    Friend Function GetTradeViewSymbolData(ByVal oSymbol As SymbolInfo, ByVal nDirection As Integer) As DataTable
        Dim sError As String = ""
        If Not ValidateConnection(sError) Then
            Throw New ApplicationException(sError)
        End If

        Return goStrategyRunnerAPI.GetTradeViewSymbolData(oSymbol, nDirection)
    End Function

    ''' <summary>
    ''' The three ByRef outputs are passed straight to the API; a failed connection throws
    ''' ApplicationException before they are touched.
    ''' </summary>
    Friend Sub GetTradeViewTraderData(ByVal nCustNum As Integer, ByRef tradingData As DataTable, ByRef chatData As DataTable, ByRef sTraderScore As String)
        Dim sError As String = ""
        If Not ValidateConnection(sError) Then
            Throw New ApplicationException(sError)
        End If

        goStrategyRunnerAPI.GetTradeViewTraderData(nCustNum, tradingData, chatData, sTraderScore)
    End Sub

    ''' <summary>
    ''' Save the given order to the EliteTrader server using the order and the EliteTrader server web service.
    ''' This method will create and send an EliteTraderOrder to the EliteTrader server if the current
    ''' position cannot be retrieved.
    ''' </summary>
    ''' <param name="oOrder">The order to save.</param>
    ''' <returns>True if the save was successful.</returns>
    ''' <remarks>This method checks the client's filter to determine what to save</remarks>
    Friend Function SaveEliteTraderOrder(ByVal oOrder As IOrder, ByVal nStrategyID As Integer, ByVal bExecuteImediatelly As Boolean, ByVal bHistorical As Boolean, ByRef sError As String) As Boolean
        Try
            ' Sending is off unless the publisher flag is set, or both the trade-view feature and
            ' the session flag are set. In that case the method returns True, so callers treat it
            ' as success.
            If goGlobals.OmniVestPublisher = False AndAlso (goGlobals.TradeViewFeature = False OrElse mbTradeViewEnabled = False) Then Return True

            Dim sBroker As String = goBrokerManager.DefaultBroker.Broker
            Dim oAccount As IAccount
            With oOrder
                oAccount = goBrokerManager.DefaultBroker.AccountCollection.Account(.AccountName)
                ' An order whose account is not found on the default broker is not sent, yet the
                ' method still returns True.
                If oAccount IsNot Nothing Then
                    ' The flag is true only when a position manager exists for the symbol and has
                    ' at least one active position; an existing but fully closed manager gives
                    ' False.
                    Dim bOpenPositions As Boolean = goBrokerManager.DefaultBroker.OpenPositionCollection.ContainsPosition(.AccountName, .Symbol, .Country, .Exchange, .SymbolType)
                    If bOpenPositions Then
                        Dim oPositionMgr As IPositionManager = goBrokerManager.DefaultBroker.OpenPositionCollection.Position(.AccountName, .Symbol, .Country, .Exchange, .SymbolType)
                        bOpenPositions = (oPositionMgr.NumActive > 0)
                    End If
                    Dim omniVestOrder As PublisherOrder = CreateOmniVestOrderFromOTOrder(oOrder, sBroker, nStrategyID, oAccount.CurrentEquity)
                    Dim omniVestMsg As New CEliteThreadMessage(sBroker, .AccountName, nStrategyID, omniVestOrder, bOpenPositions, oAccount.CurrentEquity, bHistorical)
                    ' Immediate execution runs on the calling thread. Otherwise the worker sends
                    ' the message later, in arrival order. Both paths notify clients only for
                    ' non-historical data.
                    If bExecuteImediatelly Then
                        ExecuteEliteMethod(omniVestMsg, bHistorical, Not bHistorical)
                    Else
                        AddToEliteQueue(omniVestMsg)
                    End If
                End If
            End With
            Return True
        Catch ex As Exception
            LogError(ex, Err.Number, Err.Description, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Save the given position to EliteTrader server using the position and the EliteTrader server web service.
    ''' </summary>
    ''' <param name="oPosition">The position to save.</param>
    ''' <returns>True if the save was successful.</returns>
    Friend Function SaveEliteTraderPosition(ByVal oPosition As IPosition, ByVal nStrategyID As Integer, ByVal bExecuteImediatelly As Boolean, ByVal bHistorical As Boolean, ByRef sError As String) As Boolean
        Try
            ' Same on/off rule as SaveEliteTraderOrder.
            If goGlobals.OmniVestPublisher = False AndAlso (goGlobals.TradeViewFeature = False OrElse mbTradeViewEnabled = False) Then Return True
            ' A position with a zero entry price is rejected with False before any conversion or
            ' send.
            If oPosition.EntryPrice = 0 Then Return False

            Dim sBroker As String = goBrokerManager.DefaultBroker.Broker
            With oPosition
                Dim oAccount As IAccount = goBrokerManager.DefaultBroker.AccountCollection.Account(.AccountName)
                If oAccount IsNot Nothing Then
                    Dim omniVestPosition As PublisherPosition = CreateOmniVestPositionFromOTPosition(oPosition, sBroker, oPosition.AccountName, nStrategyID, oAccount.CurrentEquity)
                    Dim omniVestMsg As New CEliteThreadMessage(sBroker, oPosition.AccountName, nStrategyID, omniVestPosition, oAccount.CurrentEquity, bHistorical)
                    If bExecuteImediatelly Then
                        ExecuteEliteMethod(omniVestMsg, bHistorical, Not bHistorical)
                    Else
                        AddToEliteQueue(omniVestMsg)
                    End If
                End If
            End With

            Return True
        Catch ex As Exception
            LogError(ex, Err.Number, Err.Description, True)
            Return False
        End Try
    End Function

    Friend Function SaveEliteTraderOrderAndPosition(ByVal oOrder As IOrder, ByVal oPosition As IPosition, ByVal nStrategyID As Integer, ByVal bExecuteImediatelly As Boolean, ByVal bHistorical As Boolean, ByRef sError As String) As Boolean
        Try
            ' Same on/off rule as the other Save methods, plus a separate switch below that
            ' suppresses only this combined send.
            If goGlobals.OmniVestPublisher = False AndAlso (goGlobals.TradeViewFeature = False OrElse mbTradeViewEnabled = False) Then Return True

            If goGlobals.DontSendOrdersPositionsToOmniVest = True Then Return True

            Dim sBroker As String = goBrokerManager.DefaultBroker.Broker
            With oPosition
                ' The account is taken from the position, not the order, and both objects are
                ' converted with that account's current equity.
                Dim oAccount As IAccount = goBrokerManager.DefaultBroker.AccountCollection.Account(.AccountName)
                If oAccount IsNot Nothing Then
                    Dim omniVestOrder As PublisherOrder = CreateOmniVestOrderFromOTOrder(oOrder, sBroker, nStrategyID, oAccount.CurrentEquity)
                    Dim omniVestPosition As PublisherPosition = CreateOmniVestPositionFromOTPosition(oPosition, sBroker, oPosition.AccountName, nStrategyID, oAccount.CurrentEquity)
                    Dim omniVestMsg As New CEliteThreadMessage(sBroker, oPosition.AccountName, nStrategyID, omniVestOrder, omniVestPosition, oAccount.CurrentEquity, bHistorical)
                    If bExecuteImediatelly Then
                        ExecuteEliteMethod(omniVestMsg, bHistorical, Not bHistorical)
                    Else
                        AddToEliteQueue(omniVestMsg)
                    End If
                End If
            End With
        Catch ex As Exception
            LogError(ex, Err.Number, Err.Description, True)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Converts OT Funding Style to the Elite Trader funding style value.
    ''' </summary>
    Friend Function FundingStyle(ByVal sBroker As String) As Byte
        If String.Compare(sBroker, "Paper", True) = 0 Then
            Return 3                'Paper Broker
        ElseIf moOTUtility.SimMode = True Then
            Return 4                'Sim Mode
        ElseIf goBrokerManager.DefaultBroker.PaperBased Then
            Return 2                'Paper based broker (Dalvedexm, InteractiveBrokers, Dalriza)
        Else
            Return 1                'Live broker (ValueTrade, etc...)
        End If
    End Function

    ''' <summary>
    ''' Reloads the credentials only while the user ID is empty, so a registration entered after
    ''' start-up is picked up on the next call.
    ''' </summary>
    Private Function ValidateUser(ByRef sError As String) As Boolean
        If msUserID.Length = 0 Then
            msUserID = goGlobals.goIni.LoadData("Registration", "UserID", "")
            msPassword = goGlobals.goIni.LoadData("Registration", "Password", "")
        End If

        If msUserID.Length = 0 Then
            sError = TL("Please enter your User ID and Password under the Help >> Registration menu item.")
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Does nothing and returns True when neither feature flag is set. Otherwise it reconnects when
    ''' the API object is missing, disconnected or in a mode other than the one the game flag
    ''' selects; ConnectStrategyRunner then supplies the error text and shows its dialog.
    ''' </summary>
    Public Function ValidateConnection(ByRef sError As String) As Boolean
        If goGlobals.OmniVestPublisher OrElse goGlobals.TradeViewFeature Then
            Dim oMode As modCommDataFeed.enuDataMode
            oMode = If(goGlobals.ServerGameMode, modCommDataFeed.enuDataMode.enuTradingGame, modCommDataFeed.enuDataMode.enuOmniVestPublisher)

            If goStrategyRunnerAPI IsNot Nothing AndAlso goStrategyRunnerAPI.Connected AndAlso goStrategyRunnerAPI.Mode = oMode Then
                'Do nothing
            Else
                If ConnectStrategyRunner(sError) = False Then Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Worker loop: snapshot the shared queue, send each message in order, and retry the head
    ''' message until it succeeds.
    ''' </summary>
    Private Sub DoEliteTraderSend()

        Do
            Try
                Dim nMessageCount As Integer
                ' Counting under the read lock avoids taking the write lock on every idle pass.
                moEliteLock.EnterReadLock()
                Try
                    nMessageCount = moEliteQueue.Count
                Finally
                    moEliteLock.ExitReadLock()
                End Try

                If nMessageCount > 0 Then
                    Dim queueCopy As Queue(Of CEliteThreadMessage)
                    ' The queue is copied and cleared under the write lock, so producers wait only
                    ' for the copy and never for server calls. New messages go to the emptied
                    ' shared queue and are picked up on the next pass.
                    moEliteLock.EnterWriteLock()
                    Try
                        queueCopy = New Queue(Of CEliteThreadMessage)(moEliteQueue)
                        moEliteQueue.Clear()
                    Finally
                        moEliteLock.ExitWriteLock()
                    End Try

                    ' A message that fails stays at the head of the copy and is retried every 10
                    ' ms, so later messages never overtake it. Setting the exit flag ends the
                    ' drain with any remaining copied messages unsent.
                    Do While mbExit = False And queueCopy.Count > 0
                        Dim msg As CEliteThreadMessage
                        msg = queueCopy.Peek()
                        ' Queued messages notify clients only when they are not historical, the
                        ' same rule the Save methods use for immediate sends.
                        If ExecuteEliteMethod(msg, msg.bHistorical, Not msg.bHistorical) Then
                            queueCopy.Dequeue()
                        ElseIf goStrategyRunnerAPI IsNot Nothing AndAlso goStrategyRunnerAPI.Connected = False Then
                            Try
                                goStrategyRunnerAPI.Connect()
                            Catch ex As Exception
                                CLogUtils.LogIt("EliteTrader: Reconnect failed: " & ex.Message, CLogUtils.enuLogFrequency.enuNormal)
                            End Try
                        End If
                        ' Spaces out sends and retries to 10 ms apart.
                        Thread.Sleep(10)
                    Loop
                Else
                    ' Polling interval while the queue is empty.
                    Thread.Sleep(100)
                End If
            Catch ex As Exception
                ' Any exception is logged and the outer loop continues, so the thread stays alive
                ' until exit is requested.
                CLogUtils.LogIt("EliteTrader: Processing Queue Thread Exception: " & ex.Message, CLogUtils.enuLogFrequency.enuNormal)
            End Try
        Loop Until mbExit = True

    End Sub

    ''' <summary>
    ''' Safe to call from any thread. The message is sent later by the worker, and it is sent even
    ''' if the feature flags change before it runs, because ExecuteEliteMethod checks them again.
    ''' </summary>
    Private Sub AddToEliteQueue(ByVal oMsg As CEliteThreadMessage)
        moEliteLock.EnterWriteLock()
        Try
            moEliteQueue.Enqueue(oMsg)
        Finally
            moEliteLock.ExitWriteLock()
        End Try
    End Sub

    ''' <summary>
    ''' Executes the server call described by the passed message.
    ''' </summary>
    ''' <remarks>This method exists because the EliteTrader server web service proxy properies and fields are not thread safe.</remarks>
    Private Function ExecuteEliteMethod(ByVal oMsg As CEliteThreadMessage, ByVal bHistorical As Boolean, ByVal bNotifyClients As Boolean) As Boolean
        Dim sExceptionText As String = String.Empty

        If oMsg Is Nothing Then Return True
        ' Returning True while sending is off lets the worker drain queued messages instead of
        ' retrying them forever.
        If goGlobals.OmniVestPublisher = False AndAlso (goGlobals.TradeViewFeature = False OrElse mbTradeViewEnabled = False) Then Return True

        Select Case oMsg.nMethod
            Case enuEliteTraderMethod.enuVerifyOpenPositions
                ' This Connect call is outside the Try below, so its failure propagates to the
                ' caller rather than being recorded.
                If goStrategyRunnerAPI.Connected = False Then goStrategyRunnerAPI.Connect()

                ' The loop body runs exactly once. Continue For after a failure ends the loop just
                ' as Exit For does after success, and sExceptionText tells the two outcomes apart.
                For nRetry As Integer = 1 To 1
                    Try
                        Dim oErrMsg As New StringBuilder
                        'Verify open positions

                        Dim strategyIds As New List(Of Integer)(New Integer() {oMsg.nStrategyID})

                        ' Only the wording of the dialogs depends on whether a trade-view session
                        ' is active.
                        Dim elitePrefix As String = If(mbTradeViewEnabled, "TradeView", "Elite")

                        Dim checkOpenPositionsResult As CheckOpenPositionsResult
                        ' The server compares the snapshot with its records for this one strategy
                        ' and returns the differences through the last argument.
                        goStrategyRunnerAPI.CheckOpenPositions(strategyIds, oMsg.oOpenPositions, oMsg.oLiveOrders, checkOpenPositionsResult)

                        ' Positions open only on the broker side get an information notice;
                        ' nothing is changed.
                        If checkOpenPositionsResult.OpenOnClientButNotOnServer.Count <> 0 Then
                            oErrMsg.AppendLine( _
                                String.Format( _
                                    "We noticed that the below positions were opened while {0} was disabled. " + _
                                    "This message is just a notice that you will not see them inside {0}.", _
                                    elitePrefix))
                            oErrMsg.AppendLine()
                            For Each oPosition As PublisherPosition In checkOpenPositionsResult.OpenOnClientButNotOnServer
                                oErrMsg.AppendLine(oPosition.Symbol.Symbol)
                            Next

                            MessageBox.Show( _
                                oErrMsg.ToString, _
                                TL("%1/%2: Open Positions Notice", oMsg.sBroker, oMsg.sAccount), _
                                MessageBoxButtons.OK, _
                                MessageBoxIcon.None)
                        End If

                        ' Positions open only on the server get a notice and then a Yes/No prompt.
                        ' Yes closes them on the server only and leaves the broker untouched.
                        If checkOpenPositionsResult.OpenOnServerButNotOnClient.Count <> 0 Then
                            oErrMsg.Clear()
                            oErrMsg.AppendLine( _
                                String.Format( _
                                    "We noticed that the below positions were closed while {0} was disabled. " + _
                                    "This message is just a notice that {0} has open positions that you no longer have open. " + _
                                    "After you click Ok, you will be given a prompt to have {0} close them for you.", _
                                    elitePrefix))
                            oErrMsg.AppendLine()
                            For Each oPosition As PublisherPosition In checkOpenPositionsResult.OpenOnServerButNotOnClient
                                oErrMsg.AppendLine(oPosition.Symbol.Symbol)
                            Next

                            MessageBox.Show( _
                                oErrMsg.ToString, _
                                TL("%1/%2: Open Positions Notice", oMsg.sBroker, oMsg.sAccount), _
                                MessageBoxButtons.OK, _
                                MessageBoxIcon.None)

                            Dim prompt As String = _
                                String.Format( _
                                    "Would you like to close all open positions inside {0} that are already closed in your portfolio or broker?" + _
                                    "{1}{1}It is recommended that you answer Yes, so that {0} may continue to match your open trades.{1}{1}" + _
                                    "Note that saying Yes will not close your existing open positions in your paper portfolio or broker.", _
                                    elitePrefix, vbNewLine)

                            Dim buttonResult As DialogResult = _
                                MessageBox.Show( _
                                    prompt, _
                                    TL("%1/%2: Close Open %3 Positions", oMsg.sBroker, oMsg.sAccount, elitePrefix), _
                                    MessageBoxButtons.YesNo, _
                                    MessageBoxIcon.Question)

                            If buttonResult = DialogResult.Yes Then
                                goStrategyRunnerAPI.ClosePositions(checkOpenPositionsResult.OpenOnServerButNotOnClient)

                                Dim msg As String = TL("%1 open positions were successfully closed.", elitePrefix)
                                MessageBox.Show(msg, TL("%1/%2: Open Positions Closed Notice", oMsg.sBroker, oMsg.sAccount), MessageBoxButtons.OK)
                            End If
                        End If

                        ' Quantity mismatches follow the same notice-then-prompt pattern, and Yes
                        ' closes the mismatched positions on the server side.
                        If checkOpenPositionsResult.QuantityMismatch.Count <> 0 Then
                            oErrMsg.Clear()
                            oErrMsg.AppendLine( _
                                String.Format( _
                                    "We noticed that the quantity for the below positions mismatches between the server and client. " + _
                                    "This message is just a notice that {0} has open positions with mismatch quantities. " + _
                                    "After you click Ok, you will be given a prompt to have {0} close them for you on the server side.", _
                                    elitePrefix))
                            oErrMsg.AppendLine()
                            For Each oPosition As PublisherPosition In checkOpenPositionsResult.QuantityMismatch
                                oErrMsg.AppendLine(oPosition.ShortDescriptionNoStrategy())
                            Next

                            MessageBox.Show( _
                                oErrMsg.ToString, _
                                TL("%1/%2: Positions With Mismatch Quantities", oMsg.sBroker, oMsg.sAccount), _
                                MessageBoxButtons.OK, _
                                MessageBoxIcon.None)

                            Dim prompt As String = _
                                String.Format( _
                                    "Would you like to close all open positions inside {0} that have mismatch quantities?" + _
                                    "{1}It is recommended that you answer Yes, and also close them locally (manually), " + _
                                    "so that {0} may continue to match your open trades.{1}Note that saying Yes will not close " + _
                                    "your existing open positions in your paper portfolio or broker.", _
                                    elitePrefix, vbNewLine)

                            Dim buttonResult As DialogResult = _
                                MessageBox.Show( _
                                    prompt, _
                                    TL("%1/%2: Close %3 Positions With Mismatch Quantities", oMsg.sBroker, oMsg.sAccount, elitePrefix), _
                                    MessageBoxButtons.YesNo, _
                                    MessageBoxIcon.Question)

                            If buttonResult = DialogResult.Yes Then
                                goStrategyRunnerAPI.ClosePositions(checkOpenPositionsResult.QuantityMismatch)

                                Dim msg As String = TL("%1 positions with mismatch quantities were successfully closed.", elitePrefix)
                                MessageBox.Show(msg, TL("%1/%2: Positions Closed Notice", oMsg.sBroker, oMsg.sAccount), MessageBoxButtons.OK)
                            End If
                        End If

                        ' Cleared so the live-order report does not reuse text left over from the
                        ' position notices above.
                        oErrMsg.Clear()

                        If checkOpenPositionsResult.LiveOrdersOnClientButNotOnServer.Count <> 0 Then
                            oErrMsg.AppendLine("CLIENT LIVE ORDERS THAT ARE NOT FOUND ON THE SERVER:")
                            For Each order As PublisherOrder In checkOpenPositionsResult.LiveOrdersOnClientButNotOnServer
                                oErrMsg.AppendLine(order.ShortDescriptionNoStrategy())
                            Next
                        End If

                        If checkOpenPositionsResult.LiveOrdersOnServerButNotOnClient.Count <> 0 Then
                            oErrMsg.AppendLine()
                            oErrMsg.AppendLine("SERVER LIVE ORDERS THAT ARE NOT FOUND ON CLIENT SIDE:")
                            For Each order As PublisherOrder In checkOpenPositionsResult.LiveOrdersOnServerButNotOnClient
                                oErrMsg.AppendLine(order.ShortDescriptionNoStrategy())
                            Next
                        End If

                        ' The live-order report appears only when at least one of the two order
                        ' sections produced text. The cancel prompt is offered only for orders
                        ' that exist on the server but not on the client.
                        If oErrMsg.Length <> 0 Then
                            MessageBox.Show( _
                                oErrMsg.ToString, _
                                TL("%1/%2: Server Live Orders Mismatch", oMsg.sBroker, oMsg.sAccount), _
                                MessageBoxButtons.OK)

                            If checkOpenPositionsResult.LiveOrdersOnServerButNotOnClient.Count <> 0 Then
                                Dim buttonResult As DialogResult = _
                                    MessageBox.Show( _
                                        "Would you like to cancel all LIVE orders on the server that are not found in your local portfolio?", _
                                        TL("%1/%2: Cancel Server Live Orders", oMsg.sBroker, oMsg.sAccount), _
                                        MessageBoxButtons.YesNo, _
                                        MessageBoxIcon.Question)

                                If buttonResult = DialogResult.Yes Then
                                    ' Each server-only order is cancelled by setting its event to
                                    ' cancelled and publishing it as non-historical with client
                                    ' notification.
                                    For Each order As PublisherOrder In checkOpenPositionsResult.LiveOrdersOnServerButNotOnClient
                                        order.Event = IOrder.enuOrderEvent.enuOrderCanceled
                                        goStrategyRunnerAPI.PublishOrder(order, False, True)
                                    Next
                                    MessageBox.Show( _
                                        TL("Server mismatch live orders successfully canceled."), _
                                        TL("%1/%2: Server Orders Canceled", oMsg.sBroker, oMsg.sAccount), _
                                        MessageBoxButtons.OK)
                                End If
                            End If
                        End If


                        sExceptionText = String.Empty
                        Log("######################### Open positions successfully verified with the Elite server.")

                    Catch ex As Exception
                        sExceptionText = ex.Message
                        CLogUtils.LogIt(String.Format("{0}/{1} (Trial={2}): Failed to verify the open positions with the Elite server, Error: {3})", oMsg.sBroker, oMsg.sAccount, nRetry, ex.ToString), CLogUtils.enuLogFrequency.enuNormal)
                        Continue For
                    End Try

                    Exit For
                Next

                ' A verification failure is recorded once with its prefix and returns False, so a
                ' queued reconciliation message would be retried.
                If sExceptionText <> String.Empty Then
                    moOmniVestErrorsLock.EnterWriteLock()
                    Try
                        msOmniVestErrors &= "VERIFY OPEN POSITIONS : " & sExceptionText & vbNewLine
                    Finally
                        moOmniVestErrorsLock.ExitWriteLock()
                    End Try
                    Return False
                End If

            Case enuEliteTraderMethod.enuSaveOrder
                With oMsg.oOrder
                    ' Both conditions are evaluated because And does not short-circuit. Rejected
                    ' historical orders are logged and reported as success, so they are dropped
                    ' rather than retried.
                    If bHistorical = True And .Event = IOrder.enuOrderEvent.enuOrderRejected Then
                        CLogUtils.LogIt(String.Format("{0}, {1}: Failed to save OmniVest order (System Id: {2}, Order Number: {3}, Quantity: {4}, Order Event: {5}, Order Type: {6}, Order TIF: {7}, Error: {8})", _
                            .Symbol.Symbol, .Symbol.Exchange, .StrategyId, "n/a", .Quantity, COrderUtils.OrderEventToString(.Event), _
                            COrderUtils.OrderTypeToString(.Type), COrderUtils.OrderTIFToString(.TIF), "Rejected historical orders are being nfiltered out."), CLogUtils.enuLogFrequency.enuNormal)
                        Return True
                    End If
                End With

                ' Disconnected returns False without recording an error text; the worker then
                ' reconnects and retries the same message.
                If goStrategyRunnerAPI.Connected = False Then Return False
                For nRetry As Integer = 1 To 1
                    Try
                        goStrategyRunnerAPI.PublishOrder(oMsg.oOrder, bHistorical, bNotifyClients)
                        sExceptionText = String.Empty
                        ' Success clears any earlier exception text before the log line is
                        ' written.
                        Log("######################### {0},{1},{2},{3},{4},{5},{6},{7}: Order successfully sent to OmniVest server.", _
                            oMsg.oOrder.Symbol, oMsg.oOrder.StrategyId, oMsg.oOrder.Date.ToString("MM/dd/yyyy HH:mm:ss.fff"), oMsg.oOrder.Action, _
                            oMsg.oOrder.Type, oMsg.oOrder.Event, oMsg.oOrder.ExecutionDate, oMsg.oOrder.Quantity)
                    Catch ex As Exception
                        sExceptionText = ex.Message
                        CLogUtils.LogIt(String.Format("{0}, {1} (Trial={9}): Failed to save OmniVest order (Account Name: {2}, Order Number: {3}, Quantity: {4}, Order Event: {5}, Order Type: {6}, Order TIF: {7}, Error: {8})", _
                            oMsg.oOrder.Symbol, oMsg.oOrder.Symbol.Exchange, oMsg.sAccount, "N/A", oMsg.oOrder.Quantity, COrderUtils.OrderEventToString(oMsg.oOrder.Event), _
                            oMsg.oOrder.Type, COrderUtils.OrderTIFToString(oMsg.oOrder.TIF), ex.ToString, nRetry), CLogUtils.enuLogFrequency.enuNormal)
                        Continue For
                    End Try

                    Exit For
                Next

                ' Only the final failure is appended to the shared error text, together with the
                ' order's short description.
                If sExceptionText <> String.Empty Then
                    moOmniVestErrorsLock.EnterWriteLock()
                    Try
                        msOmniVestErrors &= "ORDER " & oMsg.oOrder.ShortDescription() & ": " & sExceptionText & vbNewLine
                    Finally
                        moOmniVestErrorsLock.ExitWriteLock()
                    End Try
                    Return False
                End If

            Case enuEliteTraderMethod.enuSavePosition
                'Position Process, this is the last place we do the check for invalid position values
                With oMsg.oPosition
                    'ValueTrade sends 1/1/1900 inside ExitDate as dummy date if position is open which cause COMException
                    Dim dEntryDate As Date = CUtility.UniversalTime(.EntryDate)
                    Dim dExitDate As Date = CUtility.UniversalTime(.ExitDate)
                    'An exit date earlier than the entry date is replaced with 1/1/1970
                    dExitDate = IIf(dExitDate < dEntryDate, New Date(1970, 1, 1), dExitDate)

                    ' Same disconnected rule as for orders: return False with nothing recorded.
                    If goStrategyRunnerAPI.Connected = False Then Return False
                    For nRetry As Integer = 1 To 1
                        Try
                            goStrategyRunnerAPI.PublishPosition(oMsg.oPosition, bHistorical, bNotifyClients)
                            sExceptionText = String.Empty
                            Log("######################### {0},{1},{2},{3},{4},{5}: Position successfully sent to OmniVest server.", _
                                .Symbol, oMsg.sAccount, .EntryDate, .ExitDate, .Quantity, .CloseableQuantity)
                        Catch ex As Exception
                            sExceptionText = ex.Message
                            CLogUtils.LogIt(String.Format("{0}, {1} (Trial={5}): Failed to save OmniVest position (Account Name: {2}, Quantity: {3}, Error: {4})", _
                                .Symbol.Symbol, .Symbol.Exchange, oMsg.sAccount, .CloseableQuantity, ex.ToString, nRetry), CLogUtils.enuLogFrequency.enuNormal)
                            Continue For
                        End Try

                        Exit For
                    Next

                    ' A position failure is recorded with the position's short description, and
                    ' the method returns False.
                    If sExceptionText <> String.Empty Then
                        moOmniVestErrorsLock.EnterWriteLock()
                        Try
                            msOmniVestErrors &= "POSITION " & oMsg.oPosition.ShortDescription() & ": " & sExceptionText & vbNewLine
                        Finally
                            moOmniVestErrorsLock.ExitWriteLock()
                        End Try
                        Return False
                    End If
                End With

            ' One server call carries both objects. On failure, both descriptions are recorded in
            ' a single error entry.
            Case enuEliteTraderMethod.enuSaveOrderAndPosition
                With oMsg.oPosition
                    ' Same disconnected rule as the other save cases.
                    If goStrategyRunnerAPI.Connected = False Then Return False

                    For nRetry As Integer = 1 To 1
                        Try
                            goStrategyRunnerAPI.PublishOrderAndPosition(oMsg.oOrder, oMsg.oPosition, bHistorical, bNotifyClients)
                            sExceptionText = String.Empty
                            Log("######################### Order={0}, Position={1}: Order and Position successfully sent to OmniVest server.", oMsg.oOrder.ShortDescription(oMsg.sAccount), oMsg.oPosition.ShortDescription(oMsg.sAccount))
                        Catch ex As Exception
                            sExceptionText = ex.Message
                            CLogUtils.LogIt(String.Format("ORDER {0}, POSITION {1} (Trial={2}): Failed to send the OmniVest order and position, Error: {3}", oMsg.oOrder.ShortDescription(oMsg.sAccount), oMsg.oPosition.ShortDescription(oMsg.sAccount), nRetry, ex.ToString), CLogUtils.enuLogFrequency.enuNormal)
                            Continue For
                        End Try

                        Exit For
                    Next

                    If sExceptionText <> String.Empty Then
                        moOmniVestErrorsLock.EnterWriteLock()
                        Try
                            msOmniVestErrors &= "ORDER " & oMsg.oOrder.ShortDescription() & ", POSITION " & oMsg.oPosition.ShortDescription() & ": " & sExceptionText & vbNewLine
                        Finally
                            moOmniVestErrorsLock.ExitWriteLock()
                        End Try
                        Return False
                    End If
                End With

        End Select

        Return True
    End Function

    ''' <summary>
    ''' Builds the server position from a broker position. It adds the account's trade-plan base,
    ''' the normalized dates, a quantity rule that depends on whether the position is still open,
    ''' the funding style, and size as a fraction of equity.
    ''' </summary>
    Friend Function CreateOmniVestPositionFromOTPosition(ByVal oOTPosition As IPosition, ByVal sBroker As String, ByVal sAccount As String, ByVal nStrategyId As Integer, ByVal dCurrentEquity As Double) As PublisherPosition
        With oOTPosition
            'Get the tradeplanbase for the current position
            Dim oTradePlan As ITradePlan = goBrokerManager.TradePlanManager.TradePlan(sAccount, .Symbol, .Country, .Exchange, .SymbolType)
            Dim sTradePlanBase As String
            ' A symbol without a trade plan gets an empty base string.
            If oTradePlan Is Nothing Then
                sTradePlanBase = String.Empty
            Else
                sTradePlanBase = oTradePlan.TradePlanBase
            End If

            'ValueTrade sends 1/1/1900 inside ExitDate as dummy date if position is open which cause COMException
            Dim dEntryDate As Date = CUtility.UniversalTime(oOTPosition.EntryDate)
            Dim dExitDate As Date = CUtility.UniversalTime(oOTPosition.ExitDate)
            'An exit date earlier than the entry date is replaced with 1/1/1970
            dExitDate = IIf(dExitDate < dEntryDate, New Date(1970, 1, 1), dExitDate)

            Dim omniVestPosition As New PublisherPosition(nStrategyId, sAccount, sTradePlanBase, New SymbolInfo(.Symbol, .Country, .Exchange, .SymbolType))
            omniVestPosition.EntryDate = dEntryDate
            omniVestPosition.EntryPrice = CDec(.EntryPrice)
            omniVestPosition.ExitDate = dExitDate
            omniVestPosition.ExitPrice = CDec(.ExitPrice)
            omniVestPosition.Equity = CDec(dCurrentEquity)

            ' A 1970-01-01 exit date marks an open position, whose quantity is the pending buy
            ' plus pending sell quantity. A closed position instead reports the largest net size
            ' it reached, taken from its transactions.
            If dExitDate = New Date(1970, 1, 1) Then
                omniVestPosition.Quantity = CInt(.PendingBuyQuantity + .PendingSellQuantity)
            Else
                omniVestPosition.Quantity = CInt(DetermineMaxQuantity(oOTPosition))
            End If
            omniVestPosition.FundingStyle = FundingStyle(sBroker)
            omniVestPosition.CloseableQuantity = CInt(.CloseableQuantity)

            omniVestPosition.CurrentPL = CDec(.CurrentPL)
            omniVestPosition.RealizedPL = CDec(.RealizedPL)
            omniVestPosition.LastPrice = CDec(.LastPrice)
            omniVestPosition.StrategyId = nStrategyId

            ' Example: quantity 100, last price 50 and equity 10000 give QuantityPerc 0.5. A short
            ' of -100 also gives 0.5 because of Math.Abs. With equity 0, as in Connect, both
            ' percentages keep their default values.
            If dCurrentEquity > 0 Then
                omniVestPosition.QuantityPerc = Math.Abs(omniVestPosition.Quantity * .LastPrice) / dCurrentEquity
                omniVestPosition.CloseableQuantityPerc = Math.Abs(.CloseableQuantity * .LastPrice) / dCurrentEquity
            End If

            Return omniVestPosition
        End With
    End Function

    ''' <summary>
    ''' Builds the server order from a broker order, converting dates to universal time and prices
    ''' to Decimal and setting funding style, strategy, equity and a side index.
    ''' </summary>
    Friend Function CreateOmniVestOrderFromOTOrder(ByVal oOTOrder As IOrder, ByVal sBroker As String, ByVal nStrategyId As Integer, ByVal dCurrentEquity As Double) As PublisherOrder
        ' The broker name passed in is replaced by the default broker's name, which then decides
        ' the funding style below.
        sBroker = goBrokerManager.DefaultBroker.Broker

        Dim omniVestOrder As New PublisherOrder
        With oOTOrder
            omniVestOrder.Symbol = New SymbolInfo(.Symbol, .Country, .Exchange, .SymbolType)
            omniVestOrder.Date = CUtility.UniversalTime(oOTOrder.OrderDate)

            omniVestOrder.Action = .OrderAction
            omniVestOrder.Type = .OrderType
            omniVestOrder.Quantity = CInt(.Quantity)
            omniVestOrder.TIF = .TimeInForce

            omniVestOrder.LimitPrice = CDec(.LimitPrice)
            omniVestOrder.StopPrice = CDec(.StopPrice)

            ' Date.MinValue means no execution date, so the field is left at the PublisherOrder
            ' default instead of being converted.
            If .ExecutionDate <> Date.MinValue Then omniVestOrder.ExecutionDate = CUtility.UniversalTime(oOTOrder.ExecutionDate)

            omniVestOrder.ExecutionPrice = CDec(.ExecutionPrice)

            omniVestOrder.Event = .OrderEvent

            omniVestOrder.FundingStyle = FundingStyle(sBroker)

            omniVestOrder.StrategyId = nStrategyId

            omniVestOrder.Equity = CDec(dCurrentEquity)

            ' Example: quantity 200, last price 25 and equity 10000 give 0.5. Equity 0 leaves
            ' QuantityPerc unset.
            If omniVestOrder.Equity > 0 Then
                omniVestOrder.QuantityPerc = Math.Abs(.Quantity * .LastPrice) / dCurrentEquity
            End If

            omniVestOrder.LastPrice = CDec(.LastPrice)

            ' Buy and sell-short orders get index 0, and every other action gets 1.
            If .OrderAction = IOrder.enuOrderAction.enuBuy OrElse _
                .OrderAction = IOrder.enuOrderAction.enuSellShort Then
                omniVestOrder.Index = 0
            Else
                omniVestOrder.Index = 1
            End If

        End With

        Return omniVestOrder
    End Function

    ''' <summary>
    ''' Replays the position's transactions in order, keeping a running signed net quantity and
    ''' remembering the net value with the largest magnitude, sign included. Example: +100, +50,
    ''' -150 gives nets 100, 150 and 0, so the result is 150. A short of -200, +100, +100 gives
    ''' -200.
    ''' </summary>
    Private Function DetermineMaxQuantity(ByVal oPosition As IPosition) As Single
        Dim nMaxQuantity As Single
        Dim nNetQuantity As Single
        Dim nVolume As Single

        For nIndex As Integer = 0 To oPosition.NumTransactions - 1
            nVolume = oPosition.Transactions(nIndex).fQuantity

            nNetQuantity += nVolume

            ' The comparison is strict, so when magnitudes tie the earlier net value is kept.
            If Math.Abs(nNetQuantity) > Math.Abs(nMaxQuantity) Then
                nMaxQuantity = nNetQuantity
            End If

            ' Once the net returns to zero the position was flat, so later transactions never
            ' affect the result.
            If nNetQuantity = 0 Then Exit For
        Next

        Return nMaxQuantity
    End Function

    ''' <summary>
    ''' Sets the exit flag first so the worker stops after its current message, then disconnects
    ''' only after the thread is gone.
    ''' </summary>
    Public Sub Shutdown()
        mbExit = True

        'Shutdown the Elite Trader thread
        Try
            If moThreadElite IsNot Nothing Then
                ' Waits up to 10,000 ms for the worker to finish, then aborts it. Any exception
                ' here is logged, and the disconnect still runs.
                If moThreadElite.Join(10000) = False Then moThreadElite.Abort()
                moThreadElite = Nothing
            End If
        Catch ex As Exception
            Log("Failed to close Elite Trader thread: {0}", ex.Message)
        End Try

        DisconnectStrategyRunner()
    End Sub

End Class
