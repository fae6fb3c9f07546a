' Caches loaded file data for the database and uses it to adjust price bars, and separately keeps
' a timed cache of fundamental data arrays. CFileDatabase holds CCachedData objects in
' moListCachedTypes, each with five date-keyed lists of CCachedFile entries; GetCacheDataObject
' creates a holder on first use, and CleanupNotFoundFiles prunes list keys whose dates no longer
' appear in the supplied file info. ApplySplits and the two dividend routines read one symbol's
' split and dividend entries from those lists and pass each event to AdjustForSplit over the whole
' bar array, with each dividend ratio first multiplied by the ratios of later splits.
' CFundamentalDataCache stores Single and Date arrays under a two-level string key and returns
' them only while younger than CacheTimeout and of the requested length.
Option Strict Off
Option Explicit On

Imports ZenveLor
Imports ZenveLor.modGlobals
Imports ZenveLor.modGlobals.modGlobals_5
Imports ZenveLor.modGlobals.modGlobals_6
Imports ZenveLor.modGlobals.modGlobals_7
Imports ZenveLor.modGlobals.modGlobals_8
Imports ZenveLor.modGlobals.modGlobals_9

Partial Public Class CFileDatabase
    Inherits COmniDatabase
#Region " Types "
    ''' <summary>
    ''' Pairs one TypeFileInfo with the country, symbol type and file type it belongs to, so Save
    ''' can write it back without the caller supplying those again; the read-only properties expose
    ''' fields of the held TypeFileInfo.
    ''' </summary>
    Private Class CCachedFile
        ''' <summary>
        ''' Per-symbol content of the file; the split and dividend routines look symbols up in it by
        ''' name and cast the values to CSymbolSplit.
        ''' </summary>
        ReadOnly Property Data() As System.Collections.SortedList
            Get
                Return mtFileInfo.colData
            End Get
        End Property
        ReadOnly Property LastUpdated() As Date
            Get
                Return mtFileInfo.dLastUpdated
            End Get
        End Property
        ReadOnly Property FileDate() As Date
            Get
                Return mtFileInfo.dFileDate
            End Get
        End Property
        ReadOnly Property Archive() As Boolean
            Get
                Return mtFileInfo.bArchive
            End Get
        End Property
        ''' <summary>
        ''' Writes the held data back through the given database's SaveData, passing the stored file
        ''' type, country and symbol type with the file's date, archive flag, timestamp flag and
        ''' data list.
        ''' </summary>
        Public Sub Save(ByVal oDB As CFileDatabase)
            oDB.SaveData(mnFileType, msCountry, mnSymbolType, mtFileInfo.dFileDate, mtFileInfo.bArchive, mtFileInfo.bTimeStamps, mtFileInfo.colData)
        End Sub

#Region " Data "
        Private msCountry As String
        Private mnSymbolType As enuSymbolType
        Private mnFileType As enuFileType
        Private mtFileInfo As TypeFileInfo
#End Region
#Region " Construction "

        Public Sub New(ByVal sCountry As String, _
                       ByVal nSymbolType As enuSymbolType, _
                       ByVal nFileType As enuFileType, _
                       ByVal tFileInfo As TypeFileInfo)
            msCountry = sCountry
            mnSymbolType = nSymbolType
            mnFileType = nFileType
            mtFileInfo = tFileInfo
        End Sub
#End Region
    End Class
    ''' <summary>
    ''' Groups the five kinds of cached files for one entry of moListCachedTypes. Each list is a
    ''' non-generic SortedList keyed by file date, so index order is ascending date order, and the
    ''' apply routines walk the files in that order.
    ''' </summary>
    Private Class CCachedData
#Region " Data "
        ReadOnly Property QuoteFiles() As System.Collections.SortedList
            Get
                Return moListQuoteFiles
            End Get
        End Property
        ReadOnly Property CorrectionFiles() As System.Collections.SortedList
            Get
                Return moListCorrectionFiles
            End Get
        End Property
        ReadOnly Property CacheCorrectionFiles() As System.Collections.SortedList
            Get
                Return moListCacheCorrectionFiles
            End Get
        End Property
        ReadOnly Property SplitFiles() As System.Collections.SortedList
            Get
                Return moListSplitFiles
            End Get
        End Property
        ReadOnly Property DividendFiles() As System.Collections.SortedList
            Get
                Return moListDividendFiles
            End Get
        End Property
        Private moListCacheCorrectionFiles As System.Collections.SortedList 'Key is Date.  Value is a CCachedFile object
        Private moListQuoteFiles As System.Collections.SortedList 'Key is Date.  Value is a CCachedFile object
        Private moListCorrectionFiles As System.Collections.SortedList 'Key is Date.  Value is a CCachedFile object
        Private moListSplitFiles As System.Collections.SortedList 'Key is Date.  Value is a CCachedFile object
        Private moListDividendFiles As System.Collections.SortedList 'Key is Date.  Value is a CCachedFile object
#End Region

        ''' <summary>
        ''' All five lists are created here, so the properties never return Nothing and callers can
        ''' read Count without a null check.
        ''' </summary>
        Public Sub New()
            moListQuoteFiles = New System.Collections.SortedList
            moListCorrectionFiles = New System.Collections.SortedList
            moListCacheCorrectionFiles = New System.Collections.SortedList
            moListSplitFiles = New System.Collections.SortedList
            moListDividendFiles = New System.Collections.SortedList
        End Sub

    End Class

#End Region
#Region " Variables "
#End Region
#Region " Constants "
    ''' <summary>
    ''' Values are not contiguous: -1 marks an invalid value and the other members run 1 through 4,
    ''' so 0 is not a member.
    ''' </summary>
    Public Enum enuDatabaseType
        enuInvalid = -1
        enuWorking = 1
        enuOriginalV1 = 2
        enuOriginal = 3
        enuInstall = 4
    End Enum
#End Region
#Region " Cache Functions "
    ''' <summary>
    ''' Returns the CCachedData for a symbol type, creating and registering an empty one when the
    ''' lookup yields Nothing, so later calls for the same type share one object.
    ''' </summary>
    Private Function GetCacheDataObject(ByVal nSymbolType As enuSymbolType) As CCachedData
        Dim oData As CCachedData

        oData = moListCachedTypes.Item(nSymbolType)
        If oData Is Nothing Then
            oData = New CCachedData
            moListCachedTypes.Add(nSymbolType, oData)
        End If
        Return oData
    End Function
#End Region
#Region " Public Functions "
    ''' <summary>
    ''' Removes from oListFiles every date key that matches none of the first nNumFiles entries of
    ''' atFileInfo. Dates are compared with =, so a difference in time of day counts as a mismatch.
    ''' Example: keys 1, 2 and 3 Jan with file dates 1 and 3 Jan removes only 2 Jan.
    ''' </summary>
    Public Sub CleanupNotFoundFiles(ByVal oListFiles As System.Collections.SortedList, ByVal atFileInfo() As TypeFileInfo, ByVal nNumFiles As Integer)
        Dim adRemoveDates() As Object
        Dim dDate As Date
        Dim bFound As Boolean
        Dim nFileIndex As Integer
        Dim nRemoveIndex As Integer
        Dim nIndex As Integer

        ' Sized to the list's count, the most keys that could be removed; an empty list gives a
        ' zero-length array and both loops do nothing.
        ReDim adRemoveDates(0 To oListFiles.Count - 1)

        For nIndex = 0 To oListFiles.Count - 1
            dDate = CType(oListFiles.GetKey(nIndex), Date)

            bFound = False
            ' Only the first nNumFiles elements are searched, so atFileInfo may be longer than its
            ' count of valid entries, but nNumFiles must not exceed its length.
            For nFileIndex = 0 To nNumFiles - 1
                If atFileInfo(nFileIndex).dFileDate = dDate Then
                    bFound = True
                    Exit For
                End If
            Next nFileIndex
            If Not bFound Then
                adRemoveDates(nRemoveIndex) = dDate
                nRemoveIndex = nRemoveIndex + 1
            End If
        Next nIndex
        ' Removal waits until the scan ends because removing from a SortedList shifts later
        ' indices; removing inside the index loop would skip keys and run past the end.
        For nIndex = 0 To nRemoveIndex - 1
            oListFiles.Remove(adRemoveDates(nIndex))
        Next nIndex
    End Sub
    ''' <summary>
    ''' For every cached split file, in ascending file-date order, looks up the symbol's
    ''' CSymbolSplit and applies each of its splits to the bars through AdjustForSplit.
    ''' </summary>
    Private Sub ApplySplits(ByVal tSymbol As TypeSymbol, ByVal atBars() As TypeBar, ByVal nNumBars As Integer)
        Dim nType As enuSymbolType
        Dim nNumSplitsApplied As Integer
        Dim dDate As Date
        Dim nFileIndex As Integer
        Dim nSplitIndex As Integer
        Dim colSplit As System.Collections.SortedList
        Dim oCachedData As CCachedData
        Dim oSplit As CSymbolSplit

        ' The cache is looked up by this converted value, not by the symbol's own type.
        nType = modPrilaVikStorage.SymbolTypeToFileType(tSymbol.nType)
        If nNumBars = 0 Then Exit Sub
        oCachedData = moListCachedTypes.Item(nType)
        If oCachedData Is Nothing Then Exit Sub

        For nFileIndex = 0 To oCachedData.SplitFiles.Count - 1
            colSplit = CType(oCachedData.SplitFiles.GetByIndex(nFileIndex), CCachedFile).Data
            ' The non-generic SortedList returns Nothing for a missing key, so a symbol absent
            ' from a file is skipped by the check below instead of failing.
            oSplit = CType(colSplit.Item(tSymbol.sSymbol), CSymbolSplit)
            dDate = CType(oCachedData.SplitFiles.GetKey(nFileIndex), Date)
            If Not oSplit Is Nothing Then
                For nSplitIndex = 0 To oSplit.nNumSplits - 1
                    ' Each split is passed the whole bar range 0 to nNumBars with its date and
                    ' ratio, leaving AdjustForSplit to decide which bars it touches; the dividend
                    ' routines pass True where this passes the first False.
                    nNumSplitsApplied = AdjustForSplit(atBars, 0, nNumBars, oSplit.atSplits(nSplitIndex).dDate, oSplit.atSplits(nSplitIndex).fRatio, False, False, tSymbol.nType)
                Next nSplitIndex
            End If
        Next nFileIndex
    End Sub
    ''' <summary>
    ''' For every dividend of the symbol in every cached dividend file, computes a ratio and passes
    ''' it to AdjustForSplit with the first flag True. When mbSplitsAdjustment is set, the
    ''' dividend's ratio is first multiplied by the ratio of every split of the same symbol, from
    ''' any cached split file, dated strictly after the dividend.
    ''' </summary>
    Private Sub ApplyDividends(ByVal tSymbol As TypeSymbol, ByVal atBars() As TypeBar, ByVal nNumBars As Integer)
        Dim nType As enuSymbolType
        Dim nNumSplitsApplied As Integer
        Dim dDate As Date
        Dim fRatio As Single
        Dim nFileIndex As Integer
        Dim nSplitIndex As Integer
        Dim colDividends As System.Collections.SortedList
        Dim colSplits As System.Collections.SortedList
        Dim oCachedData As CCachedData
        Dim oDividend As CSymbolSplit
        Dim oSplitDividend As CSymbolSplit
        Dim nOrigNumSplitsApplied As Integer
        Dim nSplitFile As Integer
        Dim nSplitChange As Integer

        nType = modPrilaVikStorage.SymbolTypeToFileType(tSymbol.nType)
        If nNumBars = 0 Then Exit Sub
        oCachedData = moListCachedTypes.Item(nType)
        If oCachedData Is Nothing Then Exit Sub

        For nFileIndex = 0 To oCachedData.DividendFiles.Count - 1
            colDividends = CType(oCachedData.DividendFiles.GetByIndex(nFileIndex), CCachedFile).Data
            oDividend = CType(colDividends.Item(tSymbol.sSymbol), CSymbolSplit)
            dDate = CType(oCachedData.DividendFiles.GetKey(nFileIndex), Date)
            If Not oDividend Is Nothing Then
                For nSplitIndex = 0 To oDividend.nNumSplits - 1
                    ' Restarted from the dividend's own ratio for each dividend, so compounding
                    ' for one dividend never carries into the next.
                    fRatio = oDividend.atSplits(nSplitIndex).fRatio

                    If mbSplitsAdjustment Then
                        ' Every split file is scanned, whatever its file date; only the per-split
                        ' date test below decides which splits count.
                        For nSplitFile = 0 To oCachedData.SplitFiles.Count - 1
                            colSplits = CType(oCachedData.SplitFiles.GetByIndex(nSplitFile), CCachedFile).Data
                            ' ContainsKey is checked first, so files without this symbol are
                            ' skipped before the cast.
                            If colSplits.ContainsKey(tSymbol.sSymbol) Then
                                oSplitDividend = CType(colSplits.Item(tSymbol.sSymbol), CSymbolSplit)
                                For nSplitChange = 0 To oSplitDividend.nNumSplits - 1
                                    ' Strictly later splits only. Example: dividend ratio 0.98,
                                    ' one split of 0.5 after it and one of 0.5 on the same date
                                    ' gives 0.98 * 0.5 = 0.49, because the same-date split fails
                                    ' the < test.
                                    If oDividend.atSplits(nSplitIndex).dDate < oSplitDividend.atSplits(nSplitChange).dDate Then
                                        ' The dividend can happen before or after the split. 
                                        ' First apply any splits that happened after the dividend.
                                        fRatio *= oSplitDividend.atSplits(nSplitChange).fRatio
                                    End If
                                Next nSplitChange
                            End If
                        Next nSplitFile
                    End If

                    nNumSplitsApplied = AdjustForSplit(atBars, 0, nNumBars, oDividend.atSplits(nSplitIndex).dDate, fRatio, True, False, tSymbol.nType)
                Next nSplitIndex
            End If
        Next nFileIndex
    End Sub
    ''' <summary>
    ''' Public form of ApplyDividends with the same early exits and loops, except that later splits
    ''' are always compounded into each dividend ratio, whatever mbSplitsAdjustment holds, and
    ''' AdjustForSplit's return value is not kept.
    ''' </summary>
    Public Sub ApplyDividendsEx(ByVal tSymbol As TypeSymbol, ByVal atBars() As TypeBar, ByVal nNumBars As Integer)
        Dim nType As enuSymbolType
        Dim nNumSplitsApplied As Integer
        Dim nNumSplitFilesApplied As Integer
        Dim nNumDividendsApplied As Integer
        Dim nSplitIndex As Integer
        Dim fRatio As Single
        Dim nFileIndex As Integer
        Dim colDividends As System.Collections.SortedList
        Dim colSplits As System.Collections.SortedList
        Dim oCachedData As CCachedData
        Dim oDividend As CSymbolSplit
        Dim oSplitDividend As CSymbolSplit
        Dim nOrigNumSplitsApplied As Integer
        Dim nSplitFile As Integer
        Dim nSplitChange As Integer

        nType = modPrilaVikStorage.SymbolTypeToFileType(tSymbol.nType)
        If nNumBars = 0 Then Exit Sub
        oCachedData = moListCachedTypes.Item(nType)
        If oCachedData Is Nothing Then Exit Sub

        For nFileIndex = 0 To oCachedData.DividendFiles.Count - 1
            colDividends = CType(oCachedData.DividendFiles.GetByIndex(nFileIndex), CCachedFile).Data
            oDividend = CType(colDividends.Item(tSymbol.sSymbol), CSymbolSplit)

            If Not oDividend Is Nothing Then
                For nSplitIndex = 0 To oDividend.nNumSplits - 1
                    fRatio = oDividend.atSplits(nSplitIndex).fRatio

                    ' This condition always holds, so the split compounding below runs on every
                    ' call.
                    If 1 = 1 Then
                        For nSplitFile = 0 To oCachedData.SplitFiles.Count - 1
                            colSplits = CType(oCachedData.SplitFiles.GetByIndex(nSplitFile), CCachedFile).Data
                            If colSplits.ContainsKey(tSymbol.sSymbol) Then
                                oSplitDividend = CType(colSplits.Item(tSymbol.sSymbol), CSymbolSplit)
                                For nSplitChange = 0 To oSplitDividend.nNumSplits - 1
                                    If oDividend.atSplits(nSplitIndex).dDate < oSplitDividend.atSplits(nSplitChange).dDate Then
                                        ' The dividend can happen before or after the split. 
                                        ' First apply any splits that happened after the dividend.
                                        fRatio *= oSplitDividend.atSplits(nSplitChange).fRatio
                                    End If
                                Next nSplitChange
                            End If
                        Next nSplitFile
                    End If
                    AdjustForSplit(atBars, 0, nNumBars, oDividend.atSplits(nSplitIndex).dDate, fRatio, True, False, tSymbol.nType)
                Next nSplitIndex
            End If
        Next nFileIndex
    End Sub
#End Region
End Class

''' <summary>
''' Short-lived in-memory cache of fundamental values per symbol and field, in two independent
''' stores for Single and Date arrays. Entries are written by the Add methods and read by the Get
''' methods, which treat entries older than CacheTimeout as misses.
''' </summary>
Public Class CFundamentalDataCache
    ''' <summary>
    ''' One cached Single array with the fundamentals date it was stored with; the constructor
    ''' stamps Updated with Now, and the getter compares that stamp against the timeout.
    ''' </summary>
    Private Class DataArraysSingle
        Property Data() As Single()
        Property Updated() As Date
        Property FundamentalsDate() As Date
        Public Sub New(ByVal afData() As Single, ByVal dFundamentalsDate As Date)
            Me.Data = afData
            Me.FundamentalsDate = dFundamentalsDate
            Me.Updated = Now
        End Sub
    End Class
    ''' <summary>
    ''' Date-array counterpart of DataArraysSingle, with the same Updated stamp rule.
    ''' </summary>
    Private Class DataArraysDate
        Property Data() As Date()
        Property Updated() As Date
        Property FundamentalsDate() As Date
        Public Sub New(ByVal adData() As Date, ByVal dFundamentalsDate As Date)
            Me.Data = adData
            Me.FundamentalsDate = dFundamentalsDate
            Me.Updated = Now
        End Sub
    End Class

    ''' <summary>
    ''' Maximum age of an entry, measured from its Updated stamp; older entries are misses and are
    ''' removed when looked up.
    ''' </summary>
    Private mtCacheTimeout As TimeSpan
    'SortedList(Of (sSymbol-sCountry-sExchange-nSymbolType & sField), SortedList(Of (adDates(0).Ticks-adDates(last).Ticks_nNumRec), DataArraysSingle))
    Private mcolDataArraysSingle As System.Collections.Generic.SortedList(Of String, System.Collections.Generic.SortedList(Of String, DataArraysSingle))
    ''' <summary>
    ''' Same two-level layout as the Single store above, holding Date arrays.
    ''' </summary>
    Private mcolDataArraysDate As System.Collections.Generic.SortedList(Of String, System.Collections.Generic.SortedList(Of String, DataArraysDate))
    ''' <summary>
    ''' Empties both stores at once; the timeout setting is kept.
    ''' </summary>
    Public Sub Reset()
        Dim sEx As String = String.Empty
        Try
            mcolDataArraysSingle.Clear()
            mcolDataArraysDate.Clear()
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sEx)
            ' When the filter accepts the exception, it is logged with the sEx text appended and
            ' not rethrown; exceptions the filter rejects propagate to the caller.
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEx, False)
        End Try
    End Sub
    Public Property CacheTimeout() As TimeSpan
        Get
            Dim sEx As String = String.Empty
            Try
                Return Me.mtCacheTimeout
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sEx)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEx, False)
            End Try
        End Get
        Set(ByVal value As TimeSpan)
            Me.mtCacheTimeout = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the cached Single array for this symbol, field and date range, or Nothing when the
    ''' entry is missing, expired or not nNumRec long; on a hit dFundamentalsDate receives the
    ''' stored date.
    ''' </summary>
    Public Function GetDataArraySingle(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal sField As String, ByVal adDates() As Date, ByVal nNumRec As Integer, ByRef dFundamentalsDate As Date) As Single()
        Dim sEx As String = String.Empty
        Try
            ' Cleared first, so every miss path leaves the caller with a default Date.
            dFundamentalsDate = Nothing
            If adDates Is Nothing OrElse adDates.Length = 0 Then Return Nothing

            Dim afData() As Single

            ' Outer key: the symbol type is appended directly before the field with no separator,
            ' and the Add methods build the identical string, so any change must be made in all
            ' four methods.
            Dim sKey As String = sSymbol & "-" & sCountry & "-" & sExchange & "-" & nSymbolType & sField
            ' Inner key: only the first and last date plus the count identify the range, so two
            ' date arrays with the same endpoints and count share one entry. Example: ticks 100
            ' and 900 with 50 records give "100-900_50".
            Dim sKeySub As String = adDates(0).Ticks & "-" & adDates(adDates.Length - 1).Ticks & "_" & nNumRec.ToString

            Dim colInner As System.Collections.Generic.SortedList(Of String, DataArraysSingle)
            Dim data As DataArraysSingle
            If mcolDataArraysSingle.TryGetValue(sKey, colInner) AndAlso colInner.TryGetValue(sKeySub, data) Then
                ' An entry is fresh only while its age is strictly below mtCacheTimeout.
                If Now.Subtract(data.Updated) < mtCacheTimeout Then
                    afData = data.Data
                    ' A stored array of the wrong length is treated as a miss but left in place; a
                    ' later Add with the same keys replaces it.
                    If afData Is Nothing OrElse afData.Length <> nNumRec Then GoTo NotFound

                    dFundamentalsDate = data.FundamentalsDate
                    Return afData
                Else
                    ' Expired entries are removed on lookup; the outer list for the symbol and
                    ' field stays even when this leaves it empty.
                    colInner.Remove(sKeySub)
                End If
            End If

NotFound:
            Return Nothing
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sEx)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEx, False)
        End Try
    End Function
    ''' <summary>
    ''' Stores afValues under the same keys GetDataArraySingle builds, adding the outer and inner
    ''' lists as needed or updating an existing entry in place, and restarting its age with Now.
    ''' adDates must hold at least one element because the sub-key reads its first and last items;
    ''' the array length is not checked here, but the getter rejects arrays not nNumRec long.
    ''' </summary>
    Public Sub AddDataArraySingle(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal sField As String, ByVal adDates() As Date, ByVal nNumRec As Integer, ByVal afValues() As Single, ByVal dFundamentalsDate As Date)
        Dim sEx As String = String.Empty
        Try
            Dim colInner As System.Collections.Generic.SortedList(Of String, DataArraysSingle)
            Dim oData As DataArraysSingle
            Dim sKey As String = sSymbol & "-" & sCountry & "-" & sExchange & "-" & nSymbolType & sField
            Dim sKeySub As String = adDates(0).Ticks & "-" & adDates(adDates.Length - 1).Ticks & "_" & nNumRec.ToString

            If Not mcolDataArraysSingle.TryGetValue(sKey, colInner) Then
                colInner = New System.Collections.Generic.SortedList(Of String, DataArraysSingle)
                colInner.Add(sKeySub, New DataArraysSingle(afValues, dFundamentalsDate))
                mcolDataArraysSingle.Add(sKey, colInner)
            Else
                If colInner.TryGetValue(sKeySub, oData) Then
                    ' The caller's array reference is stored, so later changes the caller makes to
                    ' that array show in the cache.
                    oData.Data = afValues
                    oData.FundamentalsDate = dFundamentalsDate
                    oData.Updated = Now
                Else
                    colInner.Add(sKeySub, New DataArraysSingle(afValues, dFundamentalsDate))
                End If
            End If
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sEx)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEx, False)
        End Try
    End Sub

    ''' <summary>
    ''' Date-array counterpart of GetDataArraySingle, with the same keys, freshness test, length
    ''' check and removal of expired entries.
    ''' </summary>
    Public Function GetDataArrayDate(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal sField As String, ByVal adDates() As Date, ByVal nNumRec As Integer, ByRef dFundamentalsDate As Date) As Date()
        Dim sEx As String = String.Empty
        Try
            dFundamentalsDate = Nothing
            If adDates Is Nothing OrElse adDates.Length = 0 Then Return Nothing

            Dim adData() As Date
            Dim sKey As String = sSymbol & "-" & sCountry & "-" & sExchange & "-" & nSymbolType & sField
            Dim sKeySub As String = adDates(0).Ticks & "-" & adDates(adDates.Length - 1).Ticks & "_" & nNumRec.ToString

            Dim colInner As System.Collections.Generic.SortedList(Of String, DataArraysDate)
            Dim data As DataArraysDate
            If mcolDataArraysDate.TryGetValue(sKey, colInner) AndAlso colInner.TryGetValue(sKeySub, data) Then
                If Now.Subtract(data.Updated) < mtCacheTimeout Then
                    adData = data.Data
                    If adData Is Nothing OrElse adData.Length <> nNumRec Then GoTo NotFound

                    dFundamentalsDate = data.FundamentalsDate
                    Return adData
                Else
                    colInner.Remove(sKeySub)
                End If
            End If

NotFound:
            Return Nothing
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sEx)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEx, False)
        End Try
    End Function
    ''' <summary>
    ''' Date-array counterpart of AddDataArraySingle; afValues holds Date values here, and adDates
    ''' must likewise hold at least one element.
    ''' </summary>
    Public Sub AddDataArrayDate(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal sField As String, ByVal adDates() As Date, ByVal nNumRec As Integer, ByVal afValues() As Date, ByVal dFundamentalsDate As Date)
        Dim sEx As String = String.Empty
        Try
            Dim colInner As System.Collections.Generic.SortedList(Of String, DataArraysDate)
            Dim oData As DataArraysDate
            Dim sKey As String = sSymbol & "-" & sCountry & "-" & sExchange & "-" & nSymbolType & sField
            Dim sKeySub As String = adDates(0).Ticks & "-" & adDates(adDates.Length - 1).Ticks & "_" & nNumRec.ToString

            If Not mcolDataArraysDate.TryGetValue(sKey, colInner) Then
                colInner = New System.Collections.Generic.SortedList(Of String, DataArraysDate)
                colInner.Add(sKeySub, New DataArraysDate(afValues, dFundamentalsDate))
                mcolDataArraysDate.Add(sKey, colInner)
            Else
                If colInner.TryGetValue(sKeySub, oData) Then
                    oData.Data = afValues
                    oData.FundamentalsDate = dFundamentalsDate
                    oData.Updated = Now

                Else
                    colInner.Add(sKeySub, New DataArraysDate(afValues, dFundamentalsDate))
                End If
            End If
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sEx)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEx, False)
        End Try
    End Sub
End Class
