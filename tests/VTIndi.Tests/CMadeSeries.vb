' Supplies a daily price series for tests by copying bars given as {open, high, low, close,
' volume} into one array per field, then answering the base class's per-record accessors by index
' into those arrays. The constructor without dates makes one date per bar and chains to the dated
' constructor, and FromCloses builds flat bars from bare closes and passes them to the same path.
' A request for another symbol is looked up in the Others dictionary, which a test fills after
' construction. Symbol, type, periodicity and tick size are fixed constants, and accessors beyond
' plain price data throw NotSupportedException.
Imports System.Collections.Generic
Imports ZenveLor

''' <summary>
''' A made daily price series for the indicators: open, high, low, close and volume per bar, one
''' bar a day from 2 January 2023 unless dates are given. Other symbols that an indicator asks the series for (GetDPEx) are
''' made series given in Others. Only the members the indicators under test read answer.
''' </summary>
Public Class CMadeSeries
    Inherits CNSDPBase

    ''' <summary>
    ''' All five arrays get the same length, one entry per bar, so record n is the same bar in each
    ''' of them.
    ''' </summary>
    Private ReadOnly mafOpen(), mafHigh(), mafLow(), mafClose(), mafVolume() As Single
    Private ReadOnly madDate() As Date
    ''' <summary>
    ''' Keyed by symbol as GetDPEx receives it; the series never adds entries itself, so a test must
    ''' add any reference symbol before an indicator asks for it.
    ''' </summary>
    Public ReadOnly Others As New Dictionary(Of String, CMadeSeries)

    ''' <summary>Each bar is given as {open, high, low, close, volume}.</summary>
    Public Sub New(ParamArray aafBars()() As Single)
        ' Bar i is dated the fixed start plus i days, so the dates run on calendar days with no
        ' gap for weekends; three bars get three consecutive days.
        Me.New(Enumerable.Range(0, aafBars.Length).Select(Function(i) #1/2/2023#.AddDays(i)).ToArray(), aafBars)
    End Sub

    ''' <summary>Bars on the given dates.</summary>
    Public Sub New(ByVal adDates() As Date, ParamArray aafBars()() As Single)
        ' Only the bars decide the length; Date(nRec) reads adDates directly, so it needs an entry
        ' for every bar.
        Dim n As Integer = aafBars.Length
        ReDim mafOpen(n - 1), mafHigh(n - 1), mafLow(n - 1), mafClose(n - 1), mafVolume(n - 1)
        ' The caller's array is stored as it is, so a later change to it changes the dates the
        ' series reports.
        madDate = adDates
        For i As Integer = 0 To n - 1
            ' A bar needs at least four entries; a shorter one throws IndexOutOfRangeException
            ' here.
            mafOpen(i) = aafBars(i)(0) : mafHigh(i) = aafBars(i)(1) : mafLow(i) = aafBars(i)(2) : mafClose(i) = aafBars(i)(3)
            ' Volume is optional: a four-entry bar such as {9, 10, 8, 9} gets volume 0.
            mafVolume(i) = If(aafBars(i).Length > 4, aafBars(i)(4), 0)
        Next
    End Sub

    ''' <summary>A series whose bars all open, close, and have high and low at the given closes.</summary>
    Public Shared Function FromCloses(ParamArray afClose() As Single) As CMadeSeries
        Dim aafBars(afClose.Length - 1)() As Single
        For i As Integer = 0 To afClose.Length - 1
            ' Closes 10 and 11 give bars {10,10,10,10,0} and {11,11,11,11,0}: no range and no
            ' volume, so range-based values see high equal to low.
            aafBars(i) = New Single() {afClose(i), afClose(i), afClose(i), afClose(i), 0}
        Next
        Return New CMadeSeries(aafBars)
    End Function

    Public Overrides ReadOnly Property NumRec As Integer
        Get
            ' Taken from the closes, but it is the same n for every field array.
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
    ''' Each Arr accessor returns its stored array itself, so a caller that writes into it changes
    ''' what the per-record accessors return afterwards.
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
    ''' <summary>
    ''' Only sSymbol is used; country, exchange, type, periodicity and compression are ignored.
    ''' </summary>
    Public Overrides Function GetDPEx(sSymbol As String, sCountry As String, sExchange As String, nSymbolType As enuSymbolType, nPeriodicity As enuPeriodicity, nCompression As Short) As CNSDPBase
        Dim oOther As CMadeSeries = Nothing
        ' The Dictionary compares keys case-sensitively, and an unknown symbol leaves oOther as
        ' Nothing, which is what the caller gets back.
        Others.TryGetValue(sSymbol, oOther)
        Return oOther
    End Function
    Public Overrides ReadOnly Property TickSize As Double
        Get
            ' A fixed tick of 0.01 for every series, including the ones in Others.
            Return 0.01
        End Get
    End Property
    Public Overrides ReadOnly Property SymbolType As enuSymbolType
        Get
            ' Each series reports itself as a daily stock with compression 1 under the same
            ' symbol, whatever it holds.
            Return enuSymbolType.enuSymbolTypeStock
        End Get
    End Property
    Public Overrides ReadOnly Property Periodicity As enuPeriodicity
        Get
            Return enuPeriodicity.enuPeriodDaily
        End Get
    End Property
    Public Overrides ReadOnly Property Compression As Short
        Get
            Return 1
        End Get
    End Property
    Public Overrides ReadOnly Property Symbol As String
        Get
            Return "MADE"
        End Get
    End Property
    Public Overrides ReadOnly Property Country As String
        Get
            Return ""
        End Get
    End Property
    Public Overrides ReadOnly Property Exchange As String
        Get
            Return ""
        End Get
    End Property
    Public Overrides ReadOnly Property OHLC As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Accessors from here on throw, so an indicator that reads ATR, close dates, open interest,
    ''' fundamentals or pair data fails with NotSupportedException rather than getting a made value.
    ''' </summary>
    Public Overrides ReadOnly Property ATR(nRec As Integer) As Single
        Get
            Throw New NotSupportedException
        End Get
    End Property
    Public Overrides ReadOnly Property ATREx(nrec As Integer, lPeriods As Integer) As Single
        Get
            Throw New NotSupportedException
        End Get
    End Property
    Public Overrides ReadOnly Property CloseDate(nRec As Integer) As Date
        Get
            Throw New NotSupportedException
        End Get
    End Property
    Public Overrides Function FindRecordByDate(dDate As Date) As Integer
        Throw New NotSupportedException
    End Function
    Public Overrides Function FindRecordByCloseDate(dDate As Date) As Integer
        Throw New NotSupportedException
    End Function
    Public Overrides Function GetDP(nType As enuDPConfirmation, nPeriodicity As enuPeriodicity, nCompression As Short) As CNSDPBase
        Throw New NotSupportedException
    End Function
    Public Overrides Function GetDPExEx(sSymbol As String, sCountry As String, sExchange As String, nSymbolType As enuSymbolType, nPeriodicity As enuPeriodicity, nCompression As Short, bKeepReference As Boolean) As CNSDPBase
        Throw New NotSupportedException
    End Function
    Public Overrides ReadOnly Property TradePeriod(nPeriodicity As enuPeriodicity, nCompression As Short) As INSTradePeriodPC
        Get
            Throw New NotSupportedException
        End Get
    End Property
    Public Overrides ReadOnly Property Period As IPeriod
        Get
            Throw New NotSupportedException
        End Get
    End Property
    Public Overrides ReadOnly Property OpenInt(nRec As Integer) As Single
        Get
            Throw New NotSupportedException
        End Get
    End Property
    ''' <summary>
    ''' An auto-property: it holds whatever is assigned and starts as Nothing, while SupportsOptions
    ''' says options are absent.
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
    ''' Pair series are plain stored references, but the pair prices and weights above throw, so a
    ''' pair calculation cannot run on this series.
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
    ''' <summary>
    ''' Plain auto-properties that start at their type's default value: zero for the enum and False
    ''' for IsPairTrader.
    ''' </summary>
    Public Overrides Property SpreadOperation As enuSpreadOperation
    Public Overrides Property IsPairTrader As Boolean
End Class
