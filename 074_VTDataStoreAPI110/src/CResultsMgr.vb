' Keeps one results table per strategy in a DAO database and gives callers CResult objects that
' read and write it. Initialize must run first: it stores the database, the path and the strategy,
' and builds a new cache. It then creates the table with its three indexes, or raises if an
' existing table lacks them, and rebuilds four stored parameterized queries. The delete methods
' prune rows, some by joining against a symbol list linked in for the duration of the call. The
' shared helpers write and read strings with a one-byte length prefix.
Option Strict On

Imports System.Runtime.InteropServices

Imports ZenveLor
Imports ZenveLor.modOTError
Imports ZenveLor.modConstants

Imports VelnoMex.modDBUtils
Imports VelnoMex.modFileUtils
Imports VelnoMex.modUtility

Imports dao


''' <summary>
''' ComClass exposes the public members to COM clients; the two GUIDs identify the class and its
''' interface, so changing them breaks registered clients.
''' </summary>
<ComClass("EDF5445F-0F28-419C-AB3D-F7799969C409", "60CFE0D3-77A6-4DFD-A02C-A9E9F405588C")> _
Public Class CResultsMgr

#Region " Consts "
    ''' <summary>
    ''' Every table name is this prefix plus SafeTableName(strategy), so each strategy gets its own
    ''' table in the same database.
    ''' </summary>
    Private Const RESULTS_PREFIX As String = "Results_"

    ''' <summary>
    ''' Query names are the table name plus one of these suffixes, so queries for different
    ''' strategies in one database do not collide.
    ''' </summary>
    Private Const QUERYDEF_INSERT_NAME As String = "_INSERT_RESULTS"
    Private Const QUERYDEF_UPDATE_NAME As String = "_UPDATE_RESULTS"
    Private Const QUERYDEF_DELETE_ALL_NAME As String = "_DELETE_ALL_RESULTS"
    Private Const QUERYDEF_DELETE_ITEM_NAME As String = "_DELETE_ITEM_RESULTS"

    ''' <summary>
    ''' IndexesExist looks for these suffixes, while CreateResultsTable writes the same suffixes as
    ''' literals; the two must stay identical or a freshly created table fails the index check on
    ''' the next Initialize.
    ''' </summary>
    Private Const INDEX_NAME_SEEK As String = "_SEEK_RESULTS"
    Private Const INDEX_NAME_UPDATE As String = "_UPDATE_RESULTS"
    Private Const INDEX_NAME_SYMBOL_DELETE As String = "_DELETE_SYMBOL_RESULTS"
#End Region

#Region " Interface "
    ''' <summary>
    ''' Only drops the cache reference; moDBResults is not closed, since that database was supplied
    ''' by the caller of Initialize.
    ''' </summary>
    Public Sub Dispose()
        Const sPROC As String = "Dispose"

        Dim sNativeInfo As String = String.Empty

        Try
            moCache = Nothing

            System.GC.SuppressFinalize(Me)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ' Runs only when FilterNativeException accepts the exception; the filter also fills
            ' sNativeInfo, which is appended to the logged stack, and any other exception
            ' propagates to the caller.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
#End Region

#Region " Public Methods "
    ''' <summary>
    ''' Returns Nothing before Initialize and after Dispose.
    ''' </summary>
    Friend ReadOnly Property Cache() As CDataCache
        Get
            Cache = moCache
        End Get
    End Property

    ''' <summary>
    ''' Clears every cached entry, not one symbol's; moCache is Nothing until Initialize has run.
    ''' </summary>
    Public Sub ResetCache()
        Const sPROC As String = "ResetCache"

        Dim sNativeInfo As String = String.Empty

        Try
            moCache.Reset()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Sub Initialize(ByVal sResultsPath As String, ByVal sStrategy As String, ByVal oDBResults As Database)
        Const sPROC As String = "Initialize"

        Dim sNativeInfo As String = String.Empty
        Dim sTableName As String

        Try
            ' Each Initialize replaces the cache, so nothing cached for a previous strategy or
            ' database survives.
            moCache = New CDataCache(4000)

            moDBResults = oDBResults
            msResultsPath = sResultsPath
            msStrategy = sStrategy
            sTableName = RESULTS_PREFIX & SafeTableName(sStrategy)

            ' Refresh makes DAOTableExists see tables created since the collection was last read,
            ' for example by DeleteAllResults through another connection.
            moDBResults.TableDefs.Refresh()

            ' A missing table is built with all three indexes, but an existing table without them
            ' is rejected rather than repaired; the raise skips SetupQueryDefs.
            If DAOTableExists(moDBResults, sTableName) = False Then
                CreateResultsTable(sTableName)
            ElseIf IndexesExist(sTableName) = False Then
                Err.Raise(-1, "CResultsMgr.Initialize", "Table: " & sTableName & " does not have valid indexes.")
            End If

            ' Query definitions are rebuilt on every Initialize so their SQL always names the
            ' current table.
            SetupQueryDefs(sTableName)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public ReadOnly Property ResultsPath() As String
        Get
            Const sPROC As String = "ResultsPath"

            Dim sNativeInfo As String = String.Empty

            Try
                ResultsPath = msResultsPath
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Deletes result rows whose Symbol has no match in FocusList, matching on Symbol alone and
    ''' ignoring Country and Exchange.
    ''' </summary>
    Public Sub DeleteResultsNotInFL(ByVal sProfilePath As String, ByVal sResultsTable As String)
        Const sPROC As String = "DeleteResultsNotInFL"

        Dim sNativeInfo As String = String.Empty
        Dim bImportedFocusList As Boolean
        Dim sSQL As String

        Try
            ' An empty name falls back to the current strategy's table.
            If sResultsTable.Length = 0 Then
                sResultsTable = RESULTS_PREFIX & SafeTableName(msStrategy)
            End If

            moDBResults.TableDefs.Refresh()

            ' With no results table there is nothing to prune.
            If DAOTableExists(moDBResults, sResultsTable) = False Then
                Exit Sub
            End If

            ' FocusList is linked from the profile database only when absent, and
            ' bImportedFocusList makes sure only a link created here is removed afterwards.
            If DAOTableExists(moDBResults, "FocusList") = False Then
                DAOCreateLinkedTable(moDBResults, "FocusList", "FocusList", sProfilePath)
                bImportedFocusList = True
            End If

            ' The LEFT JOIN leaves FocusList.Symbol NULL for unlisted symbols; with results for A
            ' and B and FocusList holding only A, every B row is deleted.
            sSQL = "DELETE [" & sResultsTable & "].* FROM " & _
                "[" & sResultsTable & "] LEFT JOIN [FocusList] ON " & _
                "[" & sResultsTable & "].[Symbol] = [FocusList].[Symbol] WHERE [FocusList].[Symbol] IS NULL"
            moDBResults.Execute(sSQL)

            If bImportedFocusList = True Then
                DAODeleteTable(moDBResults, "FocusList")
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes rows that fail sKeepFilter or whose Symbol is missing from the chosen list;
    ''' sKeepFilter is raw SQL placed in the WHERE clause and may use columns of both joined tables.
    ''' </summary>
    Public Sub DeleteResultsByFilter(ByVal sProfilePath As String, ByVal sOmniDataDBPath As String, ByVal sResultsTable As String, ByVal sKeepFilter As String, ByVal bStaticList As Boolean)
        Const sPROC As String = "DeleteResultsByFilter"

        Dim sNativeInfo As String = String.Empty
        Dim bDeleteList As Boolean
        Dim sSQL As String
        Dim sListPath As String
        Dim sTableName As String

        Try
            If sResultsTable.Length = 0 Then
                sResultsTable = RESULTS_PREFIX & SafeTableName(msStrategy)
            End If

            moDBResults.TableDefs.Refresh()

            If DAOTableExists(moDBResults, sResultsTable) = False Then
                Exit Sub
            End If

            ' A static list is FocusList from the profile database; otherwise it is the Symbols
            ' table from the OmniData database.
            sListPath = CStr(IIf(bStaticList = True, sProfilePath, sOmniDataDBPath))
            sTableName = CStr(IIf(bStaticList = True, "FocusList", "Symbols"))

            ' As in DeleteResultsNotInFL, bDeleteList makes sure only a table linked by this call
            ' is removed.
            If DAOTableExists(moDBResults, sTableName) = False Then
                DAOCreateLinkedTable(moDBResults, sTableName, sTableName, sListPath)
                bDeleteList = True
            End If

            ' With sKeepFilter "[DataSingle] > 0", a listed symbol's row holding 0 is deleted. A
            ' row where the filter yields Null gives NOT Null = Null, so it is kept unless its
            ' symbol is unlisted.
            sSQL = "DELETE [" & sResultsTable & "].* FROM " & _
                "[" & sResultsTable & "] LEFT JOIN [" & sTableName & "] ON " & _
                "[" & sResultsTable & "].[Symbol] = [" & sTableName & "].[Symbol] " & _
                "WHERE NOT (" & sKeepFilter & ") OR [" & sTableName & "].[Symbol] IS NULL"
            moDBResults.Execute(sSQL)

            If bDeleteList Then
                DAODeleteTable(moDBResults, sTableName)
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Removes every row for the symbol across all UniqueIDs, periodicities, dates and items, using
    ''' the four columns covered by the symbol delete index.
    ''' </summary>
    Public Sub DeleteSymbolResults(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType)
        Const sPROC As String = "DeleteSymbolResults"

        Dim sNativeInfo As String = String.Empty
        Dim sSQL As String
        Dim sTableName As String

        Try
            ' CStr on the enum gives its numeric value, matching the INT SymbolType column.
            sTableName = RESULTS_PREFIX & SafeTableName(msStrategy)

            'delete record from data file
            sSQL = "DELETE FROM [" & sTableName & "] WHERE [Symbol]='" & SQLFixup(sSymbol) & "' AND [Country]='" & SQLFixup(sCountry) & "' AND [Exchange]='" & SQLFixup(sExchange) & "' AND [SymbolType]=" & CStr(nSymbolType)

            moDBResults.Execute(sSQL)

            ' The whole cache is reset because entries for the deleted symbol would otherwise be
            ' served after their rows are gone.
            moCache.Reset()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Works without an instance: it opens its own connection by path, drops the strategy's table
    ''' and closes the connection in Finally even on failure. No instance's cache or stored queries
    ''' are touched; a later Initialize recreates the table and rebuilds the queries.
    ''' </summary>
    Public Shared Sub DeleteAllResults(ByVal sResultsPath As String, ByVal sStrategy As String)
        Const sPROC As String = "DeleteAllResults"

        Dim sNativeInfo As String = String.Empty
        Dim sTableName As String
        Dim oData As Database = Nothing

        Try
            sTableName = RESULTS_PREFIX & SafeTableName(sStrategy)

            oData = goDBEngine.OpenDatabase(sResultsPath)

            If DAOTableExists(oData, sTableName) = True Then
                oData.Execute("DROP TABLE [" & sTableName & "]")
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        Finally
            If oData IsNot Nothing Then
                oData.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Instance variant using the open connection; it has no handler, so errors reach the caller,
    ''' and it resets the cache after the drop.
    ''' </summary>
    Private Sub DeleteAllResults()
        Const sPROC As String = "DeleteAllResults"

        Dim sTableName As String
        Dim sSQL As String

        sTableName = RESULTS_PREFIX & SafeTableName(msStrategy)

        If DAOTableExists(moDBResults, sTableName) = True Then
            sSQL = "DROP TABLE [" & sTableName & "]"
            moDBResults.Execute(sSQL)
        End If

        'clean up cache
        moCache.Reset()
    End Sub

    ''' <summary>
    ''' The ten-column primary key makes one row per UniqueID, symbol identity, periodicity,
    ''' compression, date, item and item number. A value lives in DataSingle, DataDate or DataBlob.
    ''' </summary>
    Private Sub CreateResultsTable(ByVal sTableName As String)
        Const sPROC As String = "CreateResultsTable"

        Dim sSQL As String

        sSQL = "CREATE TABLE [" & sTableName & "] " & _
            "([UniqueID]         TEXT(255) NOT NULL, " & _
            "[Symbol]            TEXT(255) NOT NULL, " & _
            "[Country]           TEXT(255) NOT NULL, " & _
            "[Exchange]          TEXT(255) NOT NULL, " & _
            "[SymbolType]        INT NOT NULL, " & _
            "[Periodicity]       INT NOT NULL, " & _
            "[Compression]       INT NOT NULL, " & _
            "[Date]              DATE, " & _
            "[Item]              TEXT(255) NOT NULL, " & _
            "[ItemNr]            INT NOT NULL, " & _
            "[DataSingle]        SINGLE, " & _
            "[DataDate]          DATE, " & _
            "[DataBlob]          IMAGE, " & _
            "Primary Key ([UniqueID], [Symbol], [Country], [Exchange], [SymbolType], [Periodicity], [Compression], [Date], [Item], [ItemNr]))"

        moDBResults.Execute(sSQL)

        'add seek based index
        sSQL = "Create Index [" & sTableName & "_SEEK_RESULTS] ON [" & sTableName & "] ([UniqueID], [Symbol], [Country], [Exchange], [SymbolType], [Periodicity], [Compression], [Date], [Item], [ItemNr]);"

        moDBResults.Execute(sSQL)

        'add unique item update based index
        sSQL = "Create Index [" & sTableName & "_UPDATE_RESULTS] ON [" & sTableName & "] ([Periodicity], [Compression], [Date], [Item], [ItemNr]);"

        moDBResults.Execute(sSQL)

        'add symbol only index (used during deletion of symbol)
        sSQL = "Create Index [" & sTableName & "_DELETE_SYMBOL_RESULTS] ON [" & sTableName & "] ([Symbol], [Country], [Exchange], [SymbolType]);"

        moDBResults.Execute(sSQL)
    End Sub

    ''' <summary>
    ''' Always builds a CResult, even if the recordset could not be opened; it then receives Nothing
    ''' as its recordset.
    ''' </summary>
    Public Function GetResult(ByVal sUniqueID As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As CVotingResultBase
        Const sPROC As String = "GetStock"

        Dim sNativeInfo As String = String.Empty
        Dim oResult As CResult
        Dim dtbStocks As Recordset
        Dim sTableName As String

        Try
            dtbStocks = Nothing

            sTableName = RESULTS_PREFIX & SafeTableName(msStrategy)

            Try
                ' A table-type recordset is needed because only that type accepts the Index
                ' property.
                dtbStocks = moDBResults.OpenRecordset(sTableName, RecordsetTypeEnum.dbOpenTable)
                dtbStocks.Index = sTableName & INDEX_NAME_SEEK
            Catch excpt As Exception

            End Try

            ' Passing Me lets the CResult reach this manager's Cache and QueryDef members.
            oResult = New CResult(Me, sUniqueID, sSymbol, sCountry, sExchange, nSymbolType, sTableName, dtbStocks)

            GetResult = oResult
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Counts indexes whose names match any of the three expected names, ignoring case. A table
    ''' with PrimaryKey plus all three returns True after the third match; missing any one leaves
    ''' the count at 2 and returns False.
    ''' </summary>
    Private Function IndexesExist(ByVal sTableName As String) As Boolean
        Const sPROC As String = "IndexExists"

        Dim nCount As Integer
        Dim i As Integer
        Dim nValidCount As Integer

        nCount = moDBResults.TableDefs(sTableName).Indexes.Count - 1

        ' Index names are unique within a table, so one index cannot be counted twice.
        For i = 0 To nCount

            If StrComp(moDBResults.TableDefs(sTableName).Indexes(i).Name, sTableName & INDEX_NAME_SEEK, CompareMethod.Text) = 0 Or _
                StrComp(moDBResults.TableDefs(sTableName).Indexes(i).Name, sTableName & INDEX_NAME_UPDATE, CompareMethod.Text) = 0 Or _
                StrComp(moDBResults.TableDefs(sTableName).Indexes(i).Name, sTableName & INDEX_NAME_SYMBOL_DELETE, CompareMethod.Text) = 0 Then

                nValidCount = nValidCount + 1
            End If

            If nValidCount = 3 Then
                Exit For
            End If

        Next i

        If nValidCount = 3 Then
            IndexesExist = True
        Else
            IndexesExist = False
        End If
    End Function

    Private Sub SetupQueryDefs(ByVal sTableName As String)
        Const sPROC As String = "CreateQueryDefs"

        Dim sUpdateSQL As String
        Dim sInsertSQL As String
        Dim sDeleteAllSQL As String
        Dim sDeleteItemSQL As String
        Dim i As Integer
        Dim nErrNumber As Integer
        Dim sErrDescription As String

        ' The numeric labels 1 to 10 exist so the handler can report through Erl which step
        ' failed.
        On Error GoTo ErrorHandler

1:      Do While i < moDBResults.QueryDefs.Count
            If StrComp(moDBResults.QueryDefs(i).Name, sTableName & QUERYDEF_UPDATE_NAME, CompareMethod.Text) = 0 Or _
                StrComp(moDBResults.QueryDefs(i).Name, sTableName & QUERYDEF_INSERT_NAME, CompareMethod.Text) = 0 Or _
                StrComp(moDBResults.QueryDefs(i).Name, sTableName & QUERYDEF_DELETE_ALL_NAME, CompareMethod.Text) = 0 Or _
                StrComp(moDBResults.QueryDefs(i).Name, sTableName & QUERYDEF_DELETE_ITEM_NAME, CompareMethod.Text) = 0 Then

                moDBResults.QueryDefs.Delete(moDBResults.QueryDefs(i).Name)
            Else
                i = i + 1
            End If
        Loop

2:      sUpdateSQL = "Parameters [parUniqueID] Text, " & _
                "[parSymbol] Text, " & _
                "[parCountry] Text, " & _
                "[parExchange] Text, " & _
                "[parSymbolType] Int, " & _
                "[parPeriodicity] Int, " & _
                "[parCompression] Int, " & _
                "[parDate] Date, " & _
                "[parItem] Text, " & _
                "[parItemNr] Int, " & _
                "[parData] Single; " & _
            "Update [" & sTableName & "] " & _
            "Set [DataSingle] = [parData] " & _
            "Where " & _
                "[UniqueID] = [parUniqueID] And " & _
                "[Symbol] = [parSymbol] AND " & _
                "[Country] = [parCountry] AND " & _
                "[Exchange] = [parExchange] AND " & _
                "[SymbolType] = [parSymbolType] AND " & _
                "[Periodicity] = [parPeriodicity] AND " & _
                "[Compression] = [parCompression] AND " & _
                "[Date] = [parDate] AND " & _
                "[Item] = [parItem] AND " & _
                "[ItemNr] = [parItemNr];"

3:      sInsertSQL = "Parameters [parUniqueID] Text, " & _
                    "[parSymbol] Text, " & _
                    "[parCountry] Text, " & _
                    "[parExchange] Text, " & _
                    "[parSymbolType] Int, " & _
                    "[parPeriodicity] Int, " & _
                    "[parCompression] Int, " & _
                    "[parDate] Date, " & _
                    "[parItem] Text, " & _
                    "[parItemNr] Int, " & _
                    "[parData] Single; " & _
               "Insert Into [" & sTableName & "] " & _
               "([UniqueID], [Symbol], [Country], [Exchange], [SymbolType], [Periodicity], [Compression], [Date], [Item], [ItemNr], [DataSingle]) " & _
               "Values(" & _
                    "[parUniqueID], " & _
                    "[parSymbol], " & _
                    "[parCountry], " & _
                    "[parExchange], " & _
                    "[parSymbolType], " & _
                    "[parPeriodicity], " & _
                    "[parCompression], " & _
                    "[parDate], " & _
                    "[parItem], " & _
                    "[parItemNr], " & _
                    "[parData]);"

4:      sDeleteAllSQL = "Parameters [parUniqueID] Text, " & _
                "[parSymbol] Text, " & _
                "[parCountry] Text, " & _
                "[parExchange] Text, " & _
                "[parSymbolType] Int; " & _
            "Delete From [" & sTableName & "] " & _
            "Where " & _
                "[UniqueID] = [parUniqueID] And " & _
                "[Symbol] = [parSymbol] AND " & _
                "[Country] = [parCountry] AND " & _
                "[Exchange] = [parExchange] AND " & _
                "[SymbolType] = [parSymbolType];"

5:      sDeleteItemSQL = "Parameters [parUniqueID] Text, " & _
                "[parSymbol] Text, " & _
                "[parCountry] Text, " & _
                "[parExchange] Text, " & _
                "[parSymbolType] Int, " & _
                "[parPeriodicity] Int, " & _
                "[parCompression] Int, " & _
                "[parDate] Date, " & _
                "[parItem] Text; " & _
            "Delete From [" & sTableName & "] " & _
            "Where " & _
                "[UniqueID] = [parUniqueID] And " & _
                "[Symbol] = [parSymbol] AND " & _
                "[Country] = [parCountry] AND " & _
                "[Exchange] = [parExchange] AND " & _
                "[SymbolType] = [parSymbolType] AND " & _
                "[Periodicity] = [parPeriodicity] AND " & _
                "[Compression] = [parCompression] AND " & _
                "[Date] = [parDate] AND " & _
                "[Item] = [parItem];"

6:      moDBResults.CreateQueryDef(sTableName & QUERYDEF_UPDATE_NAME, sUpdateSQL)

7:      moDBResults.CreateQueryDef(sTableName & QUERYDEF_INSERT_NAME, sInsertSQL)

8:      moDBResults.CreateQueryDef(sTableName & QUERYDEF_DELETE_ALL_NAME, sDeleteAllSQL)

9:      moDBResults.CreateQueryDef(sTableName & QUERYDEF_DELETE_ITEM_NAME, sDeleteItemSQL)

10:     Exit Sub
' Err values are captured first because the logging calls below may reset Err.
ErrorHandler:
        nErrNumber = Err.Number
        sErrDescription = Err.Description
        Log("CResultsMgr SetUpQueryDefs" & CStr(Erl()))
        Log("CResultsMgr SetUpQueryDefs sTableName" & sTableName)
        ' After the loop finishes, i equals Count, so the guard prevents reading past the
        ' collection.
        If i < moDBResults.QueryDefs.Count Then
            Log("CResultsMgr SetUpQueryDefs QueryDef Name" & moDBResults.QueryDefs(i).Name)
        End If
        Log("CResultsMgr SetUpQueryDefs " & moDBResults.Name)
        Log("CResultsMgr SetUpQueryDefs " & i)
        ' Raises again with the original number and description, so Initialize's handler sees the
        ' real cause.
        Err.Raise(nErrNumber, "CResultsMgr.SetupQueryDefs", sErrDescription)

    End Sub

    ''' <summary>
    ''' As the default property, oMgr("name") returns any saved query in the database, such as the
    ''' table name plus "_UPDATE_RESULTS".
    ''' </summary>
    Default Friend ReadOnly Property QueryDef(ByVal sName As String) As QueryDef
        Get
            QueryDef = moDBResults.QueryDefs.Item(sName)
        End Get
    End Property
#End Region

#Region " Public Shared Methods "
    ''' <summary>
    ''' Writes one length byte, then the characters in the writer's encoding. "ABC" becomes byte 3
    ''' followed by A, B and C, and Nothing becomes a single 0 byte. The prefix counts characters,
    ''' not encoded bytes, and a length above 255 does not fit it.
    ''' </summary>
    Public Shared Sub StringToBinary(ByVal sString As String, ByVal oBin As System.IO.BinaryWriter)
        Const sPROC As String = "StringToBinary"

        Dim sNativeInfo As String = String.Empty

        Try
            If sString Is Nothing Then
                sString = ""
            End If

            oBin.Write(CType(sString.Length, Byte))
            oBin.Write(sString.ToCharArray)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors StringToBinary: it reads the count byte, then that many characters. A 0 prefix gives
    ''' an empty string, and a failure caught by the filter returns Nothing.
    ''' </summary>
    Public Shared Function StringFromBinary(ByVal oBin As System.IO.BinaryReader) As String
        Const sPROC As String = "StringFromBinary"

        Dim sNativeInfo As String = String.Empty
        Dim BCount As Byte

        Try
            BCount = oBin.ReadByte()
            StringFromBinary = New String(oBin.ReadChars(CType(BCount, Integer)))
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function
#End Region

#Region " Member Variables "
    ''' <summary>
    ''' Replaced on every Initialize and reset by the symbol delete, the private DeleteAllResults
    ''' and ResetCache.
    ''' </summary>
    Private moCache As CDataCache
    ''' <summary>
    ''' Supplied by the caller of Initialize and used for all instance table and query work; this
    ''' class never closes it.
    ''' </summary>
    Private moDBResults As Database
    Private msResultsPath As String
    ''' <summary>
    ''' Source of the default table name for every instance method after Initialize.
    ''' </summary>
    Private msStrategy As String
#End Region

End Class
