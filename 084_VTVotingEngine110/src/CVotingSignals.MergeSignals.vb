' Reads a voting-signal tree from a binary stream, keeps a keyed cache of aligned signal sets, and
' merges, cleans up and converts the per-period signal records held in the nested TypeSignals
' class. FromBinary fills symbol fields, flags, one TypeSignals per period and child nodes,
' passing the same date arrays and condition manager down to each. During a re-run,
' TypeSignals.Merge copies a record range from a freshly computed instance into an existing one:
' tracks, filters, vote line, scores, sources, then orders. CleanupSignals and RemoveOrder edit
' the vote line arrays and the order array together. Convert remaps scores and orders onto a
' different data series.
Imports System.Runtime.InteropServices
Imports System.Collections.Generic
Imports System.IO
Imports ZenveLor
Imports VTDataStoreAPI110
Imports VTIndicators110
Imports VelnoMex
Imports VTGraphs110

Partial Public Class CVotingSignals
    Inherits ZenveLor.CVotingSignalsBase
    Implements System.IComparable

    ''' <summary>
    ''' The reads must follow exactly the order the writer used. An exception is caught only when
    ''' FilterNativeException returns True; it is then logged and not rethrown, so the object can be
    ''' left partly filled. When the filter returns False, the exception propagates to the caller.
    ''' </summary>
    Public Overrides Sub FromBinary(ByVal oBin As BinaryReader, ByVal adActualDPDates() As DateTime, ByVal oConditionsMgr As CConditionManager)
        Dim sNativeErr As String = String.Empty
        Try
            Dim adOriginalDates() As DateTime
            Dim bHasFilterTracks, bHasScores As Boolean
            Dim i, nNumItems, nNumDates As Integer
            Dim nVersion As Short = oBin.ReadInt16()
            Dim oPeriod As VelnoMex.CPeriod
            Dim tSignals As TypeSignals

            'Original dates are stored as UTC
            nNumDates = oBin.ReadInt32()
            ' If nNumDates is 0, ReDim to -1 gives an empty array rather than Nothing, so the
            ' later loops and TypeSignals still receive an array.
            ReDim adOriginalDates(nNumDates - 1)
            For i = 0 To nNumDates - 1
                ' Each date is stored as an OLE Automation double. The value is first labelled
                ' UTC, then converted to local time, so later comparisons against local data dates
                ' line up.
                adOriginalDates(i) = New DateTime(DateTime.FromOADate(oBin.ReadDouble()).Ticks, DateTimeKind.Utc).ToLocalTime()
            Next

            ' These strings and flags are read positionally. Adding or reordering a field here
            ' needs the same change where the stream is written.
            msSymbol = CResultsMgr.StringFromBinary(oBin)
            msCountry = CResultsMgr.StringFromBinary(oBin)
            msExchange = CResultsMgr.StringFromBinary(oBin)
            mnSymbolType = CType(oBin.ReadInt16(), enuSymbolType)
            msUniqueId = CResultsMgr.StringFromBinary(oBin)
            mbVotePassed = oBin.ReadBoolean()
            mbHasVote = oBin.ReadBoolean()
            bHasScores = oBin.ReadBoolean()
            mbHasTracks = oBin.ReadBoolean()
            mbHasFilters = oBin.ReadBoolean()
            bHasFilterTracks = oBin.ReadBoolean()

            'Signals per periodicity/compression
            nNumItems = oBin.ReadInt32()
            ' Each entry is keyed by CPeriod.Key for its periodicity and compression.
            ' SortedList.Add throws on a duplicate key, and that exception goes through the catch
            ' filter below.
            mcolSignals = New SortedList(nNumItems)
            For i = 0 To nNumItems - 1
                ' The flags read above are passed down, so each TypeSignals knows which optional
                ' sections follow in the stream.
                tSignals = New TypeSignals(oBin, adOriginalDates, adActualDPDates, mbHasVote, mbHasTracks, mbHasFilters, bHasFilterTracks, bHasScores, oConditionsMgr)
                oPeriod = New VelnoMex.CPeriod(tSignals.nPeriodicity, tSignals.nCompression)
                mcolSignals.Add(oPeriod.Key(), tSignals)
            Next

            'Children
            nNumItems = oBin.ReadInt32()
            ' Children are read recursively through the stream constructor. They share this node's
            ' actual dates and condition manager; a count of 0 leaves an empty array.
            ReDim maoTree(nNumItems - 1)
            For i = 0 To maoTree.Length - 1
                maoTree(i) = New CVotingSignals(oBin, adActualDPDates, oConditionsMgr)
            Next
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeErr)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErr, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the lookup result and sets oAlignSignal from the cache. Unless the catch filter
    ''' handles an exception, a missing key simply gives False.
    ''' </summary>
    Public Function TryGetAlignedSignals(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nOffset As Integer, ByRef oAlignSignal As CVotingSignalsBase) As Boolean
        Dim sNativeErr As String = String.Empty
        Try
            TryGetAlignedSignals = mcolAlignSignals.TryGetValue(PCKey(nPeriodicity, nCompression, nOffset), oAlignSignal)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeErr)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErr, False)
        End Try
    End Function

    ''' <summary>
    ''' Uses the same composite key as TryGetAlignedSignals and AddAlignedSignals, so all three see
    ''' the same entries.
    ''' </summary>
    Public Function ContainsAlignedSignals(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nOffset As Integer) As Boolean
        Dim sNativeErr As String = String.Empty
        Try
            ContainsAlignedSignals = mcolAlignSignals.ContainsKey(PCKey(nPeriodicity, nCompression, nOffset))
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeErr)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErr, False)
        End Try
    End Function

    ''' <summary>
    ''' Any existing entry for the key is removed first, so adding replaces it. Passing Nothing
    ''' therefore just deletes the entry for that periodicity, compression and offset.
    ''' </summary>
    Public Sub AddAlignedSignals(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nOffset As Integer, ByVal oAlignSignals As CVotingSignalsBase)
        Dim sNativeErr As String = String.Empty
        Try
            Dim sKey As String = PCKey(nPeriodicity, nCompression, nOffset)
            If mcolAlignSignals.ContainsKey(sKey) Then
                mcolAlignSignals.Remove(sKey)
            End If
            If oAlignSignals IsNot Nothing Then
                mcolAlignSignals.Add(sKey, oAlignSignals)
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeErr)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErr, False)
        End Try
    End Sub

    ''' <summary>
    ''' The Count check only skips the Clear call when the cache is already empty.
    ''' </summary>
    Public Sub ClearAlignedSignals()
        Dim sNativeErr As String = String.Empty
        Try
            If mcolAlignSignals.Count <> 0 Then
                mcolAlignSignals.Clear()
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeErr)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErr, False)
        End Try
    End Sub

    ''' <summary>
    ''' The key is built as the offset zero-padded to five characters, then the periodicity as an
    ''' integer, then the compression. For example, offset 3, periodicity value 2 and compression 1
    ''' give "00003;2;1". An offset of -3 pads to "000-3".
    ''' </summary>
    Private Function PCKey(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nOffset As Integer) As String
        Return nOffset.ToString().PadLeft(5, "0"c) & ";" & CInt(nPeriodicity).ToString() & ";" & nCompression.ToString()
    End Function

    ''' <summary>
    ''' Plain accessor for the stored date; only the getter is wrapped in the native-exception
    ''' handler.
    ''' </summary>
    Public Property LastBackTestDate() As Date
        Get
            Dim sNativeErr As String = String.Empty
            Try
                LastBackTestDate = mdLastBackTestDate
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeErr)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErr, False)
            End Try
        End Get
        Set(ByVal value As Date)
            mdLastBackTestDate = value
        End Set
    End Property

    ''' <summary>
    ''' Holds the data series object set by callers; the getter and setter do no copying or
    ''' validation.
    ''' </summary>
    Public Property DPLastBackTest() As CNSDPBase
        Get
            Dim sNativeErr As String = String.Empty
            Try
                DPLastBackTest = moDPLastBackTest
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeErr)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErr, False)
            End Try
        End Get
        Set(ByVal value As CNSDPBase)
            moDPLastBackTest = value
        End Set
    End Property


    Partial Private Class TypeSignals
        Implements IComparable
        ''' <summary>
        ''' Together with nCompression, this gives the period that FromBinary uses to build the
        ''' SortedList key for the instance.
        ''' </summary>
        Public nPeriodicity As enuPeriodicity
        Public nCompression As Short

        Public tVoteLine As TypeTrack
        ''' <summary>
        ''' Only the first nNumTracks elements are searched by FindTrack; Merge, however, iterates
        ''' the whole source array.
        ''' </summary>
        Public atTracks() As TypeTrack
        Public nNumTracks As Short

        Public tVotedFilter As TypeFilter
        ''' <summary>
        ''' FindFilter searches the first nNumFilters elements by name, ignoring case.
        ''' </summary>
        Public atFilters() As TypeFilter
        Public nNumFilters As Short

        Public nTickCount As Integer            'transient, not persisted
        ''' <summary>
        ''' Per-record score arrays: Convert walks them record by record, and MergeScoresV1 copies
        ''' them by record range. anShortScore runs parallel to anLongScore.
        ''' </summary>
        Public anLongScore() As Short
        Public anShortScore() As Short
        ''' <summary>
        ''' Orders are held in entry order. MergeOrders and CleanupSignals compare their record
        ''' fields against record ranges, and only the first nNumOrders entries count.
        ''' </summary>
        Public aoOrders() As COrderStrategy     'transient result
        Public nNumOrders As Integer
        Public asSources() As String    'Signal source description
        Public nNumSources As Integer   'will be zero if no sources specified

        Public tStats As TSTATS


        ''' <summary>
        ''' The name strings start as empty text before FromBinary fills the rest of the fields from
        ''' the stream.
        ''' </summary>
        Public Sub New(ByVal oBinReader As BinaryReader, ByVal adOriginalDates() As DateTime, ByVal adActualDates() As DateTime,
                       ByVal bVoteLine As Boolean, ByVal bSystemTracks As Boolean, bVotedFilter As Boolean, ByVal bFilterTracks As Boolean,
                       ByVal bScores As Boolean, ByVal oConditionsMgr As CConditionManager)
            tVoteLine.sSystem = ""
            tVotedFilter.sName = ""
            tVotedFilter.sShortName = ""
            Me.FromBinary(oBinReader, adOriginalDates, adActualDates, bVoteLine, bSystemTracks, bVotedFilter, bFilterTracks, bScores, oConditionsMgr)
        End Sub
        ''' <summary>
        ''' Builds an empty signal set for one period; all arrays stay Nothing until a merge or a
        ''' load fills them.
        ''' </summary>
        Public Sub New(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
            tVoteLine.sSystem = ""
            tVotedFilter.sName = ""
            tVotedFilter.sShortName = ""
            Me.nPeriodicity = nPeriodicity
            Me.nCompression = nCompression
            Me.tStats.sig = 0
        End Sub
        ''' <summary>
        ''' Merges the source's contents for records nStartRec to nEndRec into this instance. A
        ''' source track or filter with no match here, by system name with this instance's period or
        ''' by filter name, is skipped. Orders are merged last, after the vote line, scores and
        ''' sources are brought up to date.
        ''' </summary>
        Public Sub Merge(tSourceSignals As TypeSignals, nStartRec As Integer, nEndRec As Integer, bOverwriteEntireSection As Boolean)
            Dim tTrack As TypeTrack
            Dim tFilter As TypeFilter
            Dim nSrcStartRec, nDstStartRec As Integer
            Dim nTrack As Integer

            Dim nFilter As Integer

            'First merge tracks (if present)
            If tSourceSignals.nNumTracks > 0 Then
                For Each tTrack In tSourceSignals.atTracks
                    nTrack = Me.FindTrack(tTrack.sSystem, Me.nPeriodicity, Me.nCompression)
                    If nTrack >= 0 Then
                        atTracks(nTrack).Merge(tTrack, nStartRec, nEndRec, bOverwriteEntireSection, False, 0, 0)
                    End If
                Next
            End If

            'Now merge any filters
            If tSourceSignals.nNumFilters > 0 Then
                For Each tFilter In tSourceSignals.atFilters
                    nFilter = Me.FindFilter(tFilter.sName)
                    If nFilter >= 0 Then
                        atFilters(nFilter).Merge(tFilter, nStartRec, nEndRec, bOverwriteEntireSection)
                    End If
                Next
            End If

            'now merge the vote filter
            tVotedFilter.Merge(tSourceSignals.tVotedFilter, nStartRec, nEndRec, bOverwriteEntireSection)


            'merge the signal array, no need to track source/dst adjustment as filter disposition is identical
            Me.tVoteLine.Merge(tSourceSignals.tVoteLine, nStartRec, nEndRec, bOverwriteEntireSection, True, nSrcStartRec, nDstStartRec)
            Me.MergeScoresV1(tSourceSignals, nStartRec, nEndRec)
            Me.MergeSourcesV1(tSourceSignals, nStartRec, nEndRec)

            Me.MergeOrders(tSourceSignals, nStartRec, nEndRec, bOverwriteEntireSection)

        End Sub
        ''' <summary>
        ''' Works with split source and destination start records. A negative source start with a
        ''' non-negative destination start zeroes both score arrays from the destination start to
        ''' the end. Otherwise, both arrays are copied from the source start to the end of this
        ''' instance's arrays.
        ''' </summary>
        Private Sub MergeScores(ByVal tSourceSignals As TypeSignals, ByVal nSrcStartRec As Integer, ByVal nDstStartRec As Integer)
            Dim i As Integer
            Dim nCount As Integer

            If Me.anLongScore Is Nothing Then
                Debug.Assert(False)
            Else
                ' An empty score array means scores are not kept for this period, so there is
                ' nothing to merge.
                If Me.anLongScore.Length = 0 Then
                    Return
                End If

                If nSrcStartRec < 0 Then
                    If (nDstStartRec >= 0) Then
                        'Clear out the dest section up the the end record
                        For i = nDstStartRec To Me.anShortScore.Length - 1
                            Me.anShortScore(i) = 0
                            Me.anLongScore(i) = 0
                        Next
                    End If
                Else
                    nCount = Me.anShortScore.Length - nSrcStartRec
                    Array.Copy(tSourceSignals.anShortScore, nSrcStartRec, Me.anShortScore, nSrcStartRec, nCount)
                    Array.Copy(tSourceSignals.anLongScore, nSrcStartRec, Me.anLongScore, nSrcStartRec, nCount)
                End If
            End If
        End Sub
        ''' <summary>
        ''' Allocates the source array lazily to the source's count when this instance has none. It
        ''' then either blanks the entries from nDstStartRec onward or copies the entries from
        ''' nSrcStartRec to the end, the same way MergeScores handles scores.
        ''' </summary>
        Private Sub MergeSources(ByVal tSourceSignals As TypeSignals, ByVal nSrcStartRec As Integer, ByVal nDstStartRec As Integer)
            Dim i As Integer
            Dim nCount As Integer

            If Me.nNumSources = 0 Then
                If tSourceSignals.nNumSources = 0 Then
                    Return
                Else
                    Me.nNumSources = tSourceSignals.nNumSources
                    ReDim Me.asSources(Me.nNumSources - 1)
                End If
            End If

            If nSrcStartRec < 0 Then
                If (nDstStartRec >= 0) Then
                    'Clear out the dest section up the the end record
                    For i = nDstStartRec To Me.nNumSources - 1
                        Me.asSources(i) = String.Empty
                    Next
                End If
            Else
                nCount = Me.nNumSources - nSrcStartRec
                Array.Copy(tSourceSignals.asSources, nSrcStartRec, Me.asSources, nSrcStartRec, nCount)
            End If
        End Sub
        ''' <summary>Remove all signals from VoteLine that were removed by chart filtering</summary>
        Friend Sub CleanupSignals()
            ' A signal is kept if its record falls between an order's nSigEntryRec and nExitRec
            ' inclusive. A kept signal is left unneutralized only where it sits exactly on an
            ' order's signal entry or signal exit record.
            Dim bKeepSignal As Boolean
            Dim alSigsToRemove As List(Of Integer)
            Dim alEntriesToNeutralize As List(Of Integer)
            Dim alExitsToNeutralize As List(Of Integer)
            Dim nOrder As Integer
            Dim i As Integer
            Dim nSigRec As Integer

            If Me.tVoteLine.nNumSignals = 0 Then Exit Sub

            'Loop over all signals in the main vote line track
            alSigsToRemove = New List(Of Integer)(Me.tVoteLine.nNumSignals)
            alEntriesToNeutralize = New List(Of Integer)(Me.tVoteLine.nNumSignals)
            alExitsToNeutralize = New List(Of Integer)(Me.tVoteLine.nNumSignals)

            ' Both lists start with every signal index. Indices are then taken out as matching
            ' orders are found, so whatever remains is neutralized.
            For i = 0 To Me.tVoteLine.nNumSignals - 1
                alEntriesToNeutralize.Add(i)
                alExitsToNeutralize.Add(i)
            Next

            For i = 0 To Me.tVoteLine.nNumSignals - 1
                bKeepSignal = False
                For nOrder = 0 To Me.nNumOrders - 1
                    If Me.tVoteLine.anRec(i) >= Me.aoOrders(nOrder).nSigEntryRec AndAlso Me.tVoteLine.anRec(i) <= Me.aoOrders(nOrder).nExitRec Then
                        ' List.Remove takes out the first item equal to i. Each index appears
                        ' once, so this removes exactly that signal's index.
                        If Me.tVoteLine.anRec(i) = Me.aoOrders(nOrder).nSigEntryRec Then alEntriesToNeutralize.Remove(i)
                        If Me.tVoteLine.anRec(i) = Me.aoOrders(nOrder).nSigExitRec Then alExitsToNeutralize.Remove(i)
                        bKeepSignal = True
                    End If
                Next
                If bKeepSignal = False Then
                    ' This list stores record numbers, not indices, because RemoveSignal looks
                    ' each one up by record.
                    alSigsToRemove.Add(Me.tVoteLine.anRec(i))
                End If
            Next

            'Now remove all signals and all entries/exist
            For Each nSigRec In alEntriesToNeutralize
                ' Neutralizing is done before any removal because these lists hold positions in
                ' anSig, and RemoveSignal shifts the arrays. And -8 clears the lowest three bits
                ' of the signal value.
                Me.tVoteLine.anSig(nSigRec) = Me.tVoteLine.anSig(nSigRec) And -8
            Next
            For Each nSigRec In alExitsToNeutralize
                ' And -497 clears bits 4 through 8, since 496 is 256+128+64+32+16.
                Me.tVoteLine.anSig(nSigRec) = Me.tVoteLine.anSig(nSigRec) And -497
            Next
            For Each nSigRec In alSigsToRemove
                RemoveSignal(nSigRec)
            Next
        End Sub
        ''' <summary>
        ''' FindOrder gives the order's index or a negative value. Signals on records strictly
        ''' between nEntryRec and nSigExitRec are removed before the order itself.
        ''' </summary>
        Friend Sub RemoveOrder(ByVal oOrder As COrderStrategy)
            Dim i As Integer
            Dim nOrder As Integer
            nOrder = Me.FindOrder(oOrder)

            If nOrder < 0 Then Exit Sub         'order not in array
            If nOrder >= Me.nNumOrders Then Exit Sub    'nOrder should never be bigger than the number of elements

            'Remove all signals associated with the order entry/exit
            For i = Me.aoOrders(nOrder).nEntryRec + 1 To Me.aoOrders(nOrder).nSigExitRec - 1
                ' RemoveSignal ignores records that have no signal, so looping over every record
                ' in the range is harmless.
                Me.RemoveSignal(i)
            Next

            'Remove the element from the orders array
            If nOrder < Me.nNumOrders - 1 Then
                ' The tail is shifted left by one. For example, with 4 orders and nOrder 1,
                ' elements 2 and 3 move to 1 and 2.
                Array.Copy(Me.aoOrders, nOrder + 1, Me.aoOrders, nOrder, Me.nNumOrders - nOrder - 1)
            End If

            'Adjust the array size
            Me.nNumOrders -= 1
            ' Shrinking to a count of 0 gives ReDim to -1, which leaves an empty array.
            ReDim Preserve Me.aoOrders(Me.nNumOrders - 1)

        End Sub
        Friend Sub RemoveSignal(ByVal nSigRec As Integer)
            Dim nSig As Integer

            'Use the sorted signal array to find the correct index
            nSig = Array.BinarySearch(Me.tVoteLine.anRec, nSigRec)
            If nSig < 0 Then Exit Sub       'record isn't in the signal array

            If nSig >= Me.tVoteLine.nNumSignals Then
                Debug.Assert(False) : Exit Sub          'we should never remove anything bigger than the maximum number
            End If

            ' anRec, anSig and asSources are shifted together, so they stay aligned by signal
            ' index.
            If nSig < Me.tVoteLine.nNumSignals - 1 Then
                Array.Copy(Me.tVoteLine.anRec, nSig + 1, Me.tVoteLine.anRec, nSig, Me.tVoteLine.nNumSignals - nSig - 1)
                Array.Copy(Me.tVoteLine.anSig, nSig + 1, Me.tVoteLine.anSig, nSig, Me.tVoteLine.nNumSignals - nSig - 1)
                If Me.nNumSources > 0 Then
                    Array.Copy(Me.asSources, nSig + 1, Me.asSources, nSig, Me.tVoteLine.nNumSignals - nSig - 1)
                End If
            End If

            'Now reduce them all
            Me.tVoteLine.nNumSignals -= 1
            ReDim Preserve Me.tVoteLine.anRec(Me.tVoteLine.nNumSignals - 1)
            ReDim Preserve Me.tVoteLine.anSig(Me.tVoteLine.nNumSignals - 1)
            If Me.nNumSources > 0 Then
                ' The source count is re-pinned to the signal count so that later shifts use the
                ' same length.
                Me.nNumSources = Me.tVoteLine.nNumSignals
                ReDim Preserve Me.asSources(Me.nNumSources - 1)
            End If
        End Sub
        'Prior to 11.1, if there were no changes to the data range since the
        'strategy was run, all signals in the date range would have been
        'copied across (and no new ones executed)
        Private Sub MergeScoresV1(ByVal tSourceSignals As TypeSignals, ByVal nStartRec As Integer, ByVal nEndRec As Integer)
            ' nCount is the inclusive record span. For example, nStartRec 10 and nEndRec 19 copy
            ' 10 entries at indices 10 to 19.
            Dim nCount As Integer = nEndRec - nStartRec + 1

            If nCount <= 0 Then Exit Sub

            'First make sure we have an array in the target...if the source array is empty, then just return.
            If tSourceSignals.anLongScore Is Nothing OrElse tSourceSignals.anLongScore.Length = 0 Then
                ' A source without scores empties this instance's scores too, so the result does
                ' not keep stale values.
                ReDim anLongScore(-1)
                ReDim anShortScore(-1)
                Exit Sub
            End If

            ' The destination is reallocated only when its length differs from the source's, so it
            ' can hold every record being copied at the same index.
            If anLongScore Is Nothing OrElse anLongScore.Length <> tSourceSignals.anLongScore.Length Then
                ReDim anLongScore(tSourceSignals.anLongScore.Length - 1)
            End If
            If anShortScore Is Nothing OrElse anShortScore.Length <> tSourceSignals.anLongScore.Length Then
                ReDim anShortScore(tSourceSignals.anShortScore.Length - 1)
            End If

            Array.Copy(tSourceSignals.anLongScore, nStartRec, anLongScore, nStartRec, nCount)
            Array.Copy(tSourceSignals.anShortScore, nStartRec, anShortScore, nStartRec, nCount)
        End Sub
        ''' <summary>
        ''' Same range copy as MergeScoresV1: the source array's length decides the destination
        ''' length, and an empty source empties this instance's array.
        ''' </summary>
        Private Sub MergeSourcesV1(ByVal tSourceSignals As TypeSignals, ByVal nStartRec As Integer, ByVal nEndRec As Integer)
            Dim nCount As Integer = nEndRec - nStartRec + 1

            If nCount <= 0 Then Exit Sub

            'First make sure we have an array in the target...if the source array is empty, then just return.
            If tSourceSignals.asSources Is Nothing OrElse tSourceSignals.asSources.Length = 0 Then
                ReDim asSources(-1)
                Exit Sub
            End If

            If asSources Is Nothing OrElse asSources.Length <> tSourceSignals.asSources.Length Then
                ReDim asSources(tSourceSignals.asSources.Length - 1)
            End If

            Array.Copy(tSourceSignals.asSources, nStartRec, asSources, nStartRec, nCount)
        End Sub
        ''' <summary>
        ''' Keeps this instance's orders up to the first one whose signal entry is at or after
        ''' nStartRec, then appends the source orders from the first qualifying one. For example,
        ''' destination entries at 5, 20 and 40 with nStartRec 15 keep order 0. If order 0 exits at
        ''' 12 and the source entries are 5, 18 and 30, the result is the destination's order 0
        ''' followed by the source's orders at 18 and 30.
        ''' </summary>
        Private Sub MergeOrders(ByVal tSourceSignals As TypeSignals, ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal bOverwriteEntireSection As Boolean)
            Dim asesOrders() As COrderStrategy
            Dim nCount As Integer
            Dim nDstLimitOrder As Integer
            Dim nSrcStartOrder As Integer = -1
            Dim nDstStartOrder As Integer = -1
            Dim nOrder As Integer

            'Find first order to be copied from destination matching an order in the source after the start date
            For nOrder = 0 To Me.nNumOrders - 1
                If Me.aoOrders(nOrder).nSigEntryRec >= nStartRec Then
                    nDstStartOrder = nOrder
                    Exit For
                End If
            Next
            If nDstStartOrder < 0 Then
                'For copy purposes, consider this the point just past the last record
                nDstLimitOrder = Me.nNumOrders
            Else
                nDstLimitOrder = nDstStartOrder
            End If

            For nOrder = 0 To tSourceSignals.nNumOrders - 1
                If tSourceSignals.aoOrders(nOrder).nSigEntryRec >= nStartRec Then
                    ' A source order only qualifies if it enters at or after the exit of the last
                    ' destination order being kept, so kept and merged trades do not overlap.
                    If nDstLimitOrder <= 0 OrElse tSourceSignals.aoOrders(nOrder).nSigEntryRec >= Me.aoOrders(nDstLimitOrder - 1).nExitRec Then
                        nSrcStartOrder = nOrder
                        Exit For
                    End If
                End If
            Next


            If nSrcStartOrder < 0 Then
                'There is no source order to merge...if we have a destination order to clear, then keep going
                'otherwise, just jump out and don't do anything
                If nDstStartOrder >= 0 Then
                    ' No replacement exists, so the destination is cut back to the orders that
                    ' began before nStartRec.
                    Me.nNumOrders = nDstStartOrder
                    ReDim Preserve Me.aoOrders(nNumOrders - 1)
                Else
                    Exit Sub
                End If
            Else
                'If we're not reexecuting the entire order set, then make sure we can dump this guy
                If nDstStartOrder < 0 Then
                    ' When no destination order starts in the range and the last one is still open
                    ' at end of data, the merge is abandoned and that open trade is kept.
                    If nNumOrders > 0 AndAlso Me.aoOrders(nNumOrders - 1).nExitExecution = enuStops.enuStopEndOfData Then
                        Exit Sub
                    Else
                        nDstStartOrder = nNumOrders
                    End If
                End If

                nCount = tSourceSignals.nNumOrders - nSrcStartOrder
                ' Array.Clone is shallow, so the order objects themselves are shared with the
                ' source instance.
                asesOrders = tSourceSignals.aoOrders.Clone

                'Resize the array if needed...note we always assume that entire array will be written out
                If nDstStartOrder + nCount <> Me.nNumOrders Then
                    Me.nNumOrders = nDstStartOrder + nCount
                    ReDim Preserve Me.aoOrders(Me.nNumOrders - 1)
                End If

                If nCount > 0 Then
                    Array.Copy(asesOrders, nSrcStartOrder, Me.aoOrders, nDstStartOrder, nCount)
                End If
            End If


        End Sub

        Public Function FindTrack(ByVal sName As String, ByVal nPeriodicity As enuPeriodicity, nCompression As Short) As Integer
            Dim nTrack As Integer

            For nTrack = 0 To Me.nNumTracks - 1
                'Need to add extra checks for periodicity/compression when we change over to multiple periodicity trading
                If Me.atTracks(nTrack).sSystem = sName And Me.atTracks(nTrack).nPeriodicity = nPeriodicity And _
                          Me.atTracks(nTrack).nCompression = nCompression Then Return nTrack
            Next

            Return -1
        End Function
        Public Function FindFilter(ByVal sName As String) As Integer
            Dim nFilter As Integer

            For nFilter = 0 To Me.nNumFilters - 1
                'Need to add extra checks for periodicity/compression when we change over to multiple periodicity trading
                If String.Compare(Me.atFilters(nFilter).sName, sName, True) = 0 Then Return nFilter
            Next

            Return -1
        End Function
        ''' <summary>
        ''' Rebuilds the scores and orders for the record layout of oDPTo. Each score array is
        ''' remapped with CStrategyBlockUtils.ConvertRecord, and each order through ConvertOrder.
        ''' Profit data for the target is loaded at most once, and only when an open order has to be
        ''' rebuilt.
        ''' </summary>
        Public Sub Convert(oDPFrom As COTDPBase, oDPTo As COTDPBase, oSymbolTo As INSSymbol, tCommissions As TypeTradeCommissions)
            Dim anScoresTo() As Short
            Dim aoOrdersTo() As COrderStrategy
            Dim bProfitDataLoaded As Boolean
            Dim nDstNumRecs As Integer
            Dim nDstRec As Integer
            Dim nDstStartRec As Integer
            Dim nDstEndRec As Integer
            Dim nRec As Integer
            Dim nNumOrdersTo As Integer
            Dim oNewOrder As COrderStrategy
            Dim nOrder As Integer
            Dim bPartialConversion As Boolean
            Dim tProfit As VelnoMex.modProfit.TypeProfit
            Dim oPD As VelnoMex.CProfitData = Nothing

            nDstNumRecs = oDPTo.NumRec

            ReDim anScoresTo(nDstNumRecs - 1)
            ReDim aoOrdersTo(nDstNumRecs - 1)

            'Compare the initial data range with the new data range
            bPartialConversion = oDPFrom.Periodicity = oDPTo.Periodicity AndAlso oDPFrom.Compression = oDPTo.Compression AndAlso String.Compare(oDPFrom.Symbol, oDPTo.Symbol, True) = 0

            If anLongScore IsNot Nothing Then
                nDstStartRec = -1
                For nRec = 0 To Me.anLongScore.Length - 1
                    If anLongScore(nRec) <> 0 Then
                        'No need to look for first rec back off as we've already done that as part of the enumeration
                        nDstEndRec = CStrategyBlockUtils.ConvertRecord(oDPFrom, oDPTo, nRec, bPartialConversion, True)
                        If nDstEndRec >= 0 Then
                            For nDstRec = nDstStartRec + 1 To nDstEndRec
                                anScoresTo(nDstRec) = Me.anLongScore(nRec)
                            Next
                        End If

                        nDstStartRec = nDstEndRec
                    End If
                Next
            End If
            ' Replaced even when the old array was Nothing, so both score arrays end up sized to
            ' the destination record count.
            Me.anLongScore = anScoresTo

            ReDim anScoresTo(nDstNumRecs - 1)
            If anShortScore IsNot Nothing Then
                nDstStartRec = -1
                For nRec = 0 To Me.anShortScore.Length - 1
                    If anShortScore(nRec) <> 0 Then
                        'No need to look for first rec back off as we've already done that as part of the enumeration
                        nDstEndRec = CStrategyBlockUtils.ConvertRecord(oDPFrom, oDPTo, nRec, bPartialConversion, True)
                        If nDstEndRec >= 0 Then
                            For nDstRec = nDstStartRec + 1 To nDstEndRec
                                anScoresTo(nDstRec) = Me.anShortScore(nRec)
                            Next
                        End If

                        nDstStartRec = nDstEndRec
                    End If
                Next
            End If
            Me.anShortScore = anScoresTo

            For nOrder = 0 To Me.nNumOrders - 1
                ' Each successful conversion occupies the next slot, so the order count grows only
                ' when an order is actually produced.
                If Me.ConvertOrder(oDPFrom, oDPTo, bPartialConversion, Me.aoOrders(nOrder), aoOrdersTo(nNumOrdersTo)) Then
                    nNumOrdersTo += 1

                ElseIf Me.aoOrders(nOrder).nEntryRec = oDPFrom.NumRec - 1 And Me.aoOrders(nOrder).nExitRec = 0 Then
                    If Not bProfitDataLoaded Then
                        oPD = CProfitData.GetProfitData(oSymbolTo, oDPTo)
                        bProfitDataLoaded = True
                    End If

                    oNewOrder = aoOrdersTo(nNumOrdersTo)
                    With oNewOrder
                        .fEntryValue = oDPTo.Open(.nEntryRec)
                        oPD.SetExchangeRate(.nEntryRec, .fEntryValue)
                        .fEntryExchangeRate = oPD.ExchangeRate
                        .fMargin = oPD.Margin

                        'Now for an open position, initialize the exit with the current close value...we need a profit estimate until the next bar opens
                        'if the next bar is actually an exit, it will be reset to the open below
                        .nSigExitRec = oDPTo.NumRec - 1
                        .dSigExitDate = oDPTo.Date(.nSigExitRec)
                        .nExitRec = oDPTo.NumRec - 1
                        .nExitExecution = enuStops.enuStopEndOfData
                        .fExitValue = oDPTo.Close(oDPTo.NumRec - 1)
                        oPD.SetExchangeRate(.nExitRec, .fExitValue)
                        .fExitExchangeRate = oPD.ExchangeRate
                    End With
                    ' The profit is recalculated with the target's bars per year, its profit data
                    ' and the given commissions, after both exit and exchange rates are set.
                    tProfit.Calculate(oDPTo.ArrTBO, oDPTo.TradePeriodPC.NumBarsPerYear, oPD, tCommissions, aoOrdersTo(nNumOrdersTo))

                    nNumOrdersTo += 1
                End If
            Next

            ' The working array was sized to the record count and is trimmed here to the orders
            ' actually produced; with none, it is empty.
            ReDim Preserve aoOrdersTo(nNumOrdersTo - 1)


            Me.aoOrders = aoOrdersTo
            Me.nNumOrders = nNumOrdersTo

        End Sub
    End Class

End Class
