' Top-level broker contract that owns the broker client collection and the default broker. It
' hands out the trade plan, Fulcrum, alert, analyze, data, game and lab managers. It also covers
' reports, settings, portfolio import and update, simulation accounts, chart drawing and mouse
' input, and strategy publishing hooks. Initialize receives the objects it reports through, and
' IDisposable with Shutdown ends its work.
Option Explicit On
Imports System.Runtime.InteropServices

<Guid("451ACC16-A403-4968-B41C-9E0095191C9A")> Public Interface IBrokerManager

  Inherits IDisposable

  ''' <summary>
  ''' The signal watch, the data-provider manager, one notify sink per event kind and a customer
  ''' number all arrive in this one call, so every target the manager reports to is supplied
  ''' together.
  ''' </summary>
  Sub Initialize(ByVal oSignalWatch As IOTSignalWatch, _
                 ByVal oDPManager As IOTDPMgr, _
                 ByVal oOTAlertNotify As IAlertNotify, _
                 ByVal oOTFulcrumNotify As IFulcrumNotify, _
                 ByVal oOTOrderNotify As IOrderEventsNotify, _
                 ByVal oOTPositionNotify As IPositionEventsNotify, _
                 ByVal oOTOrderNotificationNotify As IOrderNotificationEventsNotify, _
                 ByVal oOTBrokerNotify As IBrokerEventsNotify, _
                 ByVal nCustNum As Integer)

  ''' <summary>
  ''' The caller's array is passed ByRef so the implementation can size it, and an Integer comes
  ''' back alongside it.
  ''' </summary>
  Function BrokerList(ByRef asBrokers() As String) As Integer

  ReadOnly Property BrokerClients() As IBrokerClientCollection

  ReadOnly Property DefaultBroker() As IBrokerClient

  ReadOnly Property GlobalTradePlanManager() As ITradePlanManager
  ReadOnly Property GlobalFulcrumManager() As IFulcrumManager

  Function GenerateReport(ByVal oDPMgr As IOTDPMgr, ByVal nReportType As enuReportTypes, ByVal sAccountName As String, ByVal dBeginDate As Date, ByVal dEndDate As Date, ByVal bShortTerm As Boolean, ByVal bPrint As Boolean) As Boolean

  Function EditSettings() As Boolean

  Sub EditEliteTraderSettings()

  Sub RefreshEliteTraderAccounts()

  Function HasAPIBroker() As Boolean

  Function HasGXTrader() As Boolean

  Function HasDalveDex() As Boolean

  ''' <summary>
  ''' sError is ByRef, so text can come back alongside the Boolean result; bFromUI passes whether
  ''' the call came from the user interface.
  ''' </summary>
  Function SetDefaultBroker(ByVal sBroker As String, ByVal bFromUI As Boolean, ByRef sError As String) As Boolean

  Sub ShowAccountInfo()

  Sub ShowPositionInfo()

  Sub ShowOrderInfo()

  Sub SynchOpenPositions()

  Sub Shutdown()

  Sub ReInitSecurity()

  Sub ImportPortfolio(ByVal sPortfolioDBPath As String, ByVal sOTDBPath As String)

  Sub UpdatePortfolio()

  Sub ShowNotifications()

  ''' <summary>
  ''' Both methods fill caller arrays passed ByRef and return an Integer; the orders come back as
  ''' CEquityOrder for the named account.
  ''' </summary>
  Function GetSimulationAccounts(ByRef asAccountNames() As String) As Integer
  Function GetSimulationOrdersFromPortfolio(ByVal sAccountName As String, ByRef aoOrders() As CEquityOrder) As Integer

  ''' <summary>
  ''' A chart is addressed by its sChartID string across DrawIntoBuffers, DrawBuffers, the mouse
  ''' handlers, ChevronAreaWidth and DestroyPlot, so the same ID has to be used from drawing through
  ''' to teardown.
  ''' </summary>
  Sub DrawIntoBuffers(ByVal oDP As CNSDPBase, ByVal oPlot As CSystemPlotBase, ByVal sChartID As String)

  Sub DrawBuffers(ByVal sChartID As String)

  Sub DestroyPlot(ByVal sChartID As String)

  ''' <summary>
  ''' The three mouse handlers share one shape: button, key mask, pointer position, the fOri_X,
  ''' fOri_Y, fWidth and fHeight values and the chart ID, and each returns a Boolean.
  ''' </summary>
  Function MouseMove(ByVal nButton As enuMouseButtons, _
             ByVal Shift As enuKeyMasks, _
             ByVal fX As Single, _
             ByVal fY As Single, _
             ByVal fOri_X As Single, _
             ByVal fOri_Y As Single, _
             ByVal fWidth As Single, _
             ByVal fHeight As Single, _
             ByVal sChartID As String) As Boolean

  Function MouseDown(ByVal nButton As enuMouseButtons, _
              ByVal Shift As enuKeyMasks, _
              ByVal fX As Single, _
              ByVal fY As Single, _
              ByVal fOri_X As Single, _
              ByVal fOri_Y As Single, _
              ByVal fWidth As Single, _
              ByVal fHeight As Single, _
              ByVal sChartID As String) As Boolean

  Function MouseUp(ByVal Button As enuMouseButtons, _
          ByVal Shift As enuKeyMasks, _
          ByVal fX As Single, _
          ByVal fY As Single, _
          ByVal fOri_X As Single, _
          ByVal fOri_Y As Single, _
          ByVal fWidth As Single, _
          ByVal fHeight As Single, _
          ByVal sChartID As String) As Boolean

  Function ChevronAreaWidth(ByVal sChartID As String, ByVal oPicture As IOTPicture, ByVal oDP As CNSDPBase) As Integer

  Function ConnectToElite() As Boolean

  ''' <summary>
  ''' Started and Finished form a pair for one strategy name; Finished passes the client errors in
  ''' and gets the server errors back through the ByRef sServerErrors.
  ''' </summary>
  Function PublishStrategyStarted(ByVal sStrategy As String, ByRef sErrors As String) As Boolean
  Function PublishStrategyFinished(ByVal sStrategy As String, ByVal sClientErrors As String, ByRef sServerErrors As String) As Boolean
  Sub CreateEliteTraderDeferred()
  Sub SendOrderAndPositionToOmniVest(ByVal oOrder As IOrder, ByVal oPosition As IPosition)

  Function EliteSupportsOrder(ByVal sAccount As String, ByVal nOrderType As IOrder.enuOrderType, ByVal sSymbol As String, ByVal nSymbolType As enuSymbolType, ByRef sReason As String) As Boolean

  Function AccountTradedIntoElite(ByVal sAccount As String) As Boolean
  ''' <summary>
  ''' EnableTradeView returns a Boolean, and TradeViewEnabled reads the resulting state back.
  ''' </summary>
  Function EnableTradeView(ByVal bEnable As Boolean, ByVal bFromUI As Boolean) As Boolean
  ReadOnly Property TradeViewEnabled() As Boolean
  Sub ShowTradeViewUI(ByVal oParent As System.Windows.Forms.IWin32Window)

  ReadOnly Property TradePlanManager() As ITradePlanManager

  ReadOnly Property AlertManager() As IAlertManager

  ReadOnly Property AnalyzeManager() As IAnalyzeManager

  ReadOnly Property DataManager() As IDataManager

  ReadOnly Property GameControl() As IGameControl

  ReadOnly Property LabControl() As ILabControl

  ReadOnly Property OTUtility() As IOTUtility

  ReadOnly Property BrokerageDB() As Object

  ReadOnly Property PortfolioDateUpdated() As Date

  ReadOnly Property EliteConnected() As Boolean

End Interface
