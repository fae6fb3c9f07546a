' Handles the file-backed data of CFileDatabase for each country and symbol type: dated quote and
' correction files, existence checks for split and history files, install checks, and access to
' the client symbols database. LoadData, SaveData and UpdateData route an enuFileType to the
' quote, correction, split or fundamentals routines, and types kept in the client database only
' get a log line. Quote and correction files are read whole into a MemoryStream and parsed by
' stream overloads. Single-record saves and UpdateQuotes read, change and write back through one
' stream held open with FileShare.None. Bulk saves write a side file with a TMP suffix and then
' swap it in under LockFile. DataTable rows are written as pipe-positioned text through
' SaveDataRecord and UpdateDataRecord.
Option Strict Off
Option Explicit On

Imports System.IO
Imports ZenveLor
Imports ZenveLor.modFileSystem
Imports VelnoMex.modAppUtils
Imports ZenveLor.modStatusInfo
Imports ZenveLor.modDeclarations
Imports ZenveLor.COmniReset
Imports VTNDSServices110.CNDSNetworkConfig
Imports ZenveLor.CWaitOpenObjects
Imports VelnoMex.modCommon
Imports System.Collections.Generic
Imports ZenveLor.modLocalize
Imports ZenveLor.modOTError
Imports VelnoMex.modDBUtils
Imports ZenveLor.modFunCriteria
Imports ZenveLor.CProgressStatus

'File Data Sources
Partial Public Class CFileDatabase
    Inherits COmniDatabase

    ''' <summary>
    ''' Reads and writes the date on the client symbols database for this country and symbol type.
    ''' Unlike the partial-batch members below, neither accessor checks whether GetSymbolsDatabase
    ''' returned Nothing.
    ''' </summary>
    Public Property LastHistUpdateDate(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType) As Date
        Get
            Dim db As CClientDatabase = GetSymbolsDatabase(sCountry, nSymbolType)
            Return db.LastHistUpdateDate()
        End Get
        Set(ByVal dLastHistUpdateDate As Date)
            Dim db As CClientDatabase = GetSymbolsDatabase(sCountry, nSymbolType)
            db.LastHistUpdateDate() = dLastHistUpdateDate
        End Set
    End Property


    ''' <summary>
    ''' Returns False when no symbols database is available for the country and type, so callers can
    ''' ask before anything is opened.
    ''' </summary>
    Public Function IsDatabaseSetForPartialBatchDownload(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType) As Boolean
        Dim db As CClientDatabase = GetSymbolsDatabase(sCountry, nSymbolType)
        If db Is Nothing Then Return False
        Return db.IsSetForPartialBatchDownload()
    End Function
    ''' <summary>
    ''' When no symbols database exists, the getter returns False and the setter silently does
    ''' nothing.
    ''' </summary>
    Public Property JustSetForPartialBatchDownload(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType) As Boolean
        Get
            Dim db As CClientDatabase = GetSymbolsDatabase(sCountry, nSymbolType)
            If db Is Nothing Then Return False
            Return db.JustSetForPartialDownload()
        End Get
        Set(ByVal Value As Boolean)
            Dim db As CClientDatabase = GetSymbolsDatabase(sCountry, nSymbolType)
            If db Is Nothing Then Exit Property
            db.JustSetForPartialDownload() = Value
        End Set
    End Property
    ''' <summary>
    ''' Closes the symbols database for the matching type, compacts its file by name and reopens it.
    ''' WaitOpenObjectsFinished runs first so that pending opens complete before the handle is
    ''' disposed.
    ''' </summary>
    Public Sub CompactDatabase(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType)
        Call WaitOpenObjectsFinished()
        Dim nType As Integer
        ' madbSymbols is indexed in parallel with manAllTypes. Only the first matching slot that
        ' holds a database is compacted; a matching slot holding Nothing is skipped and the search
        ' goes on.
        For nType = 0 To manAllTypes.Length - 1
            If manAllTypes(nType) = nSymbolType Then
                If Not (madbSymbols(nType) Is Nothing) Then
                    madbSymbols(nType).Dispose()
                    Dim sSymbolsDatabase As String = GetSymbolsDatabaseName(sCountry, manAllTypes(nType))
                    ' The reopen sits in Finally, so the database object is opened again even when
                    ' DBCompact throws, and the caller still sees the exception.
                    Try
                        Call DBCompact(sSymbolsDatabase)
                    Finally
                        madbSymbols(nType).Open()
                    End Try
                    Exit For
                End If
            End If
        Next nType
    End Sub

    ''' <summary>
    ''' Instance form that checks under this object's msRootPath.
    ''' </summary>
    Public Function IsDatabaseInstalled(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, Optional ByVal bFromCD As Boolean = False) As Boolean
        Return IsDatabaseInstalled(msRootPath, sCountry, nSymbolType, bFromCD)
    End Function

    ''' <summary>
    ''' A database counts as installed when its working file exists. For a CD install, the history A
    ''' subfolder must also hold at least one file matching the .his pattern.
    ''' </summary>
    Public Shared Function IsDatabaseInstalled(ByVal sPath As String, ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, ByVal bFromCD As Boolean) As Boolean
        'We check for the working database since when we install a database from a CD,
        'we first copy from the CD to the working database (in the same temp folder)
        Dim sSymbolsDatabase As String = GetSymbolsDatabaseName(sPath, sCountry, nSymbolType, enuDatabaseType.enuWorking)
        Dim bRet As Boolean = System.IO.File.Exists(sSymbolsDatabase)
        If bRet Then
            ' This extra check runs only after the working file has been found. Without bFromCD,
            ' the result is just whether that file exists.
            If bFromCD Then
                sSymbolsDatabase = GetHistoryPath(sPath, sCountry, nSymbolType) & "\A"
                If Not System.IO.Directory.Exists(sSymbolsDatabase) Then Return False
                ' Dir returns an empty string when nothing matches, so the length test below
                ' decides the result.
                Dim sFile As String = Dir(sSymbolsDatabase & "\*.his")
                If sFile Is Nothing OrElse sFile.Length = 0 Then
                    Return False
                Else
                    Return True
                End If
            End If
        End If
        Return bRet
    End Function

    ''' <summary>
    ''' Each *Exists helper builds the file name with the matching Get*FileName and tests that path,
    ''' so the load routines and these checks always agree on the path.
    ''' </summary>
    Public Function QuotesExists(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal dDate As Date) As Boolean
        Return FileExists(GetQuotesFileName(sCountry, nType, dDate))
    End Function


    Public Function CorrectionsExists(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal bCacheCorr As Boolean, ByVal dDate As Date) As Boolean
        Return FileExists(GetCorrectionsFileName(sCountry, nType, bCacheCorr, dDate))
    End Function


    Public Function HistoryExists(ByVal tSymbol As TypeSymbol) As Boolean
        Return FileExists(GetHistoryFileName(tSymbol))
    End Function

    Public Function SplitsExists(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal dDate As Date, ByVal bArchive As Boolean, ByVal bDividends As Boolean) As Boolean
        Return FileExists(GetSplitsFileName(sCountry, nType, dDate, bArchive, bDividends))
    End Function
    ''' <summary>
    ''' Dispatches a load by file type. bTimeStamps is ByRef, so the loader reports whether the file
    ''' carries timestamps, and oData receives the SortedList keyed by symbol. bArchive is used only
    ''' for splits and dividends.
    ''' </summary>
    Public Function LoadData(ByVal nFileType As enuFileType, ByVal sCountry As String, ByVal nType As enuSymbolType,
                             ByVal dDate As Date, ByVal bArchive As Boolean, ByRef bTimeStamps As Boolean,
                             ByRef oData As SortedList) As Boolean
        Select Case nFileType
            Case enuFileType.enuQuote
                Return LoadQuotes(sCountry, nType, dDate, bTimeStamps, oData)
            Case enuFileType.enuCorrections
                Return LoadCorrections(sCountry, nType, False, dDate, bTimeStamps, oData)
            Case enuFileType.enuCacheCorrections
                Return LoadCorrections(sCountry, nType, True, dDate, bTimeStamps, oData)
            Case enuFileType.enuSplits
                Return LoadSplits(sCountry, nType, dDate, bArchive, False, bTimeStamps, oData)
            Case enuFileType.enuDividends
                Return LoadSplits(sCountry, nType, dDate, bArchive, True, bTimeStamps, oData)
            Case enuFileType.enuFundamental
                Return LoadFundamentals(sCountry, nType, dDate, bTimeStamps, oData)
            ' These types are not read from binary files here. The branch logs and returns True so
            ' that a caller iterating over all file types treats them as done.
            Case enuFileType.enuDatabaseUpdate
                Log(TL("DatabaseUpgrade is not loaded from Client DB"))
                Return True
            Case enuFileType.enuFunCriteria
                Log(TL("FunCriteria is not loaded from Client DB"))
                Return True
            Case enuFileType.enuFunIndustryGroup
                Log(TL("FundamentalGroup data not loaded from Client DB"))
                Return True
            Case enuFileType.enuFunFolders
                Log(TL("Fundamental Folder data not loaded from Client DB"))
                Return True
            Case enuFileType.enuFunLists
                Log(TL("FundamentalList data not loaded from Client DB"))
                Return True
            Case enuFileType.enuGroupTrader
                Log(TL("GroupTrader data not binary, included into client DB database"))
                Return True
            ' An unknown enum value throws, and the message carries its integer value.
            Case Else
                Throw New ApplicationException("Invalid file type: " & CInt(nFileType))
        End Select
    End Function

    ''' <summary>
    ''' Same routing as LoadData, except that enuFundamental is also only logged here. Only quotes,
    ''' both kinds of corrections, splits and dividends are written.
    ''' </summary>
    Public Sub SaveData(ByVal nFileType As enuFileType, ByVal sCountry As String, ByVal nType As enuSymbolType,
                        ByVal dDate As Date, ByVal bArchive As Boolean, ByRef bTimeStamps As Boolean,
                        ByRef oNewData As SortedList)
        Select Case nFileType
            Case enuFileType.enuQuote
                Call SaveQuotes(sCountry, nType, dDate, bTimeStamps, oNewData)
            Case enuFileType.enuCorrections
                Call SaveCorrections(sCountry, nType, False, dDate, bTimeStamps, oNewData)
            Case enuFileType.enuCacheCorrections
                Call SaveCorrections(sCountry, nType, True, dDate, bTimeStamps, oNewData)
            Case enuFileType.enuSplits
                Call SaveSplits(sCountry, nType, dDate, bArchive, False, bTimeStamps, oNewData)
            Case enuFileType.enuDividends
                Call SaveSplits(sCountry, nType, dDate, bArchive, True, bTimeStamps, oNewData)
            Case enuFileType.enuDatabaseUpdate
                Log(TL("DatabaseSave not Saved from Client DB"))
            Case enuFileType.enuFunCriteria
                Log(TL("FundamentalCriteria not Saved from Client DB"))
            Case enuFileType.enuFunIndustryGroup
                Log(TL("Fundamental IndustryGroup data not Saved from Client DB"))
            Case enuFileType.enuFunFolders
                Log(TL("Fundamental Folder data not Saved from Client DB"))
            Case enuFileType.enuFunLists
                Log(TL("FundamentalList data not Saved from Client DB"))
            Case enuFileType.enuFundamental
                Log(TL("Fundamentals data not Saved from Client DB"))
            Case enuFileType.enuGroupTrader
                Log(TL("Group trader data not saved as binary, it is included into client DB"))
            Case Else
                Throw New ApplicationException("Invalid file type: " & CInt(nFileType))
        End Select
    End Sub

    ''' <summary>
    ''' Merge form of SaveData. The update routines combine oNewData with what is already on disk
    ''' instead of replacing the file, and the same set of types is logged and skipped.
    ''' </summary>
    Public Sub UpdateData(ByVal nFileType As enuFileType, ByVal sCountry As String, ByVal nType As enuSymbolType,
                          ByVal dDate As Date, ByVal bArchive As Boolean, ByRef bTimeStamps As Boolean,
                          ByRef oNewData As SortedList)
        Select Case nFileType
            Case enuFileType.enuQuote
                Call UpdateQuotes(sCountry, nType, dDate, bTimeStamps, oNewData)
            Case enuFileType.enuCorrections
                Call UpdateCorrections(sCountry, nType, False, dDate, bTimeStamps, oNewData)
            Case enuFileType.enuCacheCorrections
                Call UpdateCorrections(sCountry, nType, True, dDate, bTimeStamps, oNewData)
            Case enuFileType.enuSplits
                Call UpdateSplits(sCountry, nType, dDate, bArchive, False, bTimeStamps, oNewData)
            Case enuFileType.enuDividends
                Call UpdateSplits(sCountry, nType, dDate, bArchive, True, bTimeStamps, oNewData)
            Case enuFileType.enuDatabaseUpdate
                Log(TL("DatabaseUpdate not updated from Client DB"))
            Case enuFileType.enuFunCriteria
                Log(TL("FundamentalCriteria not updated from Client DB"))
            Case enuFileType.enuFunIndustryGroup
                Log(TL("Fundamental IndustryGroup data not updated from Client DB"))
            Case enuFileType.enuFunFolders
                Log(TL("Fundamental Folder data not updated from Client DB"))
            Case enuFileType.enuFunLists
                Log(TL("FundamentalList data not updated from Client DB"))
            Case enuFileType.enuFundamental
                Log(TL("Fundamentals data not updated from Client DB"))
            Case enuFileType.enuGroupTrader
                Log(TL("Group trader data not updated as binary, it is included in the Client DB"))
            Case Else
                Throw New ApplicationException("Invalid file type: " & CInt(nFileType))
        End Select
    End Sub

    ''' <summary>
    ''' Writes every row of the table as one text record through SaveDataRecord. sRowData starts
    ''' empty for each row and is built field by field.
    ''' </summary>
    Public Sub SaveInitialDataSet(ByVal dtDataRows As DataTable, ByVal oWriter As StreamWriter)
        Dim oRow As DataRow
        Dim nColumn As Integer
        ' Columns whose position is past this value are skipped, so only the client-side fields
        ' reach the record. The loop still visits every column but writes nothing for the rest.
        Dim nLastFundamentalsInfoPosition As Integer = GetLastClientFieldPosition(dtDataRows.Columns)
        Dim sRowData As String

        For Each oRow In dtDataRows.Rows
            sRowData = String.Empty
            For nColumn = 0 To dtDataRows.Columns.Count - 1
                If nColumn <= nLastFundamentalsInfoPosition Then
                    SaveFundamentalsInfoField(oRow(nColumn), sRowData)
                End If
            Next

            Call SaveDataRecord(oWriter, sRowData)
        Next
    End Sub

    ''' <summary>
    ''' Writes only the columns listed in anSortedColumns, padding with pipe characters so each
    ''' value keeps its column position, and sends each row to UpdateDataRecord instead of
    ''' SaveDataRecord.
    ''' </summary>
    Public Sub SaveChangedDataSet(ByVal dtDataRows As DataTable, ByVal oWriter As StreamWriter, ByVal anSortedColumns() As Integer)
        Dim nColumn As Integer
        Dim nLastColumn As Integer = dtDataRows.Columns.Count - 1
        Dim sRowData As String
        Dim oRow As DataRow
        Dim nCurrent As Integer
        Dim nSortedColumn As Integer
        For Each oRow In dtDataRows.Rows
            sRowData = String.Empty
            nCurrent = 0
            'Write data to the file
            For nSortedColumn = 0 To anSortedColumns.Length - 1
                ' nCurrent is the column position the text has reached. Example: with five columns
                ' and anSortedColumns {1, 3}, one pipe is added before column 1, nCurrent becomes
                ' 2, one pipe is added before column 3, and nCurrent ends at 4. The indices must
                ' be ascending; an index at or below nCurrent gets no padding.
                Do While nCurrent < anSortedColumns(nSortedColumn)
                    sRowData = sRowData & "|"
                    nCurrent = nCurrent + 1
                Loop
                SaveFundamentalsInfoField(oRow.Item(anSortedColumns(nSortedColumn)), sRowData)
                nCurrent = nCurrent + 1
            Next
            ' Trailing padding stops at nLastColumn, which is Count - 1. In the example above
            ' nCurrent is already 4, so no pipes are added after the last written field.
            Do While nCurrent < nLastColumn
                sRowData = sRowData & "|"
                nCurrent = nCurrent + 1
            Loop
            Call UpdateDataRecord(oWriter, sRowData)
        Next

    End Sub

    ''' <summary>
    ''' Loads the whole quotes file for the date and picks out one symbol. The timestamp flag is
    ''' passed as a literal, so the file's flag is not returned to the caller.
    ''' </summary>
    Public Function LoadQuote(ByVal dDate As Date, ByVal tSymbol As TypeSymbol, ByRef oQuote As CSymbolQuote) As Boolean
        Dim oQuotes As SortedList = Nothing
        If Not LoadQuotes(tSymbol.sCountry, tSymbol.nType, dDate, False, oQuotes) Then
            oQuote = Nothing
            Return False
        Else
            ' The non-generic SortedList indexer yields Nothing for a missing key, so a symbol
            ' absent from the file gives False instead of an exception.
            oQuote = oQuotes(tSymbol.sSymbol)
            If oQuote Is Nothing Then
                Return False
            Else
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' Replaces or adds one symbol's quote in the dated file. The stream stays open with
    ''' FileShare.None across the read, the change and the write, so no other writer can slip in
    ''' between.
    ''' </summary>
    Public Sub SaveQuote(ByVal dDate As Date, ByVal oQuote As CSymbolQuote)
        Dim fileQuotesBuffer As FileStream
        Dim sFile As String
        Dim ePriceType As enuPriceType
        Dim tempBuffer() As Byte
        Dim bTimeStamps As Boolean
        Dim listQuotes As SortedList
        Dim tempStream As System.IO.MemoryStream

        sFile = GetQuotesFileName(oQuote.tSymbol.sCountry, oQuote.tSymbol.nType, dDate)
        fileQuotesBuffer = OpenFile(sFile, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None, mbFileLocking, LOCK_TIMEOUT)
        ePriceType = SymbolTypeToPriceType(oQuote.tSymbol.nType)

        Try
            ' An existing file is parsed from a memory copy so its flag and quotes are kept. An
            ' empty or just-created file starts a new list instead.
            If fileQuotesBuffer.Length > 0 Then    'Read
                ReDim tempBuffer(CInt(fileQuotesBuffer.Length) - 1)
                fileQuotesBuffer.Read(tempBuffer, 0, tempBuffer.Length)
                tempStream = New System.IO.MemoryStream(tempBuffer)
                Try
                    LoadQuotes(tempStream, sFile, oQuote.tSymbol.sCountry, oQuote.tSymbol.nType, bTimeStamps, listQuotes)
                Finally
                    tempStream.Close()
                    tempStream = Nothing
                End Try
                ' The old entry is removed first because SortedList.Add throws on a duplicate key.
                If listQuotes.Contains(oQuote.tSymbol.sSymbol) Then
                    listQuotes.Remove(oQuote.tSymbol.sSymbol)
                End If
            Else
                ' New files are written with timestamps on.
                bTimeStamps = True
                listQuotes = New SortedList(1)
            End If
            listQuotes.Add(oQuote.tSymbol.sSymbol, oQuote)
            ' Writes the merged list back through the same stream that was read, still under the
            ' exclusive open.
            SaveQuotes(fileQuotesBuffer, ePriceType, bTimeStamps, listQuotes)
        Finally
            CloseFile(fileQuotesBuffer, mbFileLocking)
            fileQuotesBuffer = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Returns False with an empty list when the file is missing, so callers can enumerate the
    ''' result without a null check. Otherwise it returns what the stream parser reports.
    ''' </summary>
    Public Overloads Function LoadQuotes(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal dDate As Date, ByRef bTimeStamps As Boolean, ByRef listQuotes As SortedList) As Boolean

        If Not QuotesExists(sCountry, nType, dDate) Then
            listQuotes = New SortedList
            Return False
        End If

        Dim sFile As String = GetQuotesFileName(sCountry, nType, dDate)
        ' The file is opened for shared reading only long enough to copy its bytes. It is closed
        ' before parsing, so it is not held while the quotes are built.
        Dim fileQuotesBuffer As FileStream = OpenFile(sFile, FileMode.Open, FileAccess.Read, FileShare.Read, mbFileLocking, LOCK_TIMEOUT)
        Dim tempBuffer() As Byte
        Try
            ReDim tempBuffer(CInt(fileQuotesBuffer.Length) - 1)
            fileQuotesBuffer.Read(tempBuffer, 0, tempBuffer.Length)
        Finally
            CloseFile(fileQuotesBuffer, mbFileLocking)
            fileQuotesBuffer = Nothing
        End Try


        ' Clearing tempBuffer leaves the MemoryStream as the only holder of the bytes.
        Dim tempStream As System.IO.MemoryStream = New System.IO.MemoryStream(tempBuffer)
        tempBuffer = Nothing

        Dim bRet As Boolean
        Try
            bRet = LoadQuotes(tempStream, sFile, sCountry, nType, bTimeStamps, listQuotes)
        Finally
            tempStream.Close()
            tempStream = Nothing
        End Try
        Return bRet


    End Function

    ''' <summary>
    ''' Full rewrite of a dated quotes file. The quotes directory is created when missing, the list
    ''' is serialized into memory, and the result replaces the file through a TMP side file.
    ''' </summary>
    Public Overloads Sub SaveQuotes(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal dDate As Date, ByVal bTimeStamps As Boolean, ByVal listQuotes As SortedList)
        Dim ePriceType As enuPriceType
        Dim nSize As Integer
        Dim tempStream As System.IO.MemoryStream
        Dim fileQuotesBuffer As FileStream
        Dim sFile As String
        Dim sFileSav As String

        Dim sPath As String = GetQuotesPath(sCountry, nType)
        If Not DirectoryExists(sPath) Then MkDir(sPath)

        ePriceType = SymbolTypeToPriceType(nType)
        ' Capacity hint only, since the MemoryStream grows as needed. Each quote takes
        ' TypeQuote.Size plus 4 bytes, and with timestamps Len of a Double adds 8 more. If Size
        ' were 40, ten quotes would reserve 440 bytes, or 520 with timestamps.
        nSize = listQuotes.Count * (TypeQuote.Size(ePriceType) + 4)
        If bTimeStamps Then nSize = nSize + listQuotes.Count * Len(CDbl(0))
        tempStream = New System.IO.MemoryStream(nSize)
        SaveQuotes(tempStream, SymbolTypeToPriceType(nType), bTimeStamps, listQuotes)

        sFile = GetQuotesFileName(sCountry, nType, dDate)
        ' The new content is written completely to the side file before the real file is touched.
        ' A failure while writing therefore leaves the old file in place.
        sFileSav = sFile & "TMP"
        fileQuotesBuffer = New FileStream(sFileSav, FileMode.Create, FileAccess.Write)
        Try
            ' GetBuffer can return more bytes than were written, so only Length bytes are copied.
            fileQuotesBuffer.Write(tempStream.GetBuffer(), 0, CInt(tempStream.Length))
            ' LockFile and UnlockFile bracket the delete and rename of the real file name;
            ' UnlockFile runs in Finally.
            LockFile(sFile, FileShare.None, LOCK_TIMEOUT)
            System.IO.File.Delete(sFile)
            ' The side file is closed before RenameFile so that this handle does not keep it open
            ' during the rename.
            fileQuotesBuffer.Close()
            RenameFile(sFileSav, sFile, 3)
        Finally
            fileQuotesBuffer.Close()
            ' Closing again is harmless. If the rename did not happen, the leftover side file is
            ' deleted here so it cannot build up.
            If System.IO.File.Exists(sFileSav) Then System.IO.File.Delete(sFileSav)
            UnlockFile(sFile)
            tempStream.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Writes the list straight to a file at the given path, without the side-file swap or
    ''' LockFile.
    ''' </summary>
    Public Overloads Sub SaveQuotes(ByVal sFile As String, ByVal nPriceType As enuPriceType, ByVal bTimeStamps As Boolean, ByVal listQuotes As SortedList)
        Dim nSize As Integer = listQuotes.Count * (TypeQuote.Size(nPriceType) + 4)
        If bTimeStamps Then nSize = nSize + listQuotes.Count * Len(CDbl(0))
        Dim tempStream As System.IO.MemoryStream = New System.IO.MemoryStream(nSize)
        SaveQuotes(tempStream, nPriceType, bTimeStamps, listQuotes)
        Dim fileQuotesBuffer As FileStream = New FileStream(sFile, System.IO.FileMode.Create, System.IO.FileAccess.Write)
        Try
            fileQuotesBuffer.Write(tempStream.GetBuffer(), 0, CInt(tempStream.Length))
        Catch ex As Exception
            Throw ex
        Finally
            fileQuotesBuffer.Close()
            tempStream.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Merges newQuotes into the dated quotes file under an exclusive open. The merged list is
    ''' written back using the timestamp setting found in the file, so the file keeps its existing
    ''' format.
    ''' </summary>
    Public Overloads Sub UpdateQuotes(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal dDate As Date, ByVal bTimeStamps As Boolean, ByVal newQuotes As SortedList)
        Dim ePriceType As enuPriceType
        Dim tempStream As System.IO.MemoryStream
        Dim fileQuotesBuffer As FileStream
        Dim listQuotes As SortedList
        Dim tempBuffer() As Byte
        Dim sFile As String = GetQuotesFileName(sCountry, nType, dDate)
        Dim bFileTimeStamps As Boolean
        Dim oSymbolQuote As CSymbolQuote
        Dim enumSymbolQuotes As IEnumerator

        fileQuotesBuffer = OpenFile(sFile, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None, mbFileLocking, LOCK_TIMEOUT)
        ePriceType = SymbolTypeToPriceType(nType)

        Try
            'First we load the current quotes file if it exists and update with new quotes
            bFileTimeStamps = bTimeStamps
            ' bFileTimeStamps starts as the caller's flag and is overwritten by the file's flag
            ' when an existing file is parsed. A new file is therefore written in the caller's
            ' format.
            If fileQuotesBuffer.Length > 0 Then    'Read
                ReDim tempBuffer(CInt(fileQuotesBuffer.Length) - 1)
                fileQuotesBuffer.Read(tempBuffer, 0, tempBuffer.Length)
                tempStream = New System.IO.MemoryStream(tempBuffer)
                Try
                    If LoadQuotes(tempStream, sFile, sCountry, nType, bFileTimeStamps, listQuotes) Then
                        ' Runs only when the file has timestamps and the caller's data does not.
                        ' Each incoming quote whose posted date is at or before the year-1900
                        ' cutoff gets the load date at midnight, so it is not saved with an empty
                        ' stamp.
                        If bFileTimeStamps And Not bTimeStamps Then  'need to strip timestamps
                            enumSymbolQuotes = newQuotes.Values.GetEnumerator
                            Do While enumSymbolQuotes.MoveNext
                                oSymbolQuote = enumSymbolQuotes.Current
                                ' These are the caller's own CSymbolQuote objects, so the changed
                                ' dDatePosted is also visible in newQuotes after the call.
                                If oSymbolQuote.dDatePosted <= #1/1/1900# Then
                                    oSymbolQuote.dDatePosted = dDate.Date
                                End If
                            Loop
                        End If
                    End If
                Finally
                    tempStream.Close()
                    tempStream = Nothing
                End Try
            Else
                listQuotes = New SortedList
            End If

            ' The merge runs against the list loaded from disk, or an empty list for a new file,
            ' before the single write-back below.
            UpdateQuotes(newQuotes, listQuotes, bFileTimeStamps)

            'Now we create a new quotes file with the new quotes
            SaveQuotes(fileQuotesBuffer, ePriceType, bFileTimeStamps, listQuotes)
        Finally
            CloseFile(fileQuotesBuffer, mbFileLocking)
            fileQuotesBuffer = Nothing
        End Try

    End Sub


    '   *----------------------------------------------------
    '   *----------------------------------------------------
    '   
    '   QuotesTimeStamps (ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal dDate As Date) As Boolean
    '      
    '      Purpose: Obtain the bTimeStamps flag from the quotes file
    '      
    '      Where:   ByVal sCountry As String
    '                  Input: Country 2 chars abbreviation for the symbol list we are filtering.
    '                  
    '               ByVal nType As enuSymbolType
    '                  Input: which Symbol Type (Stock or Future) we are filtering.
    '                  
    '               ByVal dDate As Date
    '                  Input: Which date we are loading.
    '
    '      Returns: True or False
    '      
    '   *----------------------------------------------------
    '   *----------------------------------------------------
    Public Function QuotesTimeStamps(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal dDate As Date) As Boolean
        ' A missing file reports False without opening anything.
        If Not QuotesExists(sCountry, nType, dDate) Then
            Return False
        End If

        Dim sFile As String = GetQuotesFileName(sCountry, nType, dDate)
        ' Opened directly with FileStream rather than through OpenFile, so mbFileLocking and
        ' LOCK_TIMEOUT do not apply. Only the header is read.
        Dim fileCorrectionsBuffer As New System.IO.FileStream(sFile, FileMode.Open)
        Dim binReader As New System.IO.BinaryReader(fileCorrectionsBuffer, System.Text.Encoding.ASCII)
        Dim tHeader As TypeQuotesHeader
        Try
            tHeader.FromBinary(binReader)
            ' Header versions above 2 are rejected with an exception instead of returning a flag
            ' from an unknown layout.
            If tHeader.nVersion > 2 Then
                Throw New ApplicationException(sFile & ": Invalid file version (" & CInt(tHeader.nVersion) & "). Possible corrupted file.")
            End If
            QuotesTimeStamps = tHeader.bTimeStamps
        Finally
            fileCorrectionsBuffer.Close()
            fileCorrectionsBuffer = Nothing
            binReader.Close()
            binReader = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Corrections counterpart of LoadQuote. bCacheCorr chooses the cache or the normal corrections
    ''' file. When the load fails, oCorrection is left as passed in.
    ''' </summary>
    Public Function LoadCorrection(ByVal dDate As Date, ByVal tSymbol As TypeSymbol, ByVal bCacheCorr As Boolean, ByRef oCorrection As CSymbolCorrection) As Boolean
        Dim oCorrections As SortedList
        ' LoadCorrections supplies an empty list when the file is missing, but this early return
        ' happens before any lookup.
        If Not LoadCorrections(tSymbol.sCountry, tSymbol.nType, bCacheCorr, dDate, False, oCorrections) Then Return False
        oCorrection = oCorrections(tSymbol.sSymbol)
        If oCorrection Is Nothing Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Replaces or adds one symbol's correction using the same exclusive read, change and write
    ''' sequence as SaveQuote, on the cache or the normal corrections file.
    ''' </summary>
    Public Sub SaveCorrection(ByVal dDate As Date, ByVal bCacheCorr As Boolean, ByVal oCorrection As CSymbolCorrection)
        Dim fileCorrectionsBuffer As FileStream
        Dim sFile As String
        Dim ePriceType As enuPriceType
        Dim tempBuffer() As Byte
        Dim bTimeStamps As Boolean
        Dim listCorrections As SortedList
        Dim tempStream As System.IO.MemoryStream

        sFile = GetCorrectionsFileName(oCorrection.tSymbol.sCountry, oCorrection.tSymbol.nType, bCacheCorr, dDate)
        fileCorrectionsBuffer = OpenFile(sFile, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None, mbFileLocking, LOCK_TIMEOUT)
        ePriceType = SymbolTypeToPriceType(oCorrection.tSymbol.nType)

        Try
            ' An existing file is parsed so its timestamp flag is kept; an empty one gets a new
            ' list.
            If fileCorrectionsBuffer.Length > 0 Then    'Read
                ReDim tempBuffer(CInt(fileCorrectionsBuffer.Length) - 1)
                fileCorrectionsBuffer.Read(tempBuffer, 0, tempBuffer.Length)
                tempStream = New System.IO.MemoryStream(tempBuffer)
                Try
                    LoadCorrections(tempStream, sFile, oCorrection.tSymbol.sCountry, oCorrection.tSymbol.nType, bTimeStamps, listCorrections)
                Finally
                    tempStream.Close()
                    tempStream = Nothing
                End Try
                If listCorrections.Contains(oCorrection.tSymbol.sSymbol) Then
                    listCorrections.Remove(oCorrection.tSymbol.sSymbol)
                End If
            Else
                ' New correction files, like new quote files, are written with timestamps on.
                bTimeStamps = True
                listCorrections = New SortedList(1)
            End If
            listCorrections.Add(oCorrection.tSymbol.sSymbol, oCorrection)
            SaveCorrections(fileCorrectionsBuffer, ePriceType, bTimeStamps, listCorrections)
        Finally
            CloseFile(fileCorrectionsBuffer, mbFileLocking)
            fileCorrectionsBuffer = Nothing
        End Try
    End Sub


    ''' <summary>
    ''' Same flow as the date-based LoadQuotes: a missing file gives an empty list and False.
    ''' Otherwise the bytes are copied under a shared read, the file is closed, and the copy is
    ''' parsed.
    ''' </summary>
    Public Overloads Function LoadCorrections(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal bCacheCorr As Boolean, ByVal dDate As Date, ByRef bTimeStamps As Boolean, ByRef listCorrections As SortedList) As Boolean

        If Not CorrectionsExists(sCountry, nType, bCacheCorr, dDate) Then
            listCorrections = New SortedList
            Return False
        End If

        Dim sFile As String = GetCorrectionsFileName(sCountry, nType, bCacheCorr, dDate)
        Dim fileCorrectionsBuffer As FileStream = OpenFile(sFile, FileMode.Open, FileAccess.Read, FileShare.Read, mbFileLocking, LOCK_TIMEOUT)
        Dim tempBuffer() As Byte
        Try
            ReDim tempBuffer(CInt(fileCorrectionsBuffer.Length) - 1)
            fileCorrectionsBuffer.Read(tempBuffer, 0, tempBuffer.Length)
        Finally
            CloseFile(fileCorrectionsBuffer, mbFileLocking)
            fileCorrectionsBuffer = Nothing
        End Try


        ' Parsing runs from this in-memory copy after the file has already been closed.
        Dim tempStream As System.IO.MemoryStream = New System.IO.MemoryStream(tempBuffer)

        Dim bRet As Boolean
        Try
            bRet = LoadCorrections(tempStream, sFile, sCountry, nType, bTimeStamps, listCorrections)
        Finally
            tempStream.Close()
            tempStream = Nothing
        End Try
        Return bRet

    End Function

    ''' <summary>
    ''' Full rewrite of a dated corrections file through a TMP side file, following the same order
    ''' as the quotes SaveQuotes: write the side file, lock, delete the original, close the side
    ''' file, rename, then clean up in Finally.
    ''' </summary>
    Public Overloads Sub SaveCorrections(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal bCacheCorr As Boolean, ByVal dDate As Date, ByVal bTimeStamps As Boolean, ByVal listCorrections As SortedList)
        Dim ePriceType As enuPriceType
        Dim nSize As Integer
        Dim tempStream As System.IO.MemoryStream
        Dim fileCorrectionsBuffer As FileStream
        Dim sFile As String
        Dim sFileSav As String
        Dim sPath As String

        sPath = GetCorrectionsPath(sCountry, nType)
        If Not DirectoryExists(sPath) Then MkDir(sPath)

        ePriceType = SymbolTypeToPriceType(nType)
        ' Capacity hint: the header size plus, for each correction, TypeCorrection.Size for this
        ' price type and timestamp flag plus 8 bytes. The stream grows if the estimate is short.
        nSize = TypeCorrectionsHeader.Size + listCorrections.Count * (TypeCorrection.Size(ePriceType, bTimeStamps) + 8)
        tempStream = New System.IO.MemoryStream(nSize)
        SaveCorrections(tempStream, SymbolTypeToPriceType(nType), bTimeStamps, listCorrections)

        sFile = GetCorrectionsFileName(sCountry, nType, bCacheCorr, dDate)
        sFileSav = sFile & "TMP"
        fileCorrectionsBuffer = New FileStream(sFileSav, FileMode.Create, FileAccess.Write)
        Try
            fileCorrectionsBuffer.Write(tempStream.GetBuffer(), 0, CInt(tempStream.Length))
            LockFile(sFile, FileShare.None, LOCK_TIMEOUT)
            System.IO.File.Delete(sFile)
            fileCorrectionsBuffer.Close()
            RenameFile(sFileSav, sFile, 3)
        Finally
            fileCorrectionsBuffer.Close()
            If System.IO.File.Exists(sFileSav) Then System.IO.File.Delete(sFileSav)
            UnlockFile(sFile)
            tempStream.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Writes the corrections straight to the given path without the side-file swap or LockFile.
    ''' </summary>
    Public Overloads Sub SaveCorrections(ByVal sFile As String, ByVal nPriceType As enuPriceType, ByVal bTimeStamps As Boolean, ByVal listCorrections As SortedList)
        Dim nSize As Integer = TypeCorrectionsHeader.Size + listCorrections.Count * (TypeCorrection.Size(nPriceType, bTimeStamps) + 8)
        ' This overload adds 8 bytes per entry when timestamps are on, on top of the
        ' timestamp-aware TypeCorrection.Size. It only affects the starting capacity of the memory
        ' stream.
        If bTimeStamps Then nSize = nSize + listCorrections.Count * Len(CDbl(0))
        Dim tempStream As System.IO.MemoryStream = New System.IO.MemoryStream(nSize)
        SaveCorrections(tempStream, nPriceType, bTimeStamps, listCorrections)
        Dim fileCorrectionsBuffer As FileStream = New FileStream(sFile, FileMode.Create, FileAccess.Write)
        Try
            fileCorrectionsBuffer.Write(tempStream.GetBuffer(), 0, CInt(tempStream.Length))
        Catch ex As Exception
            Throw ex
        Finally
            fileCorrectionsBuffer.Close()
            tempStream.Close()
        End Try
    End Sub


End Class
