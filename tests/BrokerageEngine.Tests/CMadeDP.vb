' Keeps one stock's price series in memory as a list of bars and answers the data provider's
' record questions from that list. A record number is simply the list index, so Open, High, Low,
' Close, Volume and Date of record n all read bar n, and TBO of n is n itself. Bars enter only
' through AddBar, which CMadeMarket.AddStock and CMadeDataManager.Tick call. Nothing sorts the
' list, so the date lookups mean "the latest bar on or before" only while bars are added in date
' order. GetDP hands back this same object for the one timeframe it holds, daily with compression
' 1.
Imports ZenveLor

''' <summary>
''' A made daily price series of one stock: the bars the test gives, on its made trade period; a
''' made tick adds a bar (CMadeDataManager.Tick). The data provider members the brokerage engine
''' does not read throw.
''' </summary>
Public Class CMadeDP
    Inherits COTDPBase

    ''' <summary>
    ''' One bar of the series; open interest is not kept, which is why OpenInt answers 0.
    ''' </summary>
    Public Class CBar
        Public BarDate As Date
        Public Open, High, Low, Close, Volume As Single
    End Class

    ''' <summary>
    ''' Record n is mcolBars(n). The list only grows through AddBar, so a record number once handed
    ''' out keeps pointing at the same bar.
    ''' </summary>
    Private ReadOnly mcolBars As New List(Of CBar)
    Private ReadOnly msSymbol, msCountry, msExchange As String
    ''' <summary>
    ''' The one trade period given at construction; TradePeriod and TradePeriodPC both return it.
    ''' </summary>
    Private ReadOnly moTradePeriod As INSTradePeriodPC
    ''' <summary>
    ''' Built once in the constructor and returned by Period.
    ''' </summary>
    Private ReadOnly moPeriod As IPeriod

    ''' <summary>
    ''' ProfitData starts with price factor 1 and margin 1 and stays writable; the trade period is
    ''' kept as given and never replaced.
    ''' </summary>
    Public Sub New(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal oTradePeriod As INSTradePeriodPC)
        msSymbol = sSymbol : msCountry = sCountry : msExchange = sExchange
        moTradePeriod = oTradePeriod
        ' Daily with compression 1, matching the fixed Periodicity and Compression properties that
        ' GetDP compares against.
        moPeriod = MadeObject(Of IPeriod).Make("Periodicity", enuPeriodicity.enuPeriodDaily, "Compression", 1S, "BasePeriodicity", enuPeriodicity.enuPeriodDaily, "BaseCompression", 1S)
        ProfitData = MadeObject(Of IProfitData).Make("PriceFactor", 1.0, "Margin", 1.0)
    End Sub

    ''' <summary>
    ''' Answers 0 rather than throwing, unlike ATREx.
    ''' </summary>
    Public Overrides ReadOnly Property ATR(ByVal nRec As Integer) As Single
        Get
            Return 0
        End Get
    End Property

    Public Overrides ReadOnly Property ATREx(ByVal nrec As Integer, ByVal lPeriods As Integer) As Single
        Get
            Throw New NotSupportedException()
        End Get
    End Property

    ''' <summary>
    ''' nRec indexes the list directly, so a number below 0 or at or above NumRec throws
    ''' ArgumentOutOfRangeException; the same holds for every per-record price and date accessor.
    ''' </summary>
    Public Overrides ReadOnly Property Close(ByVal nRec As Integer) As Single
        Get
            Return mcolBars(nRec).Close
        End Get
    End Property

    ''' <summary>
    ''' Date and CloseDate both give the one timestamp a bar carries; bars from AddStock carry 09:30
    ''' of their day.
    ''' </summary>
    Public Overrides ReadOnly Property [Date](ByVal nRec As Integer) As Date
        Get
            Return mcolBars(nRec).BarDate
        End Get
    End Property

    Public Overrides ReadOnly Property CloseDate(ByVal nRec As Integer) As Date
        Get
            Return mcolBars(nRec).BarDate
        End Get
    End Property

    Public Overrides ReadOnly Property OHLC() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides Function FindRecordByDate(ByVal dDate As Date) As Integer
        ' FindLastIndex returns the highest index whose date is on or before dDate, or -1 when
        ' none is. Example with bars at 09:30 on days 1, 2 and 3: day 2 at 12:00 gives 1, and day
        ' 1 at 08:00 gives -1, because the time of day counts.
        Return mcolBars.FindLastIndex(Function(b) b.BarDate <= dDate)
    End Function

    Public Overrides Function FindRecordByCloseDate(ByVal dDate As Date) As Integer
        ' Same rule as FindRecordByDate, since a bar's close date is its only date.
        Return mcolBars.FindLastIndex(Function(b) b.BarDate <= dDate)
    End Function

    Public Overrides Function GetDP(ByVal nType As enuDPConfirmation, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As CNSDPBase
        ' nType is ignored. Daily with compression 1 returns this object; any other periodicity or
        ' compression returns Nothing.
        Return If(nPeriodicity = Periodicity AndAlso nCompression = Compression, Me, Nothing)
    End Function

    Public Overrides Function GetDPEx(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As CNSDPBase
        Throw New NotSupportedException()
    End Function

    Public Overrides Function GetDPExEx(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal bKeepReference As Boolean) As CNSDPBase
        Throw New NotSupportedException()
    End Function

    ''' <summary>
    ''' The same trade period whatever periodicity and compression are asked for.
    ''' </summary>
    Public Overrides ReadOnly Property TradePeriod(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As INSTradePeriodPC
        Get
            Return moTradePeriod
        End Get
    End Property

    Public Overrides ReadOnly Property High(ByVal nRec As Integer) As Single
        Get
            Return mcolBars(nRec).High
        End Get
    End Property

    Public Overrides ReadOnly Property Low(ByVal nRec As Integer) As Single
        Get
            Return mcolBars(nRec).Low
        End Get
    End Property

    Public Overrides ReadOnly Property Period() As IPeriod
        Get
            Return moPeriod
        End Get
    End Property

    Public Overrides ReadOnly Property Volume(ByVal nRec As Integer) As Single
        Get
            Return mcolBars(nRec).Volume
        End Get
    End Property

    ''' <summary>
    ''' Always 0, because AddBar drops fOpenInt.
    ''' </summary>
    Public Overrides ReadOnly Property OpenInt(ByVal nRec As Integer) As Single
        Get
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' A plain stored value with no behaviour behind it; the same holds for ProfitData, the pair
    ''' members and InitialSize.
    ''' </summary>
    Public Overrides Property OptionData As IOptionable

    Public Overrides ReadOnly Property SupportsOptions() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property Symbol() As String
        Get
            Return msSymbol
        End Get
    End Property

    Public Overrides ReadOnly Property Country() As String
        Get
            Return msCountry
        End Get
    End Property

    Public Overrides ReadOnly Property Exchange() As String
        Get
            Return msExchange
        End Get
    End Property

    Public Overrides ReadOnly Property SymbolType() As enuSymbolType
        Get
            Return enuSymbolType.enuSymbolTypeStock
        End Get
    End Property

    ''' <summary>
    ''' Fixed at daily; GetDP and the period built in the constructor agree with it.
    ''' </summary>
    Public Overrides ReadOnly Property Periodicity() As enuPeriodicity
        Get
            Return enuPeriodicity.enuPeriodDaily
        End Get
    End Property

    ''' <summary>
    ''' Fixed at 1, the only compression GetDP accepts.
    ''' </summary>
    Public Overrides ReadOnly Property Compression() As Short
        Get
            Return 1
        End Get
    End Property

    ''' <summary>
    ''' 0.01, the same tick size CMadeMarket gives its trade period.
    ''' </summary>
    Public Overrides ReadOnly Property TickSize() As Double
        Get
            Return 0.01
        End Get
    End Property

    ''' <summary>
    ''' The bar count, so 0 for an empty series; LastUpdated then answers Date.MinValue.
    ''' </summary>
    Public Overrides ReadOnly Property NumRec() As Integer
        Get
            Return mcolBars.Count
        End Get
    End Property

    Public Overrides ReadOnly Property Open(ByVal nRec As Integer) As Single
        Get
            Return mcolBars(nRec).Open
        End Get
    End Property

    Public Overrides Property ProfitData As IProfitData

    ''' <summary>
    ''' Each Arr function builds a new array on every call, so changing the returned array does not
    ''' change the bars.
    ''' </summary>
    Public Overrides Function ArrClose() As Single()
        Return mcolBars.Select(Function(b) b.Close).ToArray()
    End Function

    Public Overrides Function ArrDate() As Date()
        Return mcolBars.Select(Function(b) b.BarDate).ToArray()
    End Function

    Public Overrides Function ArrHigh() As Single()
        Return mcolBars.Select(Function(b) b.High).ToArray()
    End Function

    Public Overrides Function ArrLow() As Single()
        Return mcolBars.Select(Function(b) b.Low).ToArray()
    End Function

    Public Overrides Function ArrOpen() As Single()
        Return mcolBars.Select(Function(b) b.Open).ToArray()
    End Function

    Public Overrides Function ArrVolume() As Single()
        Return mcolBars.Select(Function(b) b.Volume).ToArray()
    End Function

    ''' <summary>
    ''' Throws, while OpenInt of a single record answers 0.
    ''' </summary>
    Public Overrides ReadOnly Property ArrOpenInt() As Single()
        Get
            Throw New NotSupportedException()
        End Get
    End Property

    Public Overrides Function ArrFundamentalsSingle(ByVal nFundamental As enuFundamentalHistoricalField) As Single()
        Throw New NotSupportedException()
    End Function

    Public Overrides Function ArrFundamentalsDate(ByVal nFundamental As enuFundamentalHistoricalField) As Date()
        Throw New NotSupportedException()
    End Function

    Public Overrides ReadOnly Property PairPrice1(ByVal nPriceTYpe As enuPrice, ByVal dDate As Date) As Single
        Get
            Throw New NotSupportedException()
        End Get
    End Property

    Public Overrides ReadOnly Property PairPrice2(ByVal nPriceTYpe As enuPrice, ByVal dDate As Date) As Single
        Get
            Throw New NotSupportedException()
        End Get
    End Property

    Public Overrides Property PairDP1 As IOTDP

    Public Overrides Property PairDP2 As IOTDP

    Public Overrides ReadOnly Property PairWeight1(ByVal nRec As Integer) As Single
        Get
            Throw New NotSupportedException()
        End Get
    End Property

    Public Overrides ReadOnly Property PairWeight2(ByVal nRec As Integer) As Single
        Get
            Throw New NotSupportedException()
        End Get
    End Property

    Public Overrides Function ArrPairRatio() As Single()
        Throw New NotSupportedException()
    End Function

    Public Overrides Property SpreadOperation As enuSpreadOperation

    Public Overrides Property IsPairTrader As Boolean

    ''' <summary>
    ''' Appends one bar at the end. lTBO, fOpenInt and bLastBar are ignored, because the record
    ''' number and TBO both come from the bar's position. Dates are not checked against earlier
    ''' bars.
    ''' </summary>
    Public Overrides Sub AddBar(ByVal dDate As Date, ByVal lTBO As Integer, ByVal fOpen As Single, ByVal fHigh As Single, ByVal fLow As Single, ByVal fClose As Single, ByVal fVolume As Single, ByVal fOpenInt As Single, ByVal bLastBar As Boolean)
        mcolBars.Add(New CBar With {.BarDate = dDate, .Open = fOpen, .High = fHigh, .Low = fLow, .Close = fClose, .Volume = fVolume})
    End Sub

    Public Overrides Function AddBarsToDP(ByVal nNumBars As Integer, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef adDate() As Date, ByRef afOpenInt() As Single, ByVal bAdjustDailyData As Boolean, ByVal bUseRawData As Boolean) As Integer
        Throw New NotSupportedException()
    End Function

    Public Overrides Sub AddCalculation(ByVal oCalculation As CCalculationsBase)
        Throw New NotSupportedException()
    End Sub

    ''' <summary>
    ''' Always False, so a caller that asks first never reaches the throwing GetCalculation.
    ''' </summary>
    Public Overrides Function CalculationExist(ByVal sIdentifier As String) As Boolean
        Return False
    End Function

    Public Overrides Function ConvertDateToTBO(ByVal dDate As Date, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Integer
        Throw New NotSupportedException()
    End Function

    Public Overrides Function ConvertTBOToDate(ByVal lTBO As Integer, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Date
        Throw New NotSupportedException()
    End Function

    ''' <summary>
    ''' Always False; nothing here tracks changes.
    ''' </summary>
    Public Overrides ReadOnly Property Dirty() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides Function Copy() As IOTDP
        Throw New NotSupportedException()
    End Function

    Public Overrides Function Copy(ByVal nNumRec As Integer) As IOTDP
        Throw New NotSupportedException()
    End Function

    Public Overrides ReadOnly Property ArrTBO() As Integer()
        Get
            ' The record numbers themselves: three bars give {0, 1, 2}, matching TBO(n) = n.
            Return Enumerable.Range(0, mcolBars.Count).ToArray()
        End Get
    End Property

    Public Overrides Function FindRecordByTBO(ByVal lTBO As Integer) As Integer
        Throw New NotSupportedException()
    End Function

    Public Overrides Function GetCalculation(ByVal sIdentifier As String) As CCalculationsBase
        Throw New NotSupportedException()
    End Function

    Public Overrides Function GetDPCalculation(ByVal nType As enuDPCalculationType, ByVal nTerm As enuTerm, ByRef afParam() As Single) As CCalculationsBase
        Throw New NotSupportedException()
    End Function

    Public Overrides Sub Initialize(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal dTickSize As Double, ByVal oTimeframe As IPeriod, ByVal oTradePeriod As INSTradePeriodPC, ByVal oDPMgr As IOTDPMgr, ByVal oCOTCmdtyData As CCOTCommodityDataBase, ByVal oSeasonalityData As CSeasonalityBase, ByVal bSetTradePeriodDP As Boolean)
        Throw New NotSupportedException()
    End Sub

    Public Overrides Sub RemoveCalculation(ByVal oCalculation As CCalculationsBase)
        Throw New NotSupportedException()
    End Sub

    ''' <summary>
    ''' Nothing to remove, since AddCalculation throws and no calculation is ever held.
    ''' </summary>
    Public Overrides Sub RemoveCalculations(ByVal bIncludeNative As Boolean)
    End Sub

    ''' <summary>
    ''' The getter returns the record number, and the setter discards its value, so TBO can never
    ''' drift from the index.
    ''' </summary>
    Public Overrides Property TBO(ByVal nRec As Integer) As Integer
        Get
            Return nRec
        End Get
        Set(ByVal Value As Integer)
        End Set
    End Property

    Public Overrides ReadOnly Property TradePeriodPC() As INSTradePeriodPC
        Get
            Return moTradePeriod
        End Get
    End Property

    ''' <summary>
    ''' No calculations are held, so there is nothing to update.
    ''' </summary>
    Public Overrides Sub UpdateCalculations(ByVal lStartRec As Integer)
    End Sub

    Public Overrides Sub SetArrTBO(ByRef alTBO() As Integer)
        Throw New NotSupportedException()
    End Sub

    Public Overrides Sub SetDate(ByVal nRec As Integer, ByRef dDate As Date)
        Throw New NotSupportedException()
    End Sub

    Public Overrides Sub SetPrice(ByVal nRec As Integer, ByVal fOpen As Single, ByVal fHigh As Single, ByVal fLow As Single, ByVal fClose As Single, ByVal fVolume As Single, ByVal fOpenInt As Single)
        Throw New NotSupportedException()
    End Sub

    Public Overrides Sub SetPriceArr(ByVal lNumRec As Integer, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef adDate() As Date, ByRef afOpenInt() As Single)
        Throw New NotSupportedException()
    End Sub

    Public Overrides Sub SetNumRec(ByVal lNumRec As Integer)
        Throw New NotSupportedException()
    End Sub

    Public Overrides Sub ProcessDP(ByVal bCalcTBO As Boolean, ByVal bValidate As Boolean, ByVal lStartRec As Integer, ByVal bTraceData As Boolean)
        Throw New NotSupportedException()
    End Sub

    Public Overrides Function COTCmdtyData() As CCOTCommodityDataBase
        Throw New NotSupportedException()
    End Function

    Public Overrides Function SeasonalityData() As CSeasonalityBase
        Throw New NotSupportedException()
    End Function

    ''' <summary>
    ''' No symbol object; the market's SymbolInfo builds one separately.
    ''' </summary>
    Public Overrides Function GetSymbolObject() As INSSymbol
        Return Nothing
    End Function

    Public Overrides Sub SetSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType)
        Throw New NotSupportedException()
    End Sub

    Public Overrides Sub UpdateCOTData(ByVal oCOTData As CCOTCommodityDataBase)
        Throw New NotSupportedException()
    End Sub

    Public Overrides Function GetPivotPointForDate(ByVal dMarketDate As Date, ByVal nPivotPointType As enuPivotPointType) As Integer
        Throw New NotSupportedException()
    End Function

    Public Overrides Function GetDPMgr() As IOTDPMgr
        Throw New NotSupportedException()
    End Function

    Public Overrides Sub AdjustDPDataWithPriceModifier(ByVal fPriceModifier As Single)
        Throw New NotSupportedException()
    End Sub

    Public Overrides Function ReduceDataByEndDate(ByVal dEndDate As Date) As Boolean
        Throw New NotSupportedException()
    End Function

    Public Overrides Function ReduceDataByStartDate(ByVal dStartDate As Date) As Boolean
        Throw New NotSupportedException()
    End Function

    Public Overrides Property InitialSize As Integer

    Public Overrides ReadOnly Property LastUpdated() As Date
        Get
            ' The date of the last bar added, or Date.MinValue when there are none.
            Return If(mcolBars.Count = 0, Date.MinValue, mcolBars(mcolBars.Count - 1).BarDate)
        End Get
    End Property
End Class
