' Exposes one symbol's analysis results through COM and the IAnalyze interface: identity fields,
' voted trading signals for the current and previous bar, pattern information, and per-slot
' dynamic trend and setup data. Nearly every member first resolves a periodicity/compression pair
' to a slot of matPCS through PCRecord or FindPCIndex. A negative index is treated as "no slot",
' and the member returns a neutral value such as Nothing, False, 0 or "". Many members wrap their
' body in a Try whose exception filter passes native exception pointers to FilterNativeException
' and logs through LogError with the native details appended. Dirty flags for trend and setup data
' are raised here and read or cleared by callers through the Dirty properties.
Option Strict Off
Option Explicit On


Imports System.Runtime.InteropServices
Imports VelnoMex.CUtility
Imports ZenveLor.CNetConvert
Imports VelnoMex
Imports ZenveLor
Imports VTVotingEngine110
Imports VTStrategyRunnerAPI110
Imports QuariVex


<ComClass("F4210F96-B74D-4E7A-AAFA-3C2A8F0AB2A9", "2F75F3D2-A3A9-4BD4-AC4E-E53288D465B2")>
Partial Public Class CAnalyze
    Implements IOTDataNotify, IAnalyze, IDisposable

#Region "Destroy"
    ''' <summary>
    ''' Destroy runs first; the three reference fields are cleared only if Destroy returns normally,
    ''' because a filtered exception jumps past those assignments straight to logging.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Filled while the Catch filter runs and then appended to the logged stack text, so the
        ' log holds both managed and native context; the same pattern repeats in every member that
        ' declares it.
        Dim sNativeInfo As String = String.Empty
        Try
            Destroy()

            mcolNotify = Nothing
            moIndicatorColObjects = Nothing
            moSymbol = Nothing
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
#End Region

#Region "IAnalyze Implementation"
    ''' <summary>
    ''' IAnalyze view of the same msSymbol backing field used by the public Symbol property; the
    ''' Country, Exchange and SymbolType members below follow the same pairing.
    ''' </summary>
    ReadOnly Property IAnalyze_Symbol() As String Implements IAnalyze.Symbol
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return msSymbol
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property
    ReadOnly Property IAnalyze_Country() As String Implements IAnalyze.Country
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return msCountry
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property
    ReadOnly Property IAnalyze_Exchange() As String Implements IAnalyze.Exchange
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return msExchange
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property
    ReadOnly Property IAnalyze_SymbolType() As ZenveLor.enuSymbolType Implements IAnalyze.SymbolType
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return mnSymbolType
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Reports the stored flag unchanged; nothing in this class computes or alters it.
    ''' </summary>
    ReadOnly Property IAnalyze_BacktestOutOfDate() As Boolean Implements IAnalyze.BacktestOutOfDate
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return mbBacktestOutOfDate
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Fills current-bar and previous-bar signal outputs for the best strategy. It resolves the
    ''' slot, picks the DSS or regular signals object, reads voted statistics and the strategy name,
    ''' and loads the data object. It then pulls two parallel arrays of voted signals: lSIG holds
    ''' signal values and lSIGRec holds the data record number of each signal. Any early exit leaves
    ''' the outputs at the values set just below.
    ''' </summary>
    Public Sub GetSignalInfo(ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, ByVal bDSS As Boolean,
                                    ByVal bHistorical As Boolean, ByVal dHistoricalDate As Date,
                                    ByRef lSignalCurrent As Integer, ByRef nCurrentAdv As Short, ByRef lBarsInTrade As Integer,
                                    ByRef lSignalPreviousBar As Integer, ByRef nPreviousAdv As Short,
                                    ByRef nSignalCurrentOP As Integer, ByRef nSignalPreviousOP As Integer, ByRef sStrategy As String,
                                    ByRef nSignalEnumCurrent As ZenveLor.enuSignals, ByRef nSignalEnumPrevBar As ZenveLor.enuSignals) Implements IAnalyze.GetSignalInfo
        Dim sNativeInfo As String = String.Empty
        Try

            Dim lSIG() As Integer = Nothing
            Dim lSIGRec() As Integer
            Dim nSignalIndex As Integer = 0
            Dim bFound As Boolean
            Dim nSignalPCRec As Integer
            Dim lDPRec As Integer
            Dim oDP As INSDP
            Dim oSignalObj As INSVotingSignals
            Dim oSignals As INSVotingSignals
            Dim tStatistics As TSTATS = Nothing

            ' Only these six outputs are reset; nSignalCurrentOP, nSignalPreviousOP,
            ' nSignalEnumCurrent and nSignalEnumPrevBar keep whatever the caller passed in when
            ' the method exits early or finds no signal, so callers should initialise them.
            lSignalCurrent = 0
            lBarsInTrade = 0
            lSignalPreviousBar = 0
            nCurrentAdv = 0
            nPreviousAdv = 0
            sStrategy = ""

            ' A negative slot index means this periodicity/compression pair has no slot, so the
            ' method returns with the reset outputs.
            nSignalPCRec = PCRecord(nPeriodicity, nCompression, False)
            If nSignalPCRec < 0 Then Exit Sub

            ' bDSS selects the object stored through SetSignalsDSS instead of the slot's default
            ' signals object; either may be Nothing.
            If (bDSS) Then
                oSignalObj = matPCS(nSignalPCRec).oSignalsDSS
            Else
                oSignalObj = matPCS(nSignalPCRec).oSignals
            End If

            ' If no post processing, just return
            If oSignalObj Is Nothing Then Exit Sub

            ' Get the signal for the best strategy
            oSignals = oSignalObj.GetSignals(goVote.BestStrategy)
            ' GetSignals can return Nothing for the best strategy, in which case every output
            ' stays at its reset value.
            If oSignals Is Nothing Then Exit Sub

            ' Determine the BarsInTrade so that we can determine breakout
            oSignals.VotedStatistics(nPeriodicity, nCompression, tStatistics)

            ' VotedStatistics filled tStatistics above, and the strategy name comes from it.
            sStrategy = tStatistics.sStrategy
            ' A name not known to goVote is passed to CleanStrategyNameEx, which may change it in
            ' place. If the result is empty, the best strategy name is used instead. A Nothing
            ' name skips that fallback because of the IsNot Nothing check.
            If Not goVote.StrategyLoaded(sStrategy) Then
                CleanStrategyNameEx(sStrategy)
            End If
            If sStrategy IsNot Nothing AndAlso sStrategy.Length = 0 Then
                sStrategy = goVote.BestStrategy
            End If

            ' Get oData to get the MaxDate
            oDP = CType(moData.DPObject(nPeriodicity, nCompression), CNSDPBase)
            ' If no data, just exit
            If oDP Is Nothing OrElse oDP.NumRec <= 0 Then Exit Sub

            ' Get number of signals
            nSignalIndex = oSignalObj.VotedSignals(nPeriodicity, nCompression, lSIG, lSIGRec, Nothing, Nothing)
            ' nSignalIndex is the number of voted signals, so indexes 0 to nSignalIndex - 1 are
            ' valid in lSIG and lSIGRec; with no signals every output stays reset.
            If nSignalIndex > 0 Then
                ' Grab the one for today(if exists)
                If (bHistorical) Then
                    ' Historical mode maps the date to a data record, then reuses lDPRec as the
                    ' position of that record in lSIGRec. Example: lSIGRec = {10, 25, 40} and the
                    ' date falls on record 25, so bFound is True and lDPRec becomes 1. If the date
                    ' falls on record 30, bFound stays False.
                    lDPRec = oDP.FindRecordByDate(dHistoricalDate)
                    If lDPRec >= 0 Then
                        bFound = lSIGRec.Contains(lDPRec)
                        If bFound Then lDPRec = Array.IndexOf(lSIGRec, lDPRec)
                    End If
                Else
                    ' Live mode treats the last signal as current only if its record lies inside
                    ' the data and its date equals the date of the last data record. Example:
                    ' NumRec = 100 and the last signal on record 99 matches. The last signal on
                    ' record 97, with an earlier date, does not match, and the current outputs
                    ' stay 0.
                    bFound = oDP.NumRec > lSIGRec(nSignalIndex - 1) AndAlso oDP.Date(lSIGRec(nSignalIndex - 1)) = oDP.Date(oDP.NumRec - 1)
                    lDPRec = nSignalIndex - 1
                End If
                If bFound Then
                    ' lDPRec is now a position in lSIG, not a data record number; the True
                    ' argument here differs from the False used for the previous bar.
                    nSignalEnumCurrent = ConvertSignalToSignalEnum(lSIG(lDPRec), True)
                    lSignalCurrent = nSignalEnumCurrent
                    ' In historical mode lBarsInTrade and nCurrentAdv stay 0, and the OP output
                    ' takes the converted signal enum rather than tStatistics.sigOP.
                    If (bHistorical) Then
                        nSignalCurrentOP = nSignalEnumCurrent
                    Else
                        lBarsInTrade = tStatistics.DaysInSig
                        ' op = 8 is the no trade signal - that converts to bullish when doing the conversion above
                        ' Need to make sure that this is no trade and turn it off.
                        nSignalCurrentOP = IIf(tStatistics.sigOP = 8, 0, tStatistics.sigOP)
                        nCurrentAdv = tStatistics.adv
                    End If
                End If

                ' The previous bar is filled only when there are at least two signals. The
                ' next-to-last signal must lie inside the data and fall on or before the date of
                ' the next-to-last data record. Example: NumRec = 100 with signals on records 90
                ' and 99; Date(90) <= Date(98), so lSIG(0) becomes the previous signal. This check
                ' runs in both live and historical mode.
                If nSignalIndex > 1 AndAlso oDP.NumRec > lSIGRec(nSignalIndex - 2) AndAlso oDP.Date(lSIGRec(nSignalIndex - 2)) <= oDP.Date(oDP.NumRec - 2) Then
                    ' tStatistics is recomputed for the next-to-last bar's date and overwrites the
                    ' current-bar statistics, which were already copied out above. The flag is
                    ' True when the strategy name equals "All Strategies", ignoring case.
                    oSignals.SignalStatistics(oDP, nPeriodicity, nCompression, oDP.Date(oDP.NumRec - 2), (StrComp(sStrategy, "All Strategies", CompareMethod.Text) = 0), tStatistics)
                    nSignalEnumPrevBar = ConvertSignalToSignalEnum(lSIG(nSignalIndex - 2), False)
                    lSignalPreviousBar = nSignalEnumPrevBar
                    ' op = 8 is the no trade signal - that converts to bullish when doing the conversion above
                    ' Need to make sure that this is no trade and turn it off.
                    nSignalPreviousOP = IIf(tStatistics.sigOP = 8, 0, tStatistics.sigOP)
                    nPreviousAdv = tStatistics.adv
                End If
            End If


        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Sub

    ''' <summary>
    ''' Delegates straight to CurrentSignal with the same arguments.
    ''' </summary>
    Private Function IAnalyze_CurrentSignal(ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short) As Integer Implements IAnalyze.CurrentSignal
        Return CurrentSignal(nPeriodicity, nCompression)
    End Function

    ''' <summary>
    ''' Uses FindPCIndex rather than PCRecord. It returns the pattern collection of the last
    ''' aoPatternsInfo entry, and True only when that collection is not Nothing.
    ''' </summary>
    Private Function IAnalyze_GetPatternInfo(ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, ByRef tPatternInfo() As ZenveLor.TypePatternInfo) As Boolean Implements IAnalyze.GetPatternInfo
        Dim nPCRecord As Integer
        nPCRecord = FindPCIndex(nPeriodicity, nCompression)

        If nPCRecord < 0 Then Return False

        If matPCS(nPCRecord).aoPatternsInfo Is Nothing OrElse matPCS(nPCRecord).aoPatternsInfo.Length = 0 Then
            tPatternInfo = Nothing
            Return False
        Else
            tPatternInfo = matPCS(nPCRecord).aoPatternsInfo(matPCS(nPCRecord).aoPatternsInfo.Length - 1).GetPatternCollection
            Return Not tPatternInfo Is Nothing
        End If
    End Function

    ''' <summary>
    ''' Copies the final pattern values for one strength into tPatternInfo. With bOffset the entry
    ''' is chosen by date; without it the last entry is used.
    ''' </summary>
    Private Function IAnalyze_GetPatternInfo(ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, ByVal nStrength As ZenveLor.enuPatternPower, ByVal bOffset As Boolean, ByVal dOffset As Date, ByRef tPatternInfo As ZenveLor.TypePatternInfo) As Boolean Implements IAnalyze.GetPatternInfo
        Dim nPCRecord As Integer
        Dim nDPRecord As Integer
        Dim oData As CNSDPBase

        nPCRecord = FindPCIndex(nPeriodicity, nCompression)

        If nPCRecord < 0 Then Return False

        If matPCS(nPCRecord).aoPatternsInfo Is Nothing OrElse matPCS(nPCRecord).aoPatternsInfo.Length = 0 Then
            tPatternInfo = Nothing
            Return False
        Else
            If bOffset Then
                ' Check to make sure the periodicity is loaded. 
                If Not moData.PCLoaded(goDataServer.Period(nPeriodicity, nCompression)) Then Return False

                ' Now create an OTData of the correct type. This will be the main data process data set
                oData = moData.DPObject(nPeriodicity, nCompression)

                ' Find the proper record for the offset
                nDPRecord = GetDPRecord(oData, bOffset, dOffset)
            Else
                ' Without an offset the newest entry is used, which the check below still guards
                ' against being Nothing.
                nDPRecord = matPCS(nPCRecord).aoPatternsInfo.Length - 1
            End If

            ' A negative record from GetDPRecord means no matching bar, so no pattern is returned.
            If nDPRecord < 0 Then Return False
            If matPCS(nPCRecord).aoPatternsInfo(nDPRecord) Is Nothing Then
                Return False
            Else
                ' Fill the structure
                tPatternInfo = Nothing
                tPatternInfo.nDirection = matPCS(nPCRecord).aoPatternsInfo(nDPRecord).FinalDirection(nStrength)
                tPatternInfo.sPattern = matPCS(nPCRecord).aoPatternsInfo(nDPRecord).FinalPattern(nStrength)
                ' Only the offset path returns the real description; the non-offset path puts the
                ' pattern name into sDescription as well.
                If bOffset Then
                    tPatternInfo.sDescription = matPCS(nPCRecord).aoPatternsInfo(nDPRecord).FinalDescription(nStrength)
                Else
                    tPatternInfo.sDescription = matPCS(nPCRecord).aoPatternsInfo(nDPRecord).FinalPattern(nStrength)
                End If
                tPatternInfo.sShortName = matPCS(nPCRecord).aoPatternsInfo(nDPRecord).FinalShortName(nStrength)
                tPatternInfo.nStrength = matPCS(nPCRecord).aoPatternsInfo(nDPRecord).FinalStrength(nStrength)
                Return True
            End If
        End If
    End Function
#End Region

#Region "IOTDataNotification Implementation"

    ''' <summary>
    ''' Identifies this listener by the "CAnalysis: " prefix followed by the current symbol.
    ''' </summary>
    ReadOnly Property ITf3000Notify_Name() As String Implements IOTDataNotify.Name
        Get
            Return "CAnalysis: " & msSymbol
        End Get
    End Property

    ReadOnly Property IOTDataNotify_IsChart() As Boolean Implements IOTDataNotify.IsChart
        Get
            ' Always False, so this object reports itself as a non-chart listener.
            IOTDataNotify_IsChart = False
        End Get
    End Property

    Private Sub IOTDataNotify_NotifyTick(ByVal oData As IOTRTData, ByVal bTrade As Boolean, ByVal bLastTick As Boolean) Implements IOTDataNotify.NotifyTick
        ' Dummy code to satisfy VB6 needs
    End Sub

    Private Sub IOTDataNotify_NotifyBars(ByVal oData As IOTRTData, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nNumBars As Integer) Implements IOTDataNotify.NotifyBars
        ' Dummy code to satisfy VB6 needs
    End Sub

    ''' <summary>
    ''' This handler has no Implements clause, so it is an ordinary private method and is not part
    ''' of IOTDataNotify.
    ''' </summary>
    Private Sub IOTDataNotify_NotifyChange(ByVal oData As IOTRTData, ByVal nMessage As enuDataChangedType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
        ' Dummy code to satisfy VB6 needs
    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' The setter writes the field directly without the logging wrapper the getter uses; Country,
    ''' Exchange and SymbolType follow the same shape.
    ''' </summary>
    Public Property Symbol() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return msSymbol
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal sSymbol As String)
            msSymbol = sSymbol
        End Set
    End Property
    Public Property Country() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return msCountry
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal sCountry As String)
            msCountry = sCountry
        End Set
    End Property
    Public Property Exchange() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return msExchange
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal sExchange As String)
            msExchange = sExchange
        End Set
    End Property
    Public Property SymbolType() As enuSymbolType
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return mnSymbolType
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal nSymbolType As enuSymbolType)
            mnSymbolType = nSymbolType
        End Set
    End Property

    ''' <summary>
    ''' An empty strategy name returns the slot's default signals object. Any other name asks that
    ''' object for per-strategy signals. Because Len of Nothing is 0, a Nothing name also returns
    ''' the default object.
    ''' </summary>
    Public ReadOnly Property SignalsPC(ByVal sStrategy As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As INSVotingSignals
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Dim nPCRecord As Integer

                nPCRecord = PCRecord(nPeriodicity, nCompression, False)
                If nPCRecord < 0 Then
                    Return Nothing
                Else
                    If Len(sStrategy) = 0 Then
                        ' Just return the default object
                        Return matPCS(nPCRecord).oSignals
                    Else
                        If matPCS(nPCRecord).oSignals Is Nothing Then
                            Return Nothing
                        Else
                            Return matPCS(nPCRecord).oSignals.GetStrategySignals(sStrategy)
                        End If
                    End If
                End If
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Same lookup as SignalsPC but against the DSS signals object stored by SetSignalsDSS.
    ''' </summary>
    Public ReadOnly Property SignalsPCDSS(ByVal sStrategy As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As INSVotingSignals
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Dim nPCRecord As Integer

                nPCRecord = PCRecord(nPeriodicity, nCompression, False)
                If nPCRecord < 0 Then
                    Return Nothing
                Else
                    If Len(sStrategy) = 0 Then
                        ' Just return the default object
                        Return matPCS(nPCRecord).oSignalsDSS
                    Else
                        If matPCS(nPCRecord).oSignalsDSS Is Nothing Then
                            Return Nothing
                        Else
                            Return matPCS(nPCRecord).oSignalsDSS.GetStrategySignals(sStrategy)
                        End If
                    End If
                End If
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Stores the object in the slot, or does nothing when the slot is missing. Passing Nothing
    ''' clears it, and GetSignalInfo with bDSS then exits before filling any output.
    ''' </summary>
    Public Sub SetSignalsDSS(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal oSignalsDSS As CVotingSignalsBase)
        Dim sNativeInfo As String = String.Empty
        Try
            Dim nPCRecord As Integer

            nPCRecord = PCRecord(nPeriodicity, nCompression, False)
            If nPCRecord < 0 Then Exit Sub

            matPCS(nPCRecord).oSignalsDSS = oSignalsDSS

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
#End Region

#Region "DYNAMICTRENDDATA"
    ''' <summary>
    ''' Each slot keeps a single trend entry under the key "ProfitView". The getter returns False
    ''' when the slot or entry is missing. The setter creates the entry on demand, so even setting
    ''' False on a missing entry adds one; the setter has no exception filter, so its errors reach
    ''' the caller.
    ''' </summary>
    Public Property DirtyDynamicTrend(nPeriodicity As enuPeriodicity, nCompression As Short) As Boolean Implements IAnalyze.DirtyDynamicTrend
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Dim nPCRecord As Integer
                Dim oDynamicTrendData As CDynamicTrendData

                nPCRecord = PCRecord(nPeriodicity, nCompression, False)
                If nPCRecord < 0 Then
                    Return False
                Else
                    If Not matPCS(nPCRecord).colDynamicTrendData.TryGetValue("ProfitView", oDynamicTrendData) Then
                        Return False
                    Else
                        Return oDynamicTrendData.Dirty
                    End If
                End If
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(value As Boolean)
            Dim nPCRecord As Integer
            Dim oDynamicTrendData As CDynamicTrendData

            nPCRecord = PCRecord(nPeriodicity, nCompression, False)
            If nPCRecord < 0 Then Exit Property

            If Not matPCS(nPCRecord).colDynamicTrendData.TryGetValue("ProfitView", oDynamicTrendData) Then
                oDynamicTrendData = New CDynamicTrendData

                matPCS(nPCRecord).colDynamicTrendData.Add("ProfitView", oDynamicTrendData)
            End If

            oDynamicTrendData.Dirty = value
        End Set
    End Property

    ''' <summary>
    ''' Returns "" both when the slot or entry is missing and when the stored data is empty, so
    ''' callers cannot tell those cases apart from the result.
    ''' </summary>
    Public ReadOnly Property DynamicTrendData(ByVal nPeriodicity As enuPeriodicity, nCompression As Short) As String Implements IAnalyze.DynamicTrendData
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Dim nPCRecord As Integer
                Dim oDynamicTrendData As CDynamicTrendData

                nPCRecord = PCRecord(nPeriodicity, nCompression, False)
                If nPCRecord < 0 Then
                    Return ""
                Else
                    If Not matPCS(nPCRecord).colDynamicTrendData.TryGetValue("ProfitView", oDynamicTrendData) Then
                        Return ""
                    Else
                        Return oDynamicTrendData.Data
                    End If
                End If
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Creates the "ProfitView" entry on demand, like the DirtyDynamicTrend setter. It returns
    ''' False without storing anything when the slot is missing, and otherwise reports whether the
    ''' text differed from what was stored.
    ''' </summary>
    Public Function SetDynamicTrendData(nPeriodicity As enuPeriodicity, nCompression As Short, sTrendData As String) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            Dim nPCRecord As Integer
            Dim oDynamicTrendData As CDynamicTrendData

            nPCRecord = PCRecord(nPeriodicity, nCompression, False)
            If nPCRecord < 0 Then Return False

            If Not matPCS(nPCRecord).colDynamicTrendData.TryGetValue("ProfitView", oDynamicTrendData) Then
                oDynamicTrendData = New CDynamicTrendData

                matPCS(nPCRecord).colDynamicTrendData.Add("ProfitView", oDynamicTrendData)
            End If

            ' The flag stays set until it is cleared through DirtyDynamicTrend. For example,
            ' setting "A" marks the entry dirty, and setting "A" again leaves it dirty. The
            ' return value reflects only this call, so True means the data changed.
            Dim bChanged As Boolean = (oDynamicTrendData.Data <> sTrendData)
            oDynamicTrendData.Dirty = oDynamicTrendData.Dirty OrElse bChanged
            oDynamicTrendData.Data = sTrendData
            Return bChanged

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function
#End Region

#Region "SETUPS"
    ''' <summary>
    ''' Setup entries are keyed by strategy name in the slot's colSetupData, unlike trend data,
    ''' which uses one fixed key. The getter returns False for a missing slot or strategy. The
    ''' setter creates a CSetupData for that name on demand and, like the trend setter, lets
    ''' exceptions reach the caller.
    ''' </summary>
    Public Property DirtySetup(ByVal sStrategy As String, ByVal nPeriodicity As enuPeriodicity, nCompression As Short) As Boolean Implements IAnalyze.DirtySetup
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Dim nPCRecord As Integer
                Dim oSetupData As CSetupData

                nPCRecord = PCRecord(nPeriodicity, nCompression, False)
                If nPCRecord < 0 Then
                    Return False
                Else
                    If Not matPCS(nPCRecord).colSetupData.TryGetValue(sStrategy, oSetupData) Then
                        Return False
                    Else
                        Return oSetupData.Dirty
                    End If
                End If
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(value As Boolean)
            Dim nPCRecord As Integer
            Dim oSetupData As CSetupData

            nPCRecord = PCRecord(nPeriodicity, nCompression, False)
            If nPCRecord < 0 Then Exit Property

            If Not matPCS(nPCRecord).colSetupData.TryGetValue(sStrategy, oSetupData) Then
                oSetupData = New CSetupData(sStrategy)

                matPCS(nPCRecord).colSetupData.Add(sStrategy, oSetupData)
            End If

            oSetupData.Dirty = value
        End Set
    End Property

#End Region

End Class
