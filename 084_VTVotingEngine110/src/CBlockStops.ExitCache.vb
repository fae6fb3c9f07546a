' Computes and caches stop exits for the stops block, checks whether market, limit, stop-market
' and stop-limit orders fill inside a bar, shows parameter and probe dialogs, upgrades stored
' strategy tables, and releases stop objects. GetStops runs PrepareStops and then ApplyStops from
' a given bar to the last bar. The exit cache is an array of slots shared by GetCachedExits,
' InitializeCache, the two ResetCachedStops overloads and Cache_CalculateExit. A slot is matched
' on the data's identity and last bar, is evicted after 15 seconds, and fills one exit per entry
' bar on demand. CheckVersion runs the table conversions in a fixed chain, and each step advances
' the INI version so the next step can run.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports ZenveLor
Imports VelnoMex
Imports VTStops110
Imports System.Runtime.InteropServices

Partial Public Class CBlockStops
    Inherits CStrategyBlockBase
    Implements IDisposable


    ''' <summary>
    ''' One configured stop with its enabled and optimize flags and per-parameter arrays. oStop is
    ''' ReadOnly, so only New sets it. A structure declared with Dim alone leaves oStop as Nothing.
    ''' </summary>
    Private Structure TypeStopInfo

        Public ReadOnly oStop As CStopBase
        Public bEnabled As Boolean
        Public bOptimize As Boolean
        ''' <summary>
        ''' Parallel arrays indexed by parameter number. DoAssistant reads afDefParam at indexes 0
        ''' to NumParameters-1, so it must have at least that many entries.
        ''' </summary>
        Public abOptimize() As Boolean
        Public afMinParam() As Single
        Public afMaxParam() As Single
        Public afIncParam() As Single
        Public afOptParam() As Single
        Public afDefParam() As Single

        Public Sub New(ByVal oStop As CStopBase)
            Me.oStop = oStop
        End Sub
    End Structure

    ''' <summary>
    ''' One exit-cache slot. The fields from sSymbol to fVolume are the key that GetCachedExits
    ''' matches, and bModelCached marks the slot as in use. atLongs and atShorts hold one exit per
    ''' entry bar, and abCalculatedLong and abCalculatedShort say which of those entries are filled.
    ''' </summary>
    Private Structure tCachedExits
        Public sModel As String
        Public sSymbol As String
        Public nPeriodicity As enuPeriodicity
        Public nCompression As Integer
        Public lNumRec As Long
        Public nEndRec As Long
        Public fOpenPrice As Single
        Public fHighPrice As Single
        Public fLowPrice As Single
        Public fClosePrice As Single
        Public fVolume As Single
        ''' <summary>
        ''' Timestamp taken in InitializeCache; ResetCachedStops(nNumSec) measures slot age from it.
        ''' </summary>
        Public dCreation As DateTime
        Public abLongFilterPass() As Boolean
        Public abShortFilterPass() As Boolean
        Public bCachedFilter As Boolean
        Public bPassAll As Boolean
        Public atLongs() As tPSTD
        Public atShorts() As tPSTD
        Public abCalculatedLong() As Boolean
        Public abCalculatedShort() As Boolean
        ''' <summary>
        ''' Set to True only by InitializeCache and to False by age-based eviction. GetCachedExits
        ''' matches and reuses slots by this flag alone.
        ''' </summary>
        Public bModelCached As Boolean

        ''' <summary>
        ''' Frees the per-bar arrays and zeroes lNumRec but leaves bModelCached as it is, so an
        ''' evicting caller must clear the flag itself. When called on matExits(i), it changes the
        ''' array element in place.
        ''' </summary>
        Public Sub Dispose()
            lNumRec = 0
            abLongFilterPass = Nothing
            abShortFilterPass = Nothing
            atLongs = Nothing
            atShorts = Nothing
            abCalculatedLong = Nothing
            abCalculatedShort = Nothing
        End Sub
    End Structure

    ''' <summary>
    ''' Entry rule settings. DoAssistant reads afDefParam(0) and afDefParam(1) as Bars and Time
    ''' Limit for range executions.
    ''' </summary>
    Friend Structure TypeEntryExecution
        Public msName As String
        Public mnExecution As enumEntryExecution
        Public mnEnterTrades As enumEnterTrades
        Public mnOptimizeBy As enuCalculationType
        Public bEnabled As Boolean
        Public bOptimize As Boolean
        Public mnNumParam As Integer
        Public abOptimize() As Boolean
        Public afMinParam() As Single
        Public afMaxParam() As Single
        Public afIncParam() As Single
        Public afOptParam() As Single
        Public afDefParam() As Single
    End Structure

    Friend Structure TypeExitExecution
        Public msName As String
        Public mnExecution As enumExitExecution
        Public mnOptimizeBy As enuCalculationType
    End Structure

    ''' <summary>
    ''' Builds stop orders for bars nRec through the last bar. It works out whether to optimize and
    ''' the optimization record boundaries, prepares the stops over those boundaries, and then
    ''' applies them, returning the orders in aoOrders.
    ''' </summary>
    Public Sub GetStops(ByVal oDP As CNSDPBase, _
                              ByVal anSig() As Integer, _
                              ByVal anLongScore() As Short, _
                              ByVal anShortScore() As Short, _
                              ByVal nRec As Integer, _
                              ByVal oSymbol As INSSymbol, _
                              ByVal tSettings As TypeAnalyzeSettings, _
                              ByVal oResult As CVotingResultBase, _
                              ByRef aoOrders() As COrderStrategy)


        ' Declared outside Try so the exception filter can receive it; whatever text sFn holds
        ' after the filter runs is appended to the logged stack trace. The filter runs before
        ' unwinding, so GetExceptionPointers still refers to the current exception.
        Dim sFn As String = String.Empty

        Try
            ' With no bars there is nothing to compute, and this also keeps oDP.NumRec - 1 below
            ' from becoming -1.
            If oDP.NumRec = 0 Then Exit Sub

            Dim bOptimize As Boolean, bModelCached As Boolean
            Dim EntryStartRec As Integer, ExitStartRec As Integer, ReEntryStartRec As Integer, EndRec As Integer
            Dim TradeDirection As enuTradeTypes

            ' The result depends on the settings, the block's settings date and the force flag,
            ' and it is passed on to PrepareStops.
            bOptimize = CStrategyBlockUtils.NeedToOptimize(tSettings, mdSettingsDate, tSettings.bForceFullOptimization)
            ' Fills the four record boundaries ByRef; they bound the passes in PrepareStops.
            Call CStrategyBlockUtils.GetOptimizationIntervals(oDP, tSettings, EntryStartRec, ExitStartRec, ReEntryStartRec, EndRec)

            ' Stops are prepared over the optimization intervals before ApplyStops uses them on
            ' the bars below.
            bModelCached = PrepareStops(oDP, oSymbol, oResult, tSettings, bOptimize, enuNeuralNetworkPass.enuAnalyze, _
                                        anSig, anLongScore, anShortScore, 1, _
                                        EntryStartRec, ExitStartRec, ReEntryStartRec, EndRec, False)

            ' The cast throws if oDP is not a COTDPBase; the Catch then takes that exception only
            ' when FilterNativeException accepts it.
            Dim oOTDP As COTDPBase = CType(oDP, COTDPBase)
            ' Applies stops from nRec to NumRec-1. For example, with 500 bars and nRec 480, orders
            ' cover bars 480 to 499.
            ApplyStops(oDP, oOTDP.ArrTBO, oOTDP.ArrClose, oOTDP.TradePeriodPC.NumBarsPerYear, tSettings.tCommissions, _
                       anLongScore, anShortScore, anSig, Nothing, 1, aoOrders, _
                       nRec, oDP.NumRec - 1, True, False, mbMechanicalExits, False)

        Catch Exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFn)
            LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sFn, False)
        End Try
    End Sub

    ''' <summary>
    ''' Shows a modal dialog listing entry, stop and re-entry parameters. Each value comes from the
    ''' stored optimization result for the data's periodicity, compression and backtest end date,
    ''' and falls back to the defaults when no result loads.
    ''' </summary>
    Public Sub DoAssistant(ByVal oDP As CNSDPBase, _
                           ByVal oResult As CVotingResultBase, _
                           ByVal tSettings As TypeAnalyzeSettings)

        Dim sFn As String = String.Empty

        Try
            Dim tStopInfo As TypeStopInfo
            Dim frm As FrmSystemAssistant
            Dim i As Integer

            Dim atExit() As Single
            Dim sEntryParamText As String
            Dim sExitParamText As String
            Dim sStopParamText As String
            Dim sName As String
            Dim sUniqueID As String
            Dim nColWidth As Integer

            sEntryParamText = ""
            sExitParamText = ""
            sStopParamText = ""
            ' Labels are padded to nColWidth + 10 = 30 characters, so "Bars" becomes 4 letters
            ' plus 26 spaces, followed by the value.
            nColWidth = 20
            sName = "Assistant for " & msUniqueID
            sUniqueID = msUniqueID

            'Prepare the entry parameters:
            If mtEntryExecution.mnExecution = enumEntryExecution.enuMarketRange Or mtEntryExecution.mnExecution = enumEntryExecution.enuLimitRange Then
                ' LoadResult fills atExit only when it returns True. Only the two range executions
                ' have entry parameters to show.
                If Not CStrategyBlockUtils.LoadResult(oResult, oDP.Periodicity, oDP.Compression, tSettings.dBTEndDate, "Entry", mtEntryExecution.msName, tSettings, atExit) Then
                    atExit = mtEntryExecution.afDefParam
                End If
                ' Requires atExit to hold at least two values, index 0 for Bars and index 1 for
                ' Time Limit.
                sEntryParamText = "Parameters (entry):" & Constants.vbNewLine & _
                                  "Bars".PadRight(nColWidth + 10, " "c) & CType(atExit.GetValue(0), String) & Constants.vbNewLine & _
                                  "Time Limit".PadRight(nColWidth + 10, " "c) & CType(atExit.GetValue(1), String) & Constants.vbNewLine
            End If
            ' Adds a blank line so the entry section is set apart from the stop text that follows.
            If Len(sEntryParamText) > 0 Then sEntryParamText &= Constants.vbNewLine

            'Prepare the stops parameters:
            For Each tStopInfo In mcolStops.Values
                ' Every stop in mcolStops gets its own heading, including stops without
                ' parameters.
                sStopParamText &= "Parameters (" & tStopInfo.oStop.Name & "):" & Constants.vbNewLine
                If tStopInfo.oStop.NumParameters > 0 Then
                    ' Only stops marked for optimization look up stored results; the others always
                    ' show their defaults.
                    If tStopInfo.bOptimize Then
                        If Not (CStrategyBlockUtils.LoadResult(oResult, oDP.Periodicity, oDP.Compression, tSettings.dBTEndDate, "Stops", tStopInfo.oStop.Name, tSettings, atExit)) Then
                            atExit = tStopInfo.afDefParam
                        End If
                    Else
                        atExit = tStopInfo.afDefParam
                    End If
                    ' Indexes atExit up to NumParameters-1, so a loaded result or default array
                    ' shorter than that raises an error, which goes to the Catch.
                    For i = 0 To tStopInfo.oStop.NumParameters - 1
                        sStopParamText &= tStopInfo.oStop.ParameterName(i).PadRight(nColWidth + 10, " "c) & CType(atExit.GetValue(i), String) & Constants.vbNewLine
                    Next i
                Else
                    sStopParamText &= TL("This stop does not have any parameters.") & Constants.vbNewLine
                End If
                sStopParamText &= Constants.vbNewLine
            Next
            ' The stop text is empty only when mcolStops is empty, so no extra blank line is added
            ' in that case.
            If Len(sStopParamText) > 0 Then sStopParamText &= Constants.vbNewLine

            'Prepare the exit parameters:
            sExitParamText = sStopParamText
            ' Re-entry shows three values: index 0 Max Reentry, index 1 Max Loss and index 2 Time
            ' Limit.
            If mtReEntryExecution.mnExecution <> enumReEntryExecution.enuNone Then
                If Not CStrategyBlockUtils.LoadResult(oResult, oDP.Periodicity, oDP.Compression, tSettings.dBTEndDate, "ReEntry", mtReEntryExecution.msName, tSettings, atExit) Then
                    atExit = mtReEntryExecution.afDefParam
                End If
                ' The re-entry text follows the stop text. With re-entry off, the dialog receives
                ' the entry and stop texts alone.
                sExitParamText &= _
                       "Parameters (re-entry):" & Constants.vbNewLine & _
                       "Max Reentry".PadRight(nColWidth + 10, " "c) & CType(atExit.GetValue(0), String) & Constants.vbNewLine & _
                       "Max Loss".PadRight(nColWidth + 10, " "c) & CType(atExit.GetValue(1), String) & Constants.vbNewLine & _
                       "Time Limit".PadRight(nColWidth + 10, " "c) & CType(atExit.GetValue(2), String) & Constants.vbNewLine
            End If
            ' The dialog receives the entry text followed by the stop text and any re-entry text,
            ' joined in that order.
            frm = New FrmSystemAssistant(sName, Nothing, sUniqueID, "", "", sEntryParamText & sExitParamText, "", False, enuSystemClass.enuSystemClassOscillator)
            ' ShowDialog blocks until the user closes the form.
            frm.ShowDialog()

        Catch Exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFn)
            LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sFn, False)
        End Try

    End Sub

    ''' <summary>
    ''' Opens the stops probe form for one bar, passing the data, the signals, a CPeriod built from
    ''' the data's periodicity and compression, and the block's execution settings and parameter
    ''' tables.
    ''' </summary>
    Public Sub DoVoteProbe(ByVal oDP As CNSDPBase, _
                           ByVal oSignals As CVotingSignalsBase, _
                           ByVal nRec As Integer)

        Dim sFn As String = String.Empty

        Try
            ' Any bar outside 0 to NumRec-1 returns silently; with 100 bars, only nRec 0 to 99
            ' opens the form.
            If nRec > oDP.NumRec - 1 Or nRec < 0 Then Exit Sub

            Dim oTrans As CPeriod
            Dim frm As frmBlockStopsProbe

            oTrans = New CPeriod(oDP.Periodicity, oDP.Compression)
            frm = New frmBlockStopsProbe(oDP, oSignals, oTrans, nRec, _
                                         mtEntryExecution, mdtEntryParameters, _
                                         mtExitExecution, _
                                         mdtStops, _
                                         mtReEntryExecution, mdtReEntryParameters)
            frm.ShowDialog()
        Catch Exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFn)
            LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sFn, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the index of a cache slot for this data and end record, or -1 when caching is off. A
    ''' match needs the same symbol, bar count, end record, periodicity and compression, and an
    ''' identical last bar. Otherwise it evicts stale slots, reuses a free slot or appends one, and
    ''' initializes it.
    ''' </summary>
    Private Function GetCachedExits(ByVal oDP As CNSDPBase, ByVal nEndRec As Integer) As Integer
        Dim i As Integer
        Dim nCache As Integer

        If Not mbCacheExits Then
            Return -1
        End If

        'Check whether one block already cached all filters of this model:
        For i = 0 To mnNumCachedExits - 1
            With matExits(i)
                If .bModelCached Then
                    If .sSymbol = oDP.Symbol And .lNumRec = oDP.NumRec And .nEndRec = nEndRec And _
                        .nPeriodicity = oDP.Periodicity And .nCompression = oDP.Compression Then
                        ' The last bar's open, high, low, close and volume are compared exactly,
                        ' so a last bar that changed since the slot was filled, such as a new
                        ' close, gets a fresh slot rather than stale exits.
                        If .fOpenPrice = oDP.Open(oDP.NumRec - 1) And .fHighPrice = oDP.High(oDP.NumRec - 1) And _
                            .fLowPrice = oDP.Low(oDP.NumRec - 1) And .fClosePrice = oDP.Close(oDP.NumRec - 1) And .fVolume = oDP.Volume(oDP.NumRec - 1) Then
                            Return i
                        End If
                    End If
                End If
            End With
        Next

        'If we get here it means this model is not cached yet. so find space for it:
        'First try removing cached models that are too old:
        ResetCachedStops(15)

        'Now find a cache to reuse for this model:
        nCache = -1
        ' Slots evicted by ResetCachedStops(15) have bModelCached cleared, so the first such slot
        ' is taken before the array grows.
        For i = 0 To mnNumCachedExits - 1
            If Not matExits(i).bModelCached Then
                nCache = i
                Exit For
            End If
        Next i
        'If no cache found create a new one:
        If nCache = -1 Then
            ' The array grows by one, and ReDim Preserve keeps the slots already stored.
            mnNumCachedExits += 1
            ReDim Preserve matExits(mnNumCachedExits - 1)
            nCache = mnNumCachedExits - 1
        End If

        'Initialize the cache:
        InitializeCache(nCache, oDP, nEndRec)

        ' The slot was just stamped with Now, so it survives eviction for at least 15 seconds.
        Return nCache
    End Function

    ''' <summary>
    ''' Sizes every per-bar array to NumRec, one entry per possible entry bar, and records the key
    ''' that GetCachedExits matches. The new Boolean arrays are all False, so every exit in the slot
    ''' is computed again on first use. It reads bar NumRec-1, so the data needs at least one bar.
    ''' </summary>
    Private Sub InitializeCache(ByVal nCache As Integer, _
                                ByVal oDP As CNSDPBase, _
                                ByVal nEndRec As Integer)

        With matExits(nCache)
            ReDim .abLongFilterPass(oDP.NumRec - 1)
            ReDim .abShortFilterPass(oDP.NumRec - 1)
            ReDim .atLongs(oDP.NumRec - 1)
            ReDim .atShorts(oDP.NumRec - 1)
            ReDim .abCalculatedLong(oDP.NumRec - 1)
            ReDim .abCalculatedShort(oDP.NumRec - 1)

            'First store the info of what is cached in this spot:
            .bCachedFilter = False
            .bModelCached = True
            .sSymbol = oDP.Symbol
            .nPeriodicity = oDP.Periodicity
            .nCompression = oDP.Compression
            .lNumRec = oDP.NumRec
            .nEndRec = nEndRec
            .fOpenPrice = oDP.Open(oDP.NumRec - 1)
            .fHighPrice = oDP.High(oDP.NumRec - 1)
            .fLowPrice = oDP.Low(oDP.NumRec - 1)
            .fClosePrice = oDP.Close(oDP.NumRec - 1)
            .fVolume = oDP.Volume(oDP.NumRec - 1)
            ' Starts the slot's lifetime; ResetCachedStops(15) frees it once 15 seconds have
            ' passed.
            .dCreation = Now
        End With
    End Sub

    ''' <summary>
    ''' Drops every slot and leaves matExits as an empty array rather than Nothing, so
    ''' mnNumCachedExits and the array length both read 0.
    ''' </summary>
    Private Sub ResetCachedStops()
        Dim i As Integer

        'Reset all filters
        For i = 0 To mnNumCachedExits - 1
            matExits(i).Dispose()
        Next
        mnNumCachedExits = 0
        ReDim matExits(-1)
    End Sub

    ''' <summary>
    ''' Frees slots older than nNumSec seconds but keeps them in the array for reuse, so the array
    ''' never shrinks here.
    ''' </summary>
    Private Sub ResetCachedStops(ByVal nNumSec As Integer)
        Dim i As Integer

        'Reset all filters
        For i = 0 To mnNumCachedExits - 1
            ' A tick is 100 ns, so 10,000,000 ticks is one second; for nNumSec = 15 the limit is
            ' 150,000,000 ticks. Math.Abs also treats a creation time in the future, after a clock
            ' change, as aged.
            If Math.Abs(Now.Ticks - matExits(i).dCreation.Ticks) > nNumSec * 10000000L Then
                ' Cleared before Dispose because Dispose does not touch the flag.
                matExits(i).bModelCached = False
                matExits(i).Dispose()
            End If
        Next
    End Sub

    ''' <summary>
    ''' With caching on, the exit for an entry bar is computed once per slot and direction and then
    ''' read back from the slot. Later calls for the same bar get the stored result, whatever nEnd,
    ''' fEntryValue or scores they pass. nEntryRec must lie within the NumRec the slot was sized
    ''' for.
    ''' </summary>
    Private Sub Cache_CalculateExit(ByVal nCache As Integer, _
                                    ByRef tPSTD As tPSTD, _
                                    ByVal oDP As CNSDPBase, _
                                    ByVal bLong As Boolean, _
                                    ByVal nEntryRec As Integer, _
                                    ByVal nEnd As Integer, _
                                    ByVal fEntryValue As Single, _
                                    ByVal anLongScore() As Short, _
                                    ByVal anShortScore() As Short)

        If mbCacheExits Then
            'Check if it is cached:
            If bLong Then
                If Not matExits(nCache).abCalculatedLong(nEntryRec) Then
                    'If not then calculate and cache it:
                    CalculateExit(nCache, matExits(nCache).atLongs(nEntryRec), oDP, bLong, nEntryRec, nEnd, fEntryValue, anLongScore, anShortScore)
                    ' Marked only after CalculateExit returns, so a call that throws leaves the
                    ' bar uncached.
                    matExits(nCache).abCalculatedLong(nEntryRec) = True
                End If
                tPSTD = matExits(nCache).atLongs(nEntryRec)
            Else
                If Not (matExits(nCache).abCalculatedShort(nEntryRec)) Then
                    'If not then calculate and cache it:
                    CalculateExit(nCache, matExits(nCache).atShorts(nEntryRec), oDP, bLong, nEntryRec, nEnd, fEntryValue, anLongScore, anShortScore)
                    matExits(nCache).abCalculatedShort(nEntryRec) = True
                End If
                tPSTD = matExits(nCache).atShorts(nEntryRec)
            End If
        Else
            ' With caching off, the exit is computed straight into the caller's tPSTD, and nCache
            ' is passed as given, possibly -1.
            CalculateExit(nCache, tPSTD, oDP, bLong, nEntryRec, nEnd, fEntryValue, anLongScore, anShortScore)
        End If

    End Sub

    ''' <summary>
    ''' A market order always fills at the bar's open.
    ''' </summary>
    Private Function CheckMarketOrder(ByVal fOpen As Single, ByRef fExecutedPrice As Single) As Boolean
        fExecutedPrice = fOpen
        Return True
    End Function

    ''' <summary>
    ''' Returns True and the fill price if a limit order fills in the bar. A gap through the limit
    ''' fills at the open; otherwise touching the limit fills at the limit. For a buy limit of 10:
    ''' open 9.8 fills at 9.8; open 10.5 with low 9.9 fills at 10; low 10.1 returns False. And binds
    ''' tighter than Or, so each side of Or is one direction.
    ''' </summary>
    Private Function CheckLimitOrder(ByVal bBuy As Boolean, _
                                           ByVal fLimit As Single, _
                                           ByVal fOpen As Single, _
                                           ByVal fHigh As Single, _
                                           ByVal fLow As Single, _
                                           ByRef fPriceExecuted As Single) As Boolean

        ' Any zero price skips every branch; the function then returns the default False and
        ' leaves fPriceExecuted unchanged.
        If fOpen = 0 Or fLow = 0 Or fHigh = 0 Then
            'Do nothing. If we are going to break something it is better not to.
        ElseIf bBuy And fOpen <= fLimit Or Not bBuy And fOpen >= fLimit Then
            fPriceExecuted = fOpen
            Return True
        ElseIf bBuy And fLow <= fLimit Or Not bBuy And fHigh >= fLimit Then
            fPriceExecuted = fLimit
            Return True
        End If

    End Function

    ''' <summary>
    ''' For a buy stop at 10: open 10.2 fills at the gap price 10.2; open 9.8 with high 10.3 fills
    ''' at 10; high 9.9 returns False. Sell stops mirror this using the low.
    ''' </summary>
    Private Function CheckStopMarketOrder(ByVal bBuy As Boolean, _
                                          ByVal fStop As Single, _
                                          ByVal fOpen As Single, _
                                          ByVal fHigh As Single, _
                                          ByVal fLow As Single, _
                                          ByRef fExecutedPrice As Single) As Boolean

        If fOpen = 0 Or fLow = 0 Or fHigh = 0 Then
            'Do nothing. If we are going to break something it is better not to.
        ElseIf bBuy And fOpen >= fStop Or Not bBuy And fOpen <= fStop Then
            fExecutedPrice = fOpen
            Return True
        ElseIf bBuy And fHigh >= fStop Or Not bBuy And fLow <= fStop Then
            fExecutedPrice = fStop
            Return True
        End If
    End Function

    ''' <summary>
    ''' Once the stop is reached at the open or during the bar, the limit is tested by
    ''' CheckLimitOrder over the whole bar. For a buy stop at 10 and limit at 10.5, a bar with open
    ''' 10.8, high 11 and low 10.6 triggers but does not fill, because both the open and the low are
    ''' above 10.5.
    ''' </summary>
    Private Function CheckStopLimitOrder(ByVal bBuy As Boolean, _
                                          ByVal fStop As Single, _
                                          ByVal fLimit As Single, _
                                          ByVal fOpen As Single, _
                                          ByVal fHigh As Single, _
                                          ByVal fLow As Single, _
                                          ByRef fExecutedPrice As Single) As Boolean

        If fOpen = 0 Or fLow = 0 Or fHigh = 0 Then
            'Do nothing. If we are going to break something it is better not to.
        ElseIf bBuy And fOpen >= fStop Or Not bBuy And fOpen <= fStop Then
            Return CheckLimitOrder(bBuy, fLimit, fOpen, fHigh, fLow, fExecutedPrice)
        ElseIf bBuy And fHigh >= fStop Or Not bBuy And fLow <= fStop Then
            Return CheckLimitOrder(bBuy, fLimit, fOpen, fHigh, fLow, fExecutedPrice)
        End If
    End Function

    ''' <summary>
    ''' Linear search that returns the first order whose nEntryRec matches. It returns Nothing when
    ''' the array is Nothing or no order matches.
    ''' </summary>
    Private Function FindOrder(ByVal aoOrders() As COrderStrategy, _
                               ByVal nEntryRec As Integer) As COrderStrategy
        If aoOrders Is Nothing Then Return Nothing

        Dim oOrder As COrderStrategy
        For Each oOrder In aoOrders
            If oOrder.nEntryRec = nEntryRec Then Return oOrder
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Each If sees the version set by the one before it, so an INI at "2004 R1" runs all five
    ''' conversions in one call. Each step saves the new version at once, so a run that stops
    ''' partway resumes at the next step. An unrecognized version or "2007 PR3I" runs nothing.
    ''' </summary>
    Private Sub CheckVersion(ByVal oIni As CIni, ByVal oConn As CADOConnection, ByVal sResultsPath As String)
        Dim sStrategyVersion As String

        'Each time a new version of OmniTrader is launched it's version is written in the INI:
        Call UpdateVersion(oIni)

        'If this INI file is of an older version of OmniTrader and the results are not, then update the INI (and optionally the results): 
        '(We don't check the version in the results file because if 2 or more are optimizing the same strategy, results will always be overwritten
        'and the last one could be an old version.
        sStrategyVersion = oIni.LoadData("General", "StrategyVersion", "")
        ' The third argument makes the comparison ignore case.
        If String.Compare(sStrategyVersion, "2004 R1", True) = 0 Then
            ConvertFrom2004R1to2004R2(oConn)
            sStrategyVersion = "2004 R2"
            oIni.SaveData("General", "StrategyVersion", sStrategyVersion)
        End If

        If String.Compare(sStrategyVersion, "2004 R2", True) = 0 Then
            ConvertFrom2004R2to2005R1(oConn, sResultsPath)
            sStrategyVersion = "2005 R1"
            oIni.SaveData("General", "StrategyVersion", sStrategyVersion)
        End If

        If String.Compare(sStrategyVersion, "2005 R1", True) = 0 Then
            ConvertFrom2004R2to2005PR4C(oConn)
            sStrategyVersion = "2005 PR4C"
            oIni.SaveData("General", "StrategyVersion", sStrategyVersion)
        End If

        If String.Compare(sStrategyVersion, "2005 PR4C", True) = 0 Then
            ConvertFrom2005PR4cTo2006PR2C(oConn)
            sStrategyVersion = "2006 PR2C"
            oIni.SaveData("General", "StrategyVersion", sStrategyVersion)
        End If

        If String.Compare(sStrategyVersion, "2006 PR2C", True) = 0 Then
            ConvertFrom2006PR2Cto2007PR3I(oConn)
            sStrategyVersion = "2007 PR3I"
            oIni.SaveData("General", "StrategyVersion", sStrategyVersion)
        End If
    End Sub

    ''' <summary>
    ''' Adds the ClosePrices BIT column to the block's _Stops table. The existence check makes a
    ''' repeat call only log and return.
    ''' </summary>
    Private Sub ConvertFrom2004R1to2004R2(ByVal oConn As VelnoMex.CADOConnection)
        Dim sSQL As String
        Dim sTable As String

        sTable = msUniqueID & "_Stops"
        If oConn.FieldExists(sTable, "ClosePrices") Then
            Log("ConvertFrom2004R1to2004R2: field ClosePrices already exists in " & sTable)
            Exit Sub
        End If

        sSQL = "ALTER TABLE [" & sTable & "] ADD [ClosePrices] BIT"
        oConn.ExecuteNonQuery(sSQL)
    End Sub

    Private Sub ConvertFrom2004R2to2005R1(ByVal oConn As VelnoMex.CADOConnection, ByVal sResultsPath As String)
        ' TimeBoundary was added as 0 entry parameter
        Dim sSQL As String
        ' Every row's Parameter index grows by 2, for example 0 to 2 and 1 to 3, freeing indexes 0
        ' and 1 for the two rows inserted below.
        sSQL = "UPDATE [" & msUniqueID & "_EntryParameters] SET Parameter = Parameter + 2"
        oConn.ExecuteNonQuery(sSQL)

        ' Minutes After Open at index 0 and Minutes Before Close at index 1 are both not
        ' optimized, with a range of 0 to 90 in steps of 10 and a default of 0.
        sSQL = "INSERT INTO [" & msUniqueID & "_EntryParameters] ([EntryRule], [Parameter], [ParameterName], [Optimize], [MinValue], [MaxValue], [Increment], [DefaultValue]) VALUES ('" & SQLFixup("TimeBoundary") & "', " & CType(0, String) & ", '" & SQLFixup("Minutes After Open") & "', " & CType(False, String) & ", " & NumericToUS(0) & ", " & NumericToUS(90) & ", " & NumericToUS(10) & ", " & NumericToUS(0) & ")"
        oConn.ExecuteNonQuery(sSQL)
        sSQL = "INSERT INTO [" & msUniqueID & "_EntryParameters] ([EntryRule], [Parameter], [ParameterName], [Optimize], [MinValue], [MaxValue], [Increment], [DefaultValue]) VALUES ('" & SQLFixup("TimeBoundary") & "', " & CType(1, String) & ", '" & SQLFixup("Minutes Before Close") & "', " & CType(False, String) & ", " & NumericToUS(0) & ", " & NumericToUS(90) & ", " & NumericToUS(10) & ", " & NumericToUS(0) & ")"
        oConn.ExecuteNonQuery(sSQL)

    End Sub

    ''' <summary>
    ''' Renames the Inactivity stop's Time Limit parameter row to ATR Periods.
    ''' </summary>
    Private Sub ConvertFrom2004R2to2005PR4C(ByVal oConn As VelnoMex.CADOConnection)
        Dim sSQL As String
        sSQL = "UPDATE [" & msUniqueID & "_Parameters] SET [ParameterName] = 'ATR Periods' Where [Stop] = 'Inactivity' And [ParameterName] = 'Time Limit'"
        oConn.ExecuteNonQuery(sSQL)
    End Sub
    ''' <summary>
    ''' Adds Cushion and ATR Periods rows to five stops. The Darvas Box Classic and Relative Minimum
    ''' stops get them only when the table already has rows for them; the other three are passed to
    ''' AddCushion and AddATR unconditionally.
    ''' </summary>
    Private Sub ConvertFrom2005PR4cTo2006PR2C(ByVal oConn As VelnoMex.CADOConnection)
        Dim sTable As String
        Dim sSQL As String
        Dim odtParams As DataTable

        sTable = SafeTableName(msUniqueID & "_Parameters")
        sSQL = "SELECT * FROM [" & sTable & "] WHERE Stop='Darvas Box Classic Stop'"
        odtParams = oConn.GetDataTable(sSQL, sTable)
        If odtParams.Rows.Count > 0 Then
            ' Darvas gets Cushion at index 0 with a maximum of 3 and ATR Periods at index 1, the
            ' order in which the stop reads its parameters.
            AddCushion(oConn, sTable, "Darvas Box Classic Stop", 0, 3)
            AddATR(oConn, sTable, "Darvas Box Classic Stop", 1)
        End If

        sSQL = "SELECT * FROM [" & sTable & "] WHERE Stop='Relative Minimum Stop'"
        odtParams = oConn.GetDataTable(sSQL, sTable)
        If odtParams.Rows.Count > 0 Then
            AddCushion(oConn, sTable, "Relative Minimum Stop", 1, 2)
            AddATR(oConn, sTable, "Relative Minimum Stop", 2)
        End If

        'Eights Stop is only good if everybody has it. 
        AddCushion(oConn, sTable, "Eights Stop", 3, 1)
        AddCushion(oConn, sTable, "Moving Average Crossover Stop", 2, 3)
        AddATR(oConn, sTable, "Moving Average Crossover Stop", 3)

        AddCushion(oConn, sTable, "Two Moving Average Stop", 3, 3)
        AddATR(oConn, sTable, "Two Moving Average Stop", 4)

    End Sub

    ''' <summary>
    ''' Inserts an optimizable Cushion row unless the stop already has a row at nIndex or a row
    ''' named Cushion. The row ranges from 0 to nMaxValue in steps of 0.5 with a default of 0; for
    ''' the Eights Stop, with a maximum of 1, the values are 0, 0.5 and 1.
    ''' </summary>
    Private Sub AddCushion(ByVal oConn As VelnoMex.CADOConnection, ByVal sOrdersTable As String, _
                           ByVal sStopName As String, ByVal nIndex As Integer, ByVal nMaxValue As Integer)
        Dim odt As DataTable
        Dim sSQL As String
        ' The parenthesized Or means any existing row at nIndex, whatever its name, also blocks
        ' the insert.
        sSQL = "SELECT * FROM [" & sOrdersTable & "] WHERE [Stop]= '" & SQLFixup(sStopName) & "' AND ([Parameter] = " & CType(nIndex, String) & " Or [ParameterName] = 'Cushion')"
        odt = oConn.GetDataTable(sSQL, sOrdersTable)

        If odt.Rows.Count = 0 Then
            'Need to add it:
            sSQL = "INSERT INTO [" & sOrdersTable & "] ([Stop], [Parameter], [ParameterName], [Optimize], [MinValue], [MaxValue], [Increment], [DefaultValue]) " & _
                    "VALUES ('" & SQLFixup(sStopName) & "', " & CType(nIndex, String) & ", '" & "Cushion" & "', " & CType(True, String) & ", " & NumericToUS(0) & ", " & NumericToUS(nMaxValue) & ", " & NumericToUS(0.5) & ", " & NumericToUS(0) & ")"
            oConn.ExecuteNonQuery(sSQL)
        End If
    End Sub
    ''' <summary>
    ''' Inserts an optimizable ATR Periods row unless the stop already has a row at nIndex or one
    ''' named ATR Periods. It ranges from 6 to 22 in steps of 4, giving 6, 10, 14, 18 and 22, with a
    ''' default of 14.
    ''' </summary>
    Private Sub AddATR(ByVal oConn As VelnoMex.CADOConnection, ByVal sOrdersTable As String, _
                          ByVal sStopName As String, ByVal nIndex As Integer)
        Dim odt As DataTable
        Dim sSQL As String
        sSQL = "SELECT * FROM [" & sOrdersTable & "] WHERE [Stop]= '" & SQLFixup(sStopName) & "' AND ([Parameter] = " & CType(nIndex, String) & " Or [ParameterName] = 'ATR Periods')"
        odt = oConn.GetDataTable(sSQL, sOrdersTable)

        If odt.Rows.Count = 0 Then
            'Need to add it:
            sSQL = "INSERT INTO [" & sOrdersTable & "] ([Stop], [Parameter], [ParameterName], [Optimize], [MinValue], [MaxValue], [Increment], [DefaultValue]) " & _
                    "VALUES ('" & SQLFixup(sStopName) & "', " & CType(nIndex, String) & ", '" & "ATR Periods" & "', " & CType(True, String) & ", " & NumericToUS(6) & ", " & NumericToUS(22) & ", " & NumericToUS(4) & ", " & NumericToUS(14) & ")"
            oConn.ExecuteNonQuery(sSQL)
        End If
    End Sub

    ''' <summary>
    ''' Adds a non-null EntryCalcOption column to the _Stops table and sets every existing row to
    ''' the HighLow option. It returns early, only logging, when the column already exists.
    ''' </summary>
    Private Sub ConvertFrom2006PR2Cto2007PR3I(ByVal oConn As VelnoMex.CADOConnection)
        Dim sSQL As String
        Dim sTable As String

        sTable = msUniqueID & "_Stops"
        If oConn.FieldExists(sTable, "EntryCalcOption") Then
            Log("ConvertFrom2004R1to2004R2: field EntryCalcOption already exists in " & sTable)
            Exit Sub
        End If

        sSQL = "ALTER TABLE [" & sTable & "] ADD [EntryCalcOption] INT NOT NULL"
        oConn.ExecuteNonQuery(sSQL)
        sSQL = "Update [" & sTable & "] Set [EntryCalcOption] = " & CType(INSStops.enuEntryCalcOptions.enuHighLow, String)
        oConn.ExecuteNonQuery(sSQL)
    End Sub

    ''' <summary>
    ''' Releases the stop objects; exceptions that the filter accepts are logged and not rethrown.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
        Dim sFn As String = String.Empty

        Try
            CleanVBAObjs()
        Catch Exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFn)
            LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sFn, False)
        End Try
    End Sub

    ''' <summary>
    ''' For Each copies each TypeStopInfo structure, but oStop is a reference, so Dispose reaches
    ''' the stop object itself. When mcolStops is Nothing, nothing is disposed.
    ''' </summary>
    Private Sub CleanVBAObjs()
        Dim oStop As TypeStopInfo

        If Not mcolStops Is Nothing Then
            For Each oStop In mcolStops.Values
                oStop.oStop.Dispose()
            Next oStop
        End If
    End Sub
End Class
