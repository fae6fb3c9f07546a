' Serves price history and symbol lists from two COM market-data objects, one for stocks and
' indexes and one for funds, through the INSLoadSave interface as a read-only source with no files
' of its own. Initialize creates both objects and a symbol-translation helper once and caches them
' in fields. Nearly every data member calls it first, so callers need no set order, and Terminate
' releases everything so the next call builds it again. Lists, symbols and bars come through
' CLSTC2000Wrapper as 1-based arrays whose upper bound is the element count. LoadData translates
' the symbol, picks an object by symbol type, copies bars in GetStockData or GetFundData, then
' ConvertData reverses them into the caller's 0-based arrays.
Option Strict Off
Option Explicit On
Imports VelnoMex.modAppUtils
Imports VelnoMex.modDBUtils
Imports System.Runtime.InteropServices.Marshal
Imports ZenveLor.modMain
Imports ZenveLor.modOTError

Imports ZenveLor
Imports VTVendorUtils110
Imports VelnoMex

<ComClass("408A54FA-1990-4C2B-8C5D-3BA6A8C71A35", "590A4680-62C3-48BD-81AE-779073511A44")> Partial Public Class CLSTC2000
    Implements INSLoadSave

    Private Declare Function GPPI Lib "kernel32" Alias "GetPrivateProfileIntA" (ByVal sSection As String, ByVal sItem As String, ByVal nDefault As Integer, ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' ProgIDs handed to SafeCreateObject and ObjectRegistered; the first serves stocks and
    ''' indexes, the second funds.
    ''' </summary>
    Private Const PROGID_TC2000STOCKS As String = "TC2000Dev.cTC2000"
    Private Const PROGID_TC2000FUNDS As String = "TC2000DevFunds.cTC2000"
    Private Const VENDORSDATABASENAME As String = "Vendors.otd"
    ''' <summary>
    ''' Joined to gsPath, or to AppPath when gsPath is empty, in Initialize to locate the
    ''' translation database file.
    ''' </summary>
    Private Const VENDORSDATABASE As String = "\Dlls\Vendors.otd"
    Private Const VENDORIDNAME As String = "TC2000"
    ''' <summary>
    ''' Passed together with VENDORIDNAME to CVendorsUtils.VendorSymbol to select this vendor's
    ''' symbol translations.
    ''' </summary>
    Private Const VENDORID As Integer = 9

    ''' <summary>
    ''' Wrapper arrays start at 1, so this is the slot GetStockData and GetFundData read the first
    ''' returned date from.
    ''' </summary>
    Private Const DATA_FIRST_INDEX As Short = 1
    ''' <summary>
    ''' Late-bound COM objects that stay Nothing until Initialize creates them, and become Nothing
    ''' again after Terminate or any error while fetching prices.
    ''' </summary>
    Private moStocks As Object
    Private moFunds As Object
    ''' <summary>
    ''' Set once the stocks object exists; Initialize returns at once while it is True, and
    ''' Terminate and the price error handlers clear it to force re-creation.
    ''' </summary>
    Private mbInitialized As Boolean
    Private moTranslation As CVendorsUtils

    ''' <summary>
    ''' Left empty because setup is lazy: each data member calls Initialize itself.
    ''' </summary>
    Private Sub INSLoadSave_Initialize() Implements INSLoadSave.Initialize
    End Sub

    ''' <summary>
    ''' Disposes the translation helper and drops both COM references, then clears mbInitialized so
    ''' the next Initialize call starts from scratch.
    ''' </summary>
    Public Sub INSLoadSave_Terminate() Implements INSLoadSave.Terminate
        Dim sStack As String = String.Empty
        Try
            If Not moTranslation Is Nothing Then moTranslation.Dispose()
            moTranslation = Nothing
            moStocks = Nothing
            moFunds = Nothing
            mbInitialized = False
        Catch ex As Exception When modOTError.FilterNativeException(GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
        End Try
    End Sub

    Private Sub INSLoadSave_Refresh(ByVal nSymbolType As ZenveLor.enuSymbolType) Implements INSLoadSave.Refresh
    End Sub

    ''' <summary>
    ''' Creates the vendor objects on first use and returns True when the stocks object exists.
    ''' Later calls return True at once until Terminate or a price error clears mbInitialized.
    ''' </summary>
    Public Function Initialize() As Boolean
        Dim sStack As String = String.Empty
        Try
            If mbInitialized Then
                Initialize = True
                Exit Function
            End If

            ' Progress text for the host while the COM servers start up, cleared again on success.
            If Not (goProcess Is Nothing) Then goProcess.ProcessMajor = "Waiting on TC2000 to initialize ..."
            moStocks = SafeCreateObject(PROGID_TC2000STOCKS)
            moFunds = SafeCreateObject(PROGID_TC2000FUNDS)
            ' Success depends on the stocks object alone; a missing funds object still gives True,
            ' and fund requests then find moFunds Nothing and return nothing.
            If Not moStocks Is Nothing Then
                ' Set before the translation database is opened, so if that step raises, later
                ' calls still return True at once.
                mbInitialized = True
                ' Load link to translation dll
                If moTranslation Is Nothing Then
                    moTranslation = CVendorsUtils.GetInstance
                    Dim sDLL As String

                    If gsPath = "" Then
                        sDLL = AppPath & "\" & VENDORSDATABASE
                    Else
                        sDLL = gsPath & VENDORSDATABASE
                    End If
                    ' Dir returns no file name when the database is absent; the raise then goes to
                    ' the Catch below only if FilterNativeException accepts it.
                    If Len(Dir(sDLL, FileAttribute.Normal)) > 0 Then
                        moTranslation.InitDatabase(sDLL)
                    Else
                        Err.Raise(-1, "CLSTC2000.Initialize", "Vendors translation database not found (" & sDLL & "). Indexes will not work!!!")
                    End If
                End If

                If Not goProcess Is Nothing Then goProcess.ProcessMajor = ""
                Initialize = True
                Exit Function
            Else
                ' No stocks object, so mbInitialized stays False and the next call tries to create
                ' the objects again.
                Initialize = False
            End If
        Catch ex As Exception When modOTError.FilterNativeException(GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Forwards to INSLoadSave_Terminate so both teardown routes release the same state.
    ''' </summary>
    Private Sub Class_Terminate_Renamed()
        INSLoadSave_Terminate()
    End Sub

    Private ReadOnly Property INSLoadSave_VendorName() As String Implements INSLoadSave.VendorName
        Get
            ' Same name is used as the vendor key in VendorSymbol and is returned by FullPath.
            INSLoadSave_VendorName = VENDORIDNAME
        End Get
    End Property

    Private ReadOnly Property INSLoadSave_ReadOnly() As Boolean Implements INSLoadSave.ReadOnly
        Get
            ' Always True; SaveData and DeleteSymbol raise not-implemented.
            INSLoadSave_ReadOnly = True
        End Get
    End Property

    Private ReadOnly Property INSLoadSave_DirectoryBased() As Boolean Implements INSLoadSave.DirectoryBased
        Get
            ' False because data comes from the COM objects, not a folder, and the sPath arguments
            ' of the members here go unused.
            INSLoadSave_DirectoryBased = False
        End Get
    End Property

    ''' <summary>
    ''' With bFuzzyAnswer only the COM registrations are checked and no objects are created; without
    ''' it Initialize runs and the live objects are tested.
    ''' </summary>
    Private ReadOnly Property INSLoadSave_IsAvailable(ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal bFuzzyAnswer As Boolean) As Boolean Implements INSLoadSave.IsInstalled
        Get
            If bFuzzyAnswer Then
                If (nSymbolType = enuSymbolType.enuSymbolTypeStock Or nSymbolType = enuSymbolType.enuSymbolTypeIndex) Then
                    INSLoadSave_IsAvailable = ObjectRegistered(PROGID_TC2000STOCKS)
                Else
                    If (nSymbolType = enuSymbolType.enuSymbolTypeFund) Then
                        INSLoadSave_IsAvailable = ObjectRegistered(PROGID_TC2000FUNDS)
                    Else
                        ' And binds tighter than Or. For -1 the answer is stocks-registered or
                        ' funds-registered, but for any other type not handled above it is
                        ' funds-registered alone.
                        INSLoadSave_IsAvailable = ((nSymbolType = CType(-1, enuSymbolType)) And ObjectRegistered(PROGID_TC2000STOCKS)) Or ObjectRegistered(PROGID_TC2000FUNDS)
                    End If
                End If
            Else
                ' Return value ignored; the checks below look at whichever objects Initialize
                ' managed to create.
                Initialize()
                If (nSymbolType = enuSymbolType.enuSymbolTypeStock Or nSymbolType = enuSymbolType.enuSymbolTypeIndex) Then
                    INSLoadSave_IsAvailable = Not moStocks Is Nothing
                Else
                    If (nSymbolType = enuSymbolType.enuSymbolTypeFund) Then
                        INSLoadSave_IsAvailable = Not moFunds Is Nothing
                    Else
                        INSLoadSave_IsAvailable = ((nSymbolType = CType(-1, enuSymbolType)) And Not (moStocks Is Nothing)) Or Not (moFunds Is Nothing)
                    End If
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the vendor name whatever the arguments, since a source without files has no path to
    ''' build.
    ''' </summary>
    Private ReadOnly Property INSLoadSave_IsValidSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal sPath As String, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short) As String Implements INSLoadSave.FullPath
        Get
            INSLoadSave_IsValidSymbol = INSLoadSave_VendorName
        End Get
    End Property

    Private Function INSLoadSave_ValidPath(ByVal sPath As String) As Boolean Implements INSLoadSave.ValidPath
        ' &H80004001 is the standard COM "not implemented" HRESULT.
        Err.Raise(&H80004001)
    End Function

    Private Sub INSLoadSave_GetCountries(ByRef nNumCountries As Short, ByRef asCountries() As String) Implements INSLoadSave.GetCountries
        ' A single country; the count and the array bound stay in step (1 and 0).
        nNumCountries = 1
        ReDim asCountries(0)
        asCountries(0) = "US"
    End Sub

    ''' <summary>
    ''' Builds display names of the vendor's chart lists: stock lists for stock or index types, fund
    ''' lists for the fund type or -1, with fund lists appended after stock lists. lNumLists ends as
    ''' the total.
    ''' </summary>
    Private Sub INSLoadSave_GetLists(ByVal nType As ZenveLor.enuSymbolType, ByRef lNumLists As Integer, ByRef asLists() As String) Implements INSLoadSave.GetLists
        Dim lNumFundChartLists As Integer
        Dim lIndex As Integer
        Dim avListNames As Array
        Dim avListTypes As Array

        lNumLists = 0
        If Not Initialize() Then Exit Sub

        ' Not applies to the Is test only, so this reads "object exists and type is stock or
        ' index"; And still evaluates both sides.
        If Not moStocks Is Nothing And (nType = enuSymbolType.enuSymbolTypeStock Or nType = enuSymbolType.enuSymbolTypeIndex) Then
            If CLSTC2000Wrapper.TCEnabled(moStocks) Then
                Call CLSTC2000Wrapper.GetAllChartLists(avListNames, avListTypes, moStocks)
                If avListNames Is Nothing Then
                    lNumLists = 0
                Else
                    ' Arrays from the wrapper are 1-based, so UBound is the list count and element
                    ' 0 is never read.
                    lNumLists = UBound(avListNames)
                End If
                ' With zero stock lists this yields an empty array (upper bound -1), which the
                ' funds step below can still extend.
                ReDim asLists(lNumLists - 1)
                For lIndex = 0 To lNumLists - 1
                    ' ListTypeName gives stock lists no prefix; GetStocksListNumber rebuilds this
                    ' same string to map a chosen name back to a list number.
                    asLists(lIndex) = ListTypeName(avListTypes.GetValue(lIndex + 1), False) & avListNames.GetValue(lIndex + 1)
                Next lIndex
            End If
        End If

        ' Checked independently of the stock branch, so lNumLists is 0 here whenever that branch
        ' was skipped.
        If Not moFunds Is Nothing And (nType = enuSymbolType.enuSymbolTypeFund Or nType = CType(-1, enuSymbolType)) Then
            If CLSTC2000Wrapper.TCEnabled(moFunds) Then
                Call CLSTC2000Wrapper.GetAllChartLists(avListNames, avListTypes, moFunds)
                If avListNames Is Nothing Then
                    lNumFundChartLists = 0
                Else
                    lNumFundChartLists = UBound(avListNames)
                End If
                ' Preserve keeps the stock names already copied; for example 3 stock and 2 fund
                ' lists give slots 0–2 and 3–4.
                ReDim Preserve asLists(lNumLists + lNumFundChartLists - 1)
                For lIndex = 0 To lNumFundChartLists - 1
                    ' The "Funds: " prefix keeps fund list names apart from stock lists with the
                    ' same name, and GetFundsListNumber expects it.
                    asLists(lNumLists + lIndex) = ListTypeName(avListTypes.GetValue(lIndex + 1), True) & avListNames.GetValue(lIndex + 1)
                Next lIndex
                lNumLists = lNumLists + lNumFundChartLists
            End If
        End If
    End Sub

    ''' <summary>
    ''' Looks sList up as a stock list first and then as a fund list, and fills a four-column table
    ''' of symbol, name, start and end date. nStep records the last stage reached so the error log
    ''' shows where a failure happened.
    ''' </summary>
    Private Sub INSLoadSave_GetSymbols(ByVal sList As String, ByRef lNumSymbols As Integer, ByRef nNumFields As Short, ByRef asCaption() As String, ByRef anType() As ZenveLor.enuFieldType, ByRef avInfo(,) As Object) Implements INSLoadSave.GetSymbols
        Dim nStep As Short
        Dim avListTCSymbols As Array
        Dim avListTCNames As Array
        Dim avListTCDateChanged As Array
        Dim avListTCNewSym As Array
        Dim lIndex As Integer
        Dim lList As Integer
        Dim sChartDate As String
        Dim sTranslatedDateChanged As String

        Try
            nStep = 1
            lNumSymbols = 0
            If Not Initialize() Then Exit Sub
            If Not moStocks Is Nothing Then
                If CLSTC2000Wrapper.TCEnabled(moStocks) Then
                    nStep = 2
                    ' Returns the 1-based list number, or -1 when no stock list name matches.
                    lList = GetStocksListNumber(sList)
                    If lList > 0 Then
                        nStep = 3
                        Call CLSTC2000Wrapper.GetSymbolsForChartListEX(lList, avListTCSymbols, avListTCNewSym, avListTCNames, avListTCDateChanged, sChartDate, moStocks)
                    End If
                End If
            End If
            nStep = 4
            ' Funds are searched only when no stock list matched, so a stock list name wins.
            If Not moFunds Is Nothing And lList <= 0 Then
                If CLSTC2000Wrapper.TCEnabled(moFunds) Then
                    nStep = 5
                    lList = GetFundsListNumber(sList)
                    If lList > 0 Then
                        nStep = 6
                        Call CLSTC2000Wrapper.GetSymbolsForChartListEX(lList, avListTCSymbols, avListTCNewSym, avListTCNames, avListTCDateChanged, sChartDate, moFunds)
                    End If
                End If
            End If

            nStep = 7
            If avListTCSymbols Is Nothing Then
                lNumSymbols = 0
            Else
                ' Count of symbols, since the symbol array is 1-based like the other wrapper
                ' arrays.
                lNumSymbols = UBound(avListTCSymbols)
            End If

            nStep = 8
            ' With no symbols nNumFields and the output arrays are left as the caller passed them.
            If lNumSymbols <= 0 Then Exit Sub

            ' Populate the avInfo array passed on by the client
            ' (Params ByRef to this method)
            nNumFields = 4
            ReDim asCaption(nNumFields - 1)
            ReDim anType(nNumFields - 1)
            ' One row per symbol; the columns follow the caption order Symbol, Name, Start, End.
            ReDim avInfo(lNumSymbols - 1, nNumFields - 1)

            nStep = 9
            nStep = 10
            asCaption(0) = "Symbol"
            anType(0) = enuFieldType.enuFieldTypeString
            asCaption(1) = "Name"
            anType(1) = enuFieldType.enuFieldTypeString
            asCaption(2) = "Start"
            anType(2) = enuFieldType.enuFieldTypeDate
            asCaption(3) = "End"
            anType(3) = enuFieldType.enuFieldTypeDate

            nStep = 11
            For lIndex = 0 To lNumSymbols - 1
                nStep = 12
                avInfo(lIndex, 0) = avListTCSymbols.GetValue(lIndex + 1)
                nStep = 13
                avInfo(lIndex, 1) = avListTCNames.GetValue(lIndex + 1)
                'Get the start date
                nStep = 14
                ' Per-symbol change date from the vendor; its text is also logged if this row
                ' fails.
                sTranslatedDateChanged = CStr(avListTCDateChanged.GetValue(lIndex + 1))
                If Len(sTranslatedDateChanged) >= 6 Then
                    ' Rearranges year-month-day text; for "20240615", Mid(5,2) gives "06",
                    ' Right(2) "15" and Left(4) "2024", so DateStringToUS receives "06/15/2024".
                    avInfo(lIndex, 2) = DateStringToUS(Mid(sTranslatedDateChanged, 5, 2) & "/" & Right(sTranslatedDateChanged, 2) & "/" & Left(sTranslatedDateChanged, 4))
                Else
                    ' Too short to parse, so the list's chart date stands in as the start date.
                    avInfo(lIndex, 2) = DateStringToUS(sChartDate)
                End If
                'Get the end date
                nStep = 15
                ' The list's chart date serves as the end date of every row.
                avInfo(lIndex, 3) = DateStringToUS(sChartDate)

            Next
            nStep = 16
        Catch ex As Exception
            ' Only the rows filled before the error are reported.
            lNumSymbols = lIndex
            ' lIndex is the row that failed, so the count set just above excludes it and any later
            ' rows.
            Log("CLSTC2000.INSLoadSave_GetSymbols, Step=" & nStep & "; " & sTranslatedDateChanged & sChartDate & ", Err=" & Err.Description)
            LogError(ex, Err.Number, Err.Description, True)
        End Try
    End Sub

    ''' <summary>
    ''' Fills name, country, exchange and symbol type from the stocks object, or from the funds
    ''' object when stocks cannot supply the symbol. Returns True only when one of them reports the
    ''' symbol active.
    ''' </summary>
    Private Function INSLoadSave_GetSymbolInfo(ByVal sPath As String, ByVal sSymbol As String, ByRef tSymbolInfo As ZenveLor.TypeSymbolInfo) As Boolean Implements INSLoadSave.GetSymbolInfo
        Dim lStock As Integer

        INSLoadSave_GetSymbolInfo = False
        If Not Initialize() Then Exit Function

        ' Get Symbol Info
        ' Set all numbers to some default initial value
        With tSymbolInfo
            ' Dates and prices are always reset to these values and never filled from the vendor
            ' here; name, exchange and type keep their incoming values when no object knows the
            ' symbol.
            .dStartDate = #1/1/1970#
            .dEndDate = #1/1/1970#
            .fPrevClose = 0#
            .fOpen = 0#
            .fhigh = 0#
            .fLow = 0#
            .fClose = 0#
            .fVOlume = 0#
        End With

        If Not moStocks Is Nothing Then
            If CLSTC2000Wrapper.TCEnabled(moStocks) Then
                ' Maps the ticker to the vendor's internal number, which every per-symbol wrapper
                ' call takes.
                lStock = CLSTC2000Wrapper.WordenNumFromSymbol(sSymbol, moStocks)
                If CLSTC2000Wrapper.StockIsActive(lStock, moStocks) Then
                    'get the symbol Info
                    tSymbolInfo.sName = CLSTC2000Wrapper.CompanyName(lStock, moStocks) 'Name
                    tSymbolInfo.sCountry = "US"
                    ' Exchange codes other than 1–3 leave sExchange as it came in.
                    Select Case CLSTC2000Wrapper.Exchange(lStock, moStocks)
                        Case 1  'NYSE=1
                            tSymbolInfo.sExchange = "NYSE"
                        Case 2  'AMEX = 2
                            tSymbolInfo.sExchange = "AMEX"
                        Case 3   'NASDAQ = 3
                            tSymbolInfo.sExchange = "NASDAQ"
                    End Select

                    Dim lCat As Integer
                    lCat = CLSTC2000Wrapper.Category(lStock, moStocks) 'Category from the Category manager
                    ' Categories 3, 4 and 255 become groups and 7 a fund; any other value becomes
                    ' a stock here but a fund in the funds branch below.
                    If lCat = 1 Then 'Example AT&T
                        tSymbolInfo.nSymbolType = enuSymbolType.enuSymbolTypeStock
                    ElseIf lCat = 2 Then
                        tSymbolInfo.nSymbolType = enuSymbolType.enuSymbolTypeIndex
                    ElseIf lCat = 3 Or lCat = 4 Or lCat = 255 Then 'Example Tech Group
                        tSymbolInfo.nSymbolType = enuSymbolType.enuSymbolTypeGroup
                    ElseIf lCat = 7 Then
                        tSymbolInfo.nSymbolType = enuSymbolType.enuSymbolTypeFund
                    Else
                        tSymbolInfo.nSymbolType = enuSymbolType.enuSymbolTypeStock
                    End If

                    INSLoadSave_GetSymbolInfo = True
                    Exit Function 'we have info
                End If
            End If
        End If
        ' Reached only when the stocks object is missing or disabled, or does not report the
        ' symbol active.
        If Not moFunds Is Nothing Then
            If CLSTC2000Wrapper.TCEnabled(moFunds) Then
                lStock = CLSTC2000Wrapper.WordenNumFromSymbol(sSymbol, moFunds)
                If CLSTC2000Wrapper.StockIsActive(lStock, moFunds) Then
                    'get the symbol Info
                    tSymbolInfo.sName = CLSTC2000Wrapper.CompanyName(lStock, moFunds) 'Name
                    tSymbolInfo.sCountry = "US"
                    Select Case CLSTC2000Wrapper.Exchange(lStock, moFunds)
                        Case 1  'NYSE=1
                            tSymbolInfo.sExchange = "NYSE"
                        Case 2  'AMEX = 2
                            tSymbolInfo.sExchange = "AMEX"
                        Case 3   'NASDAQ = 3
                            tSymbolInfo.sExchange = "NASDAQ"
                    End Select

                    Dim lCat As Integer
                    lCat = CLSTC2000Wrapper.Category(lStock, moFunds) 'Category from the Category manager
                    If lCat = 1 Then
                        tSymbolInfo.nSymbolType = enuSymbolType.enuSymbolTypeStock 'Example AT&T
                    ElseIf lCat = 2 Then
                        tSymbolInfo.nSymbolType = enuSymbolType.enuSymbolTypeIndex
                    ElseIf lCat = 3 Or lCat = 4 Or lCat = 255 Then
                        tSymbolInfo.nSymbolType = enuSymbolType.enuSymbolTypeGroup 'Example Tech Group
                    ElseIf lCat = 7 Then
                        tSymbolInfo.nSymbolType = enuSymbolType.enuSymbolTypeFund
                    Else
                        ' Unknown categories fall back to fund for this object, unlike the stock
                        ' fallback above.
                        tSymbolInfo.nSymbolType = enuSymbolType.enuSymbolTypeFund
                    End If

                    INSLoadSave_GetSymbolInfo = True
                    Exit Function 'we have info
                Else
                    INSLoadSave_GetSymbolInfo = False
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Turns the caller's symbol into the vendor's symbol through the translation database, keyed
    ''' by VENDORID and VENDORIDNAME.
    ''' </summary>
    Private Function INSLoadSave_VendorSymbol(ByVal sOTSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType) As String Implements INSLoadSave.VendorSymbol
        ' Result ignored; when the translation helper was never created the symbol passes through
        ' unchanged.
        Initialize()
        If Not moTranslation Is Nothing Then
            If nSymbolType = enuSymbolType.enuSymbolTypeFund Then
                INSLoadSave_VendorSymbol = moTranslation.VendorSymbol(VENDORID, VENDORIDNAME, sOTSymbol, sCountry, sExchange, nSymbolType)
            Else
                INSLoadSave_VendorSymbol = moTranslation.VendorSymbol(VENDORID, VENDORIDNAME, sOTSymbol, sCountry, sExchange, nSymbolType)
            End If
        Else
            INSLoadSave_VendorSymbol = sOTSymbol
        End If
    End Function

    ''' <summary>
    ''' Returns the number of bars copied into the output arrays, or 0 for monthly requests,
    ''' unusable objects or inactive symbols. The fund type uses the funds object and every other
    ''' type the stocks object. dLastUpdated and dStartDateRequested are not touched.
    ''' </summary>
    Private Function INSLoadSave_LoadData(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal sPath As String, ByVal nProfileMode As ZenveLor.enuProfileMode, ByVal lMaxNumRec As Integer, ByVal dMarketDate As Date, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, ByRef adDate() As Date, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afOpenInt() As Single, ByRef dLastUpdated As Date, ByRef dStartDateRequested As Date) As Integer Implements INSLoadSave.LoadData
        Dim lWordenNumber As Integer
        Dim bActive As Boolean
        Dim avListOpenPrix() As Single
        Dim avListHighPrix() As Single
        Dim avListLowPrix() As Single
        Dim avListClosePrix() As Single
        Dim alVol() As Long
        Dim alDate() As Integer

        ' Monthly bars are not offered; the function's default result 0 means no data.
        If nPeriodicity = enuPeriodicity.enuPeriodMonthly Then Exit Function

        If Not Initialize() Then Exit Function

        ' Vendor lookups need the translated symbol; the caller's copy is not changed because
        ' sSymbol is ByVal.
        sSymbol = INSLoadSave_VendorSymbol(sSymbol, sCountry, sExchange, nSymbolType)

        If (nSymbolType = enuSymbolType.enuSymbolTypeFund) Then
            If moFunds Is Nothing Then Exit Function
            If Not CLSTC2000Wrapper.TCEnabled(moFunds) Then Exit Function

            lWordenNumber = CLSTC2000Wrapper.WordenNumFromSymbol(sSymbol, moFunds)
            bActive = CLSTC2000Wrapper.StockIsActive(lWordenNumber, moFunds)

            If bActive Then
                ' lMaxNumRec is the bar count requested from the vendor; the arrays come back
                ' 1-based.
                GetFundData(lWordenNumber, sSymbol, lMaxNumRec, dMarketDate, avListOpenPrix, avListHighPrix, avListLowPrix, avListClosePrix, alVol, alDate)
                ' If GetFundData failed or found no bars, its volume array is Nothing or unset and
                ' ConvertData returns 0.
                INSLoadSave_LoadData = ConvertData(avListOpenPrix, avListHighPrix, avListLowPrix, avListClosePrix, alVol, alDate, afOpen, afHigh, afLow, afClose, afVolume, adDate, afOpenInt)
            End If
        Else
            If moStocks Is Nothing Then Exit Function
            If Not CLSTC2000Wrapper.TCEnabled(moStocks) Then Exit Function

            lWordenNumber = CLSTC2000Wrapper.WordenNumFromSymbol(sSymbol, moStocks)
            bActive = CLSTC2000Wrapper.StockIsActive(lWordenNumber, moStocks)

            If bActive Then
                GetStockData(lWordenNumber, sSymbol, lMaxNumRec, dMarketDate, avListOpenPrix, avListHighPrix, avListLowPrix, avListClosePrix, alVol, alDate)
                ' Same steps as the fund branch, with stock volumes scaled by GetStockData.
                INSLoadSave_LoadData = ConvertData(avListOpenPrix, avListHighPrix, avListLowPrix, avListClosePrix, alVol, alDate, afOpen, afHigh, afLow, afClose, afVolume, adDate, afOpenInt)
            End If
        End If

    End Function
    ''' <summary>
    ''' No alternate formats exist for this vendor, so this always returns Nothing.
    ''' </summary>
    Public Function GetOtherFormat(ByVal sFormatName As String) As ZenveLor.INSLoadSave
        Dim sStack As String = String.Empty
        Try
            Return Nothing
        Catch ex As Exception When modOTError.FilterNativeException(GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
        End Try

    End Function
    Private Function INSLoadSave_GetOtherFormat(ByVal sFormatName As String) As ZenveLor.INSLoadSave Implements INSLoadSave.GetOtherFormat
        Return GetOtherFormat(sFormatName)
    End Function


    Private Function INSLoadSave_SaveData(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal sName As String, ByVal sPath As String, ByVal nProfileMode As ZenveLor.enuProfileMode, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, ByVal bAppend As Boolean, ByVal lNumRec As Integer, ByRef adDate() As Date, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afOpenInt() As Single, ByVal nBarsToSave As Integer, ByVal dStartDateRequested As Date) As Integer Implements INSLoadSave.SaveData
        ' Read-only vendor: saving raises the COM "not implemented" HRESULT, matching ReadOnly =
        ' True.
        Err.Raise(&H80004001)
    End Function

    Private Sub INSLoadSave_DeleteSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal sPath As String, ByVal nProfileMode As ZenveLor.enuProfileMode, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, ByVal bRefresh As Boolean) Implements INSLoadSave.DeleteSymbol
        ' Deleting raises the same "not implemented" HRESULT.
        Err.Raise(&H80004001)
    End Sub

    Private Sub INSLoadSave_DeleteAllData(ByVal nProfileMode As ZenveLor.enuProfileMode) Implements INSLoadSave.DeleteAllData
        ' Nothing to delete since this is a database driven vendor.
    End Sub


    ''' <summary>
    ''' Prefix for list display names: "Funds: " for fund lists, otherwise Nothing, which joins as
    ''' no text. The result depends only on bFunds.
    ''' </summary>
    Private Function ListTypeName(ByVal lListType As Integer, ByVal bFunds As Boolean) As String
        If bFunds Then
            ListTypeName = "Funds: "
        End If
    End Function


    ''' <summary>
    ''' Fetches the stock lists again and returns the 1-based position of the first whose display
    ''' name equals sList, ignoring case, or -1. For example a match on the third list returns 3,
    ''' which GetSymbols passes to GetSymbolsForChartListEX.
    ''' </summary>
    Private Function GetStocksListNumber(ByVal sList As String) As Integer
        Dim avListTCNames As Array
        Dim avListTCTypes As Array
        Dim lNumLists As Integer
        Dim nCurrList As Integer

        GetStocksListNumber = -1

        Call CLSTC2000Wrapper.GetAllChartLists(avListTCNames, avListTCTypes, moStocks)
        If avListTCNames Is Nothing Then
            lNumLists = 0
        Else
            lNumLists = UBound(avListTCNames)
        End If

        'find the list that matches
        For nCurrList = 0 To lNumLists - 1
            ' The name is built with ListTypeName exactly as GetLists builds it, so names shown to
            ' the user map back to the same list.
            If StrComp(ListTypeName(avListTCTypes.GetValue(nCurrList + 1), False) & avListTCNames.GetValue(nCurrList + 1), sList, CompareMethod.Text) = 0 Then 'compare names
                GetStocksListNumber = nCurrList + 1
                Exit For
            End If
        Next
    End Function


    ''' <summary>
    ''' Same search over the funds object; names carry the "Funds: " prefix, so sList must include
    ''' it as GetLists produced it.
    ''' </summary>
    Private Function GetFundsListNumber(ByVal sList As String) As Integer
        Dim avListTCNames As Array
        Dim avListTCTypes As Array
        Dim lNumLists As Integer
        Dim nCurrList As Integer

        GetFundsListNumber = -1

        Call CLSTC2000Wrapper.GetAllChartLists(avListTCNames, avListTCTypes, moFunds)
        If avListTCNames Is Nothing Then
            lNumLists = 0
        Else
            lNumLists = UBound(avListTCNames)
        End If

        'find the list that matches
        For nCurrList = 0 To lNumLists - 1
            If StrComp(ListTypeName(avListTCTypes.GetValue(nCurrList + 1), True) & avListTCNames.GetValue(nCurrList + 1), sList, CompareMethod.Text) = 0 Then 'compare names
                GetFundsListNumber = nCurrList + 1
                Exit For
            End If
        Next
    End Function


    ''' <summary>
    ''' Copies up to lNumRec stock bars into 1-based arrays with a zeroed slot 0, fetching more bars
    ''' when the first returned date lies after dMarketDate. On any error it logs, resets the vendor
    ''' objects and leaves the volume array Nothing.
    ''' </summary>
    Private Sub GetStockData(ByVal lWordenNumber As Integer, ByVal sSymbol As String, ByVal lNumRec As Integer, ByVal dMarketDate As Date, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef alVolume() As Long, ByRef alDate() As Integer)
        Dim avDates As Object
        Dim i As Integer
        Dim avListOpenPrix As Object
        Dim avListHighPrix As Object
        Dim avListLowPrix As Object
        Dim avListClosePrix As Object
        Dim alVol As Object
        Dim lDate As Date
        Dim lOffset As Integer

        On Error GoTo ErrHandler

        If moStocks Is Nothing Then Exit Sub

        'Fill in the arrays with data from the last time for this symbol

        Call CLSTC2000Wrapper.GetPrices(lWordenNumber, avListOpenPrix, avListHighPrix, avListLowPrix, avListClosePrix, alVol, avDates, lNumRec, moStocks)
        ' lNumRec first carries the requested count into GetPrices, then is replaced by the count
        ' actually returned.
        If avDates Is Nothing Then
            lNumRec = 0
        Else
            lNumRec = UBound(avDates)
        End If

        If lNumRec <= 0 Then Exit Sub

        'Check if marketdate is newer than current data
        lDate = ConvertLongVBDate(avDates.GetValue(DATA_FIRST_INDEX))
        ' Trading days are estimated as five sevenths of calendar days; a first date 14 days after
        ' dMarketDate gives 14 * 5/7 = 10 extra bars.
        lOffset = DateDiff(DateInterval.Day, dMarketDate, lDate) * (5 / 7)
        If lOffset > 0 Then
            ' Asks again for the original count plus the estimate so the returned range reaches
            ' back to dMarketDate.
            Call CLSTC2000Wrapper.GetPrices(lWordenNumber, avListOpenPrix, avListHighPrix, avListLowPrix, avListClosePrix, alVol, avDates, lNumRec + lOffset, moStocks)
            If Not avDates Is Nothing Then lNumRec = UBound(avDates)
        End If

        ' Sized 0..lNumRec to keep the wrapper's 1-based layout; slot 0 is zeroed and ConvertData
        ' never reads it.
        ReDim afOpen(lNumRec)
        ReDim afHigh(lNumRec)
        ReDim afLow(lNumRec)
        ReDim afClose(lNumRec)
        ReDim alVolume(lNumRec)
        ReDim alDate(lNumRec)

        'Initialize first element
        afOpen(0) = 0.0#
        afHigh(0) = 0.0#
        afLow(0) = 0.0#
        afClose(0) = 0.0#
        alVolume(0) = 0#
        alDate(0) = 0

        For i = 1 To lNumRec
            afOpen(i) = avListOpenPrix.GetValue(i)
            afHigh(i) = avListHighPrix.GetValue(i)
            afLow(i) = avListLowPrix.GetValue(i)
            afClose(i) = avListClosePrix.GetValue(i)
            ' Stock volume is multiplied by 100 here; fund volume in GetFundData is copied without
            ' scaling.
            alVolume(i) = alVol.GetValue(i) * 100
            ' Integer dates are decoded later by ConvertLongVBDate in ConvertData.
            alDate(i) = avDates.GetValue(i)
        Next

        Exit Sub
' Any error drops both vendor objects and clears mbInitialized, so the next Initialize call
' creates them again. The error is cleared, not passed on, and the volume array is dropped so
' the caller sees no bars.
ErrHandler:
        Log("Error in TC2000 stocks object. Please contact Worden Brothers for an update! Symbol: " & sSymbol & "; IndexNumber " & lWordenNumber & "; Err " & Err.Number & " " & Err.Description)
        alVolume = Nothing
        mbInitialized = False
        moStocks = Nothing
        moFunds = Nothing
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Same steps as GetStockData, applied to the funds object and without volume scaling.
    ''' </summary>
    Private Sub GetFundData(ByVal lWordenNumber As Integer, ByVal sSymbol As String, ByVal lNumRec As Integer, ByVal dMarketDate As Date, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef alVolume() As Long, ByRef alDate() As Integer)
        Dim avDates As Object
        Dim i As Integer
        Dim avListOpenPrix As Object
        Dim avListHighPrix As Object
        Dim avListLowPrix As Object
        Dim avListClosePrix As Object
        Dim alVol As Object
        Dim lDate As Date
        Dim lOffset As Integer

        On Error GoTo ErrHandler

        If moFunds Is Nothing Then Exit Sub

        'Fill in the arrays with data from the last time for this symbol

        Call CLSTC2000Wrapper.GetPrices(lWordenNumber, avListOpenPrix, avListHighPrix, avListLowPrix, avListClosePrix, alVol, avDates, lNumRec, moFunds)
        If avDates Is Nothing Then
            lNumRec = 0
        Else
            lNumRec = UBound(avDates)
        End If

        If lNumRec <= 0 Then Exit Sub

        'Check if marketdate is newer than current data
        lDate = ConvertLongVBDate(avDates.GetValue(DATA_FIRST_INDEX))
        ' Same five-sevenths trading-day estimate as for stocks.
        lOffset = DateDiff(DateInterval.Day, dMarketDate, lDate) * (5 / 7)
        If lOffset > 0 Then
            Call CLSTC2000Wrapper.GetPrices(lWordenNumber, avListOpenPrix, avListHighPrix, avListLowPrix, avListClosePrix, alVol, avDates, lNumRec + lOffset, moFunds)
            If Not avDates Is Nothing Then lNumRec = UBound(avDates)
        End If

        ReDim afOpen(lNumRec)
        ReDim afHigh(lNumRec)
        ReDim afLow(lNumRec)
        ReDim afClose(lNumRec)
        ReDim alVolume(lNumRec)
        ReDim alDate(lNumRec)

        'Initialize first element
        afOpen(0) = 0.0#
        afHigh(0) = 0.0#
        afLow(0) = 0.0#
        afClose(0) = 0.0#
        alVolume(0) = 0#
        alDate(0) = 0

        For i = 1 To lNumRec
            afOpen(i) = avListOpenPrix.GetValue(i)
            afHigh(i) = avListHighPrix.GetValue(i)
            afLow(i) = avListLowPrix.GetValue(i)
            afClose(i) = avListClosePrix.GetValue(i)
            ' Fund volume is copied without the factor of 100 used for stocks.
            alVolume(i) = alVol.GetValue(i)
            alDate(i) = avDates.GetValue(i)
        Next

        Exit Sub
' A fund failure also drops the stocks object, so both are recreated by the next Initialize.
ErrHandler:
        Log("Error in TC2000 funds object. Please contact Worden Brothers for an update! Symbol: " & sSymbol & "; IndexNumber " & lWordenNumber & "; Err " & Err.Number & " " & Err.Description)
        alVolume = Nothing
        mbInitialized = False
        moStocks = Nothing
        moFunds = Nothing
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Reverses the 1-based vendor arrays into the caller's 0-based outputs, converts volume to
    ''' Single and dates to Date, and returns the bar count. Open interest is sized but left at
    ''' zero.
    ''' </summary>
    Private Function ConvertData(ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef alVolume() As Long, ByRef alDate() As Integer, ByRef afOpenOut() As Single, ByRef afHighOut() As Single, ByRef afLowOut() As Single, ByRef afCloseOut() As Single, ByRef afVolumeOut() As Single, ByRef adDateOut() As Date, ByRef afOpenIntOut() As Single) As Integer
        Dim i As Integer
        Dim lNumRec As Integer

        ' A Nothing volume array marks a failed or empty fetch, so it yields a count of 0.
        If alVolume Is Nothing Then lNumRec = 0 Else lNumRec = UBound(alVolume)

        If lNumRec <= 0 Then
            'There is no new data. Set the Total Number of Data
            ConvertData = 0
            Exit Function
        End If

        ' Sized 0..lNumRec; the loop fills slots 0 to lNumRec - 1.
        ReDim afOpenOut(lNumRec)
        ReDim afHighOut(lNumRec)
        ReDim afLowOut(lNumRec)
        ReDim afCloseOut(lNumRec)
        ReDim afVolumeOut(lNumRec)
        ReDim afOpenIntOut(lNumRec)
        ReDim adDateOut(lNumRec)

        For i = 1 To lNumRec
            ' Input slot i lands at lNumRec - i; with 3 bars, inputs 1, 2, 3 go to outputs 2, 1,
            ' 0, reversing the order.
            afOpenOut(lNumRec - i) = afOpen(i)
            afHighOut(lNumRec - i) = afHigh(i)
            afLowOut(lNumRec - i) = afLow(i)
            afCloseOut(lNumRec - i) = afClose(i)
            afVolumeOut(lNumRec - i) = alVolume(i)
            adDateOut(lNumRec - i) = ConvertLongVBDate(alDate(i))
        Next i

        'Set the Total Number of Data

        ConvertData = lNumRec
    End Function
    ''' <summary>
    ''' Decodes an integer of the form yyyymmdd into a Date.
    ''' </summary>
    Private Function ConvertLongVBDate(ByVal lDate As Integer) As Date
        Dim sYear As Short
        Dim sMonth As Short
        Dim sDay As Short

        ' Keeps only the last eight digits.
        lDate = lDate Mod 100000000

        ' With Option Strict Off, / gives a Double rounded on assignment to Short: for 20240615
        ' the year is 2024.0615 → 2024, the month 202406.15 Mod 100 = 6.15 → 6, and the day 15.
        sYear = lDate / 10000
        sMonth = (lDate / 100) Mod 100
        sDay = lDate Mod 100

        ConvertLongVBDate = DateSerial(sYear, sMonth, sDay)
    End Function

End Class
