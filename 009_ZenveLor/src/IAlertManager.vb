' Creates, edits and removes alerts identified by an Integer alert ID, for single symbols, groups
' and chart trendlines, and can show, hide or import them. The add methods hand the new ID back
' through a ByRef argument, except AddTrendlineAlertEx, which returns it. EditAlert,
' EditTrendlineAlert, UpdateAlert and RemoveAlert then take that ID. IDisposable is part of the
' contract.
Option Explicit On
Imports System.Runtime.InteropServices

<Guid("B236AB9C-D19A-42DC-9434-E1932522FCEC")> Public Interface IAlertManager
    Inherits IDisposable

  <Guid("A1921D24-2678-48C8-B721-260FD486EE1D")> Enum enuAlertStatus
    Alert_Active = 0
    Alert_Triggered = 1
    Alert_Expired = 2
  End Enum

  ''' <summary>
  ''' Members are listed out of numeric order, so each is defined only by its value. Negative values
  ''' are the signal, pattern and indicator kinds, positive ones are named after real-time quote
  ''' fields, and 13 to 15 are not used.
  ''' </summary>
  <Guid("A892D181-9FA1-4624-8CD6-E09949E5F293")> Enum enuAlertType
    ' No alert type yet: what a stored alert without one reads as (088 CAlertData).
    ALERT_Undefined = 0
    ALERT_NewSignalAnySymbol = -2
    ALERT_NewSignalByGroup = -5
    ALERT_NewSignal = -1
    ALERT_IndicatorByGroup = -9
    ALERT_IndicatorAnySymbol = -8
    ALERT_Indicator = -7
    ALERT_rtHigh = 2
    ALERT_rtLow = 3
    ALERT_NewPatternAnySymbol = -4
    ALERT_NewPatternByGroup = -6
    ALERT_NewPattern = -3
    ALERT_rtOpen = 1
    ALERT_rtLast = 4
    ALERT_rtPrevClose = 5
    ALERT_rtAsk = 7
    ALERT_rtBid = 6
    ALERT_rtVolume = 8
    ALERT_rtOpenInt = 9
    ALERT_rtBidSize = 11
    ALERT_rtAskSize = 12
    ALERT_rtTradeSize = 10
    ALERT_rt52WeekLow = 17
    ALERT_rt52WeekHigh = 16
    ALERT_rtNet = 18
    ALERT_rtNetPct = 19
  End Enum

  Function AddRegularAlert(ByVal oSymbol As INSSymbol, ByVal fPrice As Single, ByVal bChart As Boolean, ByRef nAlertID As Integer) As Boolean

  ''' <summary>
  ''' A group's symbols come as four parallel arrays, so index i across asSymbol, asCountry,
  ''' asExchange and anSymbolType describes one symbol.
  ''' </summary>
  Function AddGroupAlert(ByVal sGroup As String, ByRef asSymbol As String(), ByRef asCountry As String(), ByRef asExchange As String(), ByRef anSymbolType As enuSymbolType(), ByRef nAlertID As Integer) As Boolean

  Sub AddTrendlineAlert( _
   ByVal oSymbol As INSSymbol, _
   ByVal nPeriodicity As enuPeriodicity, _
   ByVal nCompression As Short, _
   ByVal dCreateDate As Date, _
   ByVal dX1 As Date, _
   ByVal fY1 As Single, _
   ByVal dX2 As Date, _
   ByVal fY2 As Single, _
   ByRef nAlertID As Integer, _
   ByRef nRTField As enuAlertType)

  Function AddTrendlineAlertEx( _
   ByVal sSymbol As String, _
   ByVal sCountry As String, _
   ByVal sExchange As String, _
   ByVal nSymbolType As enuSymbolType, _
   ByVal nPeriodicity As enuPeriodicity, _
   ByVal nCompression As Short, _
   ByVal dCreationDate As Date, _
   ByVal dX1 As Date, _
   ByVal fY1 As Single, _
   ByVal dX2 As Date, _
   ByVal fY2 As Single, _
   ByVal nNumBands As Short, _
   ByRef nAlertBand As Short, _
   ByRef bPriceAbove As Boolean) As Integer

  Sub EditAlert( _
   ByVal nAlertID As Integer, _
   ByRef nRTField As enuAlertType, _
   ByVal oSymbol As INSSymbol)

  ''' <summary>
  ''' nAlertBand and bPriceAbove are ByRef here, as in AddTrendlineAlertEx, so the caller should
  ''' read them again after the call.
  ''' </summary>
  Sub EditTrendlineAlert( _
   ByVal nAlertID As Integer, _
   ByVal dX1 As Date, _
   ByVal fY1 As Single, _
   ByVal dX2 As Date, _
   ByVal fY2 As Single, _
   ByVal nNumBands As Short, _
   ByRef nAlertBand As Short, _
   ByVal bAutoPriceCalc As Boolean, _
   ByRef bPriceAbove As Boolean)
  ''' <summary>
  ''' Takes only the two trendline points, unlike EditTrendlineAlert, which also takes bands and the
  ''' price side.
  ''' </summary>
  Sub UpdateAlert(ByVal nAlertID As Integer, ByVal dX1 As Date, ByVal fY1 As Single, ByVal dX2 As Date, ByVal fY2 As Single)

  Sub RemoveAlert(ByVal nAlertID As Integer, ByVal bRemoveChart As Boolean)

  Sub ViewAlerts()
  Sub HideAlerts()
  Sub ImportAlerts(ByVal sPortfolioDBPath As String, ByVal sOTDBPath As String)

End Interface
