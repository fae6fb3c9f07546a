' Stores and retrieves pattern-recognition results for each symbol, plus per-pattern analysis
' statistics. Results are kept either in an in-memory cache of CPatternResult objects keyed by a
' symbol key, or in DAO tables where every symbol/country/exchange/type/periodicity/compression
' combination maps to an integer SymbolIndex. mbMemoryDatabase chooses the path on every call. The
' shared mnSymbolIndex field is set by GetSymbolIndex and then read by the database branches of
' GetResults, GetStatInfo and DeleteStat, so a lookup has to run before those. In memory mode,
' SaveMemoryResults later copies the whole cache into the PatternResults and PatternAnalysis
' tables as packed binary blobs and date rows. A shared reporting routine turns per-term
' statistics into a DataSet.
#Region "Imports"

Imports System.IO
Imports ZenveLor
Imports ZenveLor.CPatternBase
Imports VelnoMex
Imports VelnoMex.modDBUtils
Imports VelnoMex.modStatusBarInfo
Imports ZenveLor.Constants
Imports VTPatternEngine110.CPatternStatistics

#End Region

''' <summary>
''' Holds per-instance state only; the database connection used throughout is the external
''' goDBResults object. Its null checks decide whether database work is attempted at all.
''' </summary>
Friend Class CPatternResults

#Region "Dimensions"

    ''' <summary>
    ''' Table whose PatternData field holds one binary blob per SymbolIndex, made by writing every
    ''' TypePatternResult of that symbol back to back.
    ''' </summary>
    Private Const PATTERNS_TABLE As String = "PatternResults"
    ''' <summary>
    ''' Index used with table-type recordsets so that Seek can find a PatternResults row by
    ''' SymbolIndex alone.
    ''' </summary>
    Private Const PATTERNS_INDEX As String = "PK_SymbolIndex"
    ''' <summary>
    ''' Largest block, in bytes, passed to AppendChunk when the database branch of SaveResults
    ''' writes a blob.
    ''' </summary>
    Private Const CHUNK_SIZE As Integer = 16384

    ''' <summary>
    ''' Table of per-pattern analysis dates, keyed by SymbolIndex and PatternName.
    ''' </summary>
    Public Const ANALYSIS_TABLE As String = "PatternAnalysis"
    ''' <summary>
    ''' Suffix joined to a table name to form its seek index name, e.g. ANALYSIS_TABLE gives
    ''' "PatternAnalysis_SEEK_RESULTS" and SYMBOL_INFO_TABLE gives "SymbolInfo_SEEK_RESULTS".
    ''' </summary>
    Public Const INDEX_NAME_SEEK As String = "_SEEK_RESULTS"

    Private Const DB_EXT As String = ".otd"
    Private Const RESULTS_FOLDER As String = "\Results\"

    ''' <summary>
    ''' Stored query names are built by appending these suffixes to a table name, e.g.
    ''' "PatternAnalysis_INSERT_STAT" and "SymbolInfo_INSERT_SYMBOL". The queries must already exist
    ''' in the database, because they are looked up through QueryDefs by name.
    ''' </summary>
    Private Const QUERYDEF_INSERT As String = "_INSERT_STAT"
    Private Const QUERYDEF_DELETE As String = "_DELETE_STATS"
    Private Const QUERYDEF_INSERT_SYM As String = "_INSERT_SYMBOL"
    Private Const QUERYDEF_DELETE_SYM As String = "_DELETE_SYMBOL"
    ''' <summary>
    ''' Table that maps the six identifying fields of a symbol to its SymbolIndex; it is joined to
    ''' both result tables when rows are selected or deleted by symbol.
    ''' </summary>
    Private Const SYMBOL_INFO_TABLE As String = "SymbolInfo"
    Private Const QUERYDEF_DELETE_PC As String = "_DELETE_SYMBOL_PC"

    ''' <summary>
    ''' Mode switch. When True, results and stats live in moCache and GetSymbolIndex returns -1.
    ''' When False, every operation goes to goDBResults.
    ''' </summary>
    Private mbMemoryDatabase As Boolean = False
    ''' <summary>
    ''' Passed to new CPatternResult objects when the cache creates them; it is kept here only so
    ''' that value is available.
    ''' </summary>
    Private mnNumPatterns As Integer

    ''' <summary>
    ''' Cache of CPatternResult objects keyed by CResultSymbolMgr.MakeKey. Every read and write of
    ''' it in this class is wrapped in SyncLock moCache.
    ''' </summary>
    Private moCache As New VTDataStoreAPI110.CDataCache(1000)
    ''' <summary>
    ''' SymbolIndex of the most recently resolved symbol; database branches build their SQL and
    ''' query parameters from it rather than from the key string.
    ''' </summary>
    Private mnSymbolIndex As Integer
#End Region

#Region "IDisposable"

    '############################Class Methods##################################
    Public Sub Dispose()

        ' No resources are released here. The call only stops the runtime from scheduling
        ' finalization for this instance.
        GC.SuppressFinalize(Me)

    End Sub

#End Region

#Region "Public Properties"

    ''' <summary>
    ''' Exposes the last index set by GetSymbolIndex callers. Writing it lets a caller point
    ''' GetStatInfo and the database branch of GetResults at another symbol without a lookup.
    ''' </summary>
    Public Property SymbolIndex() As Integer
        Get
            Return mnSymbolIndex
        End Get
        Set(ByVal Value As Integer)
            mnSymbolIndex = Value
        End Set
    End Property

    ''' <summary>
    ''' Switching modes does not migrate data. SaveMemoryResults only writes while the flag is True,
    ''' so it has to run before the flag is cleared.
    ''' </summary>
    Public Property MemoryDatabase() As Boolean
        Get
            Return mbMemoryDatabase
        End Get
        Set(ByVal Value As Boolean)
            mbMemoryDatabase = Value
            ' Clearing the flag calls Reset on the cache, so results held only in memory are not
            ' kept for later use.
            If mbMemoryDatabase = False Then moCache.Reset()
        End Set
    End Property

    ''' <summary>
    ''' Count given to each CPatternResult the cache creates, through SaveResults and
    ''' SaveAnalysisStats.
    ''' </summary>
    Public Property NumPatterns() As Integer
        Get
            Return mnNumPatterns
        End Get
        Set(ByVal Value As Integer)
            mnNumPatterns = Value
        End Set
    End Property

#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Resets the cache only in memory mode; in database mode the call does nothing.
    ''' </summary>
    Public Sub ResetCache()
        If mbMemoryDatabase Then
            moCache.Reset()
        End If
    End Sub

    ''' <summary>
    ''' Returns the results for one symbol whose pattern name equals sPatternName, ignoring case,
    ''' sorted by CResultsComparer. Returns Nothing when none match.
    ''' </summary>
    Public Function LoadResults(ByVal sPatternName As String, _
                                ByVal oDP As ZenveLor.CNSDPBase) As TypePatternResult()
        Dim tResult As TypePatternResult
        Dim atResults() As TypePatternResult
        Dim atPatternResults() As TypePatternResult = Nothing
        Dim nIndex As Integer
        Dim sKey As String

        '###################################################################
        sKey = VTDataStoreAPI110.CResultSymbolMgr.MakeKey(oDP.Symbol, _
                                                          oDP.Country, _
                                                          oDP.Exchange, _
                                                          oDP.SymbolType, _
                                                          oDP.Periodicity, _
                                                          oDP.Compression)

        ' The index must be refreshed before GetResults, because its database branch selects by
        ' mnSymbolIndex and ignores sKey.
        mnSymbolIndex = GetSymbolIndex(oDP.Symbol, _
                                     oDP.Country, _
                                     oDP.Exchange, _
                                     oDP.SymbolType, _
                                     oDP.Periodicity, _
                                     oDP.Compression)

        ' Memory mode looks up sKey in the cache; database mode decodes the PatternData blob of
        ' the row for mnSymbolIndex.
        atResults = GetResults(sKey)
        If Not atResults Is Nothing AndAlso atResults.Length > 0 Then
            For Each tResult In atResults
                ' CompareMethod.Text makes the match case-insensitive, so "Head" and "HEAD" select
                ' the same results.
                If StrComp(tResult.sPatternName, sPatternName, CompareMethod.Text) = 0 Then
                    ' The output array grows by one slot for each match, so its length always
                    ' equals the number of matches and it stays Nothing when there are none.
                    ReDim Preserve atPatternResults(nIndex)
                    atPatternResults(nIndex) = tResult
                    nIndex += 1
                End If
            Next tResult
        End If

        'Sort results
        If Not atPatternResults Is Nothing AndAlso atPatternResults.Length > 0 Then
            ' Sorting is skipped when nothing matched, which keeps the Nothing return.
            Array.Sort(atPatternResults, New CResultsComparer)
        End If

        Return atPatternResults

    End Function
    ''' <summary>
    ''' Collects matches across every symbol stored with the given periodicity and compression. It
    ''' fills the ByRef parallel arrays and returns how many entries were written. arrResults is
    ''' always replaced by a new list of the CPatternResult objects that were scanned.
    ''' </summary>
    Public Function LoadResults(ByVal sPatternDesc As String, _
                                ByVal nStrength As ZenveLor.enuPatternPower, _
                                ByVal nPatternType As ZenveLor.CPatternBase.enuPatternType, _
                                ByVal nPeriodicity As enuPeriodicity, _
                                ByVal nCompression As Short, _
                                ByRef asSymbol() As String, _
                                ByRef asCountry() As String, _
                                ByRef asExchange() As String, _
                                ByRef anSymbolType() As enuSymbolType, _
                                ByRef adStartDate() As Date, _
                                ByRef adEndDate() As Date, _
                                ByRef asKeys() As String, _
                                ByRef arrResults As ArrayList) As Integer

        Dim sSQL As String
        Dim oRst As dao.Recordset
        Dim atResults() As TypePatternResult
        '##################################################################
        arrResults = New ArrayList(100)

        ' Memory mode scans the cache instead of querying. Cached entries with no results are
        ' still added, and the private overload skips them later.
        If mbMemoryDatabase Then
            Dim oResults As CPatternResult

            ' The lock is held for the whole enumeration, so other threads cannot add or replace
            ' cache entries while it runs.
            SyncLock moCache
                For Each oResults In moCache.CacheData
                    If oResults.Periodicity = nPeriodicity And _
                           oResults.Compression = nCompression Then
                        arrResults.Add(oResults)
                    End If
                Next
            End SyncLock
        Else
            ' The join takes the symbol identity from SymbolInfo and the blob from PatternResults
            ' for every row whose SymbolInfo periodicity and compression match. The enum and Short
            ' values are concatenated as numbers.
            sSQL = "SELECT [" & SYMBOL_INFO_TABLE & "].[Symbol], [" & SYMBOL_INFO_TABLE & "].[Country], " & _
                "       [" & SYMBOL_INFO_TABLE & "].[Exchange], [" & SYMBOL_INFO_TABLE & "].[SymbolType], " & _
                "       [" & PATTERNS_TABLE & "].[PatternData] " & _
                "FROM [" & PATTERNS_TABLE & "] " & _
                "Inner Join [" & SYMBOL_INFO_TABLE & "] On [" & PATTERNS_TABLE & "].[SymbolIndex] = " & _
                "           [" & SYMBOL_INFO_TABLE & "].[SymbolIndex] " & _
                "Where [" & SYMBOL_INFO_TABLE & "].[Periodicity] = " & nPeriodicity & " AND " & _
                "      [" & SYMBOL_INFO_TABLE & "].[Compression] = " & nCompression
            ' A dynaset is used because the query contains a join, and Seek on a table-type
            ' recordset cannot express one.
            oRst = goDBResults.OpenRecordset(sSQL, dao.RecordsetTypeEnum.dbOpenDynaset)
            Do While Not oRst.EOF
                ' Each row's blob is decoded separately; rows with an empty or null blob give
                ' Nothing and are skipped.
                atResults = GetResults(oRst.Fields("PatternData"))

                If Not atResults Is Nothing AndAlso atResults.Length > 0 Then
                    ' These wrapper objects exist only to carry the symbol fields to the filtering
                    ' step, so they get a -1 index and a pattern count of 0 and are never stored
                    ' in the cache.
                    arrResults.Add(New CPatternResult(-1, _
                                                      oRst.Fields("Symbol").Value, _
                                                      oRst.Fields("Country").Value, _
                                                      oRst.Fields("Exchange").Value, _
                                                      oRst.Fields("SymbolType").Value, _
                                                      nPeriodicity, _
                                                      nCompression, _
                                                      atResults, _
                                                      0))

                End If
                oRst.MoveNext()
            Loop
            oRst.Close()
        End If

        ' Hands over to the private overload that filters by description, type and strength and
        ' fills the caller's arrays.
        Return LoadResults(arrResults, sPatternDesc, nStrength, nPatternType, asSymbol, asCountry, asExchange, anSymbolType, adStartDate, adEndDate, asKeys)

    End Function

    ''' <summary>
    ''' Returns the results for one symbol whose end date falls within dStartDate..dEndDate
    ''' inclusive and whose strength is at least nStrength, sorted, or Nothing when none match.
    ''' </summary>
    Public Function LoadResults(ByVal dStartDate As Date, _
                                ByVal dEndDate As Date, _
                                ByVal nStrength As ZenveLor.enuPatternPower, _
                                ByVal oDP As ZenveLor.CNSDPBase) As TypePatternResult()
        Dim tResult As TypePatternResult
        Dim atResults() As TypePatternResult
        Dim atPatternResults() As TypePatternResult = Nothing
        Dim nIndex As Integer
        Dim sKey As String

        sKey = VTDataStoreAPI110.CResultSymbolMgr.MakeKey(oDP.Symbol, _
                                                          oDP.Country, _
                                                          oDP.Exchange, _
                                                          oDP.SymbolType, _
                                                          oDP.Periodicity, _
                                                          oDP.Compression)

        mnSymbolIndex = GetSymbolIndex(oDP.Symbol, _
                                     oDP.Country, _
                                     oDP.Exchange, _
                                     oDP.SymbolType, _
                                     oDP.Periodicity, _
                                     oDP.Compression)

        atResults = GetResults(sKey)
        If Not atResults Is Nothing AndAlso atResults.Length > 0 Then
            For Each tResult In atResults
                ' Only dEndDate is tested, so a pattern that starts before dStartDate but ends
                ' inside the range is still returned. Example: range 1 Mar..31 Mar with a result
                ' spanning 20 Feb..5 Mar passes.
                If tResult.dEndDate >= dStartDate And _
                        tResult.dEndDate <= dEndDate And _
                        tResult.nStrength >= nStrength Then
                    ReDim Preserve atPatternResults(nIndex)
                    atPatternResults(nIndex) = tResult
                    nIndex += 1
                End If
            Next tResult
        End If

        'Sort results
        If Not atPatternResults Is Nothing AndAlso atPatternResults.Length > 0 Then
            Array.Sort(atPatternResults, New CResultsComparer)
        End If

        Return atPatternResults

    End Function

    ''' -----------------------------------------------------------------------------
    ''' Project	 : VTPatternEngine2
    ''' Class	 : CPatternResults
    ''' 
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Retrieves the full set of results for a given symbol/patternname/patternstrength/
    ''' date range.
    ''' </summary>
    ''' <param name="sPatternName">
    ''' Name of pattern to retrieve results for.
    ''' </param>
    ''' <param name="bCustom">
    ''' True for custom patterns, False otherwise.
    ''' </param>
    ''' <param name="dStartDate">
    ''' Date at which to start search for pattern results.
    ''' </param>
    ''' <param name="dEndDate">
    ''' Date at which to end search for pattern results.
    ''' </param>
    ''' <param name="nStrength">
    ''' Pattern strength used to filter search results
    ''' </param>
    ''' <param name="sSymbol">
    ''' Symbol for which to search.
    ''' </param>
    ''' <param name="sCountry">
    ''' Country of symbol to search
    ''' </param>
    ''' <returns>
    ''' An array of typePatternResult structures specifying all the matches.  Empty 
    ''' matches return a result equal to Nothing.
    ''' </returns>
    ''' <remarks>
    ''' </remarks>
    ''' 
    Public Function LoadResults(ByVal sPatternName As String, _
                                ByVal bCustom As Boolean, _
                                ByVal dStartDate As Date, _
                                ByVal dEndDate As Date, _
                                ByVal nStrength As ZenveLor.enuPatternPower, _
                                ByVal sSymbol As String, _
                                ByVal sCountry As String, _
                                ByVal sExchange As String, _
                                ByVal nSymbolType As ZenveLor.enuSymbolType, _
                                ByVal nPeriodicity As enuPeriodicity, _
                                ByVal nCompression As Short) As TypePatternResult()

        ' Same lookup as the other single-symbol overloads, but the symbol is given as separate
        ' fields and the name, date range and strength filters are applied together.
        Dim nIndex As Integer
        Dim tResult As TypePatternResult
        Dim atResults() As TypePatternResult
        Dim atPatternResults() As TypePatternResult = Nothing
        Dim i As Integer
        Dim sKey As String
        '################################################################
        sKey = VTDataStoreAPI110.CResultSymbolMgr.MakeKey(sSymbol, _
                                                          sCountry, _
                                                          sExchange, _
                                                          nSymbolType, _
                                                          nPeriodicity, _
                                                          nCompression)

        ' Sets mnSymbolIndex so that the database branch of GetResults reads the right row. In
        ' memory mode it becomes -1 and only sKey matters.
        mnSymbolIndex = GetSymbolIndex(sSymbol, _
                                     sCountry, _
                                     sExchange, _
                                     nSymbolType, _
                                     nPeriodicity, _
                                     nCompression)

        atResults = GetResults(sKey)
        If Not atResults Is Nothing AndAlso atResults.Length > 0 Then
            For i = 0 To atResults.Length - 1
                tResult = atResults(i)

                ' The name must match ignoring case and dEndDate must lie in the range. The
                ' strength floor is waived for custom patterns and for forming or expired results.
                ' Example: bCustom False, nStrength 3, a forming result of strength 1 is kept,
                ' while a completed one of strength 1 is dropped. The operators are
                ' non-short-circuit And/Or, so every operand is evaluated.
                If StrComp(tResult.sPatternName, sPatternName, CompareMethod.Text) = 0 And _
                        (tResult.dEndDate >= dStartDate And _
                            tResult.dEndDate <= dEndDate) And _
                                (bCustom Or _
                                    tResult.nStrength >= nStrength Or _
                                    tResult.nType = enuPatternType.enuPatternForming Or _
                                    tResult.nType = enuPatternType.enuPatternExpired) Then

                    ' Grows the output by exactly one slot per kept result, so an empty match
                    ' leaves it Nothing.
                    ReDim Preserve atPatternResults(nIndex)
                    atPatternResults(nIndex) = tResult
                    nIndex += 1

                End If
            Next
        End If

        'Sort results
        If Not atPatternResults Is Nothing AndAlso atPatternResults.Length > 0 Then
            Array.Sort(atPatternResults, New CResultsComparer)
        End If

        Return atPatternResults
    End Function

    ''' <summary>
    ''' Writes every cached CPatternResult to the database, replacing its PatternData blob and
    ''' upserting one PatternAnalysis row per statistic. Does nothing unless memory mode is on.
    ''' </summary>
    Public Sub SaveMemoryResults()

        Dim oBin As BinaryWriter = Nothing
        Dim oData As MemoryStream = Nothing
        Dim oPatternRst As dao.Recordset
        Dim oAnalysisRst As dao.Recordset
        Dim oResults As CPatternResult
        Dim oStats As CPatternStatistic

        ' Outside memory mode there is no cache content to save.
        If mbMemoryDatabase = False Then Exit Sub

        ' Table-type recordsets are opened so that Seek on the named indexes can find existing
        ' rows without a query per entry.
        oPatternRst = goDBResults.OpenRecordset(PATTERNS_TABLE, dao.RecordsetTypeEnum.dbOpenTable)
        oPatternRst.Index = PATTERNS_INDEX

        oAnalysisRst = goDBResults.OpenRecordset(ANALYSIS_TABLE, dao.RecordsetTypeEnum.dbOpenTable)
        ' The analysis seek index takes two keys, SymbolIndex and PatternName, matching the two
        ' values passed to Seek below.
        oAnalysisRst.Index = ANALYSIS_TABLE & INDEX_NAME_SEEK

        ' The lock stays held for the whole save, so cache writers on other threads wait until
        ' every entry has been written.
        SyncLock moCache
            'Iterate cache
            For Each oResults In moCache.CacheData
                'Locate the record to update, or add a new one
                mbMemoryDatabase = False
                ' GetSymbolIndex returns -1 while memory mode is on, so the flag is cleared just
                ' for this call to get the real database index, inserting a SymbolInfo row if
                ' needed. The Finally restores the flag even if the lookup throws.
                Try
                    mnSymbolIndex = GetSymbolIndex(oResults.Symbol, _
                                                 oResults.Country, _
                                                 oResults.Exchange, _
                                                 oResults.SymbolType, _
                                                 oResults.Periodicity, _
                                                 oResults.Compression)
                Finally
                    mbMemoryDatabase = True
                End Try
                ' An existing row for the index is edited; otherwise a new row is added and given
                ' its SymbolIndex.
                oPatternRst.Seek("=", mnSymbolIndex)
                If oPatternRst.NoMatch Then

                    'Insert a new record
                    oPatternRst.AddNew()
                    oPatternRst.Fields("SymbolIndex").Value = mnSymbolIndex

                Else
                    oPatternRst.Edit()
                End If

                'Encode results into the data field.
                oData = New MemoryStream
                oBin = New BinaryWriter(oData)

                SaveResults(oResults.Results, oBin)

                ' GetBuffer hands over the stream's underlying byte array without copying it.
                oPatternRst.Fields("PatternData").Value = oData.GetBuffer
                oPatternRst.Update(, False)
                ' Closing the writer also closes the MemoryStream it wraps, so each entry's stream
                ' is finished before the next is created.
                oBin.Close()

                ' Statistics are upserted by (SymbolIndex, PatternName). Stats whose pattern
                ' already has a row only get their two dates overwritten.
                For Each oStats In oResults.Statistics
                    oAnalysisRst.Seek("=", mnSymbolIndex, oStats.PatternName)
                    If oAnalysisRst.NoMatch Then

                        'Insert a new record
                        oAnalysisRst.AddNew()
                        oAnalysisRst.Fields("SymbolIndex").Value = mnSymbolIndex
                        oAnalysisRst.Fields("PatternName").Value = oStats.PatternName

                    Else
                        oAnalysisRst.Edit()
                    End If

                    oAnalysisRst.Fields("LastBarDate").Value = oStats.LastBarDate
                    oAnalysisRst.Fields("LastAnalyzed").Value = oStats.LastAnalyzed
                    oAnalysisRst.Update(, False)
                Next
            Next
        End SyncLock

        'Done with database... close it.
        If Not oData Is Nothing Then oData.Close()

        ' Both recordsets are closed only after the lock is released and every entry has been
        ' written.
        oAnalysisRst.Close()
        oPatternRst.Close()

    End Sub

    ''' -----------------------------------------------------------------------------
    ''' Project	 : VTPatternEngine2
    ''' Class	 : CPatternResults
    ''' 
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Saves to these results the given array.  This method results in writing patterns
    ''' to different data stores based on whether or not the active symbol is in 
    ''' the database.
    ''' </summary>
    ''' <param name="atResults">
    ''' An array of typePatternResult structures to save.
    ''' </param>
    ''' <returns>
    ''' True if save was successful false otherwise.
    ''' </returns>
    ''' <remarks>
    ''' </remarks>
    ''' 
    Public Function SaveResults(ByVal atResults() As TypePatternResult, _
                                ByVal sSymbol As String, _
                                ByVal sCountry As String, _
                                ByVal sExchange As String, _
                                ByVal nSymbolType As enuSymbolType, _
                                ByVal nPeriodicity As enuPeriodicity, _
                                ByVal nCompression As Short) As Boolean
        '##################################################################
        Dim oData As MemoryStream
        ' Writer over the MemoryStream that collects the serialized results before they are copied
        ' out in chunks.
        Dim oBin As BinaryWriter
        Dim abyData() As Byte
        Dim nChunkSize As Integer = CHUNK_SIZE
        Dim sSQL As String
        Dim oRst As dao.Recordset
        Dim tResult As TypePatternResult
        Dim sKey As String
        Dim oResults As CPatternResult
        '#################################################################

        If atResults Is Nothing OrElse atResults.Length = 0 Then
            ' Empty input or a missing symbol returns the default False, and nothing is stored or
            ' cleared.
            Exit Function
        End If
        If sSymbol Is Nothing OrElse sSymbol.Length = 0 Then
            Exit Function
        End If

        sKey = VTDataStoreAPI110.CResultSymbolMgr.MakeKey(sSymbol, _
                                                          sCountry, _
                                                          sExchange, _
                                                          nSymbolType, _
                                                          nPeriodicity, _
                                                          nCompression)

        ' In database mode this may insert a new SymbolInfo row, so saving for an unseen symbol
        ' also registers it.
        mnSymbolIndex = GetSymbolIndex(sSymbol, _
                                     sCountry, _
                                     sExchange, _
                                     nSymbolType, _
                                     nPeriodicity, _
                                     nCompression)

        ' Memory mode only touches the cache and never opens a recordset.
        If mbMemoryDatabase Then

            SyncLock moCache
                ' A missing key creates a CPatternResult holding atResults; an existing one has
                ' its Results replaced wholesale, not merged.
                oResults = moCache.GetItem(sKey)
                If oResults Is Nothing Then
                    'Create a default result object
                    oResults = New CPatternResult(mnSymbolIndex, sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression, atResults, mnNumPatterns)
                    moCache.AddItem(sKey, oResults)
                Else
                    ' The caller's array itself is stored, so later changes to its elements by the
                    ' caller show up in the cache.
                    oResults.Results = atResults
                End If
            End SyncLock

            ' In memory mode success is reported as soon as the cache holds the array.
            Return True
        End If

        'Now create a document to store the serialized results in the database.
        sSQL = "Select * From [" & SQLFixup(PATTERNS_TABLE) & "] Where [SymbolIndex] = " & mnSymbolIndex

        ' An empty recordset means no blob exists yet for this index, so a row is added; otherwise
        ' the one row is edited.
        oRst = goDBResults.OpenRecordset(sSQL, dao.RecordsetTypeEnum.dbOpenDynaset)
        If oRst.EOF Then
            oRst.AddNew()
            oRst.Fields("SymbolIndex").Value = mnSymbolIndex
        Else
            oRst.Edit()
        End If

        ' Clears the old blob first, because AppendChunk adds to whatever the field already holds.
        oRst.Fields("PatternData").Value = Nothing

        oData = New MemoryStream
        oBin = New BinaryWriter(oData)

        'Store data here
        For Each tResult In atResults

            ' Each record is prepared for writing before its Size is read, and the capacity is
            ' grown by that amount so that ToBinary does not have to grow the stream repeatedly.
            tResult.InitializeBinaryWrite()
            oData.Capacity += tResult.Size

            'Store results
            tResult.ToBinary(oBin)

        Next tResult

        ' The stream is rewound so that the whole serialized buffer can be read back in blocks.
        oData.Position = 0
        Do While oData.Position < oData.Length
            ' Blocks are CHUNK_SIZE bytes except the last. Example: 40000 bytes are appended as
            ' 16384, 16384 and then 7232, once the last block size is cut to the remaining length.
            If (oData.Position + nChunkSize) > oData.Length Then
                nChunkSize = CInt(oData.Length - oData.Position)
            End If
            ReDim abyData(nChunkSize - 1)
            oData.Read(abyData, 0, nChunkSize)
            ' Each AppendChunk adds its block to the end of the field, so the blocks rebuild the
            ' stream's bytes in order.
            oRst.Fields("PatternData").AppendChunk(abyData)
        Loop

        ' The row is only committed after every chunk is appended, so readers never see a partial
        ' blob through this recordset.
        oRst.Update(, False)

        oData.Close()

        oRst.Close()

        Return True

    End Function

    ''' -----------------------------------------------------------------------------
    ''' Project	 : VTPatternEngine2
    ''' Class	 : CPatternResults
    ''' 
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Deletes all stored results for a given symbol from the database.
    ''' </summary>
    ''' <param name="sSymbol">
    ''' The symbol name for which to delete results.
    ''' </param>
    ''' <returns>
    ''' True if results were successfully deleted.
    ''' </returns>
    ''' <remarks>
    ''' </remarks>
    ''' 
    Public Function DeleteResultsBySymbol(ByVal sSymbol As String, _
                                              ByVal sCountry As String, _
                                              ByVal sExchange As String, _
                                              ByVal nSymbolType As enuSymbolType) As Boolean
        '###############################################################
        Dim sSQL As String

        ' Without a results database nothing can be deleted, and False is returned.
        If goDBResults Is Nothing Then Return False

        ' Memory mode reports success without touching the cache, so cached results for the symbol
        ' remain.
        If mbMemoryDatabase Then Return True

        Dim sSymbolInfo As String = "[" & SQLFixup(SYMBOL_INFO_TABLE) & "]"

        ' The WHERE clause filters only on symbol, country, exchange and type, so PatternResults
        ' rows for every periodicity and compression of that symbol are deleted. The SymbolInfo
        ' rows themselves are kept.
        sSQL = "Delete [" & SQLFixup(PATTERNS_TABLE) & "].* " & _
            "From [" & SQLFixup(PATTERNS_TABLE) & "] " & _
            "Inner Join " & sSymbolInfo & _
            " On [" & SQLFixup(PATTERNS_TABLE) & _
                "].[SymbolIndex] = " & _
            sSymbolInfo & ".[SymbolIndex] " & _
            "Where " & sSymbolInfo & _
                ".[Symbol] = '" & SQLFixup(sSymbol) & "' AND " & _
                "      " & sSymbolInfo & _
                ".[Country] = '" & SQLFixup(sCountry) & "' AND " & _
                "      " & sSymbolInfo & _
                ".[Exchange] = '" & SQLFixup(sExchange) & "' AND " & _
                "      " & sSymbolInfo & _
                ".[SymbolType] = " & CStr(nSymbolType)

        ' Execute runs the action query directly; the stored SymbolIndex rows stay valid for
        ' future saves.
        goDBResults.Execute(sSQL)

        Return True

    End Function

    ''' -----------------------------------------------------------------------------
    ''' Project	 : VTPatternEngine2
    ''' Class	 : CPatternResults
    ''' 
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Deletes the results for a given pattern name.
    ''' </summary>
    ''' <param name="sPatternName">
    ''' The name of the stored pattern to delete.
    ''' </param>
    ''' <param name="oDP">
    ''' Containst data definition parameters whose name is to be deleted.
    ''' </param>
    ''' <returns>
    ''' True if pattern results were deleted.
    ''' </returns>
    ''' <remarks>
    ''' </remarks>
    ''' 
    Public Function DeleteResultsByPattern(ByVal sPatternName As String, _
                                           ByVal oDP As ZenveLor.CNSDPBase) As Boolean
        '################################################################
        Dim tResult As TypePatternResult
        ' Current results for the symbol, loaded from cache or blob depending on mode.
        Dim atResults() As TypePatternResult
        Dim atNewResults() As TypePatternResult = Nothing
        Dim nIndex As Integer
        Dim sKey As String

        sKey = VTDataStoreAPI110.CResultSymbolMgr.MakeKey(oDP.Symbol, _
                                                          oDP.Country, _
                                                          oDP.Exchange, _
                                                          oDP.SymbolType, _
                                                          oDP.Periodicity, _
                                                          oDP.Compression)

        mnSymbolIndex = GetSymbolIndex(oDP.Symbol, _
                                     oDP.Country, _
                                     oDP.Exchange, _
                                     oDP.SymbolType, _
                                     oDP.Periodicity, _
                                     oDP.Compression)

        ' If the symbol has no results there is nothing to remove, yet True is still returned.
        atResults = GetResults(sKey)
        If Not atResults Is Nothing AndAlso atResults.Length > 0 Then

            For Each tResult In atResults
                ' Keeps every result whose name differs from sPatternName, ignoring case, so all
                ' entries of that pattern are removed together.
                If StrComp(tResult.sPatternName, sPatternName, CompareMethod.Text) <> 0 Then
                    ReDim Preserve atNewResults(nIndex)
                    atNewResults(nIndex) = tResult
                    nIndex += 1
                End If
            Next tResult

            'Resave all.
            If atNewResults Is Nothing Then
                ' When every result belonged to the deleted pattern, the stored data is cleared
                ' instead of saving an empty array. SaveResults would exit early on an empty array
                ' and leave the old data in place.
                If mbMemoryDatabase Then
                    Dim oResults As CPatternResult
                    SyncLock moCache
                        oResults = CType(moCache.GetItem(sKey), CPatternResult)
                        ' The cache entry is kept with Results set to Nothing, so its statistics
                        ' survive.
                        If Not oResults Is Nothing Then oResults.Results = Nothing
                    End SyncLock
                Else
                    ' A temporary unnamed QueryDef (empty name) is used so that the index can be
                    ' passed as a parameter; the whole PatternResults row for the symbol is
                    ' removed.
                    Dim oDel As dao.QueryDef = goDBResults.CreateQueryDef("", "Delete From [" & SQLFixup(PATTERNS_TABLE) & "] Where [SymbolIndex] = [parSymbolIndex]")
                    oDel.Parameters("parSymbolIndex").Value = mnSymbolIndex
                    oDel.Execute()
                End If
            Else
                ' Otherwise the remaining results replace the stored set through the normal save
                ' path, in either mode.
                SaveResults(atNewResults, _
                            oDP.Symbol, _
                            oDP.Country, _
                            oDP.Exchange, _
                            oDP.SymbolType, _
                            oDP.Periodicity, _
                            oDP.Compression)
            End If

        End If

        ' Reports True whenever the method runs to completion, even if no result matched the name.
        Return True

    End Function

    ''' -----------------------------------------------------------------------------
    ''' Project	 : VTPatternEngine2
    ''' Class	 : CPatternResults
    ''' 
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Saves that statistic information for the given pattern.
    ''' </summary>
    ''' <param name="sPatternName">
    ''' Name of the pattern for which last analysis results are to be saved.
    ''' </param>
    ''' <param name="dLastBarDate">
    ''' End date for the last bar analyzed.
    ''' </param>
    ''' <param name="dLastAnalyzed">
    ''' Date for which the analysis was run.
    ''' </param>
    ''' <param name="bMemoryDatabase">
    ''' True if this is an optimized-memory database.
    ''' </param>
    ''' <remarks>
    ''' </remarks>
    ''' 
    Public Sub SaveAnalysisStats(ByVal sPatternName As String, _
                                 ByVal dLastBarDate As Date, _
                                 ByVal dLastAnalyzed As Date, _
                                 ByVal bMemoryDatabase As Boolean, _
                                 ByVal oDP As ZenveLor.CNSDPBase)
        '###################################################################
        Dim oRst As dao.Recordset
        ' Stored insert query run after the old row is deleted.
        Dim oQdf As dao.QueryDef
        Dim oResults As CPatternResult
        Dim sKey As String

        ' Resolved first so that DeleteStat and the insert query both use this symbol's index.
        ' With the memory flag set it is -1.
        mnSymbolIndex = GetSymbolIndex(oDP.Symbol, _
                                     oDP.Country, _
                                     oDP.Exchange, _
                                     oDP.SymbolType, _
                                     oDP.Periodicity, _
                                     oDP.Compression)

        ' The bMemoryDatabase argument, not the field, chooses the branch, so a caller can send
        ' stats to the cache while the class is in database mode.
        If bMemoryDatabase Then

            sKey = VTDataStoreAPI110.CResultSymbolMgr.MakeKey(oDP.Symbol, _
                                                              oDP.Country, _
                                                              oDP.Exchange, _
                                                              oDP.SymbolType, _
                                                              oDP.Periodicity, _
                                                              oDP.Compression)

            SyncLock moCache
                ' If no cache entry exists yet, one is created with no results, so stats can be
                ' recorded before any results are saved.
                oResults = CType(moCache.GetItem(sKey), CPatternResult)
                If oResults Is Nothing Then

                    'Create a default result object
                    oResults = New CPatternResult(mnSymbolIndex, oDP.Symbol, _
                                                  oDP.Country, oDP.Exchange, _
                                                  oDP.SymbolType, _
                                                  oDP.Periodicity, _
                                                  oDP.Compression, _
                                                  Nothing, _
                                                  mnNumPatterns)

                    'Add this object to the cache
                    moCache.AddItem(sKey, oResults)
                End If
            End SyncLock
            ' Runs outside the lock; only finding or creating the entry is serialized here.
            oResults.SaveAnalysisStats(sPatternName, dLastBarDate, dLastAnalyzed)

            Exit Sub
        End If

        ' Database mode with no connection silently skips the save.
        If goDBResults Is Nothing Then Exit Sub

        ' Deleting before inserting gives upsert behaviour: at most one analysis row per
        ' (SymbolIndex, PatternName) is written here.
        DeleteStat(sPatternName)

        'First try to locate the record that needs update or create it.
        oQdf = goDBResults.QueryDefs(ANALYSIS_TABLE & QUERYDEF_INSERT)
        ' The parameter names must match those declared in the stored
        ' "PatternAnalysis_INSERT_STAT" query.
        oQdf.Parameters("parSymbolIndex").Value = mnSymbolIndex
        oQdf.Parameters("parPatternName").Value = sPatternName
        oQdf.Parameters("parLastBarDate").Value = dLastBarDate
        oQdf.Parameters("parLastAnalyzed").Value = dLastAnalyzed
        oQdf.Execute()

    End Sub

    ''' <summary>
    ''' Deletes analysis rows for every periodicity and compression of the symbol by joining through
    ''' SymbolInfo. Unlike DeleteResultsBySymbol it runs even in memory mode.
    ''' </summary>
    Public Function DeleteSymbolStat(ByVal sSymbol As String, _
                                     ByVal sCountry As String, _
                                     ByVal sExchange As String, _
                                     ByVal nSymbolType As enuSymbolType) As Boolean
        '###################################################################
        Dim sSQL As String

        If goDBResults Is Nothing Then Return False

        Dim sSymbolInfo As String = "[" & SQLFixup(SYMBOL_INFO_TABLE) & "]"

        ' The same join-delete shape as DeleteResultsBySymbol, but it targets PatternAnalysis, so
        ' results and stats have to be deleted by separate calls.
        sSQL = "Delete [" & SQLFixup(ANALYSIS_TABLE) & "].* " & _
            "From [" & SQLFixup(ANALYSIS_TABLE) & "] " & _
            "Inner Join " & sSymbolInfo & _
            " On [" & SQLFixup(ANALYSIS_TABLE) & _
                "].[SymbolIndex] = " & _
            sSymbolInfo & ".[SymbolIndex] " & _
            "Where " & sSymbolInfo & _
                ".[Symbol] = '" & SQLFixup(sSymbol) & "' AND " & _
                "      " & sSymbolInfo & _
                ".[Country] = '" & SQLFixup(sCountry) & "' AND " & _
                "      " & sSymbolInfo & _
                ".[Exchange] = '" & SQLFixup(sExchange) & "' AND " & _
                "      " & sSymbolInfo & _
                ".[SymbolType] = " & CStr(nSymbolType)

        goDBResults.Execute(sSQL)

        Return True
    End Function

    ''' <summary>
    ''' Removes the analysis row for mnSymbolIndex and the given pattern through a stored query;
    ''' mnSymbolIndex must already be set by the caller.
    ''' </summary>
    Private Function DeleteStat(ByVal sPatternName As String) As Boolean
        Dim oDel As dao.QueryDef
        '###############################################################

        If goDBResults Is Nothing Then Return False

        ' Looks up "PatternAnalysis_DELETE_STATS" by name; both parameters must match the stored
        ' query's declarations.
        oDel = goDBResults.QueryDefs(ANALYSIS_TABLE & QUERYDEF_DELETE)
        oDel.Parameters("parSymbolIndex").Value = mnSymbolIndex
        oDel.Parameters("parPatternName").Value = sPatternName
        oDel.Execute()

        Return True
    End Function

    ''' -----------------------------------------------------------------------------
    ''' Project	 : VTPatternEngine2
    ''' Class	 : CPatternResults
    ''' 
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Gets the last analysis information recorded for the given pattern.
    ''' </summary>
    ''' <param name="sPatternName">
    ''' Name of the pattern for which analysis attributes are returned.
    ''' </param>
    ''' <param name="dLastBarDate">
    ''' End date of the last bar analyzed.
    ''' </param>
    ''' <param name="dLastAnalyzed">
    ''' Date at which the last analysis occurred.
    ''' </param>
    ''' <param name="bMemoryDatabase">
    ''' True if this is an optimized-memory database.
    ''' </param>
    ''' <returns>
    ''' A boolean with a value of false if no stats were available, true if stat
    ''' information was retrieved.
    ''' </returns>
    ''' <remarks>
    ''' </remarks>
    ''' 
    Public Function GetStatInfo(ByVal sPatternName As String, _
                                    ByRef dLastBarDate As Date, _
                                    ByRef dLastAnalyzed As Date, _
                                    ByVal bMemoryDatabase As Boolean, _
                                    ByVal sSymbolKey As String) As Boolean
        '###################################################################
        Dim oRst As dao.Recordset
        ' Set from NoMatch so that the result can be returned after the recordset is closed.
        Dim bFound As Boolean
        '#####################################################################

        If bMemoryDatabase Then

            Dim oResults As CPatternResult
            ' Memory mode finds the entry by the caller's key string and does not use
            ' mnSymbolIndex.
            SyncLock moCache
                oResults = CType(moCache.GetItem(sSymbolKey), CPatternResult)
            End SyncLock

            ' An unknown key means no stats were recorded, so False is returned and the ByRef
            ' dates are left unchanged.
            If oResults Is Nothing Then Return False

            Return oResults.GetStatInfo(sPatternName, dLastBarDate, dLastAnalyzed)

        End If

        ' Exit Function returns the default False and leaves the dates untouched.
        If goDBResults Is Nothing Then Exit Function

        ' The database branch seeks by mnSymbolIndex and ignores sSymbolKey, so the index must
        ' already be resolved for the same symbol.
        oRst = goDBResults.OpenRecordset(ANALYSIS_TABLE, dao.RecordsetTypeEnum.dbOpenTable)
        oRst.Index = ANALYSIS_TABLE & INDEX_NAME_SEEK
        ' A two-part seek on (SymbolIndex, PatternName) finds at most the row written by
        ' SaveAnalysisStats.
        oRst.Seek("=", mnSymbolIndex, sPatternName)
        bFound = Not oRst.NoMatch
        If bFound Then
            dLastBarDate = oRst.Fields("LastBarDate").Value
            dLastAnalyzed = oRst.Fields("LastAnalyzed").Value
        End If

        oRst.Close()

        Return bFound
    End Function

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Returns all stored results for one symbol. Memory mode looks up sKey; database mode decodes
    ''' the row for mnSymbolIndex. Each caller in this class sets mnSymbolIndex first.
    ''' </summary>
    Friend Function GetResults(ByVal sKey As String) As TypePatternResult()
        Dim oRst As dao.Recordset
        Dim oResults As CPatternResult
        Dim sSQL As String
        Dim atResults() As TypePatternResult
        '################################################################
        atResults = Nothing

        ' In memory mode the cached array itself is returned, so callers that reorder or change it
        ' also change the cache.
        If mbMemoryDatabase Then

            SyncLock moCache
                oResults = CType(moCache.GetItem(sKey), CPatternResult)
            End SyncLock

            If Not oResults Is Nothing Then
                ' May be Nothing when the entry exists but its results were cleared, as
                ' DeleteResultsByPattern does.
                Return oResults.Results
            Else
                Return Nothing
            End If

        End If

        ' Selects by the current mnSymbolIndex; sKey has no effect in database mode.
        sSQL = "SELECT [PatternData] " & _
            "FROM [" & PATTERNS_TABLE & "] " & _
            "Where [SymbolIndex] = " & mnSymbolIndex

        oRst = goDBResults.OpenRecordset(sSQL, dao.RecordsetTypeEnum.dbOpenDynaset)

        ' No row for the index leaves atResults as Nothing.
        If Not oRst.EOF Then
            atResults = GetResults(oRst.Fields("PatternData"))
        End If

        oRst.Close()


        Return atResults

    End Function

    ''' <summary>
    ''' Reads a whole PatternData field into memory and decodes it. A null or zero-length field
    ''' gives Nothing.
    ''' </summary>
    Private Function GetResults(ByVal oDataField As dao.Field) As TypePatternResult()
        Dim abyData() As Byte = Nothing
        Dim nDataLen As Integer
        '#################################################################

        If IsDBNull(oDataField.Value) OrElse oDataField.Value Is Nothing Then
            Return Nothing
        ElseIf oDataField.FieldSize = 0 Then
            Return Nothing
        End If

        ' FieldSize gives the stored byte count, so a single GetChunk from offset 0 reads the
        ' whole blob.
        nDataLen = oDataField.FieldSize
        ' GetChunk returns an Object, which is cast to the byte array that the decoding overload
        ' needs.
        abyData = CType(oDataField.GetChunk(0, nDataLen), Byte())

        Return GetResults(abyData)

    End Function

    ''' <summary>
    ''' Decodes back-to-back TypePatternResult records from a byte array until the stream is used
    ''' up, returning them in stored order.
    ''' </summary>
    Private Function GetResults(ByVal abyData() As Byte) As TypePatternResult()
        Dim oData As MemoryStream
        Dim oBin As BinaryReader
        Dim atResults() As TypePatternResult
        Dim nRecords As Integer
        '##################################################################
        If abyData Is Nothing OrElse abyData.Length = 0 Then Return Nothing

        Dim nIndex As Integer
        Dim tResult As TypePatternResult

        oData = New MemoryStream(abyData)
        oBin = New BinaryReader(oData)

        ' Starting size estimated from the byte count, e.g. 350 bytes give 350 \ 70 + 1 = 6 slots.
        nRecords = (abyData.Length \ 70) + 1

        ReDim atResults(nRecords - 1)


        ' Reading stops only at the end of the stream, so the blob must hold whole records;
        ' FromBinary consumes the bytes of one record per pass.
        Do While oData.Position < oData.Length
            tResult = New TypePatternResult
            'Extract results
            Call tResult.FromBinary(oBin)

            ' Growth by 16 when the estimate is exceeded; nRecords then tracks the enlarged
            ' capacity.
            If nIndex >= nRecords Then
                nRecords += 16
                ReDim Preserve atResults(nRecords - 1)
            End If
            ' The array is resized to exactly nIndex + 1 before storing, so after the loop its
            ' length equals the number of records read.
            ReDim Preserve atResults(nIndex)
            atResults(nIndex) = tResult
            nIndex += 1

        Loop

        ' Trims to the records actually read whenever that count differs from nRecords; since the
        ' length already equals nIndex, this keeps the same size.
        If nIndex <> nRecords Then
            ReDim Preserve atResults(nIndex - 1)
        End If

        oBin.Close()

        Return atResults

    End Function

    ''' <summary>
    ''' Maps the six identifying fields to a SymbolIndex, inserting a SymbolInfo row on first sight.
    ''' Returns 0 when there is no database or the insert did not produce a findable row, and -1 in
    ''' memory mode.
    ''' </summary>
    Public Function GetSymbolIndex(ByVal sSymbol As String, _
                                 ByVal sCountry As String, _
                                 ByVal sExchange As String, _
                                 ByVal nSymbolType As enuSymbolType, _
                                 ByVal nPeriodicity As enuPeriodicity, _
                                 ByVal nCompression As Short) As Integer
        Dim nKey As Integer
        Dim oRst As dao.Recordset
        '#################################################################

        If goDBResults Is Nothing Then Exit Function

        ' Memory mode never touches SymbolInfo, so the index is only a placeholder.
        ' SaveMemoryResults clears the flag around this call to get a real index.
        If mbMemoryDatabase Then Return -1

        oRst = goDBResults.OpenRecordset(SYMBOL_INFO_TABLE, dao.RecordsetTypeEnum.dbOpenTable)
        oRst.Index = SYMBOL_INFO_TABLE & INDEX_NAME_SEEK
        ' The seek index must list its key fields in this order: symbol, country, exchange, type,
        ' periodicity, compression.
        oRst.Seek("=", sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression)
        If Not oRst.NoMatch Then
            nKey = oRst.Fields("SymbolIndex").Value
        Else
            'Insert a new symbol and try again
            Call InsertSymbolInfo(sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression)
            ' Seeks again after the insert so that the key assigned by the database is read rather
            ' than assumed.
            oRst.Seek("=", sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression)
            If Not oRst.NoMatch Then
                nKey = oRst.Fields("SymbolIndex").Value
            End If
        End If

        oRst.Close()

        ' nKey stays 0 if neither seek matched.
        Return nKey

    End Function

    ''' <summary>
    ''' Adds one SymbolInfo row through the stored "SymbolInfo_INSERT_SYMBOL" query; in memory mode
    ''' it does nothing and returns False.
    ''' </summary>
    Private Function InsertSymbolInfo(ByVal sSymbol As String, _
                                        ByVal sCountry As String, _
                                        ByVal sExchange As String, _
                                        ByVal nSymbolType As enuSymbolType, _
                                        ByVal nPeriodicity As enuPeriodicity, _
                                        ByVal nCompression As Short) As Boolean

        Dim oQdf As dao.QueryDef
        '#################################################################

        If mbMemoryDatabase Then Exit Function

        ' Parameter names must match the stored query; the table assigns the SymbolIndex, which
        ' GetSymbolIndex reads back with its second seek.
        oQdf = goDBResults.QueryDefs(SYMBOL_INFO_TABLE & QUERYDEF_INSERT_SYM)
        oQdf.Parameters("parSymbol").Value = sSymbol
        oQdf.Parameters("parCountry").Value = sCountry
        oQdf.Parameters("parExchange").Value = sExchange
        oQdf.Parameters("parSymbolType").Value = nSymbolType
        oQdf.Parameters("parPeriodicity").Value = nPeriodicity
        oQdf.Parameters("parCompression").Value = nCompression
        oQdf.Execute()

        Return True

    End Function

    ''' <summary>
    ''' Fills the caller's parallel arrays with one entry per matching result across all given
    ''' symbols, and returns the number of entries written.
    ''' </summary>
    Private Function LoadResults(ByRef arrResults As ArrayList, _
                                 ByVal sPatternDesc As String, _
                                 ByVal nStrength As enuPatternPower, _
                                 ByVal nPatternType As enuPatternType, _
                                 ByRef asSymbol() As String, _
                                 ByRef asCountry() As String, _
                                 ByRef asExchange() As String, _
                                 ByRef anSymbolType() As enuSymbolType, _
                                 ByRef adStartDate() As Date, _
                                 ByRef adEndDate() As Date, _
                                 ByRef asKeys() As String) As Integer

        Dim nIndex As Integer
        Dim oResults As CPatternResult
        Dim tResult As TypePatternResult

        For Each oResults In arrResults

            ' Entries with no results contribute nothing, e.g. cache entries that only carry
            ' statistics.
            If oResults.Results Is Nothing OrElse _
                    oResults.Results.Length = 0 Then Continue For

            For Each tResult In oResults.Results

                'Only looking for results that fall in range of display parameters
                'being utilized in the current pane/chart.
                If StrComp(tResult.sDescription, _
                                   sPatternDesc, _
                                   CompareMethod.Text) = 0 And _
                            tResult.nType = nPatternType And _
                            tResult.nStrength >= nStrength Then

                    ' A match needs the description to equal sPatternDesc ignoring case, the exact
                    ' pattern type, and a strength at least nStrength. All seven arrays grow
                    ' together, so index i describes the same match in each. With no matches they
                    ' keep the contents the caller passed in.
                    ReDim Preserve asSymbol(nIndex)
                    ReDim Preserve asCountry(nIndex)
                    ReDim Preserve asExchange(nIndex)
                    ReDim Preserve anSymbolType(nIndex)
                    ReDim Preserve adStartDate(nIndex)
                    ReDim Preserve adEndDate(nIndex)
                    ReDim Preserve asKeys(nIndex)

                    asSymbol(nIndex) = oResults.Symbol
                    asCountry(nIndex) = oResults.Country
                    asExchange(nIndex) = oResults.Exchange
                    anSymbolType(nIndex) = oResults.SymbolType
                    adStartDate(nIndex) = tResult.dStartDate
                    adEndDate(nIndex) = tResult.dEndDate
                    asKeys(nIndex) = tResult.sPatternKey
                    nIndex += 1

                End If
            Next
        Next

        ' Also the highest filled index plus one, so callers can trust it over array lengths they
        ' passed in.
        Return nIndex

    End Function

    ''' -----------------------------------------------------------------------------
    ''' Project	 : VTPatternEngine2
    ''' Class	 : CPatternResults
    ''' 
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Saves the given array of patterns into a memory-based binary stream.
    ''' </summary>
    ''' <param name="atResults">
    ''' The array of patterns to save to persisted storage
    ''' </param>
    ''' <returns>
    ''' True if results were successfully saved.
    ''' </returns>
    ''' <remarks>
    ''' </remarks>
    ''' 
    Public Function SaveResults(ByVal atResults() As TypePatternResult, _
                                    ByVal oBin As BinaryWriter) As Boolean
        ' The writer's base stream, used here only to grow its capacity.
        Dim oData As MemoryStream
        Dim tResult As TypePatternResult
        '################################################################

        If atResults Is Nothing OrElse atResults.Length = 0 Then Exit Function

        ' The cast needs the writer to wrap a MemoryStream; any other stream type throws
        ' InvalidCastException.
        oData = CType(oBin.BaseStream, MemoryStream)

        For Each tResult In atResults


            tResult.InitializeBinaryWrite()
            ' Each record's Size is added to the capacity before it is written. Earlier writes
            ' stay in the stream, so results are appended after any bytes already there.
            oData.Capacity += tResult.Size

            'Store results
            tResult.ToBinary(oBin)

        Next tResult

        ' False, the default, is returned only for null or empty input, in which case nothing is
        ' written.
        Return True

    End Function

#End Region

#Region "Report Type Definitions"
    ''' <summary>
    ''' Aggregate figures for one term of one pattern; GenerateReport reports the count, PPT, HR,
    ''' APR and WDD but not mnTotBIT.
    ''' </summary>
    Friend Structure TypePatternTermStatResults
        Friend mnNumPatterns As Integer    'num patterns
        Friend mfPPT As Double           'average profit per trade
        Friend mfHR As Double            'hit rate
        Friend mnTotBIT As Double        'total bars in trade
        Friend mfAPR As Double           'average periodic return
        Friend mfWDD As Double           'worst drawDown
    End Structure

    ''' <summary>
    ''' Pairs one term's statistics with its term value. GenerateReport reads arrays of these by
    ''' position, with index 0 shown as "All".
    ''' </summary>
    Friend Structure TypePatternStatResults
        Friend mtStats As TypePatternTermStatResults
        Friend mnTerm As enuTerm
    End Structure
#End Region

#Region "Reporting Functions"

    ''' <summary>
    ''' Builds a one-table DataSet, with one row per enabled pattern or sub-pattern and term that
    ''' has at least one occurrence, and passes it to the report engine. Patterns with no entry in
    ''' colPatternStatResults are skipped.
    ''' </summary>
    Friend Shared Sub GenerateReport(ByVal atPatterns() As CPatternSettings, _
                                     ByVal colPatternStatResults As SortedList(Of String, TypePatternStatResults()))

        Dim atPatternStatResults() As TypePatternStatResults
        Dim oDataSet As DataSet
        Dim nTermIndex As Integer

        'initialize report engine
        Dim oReport As New VTReportingEngine110.CPatternReport
        Dim sSQL As String
        Dim sPatternName As String
        Dim sTerm As String
        ' The table name is only a local label shared by every Tables lookup below.
        Dim sTABLE_NAME As String = "Table"

        oDataSet = New DataSet

        oDataSet.Tables.Add(sTABLE_NAME)
        oDataSet.Tables(sTABLE_NAME).Columns.Add("Pattern")
        oDataSet.Tables(sTABLE_NAME).Columns.Add("Term")
        oDataSet.Tables(sTABLE_NAME).Columns.Add("Number of Patterns")
        oDataSet.Tables(sTABLE_NAME).Columns.Add("Average Profit")
        oDataSet.Tables(sTABLE_NAME).Columns.Add("Hit Rate")
        oDataSet.Tables(sTABLE_NAME).Columns.Add("Average APR")
        oDataSet.Tables(sTABLE_NAME).Columns.Add("Average WDD")

        ' The busy cursor is shown for the whole build; an exception before Done would leave it
        ' on.
        goMouse.Busy()

        For Each tPatternSetting As CPatternSettings In atPatterns

            With tPatternSetting
                If .bEnabled = True Then
                    ' Custom patterns are looked up by CustomName and report only element 0,
                    ' labelled "Custom".
                    If .bCustom Then
                        If colPatternStatResults.ContainsKey(tPatternSetting.Pattern.CustomName) Then
                            atPatternStatResults = colPatternStatResults(tPatternSetting.Pattern.CustomName)

                            ' Rows are added only when the pattern count is positive; ratios are
                            ' rounded to 2 decimals, e.g. 0.6666 becomes 0.67.
                            If atPatternStatResults(0).mtStats.mnNumPatterns > 0 Then
                                sTerm = "Custom"
                                sPatternName = tPatternSetting.Pattern.CustomName

                                oDataSet.Tables(sTABLE_NAME).Rows.Add(New Object() {sPatternName, sTerm, _
                                                                  atPatternStatResults(0).mtStats.mnNumPatterns, _
                                                                  Math.Round(atPatternStatResults(0).mtStats.mfPPT, 2), _
                                                                  Math.Round(atPatternStatResults(0).mtStats.mfHR, 2), _
                                                                  Math.Round(atPatternStatResults(0).mtStats.mfAPR, 2), _
                                                                  Math.Round(atPatternStatResults(0).mtStats.mfWDD, 2)})
                            End If
                        End If

                    Else
                        ' Built-in patterns report each sub-pattern separately, looked up by the
                        ' sub-pattern's name.
                        For Each tSubPatternSetting As CSubPatternSettings In .colSubPatterns.Values
                            If colPatternStatResults.ContainsKey(tSubPatternSetting.Name) Then
                                atPatternStatResults = colPatternStatResults(tSubPatternSetting.Name)

                                ' The array index maps to a term label through TermToString(index
                                ' - 1): 0 gives All, 1 Short, 2 Medium, 3 Long.
                                For nTermIndex = 0 To atPatternStatResults.Length - 1
                                    If atPatternStatResults(nTermIndex).mtStats.mnNumPatterns > 0 Then
                                        ' Index values above 3 map to no label, so the Term cell
                                        ' stays Nothing.
                                        sTerm = TermToString(nTermIndex - 1)
                                        sPatternName = tPatternSetting.Pattern.Name & " - " & tSubPatternSetting.Name

                                        ' A non-empty CustomName replaces the "Pattern -
                                        ' SubPattern" label, so every sub-pattern row of that
                                        ' pattern shares one name.
                                        If Not tPatternSetting.Pattern.CustomName Is Nothing AndAlso tPatternSetting.Pattern.CustomName.Length > 0 Then
                                            sPatternName = tPatternSetting.Pattern.CustomName
                                        End If

                                        oDataSet.Tables(sTABLE_NAME).Rows.Add(New Object() {sPatternName, sTerm, _
                                                               atPatternStatResults(nTermIndex).mtStats.mnNumPatterns, _
                                                               Math.Round(atPatternStatResults(nTermIndex).mtStats.mfPPT, 2), _
                                                               Math.Round(atPatternStatResults(nTermIndex).mtStats.mfHR, 2), _
                                                               Math.Round(atPatternStatResults(nTermIndex).mtStats.mfAPR, 2), _
                                                               Math.Round(atPatternStatResults(nTermIndex).mtStats.mfWDD, 2)})

                                        ' Patterns without terms stop after the "All" row. This
                                        ' only happens when index 0 had occurrences; if its count
                                        ' is 0 the loop goes on to later terms.
                                        If nTermIndex = 0 AndAlso Not .Pattern.UsesTerm Then
                                            Exit For
                                        End If
                                    End If
                                Next
                            End If
                        Next
                    End If
                End If
            End With
        Next

        ' The report is built only after every row is added; the DataSet is disposed right after
        ' GenerateReport returns.
        oReport.Initialize(oDataSet)
        oReport.GenerateReport(False)

        oDataSet.Dispose()

        ' Ends the busy state started before the loop.
        goMouse.Done()

    End Sub

    ''' <summary>
    ''' Turns a term offset into a label: -1 "All", 0 "Short", 1 "Medium", 2 "Long".
    ''' </summary>
    Friend Shared Function TermToString(ByVal nTerm As Integer) As String
        Dim sTerm As String

        ' No Case Else exists, so any other value returns Nothing.
        Select Case nTerm
            Case -1
                sTerm = "All"
            Case 0
                sTerm = "Short"
            Case 1
                sTerm = "Medium"
            Case 2
                sTerm = "Long"
        End Select

        Return sTerm

    End Function

#End Region

End Class
