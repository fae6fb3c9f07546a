' Manages per-symbol binary history files, each a header followed by fixed-size bars, and routes
' symbol-list and symbol-info queries to the CClientDatabase that GetSymbolsDatabase returns for a
' country and symbol type. Reads either decode a whole file or seek to a byte range for the last N
' bars, then apply split and dividend adjustment when mbSplitsAdjustment or mbDividendAdjustment
' is set. Writes go one of three ways: a full rewrite through SaveHistory, an in-place write or
' append of bars, or a merge in UpdateHistory. UpdateHistory reloads the unadjusted bars, inserts
' or replaces by date and rewrites the file, so adjusted prices never reach disk. Write paths open
' files exclusively and honour mbFileLocking with LOCK_TIMEOUT. Lookups across all symbol types
' walk manAllTypes in order.
Option Strict Off
Option Explicit On

Imports VelnoMex.modFileAccess
Imports ZenveLor
Imports ZenveLor.modFundamentals
Imports ZenveLor.modReportFilters
Imports ZenveLor.modStrategy
Imports ZenveLor.modTester
Imports VTNDSServices110.modNDSSTables
Imports QuariVex.modPrilaVikStorage
Imports VTOmniVestAPI110
Imports VTOmniVestAPI110.modOmniVestAPI
Imports VelnoMex.modAppUtils
Imports VelnoMex.modMath
Imports VelnoMex.modStrings
Imports System
Imports System.IO
Imports dao

Partial Public Class CFileDatabase
	Inherits COmniDatabase
	
	''' <summary>
	''' Reads the whole criteria file for the country, type and date into sFunCriteriaData and
	''' returns True only when the text is non-empty.
	''' </summary>
	Public Function LoadFundamentalCriteria(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal dDate As Date, ByRef sFunCriteriaData As String) As Boolean
		
		Dim oStreamReader As StreamReader
		Dim sFileName As String
		
		sFileName = GetFundamentalCriteriaFileName(sCountry, nType, dDate)
		
		If Not File.Exists(sFileName) Then
			' A missing file still leaves the output set to a single apostrophe rather than
			' Nothing, and the miss is logged.
			sFunCriteriaData = "'"
			
			'NOTE: this method is used to read fund. criteria of files from previous dates
			LogMsg("LoadFundamentalCriteria", " {0}: No Fundamental Criteria for this date.", sFileName)
			Return False
		End If
		
		' The Finally closes the reader even when ReadToEnd throws; the exception itself still
		' propagates to the caller.
		oStreamReader = New StreamReader(sFileName)
		Try
			sFunCriteriaData = oStreamReader.ReadToEnd
		Finally
			oStreamReader.Close()
		End Try
		
		If (sFunCriteriaData Is Nothing) OrElse (sFunCriteriaData.Length <= 0) Then
			Return False
		End If
		
		Return True
		
	End Function
	
	''' <summary>
	''' Resolves the symbol's standard history file and delegates, so callers get the same
	''' adjustments as the file-name overload.
	''' </summary>
	Public Overloads Function LoadHistory(ByVal tSymbol As TypeSymbol, ByRef atBars() As TypeBar, ByRef nNumBars As Integer) As Boolean
		
		Dim sFileName As String
		
		sFileName = GetHistoryFileName(tSymbol)
		Return LoadHistory(tSymbol, sFileName, atBars, nNumBars)
		
	End Function
	
	''' <summary>
	''' Raw bars are decoded first; splits are then applied before dividends, both in place on
	''' atBars, and only when the matching class flag is set. A failed load returns False before any
	''' adjustment runs.
	''' </summary>
	Public Overloads Function LoadHistory(ByVal tSymbol As TypeSymbol, ByVal sFileName As String, ByRef atBars() As TypeBar, ByRef nNumBars As Integer) As Boolean
		
		If Not LoadUnadjustedHistory(tSymbol, sFileName, atBars, nNumBars) Then Return False
		If mbSplitsAdjustment Then ApplySplits(tSymbol, atBars, nNumBars)
		If mbDividendAdjustment Then ApplyDividends(tSymbol, atBars, nNumBars)
		Return True
		
	End Function
	
	''' <summary>The bars as stored, without the split and dividend adjustments LoadHistory applies.</summary>
	Private Function LoadUnadjustedHistory(ByVal tSymbol As TypeSymbol, ByVal sFileName As String, ByRef atBars() As TypeBar, ByRef nNumBars As Integer) As Boolean
		
        ' The stream is opened with FileShare.Read and without the mbFileLocking lock, unlike the
        ' write paths, so concurrent readers are allowed.
        Dim oMemStream As System.IO.FileStream = Nothing
		
		' Outputs are reset first so the missing-file and empty-file returns leave an empty array
		' and a zero count.
		nNumBars = 0
		atBars = New TypeBar(-1) {}
		
		If Not File.Exists(sFileName) Then Return False
		
        oMemStream = OpenFile(sFileName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read, False, LOCK_TIMEOUT)
        ' A zero-length file is closed and reported as no history before any decoding is
        ' attempted.
        If oMemStream.Length = 0 Then
            CloseFile(oMemStream, False)
            Return False
        End If

        Try

            ' Decoding is delegated to the stream overload; the Finally closes the file whether
            ' that returns normally or throws.
            Return LoadHistory(oMemStream, tSymbol, sFileName, atBars, nNumBars)
        Finally
            CloseFile(oMemStream, False)
        End Try
		
	End Function
	
	''' <summary>
	''' Loads the full adjusted history and slices it, so the cost is that of a whole-file load
	''' whatever the range.
	''' </summary>
	Public Overloads Function LoadHistory(ByVal tSymbol As TypeSymbol, ByVal dStartDate As Date, ByVal dEndDate As Date, ByRef atBars() As TypeBar, ByRef nNumBars As Integer) As Boolean
		
		Dim nIndex2 As Integer
		Dim nIndex1 As Integer
		Dim atAllBars() As TypeBar
		Dim nNumAllBars As Integer
		
		If Not LoadHistory(tSymbol, atAllBars, nNumAllBars) Then Return False
		
		' BinarySearch compares TypeBar elements against a Date, so it relies on the bars being
		' sorted by date. On a miss the complement is the insertion point, which is the first bar
		' after dStartDate.
		nIndex1 = System.Array.BinarySearch(atAllBars, dStartDate)
		If nIndex1 < 0 Then
			nIndex1 = Not nIndex1
		End If
		
		' On a miss the end becomes the bar just before the insertion point, clamped to the last
		' bar when dEndDate is past all bars.
		nIndex2 = System.Array.BinarySearch(atAllBars, dEndDate)
		If nIndex2 < 0 Then
			nIndex2 = (Not nIndex2) - 1
			
			If nIndex2 >= nNumAllBars Then 
                nIndex2 = nNumAllBars - 1
            End If
			
		End If
		
		' Example: bars on days 1, 2, 3 and 5 with start 2 and end 4 give nIndex1 = 1 and nIndex2
		' = 2, hence two bars (days 2 and 3).
		nNumBars = nIndex2 - nIndex1 + 1
		
		' A range falling between two bars, such as start 4 and end 4 above, gives nIndex1 = 3 and
		' nIndex2 = 2, so the count is zero.
		If nNumBars = 0 Then
			Return False
		End If
		
		' When the range covers every bar, the loaded array is handed back without a copy.
		If nNumBars = nNumAllBars Then
			atBars = atAllBars
		Else
			ReDim atBars(nNumBars - 1)
			Array.Copy(atAllBars, nIndex1, atBars, 0, nNumBars)
		End If
		
		Return True
		
	End Function
	
	''' <summary>
	''' Returns up to nNumBarsToLoad bars ending at the bar for dEndDate. Only that byte range is
	''' read from the file rather than decoding it all.
	''' </summary>
	Public Overloads Function LoadHistory(ByVal tSymbol As TypeSymbol, ByVal dEndDate As Date, ByVal nNumBarsToLoad As Integer, ByRef atBars() As TypeBar, ByRef nNumBars As Integer) As Boolean
		
		Dim lPosition As Long
		Dim tHistHdr As TypeHistHeader
		Dim abyData() As Byte
		Dim lStartPosition As Long
		Dim nNumBarsToRead As Integer
		Dim oMemStream As MemoryStream
		Dim oBinReader As System.IO.BinaryReader = Nothing
		Dim oBinReaderData As System.IO.BinaryReader = Nothing
		Dim oStream As System.IO.FileStream
		Dim sFile As String
		
		nNumBars = 0
		atBars = New TypeBar(-1) {}
		
		' A non-positive count, or a symbol with no history, returns False with empty outputs.
		If nNumBarsToLoad <= 0 Then Return False
		If Not HistoryExists(tSymbol) Then Return False
		
		sFile = GetHistoryFileName(tSymbol)
		
        ' Opened with FileShare.None so no writer can change the file between locating the bar and
        ' reading the range.
        oStream = OpenFile(sFile, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.None, mbFileLocking, LOCK_TIMEOUT)
		Try
			
			oBinReader = New System.IO.BinaryReader(oStream, System.Text.Encoding.ASCII)
			' GetBarPosition fills the header and the byte offset of the bar for dEndDate; on
			' failure the file and reader are closed before returning.
			If Not GetBarPosition(sFile, oBinReader, dEndDate, tHistHdr, lPosition) Then
				CloseFile(oStream, mbFileLocking)
                oBinReader.Close()
				Return False
			End If
			
            ' Moving one bar past the found offset makes the read range end after the dEndDate
            ' bar, so that bar is included. Bar size depends on the header's price type.
            lPosition = lPosition + TypeBar.Size(tHistHdr.nPriceType)
			' Counts at or above 1073741823 are treated as reading from the first bar, so the
			' Integer product on the next branch is never formed for them.
			If nNumBarsToLoad >= 1073741823 Then
				lStartPosition = -1
			Else
                lStartPosition = lPosition - (nNumBarsToLoad * TypeBar.Size(tHistHdr.nPriceType))
			End If
			
			' Example: a 100-byte header, 20-byte bars, an end offset of 160 and a request for 10
			' bars give a start of -40. That is clamped to 100, so (160 - 100) / 20 = 3 bars are
			' read.
			If lStartPosition < tHistHdr.nSize Then
				lStartPosition = tHistHdr.nSize
                nNumBarsToRead = CType((lPosition - lStartPosition) / TypeBar.Size(tHistHdr.nPriceType), Integer)
			Else
				nNumBarsToRead = nNumBarsToLoad
			End If
			
			oBinReader.BaseStream.Seek(lStartPosition, System.IO.SeekOrigin.Begin)
            ' ReDim takes an upper bound, so the buffer holds one byte beyond the bytes read into
            ' it.
            ReDim abyData(nNumBarsToRead * TypeBar.Size(tHistHdr.nPriceType))
            oBinReader.BaseStream.Read(abyData, 0, nNumBarsToRead * TypeBar.Size(tHistHdr.nPriceType))
			
			' The bytes read are decoded from memory by the BinaryReader overload, which sets
			' atBars and nNumBars.
			oMemStream = New MemoryStream(abyData)
			oBinReaderData = New System.IO.BinaryReader(oMemStream)
			
			LoadHistory(oBinReaderData, nNumBarsToRead, tHistHdr.nPriceType, atBars, nNumBars)
			
			CloseFile(oStream, mbFileLocking)
            oBinReader.Close()
            oBinReaderData.Close()
			
		Catch ex As Exception
            CloseFile(oStream, mbFileLocking)
			If oBinReader IsNot Nothing Then
				oBinReader.Close()
            End If
            If oBinReaderData IsNot Nothing Then
                oBinReaderData.Close()
            End If
			
			HandleDecodingException("LoadHistory", ex, tSymbol.sCountry, tSymbol.nType, sFile, enuFileType.enuHistory)
		End Try
		
		If nNumBars <= 0 Then Return False
		
		' Adjustments are applied after decoding, exactly as in the whole-file load.
		If mbSplitsAdjustment Then ApplySplits(tSymbol, atBars, nNumBars)
		If mbDividendAdjustment Then ApplyDividends(tSymbol, atBars, nNumBars)
		
		Return True
		
	End Function
	
	Public Overloads Sub SaveHistory(ByVal tSymbol As TypeSymbol, ByVal atBars() As TypeBar, ByVal nNumBars As Integer, ByVal bAppend As Boolean)
		
		Dim sFileName As String
		
		' Zero bars write nothing, so an existing file is left as it is.
		If nNumBars = 0 Then Exit Sub
		sFileName = GetHistoryFileName(tSymbol)
          
		SaveHistory(tSymbol, sFileName, atBars, nNumBars, bAppend)
		
	End Sub
	
	''' <summary>
	''' Ensures the history folder exists, writes the bars to sHistFile, then refreshes the symbol
	''' database's history info for that symbol.
	''' </summary>
	Public Overloads Sub SaveHistory(ByVal tSymbol As TypeSymbol, ByVal sHistFile As String, ByVal atBars() As TypeBar, ByVal nNumBars As Integer, ByVal bAppend As Boolean)
		
		Dim oDatabase As CClientDatabase
		
		Dim tInfo As TypeHistoryInfo
		Dim oStream As System.IO.FileStream
		Dim sDir As String
		
		If nNumBars = 0 Then Return
		
		sDir = GetHistoryPath(tSymbol)
		If Not DirectoryExists(sDir) Then
			MkDir(sDir)
		End If
		
		' Append keeps existing content by opening with OpenOrCreate, while a normal save opens
		' with Create, which truncates the file.
		If bAppend Then
            oStream = OpenFile(sHistFile, IO.FileMode.OpenOrCreate, IO.FileAccess.ReadWrite, IO.FileShare.None, mbFileLocking, LOCK_TIMEOUT)
		Else
            oStream = OpenFile(sHistFile, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None, mbFileLocking, LOCK_TIMEOUT)
		End If
		
		Try
			SaveHistory(oStream, tSymbol, sHistFile, atBars, nNumBars, tInfo)
			
			oDatabase = GetSymbolsDatabase(tSymbol.sCountry, tSymbol.nType)
			' History info is updated only for a symbol the database already contains; no new
			' entry is added here.
			If (oDatabase IsNot Nothing) AndAlso (oDatabase.Contains(tSymbol.sSymbol)) Then oDatabase.SetHistoryInfo(tSymbol.sSymbol, tInfo, False)
			
		Finally
			CloseFile(oStream, mbFileLocking)
		End Try
		
	End Sub
	
	''' <summary>
	''' Writes one bar. It goes in place when GetLastBarPosition finds a position for its date,
	''' through UpdateHistory when it is older than the last stored bar, and otherwise it is
	''' appended to the end.
	''' </summary>
	Public Sub AppendBar(ByVal tSymbol As TypeSymbol, ByVal tBar As TypeBar)
		
		Dim atBars(0) As TypeBar
		Dim oBinaryWriter As System.IO.BinaryWriter = Nothing
		Dim dLastBarDate As Date
		Dim lPosition As Long
		Dim sFile As String
		Dim sDir As String
		
		sDir = GetHistoryPath(tSymbol)
		If Not DirectoryExists(sDir) Then MkDir(sDir)
		
		sFile = GetHistoryFileName(tSymbol)
		
        Dim oStream As System.IO.FileStream
        Dim tHistHdr As TypeHistHeader
        If GetLastBarPosition(tSymbol, tBar.dDate, tHistHdr, dLastBarDate, lPosition) Then
            oStream = OpenFile(sFile, IO.FileMode.Open, IO.FileAccess.Write, IO.FileShare.None, mbFileLocking, LOCK_TIMEOUT)
        Else
            ' A last-bar date of #1/1/1900# is treated here as no stored bar, so the bar is
            ' appended rather than merged.
            If (dLastBarDate <> #1/1/1900#) AndAlso (tBar.dDate < dLastBarDate) Then
                atBars(0) = tBar
                UpdateHistory(tSymbol, atBars, 1, False)
                Exit Sub
            Else
                oStream = OpenFile(sFile, IO.FileMode.Append, IO.FileAccess.Write, IO.FileShare.None, mbFileLocking, LOCK_TIMEOUT)
            End If
        End If
		
		Try
			oBinaryWriter = New System.IO.BinaryWriter(oStream, System.Text.Encoding.ASCII)
			
			' An empty file first receives a version-2 header whose price type comes from the
			' symbol type. Every bar after it is encoded with that price type.
			If oStream.Length = 0 Then
				tHistHdr.nVersion = 2
				tHistHdr.nPriceType = SymbolTypeToPriceType(tSymbol.nType) 'use new bar format
				tHistHdr.tSymbol = tSymbol
				tHistHdr.ToBinary(oBinaryWriter)
			Else
				' For an existing file the writer moves to lPosition when it is positive;
				' otherwise it writes at the position the stream was opened at.
				If lPosition > 0 Then oBinaryWriter.BaseStream.Seek(lPosition, System.IO.SeekOrigin.Begin)
			End If
			
			tBar.ToBinary(oBinaryWriter, tHistHdr.nPriceType)
			
		Finally
            ' The file is closed through CloseFile so the mbFileLocking lock is released, then the
            ' writer is closed.
            CloseFile(oStream, mbFileLocking)
            oStream = Nothing
			If oBinaryWriter IsNot Nothing Then
				oBinaryWriter.Close()
				oBinaryWriter = Nothing
			End If
		End Try
		
	End Sub
	
	''' <summary>
	''' The choice between in-place write, append and merge rests only on the first bar's date. The
	''' remaining bars are written after it in the order given.
	''' </summary>
	Public Sub AppendHistory(ByVal tSymbol As TypeSymbol, ByVal atBars() As TypeBar, ByVal nNumBars As Integer)
		
		Dim i As Integer
		Dim dLastBarDate As Date
		Dim tHistHdr As TypeHistHeader
		Dim lPosition As Long
		Dim bUpdateInsert As Boolean
		Dim oBinaryWriter As System.IO.BinaryWriter = Nothing
		Dim oStream As System.IO.FileStream = Nothing
		Dim sFile As String
		Dim sDir As String
		
		sDir = GetHistoryPath(tSymbol)
		If Not DirectoryExists(sDir) Then MkDir(sDir)
		
		sFile = GetHistoryFileName(tSymbol)
		
		
		' When a position is found, a first bar older than the stored last bar still needs a
		' merge; otherwise the file is opened for writing at that position.
		If GetBarPosition(tSymbol, atBars(0).dDate, tHistHdr, dLastBarDate, lPosition) Then
			If atBars(0).dDate < dLastBarDate Then
				bUpdateInsert = True
			Else
                oStream = OpenFile(sFile, IO.FileMode.Open, IO.FileAccess.Write, IO.FileShare.None, mbFileLocking, LOCK_TIMEOUT)
			End If
		ElseIf (dLastBarDate <> #1/1/1900#) AndAlso (atBars(0).dDate < dLastBarDate) Then
			bUpdateInsert = True
		Else
            oStream = OpenFile(sFile, IO.FileMode.Append, IO.FileAccess.Write, IO.FileShare.None, mbFileLocking, LOCK_TIMEOUT)
		End If
		
		' Merging goes through UpdateHistory with bAppendOnly False, so stored bars outside the
		' new dates are kept.
		If bUpdateInsert Then
			UpdateHistory(tSymbol, atBars, nNumBars, False)
			Exit Sub
		End If
		
		Try
			oBinaryWriter = New System.IO.BinaryWriter(oStream, System.Text.Encoding.ASCII)
			
			If oStream.Length = 0 Then
				tHistHdr.nVersion = 2
				tHistHdr.nPriceType = SymbolTypeToPriceType(tSymbol.nType) 'use new bar format
				tHistHdr.tSymbol = tSymbol
				tHistHdr.ToBinary(oBinaryWriter)
			Else
				If lPosition > 0 Then oBinaryWriter.BaseStream.Seek(lPosition, System.IO.SeekOrigin.Begin)
			End If
			
			For i = 0 To nNumBars - 1
				atBars(i).ToBinary(oBinaryWriter, tHistHdr.nPriceType)
			Next 
			
		Finally
			If oStream IsNot Nothing Then
                CloseFile(oStream, mbFileLocking)
                oStream = Nothing
            End If
			If oBinaryWriter IsNot Nothing Then
				oBinaryWriter.Close()
				oBinaryWriter = Nothing
			End If
		End Try
		
	End Sub
	
	Public Sub AppendHistory(ByVal tSymbol As TypeSymbol, ByVal tBar As TypeBar)
		
		Dim atBars(0) As TypeBar
		atBars(0) = tBar
		
		AppendHistory(tSymbol, atBars, 1)
	End Sub
	
	''' <summary>
	''' Merges bars into the stored unadjusted history by date and rewrites the file only when
	''' something changed. It returns whether a write happened.
	''' </summary>
	Public Function UpdateHistory(ByVal tSymbol As TypeSymbol, ByVal atBars() As TypeBar, ByVal nNumBars As Integer, ByVal bAppendOnly As Boolean) As Boolean
		
		Dim bDirty As Boolean
		Dim bInsert As Boolean
        Dim atCurrentBars() As TypeBar
		Dim nNumCurrentBars As Integer
        Dim nIndex As Integer
		Dim i As Integer
		Dim sDir As String
		
		
		If nNumBars = 0 Then Return False
		sDir = GetHistoryPath(tSymbol)
		If Not DirectoryExists(sDir) Then MkDir(sDir)
		' Loading unadjusted bars keeps split and dividend adjustments out of the rewritten file.
		' With no stored history, the new bars are saved as given and the result is True.
		If Not LoadUnadjustedHistory(tSymbol, GetHistoryFileName(tSymbol), atCurrentBars, nNumCurrentBars) Then
			SaveHistory(tSymbol, atBars, nNumBars, False)
			bDirty = True
		Else
            ' Append-only mode first drops every stored bar dated before the first new bar. For
            ' example, stored days 1 to 5 with new bars from day 3 keep only days 3, 4 and 5.
            If bAppendOnly Then
                nIndex = System.Array.BinarySearch(atCurrentBars, atBars(0).dDate)
                If nIndex < 0 Then nIndex = Not nIndex
                If nIndex > 0 Then
                    Array.Copy(atCurrentBars, nIndex, atCurrentBars, 0, nNumCurrentBars - nIndex)
                    nNumCurrentBars -= nIndex
                    ReDim Preserve atCurrentBars(nNumCurrentBars - 1)
                    bDirty = True
                End If
            End If
			For i = 0 To nNumBars - 1
                ' On a miss the array grows by one and the tail shifts right to open the insertion
                ' slot. For example, stored days 1, 2 and 5 plus day 3 give insertion point 2 and
                ' the result 1, 2, 3, 5.
                nIndex = System.Array.BinarySearch(atCurrentBars, atBars(i).dDate)
                If nIndex < 0 Then
                    nIndex = Not nIndex
                    If nIndex < 0 Then nIndex = 0

                    ReDim Preserve atCurrentBars(nNumCurrentBars)
                    Array.Copy(atCurrentBars, nIndex, atCurrentBars, nIndex + 1, nNumCurrentBars - nIndex)
                    nNumCurrentBars += 1
                    bInsert = True
                Else
                    bInsert = False
                End If

                ' An existing same-date bar is replaced only when CompareTo reports a difference.
                ' Resending identical bars therefore leaves bDirty unset and skips the rewrite.
                If bInsert OrElse (atCurrentBars(nIndex).CompareTo(atBars(i)) <> 0) Then
                    atCurrentBars(nIndex) = atBars(i)
                    bDirty = True
                End If
            Next

            ' The whole merged array is rewritten in non-append mode, which also refreshes the
            ' symbol's history info.
            If bDirty Then
                SaveHistory(tSymbol, atCurrentBars, nNumCurrentBars, False)
            End If
		End If

        Return bDirty

	End Function
	
	''' <summary>
	''' Removes stored bars dated from dStartDate to dEndDate inclusive, then rewrites the file, or
	''' deletes it when no bars remain.
	''' </summary>
	Public Sub DeleteHistory(ByVal tSymbol As TypeSymbol, ByVal dStartDate As Date, ByVal dEndDate As Date)
		
		Dim atBars() As TypeBar
        Dim bDirty As Boolean
		Dim nNumBars As Integer
        Dim nIndex1 As Integer
		Dim i As Integer
		
		
		If Not LoadUnadjustedHistory(tSymbol, GetHistoryFileName(tSymbol), atBars, nNumBars) Then Exit Sub
		nIndex1 = System.Array.BinarySearch(atBars, dStartDate)
		If nIndex1 < 0 Then
            nIndex1 = Not nIndex1
            ' A start date after the last bar means there is nothing to delete.
            If nIndex1 >= nNumBars Then Exit Sub
			If nIndex1 < 0 Then nIndex1 = 0
		End If
		
		' The loop bound is fixed at entry. The count check exits once bars have been removed, and
		' stepping i back re-examines the slot that received the next bar.
		For i = nIndex1 To nNumBars - 1
            If i >= nNumBars Then Exit For
            If atBars(i).dDate > dEndDate Then Exit For
            If atBars(i).dDate >= dStartDate Then
                If i + 1 < nNumBars Then
                    ' Later bars shift left over the removed one; the array keeps its length, but
                    ' only the first nNumBars are saved.
                    Array.Copy(atBars, i + 1, atBars, i, nNumBars - i - 1)
                End If
                nNumBars -= 1
                bDirty = True
                i -= 1
            End If
        Next

        If bDirty Then
            ' Removing every bar deletes the history file without a backup instead of writing an
            ' empty one.
            If nNumBars <= 0 Then
                DeleteHistory(tSymbol, False, False)
            Else
                SaveHistory(tSymbol, atBars, nNumBars, False)
            End If
        End If
		
	End Sub
	
	''' <summary>
	''' The symbol is removed from its symbol database when that database exists, and its history
	''' file is then deleted without a backup.
	''' </summary>
	Public Sub DeleteSymbol(ByVal tSymbol As TypeSymbol)
		
		Dim oDatabase As CClientDatabase
		
		oDatabase = GetSymbolsDatabase(tSymbol.sCountry, tSymbol.nType)
		If oDatabase IsNot Nothing Then
			oDatabase.DeleteSymbol(tSymbol)
		End If
		
		DeleteHistory(tSymbol, False, False)
	End Sub
	
	''' <summary>
	''' Returns False only when there is no history file to delete; a backup is made first when
	''' bBackupOriginal is set.
	''' </summary>
	Public Function DeleteHistory(ByVal tSymbol As TypeSymbol, Optional ByVal bBackupOriginal As Boolean = False, Optional ByVal bForceBackup As Boolean = False) As Boolean
		
		Dim sHistFile As String
		
		sHistFile = GetHistoryFileName(tSymbol)
		
		If Not File.Exists(sHistFile) Then Return False
		If bBackupOriginal Then Call BackupHistory(tSymbol, bForceBackup)
		
		File.Delete(sHistFile)
		
		Return True
		
	End Function
	
	''' <summary>
	''' Copies the history file to the same name with ".bak" appended. An existing backup is kept,
	''' and True returned, unless bForceBackup replaces it.
	''' </summary>
	Public Function BackupHistory(ByVal tSymbol As TypeSymbol, Optional ByVal bForceBackup As Boolean = False) As Boolean
		
		Dim sHistFile As String
		Dim sBackupFile As String
		
		sHistFile = GetHistoryFileName(tSymbol)
		If Not File.Exists(sHistFile) Then Return False
		
		sBackupFile = sHistFile & ".bak"
		If File.Exists(sBackupFile) Then
			If bForceBackup Then
				File.Delete(sBackupFile)
			Else
                Return True
            End If
		End If
		
		File.Copy(sHistFile, sBackupFile)
		Return True
		
	End Function
	
	Public Function SaveBinaryData(ByVal nFileType As enuFileType, ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, ByVal dDate As Date, ByVal bArchive As Boolean, ByVal abyData() As Byte) As Boolean
		
		Dim sFileName As String
		
		sFileName = GetFileName(nFileType, sCountry, nSymbolType, dDate, bArchive)
		' Nothing or empty data is logged and not written, leaving any existing file in place.
		If (abyData Is Nothing) OrElse (abyData.Length = 0) Then
            LogMsg("SaveBinaryData", "Empty file. Data not saved (" & sFileName & ").")
			Return False
		End If
		
		Return SaveBinaryData(sFileName, abyData)
		
	End Function
	
	''' <summary>
	''' Writes to a sibling file named with "TMP" appended, then locks and deletes the target and
	''' renames the temp file into its place. Exceptions propagate, so True means the sequence
	''' completed.
	''' </summary>
	Public Function SaveBinaryData(ByVal sFileName As String, ByVal abyData() As Byte) As Boolean
		
        Dim oStream As IO.FileStream
		Dim sTempFile As String
		
		sTempFile = sFileName & "TMP"
        oStream = New IO.FileStream(sTempFile, IO.FileMode.Create, IO.FileAccess.Write)
		Try
			oStream.Write(abyData, 0, abyData.Length)
			' The target is locked before deletion, and the temp stream is closed before the
			' rename because an open handle would block it.
			LockFile(sFileName, IO.FileShare.None, LOCK_TIMEOUT)
			File.Delete(sFileName)
			oStream.Close()
            VelnoMex.modAppUtils.RenameFile(sTempFile, sFileName, 3)
		Finally
			' Close may run twice here, which FileStream allows. A temp file left behind by a
			' failed rename is deleted, and the target lock is always released.
			oStream.Close()
			If File.Exists(sTempFile) Then File.Delete(sTempFile)
			UnlockFile(sFileName)
		End Try
		
		Return True
		
	End Function
	
	''' <summary>
	''' Concatenates the unfiltered symbol lists of every type in manAllTypes. The result stays
	''' Nothing with a zero count when no type yields symbols.
	''' </summary>
	Public Sub GetSymbolList(ByVal sCountry As String, ByRef atSymbols() As TypeHistoryInfo, ByRef nNumSymbols As Integer)
		
		Dim i As Integer
		Dim a_tSymbolList() As TypeHistoryInfo
		Dim nNumSymbolsList As Integer
		
		nNumSymbols = 0
		atSymbols = Nothing
		
		For i = 0 To manAllTypes.Length - 1
			nNumSymbolsList = 0
			Call GetFilteredSymbolList(sCountry, manAllTypes(i), False, 0, 0, a_tSymbolList, nNumSymbolsList)
			If nNumSymbolsList > 0 Then
				' The output grows by each type's count and that list is copied in after the
				' symbols already gathered.
				ReDim Preserve atSymbols(nNumSymbols + nNumSymbolsList - 1)
				a_tSymbolList.CopyTo(atSymbols, nNumSymbols)
				nNumSymbols = nNumSymbols + nNumSymbolsList
			End If
		Next 
		
		
	End Sub
	
	''' <summary>
	''' Converts the list name to a symbol type with SymbolListToTypeEx and returns that type's
	''' unfiltered list.
	''' </summary>
	Public Sub GetSymbolList(ByVal sCountry As String, ByVal sList As String, ByRef atSymbols() As TypeHistoryInfo, ByRef nNumSymbols As Integer)
		GetFilteredSymbolList(sCountry, SymbolListToTypeEx(sList), False, 0, 0, atSymbols, nNumSymbols)
	End Sub
	
	Public Sub GetFilteredSymbolList(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal bETFFilter As Boolean, ByVal nFamilyID As Integer, ByVal nCategoryID As Integer, ByRef atSymbols() As TypeHistoryInfo, ByRef nNumSymbols As Integer)
		
		Dim oClientDatabase As CClientDatabase
		
		' With no database for the country and type, the outputs are left exactly as the caller
		' passed them.
		oClientDatabase = GetSymbolsDatabase(sCountry, nType)
		If oClientDatabase Is Nothing Then Exit Sub
		
		' Fund databases receive the class's mnFundsGroups before the query, so fund results
		' depend on that setting.
		If nType = enuSymbolType.enuSymbolTypeFund Then
            oClientDatabase.FundsGroups = mnFundsGroups
        End If
		
		Call oClientDatabase.GetFilteredSymbolList(nType, bETFFilter, nFamilyID, nCategoryID, atSymbols, nNumSymbols)
		
	End Sub
	
	''' <summary>
	''' Passes the filter and active-only flag to the symbol database for this country and type;
	''' with no database, the outputs are untouched.
	''' </summary>
	Public Sub GetSymbolListSQL(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal sFilter As String, ByVal bActiveOnly As Boolean, ByRef atSymbols() As TypeSymbol, ByRef nNumSymbols As Integer)
		
		Dim oClientDatabase As CClientDatabase
		
		oClientDatabase = GetSymbolsDatabase(sCountry, nType)
		If oClientDatabase Is Nothing Then Exit Sub
		
		oClientDatabase.GetSymbolList(sFilter, bActiveOnly, atSymbols, nNumSymbols)
		
	End Sub
	
	Public Sub GetSymbolListFullSQL(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal sSQL As String, ByRef atSymbols() As TypeSymbol, ByRef nNumSymbols As Integer)
		
		Dim oClientDatabase As CClientDatabase = GetSymbolsDatabase(sCountry, nType)
		If oClientDatabase Is Nothing Then Exit Sub
		
		oClientDatabase.GetSymbolListFullSQL(sSQL, atSymbols, nNumSymbols)
		
	End Sub
	
	Public Sub GetHistoryInfoSQL(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal sFilter As String, ByVal bActiveOnly As Boolean, ByRef atSymbols() As TypeHistoryInfo, ByRef nNumSymbols As Integer)
		
		Dim oClientDatabase As CClientDatabase = GetSymbolsDatabase(sCountry, nType)
		If oClientDatabase Is Nothing Then Exit Sub
		
		oClientDatabase.GetHistoryInfoSQL(sFilter, bActiveOnly, atSymbols, nNumSymbols)
		
	End Sub
	
	Public Sub GetNumSymbolSQL(ByVal nType As enuSymbolType, ByVal sFilter As String, ByVal bActiveOnly As Boolean, ByRef nNumSymbols As Integer)
		
		' Looks up the database with an empty country string, so the count comes from whichever
		' database GetSymbolsDatabase returns for that.
		Dim oClientDatabase As CClientDatabase = GetSymbolsDatabase("", nType)
		If oClientDatabase Is Nothing Then Exit Sub
		
		oClientDatabase.GetNumberOfSymbols(sFilter, bActiveOnly, nNumSymbols)
		
	End Sub
	
	''' <summary>
	''' Tries each type in manAllTypes order, so the first database that knows the symbol supplies
	''' tInfo.
	''' </summary>
	Public Function GetSymbolInfo(ByVal sCountry As String, ByVal sSymbol As String, ByRef tInfo As TypeHistoryInfo) As Boolean
		
		Dim i As Integer
		Dim oDatabase As CClientDatabase
		
		For i = 0 To manAllTypes.Length - 1
			oDatabase = GetSymbolsDatabase(sCountry, manAllTypes(i))
			If oDatabase IsNot Nothing Then
				If oDatabase.GetSymbolInfo(sSymbol, tInfo) Then
					Return True
				End If
			End If
		Next 
		
		Return False
		
	End Function
	
	''' <summary>
	''' Same search order as GetSymbolInfo, but it calls each database's GetSymbolInfoDirect.
	''' </summary>
	Public Function GetSymbolInfoDirect(ByVal sCountry As String, ByVal sSymbol As String, ByRef tInfo As TypeHistoryInfo) As Boolean
		
		Dim i As Integer
		Dim oDatabase As CClientDatabase
		
		For i = 0 To manAllTypes.Length - 1
			oDatabase = GetSymbolsDatabase(sCountry, manAllTypes(i))
			If oDatabase IsNot Nothing Then
				If oDatabase.GetSymbolInfoDirect(sSymbol, tInfo) Then
					Return True
				End If
			End If
		Next 
		
		Return False
		
	End Function
	
	''' <summary>
	''' Queries only the database for the given type, returning False when there is none.
	''' </summary>
	Public Function GetSymbolInfo(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal sSymbol As String, ByRef tInfo As TypeHistoryInfo) As Boolean
		
		Dim oDatabase As CClientDatabase
		
		oDatabase = GetSymbolsDatabase(sCountry, nType)
		If oDatabase Is Nothing Then
			Return False
		Else
			Return oDatabase.GetSymbolInfo(sSymbol, tInfo)
		End If
		
	End Function
	
	''' <summary>
	''' Forwards to the type's database; with no database, the call does nothing.
	''' </summary>
	Public Sub SetSymbolInfo(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal sSymbol As String, ByVal tInfo As TypeHistoryInfo, ByVal bRefresh As Boolean)
		
		Dim oClientDatabase As CClientDatabase = GetSymbolsDatabase(sCountry, nType)
		If oClientDatabase Is Nothing Then Exit Sub
		
		oClientDatabase.SetSymbolInfo(sSymbol, tInfo, bRefresh)
		
	End Sub
	
	Public Sub SetHistoryStartDate(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal sSymbol As String, ByVal dStartDate As Date)
		
		Dim oClientDatabase As CClientDatabase = GetSymbolsDatabase(sCountry, nType)
		If oClientDatabase Is Nothing Then Exit Sub
		
		oClientDatabase.SetHistoryStartDate(sSymbol, dStartDate, False)
		
	End Sub
	
	Public Sub SetSymbolInfo(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal asSymbols() As String, ByVal nNumSymbols As Integer, ByVal atInfo() As TypeHistoryInfo)
		
		Dim oClientDatabase As CClientDatabase
		
		oClientDatabase = GetSymbolsDatabase(sCountry, nType)
		If oClientDatabase Is Nothing Then Exit Sub
		
		oClientDatabase.SetSymbolInfo(asSymbols, nNumSymbols, atInfo)
		
	End Sub
	
	''' <summary>
	''' Returns False when no database exists for the country and type, otherwise whatever the
	''' database's SetHistoryInfo returns.
	''' </summary>
	Public Function SetHistoryInfo(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal sSymbol As String, ByVal tInfo As TypeHistoryInfo, ByVal bRefresh As Boolean) As Boolean
		
		Dim oClientDatabase As CClientDatabase
		
		oClientDatabase = GetSymbolsDatabase(sCountry, nType)
		If oClientDatabase Is Nothing Then
			Return False
		Else
			Return oClientDatabase.SetHistoryInfo(sSymbol, tInfo, bRefresh)
		End If
		
	End Function
	
	''' <summary>
	''' Derives history info from sorted bars. For days 1, 2 and 3 this gives start day 1 (if
	''' bStartDate), end day 3, the previous close from day 2 and the last quote from day 3.
	''' </summary>
	Public Sub SetHistoryInfo(ByVal tSymbol As TypeSymbol, ByVal atBars() As TypeBar, ByVal nNumBars As Integer, ByVal bStartDate As Boolean, ByVal bRefresh As Boolean)
		
		Dim tInfo As TypeHistoryInfo
		
		If nNumBars = 0 Then Exit Sub
		
		tInfo.tSymbol = tSymbol
		
		If bStartDate Then
			tInfo.dStartDate = atBars(0).dDate
		Else
			' Without bStartDate the start date is set to #1/1/1900#, the same no-date value used
			' by the append paths.
			tInfo.dStartDate = #1/1/1900#
		End If
		
		tInfo.dEndDate = atBars(nNumBars - 1).dDate
		If nNumBars > 1 Then
			tInfo.fPrevClose = atBars(nNumBars - 2).tQuote.fClose
		Else
			' With a single bar there is no previous close, so Single.MinValue is stored instead.
			tInfo.fPrevClose = Single.MinValue
		End If
		
		tInfo.tLastBar = atBars(nNumBars - 1).tQuote
		
		Call SetHistoryInfo(tSymbol.sCountry, tSymbol.nType, tSymbol.sSymbol, tInfo, bRefresh)
		
	End Sub

    ''' <summary>
    ''' Forwards the parallel symbol and info arrays to the type's database in one call.
    ''' </summary>
    Public Sub SetHistoryInfo(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal asSymbols() As String, ByVal nNumSymbols As Integer, ByVal atInfo() As TypeHistoryInfo)

        Dim oClientDatabase As CClientDatabase

        oClientDatabase = GetSymbolsDatabase(sCountry, nType)
        If oClientDatabase Is Nothing Then
            Exit Sub
        Else
            Call oClientDatabase.SetHistoryInfo(asSymbols, nNumSymbols, atInfo)
        End If

    End Sub

    ''' <summary>
    ''' Reads a named numeric field from the symbol's database, returning False when no database
    ''' exists for its country and type.
    ''' </summary>
    Public Function GetFieldDouble(ByVal tSymbol As TypeSymbol, ByVal sField As String, ByRef dValue As Double) As Boolean

        Dim oClientDatabase As CClientDatabase = GetSymbolsDatabase(tSymbol.sCountry, tSymbol.nType)
        If oClientDatabase Is Nothing Then
            Return False
        Else

            Return oClientDatabase.GetFieldDouble(tSymbol, sField, dValue)

        End If

    End Function

    ''' <summary>
    ''' Asks the type's database to refresh its symbol info.
    ''' </summary>
    Public Sub RefreshSymbolInfo(ByVal sCountry As String, ByVal nType As enuSymbolType)

        Dim oClientDatabase As CClientDatabase

        oClientDatabase = GetSymbolsDatabase(sCountry, nType)
        If oClientDatabase Is Nothing Then Exit Sub

        oClientDatabase.Refresh(True)

    End Sub

    ''' <summary>
    ''' Scans the files of every type in manAllTypes and appends each non-empty result to the
    ''' combined output.
    ''' </summary>
    Public Sub GetSymbolListFromFiles(ByVal sCountry As String, ByRef atSymbols() As TypeHistoryInfo, ByRef nNumSymbols As Integer, ByVal oThread As CThread)

        Dim i As Integer
        Dim a_tSymbolList() As TypeHistoryInfo
        Dim nNumSymbolsList As Integer

        nNumSymbols = 0
        atSymbols = Nothing

        For i = 0 To manAllTypes.Length - 1
            Call GetSymbolListFromFiles(sCountry, manAllTypes(i), a_tSymbolList, nNumSymbolsList, oThread)
            If nNumSymbolsList > 0 Then
                ReDim Preserve atSymbols(nNumSymbols + nNumSymbolsList - 1)
                a_tSymbolList.CopyTo(atSymbols, nNumSymbols)
                nNumSymbols = nNumSymbols + nNumSymbolsList
            End If
        Next

    End Sub

    ''' <summary>
    ''' Converts the symbol type to its folder name with SymbolTypeToPath and scans by list name.
    ''' </summary>
    Public Sub GetSymbolListFromFiles(ByVal sCountry As String, ByVal nType As enuSymbolType, ByRef atSymbols() As TypeHistoryInfo, ByRef nNumSymbols As Integer, ByVal oThread As CThread)
        GetSymbolListFromFiles(sCountry, SymbolTypeToPath(nType), atSymbols, nNumSymbols, oThread)
    End Sub

    Public Sub GetSymbolListFromFiles(ByVal sCountry As String, ByVal sList As String, ByRef atSymbols() As TypeHistoryInfo, ByRef nNumSymbols As Integer, ByVal oThread As CThread)
        ' Delegates with empty strings, #1/1/1900# and Nothing for the extra parameters.
        GetSymbolListFromFiles(sCountry, sList, atSymbols, nNumSymbols, oThread, "", "", #1/1/1900#, Nothing)
    End Sub
End Class
