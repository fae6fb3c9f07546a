' Stores and reads price bar series, each a set of arrays for dates, open, high, low, close,
' volume and open interest, as one blob per row of the SymbolData table, keyed by symbol, country,
' exchange, symbol type, periodicity and compression. Initialize picks the database file from the
' profile mode and has CheckVersion bring that file's schema up to date over an ADO connection. It
' then opens the file through DAO and keeps a table recordset on the PrimaryKey index, which
' LoadData, SaveData, DeleteSymbol and DeleteAllData reuse after each calls Initialize. SaveData
' merges incoming bars into the stored ones through SearchStartDate, ProcessDataArrays and
' CombineData, trims them with CutArrays and writes the blob back. LoadData decodes the blob and,
' when the stored time zone differs from the system's, converts the dates and saves them back
' through SaveData.
Option Strict Off
Option Explicit On

Imports ZenveLor.modMain
Imports ZenveLor.modFields
Imports VelnoMex.modAppUtils
Imports VelnoMex.modDBUtils
Imports VelnoMex.modUtility
Imports dao
Imports ADODB

Imports System.Runtime.InteropServices
Imports ZenveLor

<ComClass("382A8B5E-06DB-4813-8EAD-9C09FA52DC33", "107529F4-9AAE-4DE0-8960-6FF47FE14AC7")>
Partial Public Class CLSDalriza
    Implements INSLoadSave

''' <summary>
''' The interface's Initialize takes no profile mode, so the real opening happens in the public
''' Initialize below, which each data method calls for itself.
''' </summary>
Private Sub INSLoadSave_Initialize() Implements ZenveLor.INSLoadSave.Initialize
Const CLASS_NAME = "CLSDalriza.INSLoadSave_Initialize"

    'Do nothing but prevents us from doing SymDataDBPath = AppPath & "SymData.mdb"
    'repeatly each unload...

End Sub

''' <summary>
''' Opens the database file for the given profile mode and returns True when it is ready. A repeat
''' call for the file name already open returns at once, so the data methods can call this on every
''' request. Errors inside the inner Try are logged and give False.
''' </summary>
Public Function Initialize(ByVal nProfileMode As enuProfileMode) As Boolean
    Const CLASS_NAME = "CLSDalriza.INSLoadSave_Initialize"

    Dim sSymDataDBPath As String
    Dim sMsg As String
    Dim sNativeInfo As String = String.Empty

    Try
        ' The folder comes from gsPath, while msSymDataDBPath holds only the file name; the two
        ' are joined when the file is checked and opened.
        sSymDataDBPath = gsPath

        Try
            ' Chooses the file name by mode: enuTest gives SYMDATAMDB_TEST, enuEOD gives
            ' SYMDATAMDB_EOD and any other mode gives SYMDATAMDB.
            sMsg = IIf(nProfileMode = enuProfileMode.enuTest, SYMDATAMDB_TEST, IIf(nProfileMode = enuProfileMode.enuEOD, SYMDATAMDB_EOD, SYMDATAMDB))
            If mbInitialized Then
                ' The name comparison ignores case. A different name closes the current database
                ' first, so only one file is open per object at a time.
                If (String.Compare(sMsg, msSymDataDBPath, True) = 0) Then
                    Initialize = True
                    Exit Function
                Else
                    'We were passed a new symdata path. Unload the old one.
                    INSLoadSave_Terminate()
                    msSymDataDBPath = sMsg
                End If
            Else
                msSymDataDBPath = sMsg
            End If

            'to set SymData attribute to read/write incase of read-only dependancy due to
            ' CD-ROM installs
            If (gbAutoTesting Or gbTestCLSDalriza) Then
                SetAttr(sSymDataDBPath & SYMDATAMDB, vbNormal)
            End If

            'Check if the db is up to date
            CheckVersion(sSymDataDBPath, msSymDataDBPath)

            ' CheckVersion has run just before this, so a missing or outdated file has already
            ' been replaced and upgraded when DAO opens it.
            mdbSymData = goDBEngine().OpenDatabase(sSymDataDBPath & msSymDataDBPath)
            ' Seek works only on a table-type recordset with an active index. LoadData and
            ' SaveData seek with six values in the order symbol, country, exchange, symbol type,
            ' periodicity, compression, which must follow this index's columns.
            mrsSymData = mdbSymData.OpenRecordset("SymbolData", RecordsetTypeEnum.dbOpenTable)
            mrsSymData.Index = "PrimaryKey"
            ' Set only after both opens succeed, so a failed open leaves the object uninitialized
            ' and the next call tries again.
            mbInitialized = True

            Initialize = True

        Catch ex As Exception

            ' Any failure here is logged and passed on, as LoadData and SaveData do, so the caller
            ' does not go on with a database that was never opened.
            Initialize = False
            LogError(ex, Err.Number, ex.Message, False)

        End Try

    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        ' The inner Catch already takes every exception raised in the body, so this filtered
        ' handler only sees exceptions thrown from the inner handler itself. FilterNativeException
        ' fills sNativeInfo for the log.
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try

End Function

''' <summary>
''' Closes the recordset before the database that owns it and drops both references, so a later
''' Initialize reopens from scratch. The flag is cleared first so the object reads as closed even if
''' a Close call throws.
''' </summary>
Private Sub INSLoadSave_Terminate() Implements ZenveLor.INSLoadSave.Terminate
Const CLASS_NAME = "CLSDalriza.INSLoadSave_Terminate"

    mbInitialized = False

    If Not mrsSymData Is Nothing Then
        mrsSymData.Close()
        mrsSymData = Nothing
    End If

    If Not mdbSymData Is Nothing Then
        mdbSymData.Close()
        mdbSymData = Nothing
    End If

End Sub

''' <summary>
''' Reopens the table recordset and restores the PrimaryKey index that Seek needs. It is used after
''' SQL deletes on the database and does nothing when no recordset is open.
''' </summary>
Private Sub INSLoadSave_Refresh(nSymbolType As enuSymbolType) Implements ZenveLor.INSLoadSave.Refresh
Const CLASS_NAME = "CLSDalriza.INSLoadSave_Refresh"

    If Not mrsSymData Is Nothing Then
        mrsSymData.Close()
        mrsSymData = mdbSymData.OpenRecordset("SymbolData", RecordsetTypeEnum.dbOpenTable)
        mrsSymData.Index = "PrimaryKey"
    End If

End Sub

''' <summary>
''' Releases the recordset and database through the same path as the interface's Terminate.
''' </summary>
Private Sub Class_Terminate_Renamed()
Const CLASS_NAME = "CLSDalriza.Class_Terminate"

    INSLoadSave_Terminate()

End Sub

''' <summary>
''' Reports NATIVEDATASOURCE as the vendor name.
''' </summary>
Public ReadOnly Property INSLoadSave_VendorName() As String Implements ZenveLor.INSLoadSave.VendorName
    Get
        Const CLASS_NAME = "CLSDalriza.INSLoadSave_VendorName"
        Dim sNativeInfo As String = String.Empty

        Try
            INSLoadSave_VendorName = NATIVEDATASOURCE
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Get
End Property

''' <summary>
''' Returns Nothing for every format name.
''' </summary>
Public Function GetOtherFormat(ByVal sFormatName As String) As INSLoadSave Implements INSLoadSave.GetOtherFormat
Const CLASS_NAME = "CLSDalriza.INSLoadSave_GetOtherFormat"
    Dim sNativeInfo As String = String.Empty

    Try
        GetOtherFormat = Nothing
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try

End Function

''' <summary>
''' Always False, since SaveData and the delete methods write to this store.
''' </summary>
Private ReadOnly Property INSLoadSave_ReadOnly() As Boolean Implements ZenveLor.INSLoadSave.ReadOnly
    Get
        Const CLASS_NAME = "CLSDalriza.INSLoadSave_ReadOnly"

        INSLoadSave_ReadOnly = False
    End Get
End Property

''' <summary>
''' Always False: all series sit in rows of one database file.
''' </summary>
Private ReadOnly Property INSLoadSave_DirectoryBased() As Boolean Implements ZenveLor.INSLoadSave.DirectoryBased
    Get
        Const CLASS_NAME = "CLSDalriza.INSLoadSave_DirectoryBased"

        INSLoadSave_DirectoryBased = False
    End Get
End Property

''' <summary>
''' Implements IsInstalled and returns True for every symbol type and flag.
''' </summary>
Private ReadOnly Property INSLoadSave_FuzzyPath(ByVal nSymbolType As enuSymbolType, _
        ByVal bFuzzyAnswer As Boolean) As Boolean Implements ZenveLor.INSLoadSave.IsInstalled
    Get
        Const CLASS_NAME = "CLSDalriza.INSLoadSave_FuzzyPath"

        INSLoadSave_FuzzyPath = True
    End Get
End Property

''' <summary>
''' Implements FullPath by returning the stored database file name, whatever symbol, path or
''' periodicity is passed.
''' </summary>
Private ReadOnly Property INSLoadSave_DefaultPath(ByVal sSymbol As String, _
                                            ByVal sCountry As String, _
                                            ByVal sExchange As String, _
                                            ByVal nSymbolType As enuSymbolType, _
                                            ByVal sPath As String, _
                                            ByVal nPeriodicity As enuPeriodicity, _
                                            ByVal nCompression As Short) As String _
                                            Implements ZenveLor.INSLoadSave.FullPath
    Get
        Const CLASS_NAME = "CLSDalriza.INSLoadSave_DefaultPath"

        INSLoadSave_DefaultPath = msSymDataDBPath
    End Get
End Property

''' <summary>
''' Gets or sets the database file name kept in msSymDataDBPath.
''' </summary>
Public Property SymDataDBPath() As String
    Get
        Const CLASS_NAME = "CLSDalriza.SymDataDBPath"
        Dim sNativeInfo As String = String.Empty

        Try
            SymDataDBPath = msSymDataDBPath
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Get
    Set(ByVal Value As String)
        ' Removes every case-insensitive occurrence of AppPath from the value, so AppPath &
        ' "SymData.mdb" is stored as "SymData.mdb". The next Initialize call replaces it unless it
        ' already equals the name chosen for the profile mode.
        Const CLASS_NAME = "CLSDalriza.SymDataDBPath"

        '***********************************************************
        '*Purpose: This method is used to tell the object where
        '*to get the default path of data and symbol files
        '***********************************************************

        msSymDataDBPath = Replace(Value, AppPath, "", 1, , CompareMethod.Text)
    End Set
End Property


Private Function INSLoadSave_ValidPath(ByVal sPath As String) As Boolean Implements ZenveLor.INSLoadSave.ValidPath
Const CLASS_NAME = "CLSDalriza.INSLoadSave_ValidPath"

    ' This function is SO non-inlined with a Vendor. We just return
    ' false all the time.

    '***********************************************************
    '*Purpose: A check to make sure the path is valid. Checking
    '*for existance of files define on a path by path basis
    '***********************************************************
    Dim bRetVal As Boolean

    bRetVal = False

    INSLoadSave_ValidPath = bRetVal

End Function

''' <summary>
''' Reports zero countries and leaves the array as passed.
''' </summary>
Private Sub INSLoadSave_GetCountries(ByRef nNumCountries As Short, ByRef asCountries() As String) Implements ZenveLor.INSLoadSave.GetCountries
Const CLASS_NAME = "CLSDalriza.INSLoadSave_GetCountries"

    nNumCountries = 0 'This is NOT implemented

End Sub

''' <summary>
''' Reports zero lists; asLists is not filled.
''' </summary>
Private Sub INSLoadSave_GetLists(ByVal nType As enuSymbolType, ByRef lNumLists As Integer, ByRef asLists() As String) Implements ZenveLor.INSLoadSave.GetLists
Const CLASS_NAME = "CLSDalriza.INSLoadSave_GetLists"

    '***********************************************************
    '*Purpose: Returns an array of the lists of symbols associated with a data
    '* source for the type of symbols specified.
    '***********************************************************
    'This is a non-inlined vendor. Not implemented.

    lNumLists = 0

End Sub

''' <summary>
''' Reports no symbols and no fields; the output arrays are left as passed.
''' </summary>
Private Sub INSLoadSave_GetSymbols(ByVal sList As String, _
                                  ByRef lNumSymbols As Integer, _
                                  ByRef nNumFields As Short, _
                                  ByRef asCaption() As String, _
                                  ByRef anType() As enuFieldType, _
                                  ByRef avInfo(,) As Object) Implements ZenveLor.INSLoadSave.GetSymbols
Const CLASS_NAME = "CLSDalriza.INSLoadSave_GetSymbols"

    '***********************************************************
    '*Purpose: Returns an array of the symbols associated within a list.
    '***********************************************************

    'This is a non-inlined vendor. Not implemented.

    lNumSymbols = 0
    nNumFields = 0

End Sub

''' <summary>
''' With no assignment the function returns False, and tSymbolInfo is left unchanged.
''' </summary>
Private Function INSLoadSave_GetSymbolInfo(ByVal sPath As String, _
                                          ByVal sSymbol As String, _
                                          ByRef tSymbolInfo As TypeSymbolInfo) As Boolean Implements ZenveLor.INSLoadSave.GetSymbolInfo
Const CLASS_NAME = "CLSDalriza.INSLoadSave_GetSymbolInfo"
    '***********************************************************
    '*Purpose: Returns information about a symbol (what data is available and what
    '* stats are defined already).
    '***********************************************************
    'This is a non-inlined vendor. Not implemented.

End Function

Private Function INSLoadSave_VendorSymbol(ByVal sOTSymbol As String, ByVal sCountry As String, _
                                         ByVal sOTExchange As String, ByVal nSymbolType As enuSymbolType) _
                                         As String Implements INSLoadSave.VendorSymbol
Const CLASS_NAME = "CLSDalriza.INSLoadSave_VendorSymbol"

    'This is a non-inlined back-end supplier. No symbol transformation is performed.
    Return sOTSymbol

End Function

''' <summary>
''' Finds the row for the six-part key, decodes its blob into the seven ByRef arrays and returns the
''' bar count. No row, an empty blob or an error returns 0. dLastUpdated and dStartDateRequested are
''' filled only when at least one bar is decoded.
''' </summary>
Private Function INSLoadSave_LoadData(ByVal sSymbol As String, _
    ByVal sCountry As String, _
    ByVal sExchange As String, _
    ByVal nSymbolType As enuSymbolType, _
    ByVal sPath As String, _
    ByVal nProfileMode As enuProfileMode, _
    ByVal lMaxNumRec As Integer, _
    ByVal dMarketDate As Date, _
    ByVal nPeriodicity As enuPeriodicity, _
    ByVal nCompression As Short, _
    ByRef adDate() As Date, _
    ByRef afOpen() As Single, _
    ByRef afHigh() As Single, _
    ByRef afLow() As Single, _
    ByRef afClose() As Single, _
    ByRef afVolume() As Single, _
    ByRef afOpenInt() As Single, _
    ByRef dLastUpdated As Date, _
    ByRef dStartDateRequested As Date) As Integer Implements INSLoadSave.LoadData

Const CLASS_NAME = "CLSDalriza.INSLoadSave_LoadData"
    ' Becomes True once Seek has placed the recordset on a matching row; the error handler deletes
    ' that current row only in this state.
    Dim bInTransaction As Boolean
    Dim lNumRec As Integer
    Dim oBlob As Object
    Dim nRetVal As Integer
    Try
        'Make sure we're initialized
        Initialize(nProfileMode)

        With mrsSymData
            ' The index is set again before seeking so that Seek always has PrimaryKey active,
            ' whichever path last opened the recordset.
            .Index = "PrimaryKey"
            ' Seeks an exact match on all six key parts; the "*" wildcards that DeleteSymbol
            ' accepts have no meaning here.
            .Seek("=", sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression)

            ' No match returns nRetVal, which is still 0, and leaves the output arrays as passed.
            If .NoMatch Then Return nRetVal
            bInTransaction = True

            ' SaveData clears DataBlock when a series has no bars. IsNothing catches a missing
            ' value, and the DBNull test catches a database null, which is not Nothing.
            oBlob = .Fields("DataBlock").Value
            If IsNothing(oBlob) Then Return nRetVal
            If TypeOf oBlob Is System.DBNull Then Return nRetVal


            ' The wrapper empties the arrays before decoding, so the caller's old contents never
            ' mix with stored bars.
            lNumRec = ConvertBlobToArrayWrapper(oBlob, adDate, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt)
            If lNumRec > 0 Then
                ' Null values fall back to the same default date that the schema upgrades write
                ' into these columns.
                dStartDateRequested = ScreenForNull(.Fields("StartDateRequested").Value, #1/1/1900#)
                dLastUpdated = ScreenForNull(.Fields("LastUpdated").Value, #1/1/1900#)

                ' adjust the data if they are different
                If ((CInt(.Fields("TimeZone").Value) <> 0) And _
                    (CInt(.Fields("TimeZone").Value) <> goTZMgr.SystemTimeZone)) Then
                    ' The dates were stored in a zone other than the system's, so each one is
                    ' converted to the system zone. A stored zone of 0 skips this step, as does a
                    ' zone equal to the system's.
                    For i As Integer = 0 To lNumRec - 1
                        adDate(i) = goTZMgr.ConvertDate(adDate(i), .Fields("TimeZone").Value, enuNSTimeZone.enuTZSystem, True)
                    Next
                    ' Writes the converted bars back, and SaveData stamps the row with the system
                    ' zone, so the next load skips the conversion. nBarsToSave equals the bar
                    ' count, so no bars are cut; the symbol is passed as the name.
                    INSLoadSave_SaveData(sSymbol, sCountry, sExchange, nSymbolType, sSymbol, sPath, nProfileMode, nPeriodicity, nCompression, _
                        False, lNumRec, adDate, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt, lNumRec, dStartDateRequested)
                End If
            End If
        End With
        ' The count comes from the decoded blob, not from the write-back above.
        Return lNumRec

    Catch ex As Exception

        ' For DAO errors 3197 and 3343 raised after the row was found, the row is logged and
        ' deleted, so the next load for the key finds no match. Every other error is only logged,
        ' and either way 0 is returned.
        If bInTransaction And (Err.Number = 3197 Or Err.Number = 3343) Then
            Log("INSLoadSave_LoadData error for " & sSymbol & "," & sCountry & "," & sExchange & "," & nSymbolType & ", PC=" & nPeriodicity & "/" & nCompression & ". Err=" & Err.Number & ", " & Err.Description)
            Err.Clear()
            mrsSymData.Delete()
        Else
            LogError(ex, Err.Number, ex.Message, False)
        End If

    End Try
    Return nRetVal

End Function

''' <summary>
''' Deletes every row matching the given key parts with one SQL DELETE run on the DAO database. "*"
''' for country, exchange or symbol, -1 for symbol type, -100 for periodicity and a compression of 0
''' or less each mean any value for that column.
''' </summary>
Private Sub INSLoadSave_DeleteSymbol(ByVal sSymbol As String, _
                        ByVal sCountry As String, _
                        ByVal sExchange As String, _
                        ByVal nSymbolType As enuSymbolType, _
                        ByVal sPath As String, _
                        ByVal nProfileMode As enuProfileMode, _
                        ByVal nPeriodicity As enuPeriodicity, _
                        ByVal nCompression As Short, _
                        ByVal bRefresh As Boolean) Implements ZenveLor.INSLoadSave.DeleteSymbol
Const CLASS_NAME = "CLSDalriza.INSLoadSave_DeleteSymbol"
    Dim sWhere As String = ""

    'Make sure we're initialized
    Initialize(nProfileMode)

    Dim sSQL As String
    sSQL = "DELETE FROM SymbolData"

    ' String values pass through SQLFixup before being quoted into the statement.
    If sCountry <> "*" Then sWhere = sWhere & "[Country]='" & SQLFixup(sCountry) & "' AND "
    If sExchange <> "*" Then sWhere = sWhere & "[Exchange]='" & SQLFixup(sExchange) & "' AND "
    If nSymbolType <> -1 Then sWhere = sWhere & "[SymbolType]=" & nSymbolType & " AND "
    If sSymbol <> "*" Then sWhere = sWhere & "[Symbol]='" & SQLFixup(sSymbol) & "' AND "
    If nPeriodicity <> -100 Then sWhere = sWhere & "[Periodicity]=" & nPeriodicity & " AND "
    If nCompression > 0 Then sWhere = sWhere & "[Compression]=" & nCompression & " AND "

    ' Every clause ends in " AND ", which is five characters long, so the last one is cut off.
    ' Country "US" alone gives DELETE FROM SymbolData WHERE [Country]='US'. With all wildcards
    ' sWhere stays empty, its zero length converts to False, and the statement deletes every row.
    If sWhere.Length Then sSQL += " WHERE " & sWhere.Substring(0, sWhere.Length - 5)

    mdbSymData.Execute(sSQL)

    ' Refresh reopens the table recordset after the SQL delete when the caller asks for it.
    If bRefresh Then INSLoadSave_Refresh(nSymbolType)

End Sub

''' <summary>
''' Empties the SymbolData table and then always reopens the table recordset with its PrimaryKey
''' index, so later Seek calls start on the emptied table.
''' </summary>
Private Sub INSLoadSave_DeleteAllData(ByVal nProfileMode As enuProfileMode) Implements ZenveLor.INSLoadSave.DeleteAllData
Const CLASS_NAME = "CLSDalriza.INSLoadSave_DeleteAllDate"

    Initialize(nProfileMode)

    Dim sDelete As String
    sDelete = "DELETE FROM [SymbolData]"

    mdbSymData.Execute(sDelete)
    mrsSymData.Close()
    mrsSymData = mdbSymData.OpenRecordset("SymbolData", RecordsetTypeEnum.dbOpenTable)
    mrsSymData.Index = "PrimaryKey"

End Sub

''' <summary>
''' Merges the given bars into the stored series for the six-part key, keeps the newest nBarsToSave
''' bars and writes them back as one blob, returning the count stored; a new key gets a new row. It
''' returns 0 on reentry, when an existing row is given no bars, and on error.
''' </summary>
Public Function INSLoadSave_SaveData(ByVal sSymbol As String, _
                                ByVal sCountry As String, _
                                ByVal sExchange As String, _
                                ByVal nSymbolType As enuSymbolType, _
                                ByVal sName As String, _
                                ByVal sPath As String, _
                                ByVal nProfileMode As enuProfileMode, _
                                ByVal nPeriodicity As enuPeriodicity, _
                                ByVal nCompression As Short, _
                                ByVal bAppend As Boolean, _
                                ByVal lNumRec As Integer, _
                                ByRef adDate() As Date, _
                                ByRef afOpen() As Single, _
                                ByRef afHigh() As Single, _
                                ByRef afLow() As Single, _
                                ByRef afClose() As Single, _
                                ByRef afVolume() As Single, _
                                ByRef afOpenInt() As Single, _
                        ByVal nBarsToSave As Integer, _
                        ByVal dStartDateRequested As Date) As Integer Implements INSLoadSave.SaveData

Const CLASS_NAME = "CLSDalriza.INSLoadSave_SaveData"
    ' A Static local in an instance method lives per object, so this flag blocks a nested SaveData
    ' on the same object while one is running. The Finally below clears it on every exit from the
    ' inner Try, including the early Exit Function.
    Static bInSaveData As Boolean
    Dim oBlob As Object
    Dim adExistDate() As Date
    Dim afExistOpen() As Single
    Dim afExistHigh() As Single
    Dim afExistLow() As Single
    Dim afExistClose() As Single
    Dim afExistVolume() As Single
    Dim afExistOpenInt() As Single
    Dim lExistNumRec As Integer
    Dim bBlobUpdated As Boolean
    Dim dStartDate As Date
    Dim dEndDate As Date
    Dim sErrorMsg As String
    Dim sNativeInfo As String = String.Empty
    Try
        If bInSaveData Then
            Log("Reentrance in CLSDalriza.SaveData for " & sSymbol & "," & sCountry & "," & sExchange & "," & nSymbolType & ", PC=" & nPeriodicity & "/" & nCompression)
            INSLoadSave_SaveData = 0
            Exit Function
        End If

        bInSaveData = True
        Try
            'Make sure we're initialized
            Initialize(nProfileMode)

            oBlob = Nothing
            With mrsSymData
                mrsSymData.Index = "PrimaryKey"
                .Seek("=", sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression)

                ' A new key gets a new row with its key columns filled. bBlobUpdated is True only
                ' while those fields are written, so a DAO 3197 or 3343 error there leads the
                ' handler to call Delete; it ends False because a new row has no stored blob to
                ' read.
                If .NoMatch Then
                    mrsSymData.AddNew()
                    bBlobUpdated = True
                    .Fields("Symbol").Value = sSymbol
                    .Fields("Country").Value = sCountry
                    .Fields("Exchange").Value = sExchange
                    .Fields("SymbolType").Value = nSymbolType
                    .Fields("Periodicity").Value = nPeriodicity
                    .Fields("Compression").Value = nCompression
                    bBlobUpdated = False

                Else
                    ' An existing row is put in edit mode before any field changes; Update commits
                    ' them.
                    .Edit()

                    ' With no new bars the stored blob is cleared and 0 is returned, so the row
                    ' keeps its key but holds no data, and LoadData then returns 0 for it.
                    If lNumRec <= 0 Then
                        'there is no data for this day..
                        .Fields("DataBlock").Value = Nothing
                        .Update()
                        INSLoadSave_SaveData = 0
                        Exit Function
                    Else
                        'Everything's OK
                        bBlobUpdated = True
                    End If
                End If

                ' are we testing?
                If (gbTestCLSDalriza) Then
                    ' Under the test flag the stored series is replaced by 500 synthetic bars from
                    ' GenerateExistingData, whatever the row holds.
                    lExistNumRec = GenerateExistingData(adExistDate, afExistOpen, afExistHigh, afExistLow, afExistClose, afExistVolume, afExistOpenInt)
                Else

                    ' Only an existing row has a blob to decode; a new row starts with zero stored
                    ' bars.
                    If (bBlobUpdated) Then
                        lExistNumRec = ConvertBlobToArrayWrapper(.Fields("DataBlock").Value, _
                          adExistDate, afExistOpen, afExistHigh, afExistLow, afExistClose, _
                          afExistVolume, afExistOpenInt)
                    Else
                        lExistNumRec = 0
                    End If
                End If

                ' With stored bars, ProcessDataArrays merges the new bars into them and returns
                ' the merged count; otherwise the new arrays are used as they are.
                If lExistNumRec > 0 Then
                    lExistNumRec = ProcessDataArrays(nBarsToSave, adExistDate, afExistOpen, afExistHigh, _
                                afExistLow, afExistClose, afExistVolume, afExistOpenInt, _
                                lExistNumRec, adDate, afOpen, afHigh, afLow, afClose, _
                                afVolume, afOpenInt, lNumRec)
                Else
                    ' These assignments share the caller's array objects rather than copying them,
                    ' which is why the arrays are cloned below before being cut in place.
                    adExistDate = adDate
                    afExistHigh = afHigh
                    afExistLow = afLow
                    afExistOpen = afOpen
                    afExistClose = afClose
                    afExistVolume = afVolume
                    afExistOpenInt = afOpenInt
                    lExistNumRec = lNumRec
                End If

                ' Every save stamps the system zone, and LoadData converts dates only when a row's
                ' stamp differs from it.
                .Fields("TimeZone").Value = goTZMgr.SystemTimeZone

                If lExistNumRec > nBarsToSave Then
                    ' CutArrays shifts elements in place with Array.Copy, and these arrays may
                    ' still be the caller's own, so each is cloned first to keep the caller's data
                    ' intact.
                    adExistDate = CType(adExistDate.Clone(), Date())
                    afExistOpen = CType(afExistOpen.Clone(), Single())
                    afExistHigh = CType(afExistHigh.Clone(), Single())
                    afExistLow = CType(afExistLow.Clone(), Single())
                    afExistClose = CType(afExistClose.Clone(), Single())
                    afExistVolume = CType(afExistVolume.Clone(), Single())
                    afExistOpenInt = CType(afExistOpenInt.Clone(), Single())
                    ' Keeps the newest bars: with 600 merged bars and nBarsToSave 500, bars 100 to
                    ' 599 move to positions 0 to 499.
                    CutArrays(nBarsToSave, adExistDate, afExistOpen, afExistHigh, afExistLow, afExistClose, _
                                        afExistVolume, afExistOpenInt, lExistNumRec)
                    lExistNumRec = nBarsToSave
                End If

                ' The returned count replaces lNumRec, so from here on lNumRec is the number of
                ' bars in the blob.
                lNumRec = ConvertArrayToBlobWrapper(oBlob, lExistNumRec, adExistDate, afExistOpen, afExistHigh, _
                            afExistLow, afExistClose, afExistVolume, afExistOpenInt)

                ' With no bars encoded, DataBlock is cleared and StartDate and EndDate both get
                ' the current time.
                If lNumRec <= 0 Then
                    ' no records left
                    oBlob = Nothing
                    dStartDate = Now
                    dEndDate = Now
                Else
                    ' Start and end dates come from the first and last encoded bars, which assumes
                    ' ascending order.
                    dStartDate = adExistDate(0)
                    dEndDate = adExistDate(lNumRec - 1)
                    ' Order is checked only for more than two bars. Under the test flag every
                    ' adjacent pair is checked, and a failure throws to the handler below, so
                    ' Update is not reached. Otherwise only the last two dates are compared, and a
                    ' reversal is logged without stopping the save.
                    If lNumRec > 2 Then
                        ' let's determine if the dates are out-of-order....
                        If gbTestCLSDalriza Then
                            If CheckData(adExistDate, afExistOpen, afExistHigh, afExistLow, afExistClose, _
                                    afExistVolume, afExistOpenInt, lExistNumRec, sErrorMsg) Then
                                ' all ok...
                            Else
                                Throw New System.ApplicationException(String.Format("{0};{1};{2};{3} - Data errors: {4}", sSymbol, sExchange, nPeriodicity, nCompression, sErrorMsg))
                            End If
                        Else
                            If (adExistDate(lNumRec - 2) > adExistDate(lNumRec - 1)) Then
                                sErrorMsg = String.Format("{0};{1};{2};{3} - Data arrays not in asscending order: {4}->{5}", sSymbol, sExchange, nPeriodicity, nCompression, adExistDate(lNumRec - 2), adExistDate(lNumRec - 1))
                                Log(sErrorMsg)
                            End If
                        End If
                    End If
                End If

                .Fields("StartDate").Value = dStartDate
                .Fields("EndDate").Value = dEndDate

                ' For an existing row whose new blob is over 500000 bytes, DataBlock is first set
                ' to Nothing and committed. The row is then opened for edit again, so the new blob
                ' is written in a separate update after the old one is cleared. oBlob is expected
                ' to be a Byte array here.
                If (Not oBlob Is Nothing) AndAlso bBlobUpdated AndAlso CType(oBlob, Byte()).Length > 500000 Then
                    .Fields("DataBlock").Value = Nothing
                    .Update()
                    .Edit()
                End If

                ' LastUpdated records when this save happened, and StartDateRequested stores the
                ' caller's value unchanged.
                .Fields("DataBlock").Value = oBlob
                .Fields("LastUpdated").Value = Now
                .Fields("StartDateRequested").Value = dStartDateRequested
                .Update()

            End With
            ' Returns the count after merging and trimming, not the number of bars passed in: 600
            ' merged bars with nBarsToSave 500 return 500.
            INSLoadSave_SaveData = lExistNumRec

        Catch ex As Exception

            ' Same handling as LoadData: DAO errors 3197 and 3343 while an existing row is being
            ' written lead to that current row being deleted. Other errors, including the
            ' test-mode order exception, are logged, and the function returns 0.
            If bBlobUpdated And (Err.Number = 3197 Or Err.Number = 3343) Then
                Log("CLSDalriza.SaveData error for " & sSymbol & "," & sCountry & "," & sExchange & "," & nSymbolType & ", PC=" & nPeriodicity & "/" & nCompression & ". Err=" & Err.Number & ", " & Err.Description)
                Err.Clear()
                mrsSymData.Delete()
            Else
                LogError(ex, Err.Number, ex.Message, False)
            End If

        Finally
            bInSaveData = False
        End Try

    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
End Function

''' <summary>
''' Decodes a blob into the seven arrays and returns the bar count; a blob that is Nothing returns 0
''' and leaves the arrays untouched.
''' </summary>
Private Function ConvertBlobToArrayWrapper(ByRef oBlob As Object, _
            ByRef adDate() As Date, ByRef afOpen() As Single, ByRef afHigh() As Single, _
            ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, _
            ByRef afOpenInt() As Single) As Integer

    If IsNothing(oBlob) Then Return 0

    ' Each array is reset to zero length first, so decoded bars never sit next to old contents.
    ReDim adDate(-1)
    ReDim afHigh(-1)
    ReDim afLow(-1)
    ReDim afOpen(-1)
    ReDim afClose(-1)
    ReDim afVolume(-1)
    ReDim afOpenInt(-1)

    Return ConvertBlobToArray(oBlob, adDate, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt)
End Function

''' <summary>
''' Passes straight through to ConvertArrayToBlob; SaveData treats a result of 0 or less as an empty
''' series.
''' </summary>
Private Function ConvertArrayToBlobWrapper(ByRef oBlob As Object, _
                    ByVal lNumRec As Integer, _
                    ByRef adDate() As Date, ByRef afOpen() As Single, _
                    ByRef afHigh() As Single, ByRef afLow() As Single, _
                    ByRef afClose() As Single, ByRef afVolume() As Single, _
                    ByRef afOpenInt() As Single) As Integer

    Return ConvertArrayToBlob(oBlob, lNumRec, adDate, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt)

End Function

''
'   Think of this the same way we order the arrays when we load the data
'
Private Function ProcessDataArrays(ByVal nBarsToSave As Integer, _
                ByRef adExistDate() As Date, ByRef afExistOpen() As Single, _
                ByRef afExistHigh() As Single, ByRef afExistLow() As Single, _
                ByRef afExistClose() As Single, ByRef afExistVolume() As Single, _
                ByRef afExistOpenInt() As Single, ByVal nExistNumRec As Integer, _
                ByRef adDate() As Date, ByRef afOpen() As Single, _
                ByRef afHigh() As Single, ByRef afLow() As Single, _
                ByRef afClose() As Single, ByRef afVolume() As Single, _
                ByRef afOpenInt() As Single, ByVal nNumRec As Integer) As Integer
    ' Merges new bars into the stored ones according to where the first new date falls, as found
    ' by SearchStartDate, and returns the merged count; the stored arrays are changed or replaced
    ' through ByRef. The new arrays must hold at least one bar since adDate(0) is read, which
    ' SaveData's early exit ensures for existing rows outside test mode.
    Dim nRecordNumber As Integer

    ' Figure out the start data... Lets see if we need to append

    If SearchStartDate(adExistDate, nExistNumRec, adDate(0), nRecordNumber) Then
        ' we have a match
        If nRecordNumber = 0 And adExistDate(0) = adDate(0) Then
            ' When the new series starts on the first stored date and both hold exactly
            ' nBarsToSave bars with the same last date, the new arrays simply replace the stored
            ' ones. Any other overlap goes to CombineData, which keeps the stored bars before
            ' nRecordNumber and puts the new bars after them.
            If nExistNumRec = nBarsToSave And nNumRec = nBarsToSave Then
                If adExistDate(nBarsToSave - 1) = adDate(nBarsToSave - 1) Then
                    ' The arrays should be identical? Just save over the existing data
                    adExistDate = adDate
                    afExistHigh = afHigh
                    afExistLow = afLow
                    afExistOpen = afOpen
                    afExistClose = afClose
                    afExistVolume = afVolume
                    afExistOpenInt = afOpenInt
                    Return nNumRec
                Else
                    Return CombineData(False, adExistDate, afExistOpen, afExistHigh, afExistLow, _
                        afExistClose, afExistVolume, afExistOpenInt, nExistNumRec, _
                        adDate, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt, nNumRec, nRecordNumber)
                End If
            Else
                '
                ' We pick-up here.
                '
                Return CombineData(False, adExistDate, afExistOpen, afExistHigh, afExistLow, _
                afExistClose, afExistVolume, afExistOpenInt, nExistNumRec, _
                adDate, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt, nNumRec, nRecordNumber)
            End If
        End If
        ' Overlap starting after the first stored bar: stored bars for days 1 to 10 and new bars
        ' starting on day 8 give nRecordNumber 7, so days 1 to 7 are kept and followed by all new
        ' bars.
        Return CombineData(False, adExistDate, afExistOpen, afExistHigh, afExistLow, _
                afExistClose, afExistVolume, afExistOpenInt, nExistNumRec, _
                adDate, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt, nNumRec, nRecordNumber)
    Else
        ' -1 means the new series begins after the last stored date, so CombineData appends. -9999
        ' means it begins before the first stored date, so the stored bars are dropped and the new
        ' arrays are taken as they are.
        If nRecordNumber = -1 Then
            'we have data in the new array beyond the last value of the exsting array
            Return CombineData(True, adExistDate, afExistOpen, afExistHigh, afExistLow, _
                            afExistClose, afExistVolume, afExistOpenInt, nExistNumRec, _
                            adDate, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt, nNumRec, nRecordNumber)
        ElseIf nRecordNumber = -9999 Then
            ' we've just wiped-out everything
            adExistDate = adDate
            afExistHigh = afHigh
            afExistLow = afLow
            afExistOpen = afOpen
            afExistClose = afClose
            afExistVolume = afVolume
            afExistOpenInt = afOpenInt
            Return nNumRec
        Else
            Return 0
        End If
    End If
End Function

''' <summary>
''' Finds where dStartDate falls among the ascending stored dates. It returns True with the index of
''' an equal date or of the first later date within nLength. It returns False with -9999 when the
''' date precedes every stored date, and with -1 when it lies beyond them.
''' </summary>
Private Function SearchStartDate(ByRef adDate() As Date, _
            ByVal nLength As Integer, _
            ByVal dStartDate As Date, ByRef nRecordNumber As Integer) As Boolean

    ' Determine if we should be appending and if we should, how many
    ' records?

    ' errr assume that they are in asscending order
    Dim nIndex As Integer

    If adDate(0) > dStartDate Then
        ' we are not appending, we are wiping-out everything. Data is not compatible...
        nRecordNumber = -9999
        Return False
    End If

    ' Array.BinarySearch returns the bitwise complement of the insertion point when the date is
    ' absent, and Not undoes it. For stored days 1, 3, 5 a start of day 4 returns Not 2, giving 2;
    ' day 6 gives 3, which is not below a length of 3 and so yields -1. The search needs ascending
    ' dates.
    nIndex = Array.BinarySearch(adDate, dStartDate)
    If nIndex >= 0 Then
        ' found it...
        nRecordNumber = nIndex
        Return True
    ElseIf (Not nIndex) < nLength Then
        'data starts somewhere inside the array
        nRecordNumber = Not nIndex
        Return True
    Else
        'data is beyond the last date value of the array
        nRecordNumber = -1
        Return False
    End If
End Function
''' <summary>
''' Writes the new bars into the stored arrays from lStart onward and returns the new total. The
''' stored arrays are resized with ReDim Preserve, which can also shorten them and drop stored bars
''' after the overlap point.
''' </summary>
Private Function CombineData(ByVal bAppend As Boolean, _
            ByRef adOldDate() As Date, ByRef afOldOpen() As Single, ByRef afOldHigh() As Single, _
            ByRef afOldLow() As Single, ByRef afOldClose() As Single, _
            ByRef afOldVolume() As Single, ByRef afOldOpenInt() As Single, _
            ByVal nOldNumRec As Integer, _
            ByRef adNewDate() As Date, ByRef afNewOpen() As Single, _
            ByRef afNewHigh() As Single, ByRef afNewLow() As Single, _
            ByRef afNewClose() As Single, ByRef afNewVolume() As Single, _
            ByRef afNewOpenInt() As Single, ByVal nNewNumRec As Integer, _
        ByVal nRecordNumber As Integer) As Integer
    Dim x As Integer
    Dim y As Integer
    Dim lTotalNumRec As Integer
    Dim lStart As Integer

    ' Overlap keeps nRecordNumber stored bars followed by all new ones: 10 stored, nRecordNumber 2
    ' and 3 new give 5, so stored bars 2 to 9 are dropped. Appending with nRecordNumber -1 gives
    ' 10 + 3 = 13.
    If nRecordNumber >= 0 Then
        'we have an overlap situation
        lTotalNumRec = nRecordNumber + nNewNumRec
    Else
        ' we are appending
        lTotalNumRec = nOldNumRec + nNewNumRec
    End If

    ' bAppend puts the new bars after all stored ones; otherwise they start at the overlap index.
    ' In both cases lTotalNumRec - lStart equals nNewNumRec, so each new bar is copied once.
    If bAppend Then
        lStart = nOldNumRec
    Else
        lStart = nRecordNumber
    End If

    ReDim Preserve adOldDate(lTotalNumRec - 1)
    ReDim Preserve afOldOpen(lTotalNumRec - 1)
    ReDim Preserve afOldHigh(lTotalNumRec - 1)
    ReDim Preserve afOldLow(lTotalNumRec - 1)
    ReDim Preserve afOldClose(lTotalNumRec - 1)
    ReDim Preserve afOldVolume(lTotalNumRec - 1)
    ReDim Preserve afOldOpenInt(lTotalNumRec - 1)

    'y is used for the new records;

    For x = lStart To lTotalNumRec - 1
        ' y starts at its default of 0 and walks the new arrays while x walks the stored arrays
        ' from lStart.
        adOldDate(x) = adNewDate(y)
        afOldOpen(x) = afNewOpen(y)
        afOldHigh(x) = afNewHigh(y)
        afOldLow(x) = afNewLow(y)
        afOldClose(x) = afNewClose(y)
        afOldVolume(x) = afNewVolume(y)
        afOldOpenInt(x) = afNewOpenInt(y)
        y = y + 1
    Next

    Return lTotalNumRec

End Function
''' <summary>
''' Keeps the last nBarsToSave of nNumRec entries in each array by shifting them to the front and
''' then shrinking the array. SaveData calls it only when nNumRec exceeds nBarsToSave.
''' </summary>
Private Sub CutArrays(ByVal nBarsToSave As Integer, _
                        ByRef adDate() As Date, ByRef afOpen() As Single, _
                        ByRef afHigh() As Single, ByRef afLow() As Single, _
                        ByRef afClose() As Single, ByRef afVolume() As Single, _
                        ByRef afOpenInt() As Single, ByVal nNumRec As Integer)

    ' Array.Copy handles overlapping source and destination ranges within one array as if through
    ' a temporary copy, so the shifted values are not overwritten during the copy.
    Array.Copy(adDate, nNumRec - nBarsToSave, adDate, 0, nBarsToSave)
    Array.Copy(afOpen, nNumRec - nBarsToSave, afOpen, 0, nBarsToSave)
    Array.Copy(afHigh, nNumRec - nBarsToSave, afHigh, 0, nBarsToSave)
    Array.Copy(afLow, nNumRec - nBarsToSave, afLow, 0, nBarsToSave)
    Array.Copy(afClose, nNumRec - nBarsToSave, afClose, 0, nBarsToSave)
    Array.Copy(afVolume, nNumRec - nBarsToSave, afVolume, 0, nBarsToSave)
    Array.Copy(afOpenInt, nNumRec - nBarsToSave, afOpenInt, 0, nBarsToSave)

    ' ReDim Preserve allocates a shorter array holding the first nBarsToSave entries and binds it
    ' to the ByRef argument.
    ReDim Preserve adDate(nBarsToSave - 1)
    ReDim Preserve afOpen(nBarsToSave - 1)
    ReDim Preserve afHigh(nBarsToSave - 1)
    ReDim Preserve afLow(nBarsToSave - 1)
    ReDim Preserve afClose(nBarsToSave - 1)
    ReDim Preserve afVolume(nBarsToSave - 1)
    ReDim Preserve afOpenInt(nBarsToSave - 1)


End Sub

''
'     For testing purposes
''
Private Function GenerateExistingData(ByRef adExistDate() As Date, ByRef afExistopen() As Single, _
                    ByRef afExistHigh() As Single, ByRef afExistLow() As Single, _
                    ByRef afExistClose() As Single, ByRef afExistVolume() As Single, _
                    ByRef afExistOpenInt() As Single) As Integer

    ' Builds 500 bars for test mode and returns 500. Each price, volume and open interest value
    ' equals its index, and the dates run one day apart from a fixed start, so they are ascending.
    Dim i As Integer
    ReDim afExistopen(499)
    ReDim afExistHigh(499)
    ReDim afExistLow(499)
    ReDim afExistClose(499)
    ReDim afExistVolume(499)
    ReDim afExistOpenInt(499)
    ReDim adExistDate(499)


    For i = 0 To 499
        afExistopen(i) = i
        afExistHigh(i) = i
        afExistLow(i) = i
        afExistClose(i) = i
        afExistVolume(i) = i
        afExistOpenInt(i) = i
    Next

    adExistDate(0) = #1/1/2005#
    For i = 1 To 499
        adExistDate(i) = adExistDate(i - 1).AddDays(1)
    Next

    Return adExistDate.GetLength(0)
End Function
''' <summary>
''' Collects every adjacent pair of dates that goes backwards into sErrors as "previous-&gt;next,"
''' entries and returns True only when none are found. Dates for days 1, 3, 2 give one entry for the
''' pair 3-&gt;2.
''' </summary>
Private Function CheckData(ByRef adDate() As Date, _
        ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, _
        ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afOpenInt() As Single, _
        ByVal nNumRec As Integer, ByRef sErrors As String) As Boolean

    sErrors = ""
    For i As Integer = 1 To nNumRec - 1
        If (adDate(i - 1) > adDate(i)) Then
            sErrors &= String.Format("{0}->{1},", adDate(i - 1), adDate(i))
        End If
    Next
    Return (sErrors.Length = 0)
End Function
''' <summary>
''' Brings the database file up to the current schema before Initialize opens it with DAO. A missing
''' file, or one without a Version table, is replaced with a copy of SYMDATAMDBREPLACEMENT from the
''' same folder, after any existing file is copied aside with "old" added to its name. The number in
''' the Version table is then stepped forward one upgrade at a time.
''' </summary>
Private Sub CheckVersion(ByVal sDatabasePath As String, ByVal sDatabaseName As String)
    Dim bResetDB As Boolean
    Dim db As New ADODB.Connection
    Dim rs As New ADODB.Recordset
    Dim sDatabasePathAndName As String
    Dim sCon As String

    sDatabasePathAndName = sDatabasePath & sDatabaseName
    sCon = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & sDatabasePathAndName
    Try
    db.CursorLocation = ADODB.CursorLocationEnum.adUseClient
    ' Dir returns an empty string when no file matches the path.
    If Dir(sDatabasePathAndName) = "" Then
        bResetDB = True
    Else
        db.Open(sCon)
        bResetDB = Not (TableExists(db, "Version"))
    End If

    'This checks to see if the database is up to date. If not then resets it with a version of
    'from the installation.
    If bResetDB Then
        ' The connection must be closed before the file it points at is overwritten; it is
        ' reopened on the replacement afterwards.
        If db.State = ADODB.ObjectStateEnum.adStateOpen Then db.Close()
        Log(msSymDataDBPath & " is outdated. Attempting to replace with newer version.")
        If Dir(sDatabasePathAndName) <> "" Then
            'Can't delete it as it may be in use. Sigh. So just move it out of the way.
            FileCopy(sDatabasePathAndName, sDatabasePath & sDatabaseName & "old")
        End If
        FileCopy(sDatabasePath & SYMDATAMDBREPLACEMENT, sDatabasePathAndName)
        db.Open(sCon)


    End If

    ' Each If below reads the number the previous step wrote, so one call takes a file from
    ' VERSION_1 through every later step in order. The recordset is opened updatable so that
    ' Number can be rewritten in place.
    rs.Open("SELECT * FROM Version", db, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockPessimistic)
    ' Going from VERSION_1 to VERSION_2 changes only the number.
    If CStr(rs.Fields("Number").Value) = VERSION_1 Then
        rs.Fields("Number").Value = VERSION_2
        rs.Update()
    End If

    If CStr(rs.Fields("Number").Value) = VERSION_2 Then
        ConvertDatabaseVersion2to3(db)
        rs.Fields("Number").Value = VERSION_3
        rs.Update()
    End If

    If CStr(rs.Fields("Number").Value) = VERSION_3 Then
        ' in version 3  there is a bug which writes the wrong timezone into this table.
        ' The safest thing to do is to just delete all records...
        DeleteAllRecords(db)
        rs.Fields("Number").Value = VERSION_4
        rs.Update()
    End If

    If CStr(rs.Fields("Number").Value) = VERSION_4 Then
        ConvertDatabaseVersion4to5(db)
        rs.Fields("Number").Value = VERSION_5
        rs.Update()
    End If

    ' The last step clears all rows before adding StartDateRequested, then records a literal
    ' version string.
    If CStr(rs.Fields("Number").Value) = VERSION_5 Then
        DeleteAllRecords(db)
        ConvertDatabaseVersion5to6(db)
        rs.Fields("Number").Value = "2014.9.12"
        rs.Update()
    End If


    rs.Close()
    db.Close()

    Finally
        ' Closes whatever is still open if a step threw; after the normal closes above, both
        ' states are already closed and nothing is closed twice.
        If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
        If db.State = ADODB.ObjectStateEnum.adStateOpen Then db.Close()
    End Try

End Sub

''' <summary>
''' Removes every row whose periodicity is not daily; Format with an empty format string turns the
''' enum into its number for the SQL.
''' </summary>
Private Sub ConvertDatabaseVersion1to2(ByVal db As ADODB.Connection)
    Dim strSQL As String
    strSQL = "DELETE FROM SymbolData WHERE Periodicity <> " & Format(enuPeriodicity.enuPeriodDaily, "")
    db.Execute(strSQL)
End Sub

Private Sub ConvertDatabaseVersion2to3(ByVal db As ADODB.Connection)
    Dim strSQL As String

    ' Adds the TimeZone column when it is missing, passing the system-zone enum value as its
    ' default. It then stamps every existing row with the zone manager's current system zone, but
    ' only when the zone manager exists.
    If FieldExists(db, "SymbolData", "TimeZone") = False Then
        AddField(db, "SymbolData", "TimeZone", ADODB.DataTypeEnum.adInteger, False, False, enuNSTimeZone.enuTZSystem, "Timezone the data was saved")
    End If

    'Set it equal to the setting for the system TimeZone
    If Not goTZMgr Is Nothing Then
        strSQL = "UPDATE SymbolData SET TimeZone = " & Format(goTZMgr.SystemTimeZone, "")
        db.Execute(strSQL)
    End If

End Sub

''' <summary>
''' Adds LastUpdated when missing and sets it on every row to the same default date that LoadData
''' uses for nulls. The date is written in US form between # marks, the date literal form the
''' database's SQL expects.
''' </summary>
Private Sub ConvertDatabaseVersion4to5(ByVal db As ADODB.Connection)
    Dim strSQL As String

    If FieldExists(db, "SymbolData", "LastUpdated") = False Then
        AddField(db, "SymbolData", "LastUpdated", ADODB.DataTypeEnum.adDate, False, False, #1/1/1900#, "Date/time the record was last updated")
    End If

    strSQL = "UPDATE [SymbolData] SET [LastUpdated] = #" & DateFormatToUS(#1/1/1900#) & "#"
    db.Execute(strSQL)

End Sub

''' <summary>
''' Same as the previous upgrade, for the StartDateRequested column.
''' </summary>
Private Sub ConvertDatabaseVersion5to6(ByVal db As ADODB.Connection)
    Dim strSQL As String

    If FieldExists(db, "SymbolData", "StartDateRequested") = False Then
        AddField(db, "SymbolData", "StartDateRequested", ADODB.DataTypeEnum.adDate, False, False, #1/1/1900#, "Start date/time we requested the provider for the data we actually got.")
    End If

    strSQL = "UPDATE [SymbolData] SET [StartDateRequested] = #" & DateFormatToUS(#1/1/1900#) & "#"
    db.Execute(strSQL)

End Sub
''' <summary>
''' Deletes every row in SymbolData; the table and its columns remain.
''' </summary>
Private Sub DeleteAllRecords(ByVal db As ADODB.Connection)
    Dim strSQL As String

    strSQL = "DELETE FROM [SymbolData]"
    db.Execute(strSQL)
End Sub

End Class
