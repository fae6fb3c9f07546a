' Builds and writes one block's voting signals: a TypeSignals record per timeframe, kept in a
' sorted list keyed by period, plus an array of child signal sets. Every setter goes through
' GetTimeframe, which creates the timeframe entry on first use, so a vote line, voted filter or
' filter track can be set in any order for a new period. ToBinary writes the version, the series
' dates, the identification and the effective section flags, then each timeframe, and then
' recurses into each child; a reader must consume fields in that same order. Exceptions that the
' error module's filter accepts are logged and swallowed, and any others propagate to the caller.
Imports System.IO
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex
Imports VTDataStoreAPI110

''' <summary>
''' The constructors, the vote line and filter setters and the binary writer of the signals tree:
''' the parts of CVotingSignals that CVotingSignalsBase asks for and the other files do not hold.
''' </summary>
Partial Public Class CVotingSignals

    ''' <summary>
    ''' An empty set of signals for one block: the flags tell which sections the block fills, and
    ''' nNumChildSignals sizes the child slots that the children's signals go into.
    ''' </summary>
    Public Sub New(ByVal sUniqueId As String, ByVal bHasVote As Boolean, ByVal bHasTracks As Boolean, ByVal bHasFilters As Boolean, ByVal nNumChildSignals As Integer)
        msUniqueId = sUniqueId
        mbHasVote = bHasVote
        mbHasTracks = bHasTracks
        mbHasFilters = bHasFilters
        ' Symbol, country and exchange start empty so that ToBinary has a string to write for each
        ' even when they are never set.
        msSymbol = String.Empty
        msCountry = String.Empty
        msExchange = String.Empty
        ' Keyed by CPeriod.Key; because this is a SortedList, ToBinary writes the timeframes in
        ' key order rather than in the order they were added.
        mcolSignals = New SortedList
        mcolAlignSignals = New SortedDictionary(Of String, CVotingSignalsBase)
        ' With nNumChildSignals = 0 this gives an empty array (upper bound -1). Each slot starts
        ' as Nothing, and ToBinary calls ToBinary on every slot, so each one needs a child before
        ' writing.
        ReDim maoTree(nNumChildSignals - 1)
    End Sub

    ''' <summary>
    ''' Reads a tree written by ToBinary; adActualDPDates are the dates of the series the records
    ''' are mapped onto.
    ''' </summary>
    Public Sub New(ByVal oBin As BinaryReader, ByVal adActualDPDates() As DateTime, ByVal oConditionsMgr As CConditionManager)
        ' The containers are set up as in the other constructor before the stream is read into
        ' this instance.
        mcolSignals = New SortedList
        mcolAlignSignals = New SortedDictionary(Of String, CVotingSignalsBase)
        maoTree = New CVotingSignalsBase() {}
        FromBinary(oBin, adActualDPDates, oConditionsMgr)
    End Sub

    ''' <summary>
    ''' Returns the stored entry for the period, adding a new one on first request. Because
    ''' TypeSignals is a class, callers that assign to the returned object change the entry held in
    ''' mcolSignals.
    ''' </summary>
    Private Function GetTimeframe(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As TypeSignals
        Dim sKey As String = New CPeriod(nPeriodicity, nCompression).Key
        If Not mcolSignals.ContainsKey(sKey) Then mcolSignals.Add(sKey, New TypeSignals(nPeriodicity, nCompression))
        Return CType(mcolSignals(sKey), TypeSignals)
    End Function

    ''' <summary>A score line of nNumRec records: the given one, or zeros.</summary>
    Private Shared Function ScoreLine(ByVal anScore() As Short, ByVal nNumRec As Integer) As Short()
        ' Math.Max guards a negative count: with nNumRec = 0 or less, anLine is empty. The copy
        ' stops at the shorter of the two arrays. For example, a 2-entry score with nNumRec = 4
        ' gives {a, b, 0, 0}, while a 5-entry score with nNumRec = 3 keeps only the first 3
        ' entries.
        Dim anLine(Math.Max(nNumRec, 0) - 1) As Short
        If anScore IsNot Nothing Then Array.Copy(anScore, anLine, Math.Min(anScore.Length, anLine.Length))
        Return anLine
    End Function

    Public Overrides Sub SetVoteLine(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nNumRec As Integer, ByVal nNumSignals As Integer, Optional ByRef anSig() As Integer = Nothing, Optional ByRef anRec() As Integer = Nothing, Optional ByRef anLongScore() As Short = Nothing, Optional ByRef anShortScore() As Short = Nothing)
        Dim sNativeError As String = String.Empty
        Try
            Dim tSignal As TypeSignals = GetTimeframe(nPeriodicity, nCompression)
            ' Replaces any earlier vote line of this timeframe. The new line records the current
            ' mbVotePassed, so setting that flag after this call does not change the stored line.
            tSignal.tVoteLine = New TypeTrack(msUniqueId, mbVotePassed, False, nPeriodicity, nCompression, nNumSignals, anSig, anRec, 0)
            tSignal.anLongScore = ScoreLine(anLongScore, nNumRec)
            tSignal.anShortScore = ScoreLine(anShortScore, nNumRec)
            ' The source count is reset, so a replaced vote line does not carry over the earlier
            ' count; asSources itself is left as it was.
            tSignal.nNumSources = 0
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub

    ''' <summary>
    ''' The vote line from an array indexed by record: the non-zero entries from nStartRec through
    ''' nStartRec + nNumRec - 1 become its signals.
    ''' </summary>
    Public Overrides Sub SetVoteLineRange(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByRef anSig() As Integer, ByRef anLongScore() As Short, ByRef anShortScore() As Short)
        Dim sNativeError As String = String.Empty
        Try
            Dim tSignal As TypeSignals = GetTimeframe(nPeriodicity, nCompression)
            ' This TypeTrack overload takes the start record and the record count instead of the
            ' signal and record arrays.
            tSignal.tVoteLine = New TypeTrack(msUniqueId, mbVotePassed, False, nPeriodicity, nCompression, nStartRec, nNumRec, anSig, 0)
            ' The score lines are sized to cover record numbers up to the end of the range, and
            ' they are copied from index 0. For example, nStartRec = 10 and nNumRec = 5 give 15
            ' entries, of which 10 to 14 are the range, so the score arrays are expected to be
            ' indexed by record.
            tSignal.anLongScore = ScoreLine(anLongScore, nStartRec + nNumRec)
            tSignal.anShortScore = ScoreLine(anShortScore, nStartRec + nNumRec)
            tSignal.nNumSources = 0
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub

    Public Overrides Sub SetVotedFilter(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nNumRec As Integer, ByRef abLong() As Boolean, ByRef abShort() As Boolean)
        Dim sNativeError As String = String.Empty
        Try
            ' The voted filter takes the block's unique id as both its name and its short name,
            ' and it replaces the previous voted filter of this timeframe.
            GetTimeframe(nPeriodicity, nCompression).tVotedFilter = New TypeFilter(msUniqueId, msUniqueId, nNumRec, abLong, abShort)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub

    ''' <summary>Adds a filter track, or replaces the one of the same name.</summary>
    Public Overrides Sub AddFilter(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sName As String, ByVal sShortName As String, ByVal nNumRec As Integer, ByRef abLong() As Boolean, ByRef abShort() As Boolean)
        Dim sNativeError As String = String.Empty
        Try
            Dim tSignal As TypeSignals = GetTimeframe(nPeriodicity, nCompression)
            Dim nFilter As Integer = tSignal.FindFilter(sName)
            ' A negative result from FindFilter means the name is new. The array then grows by one
            ' and the new last slot is used; for example, 2 filters plus a new name give
            ' nNumFilters = 3 and index 2. nNumFilters is a Short, so the count cannot pass
            ' Short.MaxValue.
            If nFilter < 0 Then
                tSignal.nNumFilters += 1S
                ReDim Preserve tSignal.atFilters(tSignal.nNumFilters - 1)
                nFilter = tSignal.nNumFilters - 1
            End If
            tSignal.atFilters(nFilter) = New TypeFilter(sName, sShortName, nNumRec, abLong, abShort)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the tree in the layout FromBinary reads: the series' dates (UTC), the identification
    ''' and section flags, each timeframe, then each child. A section is written where its flag is
    ''' asked for and the block has it.
    ''' </summary>
    Public Overrides Sub ToBinary(ByVal oBin As BinaryWriter, ByVal oDP As CNSDPBase, ByVal bVoteLine As Boolean, ByVal bSystemTracks As Boolean, ByVal bVotedFilter As Boolean, ByVal bFilterTracks As Boolean, ByVal bScores As Boolean, ByVal nVersion As Short, ByVal oConditionsMgr As CConditionManager)
        Dim sNativeError As String = String.Empty
        Try
            Dim i As Integer
            ' A section is written only where the caller asks for it and the block has it. The
            ' effective flags, not the requested ones, go into the stream.
            Dim bVote As Boolean = bVoteLine And mbHasVote
            Dim bTracks As Boolean = bSystemTracks And mbHasTracks
            Dim bFilter As Boolean = bVotedFilter And mbHasFilters

            ' The version comes first, followed by the record count and one date per record of
            ' oDP.
            oBin.Write(nVersion)
            oBin.Write(oDP.NumRec)
            For i = 0 To oDP.NumRec - 1
                ' Each date is marked Local, converted to UTC and written as an OLE Automation
                ' double.
                oBin.Write(DateTime.SpecifyKind(oDP.Date(i), DateTimeKind.Local).ToUniversalTime().ToOADate())
            Next

            CResultsMgr.StringToBinary(msSymbol, oBin)
            CResultsMgr.StringToBinary(msCountry, oBin)
            CResultsMgr.StringToBinary(msExchange, oBin)
            ' The symbol type is written as a 16-bit value.
            oBin.Write(CShort(mnSymbolType))
            CResultsMgr.StringToBinary(msUniqueId, oBin)
            oBin.Write(mbVotePassed)
            oBin.Write(bVote)
            oBin.Write(bScores)
            oBin.Write(bTracks)
            oBin.Write(bFilter)
            oBin.Write(bFilterTracks)

            ' The timeframe count is written before the records, so a reader knows how many to
            ' read. Each record receives the effective flags.
            oBin.Write(mcolSignals.Count)
            For i = 0 To mcolSignals.Count - 1
                CType(mcolSignals.GetByIndex(i), TypeSignals).ToBinary(oBin, oDP, bVote, bTracks, bFilter, bFilterTracks, bScores, oConditionsMgr)
            Next

            ' The children receive the caller's original flags, not the ANDed ones, so each child
            ' applies its own mbHas flags. The child count is written even when it is zero.
            oBin.Write(maoTree.Length)
            For i = 0 To maoTree.Length - 1
                maoTree(i).ToBinary(oBin, oDP, bVoteLine, bSystemTracks, bVotedFilter, bFilterTracks, bScores, nVersion, oConditionsMgr)
            Next
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub

    Partial Private Class TypeSignals

        ''' <summary>Copies the chosen sections into oCopy (arrays copied, not shared).</summary>
        Public Sub CopyTo(ByVal oCopy As TypeSignals, ByVal bTracks As Boolean, ByVal bVote As Boolean, ByVal bFilter As Boolean)
            Dim i As Integer
            oCopy.nTickCount = nTickCount
            ' Tick count and stats are always copied, whichever sections are chosen.
            oCopy.tStats = tStats
            If bVote Then
                ' A period that holds only tracks (a systems block's) has no vote line yet.
                If tVoteLine.anSig IsNot Nothing Then tVoteLine.CopyTo(oCopy.tVoteLine)
                ' Each array is cloned only when it exists. Otherwise oCopy keeps whatever it
                ' already held for that field.
                If anLongScore IsNot Nothing Then oCopy.anLongScore = CType(anLongScore.Clone(), Short())
                If anShortScore IsNot Nothing Then oCopy.anShortScore = CType(anShortScore.Clone(), Short())
                oCopy.nNumOrders = nNumOrders
                If aoOrders IsNot Nothing Then oCopy.aoOrders = CType(aoOrders.Clone(), COrderStrategy())
                oCopy.nNumSources = nNumSources
                If asSources IsNot Nothing Then oCopy.asSources = CType(asSources.Clone(), String())
            End If
            If bTracks Then
                oCopy.nNumTracks = nNumTracks
                ' With nNumTracks = 0 this makes oCopy's track array empty. Each track is then
                ' copied into its new slot through TypeTrack.CopyTo.
                ReDim oCopy.atTracks(nNumTracks - 1)
                For i = 0 To nNumTracks - 1
                    atTracks(i).CopyTo(oCopy.atTracks(i))
                Next
            End If
            If bFilter Then
                ' The voted filter is rebuilt only when the source has long flags; otherwise oCopy
                ' keeps its current voted filter.
                If tVotedFilter.abLongs IsNot Nothing Then oCopy.tVotedFilter = New TypeFilter(tVotedFilter.sName, tVotedFilter.sShortName, tVotedFilter.nNumRec, tVotedFilter.abLongs, tVotedFilter.abShorts)
                oCopy.nNumFilters = nNumFilters
                ReDim oCopy.atFilters(nNumFilters - 1)
                For i = 0 To nNumFilters - 1
                    oCopy.atFilters(i) = New TypeFilter(atFilters(i).sName, atFilters(i).sShortName, atFilters(i).nNumRec, atFilters(i).abLongs, atFilters(i).abShorts)
                Next
            End If
        End Sub

        ''' <summary>Reads what ToBinary wrote with the same flags.</summary>
        Public Sub FromBinary(ByVal oBin As BinaryReader, ByVal adOriginalDates() As DateTime, ByVal adActualDates() As DateTime, ByVal bVoteLine As Boolean, ByVal bSystemTracks As Boolean, ByVal bVotedFilter As Boolean, ByVal bFilterTracks As Boolean, ByVal bScores As Boolean, ByVal oConditionsMgr As CConditionManager)
            Dim i As Integer

            ' Periodicity and compression come first as Int16 values, followed by six Int32 stats
            ' fields. This order has to match the writer byte for byte.
            nPeriodicity = CType(oBin.ReadInt16(), enuPeriodicity)
            nCompression = oBin.ReadInt16()
            tStats.sig = oBin.ReadInt32()
            tStats.StatsRec = oBin.ReadInt32()
            tStats.BTBegin = oBin.ReadInt32()
            tStats.BTLength = oBin.ReadInt32()
            tStats.FTBegin = oBin.ReadInt32()
            tStats.FTLength = oBin.ReadInt32()

            If bVoteLine Then
                ' Each track and filter is read with both date arrays, so that records written
                ' against the original dates are placed on the actual series.
                tVoteLine = New TypeTrack(oBin, adOriginalDates, adActualDates)

                ' The source and order counts are Int32, while the track and filter counts below
                ' are Int16; these widths must match the writer. A count of 0 gives an empty
                ' array.
                nNumSources = oBin.ReadInt32()
                ReDim asSources(nNumSources - 1)
                For i = 0 To nNumSources - 1
                    asSources(i) = CResultsMgr.StringFromBinary(oBin)
                Next

                nNumOrders = oBin.ReadInt32()
                ReDim aoOrders(nNumOrders - 1)
                For i = 0 To nNumOrders - 1
                    aoOrders(i) = New COrderStrategy
                    aoOrders(i).FromBinary(oBin, oConditionsMgr)
                Next

                ' System tracks are nested inside the vote-line section, so they are read only
                ' when both flags are set. Filter tracks are likewise read only inside the
                ' voted-filter section.
                If bSystemTracks Then
                    nNumTracks = oBin.ReadInt16()
                    ReDim atTracks(nNumTracks - 1)
                    For i = 0 To nNumTracks - 1
                        atTracks(i) = New TypeTrack(oBin, adOriginalDates, adActualDates)
                    Next
                End If
            End If

            If bVotedFilter Then
                tVotedFilter = New TypeFilter(oBin, adOriginalDates, adActualDates)
                If bFilterTracks Then
                    nNumFilters = oBin.ReadInt16()
                    ReDim atFilters(nNumFilters - 1)
                    For i = 0 To nNumFilters - 1
                        atFilters(i) = New TypeFilter(oBin, adOriginalDates, adActualDates)
                    Next
                End If
            End If

            If bScores Then
                ' Each score line is prefixed by its length as an Int32 and followed by that many
                ' Int16 entries. A length of 0 gives an empty array.
                ReDim anLongScore(oBin.ReadInt32() - 1)
                For i = 0 To anLongScore.Length - 1
                    anLongScore(i) = oBin.ReadInt16()
                Next
                ReDim anShortScore(oBin.ReadInt32() - 1)
                For i = 0 To anShortScore.Length - 1
                    anShortScore(i) = oBin.ReadInt16()
                Next
            End If
        End Sub

    End Class

    Partial Friend Structure TypeTrack

        ''' <summary>
        ''' The scores are kept widened to Integer, converted from the Short lines that VotedSignals
        ''' returns.
        ''' </summary>
        Private manLongScore() As Integer
        Private manShortScore() As Integer

        ''' <summary>The voted signals of oSignals in oPeriod with their scores (for the probes).</summary>
        Public Sub New(ByVal oSignals As CVotingSignalsBase, ByVal oPeriod As CPeriod)
            Dim anLong() As Short = Nothing, anShort() As Short = Nothing
            ' VotedSignals returns the signal count and fills anSig, anRec and the two score
            ' arrays for this period.
            nNumSignals = oSignals.VotedSignals(oPeriod.Periodicity, oPeriod.Compression, anSig, anRec, anLong, anShort)
            colDynamicStats = New Dictionary(Of Date, TypeSysStats)
            sSystem = oSignals.UniqueID
            nPeriodicity = oPeriod.Periodicity
            nCompression = oPeriod.Compression
            ' The data period is set equal to the signal period.
            nDataPeriodicity = oPeriod.Periodicity
            nDataCompression = oPeriod.Compression
            ' A score that comes back as Nothing leaves its field unset, and the Long and Short
            ' properties then return 0 for every record.
            If anLong IsNot Nothing Then manLongScore = Array.ConvertAll(anLong, Function(n) CInt(n))
            If anShort IsNot Nothing Then manShortScore = Array.ConvertAll(anShort, Function(n) CInt(n))
        End Sub

        ''' <summary>The long score at record nRec (0 where there is none).</summary>
        Public ReadOnly Property [Long](ByVal nRec As Integer) As Integer
            Get
                ' Out-of-range records also read as 0. For example, with 100 scores, both nRec =
                ' 100 and nRec = -1 return 0.
                If manLongScore Is Nothing OrElse nRec < 0 OrElse nRec >= manLongScore.Length Then Return 0
                Return manLongScore(nRec)
            End Get
        End Property

        ''' <summary>The short score at record nRec (0 where there is none).</summary>
        Public ReadOnly Property [Short](ByVal nRec As Integer) As Integer
            Get
                If manShortScore Is Nothing OrElse nRec < 0 OrElse nRec >= manShortScore.Length Then Return 0
                Return manShortScore(nRec)
            End Get
        End Property

    End Structure

End Class
