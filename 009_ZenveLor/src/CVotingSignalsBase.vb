' Declares the whole signal store as MustOverride members and implements INSVotingSignals on top
' of them, so a derived class supplies the storage and this class supplies only the plumbing.
' Members whose signatures already match the interface implement it directly. The rest are reached
' through private wrappers that cast INSDP to CNSDPBase and INSVotingSignals to
' CVotingSignalsBase, or that widen typed results back to the interface. The Set methods write
' through the overridable identity properties. The vote-line, track, filter, order, statistics and
' conversion members each take the periodicity and compression pair that the caller passes on
' every call.
Option Strict Off
Option Explicit On

Imports System.IO

''' <summary>
''' Abstract store of a strategy block's signals for one instrument: the vote line, system tracks,
''' filters, orders and statistics, each kept per (periodicity, compression) pair, plus the child
''' signals of nested blocks. Derived classes hold the data; the platform reaches them through
''' INSVotingSignals, whose members taking INSDP or INSVotingSignals are forwarded below to the
''' typed members.
''' </summary>
Public MustInherit Class CVotingSignalsBase
    Implements INSVotingSignals

    'Identity
    Public MustOverride Property Symbol() As String
    ''' <summary>
    ''' Like Symbol, these identity properties carry no Implements clause. The interface's read-only
    ''' Symbol, Country, Exchange and SymbolType are served by the private wrappers in the region
    ''' below, and writes go through the Set methods.
    ''' </summary>
    Public MustOverride Property Country() As String
    Public MustOverride Property Exchange() As String
    Public MustOverride Property SymbolType() As enuSymbolType
    ''' <summary>
    ''' VB names are case-insensitive, so UniqueID satisfies the interface's UniqueId.
    ''' </summary>
    Public MustOverride ReadOnly Property UniqueID() As String Implements INSVotingSignals.UniqueId
    Public MustOverride ReadOnly Property HasVote() As Boolean Implements INSVotingSignals.HasVote
    Public MustOverride ReadOnly Property HasTracks() As Boolean Implements INSVotingSignals.HasTracks
    Public MustOverride ReadOnly Property HasFilters() As Boolean Implements INSVotingSignals.HasFilters
    Public MustOverride Property VotedPassed() As Boolean Implements INSVotingSignals.VotedPassed
    ''' <summary>
    ''' TickCount has no Implements clause, so it is reachable only through CVotingSignalsBase and
    ''' not through INSVotingSignals.
    ''' </summary>
    Public MustOverride Property TickCount(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Integer

    ''' <summary>
    ''' The setters go through the derived class's identity properties.
    ''' </summary>
    Public Sub SetSymbol(ByVal sSymbol As String) Implements INSVotingSignals.SetSymbol
        ' Symbol is MustOverride, so this assignment runs the derived class's setter; the same
        ' holds for the three Set methods below.
        Symbol = sSymbol
    End Sub

    Public Sub SetCountry(ByVal sCountry As String) Implements INSVotingSignals.SetCountry
        Country = sCountry
    End Sub

    Public Sub SetExchange(ByVal sExchange As String) Implements INSVotingSignals.SetExchange
        Exchange = sExchange
    End Sub

    Public Sub SetSymbolType(ByVal nSymbolType As enuSymbolType) Implements INSVotingSignals.SetSymbolType
        SymbolType = nSymbolType
    End Sub

    'Vote line
    Public MustOverride Function NumVotedSignals(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Integer Implements INSVotingSignals.NumVotedSignals
    ''' <summary>
    ''' The arrays are ByRef, so an implementation may replace the caller's array objects instead of
    ''' filling them. Callers should use the arrays they get back, not ones allocated before the
    ''' call.
    ''' </summary>
    Public MustOverride Function VotedSignals(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef anSig() As Integer, ByRef anRec() As Integer, ByRef anLongScore() As Short, ByRef anShortScore() As Short) As Integer Implements INSVotingSignals.VotedSignals
    ''' <summary>
    ''' The Range forms address a block of nNumRec records starting at nStartRec rather than the
    ''' whole line, and they take no record array.
    ''' </summary>
    Public MustOverride Function VotedSignalsRange(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByRef anSig() As Integer, ByRef anLongScore() As Short, ByRef anShortScore() As Short) As Integer Implements INSVotingSignals.VotedSignalsRange
    Public MustOverride Function VotedSignalsSource(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef asSource() As String) As Integer Implements INSVotingSignals.VotedSignalsSource
    ''' <summary>
    ''' The arrays may be left out when a block clears the vote line (no signals).
    ''' </summary>
    Public MustOverride Sub SetVoteLine(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nNumRec As Integer, ByVal nNumSignals As Integer, Optional ByRef anSig() As Integer = Nothing, Optional ByRef anRec() As Integer = Nothing, Optional ByRef anLongScore() As Short = Nothing, Optional ByRef anShortScore() As Short = Nothing)
    ''' <summary>
    ''' SetVoteLine above has no Implements clause because its arrays are Optional. The interface's
    ''' SetVoteLine is served by the wrapper in the region, which passes all four arrays.
    ''' </summary>
    Public MustOverride Sub SetVoteLineRange(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByRef anSig() As Integer, ByRef anLongScore() As Short, ByRef anShortScore() As Short) Implements INSVotingSignals.SetVoteLineRange
    Public MustOverride Sub SetVoteLineSource(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nNumSignalsSource As Integer, ByRef asSource() As String) Implements INSVotingSignals.SetVoteLineSource
    ''' <summary>
    ''' GetSignalSources has no Implements clause, so only typed callers reach it.
    ''' </summary>
    Public MustOverride Sub GetSignalSources(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef asSources() As String)

    'Tracks
    Public MustOverride Sub AddSystem(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sSystem As String, ByVal bPassed As Boolean, ByVal bForced As Boolean, ByVal nColor As Integer, ByVal nNumSignals As Integer, ByRef anSig() As Integer, ByRef anRec() As Integer) Implements INSVotingSignals.AddSystem
    ''' <summary>
    ''' AddSystem takes nNumSignals with anSig and anRec. This form instead takes a record block
    ''' given by nStartRec and nNumRec, and no record array.
    ''' </summary>
    Public MustOverride Sub AddSystemRange(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sSystem As String, ByVal bPassed As Boolean, ByVal bForced As Boolean, ByVal nColor As Integer, ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByRef anSig() As Integer) Implements INSVotingSignals.AddSystemRange
    Public MustOverride Function NumTracks(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Integer Implements INSVotingSignals.NumTracks
    ''' <summary>
    ''' Apart from the Integer result, everything about the chosen track comes back through ByRef
    ''' parameters, including a system periodicity and compression separate from the pair that
    ''' selects the track.
    ''' </summary>
    Public MustOverride Function TrackSignals(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nIndex As Integer, ByRef sSystemName As String, ByRef bPassed As Boolean, ByRef bForced As Boolean, ByRef nSystemPeriodicity As enuPeriodicity, ByRef nSystemCompression As Short, ByRef anSig() As Integer, ByRef anRec() As Integer, ByRef lColor As Integer) As Integer Implements INSVotingSignals.TrackSignals
    Public MustOverride Function TrackSignalsRange(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nIndex As Integer, ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByRef sSystemName As String, ByRef bPassed As Boolean, ByRef bForced As Boolean, ByRef nSystemPeriodicity As enuPeriodicity, ByRef nSystemCompression As Short, ByRef anSig() As Integer, ByRef lColor As Integer) As Integer Implements INSVotingSignals.TrackSignalsRange
    Public MustOverride Sub UpdateTrackIndex(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sSystem As String, ByVal nIndex As Integer, ByVal bPassed As Boolean, ByVal bForced As Boolean) Implements INSVotingSignals.UpdateTrackIndex
    Public MustOverride Sub ClearTracks(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) Implements INSVotingSignals.ClearTracks

    'Filters
    Public MustOverride Sub SetVotedFilter(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nNumRec As Integer, ByRef abLong() As Boolean, ByRef abShort() As Boolean) Implements INSVotingSignals.SetVotedFilter
    Public MustOverride Function VotedFilter(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef abLong() As Boolean, ByRef abShort() As Boolean) As Integer Implements INSVotingSignals.VotedFilter
    Public MustOverride Sub AddFilter(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sName As String, ByVal sShortName As String, ByVal nNumRec As Integer, ByRef abLong() As Boolean, ByRef abShort() As Boolean) Implements INSVotingSignals.AddFilter
    Public MustOverride Function NumFilters(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Integer Implements INSVotingSignals.NumFilters
    ''' <summary>
    ''' Returns a filter's long and short names with its two Boolean arrays, the same pieces that
    ''' AddFilter takes.
    ''' </summary>
    Public MustOverride Function TrackFilter(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nIndex As Integer, ByRef sFilterName As String, ByRef sShortFilterName As String, ByRef abLongs() As Boolean, ByRef abShorts() As Boolean) As Integer Implements INSVotingSignals.TrackFilter
    Public MustOverride Sub ClearFilters(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) Implements INSVotingSignals.ClearFilters

    'Orders
    Public MustOverride Function NumOrders(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Integer Implements INSVotingSignals.NumOrders
    Public MustOverride Function GetOrders(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef aoOrders() As COrderStrategy) As Integer Implements INSVotingSignals.GetOrders
    Public MustOverride Sub SetOrders(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nNumOrders As Integer, ByRef aoOrders() As COrderStrategy) Implements INSVotingSignals.SetOrders
    ''' <summary>
    ''' SaveOrders and the statistics and conversion members below take the concrete CNSDPBase. The
    ''' interface versions take INSDP and are routed through casting wrappers in the region.
    ''' </summary>
    Public MustOverride Sub SaveOrders(ByVal oDP As CNSDPBase, ByVal sProfileName As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef tAnalyzeSettings As TypeAnalyzeSettings)

    'Statistics
    Public MustOverride Sub CalcVotedStatistics(ByVal oDP As CNSDPBase, ByVal nNumBarsPerYear As Integer, ByVal oSymbol As INSSymbol, ByVal oProfitData As IProfitData, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nRec As Integer, ByVal nBegBT As Integer, ByVal nLenBT As Integer, ByVal nBegFT As Integer, ByVal nLenFT As Integer, ByVal bAllStrategies As Boolean, ByRef tAnalyzeSettings As TypeAnalyzeSettings)
    ''' <summary>
    ''' SetVotedStatistics and SetTrackStatistics take their structures ByRef, so an implementation
    ''' can change the caller's copy as well as store it.
    ''' </summary>
    Public MustOverride Sub SetVotedStatistics(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef tStats As TSTATS) Implements INSVotingSignals.SetVotedStatistics
    ''' <summary>
    ''' Track statistics take an nIndex that picks the track and a dBTEndDate, on top of the record
    ''' ranges that CalcVotedStatistics also receives.
    ''' </summary>
    Public MustOverride Sub CalcTrackStatistics(ByVal oDP As CNSDPBase, ByVal nNumBarsPerYear As Integer, ByVal oSymbol As INSSymbol, ByVal oProfitData As IProfitData, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nIndex As Integer, ByVal dBTEndDate As Date, ByVal nRec As Integer, ByVal nBegBT As Integer, ByVal nLenBT As Integer, ByVal nBegFT As Integer, ByVal nLenFT As Integer)
    Public MustOverride Sub SetTrackStatistics(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nIndex As Integer, ByVal dBTEndDate As Date, ByRef tSysStats As TypeSysStats) Implements INSVotingSignals.SetTrackStatistics
    Public MustOverride Sub VotedStatistics(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef t_Stats As TSTATS) Implements INSVotingSignals.VotedStatistics
    ''' <summary>
    ''' SignalStatistics is keyed by a date rather than a record number, and its interface wrapper
    ''' casts the INSDP.
    ''' </summary>
    Public MustOverride Sub SignalStatistics(ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal dDate As Date, ByVal bAllStrategies As Boolean, ByRef tStats As TSTATS)
    Public MustOverride Sub TrackStatistics(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nIndex As Integer, ByVal dBTEndDate As Date, ByRef t_Stats As TypeSysStats) Implements INSVotingSignals.TrackStatistics

    'Conversion between data providers
    Public MustOverride Sub ConvertTracks(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal oDPFrom As CNSDPBase, ByVal oDPTo As CNSDPBase, ByVal bPreventCheating As Boolean, ByVal bSignalsOnly As Boolean, ByVal nToleranceBefore As Integer, ByVal nToleranceAfter As Integer)
    ''' <summary>
    ''' Each conversion takes a source and a target provider. The interface forms cast both, so both
    ''' must derive from CNSDPBase.
    ''' </summary>
    Public MustOverride Sub ConvertFilters(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal oDPFrom As CNSDPBase, ByVal oDPTo As CNSDPBase, ByVal bPreventCheating As Boolean, ByVal bPreviousBar As Boolean)
    ''' <summary>
    ''' ConvertVoteLine also takes the target symbol and a commission structure passed ByRef.
    ''' </summary>
    Public MustOverride Sub ConvertVoteLine(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal oDPFrom As CNSDPBase, ByVal oDPTo As CNSDPBase, ByVal oSymbolTo As INSSymbol, ByRef tCommissions As TypeTradeCommissions, ByVal bPreventCheating As Boolean, ByVal bSignalsOnly As Boolean, ByVal nToleranceBefore As Integer, ByVal nToleranceAfter As Integer)

    'Child and aligned signals
    Public MustOverride Property NumChildSignals() As Integer Implements INSVotingSignals.NumChildSignals
    Public MustOverride Property ChildSignals(ByVal nIndex As Integer) As CVotingSignalsBase Implements INSVotingSignals.ChildSignals
    ''' <summary>
    ''' GetAlignedSignals returns a typed array; the interface form in the region passes it on as
    ''' INSVotingSignals().
    ''' </summary>
    Public MustOverride Function GetAlignedSignals(ByRef aoAlignSignals() As CVotingSignalsBase) As Integer
    Public MustOverride Function GetSignals(ByVal sUniqueId As String) As CVotingSignalsBase
    Public MustOverride Function GetStrategySignals(ByVal sStrategy As String) As CVotingSignalsBase
    Public MustOverride Function GetSignalsEx(ByVal sUniqueId As String, ByVal nMaxLevelDeep As Integer) As CVotingSignalsBase
    Public MustOverride Sub CopyTo(ByVal oDestSignals As CVotingSignalsBase, ByVal bTracks As Boolean, ByVal bVote As Boolean, ByVal bFilter As Boolean)
    ''' <summary>
    ''' Merge takes a record span from nStartRec to nEndRec, unlike the Range members, which take a
    ''' start and a count.
    ''' </summary>
    Public MustOverride Sub Merge(ByVal oSourceSignals As CVotingSignalsBase, ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal bOverwriteEntireSection As Boolean)

    'Persistence
    ''' <summary>
    ''' The flags choose which sections are written; FromBinary reads them back against the
    ''' dates of the data provider it is loaded for.
    ''' </summary>
    Public MustOverride Sub ToBinary(ByVal oBin As BinaryWriter, ByVal oDP As CNSDPBase, ByVal bVoteLine As Boolean, ByVal bSystemTracks As Boolean, ByVal bVotedFilter As Boolean, ByVal bFilterTracks As Boolean, ByVal bScores As Boolean, ByVal nVersion As Short, ByVal oConditionsMgr As CConditionManager)
    ''' <summary>
    ''' FromBinary takes the provider's dates instead of a provider. Neither persistence method
    ''' implements the interface, so persistence is available only through CVotingSignalsBase.
    ''' </summary>
    Public MustOverride Sub FromBinary(ByVal oBin As BinaryReader, ByVal adActualDPDates() As Date, ByVal oConditionsMgr As CConditionManager)

#Region " Interface Procedures "
    ''' <summary>
    ''' The interface members below take INSDP and INSVotingSignals. They are cast to the typed
    ''' classes and passed on, so an object not derived from them throws InvalidCastException.
    ''' </summary>
    Private ReadOnly Property INSVotingSignals_Symbol() As String Implements INSVotingSignals.Symbol
        Get
            ' Read-only here even though Symbol can be written; through the interface, identity
            ' changes go through SetSymbol and the other Set methods.
            Return Symbol
        End Get
    End Property

    Private ReadOnly Property INSVotingSignals_Country() As String Implements INSVotingSignals.Country
        Get
            Return Country
        End Get
    End Property

    Private ReadOnly Property INSVotingSignals_Exchange() As String Implements INSVotingSignals.Exchange
        Get
            Return Exchange
        End Get
    End Property

    Private ReadOnly Property INSVotingSignals_SymbolType() As enuSymbolType Implements INSVotingSignals.SymbolType
        Get
            Return SymbolType
        End Get
    End Property

    Private Sub INSVotingSignals_SetVoteLine(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nNumRec As Integer, ByVal lNumSignals As Integer, ByRef anSig() As Integer, ByRef anRec() As Integer, ByRef anLongScore() As Short, ByRef anShortScore() As Short) Implements INSVotingSignals.SetVoteLine
        ' Passes all four arrays on, Nothing included, so the Optional defaults of the typed
        ' SetVoteLine are not used from this path; lNumSignals becomes nNumSignals.
        SetVoteLine(nPeriodicity, nCompression, nNumRec, lNumSignals, anSig, anRec, anLongScore, anShortScore)
    End Sub

    Private Sub INSVotingSignals_SaveOrders(ByVal oDP As INSDP, ByVal sProfileName As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef tAnalyzeSettings As TypeAnalyzeSettings) Implements INSVotingSignals.SaveOrders
        ' A Nothing provider is not rejected here: CType passes it on as Nothing to the typed
        ' SaveOrders.
        SaveOrders(CType(oDP, CNSDPBase), sProfileName, nPeriodicity, nCompression, tAnalyzeSettings)
    End Sub

    Private Sub INSVotingSignals_CalcVotedStatistics(ByVal oDP As INSDP, ByVal nNumBarsPerYear As Integer, ByVal oSymbol As INSSymbol, ByVal oProfitData As IProfitData, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lRec As Integer, ByVal lBegBT As Integer, ByVal lLenBT As Integer, ByVal lBegFT As Integer, ByVal lLenFT As Integer, ByVal bAllStrategies As Boolean, ByRef tAnalyzeSettings As TypeAnalyzeSettings) Implements INSVotingSignals.CalcVotedStatistics
        ' The l-prefixed parameters map one to one onto the typed n-prefixed ones, in the same
        ' order.
        CalcVotedStatistics(CType(oDP, CNSDPBase), nNumBarsPerYear, oSymbol, oProfitData, nPeriodicity, nCompression, lRec, lBegBT, lLenBT, lBegFT, lLenFT, bAllStrategies, tAnalyzeSettings)
    End Sub

    Private Sub INSVotingSignals_CalcTrackStatistics(ByVal oDP As INSDP, ByVal nNumBarsPerYear As Integer, ByVal oSymbol As INSSymbol, ByVal oProfitData As IProfitData, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nIndex As Integer, ByVal dBTEndDate As Date, ByVal lRec As Integer, ByVal lBegBT As Integer, ByVal lLenBT As Integer, ByVal lBegFT As Integer, ByVal lLenFT As Integer) Implements INSVotingSignals.CalcTrackStatistics
        ' Arguments follow the typed CalcTrackStatistics order, with dBTEndDate before the record
        ' ranges.
        CalcTrackStatistics(CType(oDP, CNSDPBase), nNumBarsPerYear, oSymbol, oProfitData, nPeriodicity, nCompression, nIndex, dBTEndDate, lRec, lBegBT, lLenBT, lBegFT, lLenFT)
    End Sub

    Private Sub INSVotingSignals_SignalStatistics(ByVal oDP As INSDP, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal dDate As Date, ByVal bAllStrategies As Boolean, ByRef tStats As TSTATS) Implements INSVotingSignals.SignalStatistics
        SignalStatistics(CType(oDP, CNSDPBase), nPeriodicity, nCompression, dDate, bAllStrategies, tStats)
    End Sub

    Private Sub INSVotingSignals_ConvertTracks(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal oDPFrom As INSDP, ByVal oDPTo As INSDP, ByVal bPreventCheating As Boolean, ByVal bSignalsOnly As Boolean, ByVal nToleranceBefore As Integer, ByVal nToleranceAfter As Integer) Implements INSVotingSignals.ConvertTracks
        ' Both providers are cast before the call, so a failing cast on either one stops the
        ' conversion before the derived class sees any argument.
        ConvertTracks(nPeriodicity, nCompression, CType(oDPFrom, CNSDPBase), CType(oDPTo, CNSDPBase), bPreventCheating, bSignalsOnly, nToleranceBefore, nToleranceAfter)
    End Sub

    Private Sub INSVotingSignals_ConvertFilters(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal oDPFrom As INSDP, ByVal oDPTo As INSDP, ByVal bPreventCheating As Boolean, ByVal bPreviousBar As Boolean) Implements INSVotingSignals.ConvertFilters
        ConvertFilters(nPeriodicity, nCompression, CType(oDPFrom, CNSDPBase), CType(oDPTo, CNSDPBase), bPreventCheating, bPreviousBar)
    End Sub

    Private Sub INSVotingSignals_ConvertVoteLine(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal oDPFrom As INSDP, ByVal oDPTo As INSDP, ByVal oSymbolTo As INSSymbol, ByRef tCommissions As TypeTradeCommissions, ByVal bPreventCheating As Boolean, ByVal bSignalsOnly As Boolean, ByVal nToleranceBefore As Integer, ByVal nToleranceAfter As Integer) Implements INSVotingSignals.ConvertVoteLine
        ' oSymbolTo and tCommissions pass through unconverted. tCommissions is ByRef both here and
        ' in the typed member, so its changes reach the interface caller.
        ConvertVoteLine(nPeriodicity, nCompression, CType(oDPFrom, CNSDPBase), CType(oDPTo, CNSDPBase), oSymbolTo, tCommissions, bPreventCheating, bSignalsOnly, nToleranceBefore, nToleranceAfter)
    End Sub

    Private Function INSVotingSignals_GetAlignedSignals(ByRef aoAlignedSignals() As INSVotingSignals) As Integer Implements INSVotingSignals.GetAlignedSignals
        ' A typed temporary receives the array because GetAlignedSignals takes a ByRef
        ' CVotingSignalsBase() rather than an INSVotingSignals().
        Dim aoSignals() As CVotingSignalsBase = Nothing
        ' Assigning to the function name sets the result and still lets the array hand-over after
        ' it run.
        INSVotingSignals_GetAlignedSignals = GetAlignedSignals(aoSignals)
        ' The array is handed over by reference conversion, so its runtime type stays
        ' CVotingSignalsBase(). Storing into it an INSVotingSignals that is not a
        ' CVotingSignalsBase throws ArrayTypeMismatchException.
        aoAlignedSignals = aoSignals
    End Function

    Private Function INSVotingSignals_GetSignals(ByVal sUniqueId As String) As INSVotingSignals Implements INSVotingSignals.GetSignals
        ' The typed result widens to the interface, and a Nothing result stays Nothing.
        Return GetSignals(sUniqueId)
    End Function

    Private Function INSVotingSignals_GetStrategySignals(ByVal sUniqueId As String) As INSVotingSignals Implements INSVotingSignals.GetStrategySignals
        ' The interface argument, though named sUniqueId, is passed as the sStrategy parameter of
        ' GetStrategySignals.
        Return GetStrategySignals(sUniqueId)
    End Function

    Private Sub INSVotingSignals_CopyTo(ByVal oSignals As INSVotingSignals, ByVal bTracks As Boolean, ByVal bVote As Boolean, ByVal bFilters As Boolean) Implements INSVotingSignals.CopyTo
        ' The destination is cast before copying, and bFilters maps to the typed bFilter flag.
        CopyTo(CType(oSignals, CVotingSignalsBase), bTracks, bVote, bFilters)
    End Sub

    Private Sub INSVotingSignals_Merge(ByVal oSignalsSource As INSVotingSignals, ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal bOverwriteEntireSection As Boolean) Implements INSVotingSignals.Merge
        ' The source is cast, and the record span and the overwrite flag pass through unchanged.
        Merge(CType(oSignalsSource, CVotingSignalsBase), nStartRec, nEndRec, bOverwriteEntireSection)
    End Sub
#End Region
End Class
