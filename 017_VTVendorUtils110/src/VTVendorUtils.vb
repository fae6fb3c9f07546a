' Translates instrument symbols between this program's own format and vendor formats, and parses
' forex symbols, through a CVendorDB vendor database that CVendorsUtils wraps for .NET and COM
' callers. A single shared instance comes from GetInstance or GetInstanceVB60, and InitDatabase
' opens the database file, falling back to a default file beside the application. Each lookup
' first calls InitDBInternal, which reopens the last opened path after Dispose; when no database
' can be opened, translations return the input symbol unchanged. Every public member catches only
' the exceptions that FilterNativeException accepts, and logs them.
Imports ZenveLor
Imports VelnoMex
Imports System.Runtime.InteropServices

''' <summary>
''' The class and interface IDs here are passed to the ComClass attribute on CVendorsUtils, so
''' changing them changes the identity COM clients register and bind to.
''' </summary>
Module modGuids
        Friend Const ASSEMBLY_GUID = "5076FBEB-1845-4EBE-9F3E-C296F972E86E"
   Friend Const CVendorsUtilsClassID = "9C56CC61-A023-4CC3-B61E-A7F4B69455AA"
   Friend Const CVendorsUtilsInterfaceID = "EE7CFF7D-A08D-4C1B-804D-59A02CC95533"
End Module

Module modGeneral
 Friend Const PROJECT_NAME = "Dalriza Symbols Translation Utility"
 ''' <summary>
 ''' Values follow the order of the parts of a forex symbol from left to right: first currency,
 ''' separator, second currency, contributor separator, contributor, forward rate separator, forward
 ''' rate, then the end.
 ''' </summary>
 Enum enuForexSymbolState
  enuNone
 enuFirstCurrency
 enuCurrencySeparator
 enuSecondCurrency
 enuContributorSeparator
 enuContributor
 enuForwardRateSeparator
 enuForwardRate
 enuEndOfSymbol
 End Enum

End Module

<ComClass(modGuids.CVendorsUtilsClassID, modGuids.CVendorsUtilsInterfaceID)> Public Class CVendorsUtils
 ''' <summary>
 ''' Shared across all instances; GetInstance and GetInstanceVB60 fill it, and Dispose on any
 ''' instance clears it.
 ''' </summary>
 Private Shared moInstance As CVendorsUtils
 Private moVendorDB As CVendorDB
 ''' <summary>
 ''' Counts shared-instance creations net of Dispose, never going below zero: 1 after the first
 ''' GetInstance, 0 after Dispose, 1 again after the next GetInstance.
 ''' </summary>
 Private Shared mnid As Int32

 ''' <summary>
 ''' Set only after Open succeeds in InitDatabase and cleared by Dispose; InitDBInternal treats True
 ''' as a ready database.
 ''' </summary>
 Private mbDBInitialized As Boolean
 ''' <summary>
 ''' Path of the last database opened, which may be the default file rather than the one requested;
 ''' Dispose keeps it so InitDBInternal can reopen it.
 ''' </summary>
 Private msPath As String = ""

 Public ReadOnly Property ID() As Int32
  Get
   Dim sNativeInfo As String = String.Empty
   ' The Catch runs only when FilterNativeException returns True for the exception; otherwise the
   ' exception propagates to the caller, and when it is caught the return value keeps its default
   ' (0, False or Nothing).
   Try
    ID = mnid
   Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
    ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
   End Try
  End Get
 End Property

 ''' <summary>
 ''' Once a database is open, later calls return at once whatever path they pass; only after Dispose
 ''' does a new path take effect.
 ''' </summary>
 Public Sub InitDatabase(ByVal sDatabasePath As String)
  Dim sNativeInfo As String = String.Empty

  Try
   If mbDBInitialized Then
    Exit Sub
   End If

   '$if the database name changes, use the new name
   Dim sPath As String
   ' Collapses doubled backslashes, e.g. "C:\\Data\\Vendors.otd" becomes "C:\Data\Vendors.otd";
   ' the result is used only for the comparison below, while the file check and open use
   ' sDatabasePath as passed.
   sPath = sDatabasePath.Replace("\\", "\")

   ' Case-insensitive, so "C:\DATA\V.otd" matches "c:\data\v.otd".
   If StrComp(msPath, sPath, vbTextCompare) = 0 AndAlso Not moVendorDB Is Nothing Then
         Exit Sub ' already inited
   End If
  
   If Not IO.File.Exists(sDatabasePath) Then
      ZenveLor.modOTError.Log("Vendors database {0} not found, trying to use the default one...", sDatabasePath)
      ' Fallback file under the application folder; if it is also missing, the
      ' ApplicationException thrown below goes through the same exception filter.
      Dim sDefaultPath As String = VelnoMex.modAppUtils.AppPath & "\Database\Vendors.otd"
      If Not IO.File.Exists(sDefaultPath) Then
         ZenveLor.modOTError.Log("Default vendors database {0} not found.", sDefaultPath)
         Throw New ApplicationException("Vendor translation database " & sDatabasePath & " not found and can't find the default neither.")
      End If
      ZenveLor.modOTError.Log("Using default vendors database {0}.", sDefaultPath)
      sDatabasePath = sDefaultPath
   End If

   ' Releases any earlier database before opening another, so only one CVendorDB is held at a
   ' time.
   If Not moVendorDB Is Nothing Then
    moVendorDB.Dispose()
    moVendorDB = Nothing
   End If

   moVendorDB = New CVendorDB(sDatabasePath)
   If moVendorDB Is Nothing Then
    ZenveLor.modOTError.Log("Failed creating vendors db")
    Exit Sub
   End If
   moVendorDB.Open()
   ' Path and flag are set only after Open returns, so a failing Open leaves the object
   ' uninitialized and InitDBInternal will try again.
   msPath = sDatabasePath
   mbDBInitialized = True
  Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
   ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
  End Try
 End Sub

 ''' <summary>
 ''' Does not call InitDBInternal; returns False when no database object exists.
 ''' </summary>
 Public Function ReOpenSymbolTranslationTable() As Boolean
  Dim sNativeInfo As String = String.Empty
  Try
   If Not moVendorDB Is Nothing Then
    ReOpenSymbolTranslationTable = moVendorDB.ReOpenSymbolTranslationTable()
   Else
    ReOpenSymbolTranslationTable = False
   End If
  Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
   ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
  End Try
 End Function

 Public Sub InitError(ByVal sPath As String, ByVal sLogFileName As String)
  Dim sNativeInfo As String = String.Empty

  Try
   ZenveLor.modOTError.InitError(sPath, sLogFileName)
  Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
   ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
  End Try
 End Sub

 ''' <summary>
 ''' Releases the database and clears the shared instance and one count of mnid; msPath stays set,
 ''' so a later lookup reopens the same file.
 ''' </summary>
 Public Sub Dispose()
  Dim sNativeInfo As String = String.Empty

  Try
   If Not moVendorDB Is Nothing Then
    moVendorDB.Dispose()
    moVendorDB = Nothing
    mbDBInitialized = False
   End If

   If Not moInstance Is Nothing Then
    moInstance = Nothing
    If mnid > 0 Then mnid -= 1
   End If
  Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
   ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
  End Try
 End Sub

 ''' <summary>
 ''' Same as VendorSymbolEx with the vendor base symbol discarded; returns sOTsymbol unchanged when
 ''' no database can be opened.
 ''' </summary>
 Public Function VendorSymbol(ByVal nVendorID As Int32, ByVal sVendorID As String, ByVal sOTsymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nType As ZenveLor.enuSymbolType) As String
  Dim sNativeInfo As String = String.Empty

  Try
   Dim sResult As String = ""
   Dim sTemp As String = ""

   If Not InitDBInternal() Then
    VendorSymbol = sOTsymbol
    Exit Function
   End If

   sResult = VendorSymbolEx(nVendorID, sVendorID, sOTsymbol, sCountry, sExchange, nType, sTemp)
   VendorSymbol = sResult
  Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
   ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
  End Try
 End Function

 ''' <summary>
 ''' Both outputs start as sOTsymbol and return to it on any failed step, so callers always get a
 ''' usable symbol; sVendorID must not be Nothing because its Length is read directly.
 ''' </summary>
 Public Function VendorSymbolEx(ByVal nVendorID As Int32, ByVal sVendorID As String, ByVal sOTsymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nType As ZenveLor.enuSymbolType, ByRef sVendorBaseSymbol As String) As String
  Dim sNativeInfo As String = String.Empty

  Try
   Dim sResult As String = ""

   sResult = sOTsymbol
   sVendorBaseSymbol = sOTsymbol
   If Not InitDBInternal() Then
    VendorSymbolEx = sResult
    Exit Function
   End If
   ' A negative nVendorID means the vendor is named by sVendorID and its numeric ID must be looked
   ' up.
   If nVendorID < 0 Then
    If sVendorID.Length = 0 Then
     ZenveLor.modOTError.Log(" no vendor id/name infor")
     VendorSymbolEx = sResult
     Exit Function
    End If
    moVendorDB.GetVendorIDAndName(False, sVendorID, nVendorID)
   End If

   If moVendorDB Is Nothing Then
    ZenveLor.modOTError.Log("Vendor Db is nothing")
    VendorSymbolEx = sResult
    Exit Function
   End If

   ' Only when this returns True does the full vendor lookup run; on False, sResult is returned as
   ' it stands after this call.
   If moVendorDB.CountrySpecificSymbols(nVendorID, sOTsymbol, sCountry, nType, sResult) Then
    ' Fills in the vendor name from the numeric ID when only the ID was given.
    If sVendorID.Length = 0 Then moVendorDB.GetVendorIDAndName(True, sVendorID, nVendorID)
    If Not moVendorDB.VendorSymbol(nVendorID, sVendorID, sOTsymbol, sCountry, sExchange, nType, sVendorBaseSymbol, sResult) Then
     sResult = sOTsymbol
     sVendorBaseSymbol = sOTsymbol
    End If
   End If
   VendorSymbolEx = sResult
  Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
   ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
  End Try
 End Function

  ''' <summary>
  ''' Resolves the vendor ID and name as VendorSymbolEx does, with no log message, then falls back
  ''' to sOTsymbol when the database lookup returns False.
  ''' </summary>
  Public Function NirvSymbol(ByVal nVendorID As Int32, ByVal sVendorID As String, ByVal sOTsymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nType As ZenveLor.enuSymbolType) As String
  Dim sNativeInfo As String = String.Empty
  Try

   Dim sResult As String = ""

   If Not InitDBInternal() Then
    NirvSymbol = sOTsymbol
    Exit Function
   End If
   If nVendorID < 0 Then
    If sVendorID.Length = 0 Then
     NirvSymbol = sOTsymbol
     Exit Function
    End If
    GetVendorIDAndName(False, sVendorID, nVendorID)
   End If

   If sVendorID.Length = 0 Then
    Call GetVendorIDAndName(True, sVendorID, nVendorID)
   End If

   If Not moVendorDB.NirvSymbol(nVendorID, sVendorID, sOTsymbol, sCountry, sExchange, nType, sResult) Then
    sResult = sOTsymbol
   End If

   NirvSymbol = sResult
  Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
   ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
  End Try
 End Function

 ''' <summary>
 ''' Outputs are cleared first, so callers see empty strings whenever this returns False.
 ''' </summary>
 Public Function ParseForexSymbol(ByVal sOTsymbol As String, ByRef sFirstCurrency As String, ByRef sSecondCurrency As String, ByRef sContributor As String, ByRef sSpot As String) As Boolean
  Dim sNativeInfo As String = String.Empty

  Try
   sFirstCurrency = ""
   sSecondCurrency = ""
   sContributor = ""
   sSpot = ""

   If Not InitDBInternal() Then
    ParseForexSymbol = False
    Exit Function
   End If

   If Not moVendorDB.ParseOTForexSymbol(sOTsymbol, sFirstCurrency, sSecondCurrency, sContributor, sSpot) Then
    ParseForexSymbol = False
    Exit Function
   End If
   ParseForexSymbol = True
  Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
   ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
  End Try
 End Function

 ''' <summary>
 ''' Unlike NirvSymbol, the database result is returned as is, with no fallback to sSymbol.
 ''' </summary>
 Public Function NirvSymbol_Forex(ByVal nVendorID As Int32, ByVal sVendorID As String, ByVal sSymbol As String, ByVal sDefaultContributor As String, ByVal sDefaultContract As String) As String
  Dim sNativeInfo As String = String.Empty
  Try

   Dim sResult As String = sSymbol

   If Not InitDBInternal() Then
    NirvSymbol_Forex = sResult
    Exit Function
   End If
   If nVendorID < 0 Then
    If sVendorID.Length = 0 Then
     NirvSymbol_Forex = sResult
     Exit Function
    End If
    GetVendorIDAndName(False, sVendorID, nVendorID)
   End If

   If sVendorID.Length = 0 Then
    Call GetVendorIDAndName(True, sVendorID, nVendorID)
   End If
   sResult = moVendorDB.NirvSymbol_Forex(nVendorID, sVendorID, sSymbol, sDefaultContributor, sDefaultContract)

   NirvSymbol_Forex = sResult
  Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
   ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
  End Try
 End Function

 ''' <summary>
 ''' Returns the number of entries CVendorDB placed in the arrays, or 0 when no database is
 ''' available.
 ''' </summary>
 Public Function GetForexContributors(ByRef asCode() As String, ByRef asDescription() As String) As Int32
  Dim sNativeInfo As String = String.Empty
  Try
   Dim nCount As Int32 = 0

   If Not InitDBInternal() Then
    GetForexContributors = 0
    Exit Function
   End If

   moVendorDB.GetForexContributors(asCode, asDescription, nCount)
   GetForexContributors = nCount
  Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
   ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
  End Try
 End Function

 ''' <summary>
 ''' Returns the number of entries CVendorDB placed in the arrays, or 0 when no database is
 ''' available.
 ''' </summary>
 Public Function GetForexSpotForwardRateCodes(ByRef asCode() As String, ByRef asDescription() As String) As Int32
  Dim sNativeInfo As String = String.Empty
  Try
   Dim nCount As Int32 = 0

   If Not InitDBInternal() Then
    GetForexSpotForwardRateCodes = 0
    Exit Function
   End If

   moVendorDB.GetForexSpotForwardRateCodes(asCode, asDescription, nCount)
   GetForexSpotForwardRateCodes = nCount
  Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
   ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
  End Try
 End Function

 ''' <summary>
 ''' Creates the shared instance on first use and bumps mnid only then, so repeated calls return the
 ''' same object and count.
 ''' </summary>
 Public Shared Function GetInstance() As CVendorsUtils
  Dim sNativeInfo As String = String.Empty
  Try
   If moInstance Is Nothing Then
    moInstance = New CVendorsUtils
    mnid += 1
   End If
   GetInstance = moInstance
  Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
   ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
  End Try
 End Function

 ''' <summary>
 ''' An instance method returning the same shared object as GetInstance, because COM does not expose
 ''' shared members.
 ''' </summary>
 Public Function GetInstanceVB60() As CVendorsUtils
  Dim sNativeInfo As String = String.Empty
  Try
   If moInstance Is Nothing Then
    moInstance = New CVendorsUtils
    mnid += 1
   End If
   GetInstanceVB60 = moInstance
  Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
   ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
  End Try
 End Function

 ''' <summary>
 ''' With bGetName True the name is filled from the ID, with False the ID from the name; both are
 ''' passed ByRef and updated in place.
 ''' </summary>
 Public Sub GetVendorIDAndName(ByVal bGetName As Boolean, ByRef sVendorID As String, ByRef nVendorID As Int32)
  Dim sNativeInfo As String = String.Empty

  Try
   If Not InitDBInternal() Then
    Exit Sub
   End If

   Call moVendorDB.GetVendorIDAndName(bGetName, sVendorID, nVendorID)

  Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
   ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
  End Try
 End Sub

 ''' <summary>
 ''' Reports only whether a database object exists; it neither opens one nor inspects its contents.
 ''' </summary>
 Public Function IsVendorDBEmpty() As Boolean
  Dim sNativeInfo As String = String.Empty
  Try
   If moVendorDB Is Nothing Then
    IsVendorDBEmpty = True
    Exit Function
   End If
   IsVendorDBEmpty = False

  Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
   ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
  End Try

 End Function

 ''' <summary>
 ''' Lazy opener used by the lookups: True when already open, False when no path was ever opened
 ''' successfully, otherwise reopens msPath.
 ''' </summary>
 Private Function InitDBInternal() As Boolean
  '$we need this init because we don't know what application using the COM
  'object so need to init it if db has not been .

  If mbDBInitialized Then
   InitDBInternal = True
   Exit Function
  End If
  If msPath.Length = 0 Then
   InitDBInternal = False
   Exit Function
  End If

  ' Reads the flag afterwards because InitDatabase reports failure only by leaving mbDBInitialized
  ' False.
  InitDatabase(msPath)
  Return mbDBInitialized
 End Function

 ''' <summary>
 ''' Performs no lazy opening, so the database must already be open; returns False when a filtered
 ''' exception is caught.
 ''' </summary>
 Public Function InsertRecordsIntoSymbolsTranslation(ByVal sSQL As String) As Boolean
  Dim sNativeInfo As String = String.Empty
  Dim bRet As Boolean
  Try

   bRet = moVendorDB.InsertRecordIntoSymbolsTranslationTable(sSQL)
  Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
   ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
  End Try
  Return bRet
 End Function

 ''' <summary>
 ''' Performs no lazy opening; on failure asNirvSymbols is set to Nothing and False is returned.
 ''' </summary>
 Public Function GetDalrizaSymbolFromTranslation(ByVal nVendorID As Int32, _
                                  ByVal sVendorSymbolBase As String, _
                                           ByVal nSymbolType As ZenveLor.enuSymbolType, _
                                           ByRef asNirvSymbols() As String) As Boolean

  Dim sNativeInfo As String = String.Empty
  Try

   Dim bRet As Boolean

   ' For this vendor, any "/" in the symbol removes its first character, e.g. "/ESZ" becomes
   ' "ESZ".
   If nVendorID = enuVendorID.enuVendorIQfeed Then
    If sVendorSymbolBase.IndexOf("/") >= 0 Then
     sVendorSymbolBase = sVendorSymbolBase.Substring(1)
    End If
   End If
   moVendorDB.GetDalrizaSpecificSymbolFromTranslation(nVendorID, sVendorSymbolBase, nSymbolType, asNirvSymbols, bRet)

   If Not bRet Then
    asNirvSymbols = Nothing
    GetDalrizaSymbolFromTranslation = False
    Exit Function
   Else
    Dim i As Int32
    ' Cuts each result at its first underscore, e.g. "EURUSD_X" becomes "EURUSD"; entries without
    ' one are kept unchanged.
    For i = 0 To asNirvSymbols.Length - 1
     If asNirvSymbols(i).IndexOf("_") >= 0 Then
      asNirvSymbols(i) = asNirvSymbols(i).Substring(0, asNirvSymbols(i).IndexOf("_"))
     End If
    Next
    GetDalrizaSymbolFromTranslation = True
   End If
  Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
   ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
  End Try
 End Function

End Class
