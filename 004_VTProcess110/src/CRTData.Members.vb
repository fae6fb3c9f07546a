Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports ZenveLor
Imports VelnoMex
Imports VTVotingEngine110

''' <summary>
''' The data object's state: the symbol, its data source, one record per timeframe loaded (the
''' bars, the trade period, the load and request status), the last real-time fields the feed sent,
''' the subscribers, and the members of a group or pair.
''' </summary>
Partial Public Class CRTData

    ''' <summary>
    ''' One timeframe of the symbol: its bars (oDP) and how far loading and requests have got.
    ''' </summary>
    Friend Structure t_PCInfo
        Dim oPeriod As CPeriod
        Dim oDP As CDP
        Dim oTradePeriodPC As INSTradePeriodPC
        Dim MinRecs As Integer
        Dim DataLoadIsPending As Boolean
        Dim InitialDataLoaded As Boolean
        Dim DataOutdated As Boolean
        Dim bDataRequested As Boolean
        Dim bDataSavedUpToDate As Boolean
        Dim dStartDate As Date
        Dim dEndDate As Date
        Dim dStartDateRequested As Date
        Dim dRequested As Date
        Dim dLastSaved As Date
        Dim lNumRecsRequested As Integer
        Dim fLastUpdated As Single
        Dim dLastTick As Date
        Dim dLastTickNotified As Date
        Dim dNextBar As Date
        Dim dNextBarNotified As Date
        ' The trades received since the bars were last updated, oldest first.
        Dim nTicks As Integer
        Dim nMaxTicks As Integer
        Dim adTimes() As Date
        Dim afPrices() As Single
        Dim afVolume() As Single
    End Structure

    ''' <summary>
    ''' The pair-trader settings of a spread symbol (the profile's Spreads table).
    ''' </summary>
    Public Structure t_RatioSettings
        Dim SettingsLoaded As Boolean
        Dim UseDetrend As Boolean
        Dim DetrendPeriod As Integer
        Dim RatioMethod As enuSymPairRatioMethod
        Dim RatioLookbackPeriod As Integer
        Dim RatioType As enuPairRatioDateType
        Dim RatioDate As Date
        Dim sBetaRefSymbol As String
        Dim sSym1 As String
        Dim fWt1 As Single
        Dim fWt2 As Single
    End Structure

    Public Enum enuDataStatus
        enuDelayed = 0
        enuRealTime = 1
    End Enum

    ' The field bits of a bar as ProcessTicks collects them (enuField's values): open, high, low
    ' and close, and those with the volume.
    Private Const OHLC_MASK As Integer = enuField.enuFieldOpen Or enuField.enuFieldHigh Or enuField.enuFieldLow Or enuField.enuFieldClose
    Private Const BAR_MASK As Integer = OHLC_MASK Or enuField.enuFieldVolume
    ' Seconds a request of up to 1000 bars may take.
    Private Const TIMEOUTPERIOD As Integer = 60
    ' Field-interest handles start here, apart from the feed's own field masks.
    Private Const mlFIELDINTERESTHANDLEOFFSET As Integer = 1000
    ' No date requested or saved yet.
    Private Const SystemMinDate As Date = #1/1/1900#
    ' The program has no end-of-day mode of its own; end of day is the data server's EOD flag.
    Private Const EODMode As enuMode = CType(-1, enuMode)

    Private msSymbol As String = String.Empty
    Private msName As String = String.Empty
    Private msBaseSymbol As String = String.Empty
    Private msRelativeSymbol As String = String.Empty
    Private msCountry As String = String.Empty
    Private msExchange As String = String.Empty
    Private msExchangeAll As String = String.Empty
    Private msGroup As String = String.Empty
    Private mnSymbolType As enuSymbolType
    Private mnSymbolClass As enuSymbolClass
    Private mdEarningsDate As Date
    Private mfConsensusEstimate As Single
    Private mfweight As Single
    Private msOldParameters As String
    Private msFocusBookMark As String
    Private msWatchBookMark As String
    Private msGroupBookMark As String

    Private moLoadSave As INSLoadSave
    Private msDataSource As String
    Private msDataPath As String
    Private msPath As String
    Private mnSourceIndex As Short
    Private mbNativeDataSource As Boolean

    Private maryPCS() As t_PCInfo = New t_PCInfo() {}
    Private mnPCCount As Integer

    Private mnHandle As Integer
    Private mbEnabled As Boolean = True
    Private mbBadSymbol As Boolean
    Private mbDirty As Boolean
    Private mbIsDisposed As Boolean
    Private mbAllSessions As Boolean
    Private mbPairTrader As Boolean
    Private mbWaitingOnData As Boolean
    Private mbBusyLoadingData As Boolean
    Private mbCallLoadOTData As Boolean
    Private mbAdjustNumRec As Boolean
    Private mbOptionChainUpdated As Boolean
    Private mdStartDate As Date
    Private mnEventsPriority As enuEventPriority = enuEventPriority.enuPriorityNone
    Private mnDataStatus As enuDataStatus

    Private mtRatioSettings As t_RatioSettings
    Private mafRatios() As Single = New Single() {}

    ' The last values of the real-time fields.
    Private mfFieldOpen As Double
    Private mfFieldHigh As Double
    Private mfFieldLow As Double
    Private mfFieldClose As Double
    Private mfFieldLast As Double
    Private mfFieldPrevClose As Double
    Private mfFieldBid As Double
    Private mfFieldAsk As Double
    Private mfFieldVolume As Double
    Private mfFieldOpenInt As Double
    Private mfFieldTradeSize As Double
    Private mfFieldBidSize As Double
    Private mfFieldAskSize As Double
    Private mfField52WeekHigh As Double
    Private mfField52WeekLow As Double
    Private mfFieldNet As Double
    Private mfFieldNetPct As Double
    Private msFieldBidExchange As String = String.Empty
    Private msFieldAskExchange As String = String.Empty
    Private msFieldBidIndicator As String = String.Empty
    Private mdFieldTradeTime As Date
    Private mdFieldSharesOutstanding As Double
    Private mdLastQuoteAt As Date
    Private mdLastTradeAt As Date
    Private mfPriceModifier As Single
    Private mfSavedPriceModifier As Single

    Private malFieldInterest() As Integer
    Private mnNumFieldInterest As Integer
    Private mlFLFieldInterestHandle As Integer

    ' The subscribers (1-based, as VB's Collection), and the members of a group or pair by key.
    Private mcolNotify As New Collection
    Private mcolNotifyTicks As New Collection
    Private mcolRTData As New SortedList(Of String, CRTData)(StringComparer.CurrentCultureIgnoreCase)

    ''' <summary>
    ''' The stretch of dates that every leg (and the reference series, when given) covers: from the
    ''' latest first bar to the earliest last bar; end-of-day futures compare whole days.
    ''' </summary>
    Private Shared Sub FindTheDateRangeToCoverAllDPs(ByVal oDp1 As CDP, ByVal oDp2 As CDP, ByVal oDpRef As CDP, ByRef dStartDate As Date, ByRef dEndDate As Date, ByVal bEODFutures As Boolean)
        dStartDate = Date.MinValue
        dEndDate = Date.MaxValue
        For Each oDP As CDP In New CDP() {oDp1, oDp2, oDpRef}
            If oDP Is Nothing OrElse oDP.NumRec = 0 Then Continue For
            Dim dFirst As Date = oDP.Date(0)
            Dim dLast As Date = oDP.Date(oDP.NumRec - 1)
            If bEODFutures Then
                dFirst = dFirst.Date
                dLast = dLast.Date
            End If
            If dFirst > dStartDate Then dStartDate = dFirst
            If dLast < dEndDate Then dEndDate = dLast
        Next
        If dEndDate = Date.MaxValue Then dEndDate = Date.MinValue
    End Sub

    ''' <summary>
    ''' Looks up the option data of the last bar in the background (the option chain's modelled
    ''' record of that day), so that the chart finds it ready.
    ''' </summary>
    Private Sub LoadAtTime(ByVal oDP As CDP)
        Try
            Dim oOptionable As IOptionable = oDP.OptionData
            If oOptionable Is Nothing OrElse oDP.NumRec = 0 Then Return
            Dim tRecord As TypeOptionableHistoryRecord
            oOptionable.GetModeledDataRecord(oDP.Date(oDP.NumRec - 1), tRecord)
        Catch ex As Exception
            LogException(ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' An option symbol's real-time fields, taken from its contract in the option chain.
    ''' </summary>
    Private Sub SetRTFieldsFromOptionable(ByVal oOptionable As IOptionable)
        Dim oContract As IOptionContract = oOptionable.GetOptionContract(msSymbol)
        If oContract Is Nothing Then Return
        With oContract
            mfFieldOpen = .Open
            mfFieldHigh = .High
            mfFieldLow = .Low
            mfFieldLast = .Last
            mfFieldClose = .Last
            mfFieldPrevClose = .PrevClose
            mfFieldBid = .Bid
            mfFieldAsk = .Ask
            mfFieldVolume = .Volume
            mfFieldOpenInt = .OpenInterest
            mfFieldNet = .Change
            mfFieldNetPct = .ChangePct
            mdFieldTradeTime = .Date
        End With
    End Sub

End Class
