' Keeps one symbol's voting signals as a collection of per-period signal sets, keyed by a CPeriod
' key built from periodicity and compression, along with a tree of child signal objects and a
' collection of aligned signals. Statistics and conversion calls turn the caller's periodicity and
' compression into that key, find the matching set, and pass the work to the set, its vote line,
' its tracks or its filters. CopyTo and Merge walk the period sets by position against another
' CVotingSignals, and Merge then pairs up the child trees. Lookup by unique ID searches the child
' tree depth first, and CompareTo orders objects by identity fields, flags, children and period
' sets in turn. Most members wrap their bodies so that exceptions accepted by
' FilterNativeException are logged with native details instead of being passed on.
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports ZenveLor.modOTError
Imports VelnoMex

'   04/09/2006
'   This class defines the trading signals representing VT Oscillator data (DATE, SYMBOL, COUNTRY, EXCHANGE, SYMBOLTYPE, ...)
'   The trading signals contain 3 sections: 1. Tracks, 2. Filters, 3. Voted signals
'   The VOTING SIGNALS are generated during a voting process and represent a combination of the TRACKS and FILTERS
'   (The secondary advantage of defining such a class is the fact that the SYMBOL and its related data (COUNTRY, EXCHANGE, ...) is only stored once,
'   so we do not have to repeat this information in each of the TRACKS or FILTERS records)
Partial Public Class CVotingSignals
    Inherits CVotingSignalsBase
    Implements IComparable

#Region "Declarations"

    '   Voting Signals Symbol information

    '   Voting Signals data, one entry per periodicity/compression

#End Region

#Region "Properties"

    ''' <summary>
    ''' Read by GetSignalsEx for lookup, by CompareTo as the fifth sort key, and by CopyTo on the
    ''' destination object to name the strategy of copied statistics. If an exception is logged, the
    ''' property returns Nothing.
    ''' </summary>
    Public Overrides ReadOnly Property UniqueID() As String
        Get
            Dim sNativeError As String = String.Empty
            Try
                UniqueID = msUniqueId
            Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
                ' The When filter runs before the stack unwinds, so Marshal.GetExceptionPointers
                ' still describes the exception being filtered. Only exceptions the filter accepts
                ' reach LogError, and the rest go on to the caller. The same pattern is repeated
                ' in the members below.
                LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
            End Try
        End Get
    End Property

    '   02/15/2011
    Friend Sub SetUniqueId(ByVal sUniqueId As String)
        ' Not wrapped and not checked: an empty or Nothing value is stored as given. Because
        ' GetSignalsEx matches IDs by plain equality, when two nodes share an ID the first one
        ' found in depth-first order wins.
        msUniqueId = sUniqueId
    End Sub

    '   02/15/2011: don't save this member 
    Public Overrides ReadOnly Property HasTracks() As Boolean
        Get
            Dim sNativeError As String = String.Empty
            Try
                ' Only read here. CompareTo uses this flag and the two below as sort keys, with
                ' False ordering before True.
                HasTracks = mbHasTracks
            Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
                LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
            End Try
        End Get
    End Property

    '   02/15/2011: don't save this member
    Public Overrides ReadOnly Property HasVote() As Boolean
        Get
            Dim sNativeError As String = String.Empty
            Try
                HasVote = mbHasVote
            Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
                LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
            End Try
        End Get
    End Property

    '   02/15/2011: don't save this member
    Public Overrides ReadOnly Property HasFilters() As Boolean
        Get
            Dim sNativeError As String = String.Empty
            Try
                HasFilters = mbHasFilters
            Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
                LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
            End Try
        End Get
    End Property

#End Region

#Region "Methods - Public - Statistics/Conversions"

    '   04/11/2006
    '   calculate statistics for a voted signals
    Public Overrides Sub CalcVotedStatistics(ByVal oDP As CNSDPBase, ByVal nNumBarsPerYear As Integer, _
                                         ByVal oSymbol As INSSymbol, ByVal oProfitData As IProfitData, _
                                         ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, _
                                         ByVal nRec As Integer, _
                                         ByVal nBegBT As Integer, ByVal nLenBT As Integer, _
                                         ByVal nBegFT As Integer, ByVal nLenFT As Integer, _
                                         ByVal bAllStrategies As Boolean, ByRef tAnalyzeSettings As TypeAnalyzeSettings)
        Dim sNativeError As String = String.Empty
        Try
            ' The period key is the only link between the caller's periodicity and compression and
            ' a stored set. A period with no set is skipped silently, so no statistics are
            ' produced and nothing is logged.
            Dim oPeriod As New CPeriod(nPeriodicity, nCompression)
            Dim oSignals As TypeSignals
            Dim sKey As String = oPeriod.Key()
            If mcolSignals.ContainsKey(sKey) Then
                oSignals = CType(mcolSignals(sKey), TypeSignals)
                ' oDP must really be a COTDPBase. The record number and the backtest and
                ' forward-test ranges go to the set unchanged, and the set computes the voted
                ' statistics itself.
                oSignals.CalcStatistics(CType(oDP, COTDPBase), nNumBarsPerYear, oSymbol, oProfitData, nRec, nBegBT, nLenBT, nBegFT, nLenFT, bAllStrategies, tAnalyzeSettings)
            End If
        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Sub

    '   05/06/2007
    '   retrieve statistics for a voted signals
    Public Overrides Sub SetVotedStatistics(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef tStats As TSTATS)
        Dim sNativeError As String = String.Empty
        Try
            Dim oPeriod As New CPeriod(nPeriodicity, nCompression)
            Dim oSignals As TypeSignals
            Dim sKey As String = oPeriod.Key()
            If mcolSignals.ContainsKey(sKey) Then
                oSignals = CType(mcolSignals(sKey), TypeSignals)
                ' Stores statistics supplied by the caller instead of computing them, so results
                ' from an earlier CalcVotedStatistics run can be put back. Unknown periods are
                ' ignored.
                oSignals.tStats = tStats
            End If
        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Sub

    '   04/11/2006
    Public Overrides Sub CalcTrackStatistics(ByVal oDP As CNSDPBase, ByVal nNumBarsPerYear As Integer, ByVal oSymbol As INSSymbol, _
                             ByVal oProfitData As IProfitData, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, _
                             ByVal nIndex As Integer, ByVal dBTEndDate As Date, _
                             ByVal nRec As Integer, ByVal nBegBT As Integer, ByVal nLenBT As Integer, _
                             ByVal nBegFT As Integer, ByVal nLenFT As Integer)
        Dim sNativeError As String = String.Empty
        Try
            Dim nSignals As Integer
            Dim oSignals As TypeSignals
            ' nIndex is a flat track index over all qualifying sets, taken in collection order. A
            ' set qualifies when its periodicity is higher, or equal with a compression at least
            ' as large. Non-qualifying sets use up no index. Example: qualifying sets with 3 and 5
            ' tracks and nIndex 4: the first set fails 4-3<0, so nIndex becomes 1 and atTracks(1)
            ' of the second set is updated.
            For nSignals = 0 To mcolSignals.Count - 1
                oSignals = CType(mcolSignals.GetByIndex(nSignals), TypeSignals)
                If oSignals.nPeriodicity > nPeriodicity Or (oSignals.nPeriodicity = nPeriodicity And oSignals.nCompression >= nCompression) Then
                    If nIndex - oSignals.nNumTracks < 0 Then
                        With oSignals.atTracks(nIndex)
                            ' Profit statistics for the track are computed over the backtest
                            ' window nBegBT/nLenBT.
                            .CalcProfitStats(CType(oDP, COTDPBase), nNumBarsPerYear, oSymbol, oProfitData, nBegBT, nLenBT)
                            .tStats.dBTEndDate = dBTEndDate
                            ' colDynamicStats keeps one statistics snapshot per backtest end date.
                            ' Removing an existing key first means that running again for the same
                            ' date replaces that entry instead of adding a second one.
                            If .colDynamicStats.ContainsKey(dBTEndDate) Then
                                .colDynamicStats.Remove(dBTEndDate)
                            End If
                            .colDynamicStats.Add(dBTEndDate, .tStats)
                        End With
                        ' Only the first matching track is touched. If nIndex runs past all
                        ' qualifying tracks, the loop ends and nothing changes.
                        Exit Sub
                    End If
                    nIndex = nIndex - oSignals.nNumTracks
                End If
            Next
        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Sub

    '   05/06/2007
    Public Overrides Sub SetTrackStatistics(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, _
                                               ByVal nIndex As Integer, ByVal dBTEndDate As Date, ByRef tSysStats As TypeSysStats)
        Dim sNativeError As String = String.Empty
        Try
            Dim nSignals As Integer
            Dim oSignals As TypeSignals
            For nSignals = 0 To mcolSignals.Count - 1
                oSignals = CType(mcolSignals.GetByIndex(nSignals), TypeSignals)
                ' Uses the same flat-index walk as CalcTrackStatistics, so both methods reach the
                ' same track for the same arguments.
                If oSignals.nPeriodicity > nPeriodicity Or (oSignals.nPeriodicity = nPeriodicity And oSignals.nCompression >= nCompression) Then
                    If nIndex - oSignals.nNumTracks < 0 Then
                        With oSignals.atTracks(nIndex)
                            ' The caller's statistics replace the track's own, and the end date is
                            ' then stamped onto them before the snapshot is filed, so the stored
                            ' copy always carries dBTEndDate.
                            .tStats = tSysStats
                            .tStats.dBTEndDate = dBTEndDate
                            If .colDynamicStats.ContainsKey(dBTEndDate) Then
                                .colDynamicStats.Remove(dBTEndDate)
                            End If
                            .colDynamicStats.Add(dBTEndDate, .tStats)
                        End With
                        Exit Sub
                    End If
                    nIndex = nIndex - oSignals.nNumTracks
                End If
            Next
        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Sub

    '   08/19/2007
    '   convert votes, tracks and filters to RADP ('To' DP is usually RADP)
    Public Overrides Sub ConvertVoteLine(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, _
        ByVal oDPFrom As CNSDPBase, ByVal oDPTo As CNSDPBase, ByVal oSymbolTo As INSSymbol, _
        ByRef tCommissions As TypeTradeCommissions, _
        ByVal bPreventCheating As Boolean, ByVal bSignalsOnly As Boolean, ByVal nToleranceBefore As Integer, ByVal nToleranceAfter As Integer)
        Dim sNativeError As String = String.Empty
        Try
            Dim oPeriod As New CPeriod(nPeriodicity, nCompression)
            Dim oSignals As TypeSignals
            Dim sKey As String = oPeriod.Key()
            ' If the period is absent the method returns quietly and nothing is converted.
            If Not mcolSignals.ContainsKey(sKey) Then Exit Sub
            oSignals = CType(mcolSignals(sKey), TypeSignals)
            ' The vote line is converted first, using the cheating guard and the bar tolerances.
            ' The set then converts its own content with the target symbol and commissions. Both
            ' steps take the same From/To providers, which must be COTDPBase instances.
            oSignals.tVoteLine.Convert(CType(oDPFrom, COTDPBase), CType(oDPTo, COTDPBase), bPreventCheating, bSignalsOnly, nToleranceBefore, nToleranceAfter)
            oSignals.Convert(CType(oDPFrom, COTDPBase), CType(oDPTo, COTDPBase), oSymbolTo, tCommissions)
        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Sub

    Public Overrides Sub ConvertTracks(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, _
        ByVal oDPFrom As CNSDPBase, ByVal oDPTo As CNSDPBase, _
        ByVal bPreventCheating As Boolean, ByVal bSignalsOnly As Boolean, ByVal nToleranceBefore As Integer, ByVal nToleranceAfter As Integer)
        Dim sNativeError As String = String.Empty
        Try
            Dim nTrack As Integer
            Dim oPeriod As New CPeriod(nPeriodicity, nCompression)
            Dim oSignals As TypeSignals
            Dim oFromDP, oToDP As COTDPBase
            Dim sKey As String = oPeriod.Key()
            ' Both providers are cast once here and reused for every matching track.
            If Not mcolSignals.ContainsKey(sKey) Then Exit Sub
            oFromDP = CType(oDPFrom, COTDPBase)
            oToDP = CType(oDPTo, COTDPBase)
            oSignals = CType(mcolSignals(sKey), TypeSignals)
            ' Tracks inside a period set can belong to other periods. Only tracks whose own
            ' periodicity and compression match exactly are converted, and the rest keep the data
            ' they had.
            For nTrack = 0 To oSignals.nNumTracks - 1
                If oSignals.atTracks(nTrack).nPeriodicity = nPeriodicity And oSignals.atTracks(nTrack).nCompression = nCompression Then
                    oSignals.atTracks(nTrack).Convert(oFromDP, oToDP, bPreventCheating, bSignalsOnly, nToleranceBefore, nToleranceAfter)
                End If
            Next
        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Sub

    Public Overrides Sub ConvertFilters(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, _
        ByVal oDPFrom As CNSDPBase, ByVal oDPTo As CNSDPBase, _
        ByVal bPreventCheating As Boolean, ByVal bPreviousBar As Boolean)
        Dim sNativeError As String = String.Empty
        Try
            Dim nFilter As Integer
            Dim oPeriod As New CPeriod(nPeriodicity, nCompression)
            Dim oSignals As TypeSignals
            Dim oFromDP, oToDP As COTDPBase
            Dim sKey As String = oPeriod.Key()
            If Not mcolSignals.ContainsKey(sKey) Then Exit Sub
            oFromDP = CType(oDPFrom, COTDPBase)
            oToDP = CType(oDPTo, COTDPBase)
            oSignals = CType(mcolSignals(sKey), TypeSignals)
            ' The voted filter is converted first, then each filter from 0 to nNumFilters-1.
            ' Unlike tracks, filters are not screened by period, and bPreviousBar takes the place
            ' of the tolerance arguments used for tracks and votes.
            oSignals.tVotedFilter.Convert(oFromDP, oToDP, bPreventCheating, bPreviousBar)
            For nFilter = 0 To oSignals.nNumFilters - 1
                oSignals.atFilters(nFilter).Convert(oFromDP, oToDP, bPreventCheating, bPreviousBar)
            Next
        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Sub

#End Region

#Region "Methods - Public CopyTo"

    '   04/15/2008: copy only IDENTIFICATION FIELDS
    '   06/04/2009: updated to support for Historical Gains calculations
    '   06/06/2009: NOTE: signals in the TRACKS SECTION will be present ONLY in case of a BACKTEST (
    Public Overrides Sub CopyTo(ByVal oDestSignals As CVotingSignalsBase, ByVal bTracks As Boolean, ByVal bVote As Boolean, ByVal bFilter As Boolean)
        Dim sNativeError As String = String.Empty
        Try
            Dim nSignals As Integer
            ' The destination must be a CVotingSignals, because its private fields are written
            ' directly.
            Dim signals As CVotingSignals = CType(oDestSignals, CVotingSignals)

            '   set CVotingSignals IDENTIFICATION FIELDS
            signals.SetSymbol(Me.msSymbol)
            signals.SetCountry(Me.msCountry)
            signals.SetExchange(Me.msExchange)
            signals.SetSymbolType(Me.mnSymbolType)
            signals.VotedPassed = Me.mbVotePassed
            ' Copying mdLastBackTestDate lets the copy carry the date of its last backtest along
            ' with the identification fields.
            signals.mdLastBackTestDate = Me.mdLastBackTestDate

            '   06/04/2009
            '   11/19/2010: htsignals is using the new member mdLastBackTestDate to decide whether or not to run another backtest (over time)
            '   each time signals match generates a new backtest is executed

            '   reset/initialize the object's array of signals
            signals.mcolSignals.Clear()

            '   set CVotingSignals data - TRACKS
            Dim oSourceSignals, oCopySignals As TypeSignals
            ' The destination collection was cleared just above, so it ends up holding exactly the
            ' source's periods under the same keys. Nothing in this method changes the
            ' destination's child tree, aligned signals or unique ID.
            For nSignals = 0 To mcolSignals.Count - 1
                oSourceSignals = CType(mcolSignals.GetByIndex(nSignals), TypeSignals)
                ' Each period gets a new set, built with the source's periodicity and compression,
                ' to receive the copy. Which sections get filled depends on bTracks, bVote and
                ' bFilter.
                oCopySignals = New TypeSignals(oSourceSignals.nPeriodicity, oSourceSignals.nCompression)

                '   copy data from the current object to the destination object
                oSourceSignals.CopyTo(oCopySignals, bTracks, bVote, bFilter)

                '   06/16/2011: 0==neutral, 8==pass-through utility buy&hold long
                If oSourceSignals.tStats.sig <> 0 And Not oSourceSignals.tStats.sig = 8 Then
                    ' For an active signal, the copied strategy becomes the destination's unique
                    ' ID when it has one; otherwise it keeps whatever the set copy brought over.
                    ' Neutral and pass-through signals always get an empty strategy.
                    If oDestSignals.UniqueID.Length > 0 Then
                        oCopySignals.tStats.sStrategy = oDestSignals.UniqueID
                    End If
                Else
                    oCopySignals.tStats.sStrategy = String.Empty
                End If

                '   add signals
                signals.mcolSignals.Add(mcolSignals.GetKey(nSignals), oCopySignals)
            Next

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Sub

#End Region

#Region "Methods - Public Merge"

    '   04/18/2008
    Public Overrides Sub Merge(ByVal oSourceSignals As CVotingSignalsBase, ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal bOverwriteEntireSection As Boolean)
        Dim sNativeError As String = String.Empty
        Try
            ' The source must be a CVotingSignals. nStartRec, nEndRec and the overwrite flag go
            ' unchanged to every set and child merge.
            Dim signals As CVotingSignals = CType(oSourceSignals, CVotingSignals)
            Dim nSignals, nTree As Integer

            '   PART 1: process signals arrays
            If Me.mcolSignals.Count <> signals.mcolSignals.Count Then Exit Sub

            '   process every date/days/...
            For nSignals = 0 To Me.mcolSignals.Count - 1

                Dim destSignals As TypeSignals
                Dim sourceSignals As TypeSignals

                ' Sets are paired by position, not by key, so both objects must list the same
                ' periods in the same order. The count check above ends the merge before anything
                ' changes if the sizes differ.
                destSignals = CType(Me.mcolSignals.GetByIndex(nSignals), TypeSignals)
                sourceSignals = CType(signals.mcolSignals.GetByIndex(nSignals), TypeSignals)

                '   04/05/2009
                destSignals.Merge(sourceSignals, nStartRec, nEndRec, bOverwriteEntireSection)
            Next

            '   PART 2: process TREE section
            If Me.maoTree.Length <> signals.maoTree.Length Then Exit Sub

            '   iterate thru the TREE section
            '   STRATEGY: merge the current signals (TREE structure) with the overall TREE
            For nTree = 0 To Me.maoTree.Length - 1
                ' The tree check runs only after the sets are merged, so a different child count
                ' leaves the sets merged but the children untouched. Each child merges
                ' recursively, with the same record range and overwrite flag.
                Me.maoTree(nTree).Merge(signals.maoTree(nTree), nStartRec, nEndRec, bOverwriteEntireSection)
            Next

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Sub

#End Region

#Region "Methods - Public - Tree Representation"

    '   05/24/2006
    ''' <summary>
    ''' Setting this value resizes the child array and keeps existing children. Shrinking drops
    ''' children from the end, and new slots hold Nothing until ChildSignals assigns them. A value
    ''' of 0 leaves an empty array.
    ''' </summary>
    Public Overrides Property NumChildSignals() As Integer
        Get
            Dim sNativeError As String = String.Empty
            Try
                ' ChildSignals and GetSignalsEx use indexes from 0 to this value minus 1.
                NumChildSignals = maoTree.Length
            Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
                LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
            End Try
        End Get
        Set(ByVal value As Integer)
            ' Example: a value of 3 runs ReDim Preserve maoTree(2), which gives three slots
            ' numbered 0 to 2.
            ReDim Preserve maoTree(value - 1)
        End Set
    End Property
    Public Overrides Property ChildSignals(ByVal nIndex As Integer) As CVotingSignalsBase
        Get
            Dim sNativeError As String = String.Empty
            Try
                ChildSignals = maoTree(nIndex)
            Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
                LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
            End Try
        End Get
        Set(ByVal oChildSignals As CVotingSignalsBase)
            ' The setter has no exception wrapper, so an index outside the current array size
            ' raises an error straight to the caller. NumChildSignals must be set first.
            maoTree(nIndex) = oChildSignals
        End Set
    End Property

#End Region

#Region "Methods - Public - Alignments"

    '   05/31/2006
    ''' <summary>
    ''' Returns the number of aligned signal sets. When there are none, the result is 0 and the
    ''' caller's array is left untouched.
    ''' </summary>
    Public Overrides Function GetAlignedSignals(ByRef aoAlignSignals() As CVotingSignalsBase) As Integer
        Dim sNativeError As String = String.Empty
        Try
            '   is the collection empty?
            If mcolAlignSignals.Count = 0 Then GetAlignedSignals = 0 : Exit Function

            '   copy elements to the array
            ReDim aoAlignSignals(mcolAlignSignals.Count - 1)
            ' The array is sized to exactly the count and filled from index 0 in the order the
            ' collection's Values enumerate. If an exception is logged, the function returns 0.
            mcolAlignSignals.Values.CopyTo(aoAlignSignals, 0)
            GetAlignedSignals = mcolAlignSignals.Count

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Function

#End Region

#Region "Methods - Public - Children Unique ID"

    '   05/31/2006: improved performance
    '   05/23/2006
    Public Overrides Function GetSignals(ByVal sUniqueId As String) As CVotingSignalsBase
        Dim sNativeError As String = String.Empty
        Try
            ' A depth of -1 is never counted down in GetSignalsEx, so the whole tree is searched.
            GetSignals = GetSignalsEx(sUniqueId, -1)
        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Function

    '   04/15/2008
    '   scan only for top level signals
    Public Overrides Function GetStrategySignals(ByVal sStrategy As String) As CVotingSignalsBase
        Dim sNativeError As String = String.Empty
        Try
            ' Depth 2 checks this object, its children and its grandchildren. The root, given 2,
            ' passes 1 to its children, which pass 0 to the grandchildren; a node given 0 checks
            ' only its own ID and stops.
            GetStrategySignals = GetSignalsEx(sStrategy, 2)
        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Function

    '   05/23/2006
    Public Overrides Function GetSignalsEx(ByVal sUniqueId As String, ByVal nMaxLevelDeep As Integer) As CVotingSignalsBase
        Dim sNativeError As String = String.Empty
        Try
            Dim signalsFound As CVotingSignalsBase
            Dim signals As CVotingSignalsBase
            Dim nTree As Integer

            '   is it the current object?
            signalsFound = Nothing
            ' A match on this node wins before any child is examined, which makes the search
            ' pre-order and depth first.
            If Me.msUniqueId = sUniqueId Then
                GetSignalsEx = Me
                Exit Function
            End If

            '   exit if not rights anymore
            If nMaxLevelDeep = 0 Then
                GetSignalsEx = Nothing
                Exit Function
            End If

            '   scan children objects
            If nMaxLevelDeep <> -1 Then nMaxLevelDeep = nMaxLevelDeep - 1
            For nTree = 0 To maoTree.Length - 1
                ' The first child subtree that returns a node ends the scan, and later siblings
                ' are not searched. If no subtree matches, the result is Nothing.
                signals = maoTree(nTree).GetSignalsEx(sUniqueId, nMaxLevelDeep)
                If Not signals Is Nothing Then
                    signalsFound = signals
                    Exit For
                End If
            Next

            GetSignalsEx = signalsFound

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Function

#End Region

#Region "Methods - IComparable Implementation"

    Public Function CompareTo(ByVal oObj As Object) As Integer Implements IComparable.CompareTo
        Dim sNativeError As String = String.Empty
        Try
            Dim nObj As Integer
            Dim nCompare As Integer
            Dim signalsToCompare As CVotingSignals

            '   is the object to compare us valid?
            If oObj Is Nothing Then CompareTo = 1 : Exit Function
            ' Nothing sorts before any instance, because this returns 1. Any other
            ' non-CVotingSignals object raises an ArgumentException inside the Try.
            If Not TypeOf oObj Is CVotingSignals Then Throw New System.ArgumentException("Invalid object type (!=CVotingSignals).", oObj.ToString)

            '   convert object to our type
            signalsToCompare = CType(oObj, CVotingSignals)

            '   init 'compare' var - the type of comparison being made
            nCompare = 0

            '   compare symbol
            nCompare = String.Compare(Me.msSymbol, signalsToCompare.Symbol)
            ' String.Compare is case-sensitive and uses the current culture, so the order of
            ' symbols, countries, exchanges and IDs can differ between cultures.
            If Not nCompare = 0 Then CompareTo = nCompare : Exit Function

            '   compare country
            nCompare = String.Compare(Me.msCountry, signalsToCompare.Country)
            If Not nCompare = 0 Then CompareTo = nCompare : Exit Function

            '   compare exchange
            nCompare = String.Compare(Me.msExchange, signalsToCompare.Exchange)
            If Not nCompare = 0 Then CompareTo = nCompare : Exit Function

            '   compare type
            nCompare = CType(Me.mnSymbolType, System.Enum).CompareTo(signalsToCompare.SymbolType)
            ' The symbol type is compared through System.Enum.CompareTo, which orders by the
            ' underlying numeric values.
            If Not nCompare = 0 Then CompareTo = nCompare : Exit Function

            '   compare UniqueID
            nCompare = String.Compare(Me.msUniqueId, signalsToCompare.UniqueID)
            If Not nCompare = 0 Then CompareTo = nCompare : Exit Function

            '   compare has tracks
            nCompare = Me.mbHasTracks.CompareTo(signalsToCompare.HasTracks)
            ' Boolean.CompareTo orders False before True, so when all earlier keys are equal an
            ' object without tracks sorts first. The vote and filter flags below work the same
            ' way.
            If Not nCompare = 0 Then CompareTo = nCompare : Exit Function

            '   compare has vote
            nCompare = Me.mbHasVote.CompareTo(signalsToCompare.HasVote)
            If Not nCompare = 0 Then CompareTo = nCompare : Exit Function

            '   compare has filters
            nCompare = Me.mbHasFilters.CompareTo(signalsToCompare.HasFilters)
            If Not nCompare = 0 Then CompareTo = nCompare : Exit Function


            '   compare child signals; first compare the length
            nCompare = Me.maoTree.GetLength(0).CompareTo(signalsToCompare.NumChildSignals)
            ' The object with fewer children sorts first. Children are compared pair by pair only
            ' when the counts are equal.
            If Not nCompare = 0 Then CompareTo = nCompare : Exit Function


            '   iterate the current object's child signals and compare them with signalsToCompare child signals
            For nObj = 0 To Me.maoTree.GetLength(0) - 1
                '   convert both child signals to CVotingSignals
                Dim masciSignals As CVotingSignals = CType(Me.maoTree(nObj), CVotingSignals)
                ' Children are compared recursively with this same method, so the whole tree takes
                ' part in the ordering. Both sides must hold CVotingSignals instances at each
                ' index.
                Dim signalsSignals As CVotingSignals = CType(signalsToCompare.ChildSignals(nObj), CVotingSignals)
                '   compare the current signals with the signals to compare
                '   (keep in mind we always compare ONLY the data stored in the mcolSignals collection)
                nCompare = masciSignals.CompareTo(signalsSignals)
                '   if different will exit the Function and deliver the right result (positive/negative)
                If Not nCompare = 0 Then CompareTo = nCompare : Exit Function
            Next


            '   compare the signals arrays
            nCompare = Me.mcolSignals.Count.CompareTo(signalsToCompare.mcolSignals.Count)
            ' Period sets are compared by count, then by key and content position by position.
            ' This gives a consistent order only when both collections list their keys in the same
            ' order.
            If Not nCompare = 0 Then CompareTo = nCompare : Exit Function

            Dim nSignals As Integer
            For nSignals = 0 To Me.mcolSignals.Count - 1
                '   compare keys
                Dim sKey As String
                sKey = CStr(Me.mcolSignals.GetKey(nSignals))
                ' String.CompareTo is also culture-sensitive, like the String.Compare calls above.
                nCompare = sKey.CompareTo(CStr(signalsToCompare.mcolSignals.GetKey(nSignals)))
                If Not nCompare = 0 Then CompareTo = nCompare : Exit Function

                '   convert the current signals to TypeSignals
                Dim masciSignals As TypeSignals
                masciSignals = CType(Me.mcolSignals.GetByIndex(nSignals), TypeSignals)

                '   compare the current signals with the signals to compare
                '   (keep in mind we always compare ONLY the data stored in the mcolSignals collection)
                nCompare = masciSignals.CompareTo(CType(signalsToCompare.mcolSignals.GetByIndex(nSignals), TypeSignals))

                '   if different will exit the Function and deliver the right result (positive/negative)
                If Not nCompare = 0 Then CompareTo = nCompare : Exit Function
            Next

            ' Zero is returned only when every identity field, flag, child and period set compares
            ' equal.
            CompareTo = 0

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            ' CompareTo is assigned only just before each exit, so a logged exception makes the
            ' function return 0 and the two objects look equal to a sorter.
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Function

#End Region

End Class
