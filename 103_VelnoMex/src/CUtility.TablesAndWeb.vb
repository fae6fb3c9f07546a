Option Strict Off
Option Explicit On

Imports System.IO
Imports ZenveLor.modOTError
Imports ZenveLor.modMain

Partial Public Class CUtility

    ''' <summary>
    ''' Creates a funds/indexes table on an ADO connection: the SQL sets columns and the composite
    ''' key, then ADOX adjusts column properties that the CREATE TABLE text does not set.
    ''' </summary>
    Private Sub CreateVTFundsIndexesTable(ByVal oConn As ADODB.Connection, ByVal sName As String)

        Dim oADOXCatalog As New ADOX.Catalog
        Dim oADOXTable As ADOX.Table
        Dim sSQL As String

        ' Get SQL for the new table.
        sSQL = "CREATE TABLE [" & sName & "] (" & _
               "[Symbol] Text(255) WITH COMP NOT NULL , " & _
               "[Country] Text(32)  WITH COMP NOT NULL , " & _
               "[Exchange] Text(255) WITH COMP  NOT NULL , " & _
               "[Type] INT NOT NULL , " & _
               "[Name] Text(255) WITH COMP NOT NULL , " & _
               "[NVIndustry] Text(255)  WITH COMP NOT NULL , " & _
               "[TradeSession] INT  NOT NULL, " & _
               "Constraint PrimaryKey Primary Key ([Symbol], [Country], [Exchange], [Type]))"

        ' Add the table.
        oConn.Execute(sSQL)

        ' Set the table properties.
        oADOXCatalog.ActiveConnection = oConn
        ' The catalog is bound only after the CREATE TABLE has run, so the lookup by the same name
        ' finds the new table.
        oADOXTable = oADOXCatalog.Tables.Item(sName)
        With oADOXTable

            ' Visual Studio seems to be unable to handle Jet's
            ' TEXT tpes in SQL code.  I get the following error
            ' when including TEXT NOT NULL in the create table SQL:
            '    Too few parameters. Expected 1.
            ' The solution was to include TEXT WITH COMP NOT NULL and then
            ' set the TEXT's Allow Zero Length property to False.
            .Columns("Symbol").Properties("Jet OLEDB:Allow Zero Length").Value = False
            ' Only the three text key columns reject empty strings; Name and NVIndustry are NOT
            ' NULL but still accept a zero-length value.
            .Columns("Country").Properties("Jet OLEDB:Allow Zero Length").Value = False
            .Columns("Exchange").Properties("Jet OLEDB:Allow Zero Length").Value = False

            ' Setting default values.
            .Columns("Type").Properties("Default").Value = 0
            ' These defaults apply only when an insert leaves the column out; an explicit value is
            ' stored as given.
            .Columns("TradeSession").Properties("Default").Value = 0

        End With

        ' Release objects.
        oADOXTable = Nothing
        oADOXCatalog = Nothing

        ' Add the index.
        sSQL = "Create Unique Index SymbolKey on [" & sName & "] (Symbol)"
        ' This index is on Symbol alone, so a symbol can appear only once in the table even with a
        ' different Country, Exchange or Type. The wider primary key never gets a second row for
        ' the same symbol.
        oConn.Execute(sSQL)
    End Sub

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' CheckVTListsMissingTables()
    ' For VTLists to function correctly and for OTA's VTLists upgrade to make sure
    ' no tables critical to VTLists is missing.
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Sub CheckVTListsMissingTables(ByVal oConn As ADODB.Connection, ByRef asTables() As String)

        Dim nMissingTables As Integer
        Dim i As Integer
        Dim nTotalMasterTables As Integer

        nMissingTables = 0
        nTotalMasterTables = masVTListTables.Length
        ' The array is first sized for the worst case, where every master table is missing, and is
        ' filled from index 0 in master-list order.
        ReDim asTables(nTotalMasterTables - 1)
        For i = 0 To nTotalMasterTables - 1
            If Not ADOTableExits(oConn, masVTListTables(i)) Then
                asTables(nMissingTables) = masVTListTables(i)
                nMissingTables += 1
            End If
        Next

        ' This trims to the number actually missing. When none are missing this is ReDim Preserve
        ' to -1, which leaves an empty array rather than Nothing. When all are missing, the
        ' full-size array is already exact.
        If nMissingTables < nTotalMasterTables Then
            ReDim Preserve asTables(nMissingTables - 1)
        End If

    End Sub

    ''' <summary>
    ''' SymbolIndex is a COUNTER, so Jet assigns it on insert, and the INSERT query below never
    ''' supplies it. PatternAnalysis and PatternResults key their rows on this number.
    ''' </summary>
    Private Sub CreateSymbolInfoTable(ByVal oResultsDB As dao.Database)

        ' Create the SymbolInfo table.
        Dim sSQL As String
        sSQL = "CREATE TABLE [SymbolInfo] (" & _
               "[Symbol]       TEXT(255) NOT NULL, " & _
               " [Country]      TEXT(255) NOT NULL, " & _
               " [Exchange]     TEXT(255) NOT NULL, " & _
               " [SymbolType]   INT NOT NULL, " & _
               " [Periodicity]  INT NOT NULL, " & _
               " [Compression]  INT NOT NULL, " & _
               " [SymbolIndex]  COUNTER NOT NULL, " & _
               "Primary Key ([Symbol], [Country], [Exchange], [SymbolType], " & _
               "             [Periodicity], [Compression]))"
        oResultsDB.Execute(sSQL)

        ' Create the indexes.
        sSQL = "Create Index [SymbolInfo_SEEK_RESULTS] ON [SymbolInfo] ([Symbol], [Country], [Exchange], [SymbolType],                              [Periodicity], [Compression]);"
        oResultsDB.Execute(sSQL)

    End Sub

    ''' <summary>
    ''' ConditionIndex is a COUNTER assigned by Jet. Condition is the primary key, so inserting the
    ''' same condition text twice fails.
    ''' </summary>
    Private Sub CreateConditionInfoTable(ByVal oResultsDB As dao.Database)

        ' Create the ConditionInfo table.
        Dim sSQL As String
        sSQL = "CREATE TABLE [ConditionInfo] (" & _
               "[Condition]      TEXT(255) NOT NULL, " & _
               " [ConditionIndex] COUNTER NOT NULL, " & _
               "Primary Key ([Condition]))"
        oResultsDB.Execute(sSQL)

        ' Create the indexes.
        sSQL = "Create Index [ConditionInfo_SEEK_CONDITIONS] ON [ConditionInfo] ([Condition]);"
        oResultsDB.Execute(sSQL)
        sSQL = "Create Index [ConditionInfo_SEEK_INDEX] ON [ConditionInfo] ([ConditionIndex]);"
        oResultsDB.Execute(sSQL)
    End Sub

    ''' <summary>
    ''' The key allows one row per symbol and pattern name. Storing a pattern again for the same
    ''' symbol needs the delete query before the insert.
    ''' </summary>
    Private Sub CreatePatternAnalysisTable(ByVal oResultsDB As dao.Database)

        ' Can't create indexes with the Date or Image types, have to create the index separately.
        Dim sSQL As String

        ' Create the table.
        sSQL = "CREATE TABLE [PatternAnalysis] (" & _
               "[SymbolIndex]   INT NOT NULL, " & _
               " [PatternName]   TEXT(255) NOT NULL, " & _
               " [LastBarDate]   DATE NOT NULL, " & _
               " [LastAnalyzed]  DATE NOT NULL, " & _
               "Primary Key ([SymbolIndex], [PatternName]))"
        oResultsDB.Execute(sSQL)

        ' Create the index.
        sSQL = "Create Index [PatternAnalysis_SEEK_RESULTS] ON [PatternAnalysis] ([SymbolIndex], [PatternName]);"
        oResultsDB.Execute(sSQL)

    End Sub

    ''' <summary>
    ''' The primary key allows only one PatternData blob per SymbolIndex.
    ''' </summary>
    Private Sub CreatePatternResultsTable(ByVal oResultsDB As dao.Database)

        ' Can't create indexes with the Image types, have to create the index separately.
        Dim sSQL As String

        ' Create the table.
        sSQL = "CREATE TABLE [PatternResults] (" & _
               "[SymbolIndex]       INT NOT NULL, " & _
               " [PatternData]       IMAGE, " & _
               "CONSTRAINT PK_SymbolIndex PRIMARY KEY ([SymbolIndex]))"
        oResultsDB.Execute(sSQL)

    End Sub

    ''' <summary>
    ''' This table has no key or index, so any number of rows can be added and each query reads the
    ''' whole table.
    ''' </summary>
    Private Sub CreateStrategyFinderResultsTable(ByVal oResultsDB As dao.Database)

        Dim sSQL As String

        sSQL = "CREATE TABLE [StrategyFinderResults] (" & _
               "[ResultsData] IMAGE)"
        oResultsDB.Execute(sSQL)

    End Sub

    Private Sub SetupSymbolInfoQueryDefs(ByVal oResultsDB As dao.Database)

        Dim nPos As Integer
        Dim sSQL As String

        ' Delete any old defintions
        While (nPos < oResultsDB.QueryDefs.Count)
            ' The index advances only when nothing is deleted, because a deletion shifts the
            ' following QueryDefs down by one. Name matching ignores case.
            If StrComp(oResultsDB.QueryDefs(nPos).Name, "SymbolInfo_INSERT_SYMBOL", CompareMethod.Text) = 0 Or _
               StrComp(oResultsDB.QueryDefs(nPos).Name, "SymbolInfo_DELETE_SYMBOL", CompareMethod.Text) = 0 Or _
               StrComp(oResultsDB.QueryDefs(nPos).Name, "SymbolInfo_DELETE_SYMBOL_PC", CompareMethod.Text) = 0 Then

                oResultsDB.QueryDefs.Delete(oResultsDB.QueryDefs(nPos).Name)
            Else
                nPos += 1
            End If
        End While

        ' Create QueryDef to insert a symbol into the table.
        Dim sSQLDeleteSymbolPC As String
        Dim sSQLDeleteSymbol As String
        Dim sSQLInsertSymbol As String
        sSQLInsertSymbol = "Parameters [parSymbol] Text, [parCountry] Text, [parExchange] Text, [parSymbolType] Int, [parPeriodicity] Int, [parCompression] Int; " & _
                           "Insert Into [" & SQLFixup(SYMBOL_INFO_TABLE) & "] ([Symbol], [Country], [Exchange], [SymbolType], [Periodicity], [Compression]) Values([parSymbol], [parCountry], [parExchange], [parSymbolType], [parPeriodicity], [parCompression]);"

        ' Leaves out Periodicity and Compression, so this deletes the symbol's rows for every
        ' periodicity and compression at once.
        sSQLDeleteSymbol = "Parameters [parSymbol] Text, [parCountry] Text, [parExchange] Text, [parSymbolType] Int; " & _
                           "Delete From [" & SQLFixup(SYMBOL_INFO_TABLE) & "] " & _
                           "Where [Symbol] = [parSymbol] " & _
                           "AND [Country] = [parCountry] " & _
                           "AND [Exchange] = [parExchange] " & _
                           "AND [SymbolType] = [parSymbolType];"

        ' Deletes only the single row that matches the full primary key.
        sSQLDeleteSymbolPC = "Parameters [parSymbol] Text, [parCountry] Text, [parExchange] Text, [parSymbolType] Int, [parPeriodicity] Int, [parCompression] Int; " & _
                             "Delete From [" & SQLFixup(SYMBOL_INFO_TABLE) & "] " & _
                             "Where [Symbol] = [parSymbol] " & _
                             "AND [Country] = [parCountry] " & _
                             "AND [Exchange] = [parExchange] " & _
                             "AND [SymbolType] = [parSymbolType] " & _
                             "And [Periodicity] = [parPeriodicity] " & _
                             "AND [Compression] = [parCompression];"

        ' The old definitions are removed above first, because CreateQueryDef fails when the name
        ' already exists.
        oResultsDB.CreateQueryDef("SymbolInfo_INSERT_SYMBOL", sSQLInsertSymbol)
        oResultsDB.CreateQueryDef("SymbolInfo_DELETE_SYMBOL", sSQLDeleteSymbol)
        oResultsDB.CreateQueryDef("SymbolInfo_DELETE_SYMBOL_PC", sSQLDeleteSymbolPC)

    End Sub

    Private Sub SetupConditionInfoQueryDefs(ByVal oResultsDB As dao.Database)

        Dim nPos As Integer
        Dim sSQL As String

        ' Delete any old defintions
        While (nPos < oResultsDB.QueryDefs.Count)
            ' The index advances only when nothing is deleted, because deletion shifts later
            ' QueryDefs down.
            If StrComp(oResultsDB.QueryDefs(nPos).Name, "ConditionInfo_INSERT_CONDITION", CompareMethod.Text) = 0 Or _
               StrComp(oResultsDB.QueryDefs(nPos).Name, "ConditionInfo_DELETE_CONDITION", CompareMethod.Text) = 0 Then

                oResultsDB.QueryDefs.Delete(oResultsDB.QueryDefs(nPos).Name)
            Else
                nPos += 1
            End If
        End While

        ' Create QueryDef to insert a symbol into the table.
        Dim sSQLDeleteCondition As String
        Dim sSQLInsertCondition As String

        sSQLInsertCondition = "Parameters [parCondition] Text; " & _
                                "Insert Into [" & SQLFixup(CONDITION_INFO_TABLE) & "] ([Condition]) Values([parCondition]);"

        sSQLDeleteCondition = "Parameters [parCondition] Text; " & _
                              "Delete From [" & SQLFixup(CONDITION_INFO_TABLE) & "] " & _
                              "Where [Condition] = [parCondition];"

        oResultsDB.CreateQueryDef("ConditionInfo_INSERT_CONDITION", sSQLInsertCondition)
        oResultsDB.CreateQueryDef("ConditionInfo_DELETE_CONDITION", sSQLDeleteCondition)

    End Sub

    Private Sub SetupPatternAnalysisQueryDefs(ByVal oResultsDB As dao.Database)

        Dim nPos As Integer
        Dim sSQL As String

        ' Delete any old defintions
        While (nPos < oResultsDB.QueryDefs.Count)
            ' The index advances only when nothing is deleted, because deletion shifts later
            ' QueryDefs down.
            If StrComp(oResultsDB.QueryDefs(nPos).Name, "PatternAnalysis_INSERT_STAT", CompareMethod.Text) = 0 Or _
               StrComp(oResultsDB.QueryDefs(nPos).Name, "PatternAnalysis_DELETE_STATS", CompareMethod.Text) = 0 Or _
               StrComp(oResultsDB.QueryDefs(nPos).Name, "PatternAnalysis_DELETE_SYMBOL", CompareMethod.Text) = 0 Then

                oResultsDB.QueryDefs.Delete(oResultsDB.QueryDefs(nPos).Name)
            Else
                nPos += 1
            End If
        End While

        ' Create QueryDef to insert a symbol into the table.
        Dim sSQLDeleteSymbol As String
        Dim sSQLDeleteStats As String
        Dim sSQLInsertStats As String

        sSQLInsertStats = "Parameters [parSymbolIndex] Int, [parPatternName] Text, [parLastBarDate] Date, [parLastAnalyzed] Date; " & _
                          "Insert Into [" & SQLFixup(PATTERN_ANALYSIS_TABLE) & "] ([SymbolIndex], [PatternName], [LastBarDate], [LastAnalyzed]) " & _
                          "Values([parSymbolIndex], [parPatternName], [parLastBarDate], [parLastAnalyzed]);"

        sSQLDeleteStats = "Parameters [parSymbolIndex] Int, [parPatternName] Text; " & _
                           "Delete From [" & SQLFixup(PATTERN_ANALYSIS_TABLE) & "] " & _
                           "Where [SymbolIndex] = [parSymbolIndex] AND [PatternName] = [parPatternName];"

        ' Removes every pattern row for the symbol, whatever the pattern name.
        sSQLDeleteSymbol = "Parameters [parSymbolIndex] Int; " & _
                           "Delete From [" & SQLFixup(PATTERN_ANALYSIS_TABLE) & "] Where [SymbolIndex] = [parSymbolIndex];"

        oResultsDB.CreateQueryDef("PatternAnalysis_INSERT_STAT", sSQLInsertStats)
        oResultsDB.CreateQueryDef("PatternAnalysis_DELETE_STATS", sSQLDeleteStats)
        oResultsDB.CreateQueryDef("PatternAnalysis_DELETE_SYMBOL", sSQLDeleteSymbol)

    End Sub

    ''' <summary>
    ''' A new database without a Version table only gets the table. An existing database whose
    ''' version differs from "2014 PR2F" is rebuilt empty, and its old results are lost.
    ''' </summary>
    Private Sub CheckResultsVersion(ByRef oResultsDB As dao.Database, ByVal oFileInfo As FileInfo, ByVal bNewDatabase As Boolean)

        Dim sVersion As String

        ' The TableDefs collection is refreshed so the existence check sees the current tables
        ' rather than a cached list.
        oResultsDB.TableDefs.Refresh()

        ' The table "Version" does not exist, that is the conclusive sign
        ' that we are looking at a version prior to version 2013 PR5F.
        If Not modDBUtils.DAOTableExists(oResultsDB, "Version") Then
            ' An existing file with no Version table is treated as an older format and rebuilt.
            If bNewDatabase Then
                ' The database is new. Add the version table.
                AddVersionTable(oResultsDB, "2014 PR2F")
            Else
                ' The database needs to be converted to the latest version.
                ConvertResultsToLatestVersion(oResultsDB, oFileInfo, "2014 PR2F")
            End If
        Else
            ' The version table exists. Read the version number from it.
            sVersion = GetVersionNumber(oResultsDB)
            ' Need to upgrade?
            If StrComp(sVersion, "2014 PR2F", CompareMethod.Text) <> 0 Then
                ' Upgrade the database.
                ConvertResultsToLatestVersion(oResultsDB, oFileInfo, "2014 PR2F")
            Else
                ' Already the latest version, nothing to convert.
            End If
        End If

    End Sub

    ''' <summary>
    ''' Creates the single-row Version table. The value is passed through SQLFixup because it goes
    ''' inside a quoted SQL literal, and it must fit in 32 characters.
    ''' </summary>
    Private Shared Sub AddVersionTable(ByVal oDB As dao.Database, ByVal sVersion As String)

        Dim sSQL As String

        sSQL = "CREATE TABLE [Version] ([Number] TEXT(32) NOT NULL)"
        oDB.Execute(sSQL)

        sSQL = "INSERT INTO [Version] ([Number]) " & _
               "VALUES('" & SQLFixup(sVersion) & "')"
        oDB.Execute(sSQL)

    End Sub

    ''' <summary>
    ''' Same as AddVersionTable, but it runs through an ADO connection instead of DAO.
    ''' </summary>
    Private Shared Sub AddVersionTableADO(ByVal oConn As ADODB.Connection, sVersion As String)

        Dim sSQL As String

        sSQL = "CREATE TABLE [Version] ([Number] TEXT(32) NOT NULL)"
        oConn.Execute(sSQL)

        sSQL = "INSERT INTO [Version] ([Number]) " & _
               "VALUES('" & SQLFixup(sVersion) & "')"
        oConn.Execute(sSQL)


    End Sub

    Private Function GetVersionNumber(ByVal oResultsDB As dao.Database) As String

        Dim sSQL As String
        Dim oRS As dao.Recordset

        ' Returns "" when the table has no rows or the first row holds Null. The caller treats ""
        ' as a version mismatch, so that also leads to a rebuild.
        GetVersionNumber = ""

        ' Retrieve result set.
        sSQL = "Select [Number] From [Version]"
        ' Only the first row is read, and any extra rows are ignored.
        oRS = oResultsDB.OpenRecordset(sSQL, _
                                       dao.RecordsetTypeEnum.dbOpenForwardOnly, _
                                       dao.RecordsetOptionEnum.dbReadOnly)

        ' Must have one record. 
        If Not oRS.EOF Then
            If Not IsDBNull(oRS("Number").Value) Then
                GetVersionNumber = CStr(oRS("Number").Value)
            End If
        End If

        ' Close RS.
        oRS.Close()

    End Function

    ''' <summary>
    ''' Deletes and recreates the file rather than migrating it. When this returns, the database
    ''' holds only the Version table.
    ''' </summary>
    Private Sub ConvertResultsToLatestVersion(ByRef oResultsDB As dao.Database, ByVal oFileInfo As FileInfo, ByVal sVersion As String)

        ' Get a copy of CUtility to read the DB for us.
        Dim oUtility As New CUtility
        Dim sSQL As String

        ' Close DB.
        oResultsDB.Close()
        ' oResultsDB is ByRef, so the caller's variable ends up pointing at the newly opened
        ' database.
        oResultsDB = Nothing

        ' Delete file.
        oFileInfo.Delete()

        ' Create new database.
        goDBEngine.CreateDatabase(oFileInfo.FullName, _
                                  dao.LanguageConstants.dbLangGeneral)

        ' Open the new database.
        oResultsDB = goDBEngine.OpenDatabase(oFileInfo.FullName, False, False)

        ' Add version table.
        sSQL = "CREATE TABLE [Version] ([Number] TEXT(32) NOT NULL)"
        oResultsDB.Execute(sSQL)
        sSQL = "INSERT INTO [Version] ([Number]) " & _
               "VALUES('" & SQLFixup(sVersion) & "')"
        oResultsDB.Execute(sSQL)

    End Sub

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' JumpToWebVB6()
    ' This interface is designed specifically for VB6 (both ManualStart
    ' and Completion File browser need it).  It blocks all exceptions
    ' which would crash VB6.
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    <Obsolete("To be used only from VB6")> _
    Public Sub JumpToWebVB6(ByVal sCustNumber As String, _
                            ByVal sPath As String, _
                            ByVal sSection As String, _
                            ByVal sItem As String, _
                            ByVal sDefault As String)

        Dim sInfo As String = String.Empty

        ' Only exceptions that FilterNativeException accepts are logged here. Any others still
        ' propagate to the caller.
        Try
            JumpToWeb(sCustNumber, sPath, sSection, sItem, sDefault)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                     "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sInfo, False)
        End Try

    End Sub

    '
    ' Call this to jump to the web site
    '

    Public Shared Sub JumpToWeb(ByVal sCustNumber As String, ByVal sPath As String, ByVal sSection As String, ByVal sItem As String, ByVal sDefault As String)

        Dim Ret As Integer
        Dim sURL As String
        Dim sInfo As String = String.Empty

        ' Rev Marker.
        ' 6/10/09 1.6.3.2 Web page version numbers are printed incorrectly
        Try

            ' The URL comes from the INI file; sDefault is used when the entry is missing.
            sURL = CIni.LoadStringFromIni(sPath, sSection, sItem, sDefault)
            ' The customer number is added only when the URL ends in "custnum=", compared without
            ' case. For example "...?CustNum=" with "123" becomes "...?CustNum=123". Any other URL
            ' is opened unchanged.
            If LCase(Right(sURL, 8)) = "custnum=" Then
                sURL = sURL & sCustNumber
            End If

            ' A null verb opens the URL with its default handler, and 1 shows the window normally.
            ' The return value is not checked.
            Ret = ShellExecute(0, vbNullString, sURL, vbNullString, vbNullString, 1)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                     "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sInfo, False)
        End Try

    End Sub

    Public Shared Sub JumpToWebEx(ByVal sPage As String, ByVal sPath As String, ByVal sSection As String, ByVal sItem As String, ByVal sDefault As String)

        Dim Ret As Integer
        Dim sURL As String
        Dim sInfo As String = String.Empty

        ' Rev Marker.
        ' 6/10/09 1.6.3.2 Web page version numbers are printed incorrectly
        Try

            sURL = CIni.LoadStringFromIni(sPath, sSection, sItem, sDefault)
            ' sPage is always appended, with no separator added, so the INI value must already end
            ' where the page text starts.
            sURL = sURL & sPage

            Ret = ShellExecute(0, vbNullString, sURL, vbNullString, vbNullString, 1)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                     "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sInfo, False)
        End Try

    End Sub
    '
    ' Call this to jump to the symbol's web page
    '

    Public Sub JumpToWebWELRITEC(ByVal sSymbol As String, ByVal sPath As String, ByVal sSection As String, ByVal sItem As String, ByVal sDefault As String)

        Dim Ret As Integer
        Dim sURL As String
        Dim sInfo As String = String.Empty
        ' Rev Marker.
        ' 6/10/09 1.6.3.2 Web page version numbers are printed incorrectly
        Try

            sURL = CIni.LoadStringFromIni(sPath, sSection, sItem, sDefault)
            ' The symbol is added only when the URL ends in "symbol=", compared without case.
            If LCase(Right(sURL, 7)) = "symbol=" Then
                sURL = sURL & sSymbol
            End If

            Ret = ShellExecute(0, vbNullString, sURL, vbNullString, vbNullString, 1)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                     "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sInfo, False)
        End Try
    End Sub

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' ReadURLVB6()
    ' This interface is designed specifically for VB6 (Internet
    ' communications in Connect.  It blocks all exceptions
    ' which would crash VB6.
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    <Obsolete("Should only be called from VB6")> _
    Public Function ReadURLVB6(ByVal sURL As String) As String

        Dim sInfo As String = String.Empty

        Try
            ' Returns Nothing when ReadURL fails and the filter accepts the exception.
            ReadURLVB6 = ReadURL(sURL)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                     "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sInfo, False)
        End Try

    End Function

    <Obsolete("Should only be called from VB6")> _
    Public Sub ProcessURLDeferred(ByVal sURL As String)

        Dim sInfo As String = String.Empty

        Try
            ' Returns at once; the URL is read on a thread-pool thread and the response is
            ' discarded.
            Threading.ThreadPool.QueueUserWorkItem(AddressOf ProcessURLDeferredDoTheJob, sURL)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                     "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sInfo, False)
        End Try

    End Sub

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' ProcessURLDeferredDoTheJob()
    '
    ' Modification history:
    '
    ' Date      Reason
    ' 12/14/09  Migrated to a .Net component
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Shared Sub ProcessURLDeferredDoTheJob(ByVal oState As Object)

        Dim sURL As String
        Dim sInfo As String = String.Empty

        Try
            ' oState holds the URL string queued by ProcessURLDeferred.
            sURL = CStr(oState)
            ReadURL(sURL)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                     "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sInfo, False)
        End Try

    End Sub

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' ReadURL()
    '
    ' Modification history:
    '
    ' Date      Reason
    ' 12/14/09  Migrated to a .Net component
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Shared Function ReadURL(ByVal sURL As String) As String
        Dim nInternetTimeOut As Integer
        Dim bTimedOut As Boolean

        Dim sInfo As String = String.Empty

        Try
            ' Uses the global gnInternetTimeOut. Whether the read timed out is not reported, and a
            ' caught exception makes this return Nothing.
            Using oInet As New CInet(gnInternetTimeOut, False)
                Return oInet.ReadURL(sURL, bTimedOut)
            End Using
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                     "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sInfo, False)
        End Try
    End Function

    Public Shared Sub StringToBinary(ByVal sString As String, ByVal oBin As BinaryWriter)

        Const NO_ERROR = 0
        Dim sInfo As String = String.Empty

        Try
            ' The prefix is a single byte holding the character count, so the string must be 0 to
            ' 255 characters long. A longer string makes the Byte conversion throw before anything
            ' is written.
            oBin.Write(CType(sString.Length, Byte))
            ' The writer's encoding decides how many bytes the characters take. The reader must
            ' use the same encoding, because ReadChars counts characters, not bytes.
            oBin.Write(sString.ToCharArray())
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                     "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sInfo, False)
        End Try

    End Sub

    Public Shared Function StringFromBinary(ByVal oBin As BinaryReader) As String

        Const NO_ERROR = 0

        Dim nSize As Byte
        Dim oChars As Char()
        Dim sInfo As String = String.Empty

        Try
            nSize = oBin.ReadByte()
            ' Reads exactly the character count from the one-byte prefix. On a caught exception
            ' the function returns Nothing.
            oChars = oBin.ReadChars(nSize)
            StringFromBinary = New String(oChars)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                     "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sInfo, False)
        End Try

    End Function

    Public Shared Function PlaySound(ByVal sPath As String) As Boolean
        Dim sInfo As String = String.Empty

        Try
            ' A missing file returns False without calling the API.
            If File.Exists(sPath) Then
                ' SND_ASYNC returns as soon as playback starts, so True does not mean the sound
                ' has finished.
                PlaySound = PlaySoundDLL(sPath, 0, SND_FILENAME Or SND_ASYNC)
            Else
                PlaySound = False
            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                     "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sInfo, False)
        End Try

    End Function

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Function: ForceForegroundWindow()
    '
    ' Effect: Pops a specific window to the foreground.
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Shared Function ForceForegroundWindow(ByVal hWnd As Integer) As Boolean
        Dim lSuccess As Integer
        Dim threadID As Integer
        Dim FTID As Integer
        Dim sInfo As String = String.Empty

        Try
            ' Quick escape
            If (hWnd = GetForegroundWindow()) Then
                ' The window is already in front, so no restore or show is done on this path.
                ForceForegroundWindow = True
                Exit Function
            End If

            ' Get the thread ID of the thread that owns the
            ' window that is currently in the foreground
            FTID = GetWindowThreadProcessId(GetForegroundWindow(), _
                                            0)

            ' Get the thread ID of the thread that owns the
            ' handle we want to come to the top.
            ' Weird API call 1. Am I handed the thread
            ' ID of the thread in whose context a given window
            ' was created.    32-bit only.
            threadID = GetWindowThreadProcessId(hWnd, _
                                                0)

            ' Now for the voodoo to trick Windows into bringing
            ' our window to the foreground. (The things one does to
            ' get around security measures...sigh!)
            If FTID <> threadID Then
                ' Weird API call 2. I attach one thread to another.
                ' It will essentially fool windows into thinking
                ' that the two threads are the same.
                ' (First param is attach from)
                ' (Second param is attach to)
                ' (Third param of 1 means do attach.  0 means unattach)
                AttachThreadInput(FTID, _
                                  threadID, _
                                  1)
                ' While the input is attached, this thread shares the foreground thread's input
                ' state, which lets SetForegroundWindow succeed. The detach below must always
                ' follow.
                lSuccess = SetForegroundWindow(hWnd)
                ' Weird API call 2.
                ' Again a detach. The attach/detach api-pair work in true mommy/daddy style.
                ' they have to come in pairs and mirror eachother to work like you wanted them to.
                AttachThreadInput(FTID, _
                                  threadID, _
                                  0)
            Else
                lSuccess = SetForegroundWindow(hWnd)
            End If

            ' Show the window, restoring it if it is minimized.
            If IsIconic(hWnd) <> 0 Then
                ShowWindow(hWnd, 9) ' SW_RESTORE
            Else
                ShowWindow(hWnd, 5) ' SW_SHOW
            End If

            ' The result reports only SetForegroundWindow; the ShowWindow calls do not affect it.
            ForceForegroundWindow = (lSuccess <> 0)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                     "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sInfo, False)
        End Try

    End Function

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' MakeWindowStayOnTop()
    '
    ' Modification history:
    '
    ' Date      Reason
    ' 12/1/09   Put in try-catch due to application crashing on IsWindowVisible()
    '           when deleting symbols from the Symbols list.
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Shared Sub MakeWindowStayOnTop(ByVal hWnd As System.IntPtr, ByVal bOnTop As Boolean)
        Dim lRet As Integer
        Dim lW As Integer
        Dim HWND_TOPMOST As Integer
        Dim HWND_NOTOPMOST As Integer
        Dim SWP_NOSIZE As Integer
        Dim SWP_NOMOVE As Integer
        Dim sInfo As String = String.Empty

        Try
            ' In theory make window stay on top. In actual practice, it has repeatedly been shown as
            ' not quite working to solve my problem. Unsure why; but I believe it may be related to
            ' an extra thread running somewhere in my code for awhile.  Ideally I would troubleshoot and
            ' fix this issue.

            HWND_TOPMOST = -1
            HWND_NOTOPMOST = -2
            SWP_NOSIZE = &H1S
            SWP_NOMOVE = &H2S
            ' NOMOVE or NOSIZE gives 3, so the zero position and size arguments are ignored and
            ' only the Z-order changes.
            lW = SWP_NOMOVE Or SWP_NOSIZE

            ' Fixed in 02.010.033 to trap for hidden windows.
            ' Makes window visible in taskbar.  A Hide and show will be needed to
            ' undo this fix.  However, less annoying.
            If Not IsWindowVisible(hWnd) Then Exit Sub
            ' Hidden windows were returned from above, so the topmost state changes only for
            ' visible windows.
            If bOnTop Then
                lRet = SetWindowPosAPI(hWnd.ToInt32(), HWND_TOPMOST, 0, 0, 0, 0, lW)
            Else
                lRet = SetWindowPosAPI(hWnd.ToInt32(), HWND_NOTOPMOST, 0, 0, 0, 0, lW)
            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                     "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sInfo, False)
        End Try

    End Sub

    Public Function ReverseColorCOM(ByVal nColor As Integer) As Integer

        Dim sInfo As String = String.Empty

        Try
            ' Returns 0 when ReverseColor throws and the filter accepts the exception.
            ReverseColorCOM = ReverseColor(nColor)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                     "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sInfo, False)
        End Try

    End Function

End Class
