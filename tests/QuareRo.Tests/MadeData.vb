' A made daily price series and a signal recorder that the tests hand to systems under test.
' CMadeSeries keeps open, high, low and close in four arrays filled from rows or from closes
' alone. It answers the price members, the price arrays and a set of fixed values, and it throws
' NotSupportedException for dates, volume, ATR, pair data and lookups of other series.
' CSignalRecorder sends every AddSignal overload to one list of text lines such as "Long 10",
' which the tests compare with expected strings, and Reset empties that list. A system reads from
' the series and writes to the recorder; the two share no state.
Imports System.Collections.Generic
Imports ZenveLor

''' <summary>
''' A made daily price series: open, high, low and close per bar. Only the members the systems
''' under test read answer; the others are not part of a system's job.
''' </summary>
Public Class CMadeSeries
    Inherits CNSDPBase

    ''' <summary>
    ''' Four parallel arrays indexed by bar number, all of the same length. Being ReadOnly, they can
    ''' be sized only in the constructor, which is where the ReDim below does it.
    ''' </summary>
    Private ReadOnly mafOpen(), mafHigh(), mafLow(), mafClose() As Single

    ''' <summary>Each bar is given as {open, high, low, close}.</summary>
    Public Sub New(ByVal aafBars()() As Single)
        ' An empty input gives zero-length arrays and NumRec 0. Each row needs at least four
        ' entries: a shorter row throws IndexOutOfRangeException, and any entries past the fourth
        ' are ignored.
        ReDim mafOpen(aafBars.Length - 1), mafHigh(aafBars.Length - 1), mafLow(aafBars.Length - 1), mafClose(aafBars.Length - 1)
        For i As Integer = 0 To aafBars.Length - 1
            mafOpen(i) = aafBars(i)(0) : mafHigh(i) = aafBars(i)(1) : mafLow(i) = aafBars(i)(2) : mafClose(i) = aafBars(i)(3)
        Next
    End Sub

    ''' <summary>Bars whose open, high and low all equal the close.</summary>
    Public Shared Function FromCloses(ParamArray afClose() As Single) As CMadeSeries
        ' FromCloses(20, 19) gives the rows {20, 20, 20, 20} and {19, 19, 19, 19}. Each bar is
        ' flat, so any measure built on the bar's high minus its low sees zero on every bar.
        Dim aafBars(afClose.Length - 1)() As Single
        For i As Integer = 0 To afClose.Length - 1
            aafBars(i) = New Single() {afClose(i), afClose(i), afClose(i), afClose(i)}
        Next
        Return New CMadeSeries(aafBars)
    End Function

    Public Overrides ReadOnly Property NumRec As Integer
        Get
            ' All four arrays share this length, so counting closes gives the bar count of the
            ' whole series.
            Return mafClose.Length
        End Get
    End Property
    Public Overrides ReadOnly Property Open(nRec As Integer) As Single
        Get
            ' There is no check beyond the array's own bounds, so a bar outside 0 to NumRec - 1
            ' throws IndexOutOfRangeException.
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
    ''' <summary>
    ''' Each of these functions returns the stored array itself, not a copy, so a caller that writes
    ''' into it changes what the matching bar property returns afterwards.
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
    ''' <summary>
    ''' Fixed values a system may read: a daily stock series with a compression of one bar, OHLC
    ''' data, a tick of 0.01 and no options.
    ''' </summary>
    Public Overrides ReadOnly Property TickSize As Double = 0.01
    Public Overrides ReadOnly Property SymbolType As enuSymbolType = enuSymbolType.enuSymbolTypeStock
    Public Overrides ReadOnly Property Periodicity As enuPeriodicity = enuPeriodicity.enuPeriodDaily
    Public Overrides ReadOnly Property OHLC As Boolean = True
    Public Overrides ReadOnly Property SupportsOptions As Boolean = False
    Public Overrides ReadOnly Property Symbol As String = "MADE"
    Public Overrides ReadOnly Property Country As String = ""
    Public Overrides ReadOnly Property Exchange As String = ""
    Public Overrides ReadOnly Property Compression As Short = 1
    ''' <summary>
    ''' Settable auto-properties, left at their default values unless a test sets them.
    ''' </summary>
    Public Overrides Property OptionData As IOptionable
    Public Overrides Property ProfitData As IProfitData
    Public Overrides Property PairDP1 As IOTDP
    Public Overrides Property PairDP2 As IOTDP
    Public Overrides Property SpreadOperation As enuSpreadOperation
    Public Overrides Property IsPairTrader As Boolean
    ''' <summary>
    ''' From here on, members throw NotSupportedException, so a system that reads dates, volume,
    ''' ATR, open interest, pair data or other series fails on this one. Tests using this series
    ''' must therefore pick systems that read prices only.
    ''' </summary>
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
    Public Overrides ReadOnly Property [Date](nRec As Integer) As Date
        Get
            Throw New NotSupportedException
        End Get
    End Property
    Public Overrides ReadOnly Property CloseDate(nRec As Integer) As Date
        Get
            Throw New NotSupportedException
        End Get
    End Property
    Public Overrides ReadOnly Property Volume(nRec As Integer) As Single
        Get
            Throw New NotSupportedException
        End Get
    End Property
    Public Overrides ReadOnly Property OpenInt(nRec As Integer) As Single
        Get
            Throw New NotSupportedException
        End Get
    End Property
    Public Overrides ReadOnly Property ArrOpenInt As Single()
        Get
            Throw New NotSupportedException
        End Get
    End Property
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
    Public Overrides Function FindRecordByDate(dDate As Date) As Integer
        Throw New NotSupportedException
    End Function
    Public Overrides Function FindRecordByCloseDate(dDate As Date) As Integer
        Throw New NotSupportedException
    End Function
    Public Overrides Function GetDP(nType As enuDPConfirmation, nPeriodicity As enuPeriodicity, nCompression As Short) As CNSDPBase
        Throw New NotSupportedException
    End Function
    Public Overrides Function GetDPEx(sSymbol As String, sCountry As String, sExchange As String, nSymbolType As enuSymbolType, nPeriodicity As enuPeriodicity, nCompression As Short) As CNSDPBase
        Throw New NotSupportedException
    End Function
    Public Overrides Function GetDPExEx(sSymbol As String, sCountry As String, sExchange As String, nSymbolType As enuSymbolType, nPeriodicity As enuPeriodicity, nCompression As Short, bKeepReference As Boolean) As CNSDPBase
        Throw New NotSupportedException
    End Function
    Public Overrides Function ArrDate() As Date()
        Throw New NotSupportedException
    End Function
    Public Overrides Function ArrVolume() As Single()
        Throw New NotSupportedException
    End Function
    Public Overrides Function ArrFundamentalsSingle(nFundamental As enuFundamentalHistoricalField) As Single()
        Throw New NotSupportedException
    End Function
    Public Overrides Function ArrFundamentalsDate(nFundamental As enuFundamentalHistoricalField) As Date()
        Throw New NotSupportedException
    End Function
    Public Overrides Function ArrPairRatio() As Single()
        Throw New NotSupportedException
    End Function
End Class

''' <summary>
''' Keeps the signals a system adds, in order, as "Long 5" or "Short 11".
''' </summary>
Public Class CSignalRecorder
    Inherits CSignalsExBase

    ''' <summary>
    ''' Holds one line per signal, in the order the system adds them. The field is public so that
    ''' tests read it directly.
    ''' </summary>
    Public ReadOnly Signals As New List(Of String)

    Public Overrides Sub AddSignal(nSignal As enuSignals, nRec As Integer)
        ' For enuSignalsLong at bar 10, ToString gives "enuSignalsLong", and removing the prefix
        ' leaves "Long", so the recorded line is "Long 10".
        Signals.Add(nSignal.ToString().Replace("enuSignals", "") & " " & nRec)
    End Sub
    ''' <summary>
    ''' This overload and the ones below drop the positions, the value, the plot value and the zone,
    ''' so a signal is recorded the same way whichever overload a system calls.
    ''' </summary>
    Public Overrides Sub AddSignal(nSignal As enuSignals, nRec As Integer, aoPositions() As CPositionInfo)
        AddSignal(nSignal, nRec)
    End Sub
    Public Overrides Sub AddSignal(nSignal As enuSignals, fValue As Single, nRec As Integer)
        AddSignal(nSignal, nRec)
    End Sub
    Public Overrides Sub AddSignal(nSignal As enuSignals, fValue As Single, nRec As Integer, aoPositions() As CPositionInfo)
        AddSignal(nSignal, nRec)
    End Sub
    Public Overrides Sub AddSignalToPlot(nSignal As enuSignals, nRec As Integer, fPlotAtValue As Single, nZone As enuPCDChartZone)
        AddSignal(nSignal, nRec)
    End Sub
    ''' <summary>
    ''' Empties the list, so signals from an earlier run of the same recorder are not kept.
    ''' </summary>
    Public Overrides Sub Reset()
        Signals.Clear()
    End Sub
    Public Overrides Property AcceptableSignals As enumAcceptableSignals
    ''' <summary>
    ''' Walking through trades is not supported, so a system that asks for its trades fails here.
    ''' </summary>
    Public Overrides Function GetNextTradeEx(nStartRec As Integer, ByRef nEntryRec As Integer, ByRef nExitRec As Integer, ByRef nNextEntryRec As Integer, ByRef nLastExitRec As Integer, ByRef fEntryValue As Single, ByRef bLong As Boolean) As Boolean
        Throw New NotSupportedException
    End Function
    ' A chart asks for these to draw the marks; the scale-only pane below does not.
    Public Overrides ReadOnly Property NumberOfSignals As Integer
        Get
            ' Stays in step with the list even though the signal arrays below throw, which is
            ' enough for a caller that only counts signals.
            Return Signals.Count
        End Get
    End Property
    Public Overrides ReadOnly Property ArrPlotAtValues As Single()
        Get
            Throw New NotSupportedException
        End Get
    End Property
    Public Overrides ReadOnly Property ArrRecordNumbers As Integer()
        Get
            Throw New NotSupportedException
        End Get
    End Property
    Public Overrides ReadOnly Property ArrSignals As enuSignals()
        Get
            Throw New NotSupportedException
        End Get
    End Property
    Public Overrides ReadOnly Property ArrZone As enuPCDChartZone()
        Get
            Throw New NotSupportedException
        End Get
    End Property
    Public Overrides ReadOnly Property LastSignal As enuSignals
        Get
            Throw New NotSupportedException
        End Get
    End Property
End Class
