' Stands in for a program data series so that pattern plug-ins can be run on fixed bars. The
' constructors fill parallel open, high, low, close, volume, date and record-number arrays, and
' the price, date and array members read straight from them. The test sets PointAndFigure and
' AverageTrueRange after construction. ATR and GetDPCalculation hand those values back unchanged,
' while a pivot-point request builds a zigzag calculation over these same bars on each call.
' Symbol, periodicity and compression are fixed, so TradePeriodPC asks the shared trade-period
' manager for the matching daily calendar. No member here changes the bars after construction.
Imports ZenveLor

''' <summary>
''' A made daily series of one NYSE symbol, "MADE": bars given by the test, one calendar day apart
''' from 1 January 2020 (or on the dates the test gives), its trade periods from the exchange's
''' calendar, the point-and-figure columns and average true range of the series as worked out by
''' hand for the test, and its pivot points as the program's data series works them out. Members
''' the plug-ins under test do not read throw.
''' </summary>
Public Class CMadeDP
    Inherits COTDPBase

    ''' <summary>
    ''' Parallel arrays with one entry per bar, indexed by record number from 0. All are sized
    ''' together in the OHLC constructor, and NumRec takes its count from the close array.
    ''' </summary>
    Private ReadOnly mafOpen(), mafHigh(), mafLow(), mafClose(), mafVolume() As Single
    ''' <summary>
    ''' One date per bar; the date constructor swaps in the caller's array after the OHLC
    ''' constructor has filled it with consecutive days.
    ''' </summary>
    Private madDate() As Date
    ''' <summary>
    ''' Record numbers handed out by ArrTBO; each entry equals its own index.
    ''' </summary>
    Private ReadOnly manTBO() As Integer
    ''' <summary>
    ''' Returned as it stands by GetDPCalculation for a point-and-figure request; it stays Nothing
    ''' until the test assigns it, usually a CMadePnF.
    ''' </summary>
    Public PointAndFigure As CCalculationsBase
    ''' <summary>
    ''' The one true-range value that ATR reports for every bar; it is 0 unless the test sets it, as
    ''' BandSeries and CupSeries do with 1.
    ''' </summary>
    Public AverageTrueRange As Single

    ''' <summary>Bars as rows of open, high, low and close.</summary>
    ''' <summary>Bars on the given dates, each at its close (open, high and low alike).</summary>
    Public Sub New(ByVal adDate() As Date, ByVal afClose() As Single)
        ' Each close becomes a flat bar; for example a close of 12 gives the row {12, 12, 12, 12},
        ' so open, high, low and close all equal 12.
        Me.New(afClose.Select(Function(f) New Single() {f, f, f, f}).ToArray())
        ' Replaces the generated dates, so adDate must have as many entries as afClose: fewer
        ' makes Date throw past its end, and more leaves dates that no bar uses.
        madDate = adDate
    End Sub

    ''' <summary>
    ''' Each row must hold at least four values, in the order open, high, low, close; any extra
    ''' values are ignored.
    ''' </summary>
    Public Sub New(ByVal aafOHLC()() As Single)
        Dim n As Integer = aafOHLC.Length
        ' All seven arrays get the same length n. An empty aafOHLC gives zero-length arrays and
        ' NumRec 0.
        ReDim mafOpen(n - 1), mafHigh(n - 1), mafLow(n - 1), mafClose(n - 1), mafVolume(n - 1), madDate(n - 1), manTBO(n - 1)
        For i As Integer = 0 To n - 1
            mafOpen(i) = aafOHLC(i)(0) : mafHigh(i) = aafOHLC(i)(1) : mafLow(i) = aafOHLC(i)(2) : mafClose(i) = aafOHLC(i)(3)
            ' Volume is not taken from the rows; every bar gets the same 1000.
            mafVolume(i) = 1000
            ' Bar i is dated i days after the first bar, so bar 6 falls six days after bar 0,
            ' which is why the tests look for bar 6 on the seventh day of the month.
            madDate(i) = New Date(2020, 1, 1).AddDays(i)
            ' The record number is just the bar index, so a series of 12 bars has record numbers 0
            ' to 11.
            manTBO(i) = i
        Next
    End Sub

    Public Overrides ReadOnly Property ATR(ByVal nRec As Integer) As Single
        Get
            ' nRec is ignored, so every bar reports the same value; range and band patterns
            ' measure their heights against it, for example 0.6 for a band 0.6 high when the value
            ' is 1.
            Return AverageTrueRange
        End Get
    End Property

    Public Overrides ReadOnly Property ATREx(ByVal nrec As Integer, ByVal lPeriods As Integer) As Single
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Overrides ReadOnly Property Close(ByVal nRec As Integer) As Single
        Get
            ' Reads straight from the array; an nRec outside 0 to NumRec - 1 raises
            ' IndexOutOfRangeException, and the same holds for Open, High, Low, Volume and Date.
            Return mafClose(nRec)
        End Get
    End Property

    Public Overrides ReadOnly Property [Date](ByVal nRec As Integer) As Date
        Get
            Return madDate(nRec)
        End Get
    End Property

    Public Overrides ReadOnly Property CloseDate(ByVal nRec As Integer) As Date
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Overrides ReadOnly Property OHLC() As Boolean
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Overrides Function FindRecordByDate(ByVal dDate As Date) As Integer
        ' Needs an exact match, time of day included; a date with no bar returns -1, and a
        ' repeated date returns its first record.
        Return Array.IndexOf(madDate, dDate)
    End Function

    Public Overrides Function FindRecordByCloseDate(ByVal dDate As Date) As Integer
        Throw New NotImplementedException()
    End Function

    Public Overrides Function GetDP(ByVal nType As enuDPConfirmation, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As CNSDPBase
        Throw New NotImplementedException()
    End Function

    Public Overrides Function GetDPEx(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As CNSDPBase
        Throw New NotImplementedException()
    End Function

    Public Overrides Function GetDPExEx(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal bKeepReference As Boolean) As CNSDPBase
        Throw New NotImplementedException()
    End Function

    Public Overrides ReadOnly Property TradePeriod(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As INSTradePeriodPC
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Overrides ReadOnly Property High(ByVal nRec As Integer) As Single
        Get
            Return mafHigh(nRec)
        End Get
    End Property

    Public Overrides ReadOnly Property Low(ByVal nRec As Integer) As Single
        Get
            Return mafLow(nRec)
        End Get
    End Property

    Public Overrides ReadOnly Property Period() As IPeriod
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Overrides ReadOnly Property Volume(ByVal nRec As Integer) As Single
        Get
            Return mafVolume(nRec)
        End Get
    End Property

    Public Overrides ReadOnly Property OpenInt(ByVal nRec As Integer) As Single
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Overrides Property OptionData() As IOptionable
        Get
            Throw New NotImplementedException()
        End Get
        Set(ByVal Value As IOptionable)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Overrides ReadOnly Property SupportsOptions() As Boolean
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Overrides ReadOnly Property Symbol() As String
        Get
            ' Symbol, country and exchange are fixed and match the calendar that TradePeriodPC
            ' looks up.
            Return "MADE"
        End Get
    End Property

    Public Overrides ReadOnly Property Country() As String
        Get
            Return "US"
        End Get
    End Property

    Public Overrides ReadOnly Property Exchange() As String
        Get
            Return "NYSE"
        End Get
    End Property

    Public Overrides ReadOnly Property SymbolType() As enuSymbolType
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Overrides ReadOnly Property Periodicity() As enuPeriodicity
        Get
            ' Daily with compression 1, the same periodicity and compression passed to the
            ' trade-period manager in TradePeriodPC.
            Return enuPeriodicity.enuPeriodDaily
        End Get
    End Property

    Public Overrides ReadOnly Property Compression() As Short
        Get
            Return 1
        End Get
    End Property

    Public Overrides ReadOnly Property TickSize() As Double
        Get
            ' A price increment of one cent.
            Return 0.01
        End Get
    End Property

    Public Overrides ReadOnly Property NumRec() As Integer
        Get
            ' Counts the closes; with the date constructor this relies on the date array being the
            ' same length.
            Return mafClose.Length
        End Get
    End Property

    Public Overrides ReadOnly Property Open(ByVal nRec As Integer) As Single
        Get
            Return mafOpen(nRec)
        End Get
    End Property

    Public Overrides Property ProfitData() As IProfitData
        Get
            Throw New NotImplementedException()
        End Get
        Set(ByVal Value As IProfitData)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Overrides Function ArrClose() As Single()
        ' Returns the internal array itself, so a caller that writes to it changes this series;
        ' the other Arr functions below behave the same way.
        Return mafClose
    End Function

    Public Overrides Function ArrDate() As Date()
        Return madDate
    End Function

    Public Overrides Function ArrHigh() As Single()
        Return mafHigh
    End Function

    Public Overrides Function ArrLow() As Single()
        Return mafLow
    End Function

    Public Overrides Function ArrOpen() As Single()
        Return mafOpen
    End Function

    Public Overrides Function ArrVolume() As Single()
        Return mafVolume
    End Function

    Public Overrides ReadOnly Property ArrOpenInt() As Single()
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Overrides Function ArrFundamentalsSingle(ByVal nFundamental As enuFundamentalHistoricalField) As Single()
        Throw New NotImplementedException()
    End Function

    Public Overrides Function ArrFundamentalsDate(ByVal nFundamental As enuFundamentalHistoricalField) As Date()
        Throw New NotImplementedException()
    End Function

    Public Overrides ReadOnly Property PairPrice1(ByVal nPriceTYpe As enuPrice, ByVal dDate As Date) As Single
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Overrides ReadOnly Property PairPrice2(ByVal nPriceTYpe As enuPrice, ByVal dDate As Date) As Single
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Overrides Property PairDP1() As IOTDP
        Get
            Throw New NotImplementedException()
        End Get
        Set(ByVal Value As IOTDP)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Overrides Property PairDP2() As IOTDP
        Get
            Throw New NotImplementedException()
        End Get
        Set(ByVal Value As IOTDP)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Overrides ReadOnly Property PairWeight1(ByVal nRec As Integer) As Single
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Overrides ReadOnly Property PairWeight2(ByVal nRec As Integer) As Single
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Overrides Function ArrPairRatio() As Single()
        Throw New NotImplementedException()
    End Function

    Public Overrides Property SpreadOperation() As enuSpreadOperation
        Get
            Throw New NotImplementedException()
        End Get
        Set(ByVal Value As enuSpreadOperation)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Overrides Property IsPairTrader() As Boolean
        Get
            Throw New NotImplementedException()
        End Get
        Set(ByVal Value As Boolean)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Overrides Sub AddBar(ByVal dDate As Date, ByVal lTBO As Integer, ByVal fOpen As Single, ByVal fHigh As Single, ByVal fLow As Single, ByVal fClose As Single, ByVal fVolume As Single, ByVal fOpenInt As Single, ByVal bLastBar As Boolean)
        Throw New NotImplementedException()
    End Sub

    Public Overrides Function AddBarsToDP(ByVal nNumBars As Integer, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef adDate() As Date, ByRef afOpenInt() As Single, ByVal bAdjustDailyData As Boolean, ByVal bUseRawData As Boolean) As Integer
        Throw New NotImplementedException()
    End Function

    Public Overrides Sub AddCalculation(ByVal oCalculation As CCalculationsBase)
        Throw New NotImplementedException()
    End Sub

    Public Overrides Function CalculationExist(ByVal sIdentifier As String) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overrides Function ConvertDateToTBO(ByVal dDate As Date, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Integer
        Throw New NotImplementedException()
    End Function

    Public Overrides Function ConvertTBOToDate(ByVal lTBO As Integer, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Date
        Throw New NotImplementedException()
    End Function

    Public Overrides ReadOnly Property Dirty() As Boolean
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Overrides Function Copy() As IOTDP
        Throw New NotImplementedException()
    End Function

    Public Overrides Function Copy(ByVal nNumRec As Integer) As IOTDP
        Throw New NotImplementedException()
    End Function

    Public Overrides ReadOnly Property ArrTBO() As Integer()
        Get
            ' Record numbers 0 to NumRec - 1, in the same order as the bars.
            Return manTBO
        End Get
    End Property

    Public Overrides Function FindRecordByTBO(ByVal lTBO As Integer) As Integer
        Throw New NotImplementedException()
    End Function

    Public Overrides Function GetCalculation(ByVal sIdentifier As String) As CCalculationsBase
        Throw New NotImplementedException()
    End Function

    Public Overrides Function GetDPCalculation(ByVal nType As enuDPCalculationType, ByVal nTerm As enuTerm, ByRef afParam() As Single) As CCalculationsBase
        ' nTerm and afParam play no part here, and the result is Nothing if the test never set
        ' PointAndFigure.
        If nType = enuDPCalculationType.enuDPCalculationTypePointAndFigure Then Return PointAndFigure
        ' Only point-and-figure and pivot-point requests are answered; every other calculation
        ' type throws.
        If nType <> enuDPCalculationType.enuDPCalculationTypePivotPoints Then Throw New NotImplementedException()
        ' As 084's CDP: 090's zigzag calculation of the term, with the caller's parameters.
        Dim oPivots As New VTIndi110.CCalc_DPZigZags With {.Term = nTerm}
        ' Copies the first NumParameters values from afParam by position, so afParam must hold at
        ' least that many values; Nothing or a shorter array throws.
        For i As Integer = 0 To oPivots.NumParameters - 1
            oPivots.ParameterValue(i) = afParam(i)
        Next
        ' Runs over every bar from record 0 of this series, so the pivots come from the test's own
        ' bars.
        oPivots.Calculate(Me, 0)
        ' A new zigzag object is built and calculated on every call; nothing is cached between
        ' requests.
        Return oPivots
    End Function

    Public Overrides Sub Initialize(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal dTickSize As Double, ByVal oTimeframe As IPeriod, ByVal oTradePeriod As INSTradePeriodPC, ByVal oDPMgr As IOTDPMgr, ByVal oCOTCmdtyData As CCOTCommodityDataBase, ByVal oSeasonalityData As CSeasonalityBase, ByVal bSetTradePeriodDP As Boolean)
        Throw New NotImplementedException()
    End Sub

    Public Overrides Sub RemoveCalculation(ByVal oCalculation As CCalculationsBase)
        Throw New NotImplementedException()
    End Sub

    Public Overrides Sub RemoveCalculations(ByVal bIncludeNative As Boolean)
        Throw New NotImplementedException()
    End Sub

    Public Overrides Property TBO(ByVal nRec As Integer) As Integer
        Get
            Throw New NotImplementedException()
        End Get
        Set(ByVal Value As Integer)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Overrides ReadOnly Property TradePeriodPC() As INSTradePeriodPC
        Get
            ' Asks the shared manager in VelnoMex.modUtilityMain on every read, with an empty
            ' symbol and the fixed country, exchange, daily periodicity and compression 1, so the
            ' calendar comes from the exchange rather than from this series.
            Return VelnoMex.modUtilityMain.goTradePeriodMgr.GetReference("", "US", "NYSE", enuPeriodicity.enuPeriodDaily, 1)
        End Get
    End Property

    ''' <summary>The bars never change, so neither does a calculation.</summary>
    Public Overrides Sub UpdateCalculations(ByVal lStartRec As Integer)
    End Sub

    Public Overrides Sub SetArrTBO(ByRef alTBO() As Integer)
        Throw New NotImplementedException()
    End Sub

    Public Overrides Sub SetDate(ByVal nRec As Integer, ByRef dDate As Date)
        Throw New NotImplementedException()
    End Sub

    Public Overrides Sub SetPrice(ByVal nRec As Integer, ByVal fOpen As Single, ByVal fHigh As Single, ByVal fLow As Single, ByVal fClose As Single, ByVal fVolume As Single, ByVal fOpenInt As Single)
        Throw New NotImplementedException()
    End Sub

    Public Overrides Sub SetPriceArr(ByVal lNumRec As Integer, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef adDate() As Date, ByRef afOpenInt() As Single)
        Throw New NotImplementedException()
    End Sub

    Public Overrides Sub SetNumRec(ByVal lNumRec As Integer)
        Throw New NotImplementedException()
    End Sub

    Public Overrides Sub ProcessDP(ByVal bCalcTBO As Boolean, ByVal bValidate As Boolean, ByVal lStartRec As Integer, ByVal bTraceData As Boolean)
        Throw New NotImplementedException()
    End Sub

    Public Overrides Function COTCmdtyData() As CCOTCommodityDataBase
        Throw New NotImplementedException()
    End Function

    Public Overrides Function SeasonalityData() As CSeasonalityBase
        Throw New NotImplementedException()
    End Function

    Public Overrides Function GetSymbolObject() As INSSymbol
        Throw New NotImplementedException()
    End Function

    Public Overrides Sub SetSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType)
        Throw New NotImplementedException()
    End Sub

    Public Overrides Sub UpdateCOTData(ByVal oCOTData As CCOTCommodityDataBase)
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' Pivot points reach the plug-ins only through GetDPCalculation; this per-date lookup throws.
    ''' </summary>
    Public Overrides Function GetPivotPointForDate(ByVal dMarketDate As Date, ByVal nPivotPointType As enuPivotPointType) As Integer
        Throw New NotImplementedException()
    End Function

    Public Overrides Function GetDPMgr() As IOTDPMgr
        Throw New NotImplementedException()
    End Function

    Public Overrides Sub AdjustDPDataWithPriceModifier(ByVal fPriceModifier As Single)
        Throw New NotImplementedException()
    End Sub

    Public Overrides Function ReduceDataByEndDate(ByVal dEndDate As Date) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overrides Function ReduceDataByStartDate(ByVal dStartDate As Date) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overrides Property InitialSize() As Integer
        Get
            Throw New NotImplementedException()
        End Get
        Set(ByVal Value As Integer)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Overrides ReadOnly Property LastUpdated() As Date
        Get
            Throw New NotImplementedException()
        End Get
    End Property

End Class
