' Wraps a late-bound COM document object, created by ProgID, as a read-only INSLoadSave source of
' US daily bars, a master symbol list and per-symbol info. Initialize creates the object once,
' calls its install method and opens the vendor translation database. Each read entry point calls
' Initialize and then also checks mbAiqAvailable, because a repeat call returns True whether or
' not the SDK object exists. Reads go through the shared helpers in CLSAIQWrapper, which move a
' current-ticker position inside the SDK object, so FindTicker or the master-list calls run before
' ticker properties are read. Terminate releases both objects and clears mbInitialized, so the
' next Initialize starts over.
Imports System.Runtime.InteropServices
Imports VTLoadSave110.CLSAIQWrapper
Imports ZenveLor
Imports VTVendorUtils110

''' <summary>
''' Exposed to COM under the fixed class and interface GUIDs in the attribute, so changing them
''' breaks existing COM registrations.
''' </summary>
<ComClass("FC6ED659-9728-48AB-9533-91CA3BC3466D", "6DA114C3-F7A9-4BEE-865E-D4CBE71092BD")> _
Public Class CLSAIQ
    Implements INSLoadSave

  Private Const PROGID_AIQDOCUMENT As String = "AIQSDK.Document"
  Private Const VENDORSDATABASE As String = "\Dlls\Vendors.otd"
  Private Const VENDORIDNAME As String = "AIQ"
  Private Const VENDORID As Integer = 10
  ''' <summary>
  ''' LoadActualAIQData skips any date not after this one, including the default Date that
  ''' ConvertAiqStrtoDate returns when parsing fails.
  ''' </summary>
  Private Const DATE_EARLIEST As Date = #1/2/1970#

  ''' <summary>
  ''' Created once by Initialize; it holds the current-ticker position that FindTicker and the
  ''' master-list calls set and the Ticker reads use.
  ''' </summary>
  Private moAIQSDK As Object
  ''' <summary>
  ''' True only after the SDK object was created and installed; mbInitialized only records that
  ''' Initialize already ran.
  ''' </summary>
  Private mbAiqAvailable As Boolean
  Private mbInitialized As Boolean

  ''' <summary>
  ''' When Nothing, VendorSymbol passes symbols through unchanged.
  ''' </summary>
  Private moTranslation As CVendorsUtils

  Private Sub INSLoadSave_Initialize() Implements INSLoadSave.Initialize
  End Sub

  ''' <summary>
  ''' Disposes the translation object and drops both references; clearing mbInitialized makes the
  ''' next Initialize recreate them.
  ''' </summary>
  Private Sub INSLoadSave_Terminate() Implements INSLoadSave.Terminate
    If Not moTranslation Is Nothing Then moTranslation.Dispose()
    If Not moAIQSDK Is Nothing And mbAiqAvailable Then
    End If
    moTranslation = Nothing
    moAIQSDK = Nothing
    mbInitialized = False
  End Sub

  Private Sub INSLoadSave_Refresh(ByVal nSymbolType As enuSymbolType) Implements INSLoadSave.Refresh
  End Sub

  ''' <summary>
  ''' Returns Nothing, so no alternate format is offered; the Catch only takes exceptions that
  ''' FilterNativeException accepts, and others propagate.
  ''' </summary>
  Public Function GetOtherFormat(ByVal sFormatName As String) As INSLoadSave Implements INSLoadSave.GetOtherFormat
    Dim sErrorDesc As String = String.Empty
    Try

      GetOtherFormat = Nothing

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sErrorDesc)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorDesc, False)
    End Try
  End Function

  ''' <summary>
  ''' Only the first call does any work: it creates the SDK object by ProgID, installs it and sets
  ''' mbAiqAvailable. Later calls return True at once even when the SDK was unavailable, which is
  ''' why callers also test mbAiqAvailable.
  ''' </summary>
  Public Function Initialize() As Boolean
    Dim sErrorDesc As String = String.Empty

    Try

      If mbInitialized Then
        Initialize = True
        Exit Function
      End If
      mbAiqAvailable = False

      ' When creation yields Nothing, mbAiqAvailable stays False, but initialization still
      ' completes.
      If moAIQSDK Is Nothing Then moAIQSDK = modTypeLibUtils.SafeCreateObject(PROGID_AIQDOCUMENT)
      If Not moAIQSDK Is Nothing Then
        InstallAIQ(moAIQSDK)
        mbAiqAvailable = True
      End If
      ' Set before the database is opened, so a raise below does not undo it and later calls
      ' return early.
      mbInitialized = True

      If moTranslation Is Nothing Then
        moTranslation = CVendorsUtils.GetInstance
        Dim sPath As String = gsPath & VENDORSDATABASE
        If Len(Dir$(sPath)) > 0 Then
          moTranslation.InitDatabase(sPath)
        Else
          ' This error reaches the Catch only if the native-exception filter accepts it;
          ' moTranslation is already assigned at this point.
          Err.Raise(-1, "CLSAIQ.Initialize", "Vendors translation database not found (" & sPath & "). Indexes will not work!!!")
        End If
      End If

      ' On the first call the result is False when the SDK object could not be created.
      Initialize = mbAiqAvailable

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sErrorDesc)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorDesc, False)
    End Try

  End Function

  Private Sub ClassTerminate()

    INSLoadSave_Terminate()

  End Sub

  Private ReadOnly Property INSLoadSave_VendorName() As String Implements INSLoadSave.VendorName
    Get
      INSLoadSave_VendorName = VENDORIDNAME
    End Get
  End Property

  Private ReadOnly Property INSLoadSave_ReadOnly() As Boolean Implements INSLoadSave.ReadOnly
    Get
      INSLoadSave_ReadOnly = True
    End Get
  End Property

  Private ReadOnly Property INSLoadSave_DirectoryBased() As Boolean Implements INSLoadSave.DirectoryBased
    Get
      INSLoadSave_DirectoryBased = False
    End Get
  End Property

  ''' <summary>
  ''' Backs IsInstalled: it runs Initialize and reports whether the SDK object exists, and both
  ''' arguments are ignored.
  ''' </summary>
  Private ReadOnly Property INSLoadSave_PathRequired(ByVal nSymbolType As enuSymbolType, ByVal bFuzzyAnswer As Boolean) As Boolean Implements INSLoadSave.IsInstalled
    Get
      Initialize()
      INSLoadSave_PathRequired = mbAiqAvailable
    End Get
  End Property

  ''' <summary>
  ''' Backs FullPath and returns the vendor name whatever the arguments are.
  ''' </summary>
  Private ReadOnly Property INSLoadSave_Path(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal sPath As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As String Implements INSLoadSave.FullPath
    Get
      INSLoadSave_Path = INSLoadSave_VendorName
    End Get
  End Property

  ''' <summary>
  ''' Raises E_NOTIMPL (0x80004001).
  ''' </summary>
  Private Function INSLoadSave_ValidPath(ByVal sPath As String) As Boolean Implements INSLoadSave.ValidPath

    Err.Raise(&H80004001)

  End Function

  ''' <summary>
  ''' Reports a single country, US, the same country that GetSymbolInfo assigns.
  ''' </summary>
  Private Sub INSLoadSave_GetCountries(ByRef nNumCountries As Short, ByRef asCountries() As String) Implements INSLoadSave.GetCountries

    nNumCountries = 1
    ReDim asCountries(0)
    asCountries(0) = "US"

  End Sub

  ''' <summary>
  ''' Reports one list only, and GetSymbols ignores the list name.
  ''' </summary>
  Private Sub INSLoadSave_GetLists(ByVal nType As enuSymbolType, ByRef lNumLists As Integer, ByRef asLists() As String) Implements INSLoadSave.GetLists

    lNumLists = 1
    ReDim asLists(0)
    asLists(0) = "All Symbols"

  End Sub

  ''' <summary>
  ''' Walks the SDK master list with the first/next cursor and returns a table with one row per
  ''' ticker and two string columns, Symbol and Name. When there are no tickers or no SDK, only
  ''' lNumSymbols is set (to 0) and the other outputs keep what was passed in.
  ''' </summary>
  Private Sub INSLoadSave_GetSymbols(ByVal sList As String, ByRef lNumSymbols As Integer, ByRef nNumFields As Short, ByRef asCaption() As String, ByRef anType() As enuFieldType, ByRef avInfo(,) As Object) Implements INSLoadSave.GetSymbols
    Dim nMaxNumSymbols As Integer
    Dim asSymbols() As String
    Dim asDescriptions() As String
    Dim lNumFound As Integer

    lNumSymbols = 0
    If Not Initialize() Then Exit Sub
    If Not mbAiqAvailable Then Exit Sub

    Dim bFound As Boolean = MasterListGetFirstTicker(moAIQSDK)
    While (bFound)
      lNumSymbols = lNumSymbols + 1
      ' The buffers grow in steps of 100 from zero: the 1st ticker sizes them to 100 and the 101st
      ' to 200. Spare slots are never copied out, because the output loop stops at lNumSymbols.
      If lNumSymbols > nMaxNumSymbols Then
        'Increase the size of the arrays by 100
        nMaxNumSymbols = nMaxNumSymbols + 100
        ReDim Preserve asSymbols(0 To nMaxNumSymbols - 1)
        ReDim Preserve asDescriptions(0 To nMaxNumSymbols - 1)
      End If
      ' Both reads use the ticker the cursor currently points at, so they have to come before
      ' MasterListGetNextTicker.
      asSymbols(lNumSymbols - 1) = TickerSymbol(moAIQSDK)
      asDescriptions(lNumSymbols - 1) = TickerDescription(moAIQSDK)

      bFound = MasterListGetNextTicker(moAIQSDK)

    End While

    'Fill the return information for each of the symbol located.
    If lNumSymbols > 0 Then
      nNumFields = 2
      ReDim asCaption(0 To nNumFields - 1)
      ReDim anType(0 To nNumFields - 1)
      ' Rows are tickers and columns are fields: avInfo(row, 0) holds the symbol and avInfo(row,
      ' 1) the name.
      ReDim avInfo(0 To lNumSymbols - 1, 0 To nNumFields - 1)

      'Symbol
      asCaption(0) = "Symbol"
      anType(0) = enuFieldType.enuFieldTypeString

      'Name
      asCaption(1) = "Name"
      anType(1) = enuFieldType.enuFieldTypeString

      For lNumFound = 0 To lNumSymbols - 1
        'Symbol
        avInfo(lNumFound, 0) = asSymbols(lNumFound)
        'Name
        avInfo(lNumFound, 1) = asDescriptions(lNumFound)
      Next lNumFound
    End If

  End Sub

  ''' <summary>
  ''' Positions the SDK on sSymbol and fills tSymbolInfo. Only the name comes from the SDK; the
  ''' other fields get fixed values (US, stock, N/A, 1/1/1970 dates, zero prices). Returns False
  ''' when the SDK is unavailable or the symbol is not found, and tSymbolInfo is then left
  ''' untouched.
  ''' </summary>
  Private Function INSLoadSave_GetSymbolInfo(ByVal sPath As String, ByVal sSymbol As String, ByRef tSymbolInfo As TypeSymbolInfo) As Boolean Implements INSLoadSave.GetSymbolInfo
    Dim bFound As Boolean
    Dim sType As String

    If Not Initialize() Then Exit Function
    If Not mbAiqAvailable Then Exit Function


    bFound = FindTicker(sSymbol, moAIQSDK)

    If bFound Then
      tSymbolInfo.sCountry = "US"
      ' Read right after FindTicker, while the cursor is on the matched ticker.
      tSymbolInfo.sName = TickerDescription(moAIQSDK)
      sType = TickerType(moAIQSDK)


      tSymbolInfo.nSymbolType = enuSymbolType.enuSymbolTypeStock
      tSymbolInfo.sExchange = "N/A"
      tSymbolInfo.dStartDate = #1/1/1970#
      tSymbolInfo.dEndDate = #1/1/1970#
      tSymbolInfo.fPrevClose = 0
      tSymbolInfo.fOpen = 0
      tSymbolInfo.fhigh = 0
      tSymbolInfo.fLow = 0
      tSymbolInfo.fClose = 0
      tSymbolInfo.fVOlume = 0

      INSLoadSave_GetSymbolInfo = True
    End If

  End Function

  ''' <summary>
  ''' Maps an internal symbol to this vendor's symbol through the translation database, keyed by
  ''' VENDORID and VENDORIDNAME; without a translation object the symbol comes back as is.
  ''' </summary>
  Private Function INSLoadSave_VendorSymbol(ByVal sOTSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As String Implements INSLoadSave.VendorSymbol

    If Not moTranslation Is Nothing Then
      If nSymbolType = enuSymbolType.enuSymbolTypeIndex Then
        'INDEX symbols are stored in the database with a stand alone function (country, exchange are not used)
        INSLoadSave_VendorSymbol = moTranslation.VendorSymbol(VENDORID, VENDORIDNAME, sOTSymbol, sCountry, sExchange, nSymbolType)
      Else
        INSLoadSave_VendorSymbol = moTranslation.VendorSymbol(VENDORID, VENDORIDNAME, sOTSymbol, sCountry, sExchange, nSymbolType)
      End If
    Else
      INSLoadSave_VendorSymbol = sOTSymbol
    End If

  End Function

  ''' <summary>
  ''' Loads daily bars ending at the business day after the ticker's last data date and returns the
  ''' bar count. Returns 0 when the SDK is unavailable, minutes are requested, the symbol or dates
  ''' are invalid, or an exception is caught and logged. The output arrays can be longer than the
  ''' count returned.
  ''' </summary>
  Private Function INSLoadSave_LoadData(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal sPath As String, ByVal nProfileMode As enuProfileMode, ByVal lMaxNumRec As Integer, ByVal dMarketDate As Date, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef adDate() As Date, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afOpenInt() As Single, ByRef dLastUpdated As Date, ByRef dStartDateRequested As Date) As Integer Implements INSLoadSave.LoadData

    Try
      'This Load component will only support Daily Data.
      If Not Initialize() Then Exit Function
      If Not mbAiqAvailable Then Exit Function
      'INTRADAY none supported
      If nPeriodicity = enuPeriodicity.enuPeriodMinutes Then Exit Function

      Dim bFound As Boolean

      ' Translated first so that FindTicker and the price calls see the vendor symbol; sSymbol is
      ' ByVal, so the caller's value is unchanged.
      sSymbol = INSLoadSave_VendorSymbol(sSymbol, sCountry, sExchange, nSymbolType)

      bFound = FindTicker(sSymbol, moAIQSDK)
      If Not bFound Then
        Log("AIQDataLoadComponent: invalid symbol: '" & sSymbol & "'")

        Exit Function
      End If

      Dim sLastDate As String = TickerLastDataDate(moAIQSDK)
      If Not IsDate(sLastDate) Then
        Log("AIQDataLoadComponent: invalid last date received (" & sSymbol & "): '" & sLastDate & "'")
        Exit Function
      End If

      ' The end of the range becomes the SDK's next business day after the last data date.
      sLastDate = GetNextBusinessDate(sLastDate, moAIQSDK)


      ' The start goes back CInt(lMaxNumRec * 1.4) calendar days, about seven calendar days for
      ' every five business days; for lMaxNumRec 100 that is 140 days before the end. The MM/dd/yy
      ' text is later parsed back by CDate.
      Dim sFirstDate As String = Format(Date.FromOADate(ConvertAiqStrtoDate(sLastDate).ToOADate - CInt(lMaxNumRec * 1.4)), "MM/dd/yy")
      If Not IsDate(sFirstDate) Then
        Log("AIQDataLoadComponent: invalid first date received (" & sSymbol & "): '" & sFirstDate & "'")
        Exit Function
      End If
      ' Exits when the span is under one day; for example, lMaxNumRec 0 gives equal start and end
      ' dates.
      If Date.FromOADate(ConvertAiqStrtoDate(sLastDate).ToOADate - ConvertAiqStrtoDate(sFirstDate).ToOADate) < Date.FromOADate(1) Then Exit Function

      Dim lNumRec As Integer

      ' lNumRec comes back as the number of filled slots in the arrays.
      LoadActualAIQData(sSymbol, sFirstDate, sLastDate, lMaxNumRec, lNumRec, adDate, afOpen, afHigh, afLow, _
                        afClose, afVolume, afOpenInt)
      INSLoadSave_LoadData = lNumRec

    Catch ex As Exception
      ' Any exception ends up here, so the function returns its default of 0.
      Log("AIQDataLoadComponent: Error, " & sSymbol)
      LogError(ex, Err.Number, Err.Description, True)
    End Try

  End Function

  Private Function INSLoadSave_SaveData(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal sName As String, ByVal sPath As String, ByVal nProfileMode As enuProfileMode, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal bAppend As Boolean, ByVal lNumRec As Integer, ByRef adDate() As Date, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afOpenInt() As Single, ByVal nBarsToSave As Integer, ByVal dStartDateRequested As Date) As Integer Implements INSLoadSave.SaveData
    Err.Raise(&H80004001)
  End Function

  Private Sub INSLoadSave_DeleteSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal sPath As String, ByVal nProfileMode As enuProfileMode, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal bRefresh As Boolean) Implements INSLoadSave.DeleteSymbol
    Err.Raise(&H80004001)
  End Sub

  Private Sub INSLoadSave_DeleteAllData(ByVal nProfileMode As enuProfileMode) Implements INSLoadSave.DeleteAllData
  End Sub

  ''' <summary>
  ''' Steps from sFirstDate through the SDK's business dates up to sLastDate and copies each day
  ''' that has prices into the next slot. The arrays are sized to CInt(lMaxNumRec * 1.4 + 10), so
  ''' 100 gives 150, and they are not trimmed afterwards. lMaxNumRec is ByVal, so enlarging it here
  ''' leaves the caller's value alone.
  ''' </summary>
  Private Sub LoadActualAIQData(ByVal sSymbol As String, ByVal sFirstDate As String, ByVal sLastDate As String, ByVal lMaxNumRec As Integer, ByRef lNumRec As Integer, ByRef adDate() As Date, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afOpenInt() As Single)

    lNumRec = 0

    lMaxNumRec = CInt(lMaxNumRec * 1.4 + 10)
    ReDim afOpen(0 To lMaxNumRec - 1)
    ReDim afHigh(0 To lMaxNumRec - 1)
    ReDim afLow(0 To lMaxNumRec - 1)
    ReDim afClose(0 To lMaxNumRec - 1)
    ReDim afVolume(0 To lMaxNumRec - 1)
    ReDim afOpenInt(0 To lMaxNumRec - 1)
    ReDim adDate(0 To lMaxNumRec - 1)

    Dim dCurrDate As Date
    Dim sCurrDate As String
    Dim mdLastLoadDate As Date
    Dim fOpen As Single
    Dim fHigh As Single
    Dim fLow As Single
    Dim fClose As Single
    Dim lVolume As Integer
    Dim lOpenInt As Integer
    Dim i As Integer

    sCurrDate = sFirstDate
    ' The loop ends at the first date after this one; i caps the iterations at the array size even
    ' when no day yields data.
    mdLastLoadDate = ConvertAiqStrtoDate(sLastDate)
    'Loop through each of the days received (shoudl equal to the number of buisness days.
    Do While lNumRec < lMaxNumRec And i < lMaxNumRec
      ' A date string that IsDate rejects is skipped, but the loop still advances from it.
      If IsDate(sCurrDate) Then
        'Load the data for the date.
        dCurrDate = ConvertAiqStrtoDate(sCurrDate)
        If dCurrDate > mdLastLoadDate Then
          'already at the point where data is already loaded.
          Exit Do
        End If
        If dCurrDate > DATE_EARLIEST Then
          ' Days with no price data leave lNumRec unchanged, so the bars stay packed without gaps;
          ' volume and open interest widen from Integer to Single.
          If GetTickerPriceData(sSymbol, sCurrDate, fOpen, fHigh, fLow, fClose, lVolume, lOpenInt, moAIQSDK) Then
            adDate(lNumRec) = dCurrDate
            afOpen(lNumRec) = fOpen
            afHigh(lNumRec) = fHigh
            afLow(lNumRec) = fLow
            afClose(lNumRec) = fClose
            afVolume(lNumRec) = lVolume
            afOpenInt(lNumRec) = lOpenInt
            lNumRec = lNumRec + 1
          End If
        End If
      End If

      ' The date advances on every iteration, including those for skipped dates.
      sCurrDate = GetNextBusinessDate(sCurrDate, moAIQSDK)
      i = i + 1
    Loop
    ' An empty result is only logged, and the arrays keep their allocated size filled with default
    ' values.
    If lNumRec <= 0 Then
      Log("AIQ: " & sSymbol & " numrec is 0")
      Exit Sub
    End If

  End Sub

  ''' <summary>
  ''' Parses with CDate, which follows the current culture. On failure it logs and returns the
  ''' default Date, which falls before DATE_EARLIEST and is therefore skipped by LoadActualAIQData.
  ''' </summary>
  Private Function ConvertAiqStrtoDate(ByVal sDate As String) As Date
    Try

      ConvertAiqStrtoDate = CDate(sDate)

    Catch ex As Exception
      Log("ConvertAiqStrtoDate: '" & sDate & "'")
      LogError(ex, Err.Number, Err.Description, True)

    End Try
  End Function

End Class
