' Writes query results into '|'-delimited files for fundamentals, fundamentals history,
' subscriptions, industry groups, lists, folders and fundamental criteria, and passes such files
' to the per-country client symbols database. Each file-writing Save method follows the same
' order: make the target directory, build a temp file beside the target, write a header and then
' one record per row, lock and delete the target, close the writer and rename the temp into place.
' A Finally block then closes the writer, removes any leftover temp and unlocks. Fundamentals flow
' from UpdateFundamentalsUpdateTable to SaveFundamentals, which calls SaveFundamentalsHeader and
' SaveInitialFundamentals, and the new file is then recorded in FundamentalUpdates.
' masFundamentalKey is the shared default key column list for the fundamentals writers.
Option Strict Off
Option Explicit On 

Imports System.Data.OleDb
Imports System.Data.Odbc
Imports System.Globalization
Imports System.Management.ManagementClass
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Security.Principal
Imports ICSharpCode.SharpZipLib.Tar
Imports ICSharpCode.SharpZipLib.Zip
Imports System.IO
Imports ZenveLor
Imports ZenveLor.modEnumerations
Imports ZenveLor.modLocalize
Imports VelnoMex.modAppUtils
Imports VelnoMex.modDBUtils
Imports VelnoMex.modStockFileInfo
Imports VelnoMex.CStockFileInfo
Imports VelnoMex.classLoadFromDisk
Imports VelnoMex.classSaveToDisk
Imports VelnoMex.modDateTime
Imports VelnoMex.CExchangeDateTime
Imports VelnoMex.CCompress
Imports ZenveLor.CTickerSrvByDate
Imports VTNDSServices110.modTELDARELServicesSupport
Imports VTNDSServices110.modTELDARELServicesDB
Imports VTNDSServices110.CNDSDBSystemStockInfo

Partial Public Class CFileDatabase
    Inherits COmniDatabase

    ''' <summary>
    ''' Writes the version line, then the table-info line when bGenericFile is set, then one
    ''' descriptor row of name:type:size entries joined by '|'. The row holds a fixed Operation
    ''' entry, then the key columns, then every column that IsKeyColumn does not match. Example: key
    ''' MGTicker with MaxLength 10 and one Double column Price gives
    ''' 'Operation:S:1|MGTicker:S:10|Price:N:'. An unhandled column type raises ApplicationException
    ''' after the version line has already been written.
    ''' </summary>
    Public Sub SaveFundamentalsHeader(ByVal bGenericFile As Boolean, ByVal sTableInfo As String, ByVal asKeys As String(), _
                                      ByVal asKeyType As String(), ByVal oWriter As System.IO.StreamWriter, ByVal dccColumns As DataColumnCollection)

        Dim dccRow As DataColumn
        Dim sRow As String
        Dim iPos As Integer

        ' 2010.1 marks a generic file whose second line is the caller's table info; 2005.1 files
        ' go straight to the descriptor row.
        oWriter.WriteLine("Version=" & IIf(bGenericFile, "2010.1", "2005.1"))
        If (bGenericFile) Then
            ' specific to the 2010.1 version, the table name is put into the stream by the calling object
            oWriter.WriteLine(sTableInfo)
        End If
        ' Every descriptor row opens with a one-character string Operation entry ahead of the key
        ' columns.
        sRow = "Operation:S:1|"
        ' With key types given, each key gets its own code, so asKeyType needs at least as many
        ' entries as asKeys. Without them, only the first key is described, as a string. String
        ' keys take their size from the column's MaxLength, so each key must name a column in
        ' dccColumns, because the collection returns Nothing for an unknown name.
        If ((asKeyType Is Nothing) = False) Then
            ' use the MG_DB_FieldType from MGDB.FundamentalFieldReferences
            For iPos = 0 To asKeys.Length - 1
                If (asKeyType(iPos) = "S") Then
                    sRow = sRow & asKeys(iPos) & ":S:" & dccColumns(asKeys(iPos)).MaxLength & "|"
                Else
                    ' Non-string keys get only the type code, with no size and no trailing colon.
                    sRow = sRow + asKeys(iPos) + ":" + asKeyType(iPos) + "|"
                End If
            Next iPos
        Else
            ' assume string type
            sRow = sRow & asKeys(0) & ":S:" & dccColumns(asKeys(0)).MaxLength & "|"
        End If

        ' Columns that IsKeyColumn matches against asKeys are left out here, since the key section
        ' above already describes them.
        For Each dccRow In dccColumns
            If (IsKeyColumn(dccRow.ColumnName, asKeys) = False) Then
                sRow = sRow + dccRow.ColumnName

                ' Select Case True runs the first Case whose test is true. Only String adds a
                ' size; the other codes end in a bare colon, e.g. a Boolean column Active gives
                ' 'Active:B:'. Int64 and Double share N, Int32 and Int16 share I, and Single and
                ' Decimal share F.
                Select Case True
                    Case dccRow.DataType.Equals(GetType(Boolean))
                        sRow = sRow + ":B:"
                    Case dccRow.DataType.Equals(GetType(DateTime))
                        sRow = sRow + ":D:"
                    Case dccRow.DataType.Equals(GetType(String))
                        sRow = sRow + ":S:" + dccRow.MaxLength.ToString()
                    Case dccRow.DataType.Equals(GetType(Int64))
                        sRow = sRow + ":N:"
                    Case dccRow.DataType.Equals(GetType(Int32))
                        sRow = sRow + ":I:"
                    Case dccRow.DataType.Equals(GetType(Int16))
                        sRow = sRow + ":I:"
                    Case dccRow.DataType.Equals(GetType(Single))
                        sRow = sRow + ":F:"
                    Case dccRow.DataType.Equals(GetType(Decimal))
                        sRow = sRow + ":F:"
                    Case dccRow.DataType.Equals(GetType(Double))
                        sRow = sRow + ":N:"
                    ' A DBNull-typed column and any unlisted type both stop the header with an
                    ' ApplicationException whose message names the type.
                    Case dccRow.DataType.Equals(GetType(System.DBNull))
                        Throw New ApplicationException(TL("Data type not handled[%1]", dccRow.DataType.ToString()))
                    Case Else
                        Throw New ApplicationException(TL("Data type not handled[%1]", dccRow.DataType.ToString()))
                End Select
                sRow = sRow + "|"
            End If
        Next dccRow

        ' Drops the '|' left after the last entry. The row always holds at least the Operation
        ' entry, so it is never empty here.
        sRow = sRow.Substring(0, sRow.Length - 1)
        oWriter.WriteLine(sRow)
    End Sub

    ''' <summary>
    ''' Same header layout as SaveFundamentalsHeader but with no key section. Every column of
    ''' dccColumns is described in table order after Operation, which matches SaveDataTableRecords
    ''' writing every column of every row.
    ''' </summary>
    Public Sub SaveDataTableHeader(ByVal bGenericFile As Boolean, ByVal sTableInfo As String, ByVal oWriter As System.IO.StreamWriter, ByVal dccColumns As DataColumnCollection)
        Dim dccRow As DataColumn
        Dim sRow As String

        oWriter.WriteLine("Version=" & IIf(bGenericFile, "2010.1", "2005.1"))
        If (bGenericFile) Then
            ' specific to the 2010.1 version, the table name is put into the stream by the calling object
            oWriter.WriteLine(sTableInfo)
        End If
        ' No key columns are singled out, so the column order in the descriptor is exactly the
        ' table's column order.
        sRow = "Operation:S:1|"

        For Each dccRow In dccColumns
            sRow = sRow + dccRow.ColumnName

            Select Case True
                Case dccRow.DataType.Equals(GetType(Boolean))
                    sRow = sRow + ":B:"
                Case dccRow.DataType.Equals(GetType(DateTime))
                    sRow = sRow + ":D:"
                Case dccRow.DataType.Equals(GetType(String))
                    sRow = sRow + ":S:" + dccRow.MaxLength.ToString()
                Case dccRow.DataType.Equals(GetType(Int64))
                    sRow = sRow + ":N:"
                Case dccRow.DataType.Equals(GetType(Int32))
                    sRow = sRow + ":I:"
                Case dccRow.DataType.Equals(GetType(Int16))
                    sRow = sRow + ":I:"
                Case dccRow.DataType.Equals(GetType(Single))
                    sRow = sRow + ":F:"
                Case dccRow.DataType.Equals(GetType(Decimal))
                    sRow = sRow + ":F:"
                Case dccRow.DataType.Equals(GetType(Double))
                    sRow = sRow + ":N:"
                Case dccRow.DataType.Equals(GetType(System.DBNull))
                    Throw New ApplicationException(TL("Data type not handled[%1]", dccRow.DataType.ToString()))
                Case Else
                    Throw New ApplicationException(TL("Data type not handled[%1]", dccRow.DataType.ToString()))
            End Select
            sRow = sRow + "|"
        Next dccRow

        sRow = sRow.Substring(0, sRow.Length - 1)
        oWriter.WriteLine(sRow)
    End Sub

    ''' <summary>
    ''' Writes one record per row. When bSaveAll is False, it writes only the first row of each run
    ''' of rows that share the same trimmed first-key value, so the input must be grouped by that
    ''' key. UpdateFundamentalsUpdateTable sorts by MGTicker DESC, DatePosted DESC before the rows
    ''' reach here through SaveFundamentals. Example: keys A, A, B in that order write two records,
    ''' the first A row and the B row.
    ''' </summary>
    Public Sub SaveInitialFundamentals(ByVal dtFunRows As DataTable, _
                                            ByVal asKeys As String(), _
                                            ByVal bSaveAll As Boolean, _
                                            ByVal oWriter As StreamWriter)

        Dim dtrLastRow As DataRow
        Dim iPos As Integer
        Dim sCurrTicker As String
        Dim sNewRecord As String

        Dim sLastTicker As String = String.Empty

        For Each dtrLastRow In dtFunRows.Rows

            sNewRecord = String.Empty

            ' CStr throws on a DBNull value, so the first key column must be filled in every row.
            sCurrTicker = CStr(dtrLastRow.Item(asKeys(0))).Trim()

            If (bSaveAll) OrElse (sLastTicker.CompareTo(sCurrTicker) <> 0) Then

                ' The record starts with the first key value, then the non-key columns. This
                ' matches the descriptor row SaveFundamentalsHeader writes when no key types are
                ' given.
                SaveFundamentalsInfoField(sCurrTicker, sNewRecord)

                ' skip the keys
                For iPos = asKeys.Length To dtFunRows.Columns.Count - 1
                    ' The loop starts at index asKeys.Length, which assumes the keys are the
                    ' table's leading columns. CheckEmptyStringField is only called for columns
                    ' that are not read-only.
                    If (dtFunRows.Columns.Item(iPos).ReadOnly = False) Then
                        CheckEmptyStringField(dtFunRows.Columns.Item(iPos), dtrLastRow.Item(iPos))
                    End If
                    SaveFundamentalsInfoField(dtrLastRow.Item(iPos), sNewRecord)
                Next iPos

                ' sLastTicker moves only when a record is written. Because runs are consecutive,
                ' this still marks the end of each run.
                SaveFundamentalsRecord(oWriter, sNewRecord)

                sLastTicker = sCurrTicker
            End If
        Next dtrLastRow

    End Sub

    ''' <summary>
    ''' Writes every row with all its columns in table order, with no key filtering and no
    ''' empty-string checks, to pair with SaveDataTableHeader.
    ''' </summary>
    Public Sub SaveDataTableRecords(ByVal dtTable As DataTable, _
                                    ByVal oWriter As StreamWriter)

        Dim dtrLastRow As DataRow
        Dim iPos As Integer
        Dim sNewRecord As String

        For Each dtrLastRow In dtTable.Rows
            sNewRecord = String.Empty

            For iPos = 0 To dtTable.Columns.Count - 1
                SaveFundamentalsInfoField(dtrLastRow.Item(iPos), sNewRecord)
            Next iPos
            SaveFundamentalsRecord(oWriter, sNewRecord)
        Next dtrLastRow
    End Sub

    ''' <summary>
    ''' For each MGTICKER run, compares the run's first row with its second and writes a record
    ''' built from the first row. Fields are filled only when they differ from the second row or
    ''' ForceUpdate names them; other fields stay as bare '|' separators. A record is written only
    ''' when at least one field qualified. Example: rows X1, X2, X3 for one ticker compare X1
    ''' against X2 only, and X3 is ignored.
    ''' </summary>
    Public Sub SaveChangedFundamentals_NotUsed(ByVal dtFunRows As DataTable, _
                                            ByVal oWriter As StreamWriter, _
                                            ByVal asForceColumnUpdate() As String, _
                                            ByVal nForceSymbolType As enuSymbolType)

        Dim bDoAnotherRecordExists As Boolean = False
        Dim bFoundModification As Boolean = False
        Dim dtrLastRow As DataRow = Nothing
        Dim dtrCurrRow As DataRow
        Dim iPos As Integer
        Dim objLastVal As Object
        Dim objCurrVal As Object
        Dim nSymbolType As enuSymbolType
        Dim sCurrFieldName As String
        Dim sCurrTicker As String
        Dim sNewRecord As String

        Dim sLastTicker As String = String.Empty

        For Each dtrCurrRow In dtFunRows.Rows

            sNewRecord = String.Empty

            sCurrTicker = dtrCurrRow.Item("MGTICKER")
            ' Symbols that IsMGSymbol accepts count as index type and all others as stock. This
            ' type feeds ForceUpdate's symbol-type filter.
            nSymbolType = CType(IIf(IsMGSymbol(sCurrTicker), enuSymbolType.enuSymbolTypeIndex, enuSymbolType.enuSymbolTypeStock), enuSymbolType)

            ' bDoAnotherRecordExists is set when a ticker starts and cleared once its first pair
            ' is compared, so each ticker yields at most one comparison.
            If (sLastTicker.CompareTo(sCurrTicker) = 0) And (bDoAnotherRecordExists = True) Then
                bFoundModification = False
                bDoAnotherRecordExists = False
                ' The record's key comes from the earlier row of the pair, which is also the row
                ' whose values are written.
                SaveFundamentalsInfoField(dtrLastRow.Item(masFundamentalKey(0)), sNewRecord)

                ' skip the keys
                For iPos = masFundamentalKey.Length To dtFunRows.Columns.Count - 1
                    sCurrFieldName = dtFunRows.Columns.Item(iPos).ColumnName.ToUpper()
                    objCurrVal = dtrCurrRow.Item(iPos)
                    objLastVal = dtrLastRow.Item(iPos)
                    If (ForceUpdate(sCurrFieldName, nSymbolType, asForceColumnUpdate, nForceSymbolType) = True) OrElse _
                            (AreDifferentDBValues(objLastVal, objCurrVal) = True) Then
                        ' A changed or forced field is written unless the earlier value is DBNull
                        ' and the field is NAME or EXCHANGE. Those two fields stay empty in that
                        ' case.
                        If (Not IsDBNull(objLastVal)) OrElse _
                                ((sCurrFieldName <> "NAME") AndAlso (sCurrFieldName <> "EXCHANGE")) Then
                            bFoundModification = True
                            ConvertNullToDefaultValue(dtrLastRow.Item(iPos), dtFunRows.Columns.Item(iPos))
                            If (dtFunRows.Columns.Item(iPos).ReadOnly = False) Then
                                CheckEmptyStringField(dtFunRows.Columns.Item(iPos), dtrLastRow.Item(iPos))
                            End If
                            SaveFundamentalsInfoField(dtrLastRow.Item(iPos), sNewRecord)
                        Else
                            sNewRecord = sNewRecord + "|"
                        End If
                    Else
                        sNewRecord = sNewRecord + "|"
                    End If
                Next iPos

                If (bFoundModification) Then
                    SaveFundamentalsRecord(oWriter, sNewRecord)
                End If
            ElseIf sLastTicker.CompareTo(sCurrTicker) <> 0 Then
                ' A new ticker arms the comparison for its next row. dtrLastRow and sLastTicker
                ' advance on every row below.
                bDoAnotherRecordExists = True

            End If

            sLastTicker = dtrCurrRow.Item("MGTICKER")
            dtrLastRow = dtrCurrRow
        Next dtrCurrRow
    End Sub

    ''' <summary>
    ''' Returns True only when the field is in asForceColumnUpdate and either nForceSymbolType is
    ''' enuSymbolTypeInvalid, which matches any type, or it equals the row's type. Array.IndexOf
    ''' compares exactly and the caller upper-cases the field name, so list entries must be upper
    ''' case. A Nothing list throws ArgumentNullException once the symbol-type test passes.
    ''' </summary>
    Private Function ForceUpdate(ByVal sCurrFieldName As String, _
            ByVal nCurrSymbolType As enuSymbolType, _
            ByVal asForceColumnUpdate() As String, _
            ByVal nForceSymbolType As enuSymbolType) As Boolean

        If ((nForceSymbolType = enuSymbolType.enuSymbolTypeInvalid) OrElse (nForceSymbolType = nCurrSymbolType)) AndAlso _
                    (Array.IndexOf(asForceColumnUpdate, sCurrFieldName) >= 0) Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Builds the column list from the [Dalriza Fundamental Indicator] column of
    ''' FundamentalReferences and selects Fundamentals rows for the given dates. It writes them to
    ''' the US stock fundamentals file for dUpdateDate through SaveFundamentals, then records that
    ''' file in FundamentalUpdates.
    ''' </summary>
    Public Sub UpdateFundamentalsUpdateTable(ByVal dUpdateDate As Date, ByVal dLastUpdate As Date, ByVal bCompleteData As Boolean, _
                                            ByVal oServerDB As VelnoMex.CADOConnection, ByVal asForcedUpdateColumn() As String, _
                                            ByVal nForceSymbolType As enuSymbolType)

        Dim sUSDataTableName() As String = {"Fundamentals", ""}
        Dim sKey As String = "Fundamentals"
        Dim anKeyColOrds() As Integer = {0}
        Dim sSelect As String
        Dim sFieldList As String
        Dim sWhere As String
        Dim dtUSFunRows As DataTable
        Dim iResult As Integer
        Dim sFileName As String
        Dim sQuery As String
        Dim sOrigQuery As String

        Try

            ' get result file columns based on column names in query results (SELECT * would have given us all the columns,
            ' not neccessarily all in the query
            sOrigQuery = String.Format("SELECT [Dalriza Fundamental Indicator] FROM [FundamentalReferences] ")
            dtUSFunRows = oServerDB.GetDataTable(sOrigQuery, "FundamentalReferences")
            ' Without reference rows there is no column list, so the method logs and returns
            ' before any query or file is made.
            If (dtUSFunRows.Rows.Count = 0) Then
                LogMsg("UpdateFundamentalsUpdateTable", TL("No transaction records found for FundamentalReferences."))
                Exit Sub
            End If

            'get fields for field list
            sFieldList = String.Empty
            BuildSQLColumnList(dtUSFunRows.Rows, anKeyColOrds, masFundamentalKey, sFieldList)

            ' Both branches skip rows whose MGStockNumberIndustryID starts with IDX and sort by
            ' MGTicker descending. That grouping is what the one-row-per-key filter in
            ' SaveInitialFundamentals relies on.
            If (bCompleteData = True) Then
                sWhere = "(DatePosted = '" + dUpdateDate + "')"
                'skip IDX records
                sWhere = sWhere + " AND (MGStockNumberIndustryID NOT LIKE 'IDX%')"
                'get query
                BuildOrderSelectQuery(sUSDataTableName, sFieldList, "", sWhere, "MGTicker DESC", sSelect)
            ElseIf (dUpdateDate > dLastUpdate) Then
                ' Sorting DatePosted descending within each ticker puts its dUpdateDate row ahead
                ' of its dLastUpdate row. The row that comes first in a run is the one
                ' SaveInitialFundamentals keeps.
                sWhere = "(DatePosted = '" + dUpdateDate + "' OR DatePosted = '" + dLastUpdate + "')"
                'skip IDX records
                sWhere = sWhere + " AND (MGStockNumberIndustryID NOT LIKE 'IDX%')"
                'get query
                BuildOrderSelectQuery(sUSDataTableName, sFieldList, "", sWhere, "MGTicker DESC, DatePosted DESC", sSelect)
            End If

            ' sSelect stays Nothing when bCompleteData is False and dUpdateDate is not after
            ' dLastUpdate. In that case no file is written and no FundamentalUpdates row is added.
            If (Not (sSelect Is Nothing)) Then

                dtUSFunRows = oServerDB.GetDataTable(sSelect, sKey)

                'insert new info
                SaveFundamentals("US", enuSymbolType.enuSymbolTypeStock, dUpdateDate, dLastUpdate, dtUSFunRows, asForcedUpdateColumn, nForceSymbolType)
                dtUSFunRows.Dispose()

                ' Rebuilds the name from the same country, type and date that SaveFundamentals
                ' used, so the logged row points at the file just written.
                sFileName = GetFundamentalsFileName("US", enuSymbolType.enuSymbolTypeStock, dUpdateDate)

                ' Single quotes in the file name are doubled for the SQL literal, while the dates
                ' go in with String.Format's default formatting.
                sQuery = String.Format("INSERT INTO [FundamentalUpdates] ([LastUpdate],[DatePosted],[FileName]) VALUES ('{0}','{1}','{2}')" _
                                            , dLastUpdate, dUpdateDate, Replace(sFileName, "'", "''"))
                iResult = oServerDB.ExecuteNonQuery(sQuery)
                ' An affected-row count below 1 is only logged, and the method goes on normally.
                If (iResult < 1) Then
                    LogMsg("UpdateFundamentalsUpdateTable", TL("INSERT INTO [FundamentalUpdates] failed"))
                End If

            End If
        Finally
        End Try

    End Sub

    ''' <summary>
    ''' Writes a 2005.1 fundamentals file whose descriptor is keyed on the first masFundamentalKey
    ''' entry as a string, followed by one record per key run. The data goes to the temp file first
    ''' and replaces the real file only once it is complete.
    ''' </summary>
    Public Sub SaveFundamentals(ByVal sCountry As String, _
                                     ByVal nType As enuSymbolType, _
                                     ByVal dDate As Date, _
                                     ByVal dLastDate As Date, _
                                     ByVal dtFunRows As DataTable, _
                                     ByVal asForceColumnUpdate() As String, _
                                     ByVal nForceSymbolType As enuSymbolType)

        Dim sLastNew As String
        Dim sFunPath As String
        Dim oWriter As StreamWriter
        Dim sFileName As String

        ' set the report path
        sFunPath = GetFundamentalsPath(sCountry, nType)
        If (DirectoryExists(sFunPath) = False) Then
            MkDir(sFunPath)
        End If

        ' get report file based on date supplied
        sFileName = GetFundamentalsFileName(sCountry, nType, dDate)
        ' TMP is appended straight to the full name, with no dot.
        sLastNew = sFileName + "TMP"
        If File.Exists(sFileName) Then
            File.Copy(sFileName, sLastNew)
        End If

        ' Append is False, so the temp file is rewritten from the start whether or not the copy
        ' above ran.
        oWriter = New System.IO.StreamWriter(sLastNew, False)
        oWriter.AutoFlush = True

        Try

            SaveFundamentalsHeader(False, "", masFundamentalKey, Nothing, oWriter, dtFunRows.Columns)

            SaveInitialFundamentals(dtFunRows, masFundamentalKey, False, oWriter)

            ' The target is locked for exclusive use before it is deleted. The writer is closed
            ' after the delete and before RenameFile, so the temp file is no longer held open when
            ' it is moved.
            LockFile(sFileName, FileShare.None, LOCK_TIMEOUT)
            File.Delete(sFileName)
            If ((oWriter Is Nothing) = False) Then
                oWriter.Close()
            End If
            RenameFile(sLastNew, sFileName, 3)

        Finally
            ' Runs after success and after failure. Close may be called again on a closed writer.
            ' A temp file still present means the rename did not happen, so it is removed, and the
            ' lock on the target is released.
            If ((oWriter Is Nothing) = False) Then
                oWriter.Close()
            End If
            If File.Exists(sLastNew) Then
                File.Delete(sLastNew)
            End If
            UnlockFile(sFileName)
        End Try

    End Sub

    ''' <summary>
    ''' Writes every row and column of dtFunRows as a 2010.1 generic file with the fixed
    ''' FundamentalsHistory table-info line second. Rows are never filtered by key.
    ''' </summary>
    Public Sub SaveFundamentalsHistory(ByVal sCountry As String, _
                                     ByVal nType As enuSymbolType, _
                                     ByVal dDate As Date, _
                                     ByVal dLastDate As Date, _
                                     ByVal dtFunRows As DataTable, _
                                     ByVal nForceSymbolType As enuSymbolType)

        Dim sLastNew As String
        Dim sFunPath As String
        Dim oWriter As StreamWriter
        Dim sFileName As String

        ' set the report path
        sFunPath = GetFundamentalsPath(sCountry, nType)
        If (DirectoryExists(sFunPath) = False) Then
            MkDir(sFunPath)
        End If

        ' get report file based on date supplied
        sFileName = GetFundamentalsHistoryFileName(sCountry, nType, dDate)
        sLastNew = sFileName + "TMP"
        ' A temp file left from an earlier run is deleted first, because File.Copy without
        ' overwrite throws when the destination already exists.
        If System.IO.File.Exists(sLastNew) Then
            System.IO.File.Delete(sLastNew)
        End If

        If System.IO.File.Exists(sFileName) Then
            System.IO.File.Copy(sFileName, sLastNew)
        End If


        oWriter = New System.IO.StreamWriter(sLastNew, False)
        oWriter.AutoFlush = True

        Try

            SaveDataTableHeader(True, "FundamentalsHistory,ForceInsert|PeriodEndDate:D,Symbol:S:16", oWriter, dtFunRows.Columns)

            SaveDataTableRecords(dtFunRows, oWriter)

            LockFile(sFileName, FileShare.None, LOCK_TIMEOUT)
            File.Delete(sFileName)
            If ((oWriter Is Nothing) = False) Then
                oWriter.Close()
            End If
            RenameFile(sLastNew, sFileName, 3)

        Finally
            If ((oWriter Is Nothing) = False) Then
                oWriter.Close()
            End If
            If File.Exists(sLastNew) Then
                File.Delete(sLastNew)
            End If
            UnlockFile(sFileName)
        End Try

    End Sub

    ''' <summary>
    ''' Writes to the caller-given sOutputFile, first creating the subscription directory under
    ''' msRootPath if it is missing. bGenericFile picks the 2010.1 header with sTableInfo and also
    ''' sets bSaveAll in SaveInitialFundamentals. So generic files keep every row, while 2005.1
    ''' files keep one row per first-key run.
    ''' </summary>
    Public Sub SaveSubscriptions(ByVal sOutputFile As String, _
                                 ByVal sCountry As String, _
                                 ByVal nSymbolType As enuSymbolType, _
                                 ByVal sSubscription As String, _
                                 ByVal sTableInfo As String, _
                                 ByVal asKeys As String(), _
                                 ByVal bGenericFile As Boolean, _
                                 ByVal dDatePosted As Date, _
                                 ByVal dtPSRows As DataTable)

        Dim sSubscriptionPath As String
        Dim oWriter As StreamWriter
        Dim sLastNew As String

        sSubscriptionPath = GetSubscriptionsPath(msRootPath, sCountry, nSymbolType, sSubscription)
        If (DirectoryExists(sSubscriptionPath) = False) Then
            MkDir(sSubscriptionPath)
        End If

        ' This temp name adds '.TMP' with a dot, unlike the other writers here.
        sLastNew = sOutputFile + ".TMP"
        If System.IO.File.Exists(sLastNew) Then
            System.IO.File.Delete(sLastNew)
        End If
        If System.IO.File.Exists(sOutputFile) Then
            System.IO.File.Copy(sOutputFile, sLastNew)
        End If

        oWriter = New System.IO.StreamWriter(sLastNew, False)
        oWriter.AutoFlush = True

        Try

            ' if asKeys not given by caller, set default value
            If (asKeys Is Nothing) Then
                ' When asKeys is Nothing it falls back to masFundamentalKey. The header gets no
                ' key types, so only the first key is described, and as a string.
                asKeys = masFundamentalKey
            End If
            SaveFundamentalsHeader(bGenericFile, sTableInfo, asKeys, Nothing, oWriter, dtPSRows.Columns)

            SaveInitialFundamentals(dtPSRows, asKeys, bGenericFile, oWriter)

            LockFile(sOutputFile, FileShare.None, LOCK_TIMEOUT)
            File.Delete(sOutputFile)
            If ((oWriter Is Nothing) = False) Then
                oWriter.Close()
            End If
            RenameFile(sLastNew, sOutputFile, 3)

        Finally
            If ((oWriter Is Nothing) = False) Then
                oWriter.Close()
            End If
            If File.Exists(sLastNew) Then
                File.Delete(sLastNew)
            End If
            UnlockFile(sOutputFile)
        End Try

    End Sub


    ''' <summary>
    ''' Returns the ordinal just before DatePosted, e.g. DatePosted at ordinal 5 gives 4, and at
    ''' ordinal 0 gives -1. A table without DatePosted makes the collection return Nothing, and
    ''' .Ordinal then throws.
    ''' </summary>
    Public Function GetLastClientFieldPosition(ByVal dccDataColumn As DataColumnCollection) As Integer

        'The original design of the Lst file is flawed. Currently the last client field is
        'the DataDate which is supposed to be in the position(index) 1 and represents the StockDate field in the database.
        'The trouble is that this field in the FileUS table is currently populated
        'with the Update Day not with the actual trading day associated with the end of the daily bars series.For TSE and
        'TSX this value is the actual calendar day we get the data from the exchange. For HSCE, this value is the day
        'after the calendar day we get the data from the exchange. This day is used to make sure that we are considering
        'the correct before exchange close and after exchange close price changes in the daily file when we process the
        'BarsDaily to Fato. For TSE/TSX the FileUS.StockDate is the date the before time changes happens. For HSCE, the
        'FileUS.StockDate is the date the after time changes happen. Meanwhile the trading day as an HSCE client will
        'know it is the day prior to the update day.

        Return (dccDataColumn.Item("DatePosted").Ordinal - 1)

    End Function

    ''' <summary>
    ''' Writes the industry group file for the date with the shared temp-and-rename steps, using
    ''' SaveHeaderData's header with the last client field position. A full data set is written when
    ''' bInitDataSet is set. Otherwise SaveChangedDataSet gets no ordinal list, unlike the lists,
    ''' folders and criteria writers.
    ''' </summary>
    Public Sub SaveIndustryGroups(ByVal sCountry As String, _
                                         ByVal nType As enuSymbolType, _
                                         ByVal dDate As Date, _
                                         ByVal bInitDataSet As Boolean, _
                                         ByVal dtDataRows As DataTable)

        Dim iLastClientFieldPos As Integer
        Dim sFunPath As String
        Dim oWriter As StreamWriter
        Dim sLastNew As String
        Dim sFileName As String

        sFunPath = GetFundamentalsPath(sCountry, nType)
        If (DirectoryExists(sFunPath) = False) Then
            MkDir(sFunPath)
        End If

        ' get report file based on date supplied
        sFileName = GetIndustryGroupFileName(sCountry, nType, dDate)
        sLastNew = sFileName + "TMP"
        If File.Exists(sFileName) Then
            File.Copy(sFileName, sLastNew)
        End If

        oWriter = New System.IO.StreamWriter(sLastNew, False)
        oWriter.AutoFlush = True


        Try


            ' Set last client field data based on the data and file specification
            iLastClientFieldPos = GetLastClientFieldPosition(dtDataRows.Columns)

            ' save the header data to the lst file. The header data sets... 
            '   how many subscriptions are being saved, 
            '   what is the last column to be considered client data, 
            '   column name, column type , column size. 
            SaveHeaderData(oWriter, iLastClientFieldPos, dtDataRows.Columns)

            If (bInitDataSet) Then
                SaveInitialDataSet(dtDataRows, oWriter)
            Else
                ' save either folder criteria or list content changes
                SaveChangedDataSet(dtDataRows, oWriter, Nothing)
            End If

            LockFile(sFileName, FileShare.None, LOCK_TIMEOUT)
            File.Delete(sFileName)
            If ((oWriter Is Nothing) = False) Then
                oWriter.Close()
            End If
            RenameFile(sLastNew, sFileName, 3)

        Finally
            If ((oWriter Is Nothing) = False) Then
                oWriter.Close()
            End If
            If File.Exists(sLastNew) Then
                File.Delete(sLastNew)
            End If
            UnlockFile(sFileName)
        End Try

    End Sub

    ''' <summary>
    ''' Resolves the file through GetFundamentalsFileName for the date, then defers to the file-path
    ''' overload.
    ''' </summary>
    Public Function UpdateIndustryGroupInfo(ByVal sCountry As String, _
                       ByVal nType As enuSymbolType, _
                       ByVal dDate As Date) As Boolean

        Dim sInfoFile As String
        sInfoFile = GetFundamentalsFileName(sCountry, nType, dDate)
        Return UpdateIndustryGroupInfo(sCountry, nType, sInfoFile)
    End Function

    ''' <summary>
    ''' Returns False only when sInfoFile is missing. When GetSymbolsDatabase returns Nothing the
    ''' update is skipped and True is still returned, so True does not show that the table changed.
    ''' </summary>
    Public Function UpdateIndustryGroupInfo(ByVal sCountry As String, _
                                            ByVal nType As enuSymbolType, _
                                            ByVal sInfoFile As String) As Boolean
        Dim sTableName As String
        Dim sKeys As String
        Dim oDB As CClientDatabase

        sTableName = "IndustryGroups"
        sKeys = "GroupID"

        'exit if the info file doesn't exist
        If Not File.Exists(sInfoFile) Then
            Return False
        End If

        oDB = GetSymbolsDatabase(sCountry, nType)

        'update each Industry Group
        'the Update proc checks then add new or update old record
        If (oDB Is Nothing = False) Then
            oDB.UpdateIndustryGroupInfo(sInfoFile, sTableName, sKeys)
        End If

        Return True
    End Function

    ''' <summary>
    ''' Resolves the date through GetFundamentalsFileName, as the industry group overload does, and
    ''' passes the file on for the Lists table.
    ''' </summary>
    Public Function UpdateListsInfo(ByVal sCountry As String, _
                       ByVal nType As enuSymbolType, _
                       ByVal dDate As Date) As Boolean

        Dim sInfoFile As String
        sInfoFile = GetFundamentalsFileName(sCountry, nType, dDate)
        Return UpdateListsInfo(sCountry, nType, sInfoFile)
    End Function

    ''' <summary>
    ''' Same contract as UpdateIndustryGroupInfo, keyed on ListID: False only for a missing file,
    ''' and True even when no symbols database is found.
    ''' </summary>
    Public Function UpdateListsInfo(ByVal sCountry As String, _
                                            ByVal nType As enuSymbolType, _
                                            ByVal sInfoFile As String) As Boolean
        Dim sTableName As String
        Dim sKeys As String
        Dim oDB As CClientDatabase

        sTableName = "Lists"
        sKeys = "ListID"

        'exit if the info file doesn't exist
        If Not File.Exists(sInfoFile) Then
            Return False
        End If

        oDB = GetSymbolsDatabase(sCountry, nType)

        'update each List
        'the Update proc checks then add new or update old record
        If (oDB Is Nothing = False) Then
            oDB.UpdateListsInfo(sInfoFile, sTableName, sKeys)
        End If

        Return True
    End Function

    ''' <summary>
    ''' Reads the whole fundamental lists file for the date into sFunListData. A missing file sets
    ''' sFunListData to a single quote, logs under the LoadFundamentals tag and returns False. An
    ''' empty file returns False with an empty string, and any content returns True.
    ''' </summary>
    Public Function LoadFundamentalLists(ByVal sCountry As String, _
                            ByVal nType As enuSymbolType, _
                            ByVal dDate As Date, _
                            ByRef sFunListData As String) As Boolean

        Dim oReader As StreamReader
        Dim sFileName As String

        ' get report file based on date supplied
        sFileName = GetFundamentalListsFileName(sCountry, nType, dDate)

        If Not System.IO.File.Exists(sFileName) Then
            sFunListData = "'"
            LogMsg("LoadFundamentals", " {0}: No FundamentalLists for this date.", sFileName)
            Return False
        End If
        oReader = New StreamReader(sFileName)

        ' The reader is closed in Finally, so a read failure still releases the file.
        Try
            sFunListData = oReader.ReadToEnd
        Finally
            oReader.Close()
        End Try

        If (sFunListData Is Nothing = False) AndAlso (sFunListData.Length > 0) Then
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Same steps as SaveIndustryGroups for the fundamental lists file. anFunListsOrdinals reaches
    ''' SaveChangedDataSet only when bInitDataSet is False; a full data set does not use it.
    ''' </summary>
    Public Sub SaveFundamentalLists(ByVal sCountry As String, _
                                          ByVal nType As enuSymbolType, _
                                          ByVal dDate As Date, _
                                          ByVal bInitDataSet As Boolean, _
                                          ByVal anFunListsOrdinals As Integer(), _
                                          ByVal dtDataRows As DataTable)

        Dim iLastClientFieldPos As Integer
        Dim sFunPath As String
        Dim oWriter As StreamWriter
        Dim sLastNew As String
        Dim sFileName As String

        sFunPath = GetFundamentalsPath(sCountry, nType)
        If (DirectoryExists(sFunPath) = False) Then
            MkDir(sFunPath)
        End If

        ' get report file based on date supplied
        sFileName = GetFundamentalListsFileName(sCountry, nType, dDate)
        sLastNew = sFileName + "TMP"
        If File.Exists(sFileName) Then
            File.Copy(sFileName, sLastNew)
        End If

        oWriter = New System.IO.StreamWriter(sLastNew, False)
        oWriter.AutoFlush = True


        Try


            ' Set last client field data based on the data and file specification
            iLastClientFieldPos = GetLastClientFieldPosition(dtDataRows.Columns)

            ' save the header data to the lst file. The header data sets... 
            '   how many subscriptions are being saved, 
            '   what is the last column to be considered client data, 
            '   column name, column type , column size. 
            SaveHeaderData(oWriter, iLastClientFieldPos, dtDataRows.Columns)

            If (bInitDataSet) Then
                SaveInitialDataSet(dtDataRows, oWriter)
            Else
                ' save either folder criteria or list content changes
                SaveChangedDataSet(dtDataRows, oWriter, anFunListsOrdinals)
            End If

            LockFile(sFileName, FileShare.None, LOCK_TIMEOUT)
            File.Delete(sFileName)
            If ((oWriter Is Nothing) = False) Then
                oWriter.Close()
            End If
            RenameFile(sLastNew, sFileName, 3)

        Finally
            If ((oWriter Is Nothing) = False) Then
                oWriter.Close()
            End If
            If File.Exists(sLastNew) Then
                File.Delete(sLastNew)
            End If
            UnlockFile(sFileName)
        End Try

    End Sub

    ''' <summary>
    ''' Resolves the date through GetFundamentalsFileName, as the lists and industry group overloads
    ''' do, and passes the file on for the Folders table.
    ''' </summary>
    Public Function UpdateFoldersInfo(ByVal sCountry As String, _
                      ByVal nType As enuSymbolType, _
                      ByVal dDate As Date) As Boolean

        Dim sInfoFile As String
        sInfoFile = GetFundamentalsFileName(sCountry, nType, dDate)
        Return UpdateFoldersInfo(sCountry, nType, sInfoFile)
    End Function

    ''' <summary>
    ''' Keyed on FolderID. Returns False only for a missing file, and True even when
    ''' GetSymbolsDatabase returns Nothing.
    ''' </summary>
    Public Function UpdateFoldersInfo(ByVal sCountry As String, _
                                           ByVal nType As enuSymbolType, _
                                           ByVal sInfoFile As String) As Boolean
        Dim sTableName As String
        Dim sKeys As String
        Dim oDB As CClientDatabase

        sTableName = "Folders"
        sKeys = "FolderID"

        'exit if the info file doesn't exist
        If Not File.Exists(sInfoFile) Then
            Return False
        End If

        oDB = GetSymbolsDatabase(sCountry, nType)

        If (oDB Is Nothing = False) Then
            oDB.UpdateFoldersInfo(sInfoFile, sTableName, sKeys)
        End If

        Return True
    End Function

    ''' <summary>
    ''' Same steps as SaveFundamentalLists, but the target comes from GetFundamentalFoldersFileName.
    ''' Its ordinal list goes to SaveChangedDataSet in the same way.
    ''' </summary>
    Public Sub SaveFundamentalFolders(ByVal sCountry As String, _
                                      ByVal nType As enuSymbolType, _
                                      ByVal dDate As Date, _
                                      ByVal bInitDataSet As Boolean, _
                                      ByVal anFunListsOrdinals As Integer(), _
                                      ByVal dtDataRows As DataTable)

        Dim iLastClientFieldPos As Integer
        Dim sFunPath As String
        Dim oWriter As StreamWriter
        Dim sLastNew As String
        Dim sFileName As String

        sFunPath = GetFundamentalsPath(sCountry, nType)
        If (DirectoryExists(sFunPath) = False) Then
            MkDir(sFunPath)
        End If

        ' get report file based on date supplied
        sFileName = GetFundamentalFoldersFileName(sCountry, nType, dDate)
        sLastNew = sFileName + "TMP"
        If File.Exists(sFileName) Then
            File.Copy(sFileName, sLastNew)
        End If

        oWriter = New System.IO.StreamWriter(sLastNew, False)
        oWriter.AutoFlush = True


        Try


            ' Set last client field data based on the data and file specification
            iLastClientFieldPos = GetLastClientFieldPosition(dtDataRows.Columns)

            ' save the header data to the lst file. The header data sets... 
            '   how many subscriptions are being saved, 
            '   what is the last column to be considered client data, 
            '   column name, column type , column size. 
            SaveHeaderData(oWriter, iLastClientFieldPos, dtDataRows.Columns)

            If (bInitDataSet) Then
                SaveInitialDataSet(dtDataRows, oWriter)
            Else
                ' save either folder criteria or list content changes
                SaveChangedDataSet(dtDataRows, oWriter, anFunListsOrdinals)
            End If

            LockFile(sFileName, FileShare.None, LOCK_TIMEOUT)
            File.Delete(sFileName)
            If ((oWriter Is Nothing) = False) Then
                oWriter.Close()
            End If
            RenameFile(sLastNew, sFileName, 3)

        Finally
            If ((oWriter Is Nothing) = False) Then
                oWriter.Close()
            End If
            If File.Exists(sLastNew) Then
                File.Delete(sLastNew)
            End If
            UnlockFile(sFileName)
        End Try

    End Sub

    ' Functions to update the FundamentalCriteria table
    Public Sub SaveFundamentalCriteria(ByVal sCountry As String, _
                                     ByVal nType As enuSymbolType, _
                                     ByVal dDate As Date, _
                                     ByVal bInitDataSet As Boolean, _
                                     ByVal anFunCriteriaOrdinals As Integer(), _
                                     ByVal dtDataRows As DataTable)

        ' Same steps as SaveFundamentalLists for the file from GetFundamentalCriteriaFileName,
        ' with anFunCriteriaOrdinals passed to SaveChangedDataSet for change sets.
        Dim iLastClientFieldPos As Integer
        Dim sFunPath As String
        Dim oWriter As StreamWriter
        Dim sLastNew As String
        Dim sFileName As String

        sFunPath = GetFundamentalsPath(sCountry, nType)
        If (DirectoryExists(sFunPath) = False) Then
            MkDir(sFunPath)
        End If

        ' get report file based on date supplied
        sFileName = GetFundamentalCriteriaFileName(sCountry, nType, dDate)
        sLastNew = sFileName + "TMP"
        If File.Exists(sFileName) Then
            File.Copy(sFileName, sLastNew)
        End If

        oWriter = New System.IO.StreamWriter(sLastNew, False)
        oWriter.AutoFlush = True

        Try

            ' Set last client field data based on the data and file specification
            iLastClientFieldPos = GetLastClientFieldPosition(dtDataRows.Columns)

            ' save the header data to the lst file. The header data sets... 
            '   how many subscriptions are being saved, 
            '   what is the last column to be considered client data, 
            '   column name, column type , column size. 
            SaveHeaderData(oWriter, iLastClientFieldPos, dtDataRows.Columns)

            If (bInitDataSet) Then
                SaveInitialDataSet(dtDataRows, oWriter)
            Else
                ' save either folder criteria or list content changes
                SaveChangedDataSet(dtDataRows, oWriter, anFunCriteriaOrdinals)
            End If

            LockFile(sFileName, FileShare.None, LOCK_TIMEOUT)
            File.Delete(sFileName)
            If ((oWriter Is Nothing) = False) Then
                oWriter.Close()
            End If
            RenameFile(sLastNew, sFileName, 3)

        Finally
            If ((oWriter Is Nothing) = False) Then
                oWriter.Close()
            End If
            If File.Exists(sLastNew) Then
                File.Delete(sLastNew)
            End If
            UnlockFile(sFileName)
        End Try

    End Sub
    ''' <summary>
    ''' Forwards to UpdateFundamentalCriteriaInformation rather than a same-named overload. The file
    ''' still comes from GetFundamentalsFileName for the date.
    ''' </summary>
    Public Function UpdateFundamentalCriteria(ByVal sCountry As String, _
                      ByVal nType As enuSymbolType, _
                      ByVal dDate As Date) As Boolean

        Dim sInfoFile As String
        sInfoFile = GetFundamentalsFileName(sCountry, nType, dDate)
        Return UpdateFundamentalCriteriaInformation(sCountry, nType, sInfoFile)
    End Function

    ''' <summary>
    ''' Feeds the FundamentalCriteria table keyed on ShortName. Returns False only when the file is
    ''' missing, and True otherwise, even if no symbols database is found.
    ''' </summary>
    Public Function UpdateFundamentalCriteriaInformation(ByVal sCountry As String, _
                                                         ByVal nType As enuSymbolType, _
                                                         ByVal sInfoFile As String) As Boolean
        Dim sTableName As String
        Dim sKeys As String
        Dim oDB As CClientDatabase

        sTableName = "FundamentalCriteria"
        sKeys = "ShortName" 'The short name is used as the key field within this table.

        'exit if the info file doesn't exist
        If Not File.Exists(sInfoFile) Then
            Return False
        End If

        oDB = GetSymbolsDatabase(sCountry, nType)

        If (oDB Is Nothing = False) Then
            oDB.UpdateFundamentalCriteriaInfo(sInfoFile, sTableName, sKeys)
        End If

        Return True
    End Function

End Class
