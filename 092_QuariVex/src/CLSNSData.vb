' Serves daily price history and symbol tables for US symbols through the INSLoadSave interface,
' and refuses writes: SaveData and DeleteSymbol raise an error, and ReadOnly reports True. The
' calls that return countries, lists, symbols, symbol info or bars first call InitializeInternal.
' It runs its setup once per instance, sets up globals and reads the CacheTesting flag that
' LoadData later uses to choose between goOneHistoryFile and LoadHistory. Every symbol-table
' request goes through GetSymbols. It removes a leading "ALL ", maps the list name to a symbol
' type, and hands the work to GetFutureSymbols or GetRegularSymbols; GetRegularSymbols builds a
' nine-column table from goDBCD. Terminate clears the initialized flag, so the next data call runs
' the setup again.
Option Strict On

Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex
<Microsoft.VisualBasic.ComClass("267A0411-4218-4139-8F2E-27150E94D020", "498276FA-19D5-49B2-B497-6424BAF69381")> Partial Public Class CLSNSData
    Implements INSLoadSave '= Obtain interface from base
    ''' <summary>
    ''' Holds three sorted lists, one each for quote, correction and split files. Each property
    ''' returns the same list instance on every read, so callers change entries in the shared list
    ''' and cannot replace it.
    ''' </summary>
    Private Class CCachedData
        Private moListQuoteFiles As New SortedList
        Private moListCorrectionFiles As New SortedList
        Private moListSplitFiles As New SortedList

        Public ReadOnly Property QuoteFiles() As SortedList
            Get
                Return moListQuoteFiles
            End Get
        End Property
        Public ReadOnly Property CorrectionFiles() As SortedList
            Get
                Return moListCorrectionFiles
            End Get
        End Property
        Public ReadOnly Property SplitFiles() As SortedList
            Get
                Return moListSplitFiles
            End Get
        End Property
    End Class


    ' Private Variables
    Dim mbInitialized As Boolean
    ''' <summary>
    ''' Set by InitializeInternal from the Internal/CacheTesting INI entry. When True, LoadData
    ''' reads every bar from goOneHistoryFile instead of calling LoadHistory.
    ''' </summary>
    Dim mbCacheTesting As Boolean

    ''' <summary>
    ''' No other format object is offered, whatever format name is passed.
    ''' </summary>
    Private Function INSLoadSave_GetOtherFormat(sFormat As String) As INSLoadSave Implements INSLoadSave.GetOtherFormat
        Return Nothing
    End Function

    Public Sub Initialize() Implements INSLoadSave.Initialize
        Const sPROC_NAME As String = "CLSNSData.Initialize"

        Dim sNativeStack As String = String.Empty
        Try
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            ' The When clause runs before the stack unwinds, while Marshal.GetExceptionPointers
            ' still refers to the exception being thrown. Only exceptions the filter accepts reach
            ' LogError, and any text the filter left in sNativeStack is appended after the managed
            ' stack trace.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    Public Sub Terminate() Implements INSLoadSave.Terminate
        Const sPROC_NAME As String = "CLSNSData.Terminate"

        Dim sNativeStack As String = String.Empty
        Try
            ' A call without a prior InitializeInternal does nothing. Clearing the flag makes the
            ' next data call run InitializeGlobals again and reread the INI setting.
            If Not mbInitialized Then Exit Sub

            mbInitialized = False
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a fixed vendor string; the FullPath property below returns the same value.
    ''' </summary>
    Public ReadOnly Property VendorName() As String Implements INSLoadSave.VendorName
        Get
            Const sPROC_NAME As String = "CLSNSData.VendorName"

            Dim sNativeStack As String = String.Empty
            Try
                VendorName = "OmniData"
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Matches SaveData and DeleteSymbol, which both raise an error on every call.
    ''' </summary>
    Private ReadOnly Property INSLoadSave_ReadOnly() As Boolean Implements INSLoadSave.ReadOnly
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' This source is not tied to a directory, and ValidPath below raises instead of checking a
    ''' path.
    ''' </summary>
    Private ReadOnly Property INSLoadSave_DirectoryBased() As Boolean Implements INSLoadSave.DirectoryBased
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Ignores bFuzzeAnswer and asks CFileDatabase whether the US database for the requested symbol
    ''' type is installed under gsRootPath, always passing True as the last argument.
    ''' </summary>
    Private ReadOnly Property INSLoadSave_Database(ByVal nSymbolType As enuSymbolType, ByVal bFuzzeAnswer As Boolean) As Boolean Implements INSLoadSave.IsInstalled
        Get
            Return CFileDatabase.IsDatabaseInstalled(gsRootPath, "US", nSymbolType, True)
        End Get
    End Property

    Private Function INSLoadSave_ValidPath(ByVal sPath As String) As Boolean Implements INSLoadSave.ValidPath
        '*****************************************************************
        'DESCRIPTION:   Checks validity of Path (Init File)
        'PARAMETERS:    sPath - Vendor Data Path
        '*****************************************************************
        Const sPROC_NAME As String = "CLSNSData.ValidPath"

        ' Raises on every call, so callers must not use this method to probe paths for this
        ' source.
        Err.Raise(&H80004001, sPROC_NAME, "ValidPath() should not be called")
    End Function

    Private Sub INSLoadSave_GetCountries(ByRef nNumCountries As Short, ByRef asCountries() As String) Implements INSLoadSave.GetCountries
        '**********************************************************************
        'DESCRIPTION:   Returns the countries supported
        'PARAMETERS:    nNumCountries = # Countries Supported
        '               asCountries = 2-digit country codes
        'RETURNS:       nNumCountries, asCountries
        '**********************************************************************
        Const sPROC_NAME As String = "CLSNSData.GetCountries"

        ' Only the US country code is offered, so the count set below is always 1.
        Dim asListOfCountries() As String = {"US"}

        InitializeInternal()

        'Return List
        asCountries = asListOfCountries
        nNumCountries = 1
    End Sub

    Private Sub INSLoadSave_GetLists(ByVal nSymbolType As enuSymbolType, ByRef nNumLists As Integer, ByRef asLists() As String) Implements INSLoadSave.GetLists
        '***********************************************************************************
        'DESCRIPTION:   Returns Lists for a symbol type: Symbol, Indexes, Industry Groups
        'PARAMETERS:    nSymbolType - Symbol Type
        '               nNumLists - # Lists available
        '               asLists - Name of Lists
        'RETURNS:       nNumLists, asLists
        '***********************************************************************************
        Const sPROC_NAME As String = "CLSNSData.GetLists"

        Dim asCurrentLists() As String = Nothing

        ' The list names below are fixed strings, so InitializeInternal is run only for its side
        ' effects on globals.
        InitializeInternal()

        'Add Default Lists for each Symbol Type
        Select Case nSymbolType
            Case enuSymbolType.enuSymbolTypeInvalid
                nNumLists = 5
                ' Example: when AuthorizedGroupTrader3 returns True, the count becomes 6 and the
                ' array spans 0 to 5, with "ETFs" in slot 5; otherwise there are 5 entries. The
                ' count and the ETF slot depend on both calls returning the same answer.
                If goSecurity.AuthorizedGroupTrader3() Then nNumLists += 1
                ReDim asCurrentLists(nNumLists - 1)
                asCurrentLists(0) = "Stocks"
                asCurrentLists(1) = "Indexes"
                asCurrentLists(2) = "Funds A-L"
                asCurrentLists(3) = "Funds M-Z"
                asCurrentLists(4) = "Industry Groups"
                If goSecurity.AuthorizedGroupTrader3() Then asCurrentLists(5) = "ETFs"

            Case enuSymbolType.enuSymbolTypeStock
                nNumLists = 3
                ' Same rule as above: an authorized user gets four stock lists, with "ETFs" at
                ' index 3.
                If goSecurity.AuthorizedGroupTrader3() Then nNumLists += 1
                ReDim asCurrentLists(nNumLists - 1)
                asCurrentLists(0) = "Stocks"
                asCurrentLists(1) = "Indexes"
                asCurrentLists(2) = "Industry Groups"
                If goSecurity.AuthorizedGroupTrader3 Then
                    asCurrentLists(3) = "ETFs"
                End If

            ' The "ALL " prefix is removed again by GetSymbols, which then sees "Funds" and
            ' returns every fund group.
            Case enuSymbolType.enuSymbolTypeFund
                nNumLists = 1
                ReDim asCurrentLists(nNumLists - 1)
                asCurrentLists(0) = "ALL Funds"

            Case enuSymbolType.enuSymbolTypeIndex
                nNumLists = 1
                ReDim asCurrentLists(nNumLists - 1)
                asCurrentLists(0) = "All Indexes"

            Case enuSymbolType.enuSymbolTypeFuture
                nNumLists = 2
                ReDim asCurrentLists(nNumLists - 1)
                asCurrentLists(0) = "Contracts"
                asCurrentLists(1) = "Continuous Contracts"
            ' Symbol types with no lists here report zero lists.
            Case Else
                nNumLists = 0
        End Select

        ' With zero lists, asLists is left as the caller passed it, so callers must check
        ' nNumLists before reading the array.
        If nNumLists > 0 Then
            'Return Lists
            asLists = asCurrentLists
        End If
    End Sub

    Private Sub INSLoadSave_GetSymbols(ByVal sList As String, ByRef nNumSymbols As Integer, ByRef nNumFields As Short, ByRef asCaption() As String, ByRef anType() As enuFieldType, ByRef avInfo(,) As Object) Implements INSLoadSave.GetSymbols
        '**********************************************************************************************
        'DESCRIPTION:   Returns Symbol info for a given list (304 function)
        'PARAMETERS:    sList - Name of List
        '               nNumSymbols - # Symbols in list
        '               nNumFields - # Fields being returned
        '               asCaption - Symbol, Name, End Date, Exchange, Type
        '               anType - Symbol (Text), Name (Text), End Date (Date),
        '                        Exchange (Text), Type (Text)
        '               avInfo - List of Symbols with: Symbol, Name, End Date,
        '                        Exchange, Symbol Type
        'RETURNS:       nNumSymbols, asCaption, anType, avInfo
        'DEPENDANCIES:  GetSymbols
        '**********************************************************************************************
        Const sPROC_NAME As String = "CLSNSData.GetSymbols"

        ' The interface form passes no ETF filter and zero for the family and category IDs;
        ' GetETFSymbolList is the entry point that supplies them.
        GetSymbols(sList, False, 0, 0, nNumSymbols, nNumFields, asCaption, anType, avInfo)
    End Sub

    Private Function INSLoadSave_GetSymbolInfo(ByVal sPath As String, ByVal sSymbol As String, ByRef tInfo As TypeSymbolInfo) As Boolean Implements INSLoadSave.GetSymbolInfo
        '************************************************************************************
        'DESCRIPTION:   Returns info about a symbol
        'PARAMETERS:    sPath - Path to download from
        '               sSymbol - OT-version of Symbol to look up
        '               tInfo
        'RETURNS:       TRUE/FALSE, Info (By Ref)
        '************************************************************************************
        Const sPROC_NAME As String = "CLSNSData.GetSymbolInfo"

        InitializeInternal()

        Dim tSymbolInfo As TypeHistoryInfo

        ' The DownloadFLSymbolsOnly setting picks which lookup fills tSymbolInfo. Both lookups are
        ' given "US", whatever path was passed in.
        If modUtilityMain.goGlobals.DownloadFLSymbolsOnly Then
            If Not GetSymbolInfoDirect("US", sSymbol, tSymbolInfo) Then Return False

        Else
            If Not GetSymbolInfo("US", sSymbol, tSymbolInfo) Then Return False
        End If

        ' tInfo is written only after a lookup succeeds. On failure the method returns False and
        ' leaves the caller's structure as it was. The open, high, low, close and volume come from
        ' the last bar of the symbol.
        With tInfo
            .sName = tSymbolInfo.tSymbol.sName
            .sCountry = tSymbolInfo.tSymbol.sCountry
            .sExchange = tSymbolInfo.tSymbol.sExchange
            .nSymbolType = tSymbolInfo.tSymbol.nType
            .sSector = tSymbolInfo.sSector
            .sGroup = tSymbolInfo.sGroup
            .sSubGroup = tSymbolInfo.sSubGroup
            .dStartDate = tSymbolInfo.dStartDate
            .dEndDate = tSymbolInfo.dEndDate
            .fPrevClose = tSymbolInfo.fPrevClose
            .fOpen = tSymbolInfo.tLastBar.fOpen
            .fhigh = tSymbolInfo.tLastBar.fHigh
            .fLow = tSymbolInfo.tLastBar.fLow
            .fClose = tSymbolInfo.tLastBar.fClose
            .fVolume = tSymbolInfo.tLastBar.fVolume
        End With

        Return True
    End Function

    Private Function INSLoadSave_VendorSymbol(ByVal sOTSymbol As String, _
                                              ByVal sCountry As String, _
                                              ByVal sOTExchange As String, _
                                              ByVal nSymbolType As enuSymbolType) As String Implements INSLoadSave.VendorSymbol
        InitializeInternal()
        ' Converts the caller's symbol, country, exchange and type into the vendor's symbol form.
        Return VendorSymbol(sOTSymbol, sCountry, sOTExchange, nSymbolType)
    End Function

    Private ReadOnly Property INSLoadSave_VendorName(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal sPath As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As String Implements INSLoadSave.FullPath
        Get
            ' Every parameter is ignored; the "full path" of any symbol is just the vendor name.
            Return VendorName
        End Get
    End Property

    Private Function INSLoadSave_LoadData(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal sPath As String, ByVal nProfileMode As enuProfileMode, ByVal nMaxNumRec As Integer, ByVal dMarketDate As Date, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, _
     ByRef adDate() As Date, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afOpenInt() As Single, ByRef dLastSaved As Date, ByRef dNotUsed As Date) As Integer Implements INSLoadSave.LoadData
        '*************************************************************************************************
        'DESCRIPTION:   Load History Data
        'PARAMETERS:    sSymbol, sCountry, sExchange, nSymbolType, nProfileMode, adDate, ...
        '               sPath - Path of Dalriza Directory
        '               nCompression - NOT USED, pass 0
        'RETURNS:       # Records, adDate, ...
        '*************************************************************************************************
        Const sPROC_NAME As String = "CLSNSData.LoadData"

        ' Minute data is rejected before any initialization, with -1 instead of the 0 returned
        ' when daily history fails to load.
        If nPeriodicity = enuPeriodicity.enuPeriodMinutes Then
            Return -1
        End If

        InitializeInternal()

        ' The symbol is converted to vendor form before TypeSymbol is built, so the cache-testing
        ' path and the normal path both look up the vendor symbol.
        sSymbol = VendorSymbol(sSymbol, sCountry, sExchange, nSymbolType)

        Dim atBars() As TypeBar
        Dim nBarsLoaded As Integer

        Dim stSymbol As New TypeSymbol(sSymbol, sCountry, sExchange, nSymbolType)

        ' In cache-testing mode nMaxNumRec is ignored: Integer.MaxValue bars are requested, the
        ' shared goOneHistoryFile is initialized on first use, and the caller's arrays are filled
        ' directly.
        If mbCacheTesting Then
            'Load from OneHistoryFile
            If Not goOneHistoryFile.Initialized Then goOneHistoryFile.Initialize(True)
            goOneHistoryFile.LoadHistory(stSymbol, dMarketDate.Date, Integer.MaxValue, _
                adDate, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt, nBarsLoaded)

        ElseIf LoadHistory(stSymbol, dMarketDate.Date, nMaxNumRec, atBars, nBarsLoaded) Then
            ' LoadHistory returns bars as records; they are split into the parallel date, price,
            ' volume and open-interest arrays the interface expects, nBarsLoaded long.
            ConvertBarsToArrays(atBars, nBarsLoaded, adDate, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt)

            'some versions of omniscan seem to have some of our history not adjusted properly,
            'so check them when a request is made
            'no need to do this if LoadHistory already loaded the data from one history
            If gbOmniScanEntitled AndAlso goOneHistoryFile IsNot Nothing AndAlso goOneHistoryFile.Loaded Then
                goOneHistoryFile.CheckFixSymbolData(stSymbol, nBarsLoaded, adDate, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt)
            End If
        Else
            ' A failed load returns 0 and leaves the caller's arrays as passed.
            Return 0
        End If

        Return nBarsLoaded
    End Function

    Private Function INSLoadSave_SaveData(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal sName As String, ByVal sPath As String, _
            ByVal nProfileMode As enuProfileMode, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal bAppend As Boolean, ByVal lNumRec As Integer, _
    ByRef adDate() As Date, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afOpenInt() As Single, ByVal nBarsToSave As Integer, ByVal dNotUsed As Date) As Integer Implements INSLoadSave.SaveData
        '*************************************************************************************************
        'Description: [Not implemented]- Save History Data
        'Parameters: sSymbol, nSymbolType, nProfileMode - Data Parms.
        '  adDate, ... - Data Arrays
        '*************************************************************************************************
        Const sPROC_NAME As String = "CLSNSData.SaveData"

        ' Saving is refused in every case, which agrees with the ReadOnly property.
        Err.Raise(&H80004001, sPROC_NAME, "Can't save data")
    End Function

    Private Sub INSLoadSave_DeleteSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal sPath As String, ByVal nProfileMode As enuProfileMode, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal bRefresh As Boolean) Implements INSLoadSave.DeleteSymbol
        '*****************************************************
        'DESCRIPTION:   [not implemented]
        'PARAMETERS:    sSymbol, nSymbolType, nProfileMode
        '*****************************************************
        Const sPROC_NAME As String = "CLSNSData.DeleteSymbol"

        ' Deleting a symbol is refused in the same way as saving.
        Err.Raise(&H80004001, sPROC_NAME, "Can't save data")
    End Sub

    ''' <summary>
    ''' Nothing is stored locally, so there is nothing to delete.
    ''' </summary>
    Private Sub INSLoadSave_DeleteAllData(ByVal nProfileMode As enuProfileMode) Implements INSLoadSave.DeleteAllData
        'Dummy
    End Sub

    Public Sub Refresh(ByVal nSymbolType As enuSymbolType)
        '***************************************************************************************
        'DESCRIPTION:   Dummy now
        'PARAMETERS:    nSymbolType - Current symbol type
        '***************************************************************************************
        Const sPROC_NAME As String = "CLSNSData.Refresh"

        Dim sNativeStack As String = String.Empty
        Try
            ' Runs setup before RefreshCache, so a refresh is never the first thing to touch
            ' uninitialized globals. Errors are logged and not rethrown.
            InitializeInternal()

            RefreshCache(nSymbolType, True)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    Private Sub INSLoadSave_Refresh(ByVal nSymbolType As enuSymbolType) Implements INSLoadSave.Refresh
        ' The interface call reuses the public Refresh, including its error handling.
        Me.Refresh(nSymbolType)
    End Sub

    Private Sub GetRegularSymbols(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, ByVal nFundsGroups As enuFundsGroups, _
   ByVal bETFFilter As Boolean, ByVal nFamilyID As Integer, ByVal nCategoryID As Integer, _
   ByRef nNumSymbols As Integer, ByRef nNumFields As Short, ByRef asCaption() As String, _
   ByRef anType() As enuFieldType, ByRef avInfo(,) As Object)
        '********************************************************************
        'DESCRIPTION:   Handles the function of getting Symbols from other than the Cache.
        '               This would include Funds, ETFs, Indexes or any other symbol database
        '               that was in a single file. (Stocks, Futures, Options are cached.)
        'RETURNS:       nNumSymbols, nNumFields, asCaption, anType, avInfo
        '*********************************************************************
        goDBCD.FundsGroups = nFundsGroups

        Dim atSymbolArray() As TypeHistoryInfo

        ' FundsGroups was stored on the shared goDBCD just above, before this call. The symbol
        ' type, ETF filter and family/category IDs are passed as arguments, and the result comes
        ' back in atSymbolArray and nNumSymbols.
        goDBCD.GetFilteredSymbolList("US", nSymbolType, bETFFilter, nFamilyID, nCategoryID, atSymbolArray, nNumSymbols)
        ' With no symbols, nNumFields, asCaption, anType and avInfo are left as passed.
        If nNumSymbols = 0 Then Exit Sub

        'Setting up the return arguments
        nNumFields = 9
        ' Captions and field types are parallel arrays: index i of anType gives the data type of
        ' column i in avInfo.
        ReDim asCaption(nNumFields - 1), anType(nNumFields - 1)
        asCaption(0) = "Symbol" : anType(0) = enuFieldType.enuFieldTypeString
        asCaption(1) = "Name" : anType(1) = enuFieldType.enuFieldTypeString
        asCaption(2) = "Start Date" : anType(2) = enuFieldType.enuFieldTypeDate
        asCaption(3) = "End Date" : anType(3) = enuFieldType.enuFieldTypeDate
        asCaption(4) = "Last Price" : anType(4) = enuFieldType.enuFieldTypeSingle
        asCaption(5) = "Volume" : anType(5) = enuFieldType.enuFieldTypeSingle
        asCaption(6) = "Beta" : anType(6) = enuFieldType.enuFieldTypeSingle
        asCaption(7) = "Optionable" : anType(7) = enuFieldType.enuFieldTypeBoolean
        asCaption(8) = "Inverse Symbol" : anType(8) = enuFieldType.enuFieldTypeString

        'Returning the Symbol Information
        ReDim avInfo(0 To nNumSymbols - 1, 0 To nNumFields - 1)
        ' Example: three matching symbols give avInfo as a 3 by 9 grid, one row per symbol.
        ' GetCachedInfo is called on each record before its fields are copied into the row.
        For nIndex As Integer = 0 To nNumSymbols - 1
            GetCachedInfo(atSymbolArray(nIndex))
            ' Column 0 is not copied as stored; SymbolPrimateToDalriza converts it, using the
            ' symbol's type.
            avInfo(nIndex, 0) = SymbolPrimateToDalriza(atSymbolArray(nIndex).tSymbol.sSymbol, atSymbolArray(nIndex).tSymbol.nType)
            avInfo(nIndex, 1) = atSymbolArray(nIndex).tSymbol.sName
            avInfo(nIndex, 2) = atSymbolArray(nIndex).dStartDate
            avInfo(nIndex, 3) = atSymbolArray(nIndex).dEndDate
            avInfo(nIndex, 4) = atSymbolArray(nIndex).tLastBar.fClose
            avInfo(nIndex, 5) = atSymbolArray(nIndex).tLastBar.fVolume
            avInfo(nIndex, 6) = atSymbolArray(nIndex).fBeta
            avInfo(nIndex, 7) = atSymbolArray(nIndex).tSymbol.bOptionable
            avInfo(nIndex, 8) = atSymbolArray(nIndex).sInverseSymbol
        Next nIndex

    End Sub

    Public Sub GetETFSymbolList(ByVal sList As String, ByVal nFamilyID As Integer, ByVal nCategoryID As Integer,
        ByRef nNumSymbols As Integer, ByRef nNumFields As Short, ByRef asCaption() As String, ByRef anType() As enuFieldType, ByRef avInfo(,) As Object)
        Const sPROC_NAME As String = "CLSNSData.GetETFSymbolList"

        Dim sNativeStack As String = String.Empty
        Try
            ' Same path as the interface GetSymbols, but with the ETF filter on and the caller's
            ' family and category IDs passed through to goDBCD.
            GetSymbols(sList, True, nFamilyID, nCategoryID, nNumSymbols, nNumFields, asCaption, anType, avInfo)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    Private Sub InitializeInternal()

        ' Guard that makes repeated calls cheap; only the first call after construction or
        ' Terminate does the setup below.
        If mbInitialized Then Exit Sub

        'Initialize globals
        InitializeGlobals(True, False, False)

        ' Any nonzero INI value turns cache testing on. Example: CacheTesting=1 gives True; a
        ' missing key falls back to 0 and gives False.
        mbCacheTesting = Not LoadIntFromIni(gsDalrizaINI, "Internal", "CacheTesting", 0) = 0

        ' The flag is set only after globals and the INI read succeed. If either throws, the flag
        ' stays False and the next call tries again.
        mbInitialized = True

    End Sub

    ' Reads through all bars checking that each bar is an increase from the prior bar
    'This will verify that all bars are in order and unique
    Private Function CheckDataIntegrity(ByVal tSymbol As TypeSymbol, ByVal adDate() As Date, ByVal afOpen() As Single, ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single, ByVal afVolume() As Single, ByVal afOpenInt() As Single, ByVal nNumBars As Integer) As Boolean
        Dim nIndex As Integer

        ' Starts at index 1 and compares each bar with the one before it, by calendar date only.
        ' Fewer than two bars means no comparisons. Only equal dates are reported; a bar dated
        ' earlier than the one before it is not logged.
        For nIndex = 1 To nNumBars - 1
            If adDate(nIndex).Date = adDate(nIndex - 1).Date Then
                ' Placeholders 0–5 are the previous bar, 6–11 the current bar and 12 the symbol;
                ' open interest is not logged.
                Log("{12} - Found duplicate bar: {0},{1},{2},{3},{4},{5} = {6},{7},{8},{9},{10},{11}", adDate(nIndex - 1), afOpen(nIndex - 1), afHigh(nIndex - 1), afLow(nIndex - 1), afClose(nIndex - 1), afVolume(nIndex - 1), adDate(nIndex), afOpen(nIndex), afHigh(nIndex), afLow(nIndex), afClose(nIndex), afVolume(nIndex), tSymbol.sSymbol)
            End If
        Next nIndex

    End Function

    '********************************************************************************************************
    'Get Symbols
    '********************************************************************************************************
    Public Sub GetSymbols(ByVal sList As String, ByVal bETFFilter As Boolean, ByVal nFamilyID As Integer, ByVal nCategoryID As Integer, ByRef nNumSymbols As Integer, ByRef nNumFields As Short, ByRef asCaption() As String, ByRef anType() As enuFieldType, ByRef avInfo(,) As Object)
        Const sPROC_NAME As String = "CLSNSData.GetSymbols"

        Dim sNativeStack As String = String.Empty
        Dim nFundsGroups As enuFundsGroups

        Try
            InitializeInternal()
            ' Cleared first, so the Composite early exit and any failure before a table is built
            ' report zero symbols. Before the type lookup, a leading "ALL " is removed without
            ' regard to case, only when the name is longer than four characters. Example: "All
            ' Indexes" becomes "Indexes", while a name of exactly "ALL " stays as it is.
            nNumSymbols = 0

            'Check if "ALL" is in front of list
            If Len(sList) > 4 AndAlso Left(sList, 4).ToUpper = "ALL " Then
                'Break out "ALL"
                sList = sList.Substring(4)
            End If

            'Convert Symbol List Name to Symbol Type
            Dim nSymbolType As enuSymbolType = SymbolListToTypeEx(sList)
            ' SymbolListToTypeEx turns the name, with the prefix removed, into the symbol type
            ' that picks the branch below.
            Select Case nSymbolType
                ' Composite lists return an empty result, with nNumSymbols already 0.
                Case enuSymbolType.enuSymbolTypeComposite
                    'Make empty list
                    Exit Sub
                Case enuSymbolType.enuSymbolTypeFuture
                    ' The flag is True when the list name starts with "CONTINUOUS", ignoring case.
                    ' Example: "Continuous Contracts" gives True and "Contracts" gives False.
                    GetFutureSymbols("US", sList.ToUpper.StartsWith("CONTINUOUS"), nNumSymbols, nNumFields, asCaption, anType, avInfo)

                Case Else
                    If nSymbolType = enuSymbolType.enuSymbolTypeFund Then

                        ' IndexOf must be greater than 0, so "A-L" at the very start of the name
                        ' does not count. Example: "Funds A-L" finds it at 6 and picks the A-L
                        ' group, while "ALL Funds", reduced to "Funds", falls through to All.
                        If (sList.IndexOf("A-L", StringComparison.CurrentCultureIgnoreCase) > 0) Then

                            nFundsGroups = enuFundsGroups.AL

                        ElseIf (sList.IndexOf("M-Z", StringComparison.CurrentCultureIgnoreCase) > 0) Then

                            nFundsGroups = enuFundsGroups.MZ

                        Else

                            nFundsGroups = enuFundsGroups.All
                        End If
                    End If

                    ' For types other than funds, nFundsGroups keeps the enum's default zero value
                    ' when it is stored on goDBCD.
                    GetRegularSymbols("US", nSymbolType, nFundsGroups, bETFFilter, nFamilyID, nCategoryID, nNumSymbols, nNumFields, asCaption, anType, avInfo)
            End Select
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

End Class
