' Owns every broker client of the brokerage engine and makes one of them the default connection
' that real mode trades through, while game and lab modes go to their own controls. Initialize
' builds the shared services and registers each client with this object for broker, account, order
' and position events, then connects the saved default broker or falls back to the Paper client.
' Dispose tears the same pieces down, and Shutdown calls it after closing TradeView and the Elite
' manager. The event handlers log each change and, for accounts listed in mlistEliteAccounts and
' enabled in moOTUtility, forward orders and positions to moEliteTraderManager. That manager is
' created later by CreateEliteTraderDeferred, and UpdateEliteConnection rebuilds the
' enabled-account list whenever the default broker or licence changes. Chart drawing and mouse
' calls go to whichever trade plan manager fits the current mode.
Imports System.ComponentModel
Imports System.Reflection
Imports System.Security.Principal
Imports System.Resources
Imports System.Threading
Imports System.Runtime.InteropServices

Imports ZenveLor
Imports SyvaNo
Imports VelnoMex
Imports DorneNix
Imports VTMBTrading110
Imports VTInteractiveBrokers110
Imports VTDalveDex110
Imports ElroVan
Imports VTTradePlanEngine110

Partial Public Class CBrokerManager
	Implements IDisposable,
			 IBrokerManager,
			 IBrokerEventsNotify,
			 IAccountEventsNotify,
			 IOrderEventsNotify,
			 IPositionEventsNotify,
			 IOTVBAScriptNotify

#Region "Member Variables"
	''' <summary>
	''' Holds every broker client keyed by the name given to AddClient; Initialize fills it and
	''' ReInitSecurity may add live clients later when the licence changes. Lookups such as
	''' Client("Paper") and Client("SimulationMode") depend on those exact keys.
	''' </summary>
	Private mcolBrokers As IBrokerClientCollection = New CBrokerClientCollection
	''' <summary>
	''' The client real mode trades through. SetDefaultBrokerInternal clears it before each switch
	''' and assigns it only after a successful connect, so it is Nothing between a failed switch and
	''' the Paper fallback in SetDefaultBroker.
	''' </summary>
	Private moDefaultClient As IBrokerClient

	''' <summary>
	''' Set at the end of Dispose; CurrentTradePlanManager checks it so chart and mouse callbacks
	''' that arrive after teardown get Nothing instead of reaching released objects.
	''' </summary>
	Private mbDisposed As Boolean
	''' <summary>
	''' Re-entry guard for ConnectToBroker: while it is True, a second connect attempt returns False
	''' at once instead of starting a parallel connection.
	''' </summary>
	Private mbConnectingToBroker As Boolean
	''' <summary>
	''' Brokerage database opened in Initialize and handed to every client, the global trade plan
	''' manager and the lab and game controls; Dispose closes it after all of them are disposed.
	''' </summary>
	Private moBrokerageDB As DAO.Database

	Private moDataManager As CDataManager
	Private moAnalyzeManager As CAnalyzeManager
	Private moOTUtility As COTUtility
	''' <summary>
	''' Trade plan manager not tied to any connected broker. CurrentTradePlanManager(False) falls
	''' back to it in real mode when the default client is not connected, which keeps chart drawing
	''' working while disconnected.
	''' </summary>
	Private moDefaultTradePlanMgr As CTradePlanManager
	Private moAlertManager As CVTAlertManager
	Private moGameControl As IGameControl
	Private moLabControl As ILabControl
	Private moEliteTraderManager As CEliteTraderManager
	Private moReporting As CReporting
	Private moNotifyManager As CNotificationManager
	''' <summary>
	''' True when the default account should publish its trades to Elite. SetDefaultAccountForElite
	''' derives it from moOTUtility settings, ConnectToElite forces it on, and UpdateEliteConnection
	''' leaves the account list empty while it is False.
	''' </summary>
	Private mbTradingIntoElite As Boolean
	'Key is the local account, value is the elite account id
	Private mlistEliteAccounts As SortedList(Of String, Integer)
	''' <summary>
	''' A frmThreadSynch form handed to every client, the global trade plan manager and the live
	''' trade server; Initialize forces its window handle into existence before any of them is
	''' built.
	''' </summary>
	Private moThreadSynch As Object
	''' <summary>
	''' Live trade server connection shared by the Paper client and the live clients, while the
	''' simulation, lab and game clients receive Nothing in its place.
	''' </summary>
	Private moSWLiveTradeServer As CSWLiveTradeServerAPI

	''' <summary>
	''' Per-client event subscription handles, one collection per event stream; Initialize creates
	''' all four just before the advise loop and Dispose reads them back when unadvising.
	''' </summary>
	Private mcolBrokerEventHandles As System.Collections.Specialized.NameValueCollection
	Private mcolAccountEventHandles As System.Collections.Specialized.NameValueCollection
	Private mcolOrderEventHandles As System.Collections.Specialized.NameValueCollection
	Private mcolPositionEventHandles As System.Collections.Specialized.NameValueCollection
	''' <summary>
	''' Identifier assigned by the script notifier through the VBAScriptNotifyUniqueID setter and
	''' returned unchanged by its getter.
	''' </summary>
	Private mnVBAScriptUniqueID As Integer
	''' <summary>
	''' Chart id of the most recent MouseDown; the next MouseDown compares against it to detect a
	''' switch to another chart.
	''' </summary>
	Private msChartID As String

#End Region

	''' <summary>
	''' Teardown order: the default client is disconnected first, then every client is unsubscribed
	''' and disposed, then the live trade server, the service objects and the global trade plan
	''' manager, and finally the database and logging. Fields are cleared and mbDisposed raised so
	''' that later callbacks through CurrentTradePlanManager return Nothing rather than touching
	''' released objects.
	''' </summary>
	Private Sub Dispose() Implements IDisposable.Dispose
		'*******************************************************************************
		'Decription:  Releases all resources used by this class.
		'Parameters:  none
		'Returns:     none
		'*******************************************************************************
		Dim oClient As IBrokerClient

		'First disconnect the default client so that over ssl stay 
		'alive message will not come back and reconnect
		If moDefaultClient IsNot Nothing AndAlso moDefaultClient.Connected Then
			moDefaultClient.Disconnect()
		End If

		' Each client is unsubscribed from all four event streams using the handle looked up by
		' its Name, and only then disposed.
		For Each oClient In mcolBrokers.Clients
			oClient.UnadviseBrokerEvents(mcolBrokerEventHandles.Item(oClient.Name))
			oClient.UnadviseAccountEvents(mcolAccountEventHandles.Item(oClient.Name))
			oClient.UnadviseOrderEvents(mcolOrderEventHandles.Item(oClient.Name))
			oClient.UnadvisePositionEvents(mcolPositionEventHandles.Item(oClient.Name))
			oClient.Dispose()
		Next

		' The live trade server is disconnected before disposal and cleared; the clients that
		' shared it were disposed in the loop above.
		If moSWLiveTradeServer IsNot Nothing Then
			moSWLiveTradeServer.Disconnect()
			moSWLiveTradeServer.Dispose()
			moSWLiveTradeServer = Nothing
		End If

		If moAlertManager IsNot Nothing Then CType(moAlertManager, IDisposable).Dispose()
		If moGameControl IsNot Nothing Then moGameControl.Dispose()
		If moLabControl IsNot Nothing Then moLabControl.Dispose()
		If moNotifyManager IsNot Nothing Then moNotifyManager.Dispose()
		If moDataManager IsNot Nothing Then CType(moDataManager, IDisposable).Dispose()
		If moAnalyzeManager IsNot Nothing Then CType(moAnalyzeManager, IDisposable).Dispose()
		If moOTUtility IsNot Nothing Then moOTUtility.Dispose()

		If moDefaultTradePlanMgr IsNot Nothing Then
			moDefaultTradePlanMgr.ClearVBAFolder()
			moDefaultTradePlanMgr.Dispose()
		End If

		If moBrokerageDB IsNot Nothing Then
			' Closed only after every client, control and manager that was given this database has
			' been disposed.
			moBrokerageDB.Close()
		End If

		' Logging stops only after every component above has been shut down.
		Call SyvaNo.CLogUtils.Terminate()

		mcolBrokers = Nothing
		moDataManager = Nothing
		moAnalyzeManager = Nothing
		moOTUtility = Nothing
		moDefaultTradePlanMgr = Nothing
		moAlertManager = Nothing
		moBrokerageDB = Nothing
		moGameControl = Nothing
		moLabControl = Nothing
		' goSecurity is a shared global; clearing it makes the next Initialize create and
		' initialise a fresh licence object through the Nothing check there.
		goSecurity = Nothing
		mcolBrokerEventHandles = Nothing
		mcolAccountEventHandles = Nothing
		mcolOrderEventHandles = Nothing
		mcolPositionEventHandles = Nothing
		' Marks this object as disposed for CurrentTradePlanManager; SuppressFinalize then keeps
		' the runtime from finalising it.
		mbDisposed = True
		GC.SuppressFinalize(Me)

	End Sub

	''' <summary>
	''' Build order matters: the licence object and database come first, then the data and utility
	''' objects that every later service takes as constructor arguments, then the licence-dependent
	''' clients, the lab and game controls that look up clients by key, the event subscriptions, the
	''' one-time portfolio import and the default-broker connection. The CheckTradePlans and
	''' UploadPortfolio command-line options run last, once a default client exists.
	''' </summary>
	Private Sub Initialize(ByVal oSignalWatch As IOTSignalWatch, ByVal oDPMgr As IOTDPMgr, _
	 ByVal oOTAlertNotify As IAlertNotify, ByVal oOTFulcrumNotify As IFulcrumNotify, ByVal oOTOrderNotify As IOrderEventsNotify _
	 , ByVal oPositionNotify As IPositionEventsNotify, ByVal oOTOrderNotificationNotify As IOrderNotificationEventsNotify _
	 , ByVal oOTBrokerNotify As IBrokerEventsNotify, ByVal nCustNum As Integer) Implements IBrokerManager.Initialize
		'*******************************************************************************
		'Description:  Initializes the brokerage engine and connects the default broker.
		'Parameters:  notification objects and the customer number
		'Returns:     none
		'*******************************************************************************
		Dim oClient As IBrokerClient

		' Shown as the progress caption for the whole start-up and cleared at the end of this
		' method.
		goProcess.ProcessMajor = "Initializing Brokerage Engine"

		' The licence checks below (which live brokers exist) need the licence object.
		If goSecurity Is Nothing Then
			goSecurity = New VTIndi110.CSecurity
			goSecurity.Initialize()
		End If

		'Open the database
		moBrokerageDB = goDBEngine.OpenDatabase(VelnoMex.CDBUtils.BrokerageDBPath())

		'**********************************************
		' Connect the brokers
		'**********************************************
		Dim oSettings As New CBrokerSettings(VelnoMex.CDBUtils.BrokerageDBPath)

		moDataManager = New CDataManager(oSignalWatch, oDPMgr)
		' moOTUtility receives every outside notification sink plus the data manager, and the
		' analyser, alert manager, live server, trade plan manager and clients below all take it
		' as an argument, so it must be built before them.
		moOTUtility = New COTUtility(oSignalWatch, oOTAlertNotify, oOTFulcrumNotify, oOTOrderNotify, _
		 oPositionNotify, oOTOrderNotificationNotify, oOTBrokerNotify, moDataManager, nCustNum)

		'All structural changes to the Brokerage DB are handled in modDBUpdates.UpdateDB()
		modDBUpdates.UpdateDB(moBrokerageDB, moOTUtility)

		'***********************************
		'* See if we have ever connected to DalveDex on this computer before
		'***********************************
		Dim oIni As CIni
		Dim bEverConnectedDalveDex As Boolean

		oIni = New CIni(CDBUtils.BrokerageDBPath, CDBUtils.INITableName)
		' Reads the DalveDex/EverConnected flag from the INI table, with False as the value when
		' the entry is absent.
		bEverConnectedDalveDex = oIni.LoadData("DalveDex", "EverConnected", False)

		' The same INI object configures logging, archives the previous log and marks the start of
		' this session; it stays open until the default broker has been set.
		CLogUtils.Initialize(oIni)
		CLogUtils.ArchiveLog()
		CLogUtils.LogIt("********BrokerageEngine initialization (OT startup)..********", _
		 CLogUtils.enuLogFrequency.enuNormal)

		moNotifyManager = New CNotificationManager
		moAnalyzeManager = New CAnalyzeManager(moOTUtility)
		moThreadSynch = New frmThreadSynch : Dim hThreadSynch As IntPtr = CType(moThreadSynch, frmThreadSynch).Handle ' its window is made here, on the UI thread, for the clients' BeginInvoke
		moAlertManager = New CVTAlertManager(moDataManager, moAnalyzeManager, moOTUtility)
		' The live trade server receives moOTUtility.RelayEliteConnection as its callback,
		' together with the synch form.
		moSWLiveTradeServer = New CSWLiveTradeServerAPI(AddressOf moOTUtility.RelayEliteConnection, moThreadSynch)
		moDefaultTradePlanMgr = New CTradePlanManager(Nothing, Nothing, Nothing, moOTUtility, Nothing, moThreadSynch, moBrokerageDB, True)
		' Clears the VBA folder at start-up, as Dispose does on shutdown.
		moDefaultTradePlanMgr.ClearVBAFolder()

		' Four paper-based clients always exist: Paper in real mode with the live trade server,
		' Simulation in real mode with its last flag True, SimulationMode in lab mode and
		' Paper-GameMode in game mode. The lab and game controls below look up the last two by
		' these exact keys.
		mcolBrokers.AddClient("Paper", New CPaperClient(moDataManager, moAnalyzeManager, moOTUtility, moSWLiveTradeServer, _
		 moNotifyManager, moBrokerageDB, moThreadSynch, "", enuMode.REAL_MODE, False))
		mcolBrokers.AddClient("Simulation", New CPaperClient(moDataManager, moAnalyzeManager, moOTUtility, Nothing, _
		 moNotifyManager, moBrokerageDB, moThreadSynch, "Simulation", enuMode.REAL_MODE, True))
		mcolBrokers.AddClient("SimulationMode", New CPaperClient(moDataManager, moAnalyzeManager, moOTUtility, Nothing, _
		 moNotifyManager, moBrokerageDB, moThreadSynch, "SimulationMode", enuMode.LAB_MODE, False))
		mcolBrokers.AddClient("Paper-GameMode", New CPaperClient(moDataManager, moAnalyzeManager, moOTUtility, Nothing, _
		 moNotifyManager, moBrokerageDB, moThreadSynch, "Paper-GameMode", enuMode.GAME_MODE, False))
		' The licence decides the live clients: a DalveDex licence adds only CDalveDexClient;
		' otherwise GXTrader or brokerage rights add CTranscendClient under "GXTrader", and
		' brokerage rights add CMBClient, CIBClient and CDalveDexClient. ReInitSecurity applies
		' the same rules when the licence changes later.
		If goSecurity.AuthorizedDalveDex Then
			mcolBrokers.AddClient("DalveDex", New CDalveDexClient(moDataManager, moAnalyzeManager, moOTUtility, moSWLiveTradeServer, moNotifyManager, moBrokerageDB, moThreadSynch))
		Else
			If goSecurity.AuthorizedGXTrader OrElse goSecurity.AuthorizedBrokerage Then
				mcolBrokers.AddClient("GXTrader", New CTranscendClient(moDataManager, moAnalyzeManager, moOTUtility, moSWLiveTradeServer, moNotifyManager, moBrokerageDB, moThreadSynch))
			End If

			If goSecurity.AuthorizedBrokerage Then
				mcolBrokers.AddClient("MB Trading", New CMBClient(moDataManager, moAnalyzeManager, moOTUtility, moSWLiveTradeServer, moNotifyManager, moBrokerageDB, moThreadSynch))
				mcolBrokers.AddClient("Interactive Brokers", New CIBClient(moDataManager, moAnalyzeManager, moOTUtility, moSWLiveTradeServer, moNotifyManager, moBrokerageDB, moThreadSynch))
				mcolBrokers.AddClient("DalveDex", New CDalveDexClient(moDataManager, moAnalyzeManager, moOTUtility, moSWLiveTradeServer, moNotifyManager, moBrokerageDB, moThreadSynch))
			End If
		End If

		' The lab and game controls each own one paper client; DefaultBroker and
		' CurrentTradePlanManager return those clients in LAB_MODE and GAME_MODE instead of
		' moDefaultClient.
		moLabControl = New CLabControl(moDataManager, moAnalyzeManager, mcolBrokers.Client("SimulationMode"), moOTUtility, _
		 moNotifyManager, moAlertManager, moBrokerageDB)
		moGameControl = New CGameControl(moDataManager, moAnalyzeManager, mcolBrokers.Client("Paper-GameMode"), moOTUtility, moNotifyManager, moBrokerageDB)
		mcolBrokerEventHandles = New System.Collections.Specialized.NameValueCollection()
		mcolAccountEventHandles = New System.Collections.Specialized.NameValueCollection()
		mcolOrderEventHandles = New System.Collections.Specialized.NameValueCollection()
		mcolPositionEventHandles = New System.Collections.Specialized.NameValueCollection()

		' Subscribes this object to all four event streams of every registered client, including
		' those that never become the default, so events from any of them reach the handlers
		' below.
		For Each oClient In mcolBrokers.Clients
			oClient.AdviseBrokerEvents(Me, mcolBrokerEventHandles.Item(oClient.Broker))
			oClient.AdviseAccountEvents(Me, mcolAccountEventHandles.Item(oClient.Broker))
			oClient.AdviseOrderEvents(Me, mcolOrderEventHandles.Item(oClient.Broker))
			oClient.AdvisePositionEvents(Me, mcolPositionEventHandles.Item(oClient.Broker))
		Next

		'*****************************************
		' Get the previous default broker
		'*****************************************

		'First update our Portfolio with data that might have been in the old 
		'Client (5.x.x).  We only import this one time from the new Portfolio into Brokerage.DB
		ImportPortfolio(AppPath & OLD_PORTFOLIO_PATH, AppPath & OLD_OTDB_PATH)

		'Create the default broker 
		Dim sDefaultBroker As String
		' The saved default connection name; the next call gives the broker type stored for it,
		' which the prompt below compares with "Paper".
		sDefaultBroker = oSettings.GetDefaultBroker
		Dim sDefaultBrokerEntry As String
		sDefaultBrokerEntry = oSettings.GetBroker(sDefaultBroker)

		'***********************************************
		'  Check to see what the default startup mode for Brokerage is set
		'************************************************
		Dim bConnectToDefault As Boolean
		Dim bConnectAlways As Boolean
		' GetGlobalOptions fills both flags by reference; only bConnectToDefault is used below,
		' and GXTrader or DalveDex licences force it on.
		oSettings.GetGlobalOptions(bConnectAlways, bConnectToDefault)
		oSettings.Dispose()

		'***********************************************
		'  Do we connect to the default broker automatically
		'************************************************
		bConnectToDefault = bConnectToDefault OrElse goSecurity.AuthorizedGXTrader OrElse goSecurity.AuthorizedDalveDex

		Dim sMsg As String

		' The user is asked only when automatic connection is off and the saved broker type is not
		' Paper. Example: a saved live broker with the option off shows the Yes/No box, and No
		' connects the Paper client instead; a Paper default never prompts.
		If bConnectToDefault = False AndAlso StrComp(sDefaultBrokerEntry, "Paper", vbTextCompare) <> 0 Then
			sMsg = TL("Are you sure you want to connect to '%1' (%2)?", sDefaultBroker, sDefaultBrokerEntry)

			Dim nResult As DialogResult = CFormUtils.TopMostMessageBox(sMsg, TL("Connect to '%1'?", sDefaultBrokerEntry), MessageBoxButtons.YesNo)
			If nResult = Windows.Forms.DialogResult.Yes Then
				bConnectToDefault = True
			Else
				bConnectToDefault = False
			End If
		End If
		' bFromUI False keeps SetDefaultAccountForElite from showing the TradeView warning dialog
		' during start-up.
		If bConnectToDefault Then
			'*********************************
			' Set the broker
			'*********************************
			Call SetDefaultBroker(sDefaultBroker, False, "")
		Else
			Call SetDefaultBroker("Paper", False, "")
		End If

		'***********************************************
		'  Dispose of the Brokerage Info object
		'************************************************
		oIni.Dispose()

		'***********************************************
		'  Start looking for command line options
		'************************************************

		Dim oArgs As VelnoMex.CCommandLineArguments

		oArgs = New VelnoMex.CCommandLineArguments
		' CheckTradePlans is a switch with no value: when present, every open position of the
		' default client is checked for an active trade plan and each one without a plan is
		' written to the log.
		oArgs.AddArgument("CheckTradePlans", False)
		If oArgs.Parse(False, Nothing) Then
			'*******************************************************
			' Go through the open positions, see if there is any that does not have an active tradeplan
			'********************************************************
			Dim oAccount As IPositionManager
			Dim oClosed As ZenveLor.IPosition

			For Each oAccount In moDefaultClient.OpenPositionCollection.Positions
				For Each oClosed In oAccount.Positions
					' CurrentTradePlanManager(False) falls back to the global trade plan manager
					' when the default client is not connected, so this check still has a manager
					' to ask.
					If CurrentTradePlanManager(False).HasActiveTradePlan(oClosed.AccountName, oClosed.Symbol, oClosed.Country, oClosed.Exchange, oClosed.SymbolType) = False Then
						Log(String.Format("***************** NO ACTIVE TRADE PLAN: {0},{1},{2}", oClosed.AccountName, oClosed.Symbol, oClosed.EntryDate))
					End If
				Next
			Next
		End If

		' Runs after the default broker is connected; it returns at once when the command line is
		' empty.
		UploadPortfolioToOmnivest()

		goProcess.ProcessMajor = ""
	End Sub

	''' <summary>
	''' Command-line driven bulk upload. For each selected Elite account it finds the earliest
	''' activity, clamps it to /StartDate, marks the system as started, clears server data from the
	''' start date, sends executed historical orders and then open orders, and marks the system
	''' finished in a Finally block even when an account fails midway. Progress is shown through
	''' goProcess, and any exception is logged here instead of escaping into Initialize.
	''' </summary>
	Private Sub UploadPortfolioToOmnivest()
		Dim sAccounts As String
		Dim sError As String = String.Empty
		Dim sFinishError As String
		Dim sDate As String
		Dim dtStart As DateTime
		Dim sortAccounts As New SortedList(Of String, Integer)
		Dim sAccount As String
		Dim nAccountId As Integer
		Dim dOldestOrder As DateTime

		Try
			'/UploadPortfolio [/StartDate=<#7/28/2015#>] [/Accounts=<MB2-MAC,MB2-AAPL>] 
			If Interaction.Command().Trim().Length = 0 Then Return
			Dim args As New CCommandLineArguments
			args.AddArgument("UploadPortfolio", False)
			args.AddArgument("StartDate", True)
			args.AddArgument("Accounts", True)
			' First tries the full switch set; if that parse fails it retries without Accounts, so
			' a command line with only /UploadPortfolio and /StartDate is still accepted.
			If Not args.Parse(False, sAccounts) Then
				args = New CCommandLineArguments
				args.AddArgument("UploadPortfolio", False)
				args.AddArgument("StartDate", True)
				If Not args.Parse(False, sAccounts) Then Return
			End If

			' A successful parse does not prove /UploadPortfolio was given; Match confirms it
			' before anything is uploaded.
			If Not args.Match("UploadPortfolio") Then Return

			' Without /StartDate the start is Date.MinValue, so the clamp below never moves an
			' account's start. CDate parses the text with the current culture and throws on bad
			' input, which the outer Catch logs.
			If Not args.Match("StartDate", sDate) Then
				dtStart = Date.MinValue
			Else
				dtStart = CDate(sDate)
			End If

			' A missing /Accounts, or the word ALL in any letter case, selects every Elite
			' account.
			If Not args.Match("Accounts", sAccounts) Then
				sAccounts = ""
			ElseIf String.Compare(sAccounts.Trim(), "ALL", True) = 0 Then
				sAccounts = ""
			End If

			' Fails fast with the broker name in the message when the default broker is not
			' connected; the outer Catch logs it.
			If Not moDefaultClient.Connected Then
				Throw New ApplicationException(String.Format("CBrokerManager.UploadPortfolio error: Broker {0} not connected", moDefaultClient.Name))
			End If

			If Not moEliteTraderManager.ValidateConnection(sError) Then
				Throw New ApplicationException(String.Format("CBrokerManager.UploadPortfolio error: {0}", sError))
			End If

			' With no account filter sortAccounts refers to the same list object as
			' mlistEliteAccounts. Otherwise only names present in mlistEliteAccounts are kept,
			' without trimming: for /Accounts=A,B where only A is enabled one entry remains, and
			' "A, B" would look up " B" with its leading space.
			If sAccounts.Length = 0 Then
				sortAccounts = mlistEliteAccounts
			Else
				Dim accounts() As String = sAccounts.Split(","c)

				For Each sAccount In accounts
					If mlistEliteAccounts.TryGetValue(sAccount, nAccountId) Then
						sortAccounts.Add(sAccount, nAccountId)
					End If
				Next
			End If

			' No matching accounts ends the run with a warning before anything is sent.
			If sortAccounts.Count = 0 Then
				MsgBox("No accounts found to be syncronized. Please check the command line.", MsgBoxStyle.Exclamation, "No Accounts Found")
				Return
			End If

			' The user must answer Yes; any other answer stops the upload before the first
			' account.
			If MsgBox("Uploading portfolio to OmniVest server starting with " & dtStart.ToShortDateString() & "." & vbCrLf &
					  "MAKE SURE YOUR COMPUTER TIMEZONE IS SET to same timezone BROKERAGE.OTD was generated (usually CENTRAL TIME) !!!" & vbCrLf &
					  vbCrLf & "Are you sure you want to proceed?",
					  MsgBoxStyle.Question + MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then

				Return
			End If

			Dim totalAccounts As Integer = sortAccounts.Count
			Dim currentAccountIndex As Integer = 0

			For Each sAccount In sortAccounts.Keys
				' Date.MaxValue from PortfolioStartDate means the account has no positions or
				' orders at all, so it is skipped; skipped accounts do not advance the progress
				' counter.
				dOldestOrder = PortfolioStartDate(sAccount)
				If dOldestOrder = Date.MaxValue Then
					Continue For
				End If

				' Clamp: if the earliest activity predates /StartDate, uploading starts at
				' /StartDate, so the older orders are filtered out below.
				If dOldestOrder < dtStart Then
					dOldestOrder = dtStart
				End If

				nAccountId = sortAccounts.Item(sAccount)

				' PublishSystemStarted must succeed before any data goes out; on failure the
				' account is skipped before the Try, so no completion is reported for it.
				If Not moEliteTraderManager.PublishSystemStarted(nAccountId, sError) Then
					MsgBox(String.Format(sAccount & ": PublishSystemStarted failed  - {0}", sError), MsgBoxStyle.Exclamation)
					Continue For
				End If

				Try
					' CleanupSystem receives dtStart, the command-line start, while orders are
					' filtered by the clamped dOldestOrder. If cleanup fails, Continue For still
					' passes through the Finally, so the system is reported finished.
					If Not moEliteTraderManager.CleanupSystem(sortAccounts.Item(sAccount), dtStart, sError) Then
						MsgBox(String.Format("Failed to cleanup strategy {0} - {1}", sAccount, sError), MsgBoxStyle.Exclamation)
						Continue For
					End If

					'Send historical orders
					For Each oo As IOrder In GetOrdersSortedByDate(moDefaultClient.HistOrderCollection.Orders)
						If String.Compare(oo.AccountName, sAccount, True) = 0 AndAlso
							oo.OrderEvent = IOrder.enuOrderEvent.enuOrderExecuted Then

							If oo.OrderDate >= dOldestOrder OrElse oo.ExecutionDate >= dOldestOrder Then
								Dim order As IOrder = oo.Clone()
								Log(String.Format("################## SENDING HIST ORDER: {0},{1},{2}", order.AccountName, order.Symbol, order.OrderDate))
								goProcess.ProcessMajor = TL("Uploading historical order for " & order.Symbol & " (" & order.AccountName & ")...")
								' DoEvents lets the progress caption repaint during the long loop,
								' and also lets other UI events run between orders.
								Application.DoEvents()

								' A failed save is only logged; the loop carries on with the next
								' order.
								If Not moEliteTraderManager.SaveEliteTraderOrder(order, sortAccounts.Item(order.AccountName), True, True, sError) Then
									Log("{0},{1},{2}.{3}: Failed to submit the open order to EliteTrader/OmniVest server", sortAccounts.Item(order.AccountName), order.AccountName, order.Symbol, order.OrderDate)
								End If
							End If
						End If
					Next

					'Send open orders
					For Each oo As IOrder In GetOrdersSortedByDate(moDefaultClient.OpenOrderCollection.Orders)
						' Open orders of this account are sent whatever their order event, unlike
						' the historical ones above, which must be executed.
						If String.Compare(oo.AccountName, sAccount, True) = 0 Then
							If oo.OrderDate >= dOldestOrder OrElse oo.ExecutionDate >= dOldestOrder Then
								Dim order As IOrder = oo.Clone()
								Log(String.Format("################## SENDING OPEN ORDER: {0},{1},{2}", order.AccountName, order.Symbol, order.OrderDate))
								goProcess.ProcessMajor = TL("Uploading open order for " & order.Symbol & " (" & order.AccountName & ")...")
								Application.DoEvents()

								If Not moEliteTraderManager.SaveEliteTraderOrder(order, sortAccounts.Item(order.AccountName), True, True, sError) Then
									Log("{0},{1},{2},{3}: Failed to submit the open order to EliteTrader/OmniVest server", sortAccounts.Item(order.AccountName), order.AccountName, order.Symbol, order.OrderDate)
								End If
							End If
						End If
					Next
				Finally
					' Reports completion for every account that got past PublishSystemStarted,
					' with fixed dates and no order or position lists. The message box shows at
					' most the first 1000 characters of the error; the full text goes to the log.
					If Not moEliteTraderManager.PublishSystemFinished(nAccountId, New DateTime(1900, 1, 1), New DateTime(1900, 1, 1), Nothing, Nothing, String.Empty, sFinishError) Then
						Log("PublishStrategyFinished failed! {0}{1}{0}", vbCrLf, sFinishError)
						MsgBox(String.Format("PublishStrategyFinished failed - {0}...!{1}Check the log file for more details.", sFinishError.Substring(0, Math.Min(1000, sFinishError.Length)), vbCrLf), MsgBoxStyle.Exclamation)
					End If
				End Try

				currentAccountIndex += 1
				' Example: with 4 accounts, after the third one completes the percentage is 3 / 4
				' * 100 = 75.
				goProcess.ProcessPercent = (currentAccountIndex / totalAccounts) * 100
			Next

			goProcess.ProcessMajor = TL("Upload portfolio to OmniVest completed.")

		Catch ex As Exception
			' Any exception, including a bad /StartDate or an unconnected broker, ends the whole
			' upload here and is logged.
			LogException(ex, True)
		End Try
	End Sub

	''' <summary>
	''' Returns a new list ordered by symbol, then order date, then order action, so each symbol's
	''' orders are sent together in date order; the input list keeps its order.
	''' </summary>
	Private Function GetOrdersSortedByDate(ByVal colOrders As List(Of IOrder)) As IList(Of IOrder)
		Return (From o As IOrder In colOrders
				Order By o.Symbol,
						 o.OrderDate,
						 o.OrderAction
				Select o).ToList()

	End Function

	''' <summary>
	''' Builds the Elite publisher order and position lists for the named accounts, or all Elite
	''' accounts when sAccounts is empty, from four sources of the default client: closed positions,
	''' executed historical orders, open positions and open orders. An item is kept when either of
	''' its two dates is on or after dPastDate. Both ByRef lists are always recreated, so an empty
	''' account selection returns two empty lists.
	''' </summary>
	Private Sub GetOrdersAndPositionsPastDate(ByVal dPastDate As DateTime, ByVal sAccounts As String,
											  ByRef colOrders As List(Of StrategyRunner.PublisherOrder), ByRef colPositions As List(Of StrategyRunner.PublisherPosition))
		Dim accounts() As String
		Dim sortAccounts As New SortedList(Of String, Integer)
		Dim sAccount As String
		Dim nAccountId As Integer

		colOrders = New List(Of StrategyRunner.PublisherOrder)
		colPositions = New List(Of StrategyRunner.PublisherPosition)

		If sAccounts.Length = 0 Then
			sortAccounts = mlistEliteAccounts
		Else
			accounts = sAccounts.Split(","c)

			For Each sAccount In accounts
				If mlistEliteAccounts.TryGetValue(sAccount, nAccountId) Then
					sortAccounts.Add(sAccount, nAccountId)
				End If
			Next
		End If

		If sortAccounts.Count = 0 Then
			Return
		End If

		' The broker name and each account's equity come from the global broker manager's
		' DefaultBroker, while the collections below are read from moDefaultClient; an account
		' missing there contributes equity 0.
		Dim sBroker As String = VelnoMex.modUtilityMain.goBrokerManager.DefaultBroker.Broker
		Dim oAccount As ZenveLor.IAccount
		Dim dEquity As Double

		For Each sAccount In sortAccounts.Keys
			oAccount = VelnoMex.modUtilityMain.goBrokerManager.DefaultBroker.AccountCollection.Account(sAccount)
			If oAccount IsNot Nothing Then
				dEquity = oAccount.CurrentEquity
			Else
				dEquity = 0
			End If

			For Each oPositions As ZenveLor.IPositionManager In moDefaultClient.HistPositionCollection.Positions
				For Each oPosition As ZenveLor.IPosition In oPositions.Positions
					If String.Compare(oPosition.AccountName, sAccount, True) = 0 Then
						' Example: with dPastDate at midnight today, a position opened last week
						' but closed today is included because its exit date qualifies.
						If oPosition.EntryDate >= dPastDate OrElse oPosition.ExitDate >= dPastDate Then
							colPositions.Add(moEliteTraderManager.CreateOmniVestPositionFromOTPosition(oPosition, sBroker, sAccount, sortAccounts.Item(sAccount), dEquity))
						End If
					End If
				Next
			Next

			For Each oOrder As IOrder In moDefaultClient.HistOrderCollection.Orders
				If String.Compare(oOrder.AccountName, sAccount, True) = 0 AndAlso
					oOrder.OrderEvent = IOrder.enuOrderEvent.enuOrderExecuted Then

					If oOrder.OrderDate >= dPastDate OrElse oOrder.ExecutionDate >= dPastDate Then
						colOrders.Add(moEliteTraderManager.CreateOmniVestOrderFromOTOrder(oOrder, sBroker, sortAccounts.Item(sAccount), dEquity))
					End If
				End If
			Next

			For Each oPositions As IPositionManager In moDefaultClient.OpenPositionCollection.Positions
				For Each oPosition As ZenveLor.IPosition In oPositions.Positions
					If String.Compare(oPosition.AccountName, sAccount, True) = 0 Then
						If oPosition.EntryDate >= dPastDate OrElse oPosition.ExitDate >= dPastDate Then
							colPositions.Add(moEliteTraderManager.CreateOmniVestPositionFromOTPosition(oPosition, sBroker, sAccount, sortAccounts.Item(sAccount), dEquity))
						End If
					End If
				Next
			Next

			For Each oOrder As ZenveLor.IOrder In moDefaultClient.OpenOrderCollection.Orders
				If String.Compare(oOrder.AccountName, sAccount, True) = 0 Then
					If oOrder.OrderDate >= dPastDate OrElse oOrder.ExecutionDate >= dPastDate Then
						colOrders.Add(moEliteTraderManager.CreateOmniVestOrderFromOTOrder(oOrder, sBroker, sortAccounts.Item(sAccount), dEquity))
					End If
				End If
			Next
		Next
	End Sub

	''' <summary>
	''' Scans open positions by entry date, open orders by order date, closed positions by entry
	''' date and executed historical orders by order date, matching the account case-insensitively,
	''' and returns the earliest date found. Starting from Date.MaxValue means an account with no
	''' activity returns Date.MaxValue, which UploadPortfolioToOmnivest treats as nothing to upload.
	''' </summary>
	Private Function PortfolioStartDate(ByVal sAccount As String) As DateTime
		Dim dStart As DateTime = DateTime.MaxValue
		Dim oClosedPositionManager As IPositionManager
		Dim oClosedPosition As IPosition
		Dim oOpenOrder As IOrder
		Dim oHistPosition As IPosition
		Dim oHistOrder As IOrder

		'Look for the oldest open position
		For Each oClosedPositionManager In moDefaultClient.OpenPositionCollection.Positions
			' Despite the variable names, this first loop walks the open positions of the default
			' client.
			For Each oClosedPosition In oClosedPositionManager.Positions
				If String.Compare(oClosedPosition.AccountName, sAccount, True) = 0 Then
					If oClosedPosition.EntryDate < dStart Then
						dStart = oClosedPosition.EntryDate
					End If
				End If
			Next
		Next

		'Look for the oldest open order
		For Each oOpenOrder In moDefaultClient.OpenOrderCollection.Orders
			If String.Compare(oOpenOrder.AccountName, sAccount, True) = 0 Then
				If oOpenOrder.OrderDate < dStart Then
					dStart = oOpenOrder.OrderDate
				End If
			End If
		Next

		'Look for the oldest closed position
		For Each oClosedPositionManager In moDefaultClient.HistPositionCollection.Positions
			For Each oHistPosition In oClosedPositionManager.Positions
				If String.Compare(oHistPosition.AccountName, sAccount, True) = 0 Then
					If oHistPosition.EntryDate < dStart Then
						dStart = oHistPosition.EntryDate
					End If
				End If
			Next
		Next

		'Look for the oldest executed order
		For Each oHistOrder In moDefaultClient.HistOrderCollection.Orders
			' Only executed orders count here, so an old order that never executed does not pull
			' the start date back.
			If oHistOrder.OrderEvent = IOrder.enuOrderEvent.enuOrderExecuted AndAlso
			 String.Compare(oHistOrder.AccountName, sAccount, True) = 0 Then

				If oHistOrder.OrderDate < dStart Then
					dStart = oHistOrder.OrderDate
				End If
			End If
		Next


		Return dStart
	End Function

	''' <summary>
	''' Re-reads the licence and adds any live clients it now allows; existing clients are never
	''' removed. With brokerage rights but no GXTrader rights, a DalveDex licence adds only
	''' CDalveDexClient, otherwise the CMBClient, CIBClient and CDalveDexClient entries are added.
	''' Brokerage without DalveDex also adds the GXTrader client. The broker list is refreshed only
	''' when something was added, while the Elite list and the trade plan module are refreshed every
	''' time.
	''' </summary>
	Private Sub ReInitSecurity() Implements IBrokerManager.ReInitSecurity
		'*****************************************************************************
		'Description:  When security information changes normally when authenticating to
		'							 the webserver, -- also check the license of the system
		'Parameters: none
		'Returns:     noting
		'*****************************************************************************
		Dim bChanged As Boolean
		' Does nothing before Initialize has created both the licence object and the utility
		' object.
		If goSecurity IsNot Nothing And moOTUtility IsNot Nothing Then
			goSecurity.Initialize()

			If Not goSecurity.AuthorizedGXTrader AndAlso goSecurity.AuthorizedBrokerage Then

				If goSecurity.AuthorizedDalveDex Then
					'************************************************
					'         Swaps WELRITEC with DalveDex client "Container 1" -- for Elite
					'************************************************
					'If the license says the customer is authorized to trade with DalveDex,
					'then DalveDex is set in the container rather than WELRITEC.

					If mcolBrokers.ContainsClient("DalveDex") = False Then
						mcolBrokers.AddClient("DalveDex", New CDalveDexClient(moDataManager, moAnalyzeManager, moOTUtility, moSWLiveTradeServer, moNotifyManager, moBrokerageDB, moThreadSynch))
						bChanged = True
					End If

				Else
					'Not authorized for DalveDex, restore brokerage back
					If mcolBrokers.ContainsClient("MB Trading") = False Then
						mcolBrokers.AddClient("MB Trading", New CMBClient(moDataManager, moAnalyzeManager, moOTUtility, moSWLiveTradeServer, moNotifyManager, moBrokerageDB, moThreadSynch))
						bChanged = True
					End If
					If mcolBrokers.ContainsClient("Interactive Brokers") = False Then
						mcolBrokers.AddClient("Interactive Brokers", New CIBClient(moDataManager, moAnalyzeManager, moOTUtility, moSWLiveTradeServer, moNotifyManager, moBrokerageDB, moThreadSynch))
						bChanged = True
					End If
					If mcolBrokers.ContainsClient("DalveDex") = False Then
						mcolBrokers.AddClient("DalveDex", New CDalveDexClient(moDataManager, moAnalyzeManager, moOTUtility, moSWLiveTradeServer, moNotifyManager, moBrokerageDB, moThreadSynch))
						bChanged = True
					End If
				End If
			End If
			' Rebuilds mlistEliteAccounts for the current default broker without showing message
			' boxes.
			UpdateEliteConnection(False)

			If goSecurity.AuthorizedBrokerage AndAlso Not goSecurity.AuthorizedDalveDex Then
				' can only add WELRITEC if we don't have TK as a customer... TK client is already there as the alternative back-up
				If mcolBrokers.ContainsClient("GXTrader") = False Then
					mcolBrokers.AddClient("GXTrader", New CTranscendClient(moDataManager, moAnalyzeManager, moOTUtility, moSWLiveTradeServer, moNotifyManager, moBrokerageDB, moThreadSynch))
					bChanged = True
				End If
			End If

			If bChanged Then
				moOTUtility.RefreshBrokerList()
			End If
			'*********************************
			' Also restart the tradeplan module 
			'*********************************
			VTTradePlanEngine110.modTradePlanEngine.ReInitSecurity()
			' Reloads the template cache after the trade plan module has refreshed its own
			' security state.
			moDefaultTradePlanMgr.CacheTemplates()
		End If
	End Sub

	''' <summary>
	''' One-time migration: when the old portfolio file exists and a Paper client is registered, the
	''' Paper client is connected, imports the file's orders and positions, the alert manager
	''' imports alerts from the same file and the OT database, and then the Paper client is
	''' disconnected and the file deleted.
	''' </summary>
	Private Sub ImportPortfolio(ByVal sPortfolioDBPath As String, ByVal sOTDBPath As String) Implements IBrokerManager.ImportPortfolio
		'*******************************************************************************
		'Description:  Imports the old portfolio
		'Parameters:  portfolio path, OT database path
		'Returns:     none
		'*******************************************************************************
		Dim ofilPort As New IO.FileInfo(sPortfolioDBPath)
		If mcolBrokers.ContainsClient("Paper") = False Then Return
		If ofilPort.Exists = False Then Return

		'We want to import the portfolio only once.
		Dim oBroker As IBrokerClient

		oBroker = mcolBrokers.Client("Paper")

		With oBroker
			' All connection arguments are empty, zero or False for the Paper client.
			.Connect("", "", "", "", 0, 0, "", "", 0, 0, "", "", String.Empty, String.Empty, False, "")

			'Import the orders and positions into the default paper broker's Portfolio.  
			oBroker.ImportPortfolio(sPortfolioDBPath)
		End With

		'Import the Alerts into the new Alert manager Client
		CType(moAlertManager, IAlertManager).ImportAlerts(sPortfolioDBPath, sOTDBPath)

		'Archive the portfolio file by deleting it, so we don't import it again
		oBroker.Disconnect()
		' Deletion is reached only after both imports return; an exception in either leaves the
		' file in place for the next start.
		ofilPort.Delete()
	End Sub

	''' <summary>
	''' Recalculates the Paper portfolio: every distinct instrument of the open orders and open
	''' positions gets the same vote call on the client and on its trade plan manager at the current
	''' periodicity, followed by a chart refresh, and the time is stored in the INI table for
	''' PortfolioDateUpdated. Any client other than a connected Paper client returns at once.
	''' </summary>
	Private Sub UpdatePortfolio() Implements IBrokerManager.UpdatePortfolio
		'******************************************************************************
		'Description:  Updates the portfolio with the latest values
		'				Recalc the portfolio with the latest pricing values
		'Parameters: none
		'Returns:     noting
		'******************************************************************************
		Dim nEndMinute As Short
		Dim ePeriodicity As enuPeriodicity
		Dim ini As CIni
		Dim oAnalyze As ZenveLor.INSAnalyzeNotify
		Dim oOrder As IOrder
		Dim oPositionManager As IPositionManager
		Dim sKey As String
		Dim oSymbolInfo As TypeSymbolInfo

		If moDefaultClient IsNot Nothing Then

			If moDefaultClient.Connected = False Then Return
			If StrComp(moDefaultClient.Name, "Paper", vbTextCompare) <> 0 Then Return

			'Recalc the portfolio
			goProcess.ProcessMajor = TL("Updating portfolio with latest data.")
			' Fills the current periodicity and end minute by reference; both are passed unchanged
			' to every vote call below.
			moOTUtility.GetCurrentPC(ePeriodicity, nEndMinute)

			Dim colSymbols As New SortedList

			'Making sure that the symbol is added to the update list only once. 
			For Each oOrder In moDefaultClient.OpenOrderCollection.Orders
				' The key joins symbol, country, exchange and symbol type with dashes: symbol XYZ,
				' country 1, exchange EX and type 0 give "XYZ-1-EX-0". An order and a position in
				' the same instrument share one key, so that instrument is recalculated once.
				sKey = oOrder.Symbol & "-" & oOrder.Country & "-" & oOrder.Exchange & "-" & oOrder.SymbolType

				If colSymbols.Contains(sKey) = False Then
					oSymbolInfo = New TypeSymbolInfo
					oSymbolInfo.sName = oOrder.Symbol
					oSymbolInfo.sCountry = oOrder.Country
					oSymbolInfo.sExchange = oOrder.Exchange
					oSymbolInfo.nSymbolType = oOrder.SymbolType

					colSymbols.Add(sKey, oSymbolInfo)
				End If
			Next

			For Each oPositionManager In moDefaultClient.OpenPositionCollection.Positions
				sKey = oPositionManager.Symbol & "-" & oPositionManager.Country & "-" & oPositionManager.Exchange & "-" & oPositionManager.SymbolType

				If colSymbols.Contains(sKey) = False Then
					oSymbolInfo = New TypeSymbolInfo
					oSymbolInfo.sName = oPositionManager.Symbol
					oSymbolInfo.sCountry = oPositionManager.Country
					oSymbolInfo.sExchange = oPositionManager.Exchange
					oSymbolInfo.nSymbolType = oPositionManager.SymbolType

					colSymbols.Add(sKey, oSymbolInfo)
				End If
			Next

			'Iterate through the collection and handle the symbols only.
			For Each oSymbolInfo In colSymbols.Values
				' The default client and its trade plan manager are both reached through
				' INSAnalyzeNotify; each receives the same call with empty text, zero values and
				' enuSignalsNone for both signal arguments.
				oAnalyze = moDefaultClient

				'Recalc the current 
				oAnalyze.NotifyVote(oSymbolInfo.sName, oSymbolInfo.sCountry, oSymbolInfo.sExchange, oSymbolInfo.nSymbolType, ePeriodicity, nEndMinute, "", "", 0, 0, 0, 0, 0, 0, enuSignals.enuSignalsNone, enuSignals.enuSignalsNone)

				oAnalyze = moDefaultClient.TradePlanManager
				oAnalyze.NotifyVote(oSymbolInfo.sName, oSymbolInfo.sCountry, oSymbolInfo.sExchange, oSymbolInfo.nSymbolType, ePeriodicity, nEndMinute, "", "", 0, 0, 0, 0, 0, 0, enuSignals.enuSignalsNone, enuSignals.enuSignalsNone)

				'What this does is also force a recalc of the pure valuation 
				moOTUtility.RefreshChart(oSymbolInfo.sName, oSymbolInfo.sCountry, oSymbolInfo.sExchange, oSymbolInfo.nSymbolType)
			Next

			'Remember that we updated the portfolio
			ini = New CIni(VelnoMex.CDBUtils.BrokerageDBPath, VelnoMex.CDBUtils.INITableName)
			' Stored with Now(), so PortfolioDateUpdated reports the local time of the last
			' recalculation.
			ini.SaveData(INI_SECTION_LOG, INI_ITEM_PORTFOLIO_UPDATED, Now())
			ini.Dispose()

			goProcess.ProcessMajor = ""
		End If
	End Sub

	''' <summary>
	''' Builds the broker name list: the user-defined names from the settings, then Paper and
	''' Simulation, then DalveDex alone or GXTrader and DalveDex depending on the licence; the array
	''' is sorted and its length returned. Example: names B and A with brokerage rights but no
	''' DalveDex licence give A, B, DalveDex, GXTrader, Paper, Simulation and the result 6.
	''' </summary>
	Private Function BrokerList(ByRef asBrokers() As String) As Integer Implements IBrokerManager.BrokerList
		'*******************************************************************************
		'Description:  Returns a list of valid brokers
		'Parameters:  array of brokers
		'Returns:     Count of brokers in the array
		'*******************************************************************************
		Dim nCount As Integer
		Dim nIndex As Integer
		Dim oSettings As CBrokerSettings
		Dim i As Integer
		Dim sBrokers() As String

		oSettings = New CBrokerSettings(VelnoMex.CDBUtils.BrokerageDBPath)

		'Get the user defined brokers
		nCount = oSettings.GetNames(sBrokers)
		oSettings.Dispose()

		'Dump all items into our local array
		For i = 0 To nCount - 1
			' ReDim Preserve grows the caller's array one slot at a time from index 0, so any
			' entries it held before the call are overwritten or dropped.
			ReDim Preserve asBrokers(nIndex)
			asBrokers(nIndex) = sBrokers(i)
			nIndex += 1
		Next i

		'Add the paper broker
		ReDim Preserve asBrokers(nIndex)
		asBrokers(nIndex) = "Paper"
		nIndex += 1

		'Add the simulation broker
		ReDim Preserve asBrokers(nIndex)
		asBrokers(nIndex) = "Simulation"
		nIndex += 1

		'Now add the ones that are only supported with specific accounts.
		If goSecurity.AuthorizedBrokerage OrElse goSecurity.AuthorizedDalveDex() OrElse goSecurity.AuthorizedGXTrader() Then
			ReDim Preserve asBrokers(nIndex)

			If goSecurity.AuthorizedDalveDex() Then
				asBrokers(nIndex) = "DalveDex"
			Else
				asBrokers(nIndex) = "GXTrader"
				nIndex += 1
				ReDim Preserve asBrokers(nIndex)
				asBrokers(nIndex) = "DalveDex"
			End If

			nIndex += 1
		End If

		' Sorting happens once all names are in, so the caller gets alphabetical order rather than
		' insertion order.
		Array.Sort(asBrokers)

		Return nIndex
	End Function

	''' <summary>
	''' Resolves a saved connection name to its broker type and settings, keeps the current
	''' connection when it already matches, otherwise reconnects through SetDefaultBrokerInternal
	''' and falls back to Paper if that fails. The saved default and moOTUtility follow whichever
	''' broker ends up active, then the Elite state, the connection relay and the charts are
	''' refreshed. The return value belongs to the requested broker, so a fallback to Paper still
	''' returns False.
	''' </summary>
	Private Function SetDefaultBroker(ByVal sName As String, ByVal bFromUI As Boolean, ByRef sError As String) As Boolean Implements IBrokerManager.SetDefaultBroker
		'*******************************************************************************
		'Description:  Sets the default broker to act as
		'Parameters:  name of the broker
		'Returns:     False if failed to set the broker due to invalid information
		'*******************************************************************************
		Dim sBroker As String
		Dim nPort As Integer
		Dim nClientID As Integer
		Dim nTimeout As Integer
		Dim fLeverage As Single
		Dim sHost As String
		Dim sSpotCode As String
		Dim sContributor As String
		Dim sPrimaryExchange As String
		Dim sDefaultCurrency As String
		Dim sUserID As String
		Dim sPassword As String
		Dim bConnected As Boolean

		Dim settings As New CBrokerSettings(VelnoMex.CDBUtils.BrokerageDBPath)

		If sName Is Nothing Then
			sError = TL("A broker connection name must be given to switch brokers.")
			Return False
		Else
			sBroker = settings.GetBroker(sName)
		End If

		' A name with no stored broker type fails here with a message naming it.
		If sBroker Is Nothing OrElse sBroker.Length = 0 Then
			settings.Dispose()
			sError = TL("Broker connection with name '%1' does not exist!", sName)
			Return False
		End If

		' All connection details are loaded for the name, and are used both for the match test and
		' for a reconnect.
		settings.GetBrokerInfo(sName, sUserID, sPassword, sHost, nPort, nClientID, nTimeout, fLeverage, sSpotCode, sContributor, sPrimaryExchange, sDefaultCurrency)

		'If we are already connected, then don't change
		If moDefaultClient IsNot Nothing AndAlso moDefaultClient.Connected Then
			' Clients with a separate host match only when name, host, port, client id, timeout,
			' leverage and both forex settings are equal, with text compared case-insensitively.
			' Example: same name and host but a different port counts as a change, so the client
			' is reconnected.
			If moDefaultClient.UsesSeperateHost Then
				If (StrComp(sName, moDefaultClient.Name, CompareMethod.Text) = 0 And _
				  StrComp(moDefaultClient.Host, sHost, CompareMethod.Text) = 0 And _
				  moDefaultClient.Port.CompareTo(nPort) = 0 And _
				  moDefaultClient.ClientID.CompareTo(nClientID) = 0 And _
				  moDefaultClient.Timeout.CompareTo(nTimeout) = 0 And _
				  moDefaultClient.MaxLeverage.CompareTo(fLeverage) = 0 And _
				  StrComp(moDefaultClient.ForexSpotCode, sSpotCode, CompareMethod.Text) = 0 And _
				  StrComp(moDefaultClient.ForexContributor, sContributor, CompareMethod.Text) = 0) Then
					bConnected = True
				End If
			Else
				' For other clients the same name is enough when the client is paper-based or a
				' CTranscendClient; otherwise user id, password and timeout must also match,
				' together with leverage and both forex settings.
				If StrComp(sName, moDefaultClient.Name, CompareMethod.Text) = 0 Then
					bConnected = (moDefaultClient.PaperBased OrElse TypeOf moDefaultClient Is ElroVan.CTranscendClient)
					If (Not bConnected AndAlso _
						(StrComp(moDefaultClient.UserID, sUserID, CompareMethod.Text) = 0 And _
						StrComp(moDefaultClient.Password, sPassword, CompareMethod.Text) = 0 And _
						moDefaultClient.Timeout.CompareTo(nTimeout) = 0)) And _
						moDefaultClient.MaxLeverage.CompareTo(fLeverage) = 0 And _
						StrComp(moDefaultClient.ForexSpotCode, sSpotCode, CompareMethod.Text) = 0 And _
						StrComp(moDefaultClient.ForexContributor, sContributor, CompareMethod.Text) = 0 Then
						bConnected = True
					End If
				End If
			End If
		End If

		' Reconnect only when the current client is missing, disconnected or did not match.
		If Not bConnected Then
			bConnected = SetDefaultBrokerInternal(sBroker, sUserID, sPassword, sName, _
			  sHost, nPort, nClientID, nTimeout, fLeverage, sSpotCode, sContributor, sPrimaryExchange, sDefaultCurrency, sError)
		End If

		If bConnected Then
			moOTUtility.SetBroker(sName)
			settings.SetDefaultBroker(sName)
		Else
			' Fallback to Paper with empty credentials and a timeout of 60; sError keeps the
			' original failure text unless the Paper connection fails too.
			SetDefaultBrokerInternal("Paper", "", "", "", _
				"", 0, 0, 60, 0, "", "", String.Empty, String.Empty, sError)

			moOTUtility.SetBroker("Paper")
			settings.SetDefaultBroker("Paper")
		End If


		settings.Dispose()

		'*********************************
		' Now make the Elite account calculations
		'*********************************
		SetDefaultAccountForElite(bFromUI)
		' Relays whether the requested broker connected; False is relayed even when the Paper
		' fallback is now active.
		moOTUtility.RelayBrokerConnection(bConnected)

		' Refresh all charts - especially Player charts
		moOTUtility.RefreshCharts()

		Return bConnected
	End Function

	''' <summary>
	''' Decides whether the default account publishes trades to Elite. mbTradingIntoElite comes from
	''' moOTUtility.GetSendTradesToElite, which also reports through bAuthorizedForElite whether the
	''' account is authorised. Authorised and publishing turns TradeView on, after an optional
	''' warning dialog for UI calls; authorised but not publishing turns it off. The TradeView UI
	''' and the Elite connection are then refreshed, and the connection is validated when
	''' publishing.
	''' </summary>
	Private Sub SetDefaultAccountForElite(ByVal bFromUI As Boolean)
		Dim frm As frmTradeViewWarning
		Dim bAuthorizedForElite As Boolean

		'If this object is in DalrizaInternal = true and simulation mode 
		'Allow the transfer to Elite 
		If moDefaultClient.DefaultAccount Is Nothing Then
			' A broker without accounts yet (a new paper broker) trades nothing into Elite.
			Me.mbTradingIntoElite = False
		ElseIf goGlobals.DalrizaInternal = True AndAlso goGlobals.Mode = enuMode.LAB_MODE Then
			Dim sIniFile As String

			sIniFile = UserAppPath & "\Debug.INI"

			' In lab mode for internal users, the Simulation/EnableElite switch in Debug.INI makes
			' the decision use the SimulationMode broker and account instead of the default
			' client's.
			If CIni.LoadStringBooleanFromIni(sIniFile, "Simulation", "EnableElite", False) Then
				Me.mbTradingIntoElite = moOTUtility.GetSendTradesToElite( _
				 "SimulationMode", "SimulationMode", Nothing, 0, bAuthorizedForElite)
			Else
				Me.mbTradingIntoElite = moOTUtility.GetSendTradesToElite( _
				 moDefaultClient.Broker, moDefaultClient.DefaultAccount.AccountName, Nothing, 0, bAuthorizedForElite)
			End If
		Else
			Me.mbTradingIntoElite = moOTUtility.GetSendTradesToElite( _
			 moDefaultClient.Broker, moDefaultClient.DefaultAccount.AccountName, Nothing, 0, bAuthorizedForElite)
		End If

		'Connect our trades to Elite Trader
		If mbTradingIntoElite AndAlso bAuthorizedForElite Then
			If bFromUI Then
				' The warning shows only for UI calls and until the user ticks chkDoNotShow, which
				' stores False under TradeView/ShowWarning.
				If goGlobals.goIni.LoadData("TradeView", "ShowWarning", True) Then
					frm = New frmTradeViewWarning
					frm.ShowDialog()
					If frm.chkDoNotShow.Checked Then
						goGlobals.goIni.SaveData("TradeView", "ShowWarning", False)
					End If
				End If
			End If

			'Create a new account
			If EnableTradeView(True, bFromUI) Then
				' TradeViewPublishTrades follows the outcome of EnableTradeView, so a refused
				' overwrite or a server error leaves publishing off.
				goGlobals.TradeViewPublishTrades = True
			Else
				goGlobals.TradeViewPublishTrades = False
			End If
		Else
			goGlobals.TradeViewPublishTrades = False

			If bAuthorizedForElite Then
				'Disable the account
				EnableTradeView(False, bFromUI)
			End If
		End If

		' The TradeView UI is refreshed before the Elite account list is rebuilt below.
		goOTProcessCallback.UpdateTradeViewUI()

		'Try connecting again, since if we choose to go live, we will need this
		UpdateEliteConnection(False)

		' With bUpdateEliteAccounts True, validation rebuilds the Elite list again after loading
		' strategies, but only when the manager was not already connected.
		If mbTradingIntoElite Then
			ValidateEliteTraderConnection(True, Nothing)
		End If
	End Sub

	''' <summary>
	''' Routes by mode: game and lab modes show their control's view, and real mode shows the
	''' default client's only when it is connected, otherwise nothing happens.
	''' </summary>
	Private Sub ShowAccountInfo() Implements IBrokerManager.ShowAccountInfo
		'*******************************************************************************
		'Description:  Shows the broker's account information
		'Parameters:  none
		'Returns:     none
		'*******************************************************************************

		Select Case moOTUtility.Mode
			Case ZenveLor.enuMode.GAME_MODE
				moGameControl.ShowAccountInfo()
			Case ZenveLor.enuMode.LAB_MODE
				moLabControl.ShowAccountInfo()
			Case Else
				If moDefaultClient IsNot Nothing AndAlso moDefaultClient.Connected Then
					moDefaultClient.ShowAccountInfo()
				End If
		End Select
	End Sub

	''' <summary>
	''' Same mode routing as ShowAccountInfo, for position information.
	''' </summary>
	Private Sub ShowPositionInfo() Implements IBrokerManager.ShowPositionInfo
		'*******************************************************************************
		'Description:  Shows the broker's position information
		'Parameters:  none
		'Returns:     none
		'*******************************************************************************
		Select Case moOTUtility.Mode
			Case ZenveLor.enuMode.GAME_MODE
				moGameControl.ShowPositionInfo()
			Case ZenveLor.enuMode.LAB_MODE
				moLabControl.ShowPositionInfo()
			Case Else
				If moDefaultClient IsNot Nothing AndAlso moDefaultClient.Connected Then
					moDefaultClient.ShowPositionInfo()
				End If
		End Select
	End Sub

	''' <summary>
	''' Same mode routing as ShowAccountInfo, for order information.
	''' </summary>
	Private Sub ShowOrderInfo() Implements IBrokerManager.ShowOrderInfo
		'*******************************************************************************
		'Description:  Shows the broker's order information
		'Parameters:  none
		'Returns:     none
		'*******************************************************************************
		Select Case moOTUtility.Mode
			Case ZenveLor.enuMode.GAME_MODE
				moGameControl.ShowOrderInfo()
			Case ZenveLor.enuMode.LAB_MODE
				moLabControl.ShowOrderInfo()
			Case Else
				If moDefaultClient IsNot Nothing AndAlso moDefaultClient.Connected Then
					moDefaultClient.ShowOrderInfo()
				End If
		End Select
	End Sub

	''' <summary>
	''' Same mode routing as ShowAccountInfo, for notifications.
	''' </summary>
	Private Sub ShowNotifications() Implements IBrokerManager.ShowNotifications
		'*******************************************************************************
		'Description: Displays the individual notifications 
		'Parameters: none 
		'Returns: none
		'*******************************************************************************

		Select Case moOTUtility.Mode
			Case ZenveLor.enuMode.GAME_MODE
				moGameControl.ShowNotifications()
			Case ZenveLor.enuMode.LAB_MODE
				moLabControl.ShowNotifications()
			Case Else
				If moDefaultClient IsNot Nothing AndAlso moDefaultClient.Connected Then
					moDefaultClient.ShowNotifications()
				End If
		End Select
	End Sub

	''' <summary>
	''' Resets moOTUtility's open-position values and reloads them from the broker for the current
	''' mode, keeping only positions of that broker's default account. When the broker is missing or
	''' disconnected the reset still happens, leaving no open positions recorded.
	''' </summary>
	Private Sub SynchOpenPositions() Implements IBrokerManager.SynchOpenPositions
		'*******************************************************************************
		'Description:  Synch our current VT positions with the open broker positions
		'Parameters:
		'Returns:
		'*******************************************************************************
		Dim oBroker As IBrokerClient
		Dim oPosition As IPosition
		Dim oPositions As IPositionManager

		If moOTUtility Is Nothing Then Return

		'Reset all of our current open valuations for positions
		moOTUtility.ResetOpenPositions()

		'Find what broker to get our equity from
		oBroker = DefaultBroker

		If oBroker Is Nothing Then Return

		'If our broker is no longer connected, then don't try to get information
		'from it.
		If oBroker.Connected Then
			'Now add the positions
			For Each oPositions In oBroker.OpenPositionCollection.Positions
				For Each oPosition In oPositions.Positions
					' The account match is case-insensitive; positions of other accounts at the
					' same broker are ignored.
					If String.Compare(oPosition.AccountName, oBroker.DefaultAccount.AccountName, True) = 0 Then
						Call moOTUtility.SetFLPositionValue(oPosition)
					End If
				Next oPosition
			Next oPositions
		End If
	End Sub

	''' <summary>
	''' Registers every open position of the current mode's broker with the data server under the
	''' "Position" tag at priority 0, across all accounts, unlike SynchOpenPositions, which keeps
	''' only the default account.
	''' </summary>
	Private Sub SetOpenPositionsPriority()
		'*******************************************************************************
		'Description:  Sets the priority of the current positions in IDS
		'Parameters:
		'Returns:
		'*******************************************************************************
		Dim oBroker As IBrokerClient
		Dim oPosition As IPosition
		Dim oPositions As IPositionManager

		'Find what broker to get our equity from
		oBroker = DefaultBroker

		If oBroker Is Nothing Then Return

		If oBroker.Connected Then
			For Each oPositions In oBroker.OpenPositionCollection.Positions
				For Each oPosition In oPositions.Positions
					goIDataServer.SetSymbolPriority(oPosition.Symbol, oPosition.Country, oPosition.Exchange, oPosition.SymbolType, "Position", 0)
				Next oPosition
			Next oPositions
		End If
	End Sub

	''' <summary>
	''' A new CReporting is built around the real-mode default client on every call and disposed
	''' afterwards. A report type not handled by the Select leaves the result False; the account
	''' summary ignores the account and dates, and the closed-position, Schedule D and transaction
	''' reports use the date range.
	''' </summary>
	Private Function GenerateReport(ByVal oDPMgr As IOTDPMgr, ByVal nReportType As enuReportTypes, ByVal sAccountName As String, ByVal dBeginDate As Date, ByVal dEndDate As Date, ByVal bShortTerm As Boolean, ByVal bPrint As Boolean) As Boolean Implements IBrokerManager.GenerateReport
		'*******************************************************************************
		'Description: Generates a Crystal report
		'Parameters:  report type, account
		'Returns:     True if generated succesfully
		'*******************************************************************************
		Dim bRes As Boolean

		moReporting = New CReporting(moDefaultClient)

		Select Case nReportType
			Case enuReportTypes.enuPortfolioAccountSummary
				bRes = moReporting.GenerateAccountReport(bPrint)

			Case enuReportTypes.enuPortfolioOpenPositions
				bRes = moReporting.GenerateOpenPositionsReport(sAccountName, bPrint)

			Case enuReportTypes.enuPortfolioClosedPositions
				bRes = moReporting.GenerateClosedPositionsReport(sAccountName, dBeginDate, dEndDate, bPrint)

			Case enuReportTypes.enuPortfolioOrdersPending
				bRes = moReporting.GenerateOpenOrdersReport(sAccountName, bPrint)

			Case enuReportTypes.enuPortfolioScheduleD
				bRes = moReporting.GenerateScheduleDReport(sAccountName, dBeginDate, dEndDate, bShortTerm, bPrint)

			Case enuReportTypes.enuPortfolioTransactionHistory
				bRes = moReporting.GenerateTransactionReport(sAccountName, dBeginDate, dEndDate, bPrint)
		End Select

		moReporting.Dispose()
		Return bRes
	End Function

	''' <summary>
	''' Loads the forex code lists, opens the settings editor with all clients, and after a
	''' confirmed edit refreshes the broker list and switches to the saved default, which the edit
	''' may have renamed. SetDefaultBroker is called with bFromUI True, so the TradeView warning
	''' dialog can appear.
	''' </summary>
	Private Function EditSettings() As Boolean Implements IBrokerManager.EditSettings
		'*******************************************************************************
		'Description: Allows the user to modify broker settings
		'Parameters: none
		'Returns: False
		'*******************************************************************************
		Dim sCurrent As String
		Dim oSettings As CBrokerSettings
		Dim oUtil As SyvaNo.CVendorUtils
		Dim sSpotcodes As SortedList
		Dim sContributors As SortedList
		Dim bResult As Boolean

		oSettings = New CBrokerSettings(VelnoMex.CDBUtils.BrokerageDBPath)
		oUtil = New SyvaNo.CVendorUtils

		goProcess.ProcessMajor = TL("Editing Brokerage Settings.")

		sSpotcodes = oUtil.GetForexSpotForwardRateCodes
		sContributors = oUtil.GetForexContributors
		oUtil.Dispose()

		'Edit the settings
		If oSettings.EditSettings(mcolBrokers, sSpotcodes, sContributors) Then
			'Set the default broker again based on any name changes made
			sCurrent = oSettings.GetDefaultBroker

			'*********************************
			' Refresh the broker list
			'*********************************
			moOTUtility.RefreshBrokerList()

			Me.SetDefaultBroker(sCurrent, True, Nothing)
		End If

		oSettings.Dispose()
		goProcess.ProcessMajor = TL("Done.")
		Return bResult
	End Function

	''' <summary>
	''' Needs moEliteTraderManager to exist, so CreateEliteTraderDeferred must have run; the
	''' strategy runner is disconnected first and reconnected with Nothing as its argument.
	''' </summary>
	Private Sub RefreshEliteTraderAccounts() Implements IBrokerManager.RefreshEliteTraderAccounts
		'******************************************************************************
		'Description: Reconnects the strategy runner to refresh the elite accounts
		'Parameters: none
		'Returns: none
		'*******************************************************************************

		moEliteTraderManager.DisconnectStrategyRunner()
		moEliteTraderManager.ConnectStrategyRunner(Nothing)
	End Sub

	''' <summary>
	''' Needs a connected broker for the current mode. It fetches strategy ids and names from the
	''' Elite manager under a busy cursor and shows them in frmEliteSettings; a confirmed dialog
	''' reloads the strategies and recomputes the default account's Elite state without the UI
	''' warning. A failed fetch shows sMemo and stops.
	''' </summary>
	Private Sub EditEliteTraderSettings() Implements IBrokerManager.EditEliteTraderSettings
		'******************************************************************************
		'Description: Add editing capability and explicit control of elite accounts
		'Parameters: none
		'Returns: none
		'*******************************************************************************
		Dim nStrategyCount As Integer
		Dim anStrategyIDs() As Integer
		Dim asStrategyNames() As String
		Dim sMemo As String
		Dim frmElite As frmEliteSettings
		Dim oBroker As IBrokerClient

		oBroker = DefaultBroker
		If oBroker Is Nothing Then
			Return
		End If

		If oBroker.Connected = False Then
			MsgBox(TL("You cannot edit Elite Trader accounts as the current selected broker '%1' is not connected.", oBroker.Broker), MsgBoxStyle.Information, TL("Elite Trader"))
			Return
		End If

		goMouse.Busy()

		'Setup the input

		Dim bOK As Boolean = moEliteTraderManager.GetStrategyNames(nStrategyCount, anStrategyIDs, asStrategyNames, sMemo)

		If bOK = False Then
			goMouse.Done()
			MsgBox(TL(sMemo), MsgBoxStyle.Information, TL("Elite Trader Settings Error"))
			Return
		End If

		goMouse.Done()

		frmElite = New frmEliteSettings
		Try
			If frmElite.DisplayForm(nStrategyCount, anStrategyIDs, asStrategyNames) Then
				moEliteTraderManager.LoadEliteStrategies()
				SetDefaultAccountForElite(False)
			End If
		Finally
			' Disposed in Finally so the form is released even if reloading the strategies throws.
			frmElite.Dispose()
		End Try
	End Sub

	''' <summary>
	''' Reports a strategy start for account id 0. The filter runs FilterNativeException first: only
	''' exceptions it accepts are caught and logged with its native stack text, and the function
	''' then returns False; any other exception propagates to the caller.
	''' </summary>
	Public Function PublishStrategyStarted(ByVal sStrategy As String, ByRef sErrors As String) As Boolean Implements IBrokerManager.PublishStrategyStarted
		Dim sExtraInfo As String = String.Empty

		Try
			Return moEliteTraderManager.PublishSystemStarted(0, sErrors)
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExtraInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExtraInfo, False)
		End Try
	End Function

	''' <summary>
	''' Reports completion for account id 0 with today's trades: the window runs from the start of
	''' the current OT day to its last tick, both passed through CUtility.UniversalTime, and the
	''' orders and positions come from GetOrdersAndPositionsPastDate for all Elite accounts.
	''' Exceptions are filtered and logged as in PublishStrategyStarted.
	''' </summary>
	Public Function PublishStrategyFinished(ByVal sStrategy As String, ByVal sClientErrors As String, ByRef sServerErrors As String) As Boolean Implements IBrokerManager.PublishStrategyFinished
		Dim sExtraInfo As String = String.Empty

		Try
			Dim dStart, dEnd As Date
			Dim dtNow As Date

			'NOTE: We have already applied 'UniversalTime' to the start & end dates
			' and converted them for timezones.  Therefore, withouth applying the
			' 'UniversalTime' again; we fetch the trades for the TODAY ONLY.

			Dim vtOrders As List(Of StrategyRunner.PublisherOrder)
			Dim vtPositions As List(Of StrategyRunner.PublisherPosition)

			dtNow = goGlobals.OT_Now()
			dStart = CUtility.UniversalTime(dtNow.Date)
			dtNow = goGlobals.OT_Now()
			' Example: for a current day D, D.AddDays(1).AddTicks(-1) is the last 100-nanosecond
			' tick before the midnight that ends D, so the range covers exactly one day.
			dEnd = CUtility.UniversalTime(dtNow.Date.AddDays(1).AddTicks(-1))
			' The cutoff for collecting trades is the local OT date, not the converted start value
			' above.
			Call GetOrdersAndPositionsPastDate(goGlobals.OT_Now().Date, String.Empty, vtOrders, vtPositions)

			Return moEliteTraderManager.PublishSystemFinished(0, dStart, dEnd, vtOrders, vtPositions, sClientErrors, sServerErrors)

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExtraInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExtraInfo, False)
		End Try
	End Function

	''' <summary>
	''' True when either the CIBClient or the CDalveDexClient is registered; False for the empty
	''' collection before Initialize and after Dispose clears it.
	''' </summary>
	Private Function HasAPIBroker() As Boolean Implements IBrokerManager.HasAPIBroker
		If mcolBrokers Is Nothing OrElse
			(mcolBrokers.ContainsClient("Interactive Brokers") = False AndAlso mcolBrokers.ContainsClient("DalveDex") = False) Then
			Return False
		Else
			Return True
		End If
	End Function

	''' <summary>
	''' Reads the licence object directly; False when it has not been created yet or Dispose has
	''' cleared it.
	''' </summary>
	Private Function HasGXTrader() As Boolean Implements IBrokerManager.HasGXTrader
		If goSecurity Is Nothing OrElse
			goSecurity.AuthorizedGXTrader() = False Then
			Return False
		Else
			Return True
		End If
	End Function
	''' <summary>
	''' Same licence check as HasGXTrader, for the DalveDex right.
	''' </summary>
	Private Function HasDalveDex() As Boolean Implements IBrokerManager.HasDalveDex
		If goSecurity Is Nothing OrElse
			goSecurity.AuthorizedDalveDex() = False Then
			Return False
		Else
			Return True
		End If
	End Function

	''' <summary>
	''' Order: the TradeView form closes first, then the Elite manager shuts down, then Dispose
	''' releases the clients and services.
	''' </summary>
	Private Sub Shutdown() Implements IBrokerManager.Shutdown
		If goTradeViewForm IsNot Nothing Then
			goTradeViewForm.Close()
			goTradeViewForm = Nothing
		End If

		'*************************************************************************
		'       Disconnect elite so that threads do not suspend during unload
		'************************************************************************
		If moEliteTraderManager IsNot Nothing Then
			moEliteTraderManager.Shutdown()
		End If

		Dispose()
	End Sub

	''' <summary>
	''' Lists Paper accounts followed by lab-mode accounts, with " (Lab Mode)" appended to the
	''' latter so GetSimulationOrdersFromPortfolio can route them back. Each client is connected
	''' only if needed and disconnected again unless it is the current default. Example: Paper
	''' accounts A and B and a lab account C give A, B, "C (Lab Mode)" and return 3.
	''' </summary>
	Private Function GetSimulationAccounts(ByRef asAccountNames() As String) As Integer Implements IBrokerManager.GetSimulationAccounts
		'*******************************************************************************
		'Description:  Returns the list of available simulations asAccountNames 
		'Parameters:  none
		'Returns:     # of simulations
		'*******************************************************************************
		Dim nIndex As Integer
		Dim sNames() As String
		Dim sAccounts() As String
		Dim i As Integer
		Dim oPaperClient As IBrokerClient
		Dim oSimClient As IBrokerClient

		oPaperClient = mcolBrokers.Client("Paper")
		oSimClient = mcolBrokers.Client("SimulationMode")

		If oPaperClient.Connected = False Then oPaperClient.Connect("", "", "", "", 0, 0, "", "", 0, 0, "", "", String.Empty, String.Empty, False, "")
		oPaperClient.AccountCollection.GetAccountNames(sAccounts)

		' Disconnects only when a default client exists and is a different client; with
		' moDefaultClient Nothing the client stays connected.
		If (moDefaultClient IsNot Nothing) AndAlso _
		 StrComp(moDefaultClient.Name, oPaperClient.Name, CompareMethod.Text) <> 0 Then
			oPaperClient.Disconnect()
		End If

		If oSimClient.Connected = False Then oSimClient.Connect("", "", "", "", 0, 0, "", "", 0, 0, "", "", String.Empty, String.Empty, False, "")
		oSimClient.AccountCollection.GetAccountNames(sNames)

		If (moDefaultClient IsNot Nothing) AndAlso _
		 StrComp(moDefaultClient.Name, oSimClient.Name, CompareMethod.Text) <> 0 Then
			oSimClient.Disconnect()
		End If

		' Nothing or empty name arrays add nothing; with no accounts at all the result is 0 and
		' the caller's array is left untouched.
		If Not sAccounts Is Nothing AndAlso sAccounts.Length > 0 Then
			For i = 0 To sAccounts.Length - 1
				ReDim Preserve asAccountNames(nIndex)
				asAccountNames(nIndex) = sAccounts(i)
				nIndex = nIndex + 1
			Next i
		End If

		If Not sNames Is Nothing AndAlso sNames.Length > 0 Then
			For i = 0 To sNames.Length - 1
				ReDim Preserve asAccountNames(nIndex)
				asAccountNames(nIndex) = sNames(i) & " (Lab Mode)"
				nIndex = nIndex + 1
			Next i
		End If

		Return nIndex
	End Function

	''' <summary>
	''' Reverses the naming of GetSimulationAccounts: a name containing " (Lab Mode)" is read from
	''' the SimulationMode client with the suffix removed, any other from Paper. The client is
	''' connected if needed, queried through a temporary CReporting and disconnected again unless it
	''' is the default. Example: "C (Lab Mode)" reads account C of SimulationMode.
	''' </summary>
	Private Function GetSimulationOrdersFromPortfolio(ByVal sAccountName As String, ByRef aoOrders() As CEquityOrder) As Integer Implements IBrokerManager.GetSimulationOrdersFromPortfolio
		'*******************************************************************************
		'Description: Returns a list of all simulation orders, and open correspondent position
		'								with enough information to create a simulated order.
		'Parameters:  
		'Returns:     The list of orders and positions.
		'*******************************************************************************
		Dim nCount As Integer
		Dim oClient As IBrokerClient
		Dim oReport As CReporting

		If InStr(sAccountName, " (Lab Mode)", CompareMethod.Text) > 0 Then
			oClient = mcolBrokers.Client("SimulationMode")
			sAccountName = Replace(sAccountName, " (Lab Mode)", "", , , CompareMethod.Text)
		Else
			oClient = mcolBrokers.Client("Paper")
		End If

		If oClient.Connected = False Then oClient.Connect("", "", "", "", 0, 0, "", "", 0, 0, "", "", String.Empty, String.Empty, False, "")

		oReport = New CReporting(oClient)

		nCount = oReport.GetSimulationOrders(sAccountName, aoOrders)

		oReport.Dispose()

		If moDefaultClient IsNot Nothing AndAlso _
		  StrComp(moDefaultClient.Name, oClient.Name, CompareMethod.Text) <> 0 Then
			oClient.Disconnect()
		End If

		Return nCount
	End Function

	''' <summary>
	''' Delegates to the trade plan manager for the current mode, which in real mode is the global
	''' one while disconnected; returns 0 when there is no manager.
	''' </summary>
	Private Function ChevronAreaWidth(ByVal sChartID As String, ByVal oPicture As IOTPicture, ByVal oDP As CNSDPBase) As Integer Implements IBrokerManager.ChevronAreaWidth
		'******************************************************************************
		'Description: Returns the width needed to create the chart area
		'Parameters: None
		'Returns: None
		'*******************************************************************************
		Dim oTradePlanMgr As ITradePlanManager

		oTradePlanMgr = CurrentTradePlanManager(False)

		If oTradePlanMgr IsNot Nothing Then
			Return oTradePlanMgr.ChevronAreaWidth(sChartID, oPicture, oDP)
		End If
	End Function

	''' <summary>
	''' Same delegation as ChevronAreaWidth; does nothing without a trade plan manager.
	''' </summary>
	Private Sub DrawIntoBuffers(ByVal oDP As CNSDPBase, ByVal oPlot As CSystemPlotBase, ByVal sChartID As String) Implements IBrokerManager.DrawIntoBuffers
		'******************************************************************************
		'Description: Draws on the chevrons in the chart area
		'Parameters: None
		'Returns: None
		'*******************************************************************************
		Dim oTradePlanMgr As ITradePlanManager

		oTradePlanMgr = CurrentTradePlanManager(False)

		If oTradePlanMgr IsNot Nothing Then _
				 oTradePlanMgr.DrawIntoBuffers(oDP, oPlot, sChartID)
	End Sub

	''' <summary>
	''' Same delegation as ChevronAreaWidth, for drawing the buffered chevrons.
	''' </summary>
	Private Sub DrawBuffers(ByVal sChartID As String) Implements IBrokerManager.DrawBuffers
		'******************************************************************************
		'Description: Draws on the chevrons in the chart area
		'Parameters: None
		'Returns: None
		'*******************************************************************************
		Dim oTradePlanMgr As ITradePlanManager

		oTradePlanMgr = CurrentTradePlanManager(False)

		If oTradePlanMgr IsNot Nothing Then
			oTradePlanMgr.DrawBuffers(sChartID)
		End If
	End Sub

	''' <summary>
	''' A Nothing chart id is ignored before any manager lookup.
	''' </summary>
	Private Sub DestroyPlot(ByVal sChartID As String) Implements IBrokerManager.DestroyPlot
		'******************************************************************************
		'Description: Destroys the plot of the chart
		'Parameters: None
		'Returns: None
		'******************************************************************************
		Dim oTradePlanMgr As ITradePlanManager

		If sChartID Is Nothing Then Return

		oTradePlanMgr = CurrentTradePlanManager(False)

		If oTradePlanMgr IsNot Nothing Then oTradePlanMgr.DestroyPlot(sChartID)


	End Sub

	''' <summary>
	''' Forwards the move to the chart's graph object from the mode's trade plan manager; returns
	''' False when there is no manager or graph.
	''' </summary>
	Private Function MouseMove(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal sChartID As String) As Boolean Implements IBrokerManager.MouseMove
		'*******************************************************************************
		'Description: Handles the Mouse Move activity for the trade plan
		'Parameters:  None
		'Returns:
		'*******************************************************************************
		Dim oPic As CGraphBase
		Dim oTradePlanMgr As ITradePlanManager

		oTradePlanMgr = CurrentTradePlanManager(False)
		If oTradePlanMgr IsNot Nothing Then
			oPic = oTradePlanMgr.GraphObject(sChartID)
			If oPic IsNot Nothing Then
				Return oPic.MouseMove(nButton, nShift, fX, fY, fOri_X, fOri_Y, fWidth, fHeight)
			End If
		End If
	End Function

	''' <summary>
	''' Forwards the press to the chart's graph object; when the graph does not handle it and the
	''' press is on a different chart than the previous one, the quick-trade panel is updated from
	''' that chart's data. msChartID is updated on every call, even when nothing was found. Example:
	''' pressing chart A and then chart B unhandled updates quick trade for B, and a second
	''' unhandled press on B does not.
	''' </summary>
	Private Function MouseDown(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal sChartID As String) As Boolean Implements IBrokerManager.MouseDown
		'*******************************************************************************
		'Description: Handles the Mouse Down activity for the trade plan
		'Parameters:  None
		'Returns:
		'*******************************************************************************
		Dim oPic As CGraphBase
		Dim oTradePlanMgr As ITradePlanManager
		Dim bValue As Boolean

		oTradePlanMgr = CurrentTradePlanManager(False)
		If oTradePlanMgr IsNot Nothing Then
			oPic = oTradePlanMgr.GraphObject(sChartID)
			If oPic IsNot Nothing Then
				bValue = oPic.MouseDown(nButton, nShift, fX, fY, fOri_X, fOri_Y, fWidth, fHeight)
				If bValue = False AndAlso msChartID <> sChartID Then
					oTradePlanMgr.UpdateQuickTrade(oPic.DataObject)
				End If
			End If
		End If
		msChartID = sChartID

	End Function

	''' <summary>
	''' Same forwarding as MouseMove, for the button release.
	''' </summary>
	Private Function MouseUp(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal sChartID As String) As Boolean Implements IBrokerManager.MouseUp
		'*******************************************************************************
		'Description: Handles the Mouse UP activity for the trade plan
		'Parameters:  None
		'Returns:
		'*******************************************************************************
		Dim oPic As CGraphBase
		Dim oTradePlanMgr As ITradePlanManager

		oTradePlanMgr = CurrentTradePlanManager(False)
		If oTradePlanMgr IsNot Nothing Then
			oPic = oTradePlanMgr.GraphObject(sChartID)
			If oPic IsNot Nothing Then
				Return oPic.MouseUp(nButton, nShift, fX, fY, fOri_X, fOri_Y, fWidth, fHeight)
			End If
		End If
	End Function

	''' <summary>
	''' Forces publishing on, then rebuilds the Elite account list with bUIEvent True so a
	''' disconnected broker is reported by message box; returns whether any account is now enabled.
	''' </summary>
	Private Function ConnectToElite() As Boolean Implements IBrokerManager.ConnectToElite
		mbTradingIntoElite = True
		Return UpdateEliteConnection(True)
	End Function

#Region "Properties"
	Private ReadOnly Property AlertManager() As IAlertManager Implements IBrokerManager.AlertManager
		Get
			Return moAlertManager
		End Get
	End Property

	Private ReadOnly Property GlobalTradePlanManager() As ITradePlanManager Implements IBrokerManager.GlobalTradePlanManager
		Get
			' The broker-independent manager, not the one for the current mode.
			Return moDefaultTradePlanMgr
		End Get
	End Property

	Private ReadOnly Property GlobalFulcrumManager() As IFulcrumManager Implements IBrokerManager.GlobalFulcrumManager
		Get
			' Uses CurrentTradePlanManager(True), which returns Nothing instead of the global
			' manager when real mode is not connected.
			Return CurrentTradePlanManager(True).FulcrumManager
		End Get
	End Property

	Private ReadOnly Property TradePlanManager() As ITradePlanManager Implements IBrokerManager.TradePlanManager
		Get
			' Passes True, so a disconnected real mode yields Nothing rather than the global
			' manager.
			Return CurrentTradePlanManager(True)
		End Get
	End Property

	Private ReadOnly Property GameControl() As IGameControl Implements IBrokerManager.GameControl
		Get
			Return moGameControl
		End Get
	End Property

	Private ReadOnly Property LabControl() As ILabControl Implements IBrokerManager.LabControl
		Get
			Return moLabControl
		End Get
	End Property

	Private ReadOnly Property DataManager() As IDataManager Implements IBrokerManager.DataManager
		Get
			Return moDataManager
		End Get
	End Property

	Private ReadOnly Property AnalyzeManager() As IAnalyzeManager Implements IBrokerManager.AnalyzeManager
		Get
			Return moAnalyzeManager
		End Get
	End Property

	Private ReadOnly Property OTUtility() As IOTUtility Implements IBrokerManager.OTUtility
		Get
			Return moOTUtility
		End Get
	End Property

	Private ReadOnly Property BrokerClients() As IBrokerClientCollection Implements IBrokerManager.BrokerClients
		Get
			Return mcolBrokers
		End Get
	End Property

	Private ReadOnly Property DefaultBroker() As IBrokerClient Implements IBrokerManager.DefaultBroker
		Get
			' The mode decides the broker: game and lab modes return their control's client, real
			' mode returns moDefaultClient, and Nothing is returned before moOTUtility exists.
			If moOTUtility Is Nothing Then Return Nothing

			Select Case moOTUtility.Mode
				Case enuMode.GAME_MODE
					Return moGameControl.Client
				Case enuMode.LAB_MODE
					Return moLabControl.Client
				Case Else
					Return moDefaultClient
			End Select
		End Get
	End Property

	Private ReadOnly Property BrokerageDB() As Object Implements IBrokerManager.BrokerageDB
		Get
			Return moBrokerageDB
		End Get
	End Property

	Private ReadOnly Property PortfolioDateUpdated() As Date Implements IBrokerManager.PortfolioDateUpdated
		Get
			Dim dUpdated As Date
			Dim ini As New CIni(VelnoMex.CDBUtils.BrokerageDBPath, VelnoMex.CDBUtils.INITableName)
			' Reads the time saved by UpdatePortfolio, with a fixed fallback when it was never
			' stored; each read opens and disposes its own INI object.
			dUpdated = ini.LoadData(INI_SECTION_LOG, INI_ITEM_PORTFOLIO_UPDATED, #1/1/1998#)
			ini.Dispose()
			Return dUpdated
		End Get
	End Property

	Private ReadOnly Property EliteConnected() As Boolean Implements IBrokerManager.EliteConnected
		Get
			' False both before CreateEliteTraderDeferred has made the manager and while the
			' manager is disconnected.
			If moEliteTraderManager Is Nothing OrElse moEliteTraderManager.Connected = False Then
				Return False
			Else
				Return True
			End If
		End Get
	End Property
#End Region

	''' <summary>
	''' Returns False at once unless the OmniVestPublisher or TradeViewFeature flag is on, and True
	''' at once when already connected. Otherwise it validates the connection, filling sError on
	''' failure, loads the strategies and, when asked, rebuilds the Elite account list. Requires
	''' moEliteTraderManager to exist.
	''' </summary>
	Friend Function ValidateEliteTraderConnection(ByVal bUpdateEliteAccounts As Boolean, ByRef sError As String) As Boolean
		'******************************************************************************
		'Description: Makes sure we are connected to the Elite server
		'Parameters: bUpdateEliteAccounts -- refresh the elite accounts after connecting
		'Returns: True if connected
		'*******************************************************************************
		If Not goGlobals.OmniVestPublisher AndAlso Not goGlobals.TradeViewFeature Then Return False

		If moEliteTraderManager.Connected Then Return True

		If Not moEliteTraderManager.ValidateConnection(sError) Then Return False

		moEliteTraderManager.LoadEliteStrategies()

		If bUpdateEliteAccounts Then
			UpdateEliteConnection(False)
		End If

		Return True
	End Function

#Region "Notification Routines"
	''' <summary>
	''' Status and log lines are skipped for any broker whose name contains "Paper" in any letter
	''' case, and for a Nothing name; moOTUtility is told about every connection.
	''' </summary>
	Private Sub OnConnect(ByVal sBroker As String) Implements IBrokerEventsNotify.OnConnect
		'*******************************************************************************
		'Description:  Handles the connection event and sets the appropriate menuing
		'							 structures.
		'Parameters:  sBroker
		'Returns:     none
		'*******************************************************************************

		'Changed from  "Paper" to "Paper" + Elite.  sBroker returns as "Paper" now, which caused the if to fail
		If sBroker IsNot Nothing AndAlso InStr(sBroker, "Paper", CompareMethod.Text) <= 0 Then
			goProcess.ProcessMajor = TL("Connection made to '%1'.", sBroker)
			CLogUtils.LogIt(String.Format("{0}: Connection established.", sBroker), CLogUtils.enuLogFrequency.enuNormal)
		End If

		moOTUtility.OnConnect(sBroker)
	End Sub

	''' <summary>
	''' Like OnConnect but charts are refreshed too, and the Elite account list is rebuilt unless
	''' the broker name contains "Simulation"; a Nothing name skips both the message and the Elite
	''' step.
	''' </summary>
	Private Sub OnDisconnect(ByVal sBroker As String, ByVal bAutoReconnect As Boolean) Implements IBrokerEventsNotify.OnDisconnect
		'*******************************************************************************
		'Description:  Handles the disconnection event and sets the appropriate menuing
		'							 structures.
		'Parameters:  sBroker
		'Returns:     none
		'*******************************************************************************

		'Changed from  "Paper" to "Paper" + Elite.  sBroker returns as "Paper" now, which caused the if to fail
		If sBroker IsNot Nothing AndAlso InStr(sBroker, "Paper", CompareMethod.Text) <= 0 Then
			goProcess.ProcessMajor = TL("Disconnected from '%1'.", sBroker)
			CLogUtils.LogIt(String.Format("{0}: Disconnected.", sBroker), CLogUtils.enuLogFrequency.enuNormal)
		End If

		moOTUtility.OnDisconnect(sBroker, bAutoReconnect)
		moOTUtility.RefreshCharts()

		If sBroker IsNot Nothing AndAlso InStr(sBroker, "Simulation", CompareMethod.Text) <= 0 Then
			UpdateEliteConnection(False)
		End If
	End Sub

	''' <summary>
	''' There is no Nothing check here; InStr treats a Nothing name as empty, so the message branch
	''' runs for it.
	''' </summary>
	Private Sub OnLogon(ByVal sBroker As String, ByVal bSucceeded As Boolean) Implements IBrokerEventsNotify.OnLogon
		'*******************************************************************************
		'Description:  Handles an logon event from a broker
		'Parameters: sBroker -- Broker defining the logon event
		'						bSucceeded -- Boolean, did the log on succeed?
		'Returns: Nothing
		'*******************************************************************************

		'Added + "Elite' at the end to the need to add 'Paper' + 'Elite'
		If InStr(sBroker, "Paper", CompareMethod.Text) <= 0 Then
			If bSucceeded Then
				goProcess.ProcessMajor = TL("Successful login made to '%1'.", sBroker)
				CLogUtils.LogIt(String.Format("{0}: Successful login.", sBroker), CLogUtils.enuLogFrequency.enuNormal)
			Else
				goProcess.ProcessMajor = TL("Unsuccessful login made to '%1'.", sBroker)
				CLogUtils.LogIt(String.Format("{0}: Unsuccessful login.", sBroker), CLogUtils.enuLogFrequency.enuNormal)
			End If
		End If

		moOTUtility.OnLogon(sBroker, bSucceeded)
		moOTUtility.RefreshCharts()
	End Sub

	''' <summary>
	''' Quote-server logons are reported for every broker, paper ones included, and then passed to
	''' moOTUtility.
	''' </summary>
	Private Sub QuotesOnLogon(ByVal sBroker As String, ByVal bSucceeded As Boolean) Implements IBrokerEventsNotify.QuotesOnLogon
		'*******************************************************************************
		'Description: Handles an logon event from a broker to the Quote Server
		'Parameters:
		'Returns: Nothing
		'*******************************************************************************
		If bSucceeded Then
			goProcess.ProcessMajor = TL("Successful login made to the '%1' Quotes Server.", sBroker)
			CLogUtils.LogIt(String.Format("{0}: Successful login to quotes server.", sBroker), CLogUtils.enuLogFrequency.enuNormal)
		Else
			goProcess.ProcessMajor = TL("Unsuccessful login made to the '%1' Quotes Server.", sBroker)
			CLogUtils.LogIt(String.Format("{0}: Unsuccessful login to quotes server.", sBroker), CLogUtils.enuLogFrequency.enuNormal)
		End If
		moOTUtility.QuotesOnLogon(sBroker, bSucceeded)
	End Sub

	''' <summary>
	''' Reported for every broker, then passed to moOTUtility.
	''' </summary>
	Private Sub QuotesOnConnect(ByVal sBroker As String) Implements IBrokerEventsNotify.QuotesOnConnect
		'*******************************************************************************
		'Description: Handles an connection event to a broker quote server
		'Parameters:
		'Returns: Nothing
		'*******************************************************************************
		goProcess.ProcessMajor = TL("Connection made to the '%1' Quote Server.", sBroker)
		CLogUtils.LogIt(String.Format("{0}: Connection made to quotes server.", sBroker), CLogUtils.enuLogFrequency.enuNormal)

		moOTUtility.QuotesOnConnect(sBroker)
	End Sub

	''' <summary>
	''' Reported for every broker, then passed to moOTUtility.
	''' </summary>
	Private Sub QuotesOnDisconnect(ByVal sBroker As String) Implements IBrokerEventsNotify.QuotesOnDisconnect
		'*******************************************************************************
		'Description: Handles an disconnection event to a broker Quote server
		'Parameters:
		'Returns: Nothing
		'*******************************************************************************
		goProcess.ProcessMajor = TL("Disconnected from the '%1' Quote Server.", sBroker)
		CLogUtils.LogIt(String.Format("{0}: Disconnection to quotes server.", sBroker), CLogUtils.enuLogFrequency.enuNormal)
		moOTUtility.QuotesOnDisconnect(sBroker)
	End Sub
#End Region

#Region "Calculation Functions"
#Region "Account Notification"
	''' <summary>
	''' Only logs the account's cash, equity, buying power and margin; nothing else changes.
	''' </summary>
	Private Sub AccountAdded(ByVal oAccount As IAccount) Implements IAccountEventsNotify.AccountAdded
		'*******************************************************************************
		'Description:  Handles when a new account is added
		'Parameters:  oAccount -- the object that is added
		'Returns:     Nothing
		'*******************************************************************************

		CLogUtils.LogIt(String.Format("Account has been added (Name: {0}, Cash: {1}, Equity: {2}, Buying Power: {3}, Margin: {4}).", oAccount.AccountName, oAccount.CurrentCash, oAccount.CurrentEquity, oAccount.CurrentBP, oAccount.Margin), CLogUtils.enuLogFrequency.enuNormal)
	End Sub

	''' <summary>
	''' Only logs; no state is changed.
	''' </summary>
	Private Sub AccountChanged(ByVal oAccount As IAccount) Implements IAccountEventsNotify.AccountChanged
		'*******************************************************************************
		'Description:  Handles the change in an account
		'Parameters:  oAccount -- the account object
		'Returns:     Nothing
		'*******************************************************************************

		CLogUtils.LogIt(String.Format("Account has been changed (Name: {0}, Cash: {1}, Equity: {2}, Buying Power: {3}, Margin: {4}).", oAccount.AccountName, oAccount.CurrentCash, oAccount.CurrentEquity, oAccount.CurrentBP, oAccount.Margin), CLogUtils.enuLogFrequency.enuNormal)
	End Sub

	''' <summary>
	''' Only logs the account values at the time of the update.
	''' </summary>
	Private Sub EquityCurveUpdated(ByVal oAccount As IAccount) Implements IAccountEventsNotify.EquityCurveUpdated
		'*******************************************************************************
		'Description: Update the equity curve
		'Parameters: oAccount -- the Account object
		'Returns: Nothing
		'*******************************************************************************

		CLogUtils.LogIt(String.Format("Account equity curve has been changed (Name: {0}, Cash: {1}, Equity: {2}, Buying Power: {3}, Margin: {4}).", oAccount.AccountName, oAccount.CurrentCash, oAccount.CurrentEquity, oAccount.CurrentBP, oAccount.Margin), CLogUtils.enuLogFrequency.enuNormal)
	End Sub

	''' <summary>
	''' A new default account changes which positions SynchOpenPositions keeps and which account
	''' Elite publishing applies to, so charts, open positions and the trade throttle are refreshed
	''' and, for a connected real-mode client, the Elite state is recomputed without the UI warning.
	''' </summary>
	Private Sub AccountDefaultChanged(ByVal oAccount As IAccount) Implements IAccountEventsNotify.AccountDefaultChanged
		'*******************************************************************************
		'Description: Handle a default Account change
		'Parameters: oAccount -- the Account object
		'Returns: Nothing
		'*******************************************************************************
		Dim oTradePlanMgr As ITradePlanManager

		CLogUtils.LogIt(String.Format("Default account has been changed (Name: {0}, Cash: {1}, Equity: {2}, Buying Power: {3}, Margin: {4}).", oAccount.AccountName, oAccount.CurrentCash, oAccount.CurrentEquity, oAccount.CurrentBP, oAccount.Margin), CLogUtils.enuLogFrequency.enuNormal)

		' Refresh all charts - especially Player charts
		moOTUtility.RefreshCharts()

		Call SynchOpenPositions()

		oTradePlanMgr = goBrokerManager.TradePlanManager
		If oTradePlanMgr IsNot Nothing Then oTradePlanMgr.RefreshTradeThrottle(False)

		If moDefaultClient IsNot Nothing AndAlso moDefaultClient.Connected Then
			SetDefaultAccountForElite(False)
		End If
	End Sub

	''' <summary>
	''' Logs and refreshes charts; open positions and the Elite state are left as they are.
	''' </summary>
	Private Sub AccountRemoved(ByVal oAccount As IAccount) Implements IAccountEventsNotify.AccountRemoved
		'*******************************************************************************
		'Description: Handles when an account is removed
		'Parameters: oAccount -- Account that was removed
		'Returns: Nothing
		'*******************************************************************************
		CLogUtils.LogIt(String.Format("Account has been removed (Name: {0}, Cash: {1}, Equity: {2}, Buying Power: {3}, Margin: {4}).", oAccount.AccountName, oAccount.CurrentCash, oAccount.CurrentEquity, oAccount.CurrentBP, oAccount.Margin), CLogUtils.enuLogFrequency.enuNormal)

		' Refresh all charts - especially Player charts
		moOTUtility.RefreshCharts()
	End Sub

	''' <summary>
	''' Only logs; no state is changed.
	''' </summary>
	Private Sub AccountUpdated(ByVal oAccount As IAccount) Implements IAccountEventsNotify.AccountUpdated
		'*******************************************************************************
		'Description: Handles when an account is updated
		'Parameters: oAccount -- object that was updated
		'Returns: Nothing
		'*******************************************************************************

		CLogUtils.LogIt(String.Format("Account has been updated (Name: {0}, Cash: {1}, Equity: {2}, Buying Power: {3}, Margin: {4}).", oAccount.AccountName, oAccount.CurrentCash, oAccount.CurrentEquity, oAccount.CurrentBP, oAccount.Margin), CLogUtils.enuLogFrequency.enuNormal)
	End Sub
#End Region

#Region "Order Notification"
	''' <summary>
	''' One name answers for all four notify interfaces.
	''' </summary>
	Private ReadOnly Property Name As String Implements IBrokerEventsNotify.Name, IAccountEventsNotify.Name, IOrderEventsNotify.Name, IPositionEventsNotify.Name
		'******************************************************************************
		'Description: The name obect that is notified
		'Parameters: None
		'Returns: The name of the Notify object
		'*******************************************************************************
		Get
			Return "CBrokerManager"
		End Get
	End Property

	''' <summary>
	''' Logs the order and, when its account publishes into Elite, saves it with the account's Elite
	''' id; the last flag is True in lab mode. The Item lookup finds the key because
	''' AccountTradedIntoElite checked ContainsKey first.
	''' </summary>
	Private Sub OrderAcknowledged(ByVal oOrder As IOrder) Implements IOrderEventsNotify.OrderAcknowledged
		'*******************************************************************************
		'Description: Notification on an order event
		'Parameters: oOrder -- Order object that is notified
		'Returns: Nothing
		'*******************************************************************************
		Dim sError As String

		CLogUtils.LogIt(String.Format("{0}, {1}: Order Acknowledged: {2}, Order Number: {3}, Quantity: {4}, Order Event: {5}, Order Type: {6}, Order TIF: {7}, Order Token: {8})", COrderUtils.MultiLegOrderDescription(oOrder), _
		 oOrder.Exchange, _
		 oOrder.AccountName, _
		 oOrder.OrderNumber, _
		 oOrder.Quantity, _
		 COrderUtils.OrderEventToString(oOrder.OrderEvent), _
		 COrderUtils.OrderTypeToString(oOrder.OrderType), _
		 COrderUtils.OrderTIFToString(oOrder.TimeInForce), _
		 oOrder.Token), CLogUtils.enuLogFrequency.enuNormal)


		'Save the order Elite Traders if elite traders are selected.
		If AccountTradedIntoElite(oOrder.AccountName) Then
			moEliteTraderManager.SaveEliteTraderOrder(oOrder, mlistEliteAccounts.Item(oOrder.AccountName), False, (goGlobals.Mode = enuMode.LAB_MODE), sError)
		End If
	End Sub

	''' <summary>
	''' Executing events are neither logged nor sent to Elite.
	''' </summary>
	Private Sub OrderExecuting(ByVal oOrder As IOrder) Implements IOrderEventsNotify.OrderExecuting
	End Sub

	''' <summary>
	''' Same logging and Elite save as OrderAcknowledged, for executions.
	''' </summary>
	Private Sub OrderExecuted(ByVal oOrder As IOrder) Implements IOrderEventsNotify.OrderExecuted
		'*******************************************************************************
		'Description: Notification on an order event
		'Parameters: oOrder -- Order object that is notified
		'Returns: Nothing
		'*******************************************************************************
		Dim sError As String

		CLogUtils.LogIt(String.Format("{0}, {1}: Order Executed: {2}, Order Number: {3}, Quantity: {4}, Order Event: {5}, Order Type: {6}, Order TIF: {7}, Order Token: {8})", COrderUtils.MultiLegOrderDescription(oOrder), _
		 oOrder.Exchange, _
		 oOrder.AccountName, _
		 oOrder.OrderNumber, _
		 oOrder.Quantity, _
		 COrderUtils.OrderEventToString(oOrder.OrderEvent), _
		 COrderUtils.OrderTypeToString(oOrder.OrderType), _
		 COrderUtils.OrderTIFToString(oOrder.TimeInForce), _
		 oOrder.Token), CLogUtils.enuLogFrequency.enuNormal)


		'Save the order Elite Traders if elite traders are selected.
		If AccountTradedIntoElite(oOrder.AccountName) Then
			moEliteTraderManager.SaveEliteTraderOrder(oOrder, mlistEliteAccounts.Item(oOrder.AccountName), False, (goGlobals.Mode = enuMode.LAB_MODE), sError)
		End If

	End Sub

	''' <summary>
	''' A replacement sends two orders to Elite: the order being replaced first, when present, and
	''' then the replacement.
	''' </summary>
	Private Sub OrderReplacePlaced(ByVal oOrder As IOrder) Implements IOrderEventsNotify.OrderReplacePlaced
		'*******************************************************************************
		'Description: Notification on an order event
		'Parameters: oOrder -- Order object that is notified
		'Returns: Nothing
		'*******************************************************************************
		Dim sError As String

		CLogUtils.LogIt(String.Format("{0}, {1}: Order Replaced Placed: {2}, Order Number: {3}, Quantity: {4}, Order Event: {5}, Order Type: {6}, Order TIF: {7}, Order Token: {8})", COrderUtils.MultiLegOrderDescription(oOrder), _
		 oOrder.Exchange, _
		 oOrder.AccountName, _
		 oOrder.OrderNumber, _
		 oOrder.Quantity, _
		 COrderUtils.OrderEventToString(oOrder.OrderEvent), _
		 COrderUtils.OrderTypeToString(oOrder.OrderType), _
		 COrderUtils.OrderTIFToString(oOrder.TimeInForce), _
		 oOrder.Token), CLogUtils.enuLogFrequency.enuNormal)

		'Save the order Elite Traders if elite traders are selected.
		If AccountTradedIntoElite(oOrder.AccountName) Then
			If oOrder.OrderBeingReplaced IsNot Nothing Then
				moEliteTraderManager.SaveEliteTraderOrder(oOrder.OrderBeingReplaced, mlistEliteAccounts.Item(oOrder.AccountName), False, (goGlobals.Mode = enuMode.LAB_MODE), sError)
			End If
			moEliteTraderManager.SaveEliteTraderOrder(oOrder, mlistEliteAccounts.Item(oOrder.AccountName), False, (goGlobals.Mode = enuMode.LAB_MODE), sError)
		End If

	End Sub

	''' <summary>
	''' Same pattern as OrderAcknowledged; the log line labels the event as a rejection.
	''' </summary>
	Private Sub OrderReplaceRejected(ByVal oOrder As IOrder) Implements IOrderEventsNotify.OrderReplaceRejected
		'*******************************************************************************
		'Description: Notification on an order event
		'Parameters: oOrder -- Order object that is notified
		'Returns: Nothing
		'*******************************************************************************
		Dim sError As String

		CLogUtils.LogIt(String.Format("{0}, {1}: Order Rejected: {2}, Order Number: {3}, Quantity: {4}, Order Event: {5}, Order Type: {6}, Order TIF: {7}, Order Token: {8})", COrderUtils.MultiLegOrderDescription(oOrder), _
		 oOrder.Exchange, _
		 oOrder.AccountName, _
		 oOrder.OrderNumber, _
		 oOrder.Quantity, _
		 COrderUtils.OrderEventToString(oOrder.OrderEvent), _
		 COrderUtils.OrderTypeToString(oOrder.OrderType), _
		 COrderUtils.OrderTIFToString(oOrder.TimeInForce), _
		 oOrder.Token), CLogUtils.enuLogFrequency.enuNormal)

		'Save the order Elite Traders if elite traders are selected.
		If AccountTradedIntoElite(oOrder.AccountName) Then
			moEliteTraderManager.SaveEliteTraderOrder(oOrder, mlistEliteAccounts.Item(oOrder.AccountName), False, (goGlobals.Mode = enuMode.LAB_MODE), sError)
		End If
	End Sub

	''' <summary>
	''' Same pattern as OrderAcknowledged, for removed orders.
	''' </summary>
	Private Sub OrderRemoved(ByVal oOrder As IOrder) Implements IOrderEventsNotify.OrderRemoved
		'*******************************************************************************
		'Description: Notification on an order event
		'Parameters: oOrder -- Order object that is notified
		'Returns: Nothing
		'*******************************************************************************
		Dim sError As String

		CLogUtils.LogIt(String.Format("{0}, {1}: Order Removed: {2}, Order Number: {3}, Quantity: {4}, Order Event: {5}, Order Type: {6}, Order TIF: {7}, Order Token: {8})", COrderUtils.MultiLegOrderDescription(oOrder), _
		 oOrder.Exchange, _
		 oOrder.AccountName, _
		 oOrder.OrderNumber, _
		 oOrder.Quantity, _
		 COrderUtils.OrderEventToString(oOrder.OrderEvent), _
		 COrderUtils.OrderTypeToString(oOrder.OrderType), _
		 COrderUtils.OrderTIFToString(oOrder.TimeInForce), _
		 oOrder.Token), CLogUtils.enuLogFrequency.enuNormal)

		'Save the order Elite Traders if elite traders are selected.
		If AccountTradedIntoElite(oOrder.AccountName) Then
			moEliteTraderManager.SaveEliteTraderOrder(oOrder, mlistEliteAccounts.Item(oOrder.AccountName), False, (goGlobals.Mode = enuMode.LAB_MODE), sError)
		End If

	End Sub

	''' <summary>
	''' Same pattern as OrderAcknowledged, for submitted orders.
	''' </summary>
	Private Sub OrderSubmitted(ByVal oOrder As IOrder) Implements IOrderEventsNotify.OrderSubmitted
		'*******************************************************************************
		'Description: Notification on an order event
		'Parameters: oOrder -- Order object that is notified
		'Returns: Nothing
		'*******************************************************************************
		Dim sError As String

		CLogUtils.LogIt(String.Format("{0}, {1}: Order Submitted (Account Name: {2}, Order Number: {3}, Quantity: {4}, Order Event: {5}, Order Type: {6}, Order TIF: {7}, Order Token: {8})", COrderUtils.MultiLegOrderDescription(oOrder), _
		 oOrder.Exchange, _
		 oOrder.AccountName, _
		 oOrder.OrderNumber, _
		 oOrder.Quantity, _
		 COrderUtils.OrderEventToString(oOrder.OrderEvent), _
		 COrderUtils.OrderTypeToString(oOrder.OrderType), _
		 COrderUtils.OrderTIFToString(oOrder.TimeInForce), _
		 oOrder.Token), CLogUtils.enuLogFrequency.enuNormal)

		'Save the order Elite Traders if elite traders are selected.
		If AccountTradedIntoElite(oOrder.AccountName) Then
			moEliteTraderManager.SaveEliteTraderOrder(oOrder, mlistEliteAccounts.Item(oOrder.AccountName), False, (goGlobals.Mode = enuMode.LAB_MODE), sError)
		End If

	End Sub

	''' <summary>
	''' Submission errors are neither logged nor sent to Elite.
	''' </summary>
	Private Sub OrderSubmissionError(ByVal oOrder As IOrder, ByVal sError As String) Implements IOrderEventsNotify.OrderSubmissionError

	End Sub

	''' <summary>
	''' History additions are only logged; they are not sent to Elite.
	''' </summary>
	Private Sub OrderHistoryAdded(ByVal oOrder As IOrder) Implements IOrderEventsNotify.OrderHistoryAdded
		'*******************************************************************************
		'Description: Notification on an order event
		'Parameters: oOrder -- Order object that is notified
		'Returns: Nothing
		'*******************************************************************************
		CLogUtils.LogIt(String.Format("{0}, {1}: Order History Added (Account Name: {2}, Order Number: {3}, Quantity: {4}, Order Event: {5}, Order Type: {6}, Order TIF: {7}, Order Token: {8})", COrderUtils.MultiLegOrderDescription(oOrder), _
		 oOrder.Exchange, _
		 oOrder.AccountName, _
		 oOrder.OrderNumber, _
		 oOrder.Quantity, _
		 COrderUtils.OrderEventToString(oOrder.OrderEvent), _
		 COrderUtils.OrderTypeToString(oOrder.OrderType), _
		 COrderUtils.OrderTIFToString(oOrder.TimeInForce), _
		 oOrder.Token), CLogUtils.enuLogFrequency.enuNormal)

	End Sub

	''' <summary>
	''' History removals are only logged; they are not sent to Elite.
	''' </summary>
	Private Sub OrderHistoryRemoved(ByVal oOrder As IOrder) Implements IOrderEventsNotify.OrderHistoryRemoved
		'*******************************************************************************
		'Description: Notification on an order event
		'Parameters: oOrder -- Order object that is notified
		'Returns: Nothing
		'*******************************************************************************
		CLogUtils.LogIt(String.Format("{0}, {1}: Order History Removed (Account Name: {2}, Order Number: {3}, Quantity: {4}, Order Event: {5}, Order Type: {6}, Order TIF: {7}, Order Token: {8})", COrderUtils.MultiLegOrderDescription(oOrder), _
		 oOrder.Exchange, _
		 oOrder.AccountName, _
		 oOrder.OrderNumber, _
		 oOrder.Quantity, _
		 COrderUtils.OrderEventToString(oOrder.OrderEvent), _
		 COrderUtils.OrderTypeToString(oOrder.OrderType), _
		 COrderUtils.OrderTIFToString(oOrder.TimeInForce), _
		 oOrder.Token), CLogUtils.enuLogFrequency.enuNormal)
	End Sub
#End Region

#Region "Position Notification"
	''' <summary>
	''' Logs the position, raises its symbol to the highest data priority under the "Position" tag,
	''' and saves the position to Elite when its account publishes there; the last save flag is True
	''' in SIMULATION_MODE.
	''' </summary>
	Private Sub PositionAdded(ByVal oPosition As IPosition) Implements IPositionEventsNotify.PositionAdded
		'*******************************************************************************
		'Description: Notification on an position event
		'Parameters: oPosition -- Position object that is notified
		'Returns: Nothing
		'*******************************************************************************

		Dim sError As String

		CLogUtils.LogIt(String.Format("{0}, {1}: Position Added (Account Name: {2}, Aggregate Quantity: {3}, Closeable Quantity: {4}, Pending Buy Quantity: {5}, Pending Sell Quantity: {6}, Entry Price: {7}, " & _
		 "Exit Price: {8}, Entry Date: {9}, Exit Date: {10}, Realized PL: {11}).", _
		 oPosition.Symbol, _
		 oPosition.Exchange, _
		 oPosition.AccountName, _
		 oPosition.AggregateQuantity, _
		 oPosition.CloseableQuantity, _
		 oPosition.PendingBuyQuantity, _
		 oPosition.PendingSellQuantity, _
		 oPosition.EntryPrice, _
		 oPosition.ExitPrice, _
		 oPosition.EntryDate, _
		 oPosition.ExitDate, _
		 oPosition.RealizedPL), CLogUtils.enuLogFrequency.enuNormal)

		'Make sure we notify the system we have a new position
		If goEventProcessingManager IsNot Nothing Then
			goIDataServer.SetSymbolPriority(oPosition.Symbol, oPosition.Country, oPosition.Exchange, oPosition.SymbolType, "Position", enuEventPriority.enuPriorityHighest)
		End If

		'Save the position in Elite Traders if Elite traders are selected
		If AccountTradedIntoElite(oPosition.AccountName) Then
			moEliteTraderManager.SaveEliteTraderPosition(oPosition, mlistEliteAccounts.Item(oPosition.AccountName), False, (goGlobals.Mode = enuMode.SIMULATION_MODE), sError)
		End If

	End Sub

	''' <summary>
	''' Drops the symbol's "Position" priority to none and sends the removal to Elite for publishing
	''' accounts.
	''' </summary>
	Private Sub PositionRemoved(ByVal oPosition As IPosition) Implements IPositionEventsNotify.PositionRemoved
		'*******************************************************************************
		'Description: Notification on an position event
		'Parameters: oPosition -- Position object that is notified
		'Returns: Nothing
		'*******************************************************************************

		Dim sError As String

		CLogUtils.LogIt(String.Format("{0}, {1}: Position Removed (Account Name: {2}, Aggregate Quantity: {3}, Closeable Quantity: {4}, Pending Buy Quantity: {5}, Pending Sell Quantity: {6}, Entry Price: {7}, " & _
		 "Exit Price: {8}, Entry Date: {9}, Exit Date: {10}, Realized PL: {11}).", _
		 oPosition.Symbol, _
		 oPosition.Exchange, _
		 oPosition.AccountName, _
		 oPosition.AggregateQuantity, _
		 oPosition.CloseableQuantity, _
		 oPosition.PendingBuyQuantity, _
		 oPosition.PendingSellQuantity, _
		 oPosition.EntryPrice, _
		 oPosition.ExitPrice, _
		 oPosition.EntryDate, _
		 oPosition.ExitDate, _
		 oPosition.RealizedPL), CLogUtils.enuLogFrequency.enuNormal)

		'Lower the priority of the removed position
		If goEventProcessingManager IsNot Nothing Then
			goIDataServer.SetSymbolPriority(oPosition.Symbol, oPosition.Country, oPosition.Exchange, oPosition.SymbolType, "Position", enuEventPriority.enuPriorityNone)
		End If

		'Save the position in Elite Traders if Elite traders are selected
		If AccountTradedIntoElite(oPosition.AccountName) Then
			moEliteTraderManager.SaveEliteTraderPosition(oPosition, mlistEliteAccounts.Item(oPosition.AccountName), False, (goGlobals.Mode = enuMode.SIMULATION_MODE), sError)
		End If

	End Sub

	''' <summary>
	''' The log line is always written, but the Elite save is skipped when goBrokerManager has no
	''' DefaultBroker.
	''' </summary>
	Private Sub PositionUpdated(ByVal oPosition As IPosition) Implements IPositionEventsNotify.PositionUpdated
		'*******************************************************************************
		'Description: Notification on an position event
		'Parameters: oPosition -- Position object that is notified
		'Returns: Nothing
		'*******************************************************************************

		Dim sError As String

		CLogUtils.LogIt(String.Format("{0}, {1}: Position Updated (Account Name: {2}, Aggregate Quantity: {3}, Closeable Quantity: {4}, Pending Buy Quantity: {5}, Pending Sell Quantity: {6}, Entry Price: {7}, " & _
		 "Exit Price: {8}, Entry Date: {9}, Exit Date: {10}, Realized PL: {11}).", _
		 oPosition.Symbol, _
		 oPosition.Exchange, _
		 oPosition.AccountName, _
		 oPosition.AggregateQuantity, _
		 oPosition.CloseableQuantity, _
		 oPosition.PendingBuyQuantity, _
		 oPosition.PendingSellQuantity, _
		 oPosition.EntryPrice, _
		 oPosition.ExitPrice, _
		 oPosition.EntryDate, _
		 oPosition.ExitDate, _
		 oPosition.RealizedPL), CLogUtils.enuLogFrequency.enuNormal)

		If goBrokerManager.DefaultBroker Is Nothing Then Return

		'Save the position in Elite Traders if Elite traders are selected
		If AccountTradedIntoElite(oPosition.AccountName) Then
			moEliteTraderManager.SaveEliteTraderPosition(oPosition, mlistEliteAccounts.Item(oPosition.AccountName), False, (goGlobals.Mode = enuMode.SIMULATION_MODE), sError)
		End If
	End Sub

	''' <summary>
	''' P&amp;L updates are logged only; nothing is sent to Elite, unlike the other position
	''' changes.
	''' </summary>
	Private Sub PositionUpdatedPL(ByVal oPosition As IPosition) Implements IPositionEventsNotify.PositionUpdatedPL
		'*******************************************************************************
		'Description: Notification on an position event
		'Parameters: oPosition -- Position object that is notified
		'Returns: Nothing
		'*******************************************************************************

		CLogUtils.LogIt(String.Format("{0}, {1}: Position Updated PL (Account Name: {2}, Aggregate Quantity: {3}, Closeable Quantity: {4}, Pending Buy Quantity: {5}, Pending Sell Quantity: {6}, Entry Price: {7}, " & _
		 "Exit Price: {8}, Entry Date: {9}, Exit Date: {10}, Realized PL: {11}).", _
		 oPosition.Symbol, _
		 oPosition.Exchange, _
		 oPosition.AccountName, _
		 oPosition.AggregateQuantity, _
		 oPosition.CloseableQuantity, _
		 oPosition.PendingBuyQuantity, _
		 oPosition.PendingSellQuantity, _
		 oPosition.EntryPrice, _
		 oPosition.ExitPrice, _
		 oPosition.EntryDate, _
		 oPosition.ExitDate, _
		 oPosition.RealizedPL), CLogUtils.enuLogFrequency.enuNormal)

	End Sub

	''' <summary>
	''' Closed-position additions are logged and sent to Elite like open positions.
	''' </summary>
	Private Sub PositionHistoryAdded(ByVal oPosition As IPosition) Implements IPositionEventsNotify.PositionHistoryAdded
		'*******************************************************************************
		'Description: Notification on an position event
		'Parameters: oPosition -- Position object that is notified
		'Returns: Nothing
		'*******************************************************************************

		Dim sError As String

		CLogUtils.LogIt(String.Format("{0}, {1}: Position History Added (Account Name: {2}, Closeable Quantity: {3}, Closeable Quantity: {4}, Pending Buy Quantity: {5}, Pending Sell Quantity: {6}, Entry Price: {7}, " & _
		 "Exit Price: {8}, Entry Date: {9}, Exit Date: {10}, Realized PL: {11}).", _
		 oPosition.Symbol, _
		 oPosition.Exchange, _
		 oPosition.AccountName, _
		 oPosition.AggregateQuantity, _
		 oPosition.CloseableQuantity, _
		 oPosition.PendingBuyQuantity, _
		 oPosition.PendingSellQuantity, _
		 oPosition.EntryPrice, _
		 oPosition.ExitPrice, _
		 oPosition.EntryDate, _
		 oPosition.ExitDate, _
		 oPosition.RealizedPL), CLogUtils.enuLogFrequency.enuNormal)

		'Save the position in Elite Traders if Elite traders are selected
		If AccountTradedIntoElite(oPosition.AccountName) Then
			moEliteTraderManager.SaveEliteTraderPosition(oPosition, mlistEliteAccounts.Item(oPosition.AccountName), False, (goGlobals.Mode = enuMode.SIMULATION_MODE), sError)
		End If

	End Sub

	''' <summary>
	''' Closed-position removals are logged and sent to Elite like open positions.
	''' </summary>
	Private Sub PositionHistoryRemoved(ByVal oPosition As IPosition) Implements IPositionEventsNotify.PositionHistoryRemoved
		'*******************************************************************************
		'Description: Notification on an position event
		'Parameters: oPosition -- Position object that is notified
		'Returns: Nothing
		'*******************************************************************************
		Dim sError As String

		CLogUtils.LogIt(String.Format("{0}, {1}: Position History Removed (Account Name: {2}, Aggregate Quantity: {3}, Closeable Quantity: {4}, Pending Buy Quantity: {5}, Pending Sell Quantity: {6}, Entry Price: {7}, " & _
		 "Exit Price: {8}, Entry Date: {9}, Exit Date: {10}, Realized PL: {11}).", _
		 oPosition.Symbol, _
		 oPosition.Exchange, _
		 oPosition.AccountName, _
		 oPosition.AggregateQuantity, _
		 oPosition.CloseableQuantity, _
		 oPosition.PendingBuyQuantity, _
		 oPosition.PendingSellQuantity, _
		 oPosition.EntryPrice, _
		 oPosition.ExitPrice, _
		 oPosition.EntryDate, _
		 oPosition.ExitDate, _
		 oPosition.RealizedPL), CLogUtils.enuLogFrequency.enuNormal)

		'Save the position in Elite Traders if Elite traders are selected
		If AccountTradedIntoElite(oPosition.AccountName) Then
			moEliteTraderManager.SaveEliteTraderPosition(oPosition, mlistEliteAccounts.Item(oPosition.AccountName), False, (goGlobals.Mode = enuMode.SIMULATION_MODE), sError)
		End If
	End Sub

	''' <summary>
	''' Closed-position updates are logged and sent to Elite like open positions.
	''' </summary>
	Private Sub PositionHistoryUpdated(ByVal oPosition As IPosition) Implements IPositionEventsNotify.PositionHistoryUpdated
		'*******************************************************************************
		'Description: Notification on an position event
		'Parameters: oPosition -- Position object that is notified
		'Returns: Nothing
		'*******************************************************************************

		Dim sError As String

		CLogUtils.LogIt(String.Format("{0}, {1}: Position History Updated (Account Name: {2}, Aggregate Quantity: {3}, Closeable Quantity: {4}, Pending Buy Quantity: {5}, Pending Sell Quantity: {6}, Entry Price: {7}, " & _
		 "Exit Price: {8}, Entry Date: {9}, Exit Date: {10}, Realized PL: {11}).", _
		 oPosition.Symbol, _
		 oPosition.Exchange, _
		 oPosition.AccountName, _
		 oPosition.AggregateQuantity, _
		 oPosition.CloseableQuantity, _
		 oPosition.PendingBuyQuantity, _
		 oPosition.PendingSellQuantity, _
		 oPosition.EntryPrice, _
		 oPosition.ExitPrice, _
		 oPosition.EntryDate, _
		 oPosition.ExitDate, _
		 oPosition.RealizedPL), CLogUtils.enuLogFrequency.enuNormal)

		'Save the position in Elite Traders if Elite traders are selected
		If AccountTradedIntoElite(oPosition.AccountName) Then
			moEliteTraderManager.SaveEliteTraderPosition(oPosition, mlistEliteAccounts.Item(oPosition.AccountName), False, (goGlobals.Mode = enuMode.SIMULATION_MODE), sError)
		End If
	End Sub
#End Region

	''' <summary>
	''' Looks only for the first stop-script entry in anType: if the default client is connected its
	''' trade plan manager's SDK collections are rebuilt and the method returns, and if the client
	''' is missing or disconnected the scan ends. Example: types other, stop, stop cause one
	''' rebuild; entries of other types never trigger one.
	''' </summary>
	Private Sub VBAScriptChanged(ByRef anType() As enumVBAScriptType, ByRef asProgID() As String) Implements IOTVBAScriptNotify.VBAScriptChanged
		'***********************************************************************
		' Description:  The trade plans need to reconnect to the delegates
		' Parameters:   None
		' Returns:      None
		'**********************************************************************
		Dim esType As enumVBAScriptType

		For Each esType In anType
			If esType = enumVBAScriptType.enuStop Then
				If moDefaultClient Is Nothing Then Exit For
				If moDefaultClient.Connected Then
					If moDefaultClient.TradePlanManager IsNot Nothing Then
						moDefaultClient.TradePlanManager.UpdateSDKCollections()
					End If
					Return
				Else
					Exit For
				End If
			End If
		Next esType

	End Sub

	Private Sub VBAScriptChangedFinalCall() Implements IOTVBAScriptNotify.VBAScriptChangedFinalCall

	End Sub

	Private Sub VBAScriptDeleted(ByVal nType As enumVBAScriptType, ByVal sProgId As String) Implements IOTVBAScriptNotify.VBAScriptDeleted

		' A deleted stop script rebuilds the default client's SDK collections, but only while that
		' client exists and is connected.
		If nType = enumVBAScriptType.enuStop Then
			If moDefaultClient Is Nothing Then Return
			If moDefaultClient.Connected = False Then Return

			moDefaultClient.TradePlanManager.UpdateSDKCollections()
		End If
	End Sub

	Private ReadOnly Property VBAScriptNotifyName() As String Implements IOTVBAScriptNotify.VBAScriptNotifyName
		Get
			Return "CBrokerManager"
		End Get
	End Property

	''' <summary>
	''' The getter is wrapped in the native exception filter like the publish methods; the setter
	''' simply stores the id.
	''' </summary>
	Public Property VBAScriptNotifyUniqueID() As Integer Implements ZenveLor.IOTVBAScriptNotify.VBAScriptNotifyUniqueID
		Get
			Dim sExtraInfo As String = String.Empty

			Try
				Return mnVBAScriptUniqueID

			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExtraInfo)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExtraInfo, False)
			End Try
		End Get
		Set(ByVal nVBAScriptUniqueID As Integer)
			mnVBAScriptUniqueID = nVBAScriptUniqueID
		End Set
	End Property

	Private ReadOnly Property VBAScriptNotifyPriority() As enumNotifyPriority Implements IOTVBAScriptNotify.VBAScriptNotifyPriority
		Get
			' Reports the highest notification priority level to the script notifier.
			Return enumNotifyPriority.enuHighest1
		End Get
	End Property


	''' <summary>
	''' Any delegate update, whatever nType is, rebuilds the SDK collections of a connected default
	''' client.
	''' </summary>
	Public Sub DelegatesUpdated(ByVal nType As enuVBACompileProject) Implements IOTVBAScriptNotify.DelegatesUpdated
		'***********************************************************************
		' Description:  Special code for the trade plans
		' Parameters:   None
		' Returns:      None
		'**********************************************************************
		Dim sExtraInfo As String = String.Empty

		Try
			If moDefaultClient Is Nothing Then Exit Sub
			If moDefaultClient.Connected = False Then Exit Sub

			moDefaultClient.TradePlanManager.UpdateSDKCollections()

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExtraInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExtraInfo, False)
		End Try

	End Sub
#End Region

#Region "NotifyElite Callbacks"
	'******************************************************************************
	'Description: Creates the elite trader manager
	'Parameters:
	'Returns:
	'*******************************************************************************
	Public Sub CreateEliteTraderDeferred() Implements IBrokerManager.CreateEliteTraderDeferred
		' Creates the Elite manager on the calling thread, then queues CreateEliteTraderDoIt on
		' the thread pool with state False. Until that work item finishes, WaitCreateEliteTrader
		' holds up UpdateEliteConnection callers for up to 15 seconds.
		Dim sExtraInfo As String = String.Empty

		Try
			moEliteTraderManager = New CEliteTraderManager(moOTUtility)
			moEliteTraderManager.CreateObjects()

			'Connect to elite server
			Threading.ThreadPool.QueueUserWorkItem(AddressOf CreateEliteTraderDoIt, False)

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExtraInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExtraInfo, False)
		End Try
	End Sub

	''' <summary>
	''' Runs on a thread-pool thread. With state True it validates the connection first;
	''' CreateEliteTraderDeferred passes False, so only the completion flag is set. The flag is set
	''' in Finally so waiters are released even if validation throws.
	''' </summary>
	Private Sub CreateEliteTraderDoIt(ByVal oState As Object)
		Try
			If CBool(oState) Then
				ValidateEliteTraderConnection(False, Nothing)
			End If
		Catch ex As Exception
			LogException(ex, False)
		Finally
			'Allow our UI timers to attempt to getStrategy names
			moEliteTraderManager.mbEliteDeferredCompleted = True
		End Try
	End Sub

	''' <summary>
	''' Polls until the manager exists and has finished its deferred start, or until 15 seconds
	''' after the call began, pumping UI messages with 10 ms sleeps so the UI thread stays
	''' responsive. Example: if the worker finishes after 200 ms, the loop ends after about 20
	''' passes.
	''' </summary>
	Private Sub WaitCreateEliteTrader()
		Dim dEnd As DateTime = Now()

		'Don't wait here for longer than 15 seconds
		Do While (moEliteTraderManager Is Nothing OrElse _
		  moEliteTraderManager.mbEliteDeferredCompleted = False) AndAlso _
		  dEnd.AddSeconds(15) > Now()
			Application.DoEvents()
			Thread.Sleep(10)
		Loop
	End Sub

	''' <summary>
	''' Rebuilds mlistEliteAccounts for the current mode's broker: after waiting for the deferred
	''' start a new empty list is made, and when publishing is on and the broker is connected the
	''' strategies are loaded, the enabled accounts filled in and connected to Elite. A disconnected
	''' broker is reported by message box for UI calls and in the log otherwise. Returns True only
	''' when at least one account is enabled.
	''' </summary>
	Private Function UpdateEliteConnection(ByVal bUIEvent As Boolean) As Boolean
		'******************************************************************************
		'Description: Connects the enabled accounts of the default broker to Elite
		'Parameters: bUIEvent -- called from the user interface
		'Returns: True if any elite account is connected
		'*******************************************************************************

		' Before CreateEliteTraderDeferred has made the Elite Trader manager (the engine's own
		' start connects the default broker first), no account trades into Elite.
		If moEliteTraderManager Is Nothing Then
			mlistEliteAccounts = New SortedList(Of String, Integer)
			Return False
		End If

		WaitCreateEliteTrader()

		' Gives the manager the utility object if it was built without one.
		If moEliteTraderManager.moOTUtility Is Nothing Then
			moEliteTraderManager.moOTUtility = moOTUtility
		End If

		' The list is replaced rather than cleared, so any caller still holding the previous list
		' object keeps its old contents.
		mlistEliteAccounts = New SortedList(Of String, Integer)

		If Not mbTradingIntoElite Then
			Return False
		End If

		'We will connect the default broker
		Dim oBroker As IBrokerClient
		oBroker = DefaultBroker

		' With no broker for the mode, the method falls through and returns False from the empty
		' list.
		If oBroker IsNot Nothing Then

			If oBroker.Connected Then

				moEliteTraderManager.LoadEliteStrategies()

				moEliteTraderManager.GetEnabledEliteAccounts(oBroker, mlistEliteAccounts)

				'Connect to Elite Traders
				moEliteTraderManager.Connect(oBroker, mlistEliteAccounts)
			Else
				If bUIEvent Then
					MsgBox(TL("You cannot connect to the Elite Trader Server as the current selected broker '%1' is not connected.", oBroker.Name), MsgBoxStyle.Information, TL("Elite Trader"))
				Else
					Log(String.Format("Could not connect to the Elite Trader Server as the current selected broker '{0}' is not connected.", oBroker.Name))
				End If
				Return False
			End If
		End If

		Return mlistEliteAccounts.Count > 0
	End Function

	''' <summary>
	''' Maps a local account to an Elite id, replacing any earlier mapping, and stores the
	''' send-to-Elite setting with the TradeView flag through moOTUtility. Nothing happens unless
	''' the broker is connected and holds that account; errors are logged, not thrown.
	''' </summary>
	Friend Sub EnableEliteAccount(ByVal oBroker As IBrokerClient, ByVal sLocalAccount As String, _
	  ByVal nEliteAccountId As Integer, ByVal sEliteAccountName As String, ByVal bTradeView As Boolean)
		'*******************************************************************************
		'Description:  Enables Elite (or TradeView)
		'Parameters:  
		'Returns:     none
		'*******************************************************************************
		Try
			If oBroker Is Nothing Then Return

			If oBroker.Connected AndAlso oBroker.AccountCollection.NumAccounts > 0 AndAlso oBroker.AccountCollection.ContainsAccount(sLocalAccount) Then

				If mlistEliteAccounts.ContainsKey(sLocalAccount) = True Then
					mlistEliteAccounts.Remove(sLocalAccount)
				End If

				mlistEliteAccounts.Add(sLocalAccount, nEliteAccountId)

				moOTUtility.SetSendTradesToElite(oBroker.Broker, sLocalAccount, sEliteAccountName, nEliteAccountId, True, bTradeView)
			End If
		Catch ex As Exception
			LogError(ex, Err.Number, Err.Description, True)
		End Try
	End Sub

	''' <summary>
	''' Clears the stored send-to-Elite setting for the account, keeping its Elite name, id and
	''' TradeView flag, but only when a setting exists and the broker is connected with that
	''' account. The entry in mlistEliteAccounts is left in place here.
	''' </summary>
	Friend Sub DisableEliteAccount(ByVal oBroker As IBrokerClient, ByVal sLocalAccount As String)
		'*******************************************************************************
		'Description:  Disables Elite (or TradeView)
		'Parameters:  
		'Returns:     none
		'*******************************************************************************
		Dim bTradeView As Boolean
		Dim nEliteAccount As Integer
		Dim sEliteName As String

		Try

			If oBroker Is Nothing Then Return

			If oBroker.Connected AndAlso oBroker.AccountCollection.NumAccounts > 0 AndAlso oBroker.AccountCollection.ContainsAccount(sLocalAccount) Then

				If moOTUtility.GetSendTradesToElite(oBroker.Broker, sLocalAccount, sEliteName, nEliteAccount, bTradeView) Then
					moOTUtility.SetSendTradesToElite(oBroker.Broker, sLocalAccount, sEliteName, nEliteAccount, False, bTradeView)
				End If

			End If
		Catch ex As Exception
			LogError(ex, Err.Number, Err.Description, True)
		End Try
	End Sub

	''' <summary>
	''' Orders pass unless publishing is on and the account is in mlistEliteAccounts; for such
	''' accounts Elite must be reachable and must support the order type and symbol, with sReason
	''' carrying the refusal. Example: a non-Elite account with publishing on returns True without
	''' contacting the server.
	''' </summary>
	Friend Function EliteSupportsOrder(ByVal sAccount As String, ByVal nOrderType As IOrder.enuOrderType, ByVal sSymbol As String, ByVal nSymbolType As enuSymbolType, ByRef sReason As String) As Boolean Implements IBrokerManager.EliteSupportsOrder
		'***********************************************************************
		' Description:  Strategy engine inquires if a order type can be handled by Elite
		' Parameters:   local account name
		'						nOrderType -- Type of Order being submitted
		'						sReason -- String returning the reason for failure
		' Returns:      True/False
		'***********************************************************************
		Dim sError As String

		'Ok if not releasing orders to elite
		If mbTradingIntoElite = False Then Return True

		'Ok if this account is not releasing orders to Elite
		If mlistEliteAccounts Is Nothing OrElse _
		   mlistEliteAccounts.ContainsKey(sAccount) = False Then Return True

		'Connect to Elite if necessary
		If ValidateEliteTraderConnection(True, sError) = False Then
			sReason = TL("Elite error: %1", sError)
			Return False
		End If

		If moEliteTraderManager.SupportsOrder(nOrderType, sSymbol, nSymbolType, sReason) = False Then
			Return False
		End If

		'Even the close order; send it through
		Return True
	End Function

	''' <summary>
	''' Turns TradeView publishing on or off for the default account. Without the TradeView
	''' entitlement it returns False, with a message for UI calls. Enabling from the UI asks before
	''' overwriting an existing association; the Elite manager then enables or disables the account
	''' and returns the Elite id and name used for the local mapping. Server errors are shown and
	''' return False.
	''' </summary>
	Public Function EnableTradeView(ByVal bEnable As Boolean, ByVal bFromUI As Boolean) As Boolean Implements IBrokerManager.EnableTradeView
		'******************************************************************************
		'Description: Attempts to enable the ability for a player to make trader view trades
		'Parameters: bEnable -- Flag indicates we are either turning on or off a view
		'Returns: True/False -- best to work around failure due to paper based account
		'******************************************************************************
		Dim bAlreadyAssociated As Boolean
		Dim sError As String = String.Empty
		Dim nResponse As DialogResult
		Dim nEliteAccountId As Integer
		Dim sEliteAccountName As String
		Dim sAssociatedEliteName As String

		Try
			'Make sure user is entitled for TradeView
			If goGlobals.TradeViewFeature = False Then
				goGlobals.TradeViewPublishTrades = False

				If bFromUI Then MessageBox.Show(TL("You are not entitled for TradeView."), TL("Not entitled for TradeView"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

				Return False
			End If

			If bEnable Then
				If bFromUI Then
					' Returns True when the account already has an association; the out flag tells
					' whether that association is a TradeView one, which selects the wording of
					' the question.
					If moOTUtility.GetSendTradesToElite(moDefaultClient.Broker, moDefaultClient.DefaultAccount.AccountName, sAssociatedEliteName, 0, bAlreadyAssociated) Then
						'Now look up our account in our Secure database
						If bAlreadyAssociated Then
							nResponse = MessageBox.Show(TL("The broker account %1 - %2 is already associated with another TradeView server account. Would you like to overwrite it?", moDefaultClient.Broker, moDefaultClient.DefaultAccount.AccountName), TL("TradeView Account Warning"), MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)

						Else
							nResponse = MessageBox.Show(TL("The broker account %1 - %2 is already associated with %3 Elite account. Would you like to overwrite it?", moDefaultClient.Broker, moDefaultClient.DefaultAccount.AccountName, sAssociatedEliteName), TL("TradeView Account Warning"), MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)

						End If

						If nResponse <> Windows.Forms.DialogResult.Yes Then
							Return False
						End If
					End If
				End If
			End If


			goMouse.Busy()

			Try
				' Both branches depend on this call; the Elite id and name it returns feed
				' EnableEliteAccount below.
				moEliteTraderManager.EnableTradeView(bEnable, moDefaultClient.DefaultAccount.AccountName, nEliteAccountId, sEliteAccountName)

				If bEnable Then
					EnableEliteAccount(moDefaultClient, moDefaultClient.DefaultAccount.AccountName, nEliteAccountId, sEliteAccountName, True)

					If bFromUI Then
						' Re-evaluated from the stored setting, so the flag reflects what was
						' actually saved.
						mbTradingIntoElite = AccountTradedIntoElite(moDefaultClient.DefaultAccount.AccountName)

						UpdateEliteConnection(False)
					End If
				Else
					DisableEliteAccount(moDefaultClient, moDefaultClient.DefaultAccount.AccountName)
					mbTradingIntoElite = AccountTradedIntoElite(moDefaultClient.DefaultAccount.AccountName)
				End If

				goGlobals.TradeViewPublishTrades = bEnable
				goMouse.Done()
				Return True

			Catch ex As Exception
				' A failed disable still switches publishing off, while a failed enable leaves the
				' flag as it was.
				If bEnable = False Then goGlobals.TradeViewPublishTrades = False
				goMouse.Done()
				MessageBox.Show(ex.Message, TL("TradeView Server Error"), MessageBoxButtons.OK, MessageBoxIcon.Error)
				Return False
			End Try

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
		End Try
	End Function

	''' <summary>
	''' Reads the Elite manager's flag directly, so the manager must already exist.
	''' </summary>
	Friend ReadOnly Property TradeViewEnabled() As Boolean Implements IBrokerManager.TradeViewEnabled
		'******************************************************************************
		'Description: if TradeView flag is on
		'Parameters: none
		'Returns: True if TradeView flag is on
		'******************************************************************************
		Get
			Return moEliteTraderManager.TradeViewEnabled
		End Get
	End Property

	''' <summary>
	''' Opens at most one TradeView window: an existing form in this process is just activated, and
	''' a named mutex, tried without waiting, refuses to open while another process holds it. On
	''' initialisation failure the form is disposed and the mutex released and closed; on success
	''' the mutex stays held while the form is kept in goTradeViewForm.
	''' </summary>
	Friend Sub ShowTradeViewUI(ByVal oParent As IWin32Window)
		'******************************************************************************
		'Description: Brings up the TradeView UI
		'Parameters: None
		'Returns: None
		'******************************************************************************

		'Make sure user is entitled for TradeView
		If goGlobals.TradeViewFeature = False Then
			MessageBox.Show(TL("You are not entitled for TradeView."), TL("Not entitled for TradeView"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
			Return
		End If

		If goTradeViewForm IsNot Nothing Then
			goTradeViewForm.Activate()
			Exit Sub
		End If

		goTradeViewUILock = New Mutex(False, "TradeViewUI")

		' WaitOne(0, False) returns at once; False means another holder owns the TradeViewUI
		' mutex.
		If goTradeViewUILock.WaitOne(0, False) = False Then
			goTradeViewUILock.Close()
			goTradeViewUILock = Nothing
			MsgBox(TL("Another application has currently TradeView opened." & vbNewLine & _
			  "Please close the TradeView in the other application and try again."), MsgBoxStyle.Exclamation, _
			  "TradeView Already Opened")

			Return
		End If

		goMouse.Busy()
		Dim oTradeViewForm As New frmTradeView
		Try
			oTradeViewForm.Initialize()
			goMouse.Done()
		Catch ex As Exception
			goMouse.Done()
			oTradeViewForm.Dispose()
			goTradeViewUILock.ReleaseMutex()
			goTradeViewUILock.Close()
			goTradeViewUILock = Nothing
			MessageBox.Show(ex.Message, TL("TradeView Server Error"), MessageBoxButtons.OK, MessageBoxIcon.Error)
			Return
		End Try
		' With a parent the form is shown as owned by it; otherwise it opens as a top-level
		' window.
		If oParent Is Nothing Then
			oTradeViewForm.Show()
		Else
			oTradeViewForm.Show(oParent)
		End If
		oTradeViewForm.BringToFront()
		goTradeViewForm = oTradeViewForm
	End Sub

	Private Sub IBrokerManager_ShowTradeViewUI(ByVal oParent As System.Windows.Forms.IWin32Window) Implements IBrokerManager.ShowTradeViewUI
		ShowTradeViewUI(oParent)
	End Sub

	''' <summary>
	''' Throws ApplicationException with the validation error when Elite cannot be reached, so
	''' callers must catch it; otherwise returns the manager's table for the symbol and direction.
	''' </summary>
	Friend Function GetTradeViewSymbolData(ByVal oSymbol As TELDAREL.SymbolInfo, ByVal nDirection As Integer) As DataTable
		'******************************************************************************
		'Description: Returns any published TradeView data
		'Parameters: INPUT: symbol information, OUTPUT: account name
		'Returns: Table containing any published trades
		'******************************************************************************
		Dim sError As String

		If ValidateEliteTraderConnection(True, sError) = False Then Throw New ApplicationException(TL("Can't connect to the Elite server.") & vbNewLine & sError)

		Return moEliteTraderManager.GetTradeViewSymbolData(oSymbol, nDirection)
	End Function

	''' <summary>
	''' Same connection check and exception as GetTradeViewSymbolData; the three ByRef outputs are
	''' filled by the manager.
	''' </summary>
	Friend Sub GetTradeViewTraderData(ByVal nCustNum As Integer, ByRef tradingData As DataTable, _
	 ByRef chatData As DataTable, ByRef sTraderScore As String)
		'******************************************************************************
		'Description: Returns any trader data, trading data and chat data
		'Parameters: INPUT: customer number, OUTPUT: trading data, OUTPUT: chat data
		'Returns: Nothing
		'******************************************************************************
		Dim sError As String

		If ValidateEliteTraderConnection(True, sError) = False Then Throw New ApplicationException(TL("Can't connect to the Elite server.") & vbNewLine & sError)

		moEliteTraderManager.GetTradeViewTraderData(nCustNum, tradingData, chatData, sTraderScore)
	End Sub


	''' <summary>
	''' True only when a default client exists, the account is in mlistEliteAccounts and
	''' moOTUtility's stored setting says trades are sent. For internal users in lab mode with the
	''' Debug.INI switch on, the setting is checked under the SimulationMode broker instead of the
	''' default client's. Every order and position handler calls this before saving to Elite.
	''' </summary>
	Friend Function AccountTradedIntoElite(ByVal sAccount As String) As Boolean
		'***********************************************************************
		' Description:  Checks if the account is broadcasting trades into Elite
		' Parameters:   none
		' Returns:      True/False
		'***********************************************************************
		If moDefaultClient Is Nothing Then Return False

		'Ok if this account is not releasing orders to Elite
		If mlistEliteAccounts Is Nothing OrElse _
		   mlistEliteAccounts.ContainsKey(sAccount) = False Then Return False

		'Enabled for only the live broker.
		If goGlobals.DalrizaInternal = True AndAlso goGlobals.Mode = enuMode.LAB_MODE Then

			Dim sIniFile As String

			sIniFile = UserAppPath & "\Debug.INI"

			If CIni.LoadStringBooleanFromIni(sIniFile, "Simulation", "EnableElite", False) Then
				Return moOTUtility.CheckSendTradesToElite("SimulationMode", sAccount)
			End If
		End If

		Return moOTUtility.CheckSendTradesToElite(moDefaultClient.Broker, sAccount)
	End Function

	Private Function IBrokerManager_AccountTradedIntoElite(ByVal sAccount As String) As Boolean Implements IBrokerManager.AccountTradedIntoElite
		'******************************************************************************
		'Description: Interface to the function above
		'Parameters: None
		'Returns: None
		'******************************************************************************
		Return AccountTradedIntoElite(sAccount)
	End Function

	''' <summary>
	''' Same list check as AccountTradedIntoElite, then asks moOTUtility whether the stored
	''' association is a TradeView one; there is no lab-mode override here.
	''' </summary>
	Private Function IsTradeViewAccount(ByVal sAccount As String) As Boolean
		'***********************************************************************
		' Description:  Checks if the account is broadcasting trades into TradeView
		' Parameters:   none
		' Returns:      True/False
		'***********************************************************************
		If moDefaultClient Is Nothing Then Return False

		'Ok if this account is not releasing orders to Elite
		If mlistEliteAccounts Is Nothing OrElse _
		   mlistEliteAccounts.ContainsKey(sAccount) = False Then
			Return False
		End If

		Return moOTUtility.IsTradeViewAccount(moDefaultClient.Broker, sAccount)
	End Function

#End Region

#Region "Helper Calls"

	''' <summary>
	''' Switches the real-mode client: the trade throttle is closed and the current client
	''' disconnected and cleared first, so after any failure moDefaultClient is Nothing. Live broker
	''' types must pass the agreement check, the subscription check and the brokerage licence before
	''' the client is looked up and connected; on success it becomes the default and open positions
	''' are synchronised. Every failure path returns False.
	''' </summary>
	Private Function SetDefaultBrokerInternal(ByVal sBroker As String, ByVal sUserID As String, ByVal sPassword As String, ByVal sAccountName As String, _
	  ByVal sHost As String, ByVal nPort As Integer, ByVal nClientID As Integer, ByVal nTimeout As Integer, ByVal fMaxLeverage As Single, _
	  ByVal sForexSpotCode As String, ByVal sForexContributor As String, _
	  ByVal sPrimaryExchange As String, ByVal sDefaultCurrency As String, ByRef sError As String) As Boolean
		'*******************************************************************************
		'Description:  Creates and connects the broker object specified
		'Parameters:  broker name, user, password, account, host and port
		'Returns:     Successful connection to broker
		'*******************************************************************************

		If goBrokerManager.TradePlanManager IsNot Nothing Then
			goBrokerManager.TradePlanManager.CloseTradeThrottle(False)
		End If

		If moDefaultClient IsNot Nothing Then
			moDefaultClient.Disconnect()
			moDefaultClient = Nothing
		End If

		' Only the four live broker types go through the agreement and licence checks; paper types
		' skip them.
		If IsBrokerModule(sBroker) = True Then
			If CheckLiveBrokerAgreement(sBroker) = False Then
				Return False
			Else
				moOTUtility.PerformDalrizaSubCheck()
				If goSecurity.AuthorizedBrokerage = False Then
					sError = TL("You are not authorized to use '%1'.  Please contact Dalriza for assistance.", sBroker)
					Return False
				Else
					If moOTUtility.DoBrokerageAgreementCheck = False Then
						Return False
					End If
				End If
			End If
		End If

		If mcolBrokers.ContainsClient(sBroker) Then
			Dim oBroker As IBrokerClient

			oBroker = mcolBrokers.Client(sBroker)

			'Notify the user that we are attempting to connect
			If oBroker.PaperBased = False Then
				goProcess.ProcessMajor = TL("Connecting to '%1'.", sAccountName)
			End If

			' A client that is still connected is disconnected first so Connect starts fresh with
			' the new settings.
			If oBroker.Connected Then oBroker.Disconnect()

			If ConnectToBroker(oBroker, sUserID, sPassword, sAccountName, _
			 sHost, nPort, nClientID, nTimeout, fMaxLeverage, sForexSpotCode, sForexContributor, sPrimaryExchange, sDefaultCurrency, sError) Then
				moDefaultClient = oBroker
				' Synchronisation runs after moDefaultClient is assigned, because DefaultBroker
				' reads that field in real mode.
				SynchOpenPositions()

				Return True
			End If
		Else
			sError = TL("Broker '%1' does not exist!", sBroker)
		End If

	End Function

	''' <summary>
	''' Connects a client under a re-entry guard: a call arriving while another connect is in
	''' progress returns False at once, and the guard is cleared in Finally even if Connect throws.
	''' When Connect fails with a non-empty result code, sError gets a message naming the account
	''' plus that code; an empty code leaves sError untouched.
	''' </summary>
	Private Function ConnectToBroker(ByVal oClient As IBrokerClient, ByVal sUserID As String, ByVal sPassword As String, _
	  ByVal sAccountName As String, ByVal sHost As String, ByVal nPort As Integer, ByVal nClientID As Integer, ByVal nTimeout As Integer, ByVal fMaxLeverage As Single, _
	  ByVal sForexSpotCode As String, ByVal sForexContributor As String, _
	  ByVal sPrimaryExchange As String, ByVal sDefaultCurrency As String, ByRef sError As String) As Boolean

		'*******************************************************************************
		'Description:  Connects to a broker given a series descriptors
		'Parameters:  user -- username
		'						password -- password
		'						accountname -- account name
		'						host -- host address to connect to
		'						port -- port number
		'Returns:     True if succesful
		'*******************************************************************************
		Dim bResult As Boolean
		Dim sResultCode As String

		If oClient Is Nothing Then Return False

		'Don't connect twice at the same time
		If mbConnectingToBroker Then Exit Function

		mbConnectingToBroker = True

		Try
			Log("Brokerage connection attempt to: {0}", oClient.Broker)

			' Empty strings are passed for the two arguments that follow the client id.
			If Not oClient.Connect(sUserID, sPassword, sAccountName, sHost, _
			  nPort, nClientID, "", "", nTimeout, fMaxLeverage, sForexSpotCode, sForexContributor, sPrimaryExchange, sDefaultCurrency, bResult, sResultCode) Then
				If sResultCode IsNot Nothing AndAlso sResultCode.Length > 0 Then
					sError = TL("A connection to '%1' could not be established for the following reason:", sAccountName) & vbNewLine & vbNewLine & sResultCode
				End If
				Return False
			End If

			Log("Brokerage connection made to: {0}", oClient.Broker)

			Return True
		Finally
			mbConnectingToBroker = False
		End Try
	End Function

	''' <summary>
	''' Picks the trade plan manager by mode: the game or lab client's manager, or in real mode the
	''' connected default client's. When real mode is not connected, bUseDefault False returns
	''' moDefaultTradePlanMgr and True returns Nothing. After Dispose it always returns Nothing.
	''' Chart and mouse calls pass False; the TradePlanManager and GlobalFulcrumManager properties
	''' pass True.
	''' </summary>
	Private Function CurrentTradePlanManager(ByVal bUseDefault As Boolean) As ITradePlanManager
		'*******************************************************************************
		'Description:  Returns the current trade plan manager based upon the current mode
		'Parameters:
		'Returns: Nothing
		'*******************************************************************************

		If mbDisposed Then Return Nothing

		Select Case moOTUtility.Mode
		Case enuMode.GAME_MODE
			Return moGameControl.Client.TradePlanManager
		Case enuMode.LAB_MODE
			Return moLabControl.Client.TradePlanManager
		Case Else
			If moDefaultClient IsNot Nothing AndAlso moDefaultClient.Connected Then
				Return moDefaultClient.TradePlanManager
			Else
				If bUseDefault = False Then
					Return moDefaultTradePlanMgr
				End If
			End If
		End Select

	End Function


	''' <summary>
	''' Case-insensitive check against the four live client keys registered in Initialize; paper,
	''' simulation and unknown names give False.
	''' </summary>
	Private Function IsBrokerModule(ByVal sBroker As String) As Boolean
		'*******************************************************************************
		'Description:  Is the broker a real broker
		'Parameters:  name of the broker
		'Returns:     True or False
		'*******************************************************************************
		If StrComp(sBroker, "MB Trading", CompareMethod.Text) = 0 Or _
		  StrComp(sBroker, "Interactive Brokers", CompareMethod.Text) = 0 Or _
		  StrComp(sBroker, "DalveDex", CompareMethod.Text) = 0 Or _
		  StrComp(sBroker, "GXTrader", CompareMethod.Text) = 0 Then
			Return True
		Else
			Return False
		End If
	End Function

	''' <summary>
	''' Returns True at once when the web service reports a signed agreement. Otherwise it refreshes
	''' the web INI, opens the signing dialog at the configured address, and after OK waits two
	''' seconds, brings the main window forward and checks again; if signed, it fetches and
	''' processes the brokerage key, re-reads the licence through ReInitSecurity and requires
	''' brokerage rights. Each failure shows a message and returns False.
	''' </summary>
	Private Function CheckLiveBrokerAgreement(ByVal sBroker As String) As Boolean

		Dim sBrokerageKey As String = String.Empty
		Dim bAuthorized As Boolean = False

		Using oWeb As New COTWeb
			If oWeb.HasBrokerageAgreement(goGlobals.DalrizaId, goGlobals.DalrizaPassword) Then
				Return True
			End If
		End Using

		goOTProcessCallback.DownloadWEBIniFile(False)

		Dim frm As frmSignBrokerAgreement = New frmSignBrokerAgreement

		Try
			'Broker Agreement website to sign agreements
			frm.BrokerageAgreementURL = CIni.LoadStringFromIni(AppPath & CDBUtils.WebINIPath(), "VT11_URLs", _
			  "BrokerageAgreementV2", String.Empty) & CInet.UrlEncode(goGlobals.DalrizaId)

			' The address is the INI value followed by the URL-encoded user id.
			If frm.BrokerageAgreementURL = String.Empty Then
				MessageBox.Show(TL("Configuration setting not found." & vbNewLine & "Please contact customer support for assistance."))
				Return False
			End If

			If frm.ShowDialog <> Windows.Forms.DialogResult.OK Then
				MessageBox.Show(TL("You have chosen not to sign the agreement at this time." & vbNewLine & _
				  "Note that without signing the agreement, you are not authorized to use %1’s Integrated Brokerage.", _
					"VelmeVik"))

				Return False
			End If

		Finally
			' Closed in Finally so the dialog goes away on every path, including the early
			' returns.
			frm.Close()
		End Try

		' Two-second pause before pulling the main window back to the front and rechecking the
		' agreement.
		System.Threading.Thread.Sleep(2000)
		CUtility.ForceForegroundWindow(goMainWindow.Handle)

		Using oWeb As New COTWeb
			If oWeb.HasBrokerageAgreement(goGlobals.DalrizaId, goGlobals.DalrizaPassword) = False Then
				MessageBox.Show(TL("Brokerage agreement has not been signed." & vbNewLine & "Note that without signing the agreement, you are not authorized to use %1’s Integrated Brokerage.", "VelmeVik"))

				Return False
			End If

			If oWeb.GetBrokerageKey(goGlobals.DalrizaId, goGlobals.DalrizaPassword, sBrokerageKey) = False Then
				MessageBox.Show(TL("Internal error." & vbNewLine & "Please contact customer support for assistance."))

				Return False
			End If
		End Using

		' bAuthorized reports whether the key was accepted; it is only logged, and the licence
		' check below decides the result.
		moOTUtility.ProcessKey(sBrokerageKey, bAuthorized)

		Log("Brokerage key processed, New key=" & bAuthorized)

		' ReInitSecurity may add live clients the new key allows and rebuilds the Elite account
		' list.
		ReInitSecurity()

		If goSecurity.AuthorizedBrokerage() = False Then
			MessageBox.Show(TL("You are not authorized to use '%1'.  Please contact customer support for assistance.", sBroker))
			Return False
		End If

		Return True

	End Function


#End Region

End Class
