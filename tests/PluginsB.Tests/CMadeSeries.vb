' An in-memory bar series for tests, built from hand-written {open, high, low, close, volume}
' arrays and served to plug-ins through the CNSDPBase overrides. The constructor fills parallel
' arrays, spaces the dates evenly and picks periodicity and compression from that spacing;
' SetDates can then replace the dates. Price, date and ATR members read those arrays, and
' calendars come from the global trade period manager, which must be set up before TradePeriod is
' read. GetDP answers only for the series' own period, and many other members throw
' NotSupportedException.
Imports ZenveLor

''' <summary>
''' A made price series of one NYSE symbol, "MADE": open, high, low, close and volume per bar, a
''' bar every nMinutes from the first date (1440 for daily bars), tick 0.01. Its calendars are
''' the exchange's own (the trade period manager the fixture opens). Members no plug-in under test
''' reads are not part of a series' job here.
''' </summary>
Public Class CMadeSeries
    Inherits CNSDPBase

    ''' <summary>
    ''' Parallel arrays indexed by record number, all as long as the bar count. ReadOnly fixes only
    ''' the references, so SetDates and callers of the Arr functions can still change the contents.
    ''' </summary>
    Private ReadOnly mafOpen(), mafHigh(), mafLow(), mafClose(), mafVolume() As Single
    Private ReadOnly madDate() As Date
    Private ReadOnly mnPeriodicity As enuPeriodicity
    Private ReadOnly mnCompression As Short

    ''' <summary>Each bar is given as {open, high, low, close, volume}.</summary>
    Public Sub New(ByVal dFirst As Date, ByVal nMinutes As Integer, ParamArray aafBars()() As Single)
        ' Zero bars give empty arrays, since ReDim to -1 is allowed, and NumRec is then 0.
        Dim n As Integer = aafBars.Length
        ReDim mafOpen(n - 1), mafHigh(n - 1), mafLow(n - 1), mafClose(n - 1), mafVolume(n - 1), madDate(n - 1)
        For i As Integer = 0 To n - 1
            ' Each bar must have at least five elements; a shorter one throws
            ' IndexOutOfRangeException.
            mafOpen(i) = aafBars(i)(0) : mafHigh(i) = aafBars(i)(1) : mafLow(i) = aafBars(i)(2) : mafClose(i) = aafBars(i)(3) : mafVolume(i) = aafBars(i)(4)
            ' Dates are spaced by calendar minutes and skip no weekends. Example: 7/1/2024 at 1440
            ' gives 7/1, 7/2, 7/3; 2:00 PM at 15 gives 2:00, 2:15, 2:30. CDbl keeps i * nMinutes
            ' out of Integer arithmetic.
            madDate(i) = dFirst.AddMinutes(CDbl(i) * nMinutes)
        Next
        ' Any spacing of a day or more counts as daily with compression 1. For example, 2880 is
        ' reported as daily even though its dates are two days apart.
        If nMinutes >= 1440 Then
            mnPeriodicity = enuPeriodicity.enuPeriodDaily : mnCompression = 1
        Else
            mnPeriodicity = enuPeriodicity.enuPeriodMinutes : mnCompression = CShort(nMinutes)
        End If
    End Sub

    ''' <summary>Gives the bars other dates than one every nMinutes.</summary>
    Public Sub SetDates(ParamArray adDate() As Date)
        ' Exactly madDate.Length dates are copied. Fewer dates than bars throw ArgumentException,
        ' and extra dates are ignored.
        Array.Copy(adDate, madDate, madDate.Length)
    End Sub

    Public Overrides ReadOnly Property NumRec As Integer
        Get
            Return mafClose.Length
        End Get
    End Property
    Public Overrides ReadOnly Property Open(nRec As Integer) As Single
        Get
            Return mafOpen(nRec)
        End Get
    End Property
    Public Overrides ReadOnly Property High(nRec As Integer) As Single
        Get
            Return mafHigh(nRec)
        End Get
    End Property
    Public Overrides ReadOnly Property Low(nRec As Integer) As Single
        Get
            Return mafLow(nRec)
        End Get
    End Property
    Public Overrides ReadOnly Property Close(nRec As Integer) As Single
        Get
            Return mafClose(nRec)
        End Get
    End Property
    Public Overrides ReadOnly Property Volume(nRec As Integer) As Single
        Get
            Return mafVolume(nRec)
        End Get
    End Property
    Public Overrides ReadOnly Property [Date](nRec As Integer) As Date
        Get
            Return madDate(nRec)
        End Get
    End Property
    ''' <summary>
    ''' The internal arrays are returned, not copies, so a caller's writes change the series.
    ''' </summary>
    Public Overrides Function ArrOpen() As Single()
        Return mafOpen
    End Function
    Public Overrides Function ArrHigh() As Single()
        Return mafHigh
    End Function
    Public Overrides Function ArrLow() As Single()
        Return mafLow
    End Function
    Public Overrides Function ArrClose() As Single()
        Return mafClose
    End Function
    Public Overrides Function ArrVolume() As Single()
        Return mafVolume
    End Function
    Public Overrides Function ArrDate() As Date()
        Return madDate
    End Function
    Public Overrides Function FindRecordByDate(dDate As Date) As Integer
        ' Needs an exact Date match, time included, and gives the first match among duplicates or
        ' -1 when there is none.
        Return Array.IndexOf(madDate, dDate)
    End Function

    ''' <summary>The mean true range of the lPeriods bars up to nRec (fewer at the start).</summary>
    Public Overrides ReadOnly Property ATREx(nrec As Integer, lPeriods As Integer) As Single
        Get
            ' True range is max(high, previous close) − min(low, previous close). On bar 0 the
            ' bar's own low stands in for the previous close, so its range is high − low. Example:
            ' bar 0 51/49 gives 2; bar 1 51/49.5 after a close of 50 gives 1.5; at nrec 1 the mean
            ' is 1.75. If nrec < 0 or lPeriods <= 0, the loop never runs, n stays 0 and the result
            ' is NaN.
            Dim fSum As Single, n As Integer
            For i As Integer = Math.Max(0, nrec - lPeriods + 1) To nrec
                Dim fPrev As Single = If(i > 0, mafClose(i - 1), mafLow(i))
                fSum += Math.Max(mafHigh(i), fPrev) - Math.Min(mafLow(i), fPrev)
                n += 1
            Next
            Return fSum / n
        End Get
    End Property
    Public Overrides ReadOnly Property ATR(nRec As Integer) As Single
        Get
            Return ATREx(nRec, 14)
        End Get
    End Property

    Public Overrides ReadOnly Property TickSize As Double
        Get
            Return 0.01
        End Get
    End Property
    Public Overrides ReadOnly Property SymbolType As enuSymbolType
        Get
            Return enuSymbolType.enuSymbolTypeStock
        End Get
    End Property
    Public Overrides ReadOnly Property Periodicity As enuPeriodicity
        Get
            Return mnPeriodicity
        End Get
    End Property
    Public Overrides ReadOnly Property Compression As Short
        Get
            Return mnCompression
        End Get
    End Property
    Public Overrides ReadOnly Property Period As IPeriod
        Get
            ' A new period object is built on each read.
            Return New VelnoMex.CPeriod(mnPeriodicity, mnCompression)
        End Get
    End Property
    Public Overrides ReadOnly Property TradePeriod(nPeriodicity As enuPeriodicity, nCompression As Short) As INSTradePeriodPC
        Get
            ' Country and Exchange come from this class, so every request resolves against the
            ' US/NYSE calendar. goTradePeriodMgr must already be assigned, or this read fails.
            Return VelnoMex.modUtilityMain.goTradePeriodMgr.GetReference("", Country, Exchange, nPeriodicity, nCompression)
        End Get
    End Property
    ''' <summary>A daily series is its own daily series.</summary>
    Public Overrides Function GetDP(nType As enuDPConfirmation, nPeriodicity As enuPeriodicity, nCompression As Short) As CNSDPBase
        ' A request for any other period, such as weekly bars from daily ones, throws instead of
        ' converting.
        If nPeriodicity = mnPeriodicity AndAlso nCompression = mnCompression Then Return Me
        Throw New NotSupportedException
    End Function
    Public Overrides ReadOnly Property Symbol As String
        Get
            Return "MADE"
        End Get
    End Property
    Public Overrides ReadOnly Property Country As String
        Get
            Return "US"
        End Get
    End Property
    Public Overrides ReadOnly Property Exchange As String
        Get
            Return "NYSE"
        End Get
    End Property
    Public Overrides ReadOnly Property OHLC As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property CloseDate(nRec As Integer) As Date
        Get
            Throw New NotSupportedException
        End Get
    End Property
    Public Overrides Function FindRecordByCloseDate(dDate As Date) As Integer
        Throw New NotSupportedException
    End Function
    Public Overrides Function GetDPEx(sSymbol As String, sCountry As String, sExchange As String, nSymbolType As enuSymbolType, nPeriodicity As enuPeriodicity, nCompression As Short) As CNSDPBase
        Throw New NotSupportedException
    End Function
    Public Overrides Function GetDPExEx(sSymbol As String, sCountry As String, sExchange As String, nSymbolType As enuSymbolType, nPeriodicity As enuPeriodicity, nCompression As Short, bKeepReference As Boolean) As CNSDPBase
        Throw New NotSupportedException
    End Function
    Public Overrides ReadOnly Property OpenInt(nRec As Integer) As Single
        Get
            Throw New NotSupportedException
        End Get
    End Property
    ''' <summary>
    ''' Auto-properties only hold what is set; nothing in this class reads them.
    ''' </summary>
    Public Overrides Property OptionData As IOptionable
    Public Overrides ReadOnly Property SupportsOptions As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overrides Property ProfitData As IProfitData
    Public Overrides ReadOnly Property ArrOpenInt As Single()
        Get
            Throw New NotSupportedException
        End Get
    End Property
    Public Overrides Function ArrFundamentalsSingle(nFundamental As enuFundamentalHistoricalField) As Single()
        Throw New NotSupportedException
    End Function
    Public Overrides Function ArrFundamentalsDate(nFundamental As enuFundamentalHistoricalField) As Date()
        Throw New NotSupportedException
    End Function
    Public Overrides ReadOnly Property PairPrice1(nPriceTYpe As enuPrice, dDate As Date) As Single
        Get
            Throw New NotSupportedException
        End Get
    End Property
    Public Overrides ReadOnly Property PairPrice2(nPriceTYpe As enuPrice, dDate As Date) As Single
        Get
            Throw New NotSupportedException
        End Get
    End Property
    ''' <summary>
    ''' Pair series can be stored, but the pair price and weight getters still throw.
    ''' </summary>
    Public Overrides Property PairDP1 As IOTDP
    Public Overrides Property PairDP2 As IOTDP
    Public Overrides ReadOnly Property PairWeight1(nRec As Integer) As Single
        Get
            Throw New NotSupportedException
        End Get
    End Property
    Public Overrides ReadOnly Property PairWeight2(nRec As Integer) As Single
        Get
            Throw New NotSupportedException
        End Get
    End Property
    Public Overrides Function ArrPairRatio() As Single()
        Throw New NotSupportedException
    End Function
    Public Overrides Property SpreadOperation As enuSpreadOperation
    Public Overrides Property IsPairTrader As Boolean
End Class
