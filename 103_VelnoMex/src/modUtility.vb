' Shared constants, module-level handles and general helpers used across the assembly. The error
' routines forward to ZenveLor.modOTError, country lookups rebuild a pair of parallel code and
' name arrays on every call, and the date helpers step around weekends and convert between local
' and Eastern time through one shared TimeZoneInfo. The bar helpers copy between an array of
' TypeBarInfo and parallel per-field arrays, and binary-search either form by date. Every public
' routine runs its body inside the same filtered Try, so when FilterNativeException accepts an
' exception it is logged rather than rethrown, and a function then returns its type's default (0,
' False, Nothing or #1/1/0001#).
Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports System.Drawing
Imports ZenveLor
Imports System.Diagnostics

Public Module modUtility
    '************************************************************************************************
    'Constants
    '************************************************************************************************

    ' Predefined List IDs
    Public Const STATIC_SYMBOLS_LIST_ID As String = "0"
    ''' <summary>
    ''' The predefined list IDs are strings rather than integers, so any code comparing against them
    ''' compares text; the three values used here are "0", "1" and "2".
    ''' </summary>
    Public Const ALL_ANALYZED_LIST_ID As String = "1"
    Public Const POSITIONS_LIST_ID As String = "2"

    ''' <summary>
    ''' Held as a string in the form of a COM ProgID, so it can be passed wherever a ProgID is
    ''' accepted without further conversion.
    ''' </summary>
    Public Const PROGID_AIQDOCUMENT As String = "aiqsdk.document"

    'Format IDs, file variables and string constants
    Public Const OMNI_DATA_ID As Integer = 1010
    ''' <summary>
    ''' Each of the first four data sources is described by three constants that belong together: a
    ''' numeric ID, a display string and a one-letter format code. The four format letters and the
    ''' two below are all different, so a single character is enough to tell the formats apart.
    ''' </summary>
    Public Const OMNI_DATA As String = "OMNIDATA"
    Public Const OMNI_DATA_FORMAT As String = "B"
    Public Const WORDEN_DATA_ID As Integer = 1001
    Public Const WORDEN_DATA As String = "TC2000 V4"
    Public Const WORDEN_DATA_FORMAT As String = "W"
    Public Const AIQ_DATA_ID As Integer = 1002
    Public Const AIQ_DATA As String = "AIQ 32"
    Public Const AIQ_DATA_FORMAT As String = "A"
    Public Const CSV_DATA_ID As Integer = 1003
    Public Const CSV_DATA As String = "CSV"
    Public Const CSV_DATA_FORMAT As String = "V"
    ''' <summary>
    ''' These two format letters have no matching numeric ID or display-string constant in this
    ''' module, unlike the four sources above.
    ''' </summary>
    Public Const METASTOCK_DATA_FORMAT As String = "M"
    Public Const CSI_DATA_FORMAT As String = "C"

    '************************************************************************************************
    'Public variables 
    '************************************************************************************************

    Friend moDBEngine As DAO.DBEngine = New DAO.DBEngine
    ''' <summary>
    ''' The results database and the condition manager come in two pairs, a plain pair and a DSS
    ''' pair held in separate fields. Nothing in this module assigns any of the four, so the
    ''' accessors further down return Nothing until other code in the assembly sets them.
    ''' </summary>
    Friend moDBResults As DAO.Database
    Friend moDBResultsDSS As DAO.Database ' Only for DSS use!
    Friend moConditionsMgr As ZenveLor.CConditionManager
    Friend moConditionsMgrDSS As ZenveLor.CConditionManager ' Only for DSS use!

    ''' <summary>
    ''' The date constants are ordered DATE_INVALID &lt; MIN_DATE &lt; DATE_EARLIEST, which matters
    ''' to any code that uses one of them as a lower bound for another.
    ''' </summary>
    Public Const MIN_DATE As Date = #1/1/1900#
    ''' <summary>
    ''' #1/1/0001# equals Date.MinValue, the value every Date variable, field and function result
    ''' holds before it is assigned. An unset Date therefore tests equal to DATE_INVALID, and so
    ''' does the result of any Date function here whose exception was caught and logged.
    ''' </summary>
    Public Const DATE_INVALID As Date = #1/1/0001# 'Do not change this as many developers rely on it.
    ''' <summary>
    ''' Falls one day after the first day of 1970, which keeps it after both MIN_DATE and
    ''' DATE_INVALID.
    ''' </summary>
    Public Const DATE_EARLIEST As Date = #1/2/1970#

    ''' <summary>
    ''' FindSystemTimeZoneById throws TimeZoneNotFoundException if the zone is not registered
    ''' on the machine. That failure surfaces as a type-initialization error on first use of this
    ''' module. The zone covers both standard and daylight time; Unix names it America/New_York,
    ''' Windows "Eastern Standard Time".
    ''' </summary>
    Friend moEasternTimeZone As TimeZoneInfo = TimeZoneInfo.FindSystemTimeZoneById(If(Environment.OSVersion.Platform = PlatformID.Unix, "America/New_York", "Eastern Standard Time"))

    'This is a variable that DSS uses to stop spamming multiple notifications 
    ' in the event log when a symbol fails to download price data.
    ' Note: This must be unsynchronized to speed up DSS.
    Friend gcolDownloadFailures As New Dictionary(Of String, DateTime)(StringComparer.CurrentCultureIgnoreCase)

    ''' <summary>
    ''' Sets up error handling first and tracing second. The path and log file name go to
    ''' ZenveLor.modOTError.InitError, then two new CTracing objects are created and each is pointed
    ''' at its own text file under AppPath. If any step throws and the filter accepts it, the
    ''' remaining steps are skipped and the failure is only logged; the Sub gives the caller no sign
    ''' of this.
    ''' </summary>
    Public Sub InitError(ByVal sPath As String, ByVal sLogFileName As String)
        ' e starts empty and is handed to FilterNativeException in the catch filter. Whatever it
        ' holds afterwards is appended to the logged stack trace under the native-exception
        ' heading. Every routine in this module repeats this pattern.
        Dim e As String = String.Empty
        Try

            ' Runs before the tracing objects are created. A failure in either InitializeTracing
            ' call therefore reaches LogError after ZenveLor's error state has already been
            ' initialised.
            ZenveLor.modOTError.InitError(sPath, sLogFileName)

            'Initialize the real time tracing file
            goRTTracing = New CTracing()
            ' A new CTracing object replaces whatever goRTTracing held before, so calling
            ' InitError a second time creates fresh tracing objects instead of reusing the earlier
            ' ones. The file path is AppPath joined to the file name with a backslash.
            goRTTracing.InitializeTracing("RealTimeTracing", "Real Time Tracing", AppPath & "\RealTimeTracing.txt")

            'Initialize the options data tracing file
            goOptionsDataTracing = New CTracing()
            ' Same pattern as the real-time tracing object, with its own name, label and file, so
            ' the two traces are written to separate files.
            goOptionsDataTracing.InitializeTracing("OptionsDataTracing", "Options Data Tracing", AppPath & "\OptionsDataTracing.txt")

        Catch exc As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), e)
            ' Err.Number and Err.Description describe the caught exception, because Visual Basic
            ' sets the Err object when it enters the Catch block. The stack trace, the native
            ' information collected in e and a final False argument are passed to LogError
            ' together.
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & e, False)
        End Try
    End Sub

    ''' <summary>
    ''' Reports whatever ZenveLor.modOTError.ErrorOccurred returns. If that call throws and the
    ''' exception is logged, bResult keeps its initial False, so the caller sees "no error".
    ''' </summary>
    Public Function ErrorOccurred() As Boolean
        Dim e As String = String.Empty
        Dim bResult As Boolean
        Try

            bResult = ZenveLor.modOTError.ErrorOccurred()

        Catch exc As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), e)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & e, False)
        End Try
        ' The Return sits after End Try, so it runs on both the normal and the caught path and
        ' yields False on the caught one.
        Return bResult
    End Function

    ''' <summary>
    ''' Forwards to ZenveLor.modOTError.ResetError. A failure inside that call is logged here and
    ''' not passed on to the caller.
    ''' </summary>
    Public Sub ResetError()
        Dim e As String = String.Empty
        Try

            ZenveLor.modOTError.ResetError()

        Catch exc As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), e)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & e, False)
        End Try
    End Sub

    ''' <summary>
    ''' Always raises an error. The number is -1 when bErrorHasBeenSolved is True and -2 when it is
    ''' False, and the source string and message are fixed. Because the raise happens inside the
    ''' Try, the error goes through the same filter and LogError path as a real failure would.
    ''' </summary>
    Public Sub TestErrorHandling(ByVal bErrorHasBeenSolved As Boolean)
        Dim e As String = String.Empty
        Try

            ' IIf returns Object; Option Strict Off lets it convert implicitly to the Integer that
            ' Err.Raise expects.
            Err.Raise(IIf(bErrorHasBeenSolved, -1, -2), "CVotingEngineLib.TestErrorHandling", "Testing error handling")

        Catch exc As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), e)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & e, False)
        End Try
    End Sub

    ''' <summary>
    ''' Passes the exception type name on to ZenveLor.modOTError.AddFilterException. The overload
    ''' below adds an error number, and both overloads log and swallow any failure in the same way.
    ''' </summary>
    Public Sub AddFilterException(ByVal sExceptionTypeName As String)

        Dim e As String = String.Empty
        Try

            ZenveLor.modOTError.AddFilterException(sExceptionTypeName)

        Catch exc As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), e)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & e, False)
        End Try
    End Sub

    ''' <summary>
    ''' Same as the single-argument overload, except that nErrorNr is forwarded as well, so the
    ''' registration can be tied to one error number.
    ''' </summary>
    Public Sub AddFilterException(ByVal sExceptionTypeName As String, ByVal nErrorNr As Integer)
        Dim e As String = String.Empty
        Try

            ZenveLor.modOTError.AddFilterException(sExceptionTypeName, nErrorNr)
        Catch exc As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), e)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & e, False)
        End Try
    End Sub

    '***************************************************************************
    'Data Manager Functions
    '***************************************************************************

    <CLSCompliant(False)>
    Public Function goDBEngine() As DAO.DBEngine
        ' Each accessor in this group only reads a module field, but still follows the same catch
        ' pattern as the rest of the module.
        Dim e As String = String.Empty
        Try
            ' Returns the Friend field as it stands: the engine created with the module, or the
            ' one CUtility.SetDBEngine handed in.
            goDBEngine = moDBEngine

        Catch exc As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), e)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & e, False)
        End Try
    End Function

    ''' <summary>
    ''' Marked as not CLS-compliant, like each of the other accessors here that returns a DAO or
    ''' ZenveLor type.
    ''' </summary>
    <CLSCompliant(False)>
    Public Function goDBResults() As DAO.Database
        Dim e As String = String.Empty
        Try
            ' Returns the plain results database. It is Nothing until something in the assembly
            ' assigns moDBResults.
            goDBResults = moDBResults

        Catch exc As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), e)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & e, False)
        End Try
    End Function

    <CLSCompliant(False)>
    Public Function goConditionsMgr() As ZenveLor.CConditionManager
        Dim e As String = String.Empty
        Try
            ' Returns the plain condition manager, which is Nothing until moConditionsMgr is
            ' assigned.
            goConditionsMgr = moConditionsMgr

        Catch exc As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), e)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & e, False)
        End Try
    End Function

    <CLSCompliant(False)>
    Public Function goDBResultsDSS() As DAO.Database
        Dim e As String = String.Empty
        Try
            ' Reads the separate DSS field. The plain and DSS accessors share a database object
            ' only if the same object has been assigned to both fields.
            goDBResultsDSS = moDBResultsDSS

        Catch exc As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), e)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & e, False)
        End Try
    End Function

    <CLSCompliant(False)>
    Public Function goConditionsMgrDSS() As ZenveLor.CConditionManager
        Dim e As String = String.Empty
        Try
            ' Reads the DSS condition manager field, which is kept apart from moConditionsMgr in
            ' the same way.
            goConditionsMgrDSS = moConditionsMgrDSS

        Catch exc As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), e)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & e, False)
        End Try
    End Function

    ''' <summary>
    ''' Maps a two-letter code to its country name by linear search through the table that
    ''' FillCountryCodeArrays builds. A code that passes the length check but is not in the table
    ''' gets the name stored under "ZZ". A code that fails the length check gets its own text back.
    ''' </summary>
    Public Function ConvertISOCountryCodeToName(ByVal sCountryCode As String) As String
        Dim e As String = String.Empty
        Dim nIndex As Integer
        Dim nArraySize As Integer
        Dim asCountries() As String
        Dim asCountryCodes() As String
        Try
            ' Nothing and an all-blank string both give a trimmed length of 0, so they take the
            ' invalid-code branch just as "USA" (length 3) does.
            If Len(Trim(sCountryCode)) <> 2 Then
                ' The return value is set before the raise. If the filter catches the raised error
                ' and logs it, the caller receives its own input text back instead of a name.
                ConvertISOCountryCodeToName = sCountryCode
                Err.Raise(-1, "modUtility.ConvertISOCountryCode", TL("Invalid country code: %1", sCountryCode))
                Exit Function
            End If
            ' Get code arrays
            nArraySize = FillCountryCodeArrays(asCountryCodes, asCountries)
            ' StrComp with CompareMethod.Text ignores case, so "us" matches the "US" entry. The
            ' first matching entry wins.
            For nIndex = 0 To nArraySize - 1
                If StrComp(sCountryCode, asCountryCodes(nIndex), CompareMethod.Text) = 0 Then
                    ConvertISOCountryCodeToName = asCountries(nIndex)
                    Exit Function
                End If
            Next nIndex
            ' A recursive call with "ZZ" passes the length check and finds the "ZZ" entry, so an
            ' unknown code such as "QQ" returns whatever TL("other") produced. The arrays are
            ' rebuilt a second time for that call.
            ConvertISOCountryCodeToName = ConvertISOCountryCodeToName("ZZ")

        Catch exc As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), e)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & e, False)
        End Try
    End Function

    ''' <summary>
    ''' The reverse lookup: it finds the first entry whose name matches sCountry, ignoring case, and
    ''' returns that entry's code.
    ''' </summary>
    Public Function ConvertCountryToISOCountryCode(ByVal sCountry As String) As String
        Dim e As String = String.Empty
        Dim nIndex As Integer
        Dim nArraySize As Integer
        Dim asCountries() As String
        Dim asCountryCodes() As String
        Try
            ' Get code arrays
            nArraySize = FillCountryCodeArrays(asCountryCodes, asCountries)
            For nIndex = 0 To nArraySize - 1
                ' For entries built with TL, the comparison is against TL's result, not the
                ' literal written in the table. A name matches only if it equals the text TL
                ' returned while these arrays were being built.
                If StrComp(sCountry, asCountries(nIndex), CompareMethod.Text) = 0 Then
                    ConvertCountryToISOCountryCode = asCountryCodes(nIndex)
                    Exit Function
                End If
            Next nIndex
            ' A name that matches no entry, for example "Atlantis", yields the code "ZZ" directly,
            ' without another pass over the table.
            ConvertCountryToISOCountryCode = "ZZ"

        Catch exc As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), e)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & e, False)
        End Try
    End Function

    ''' <summary>
    ''' Builds two parallel arrays in which index i of asCountryCode and index i of asCountry always
    ''' describe the same entry. Both ByRef arguments are replaced with new arrays, and the return
    ''' value is the number of entries, which equals the final length of each array.
    ''' </summary>
    Private Function FillCountryCodeArrays(ByRef asCountryCode() As String, ByRef asCountry() As String) As Integer
        'This function fill the ISO Country codes and
        'corresponding text arrays into the passed references and returns the array size
        ReDim asCountryCode(300)
        ' A ReDim with upper bound 300 gives 301 slots in each array. The table has to stay within
        ' that many entries, or an assignment runs past the end before the trim below is reached.
        ReDim asCountry(300)
        ' nIndex starts at 0, the Integer default, so the first entry lands in slot 0.
        Dim nIndex As Integer
        ' Each entry follows the same three steps: write the code, write the name at the same
        ' index, then move on. Dropping the increment from one entry would make the next entry
        ' overwrite it.
        asCountryCode(nIndex) = "AF"
        asCountry(nIndex) = "AFGHANISTAN"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "AL"
        asCountry(nIndex) = "ALBANIA"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "DZ"
        asCountry(nIndex) = "ALGERIA"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "AS"
        asCountry(nIndex) = "AMERICAN SAMOA"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "AD"
        asCountry(nIndex) = "ANDORRA"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "AO"
        asCountry(nIndex) = "ANGOLA"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "AI"
        asCountry(nIndex) = "ANGUILLA"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "AQ"
        asCountry(nIndex) = "ANTARCTICA"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "AG"
        asCountry(nIndex) = "ANTIGUA AND BARBUDA"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "AR"
        asCountry(nIndex) = "ARGENTINA"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "AM"
        asCountry(nIndex) = "ARMENIA"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "AW"
        asCountry(nIndex) = "ARUBA"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "AU"
        ' Only some names pass through TL; the rest are fixed uppercase English text. Both lookups
        ' compare against whatever each array slot holds at the time.
        asCountry(nIndex) = TL("AUSTRALIA")
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "AT"
        asCountry(nIndex) = TL("AUSTRIA")
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "AZ"
        asCountry(nIndex) = "AZERBAIJAN"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "BS"
        asCountry(nIndex) = "BAHAMAS"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "BH"
        asCountry(nIndex) = "BAHRAIN"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "BD"
        asCountry(nIndex) = "BANGLADESH"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "BB"
        asCountry(nIndex) = "BARBADOS"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "BY"
        asCountry(nIndex) = "BELARUS"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "BE"
        asCountry(nIndex) = TL("BELGIUM")
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "BZ"
        asCountry(nIndex) = "BELIZE"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "BJ"
        asCountry(nIndex) = "BENIN"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "BM"
        asCountry(nIndex) = "BERMUDA"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "BT"
        asCountry(nIndex) = "BHUTAN"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "BO"
        asCountry(nIndex) = "BOLIVIA"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "BA"
        asCountry(nIndex) = "BOSNIA AND HERZEGOWINA"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "BW"
        asCountry(nIndex) = "BOTSWANA"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "BV"
        asCountry(nIndex) = "BOUVET ISLAND"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "BR"
        asCountry(nIndex) = "BRAZIL"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "IO"
        asCountry(nIndex) = "BRITISH INDIAN OCEAN TERRITORY"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "BN"
        asCountry(nIndex) = "BRUNEI DARUSSALAM"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "BG"
        asCountry(nIndex) = "BULGARIA"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "BF"
        asCountry(nIndex) = "BURKINA FASO"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "BI"
        asCountry(nIndex) = "BURUNDI"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "KH"
        asCountry(nIndex) = "CAMBODIA"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "CM"
        asCountry(nIndex) = "CAMEROON"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "CA"
        asCountry(nIndex) = TL("CANADA")
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "CV"
        asCountry(nIndex) = "CAPE VERDE"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "KY"
        asCountry(nIndex) = "CAYMAN ISLANDS"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "CF"
        asCountry(nIndex) = "CENTRAL AFRICAN REPUBLIC"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "TD"
        asCountry(nIndex) = "CHAD"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "CL"
        asCountry(nIndex) = "CHILE"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "CN"
        asCountry(nIndex) = TL("CHINA")
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "CX"
        asCountry(nIndex) = "CHRISTMAS ISLAND"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "CC"
        asCountry(nIndex) = "COCOS (KEELING) ISLANDS"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "CO"
        asCountry(nIndex) = "COLOMBIA"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "KM"
        asCountry(nIndex) = "COMOROS"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "CG"
        asCountry(nIndex) = "CONGO"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "CD"
        asCountry(nIndex) = "CONGO, THE DEMOCRATIC REPUBLIC OF THE"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "CK"
        asCountry(nIndex) = "COOK ISLANDS"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "CR"
        asCountry(nIndex) = "COSTA RICA"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "CI"
        asCountry(nIndex) = "COTE D'IVOIRE"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "HR"
        asCountry(nIndex) = "CROATIA (local name: Hrvatska)"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "CU"
        asCountry(nIndex) = "CUBA"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "CY"
        asCountry(nIndex) = "CYPRUS"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "CZ"
        asCountry(nIndex) = "CZECH REPUBLIC"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "DK"
        asCountry(nIndex) = TL("DENMARK")
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "DJ"
        asCountry(nIndex) = "DJIBOUTI"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "DM"
        asCountry(nIndex) = "DOMINICA"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "DO"
        asCountry(nIndex) = "DOMINICAN REPUBLIC"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "TP"
        asCountry(nIndex) = "EAST TIMOR"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "EC"
        asCountry(nIndex) = "ECUADOR"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "EG"
        asCountry(nIndex) = "EGYPT"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "SV"
        asCountry(nIndex) = "EL SALVADOR"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "GQ"
        asCountry(nIndex) = "EQUATORIAL GUINEA"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "ER"
        asCountry(nIndex) = "ERITREA"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "EE"
        asCountry(nIndex) = "ESTONIA"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "ET"
        asCountry(nIndex) = "ETHIOPIA"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "FK"
        asCountry(nIndex) = "FALKLAND ISLANDS (MALVINAS)"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "FO"
        asCountry(nIndex) = "FAROE ISLANDS"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "FJ"
        asCountry(nIndex) = "FIJI"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "FI"
        asCountry(nIndex) = TL("FINLAND")
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "FR"
        asCountry(nIndex) = TL("FRANCE")
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "FX"
        asCountry(nIndex) = "FRANCE, METROPOLITAN"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "GF"
        asCountry(nIndex) = "FRENCH GUIANA"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "PF"
        asCountry(nIndex) = "FRENCH POLYNESIA"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "TF"
        asCountry(nIndex) = "FRENCH SOUTHERN TERRITORIES"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "GA"
        asCountry(nIndex) = "GABON"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "GM"
        asCountry(nIndex) = "GAMBIA"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "GE"
        asCountry(nIndex) = "GEORGIA"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "DE"
        asCountry(nIndex) = TL("GERMANY")
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "GH"
        asCountry(nIndex) = "GHANA"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "GI"
        asCountry(nIndex) = "GIBRALTAR"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "GR"
        asCountry(nIndex) = TL("GREECE")
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "GL"
        asCountry(nIndex) = TL("GREENLAND")
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "GD"
        asCountry(nIndex) = TL("GRENADA")
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "GP"
        asCountry(nIndex) = "GUADELOUPE"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "GU"
        asCountry(nIndex) = "GUAM"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "GT"
        asCountry(nIndex) = "GUATEMALA"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "GN"
        asCountry(nIndex) = "GUINEA"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "GW"
        asCountry(nIndex) = "GUINEA-BISSAU"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "GY"
        asCountry(nIndex) = "GUYANA"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "HT"
        asCountry(nIndex) = "HAITI"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "HM"
        asCountry(nIndex) = "HEARD AND MC DONALD ISLANDS"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "VA"
        asCountry(nIndex) = "HOLY SEE (VATICAN CITY STATE)"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "HN"
        asCountry(nIndex) = "HONDURAS"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "HK"
        asCountry(nIndex) = TL("HONG KONG")
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "HU"
        asCountry(nIndex) = TL("HUNGARY")
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "IS"
        asCountry(nIndex) = TL("ICELAND")
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "IN"
        asCountry(nIndex) = "INDIA"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "ID"
        asCountry(nIndex) = "INDONESIA"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "IR"
        asCountry(nIndex) = "IRAN (ISLAMIC REPUBLIC OF)"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "IQ"
        asCountry(nIndex) = "IRAQ"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "IE"
        asCountry(nIndex) = TL("IRELAND")
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "IL"
        asCountry(nIndex) = TL("ISRAEL")
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "IT"
        asCountry(nIndex) = TL("ITALY")
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "JM"
        asCountry(nIndex) = "JAMAICA"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "JP"
        asCountry(nIndex) = TL("JAPAN")
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "JO"
        asCountry(nIndex) = "JORDAN"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "KZ"
        asCountry(nIndex) = "KAZAKHSTAN"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "KE"
        asCountry(nIndex) = "KENYA"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "KI"
        asCountry(nIndex) = "KIRIBATI"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "KP"
        asCountry(nIndex) = "KOREA, DEMOCRATIC PEOPLE'S REPUBLIC OF"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "KR"
        asCountry(nIndex) = "KOREA, REPUBLIC OF"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "KW"
        asCountry(nIndex) = TL("KUWAIT")
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "KG"
        asCountry(nIndex) = "KYRGYZSTAN"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "LA"
        asCountry(nIndex) = "LAO PEOPLE'S DEMOCRATIC REPUBLIC"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "LV"
        asCountry(nIndex) = "LATVIA"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "LB"
        asCountry(nIndex) = "LEBANON"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "LS"
        asCountry(nIndex) = "LESOTHO"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "LR"
        asCountry(nIndex) = "LIBERIA"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "LY"
        asCountry(nIndex) = "LIBYAN ARAB JAMAHIRIYA"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "LI"
        asCountry(nIndex) = TL("LIECHTENSTEIN")
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "LT"
        asCountry(nIndex) = "LITHUANIA"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "LU"
        asCountry(nIndex) = TL("LUXEMBOURG")
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "MO"
        asCountry(nIndex) = "MACAU"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "MK"
        asCountry(nIndex) = "MACEDONIA, THE FORMER YUGOSLAV REPUBLIC OF"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "MG"
        asCountry(nIndex) = "MADAGASCAR"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "MW"
        asCountry(nIndex) = "MALAWI"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "MY"
        asCountry(nIndex) = "MALAYSIA"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "MV"
        asCountry(nIndex) = "MALDIVES"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "ML"
        asCountry(nIndex) = "MALI"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "MT"
        asCountry(nIndex) = "MALTA"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "MH"
        asCountry(nIndex) = "MARSHALL ISLANDS"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "MQ"
        asCountry(nIndex) = "MARTINIQUE"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "MR"
        asCountry(nIndex) = "MAURITANIA"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "MU"
        asCountry(nIndex) = "MAURITIUS"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "YT"
        asCountry(nIndex) = "MAYOTTE"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "MX"
        asCountry(nIndex) = TL("MEXICO")
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "FM"
        asCountry(nIndex) = "MICRONESIA, FEDERATED STATES OF"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "MD"
        asCountry(nIndex) = "MOLDOVA, REPUBLIC OF"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "MC"
        asCountry(nIndex) = "MONACO"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "MN"
        asCountry(nIndex) = "MONGOLIA"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "MS"
        asCountry(nIndex) = "MONTSERRAT"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "MA"
        asCountry(nIndex) = "MOROCCO"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "MZ"
        asCountry(nIndex) = "MOZAMBIQUE"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "MM"
        asCountry(nIndex) = "MYANMAR"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "NA"
        asCountry(nIndex) = "NAMIBIA"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "NR"
        asCountry(nIndex) = "NAURU"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "NP"
        asCountry(nIndex) = "NEPAL"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "NL"
        asCountry(nIndex) = TL("NETHERLANDS")
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "AN"
        asCountry(nIndex) = "NETHERLANDS ANTILLES"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "NC"
        asCountry(nIndex) = "NEW CALEDONIA"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "NZ"
        asCountry(nIndex) = TL("NEW ZEALAND")
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "NI"
        asCountry(nIndex) = "NICARAGUA"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "NE"
        asCountry(nIndex) = "NIGER"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "NG"
        asCountry(nIndex) = "NIGERIA"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "NU"
        asCountry(nIndex) = "NIUE"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "NF"
        asCountry(nIndex) = "NORFOLK ISLAND"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "MP"
        asCountry(nIndex) = "NORTHERN MARIANA ISLANDS"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "NO"
        asCountry(nIndex) = TL("NORWAY")
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "OM"
        asCountry(nIndex) = "OMAN"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "PK"
        asCountry(nIndex) = "PAKISTAN"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "PW"
        asCountry(nIndex) = "PALAU"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "PS"
        asCountry(nIndex) = "PALESTINIAN TERRITORY, OCCUPIED"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "PA"
        asCountry(nIndex) = "PANAMA"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "PG"
        asCountry(nIndex) = "PAPUA NEW GUINEA"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "PY"
        asCountry(nIndex) = "PARAGUAY"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "PE"
        asCountry(nIndex) = "PERU"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "PH"
        asCountry(nIndex) = "PHILIPPINES"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "PN"
        asCountry(nIndex) = "PITCAIRN"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "PL"
        asCountry(nIndex) = "POLAND"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "PT"
        asCountry(nIndex) = TL("PORTUGAL")
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "PR"
        asCountry(nIndex) = "PUERTO RICO"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "QA"
        asCountry(nIndex) = TL("QATAR")
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "RE"
        asCountry(nIndex) = "REUNION"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "RO"
        asCountry(nIndex) = TL("ROMANIA")
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "RU"
        asCountry(nIndex) = TL("RUSSIAN FEDERATION")
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "RW"
        asCountry(nIndex) = "RWANDA"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "KN"
        asCountry(nIndex) = "SAINT KITTS AND NEVIS"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "LC"
        asCountry(nIndex) = "SAINT LUCIA"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "VC"
        asCountry(nIndex) = "SAINT VINCENT AND THE GRENADINES"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "WS"
        asCountry(nIndex) = "SAMOA"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "SM"
        asCountry(nIndex) = "SAN MARINO"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "ST"
        asCountry(nIndex) = "SAO TOME AND PRINCIPE"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "SA"
        asCountry(nIndex) = TL("SAUDI ARABIA")
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "SN"
        asCountry(nIndex) = "SENEGAL"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "SC"
        asCountry(nIndex) = "SEYCHELLES"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "SL"
        asCountry(nIndex) = "SIERRA LEONE"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "SG"
        asCountry(nIndex) = TL("SINGAPORE")
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "SK"
        asCountry(nIndex) = "SLOVAKIA (Slovak Republic)"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "SI"
        asCountry(nIndex) = "SLOVENIA"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "SB"
        asCountry(nIndex) = "SOLOMON ISLANDS"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "SO"
        asCountry(nIndex) = "SOMALIA"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "ZA"
        asCountry(nIndex) = TL("SOUTH AFRICA")
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "GS"
        asCountry(nIndex) = "SOUTH GEORGIA AND THE SOUTH SANDWICH ISLANDS"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "ES"
        asCountry(nIndex) = TL("SPAIN")
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "LK"
        asCountry(nIndex) = "SRI LANKA"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "SH"
        asCountry(nIndex) = "ST. HELENA"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "PM"
        asCountry(nIndex) = "ST. PIERRE AND MIQUELON"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "SD"
        asCountry(nIndex) = "SUDAN"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "SR"
        asCountry(nIndex) = "SURINAME"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "SJ"
        asCountry(nIndex) = "SVALBARD AND JAN MAYEN ISLANDS"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "SZ"
        asCountry(nIndex) = "SWAZILAND"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "SE"
        asCountry(nIndex) = TL("SWEDEN")
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "CH"
        asCountry(nIndex) = TL("SWITZERLAND")
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "SY"
        asCountry(nIndex) = "SYRIAN ARAB REPUBLIC"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "TW"
        asCountry(nIndex) = "TAIWAN, PROVINCE OF CHINA"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "TJ"
        asCountry(nIndex) = "TAJIKISTAN"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "TZ"
        asCountry(nIndex) = "TANZANIA, UNITED REPUBLIC OF"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "TH"
        asCountry(nIndex) = "THAILAND"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "TG"
        asCountry(nIndex) = "TOGO"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "TK"
        asCountry(nIndex) = "TOKELAU"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "TO"
        asCountry(nIndex) = "TONGA"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "TT"
        asCountry(nIndex) = "TRINIDAD AND TOBAGO"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "TN"
        asCountry(nIndex) = "TUNISIA"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "TR"
        asCountry(nIndex) = "TURKEY"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "TM"
        asCountry(nIndex) = "TURKMENISTAN"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "TC"
        asCountry(nIndex) = "TURKS AND CAICOS ISLANDS"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "TV"
        asCountry(nIndex) = "TUVALU"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "UG"
        asCountry(nIndex) = "UGANDA"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "UA"
        asCountry(nIndex) = "UKRAINE"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "AE"
        asCountry(nIndex) = TL("UNITED ARAB EMIRATES")
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "GB"
        asCountry(nIndex) = TL("UNITED KINGDOM")
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "US"
        asCountry(nIndex) = TL("UNITED STATES")
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "UM"
        asCountry(nIndex) = "UNITED STATES MINOR OUTLYING ISLANDS"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "UY"
        asCountry(nIndex) = "URUGUAY"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "UZ"
        asCountry(nIndex) = "UZBEKISTAN"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "VU"
        asCountry(nIndex) = "VANUATU"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "VE"
        asCountry(nIndex) = "VENEZUELA"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "VN"
        asCountry(nIndex) = "VIETNAM"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "VG"
        asCountry(nIndex) = "VIRGIN ISLANDS (BRITISH)"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "VI"
        asCountry(nIndex) = "VIRGIN ISLANDS (U.S.)"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "WF"
        asCountry(nIndex) = "WALLIS AND FUTUNA ISLANDS"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "EH"
        asCountry(nIndex) = "WESTERN SAHARA"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "YE"
        asCountry(nIndex) = "YEMEN"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "YU"
        asCountry(nIndex) = "YUGOSLAVIA"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "ZM"
        asCountry(nIndex) = "ZAMBIA"
        nIndex = nIndex + 1

        asCountryCode(nIndex) = "ZW"
        asCountry(nIndex) = "ZIMBABWE"
        nIndex = nIndex + 1

        ' Both conversion functions fall back to this entry. The code-to-name search reaches it
        ' through its recursive call, and the name-to-code search returns "ZZ" itself.
        asCountryCode(nIndex) = "ZZ"
        asCountry(nIndex) = TL("other")
        nIndex = nIndex + 1

        ' The final entry. Both searches scan from index 0, so any code or name that also appeared
        ' earlier in the table would match that earlier entry first.
        asCountryCode(nIndex) = "??"
        asCountry(nIndex) = TL("Any")
        nIndex = nIndex + 1
        ' Shrinks each array to exactly nIndex entries while keeping their contents, so the unused
        ' slots out of the 301 are dropped.
        ReDim Preserve asCountryCode(nIndex - 1)
        ReDim Preserve asCountry(nIndex - 1)

        ' Each entry advanced nIndex by one after being written, so nIndex now equals the number
        ' of entries and the length of both arrays.
        FillCountryCodeArrays = nIndex
    End Function

    '**************************************************************************
    'Date Functions
    '**************************************************************************
    Public Function CompareDates(ByVal dDate1 As Date, ByVal dDate2 As Date) As Integer
        Dim e As String = String.Empty
        ' Purpose   :   Compares 2 dates, ignoring all millisecond information.
        ' Returns   :   0   : If both dates are the same date.
        '               > 0 : If the 1st date is the later date
        '               < 0 : If the 1st date is the earlier date
        Try
            ' The new DateTime is built from fields down to the second, so everything below one
            ' second is discarded. For example, 10:00:00.900 and 10:00:00.100 on the same day both
            ' become 10:00:00 and compare as 0.
            dDate1 = New DateTime(dDate1.Year, dDate1.Month, dDate1.Day, dDate1.Hour, dDate1.Minute, dDate1.Second)
            dDate2 = New DateTime(dDate2.Year, dDate2.Month, dDate2.Day, dDate2.Hour, dDate2.Minute, dDate2.Second)
            ' DateTime.CompareTo returns -1, 0 or 1 and compares ticks only. The rebuilt values
            ' carry no time-zone kind, so a UTC value and a local value are compared by their
            ' clock readings alone.
            CompareDates = dDate1.CompareTo(dDate2)
        Catch exc As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), e)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & e, False)
        End Try
    End Function

    '***************************************************************************
    'Bar Data Functions
    '**************************************************************************
    Public Sub ConvertBarsInfoToArrays(ByVal atBars() As TypeBarInfo, ByVal nNumBars As Integer, ByRef adDate() As Date, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afOpenInt() As Single)
        ' Copies the first nNumBars bars into seven parallel arrays, one per field. Each output
        ' array is reallocated only when it is Nothing or has a different length, so arrays the
        ' caller already sized to nNumBars are reused. A fresh ReDim without Preserve starts the
        ' array zeroed.
        Dim e As String = String.Empty
        Dim nIndex As Integer
        Try
            ' Initialize arrays if necessary
            If (adDate Is Nothing OrElse adDate.Length <> nNumBars) Then ReDim adDate(nNumBars - 1)
            ' With nNumBars = 0, ReDim with upper bound -1 yields an empty array and the copy loop
            ' below does not run.
            If (afOpen Is Nothing OrElse afOpen.Length <> nNumBars) Then ReDim afOpen(nNumBars - 1)
            If (afHigh Is Nothing OrElse afHigh.Length <> nNumBars) Then ReDim afHigh(nNumBars - 1)
            If (afLow Is Nothing OrElse afLow.Length <> nNumBars) Then ReDim afLow(nNumBars - 1)
            If (afClose Is Nothing OrElse afClose.Length <> nNumBars) Then ReDim afClose(nNumBars - 1)
            If (afVolume Is Nothing OrElse afVolume.Length <> nNumBars) Then ReDim afVolume(nNumBars - 1)
            If (afOpenInt Is Nothing OrElse afOpenInt.Length <> nNumBars) Then ReDim afOpenInt(nNumBars - 1)
            ' Copy data into arrays
            For nIndex = 0 To nNumBars - 1
                ' atBars must hold at least nNumBars elements. A shorter array throws partway
                ' through the loop, leaving the earlier indexes filled and the later ones
                ' unchanged.
                adDate(nIndex) = atBars(nIndex).dDate
                afOpen(nIndex) = atBars(nIndex).tQuote.fOpen
                afHigh(nIndex) = atBars(nIndex).tQuote.fHigh
                afLow(nIndex) = atBars(nIndex).tQuote.fLow
                afClose(nIndex) = atBars(nIndex).tQuote.fClose
                afVolume(nIndex) = atBars(nIndex).tQuote.fVolume
                afOpenInt(nIndex) = atBars(nIndex).tQuote.fOpenInt
            Next nIndex

        Catch exc As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), e)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & e, False)
        End Try
    End Sub

    ''' <summary>
    ''' The reverse of ConvertBarsInfoToArrays. atBars is reallocated only when it is Nothing or its
    ''' length differs from nNumBars, then each field is copied in from the parallel arrays. The
    ''' seven source arrays are declared ByRef but are only read here.
    ''' </summary>
    Public Sub ConvertArraysToBarsInfo(ByRef adDate() As Date, ByRef afOpen() As Single, ByRef afHigh() As Single, _
                                         ByRef afLow() As Single, ByRef afClose() As Single, _
                                         ByRef afVolume() As Single, ByRef afOpenInt() As Single, _
                                         ByVal nNumBars As Integer, ByRef atBars() As TypeBarInfo)
        Dim e As String = String.Empty
        Dim nIndex As Integer

        Try
            ' Create/redim array as necessary
            If atBars Is Nothing OrElse atBars.Length <> nNumBars Then ReDim atBars(nNumBars - 1)

            ' Copy all data from 1 array into the other
            For nIndex = 0 To nNumBars - 1
                ' Every source array must have at least nNumBars elements. If one is shorter, the
                ' loop throws at that index and atBars is left only partly filled.
                atBars(nIndex).dDate = adDate(nIndex)
                atBars(nIndex).tQuote.fOpen = afOpen(nIndex)
                atBars(nIndex).tQuote.fHigh = afHigh(nIndex)
                atBars(nIndex).tQuote.fLow = afLow(nIndex)
                atBars(nIndex).tQuote.fClose = afClose(nIndex)
                atBars(nIndex).tQuote.fVolume = afVolume(nIndex)
                atBars(nIndex).tQuote.fOpenInt = afOpenInt(nIndex)
            Next nIndex

        Catch exc As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), e)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & e, False)
        End Try
    End Sub

    ''' <summary>
    ''' Searches the first nNumBars bars by date, the same way as the Date-array overload below. The
    ''' default comparer must be able to compare a TypeBarInfo element with a Date, and the bars
    ''' must be in ascending date order.
    ''' </summary>
    Public Function FindBarInfo(ByVal atBars() As TypeBarInfo, ByVal nNumBars As Integer, ByVal dDate As Date, ByVal bExactMatch As Boolean) As Integer
        Dim e As String = String.Empty
        Dim nResult As Integer
        Try
            ' When there is no exact hit, Array.BinarySearch returns the bitwise complement of the
            ' index of the first element greater than dDate, or of nNumBars if no element is
            ' greater.
            nResult = Array.BinarySearch(atBars, 0, nNumBars, dDate)
            ' With an exact match required, the negative result is returned as it stands, so
            ' callers can test for a result below 0.
            If nResult < 0 AndAlso Not bExactMatch Then
                nResult = Not nResult
                ' The clamp keeps a search past the last bar on the last bar instead of one index
                ' beyond the end.
                If nResult >= nNumBars Then nResult = nNumBars - 1
            End If
            ' If an exception is caught and logged instead, the function falls out of the Try and
            ' returns 0.
            Return nResult

        Catch exc As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), e)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & e, False)
        End Try
    End Function

    Public Function FindBarInfo(ByVal adDate() As Date, ByVal nNumBars As Integer, ByVal dDate As Date, ByVal bExactMatch As Boolean) As Integer
        ' Purpose   :   Uses Binary Search Algorithm to find the search date in an array of dates

        ' Input     :   nNumBars    -   Number of bars in the array
        '               dDate       -   Date to find in the arrays
        '               bExactMatch -   True to search for exact match
        '                               False to search for the following date
        ' Output    :   Index into the array (adDate) for the date corresponding to the search date.
        '               nNumBars - 1    : Search date is after the last date in the date array, and bExactMatch = False
        Dim e As String = String.Empty
        Dim nResult As Integer
        Try
            ' adDate must be in ascending order. The search covers only the first nNumBars
            ' entries, so an exact match returns an index below nNumBars. With duplicate dates,
            ' any one of the equal entries may be returned, not necessarily the first.
            nResult = Array.BinarySearch(adDate, 0, nNumBars, dDate)
            ' For example, with dates Jan 2, Jan 4 and Jan 6 and bExactMatch False: searching Jan
            ' 5 gives -3, which Not turns into 2 (Jan 6); searching Jan 1 gives index 0; searching
            ' Jan 7 gives 3, which is clamped to 2.
            If nResult < 0 AndAlso Not bExactMatch Then
                nResult = Not nResult
                ' With nNumBars = 0 and no exact match required, the search returns -1, Not turns
                ' that into 0, and the clamp then makes it -1.
                If nResult >= nNumBars Then nResult = nNumBars - 1
            End If
            Return nResult

        Catch exc As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), e)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & e, False)
        End Try
    End Function

    ''' <summary>
    ''' Converts to Eastern time, taking account of daylight saving, through the shared
    ''' moEasternTimeZone. If the value's Kind is Utc it is read as UTC; if it is Local or
    ''' Unspecified it is read as local machine time.
    ''' </summary>
    Public Function EasternTime(ByVal dDate As Date) As Date
        Dim e As String = String.Empty
        Try
            ' The result's Kind is generally Unspecified, so passing it back through EasternTime
            ' would read it as local time a second time.
            Return TimeZoneInfo.ConvertTime(dDate, moEasternTimeZone)

        Catch exc As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), e)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & e, False)
        End Try
    End Function

    ''' <summary>
    ''' Reads dDate as an Eastern clock time and converts it to the machine's local time.
    ''' </summary>
    Public Function LocalTimeFromEasternTime(ByVal dDate As Date) As Date
        Dim e As String = String.Empty
        Try
            ' The three-argument ConvertTime throws ArgumentException in several cases: when dDate
            ' has Kind Local and Eastern time is not the machine's zone, when it has Kind Utc, and
            ' when the time falls in the hour skipped at the start of daylight time. Pass
            ' Unspecified values, such as those EasternTime returns.
            Return TimeZoneInfo.ConvertTime(dDate, moEasternTimeZone, TimeZoneInfo.Local)

        Catch exc As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), e)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & e, False)
        End Try
    End Function

    ''' <summary>
    ''' Leaves a weekday date unchanged and moves a weekend date to the nearest weekday in the
    ''' chosen direction, keeping the time of day. On a caught failure the result is the default
    ''' Date, which equals DATE_INVALID.
    ''' </summary>
    Public Function MakeWeekdayDate(ByVal dDate As Date, ByVal bNext As Boolean) As Date
        Dim e As String = String.Empty
        Dim nDirection As Integer
        Try
            ' Under Option Strict Off the Object that IIf returns converts implicitly to Integer,
            ' giving a step of +1 or -1 days.
            nDirection = IIf(bNext, 1, -1)
            ' Move date as necessary to make it a weekday date
            Do While dDate.DayOfWeek = DayOfWeek.Saturday Or dDate.DayOfWeek = DayOfWeek.Sunday
                ' Forward: Saturday moves to Sunday and then Monday, Sunday moves to Monday.
                ' Backward: Sunday moves to Saturday and then Friday, Saturday moves to Friday.
                ' The loop runs at most twice.
                dDate = dDate.AddDays(nDirection)
            Loop
            Return dDate

        Catch exc As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), e)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & e, False)
        End Try
    End Function
    ''' <summary>
    ''' Returns the first weekday strictly after dDate. Friday, Saturday and Sunday all return the
    ''' following Monday.
    ''' </summary>
    Public Function NextWeekdayDate(ByVal dDate As Date) As Date
        Dim e As String = String.Empty
        Try
            ' The extra day is added first so that a weekday input still moves forward;
            ' MakeWeekdayDate alone would return it unchanged.
            dDate = dDate.AddDays(1)
            Return MakeWeekdayDate(dDate, True)

        Catch exc As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), e)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & e, False)
        End Try
    End Function

    ''' <summary>
    ''' Moves nNumDays weekdays, one day at a time, skipping each weekend in the direction of
    ''' travel.
    ''' </summary>
    Public Function NextWeekdayDate(ByVal dDate As Date, ByVal nNumDays As Integer) As Date
        ' Purpose   :   Returns a valid weekday date nNumDays away from the reference date
        ' Input     :   dDate       -   Reference date
        '               nNumDays    -   Number of days away
        '                               Positive numbers will return a future date
        '                               Negative numbers will return a past date

        Dim e As String = String.Empty
        Dim nDirection As Integer ' +1 or -1
        Dim dResult As Date
        Try
            ' Math.Sign(0) is 0, so with nNumDays = 0 the loop never runs and dDate comes back
            ' unchanged, even when it falls on a weekend.
            nDirection = Math.Sign(nNumDays)
            nNumDays = Math.Abs(nNumDays)

            dResult = dDate
            Do While nNumDays > 0
                dResult = dResult.AddDays(nDirection)
                ' For example, Thursday with +3 goes Friday, then Saturday to Monday, then
                ' Tuesday. Monday with -1 goes Sunday, which is moved back to Friday. A weekend
                ' start counts the first weekday reached as one step.
                dResult = MakeWeekdayDate(dResult, nDirection > 0)
                nNumDays = nNumDays - 1
            Loop

            Return dResult

        Catch exc As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), e)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & e, False)
        End Try
    End Function


    'Repeat for the other primitive data types
    Public Function TIIf(ByVal bCondition As Boolean, ByVal nTrue As Integer, ByVal nFalse As Integer) As Integer
        ' The TIIf overloads each pick one of two values of the same type. Unlike IIf, they return
        ' that type rather than Object, so no conversion is needed at the call site. Both values
        ' are still evaluated before the call, as with any arguments.
        Dim e As String = String.Empty
        Try
            If (bCondition) Then
                TIIf = nTrue
            Else
                TIIf = nFalse
            End If

        Catch exc As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), e)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & e, False)
        End Try
    End Function

    'Repeat for the other primitive data types
    Public Function TIIf(ByVal bCondition As Boolean, ByVal nTrue As Long, ByVal nFalse As Long) As Long
        ' The Long overload. Overload resolution picks this one when either argument is Long, so
        ' both values keep their full 64-bit range.
        Dim e As String = String.Empty
        Try
            If (bCondition) Then
                TIIf = nTrue
            Else
                TIIf = nFalse
            End If

        Catch exc As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), e)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & e, False)
        End Try
    End Function

    Public Function TIIf(ByVal bCondition As Boolean, ByVal fTrue As Single, ByVal fFalse As Single) As Single
        ' The Single overload, chosen when the arguments are Single, so the result stays Single
        ' without widening to Double.
        Dim e As String = String.Empty
        Try
            If (bCondition) Then
                TIIf = fTrue
            Else
                TIIf = fFalse
            End If

        Catch exc As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), e)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & e, False)
        End Try
    End Function

    Public Function TIIf(ByVal bCondition As Boolean, ByVal dTrue As Double, ByVal dFalse As Double) As Double
        ' The Double overload, for when either argument is Double.
        Dim e As String = String.Empty
        Try
            If (bCondition) Then
                TIIf = dTrue
            Else
                TIIf = dFalse
            End If

        Catch exc As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), e)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & e, False)
        End Try
    End Function

    Public Function TIIf(ByVal bCondition As Boolean, ByVal bTrue As Boolean, ByVal bFalse As Boolean) As Boolean
        ' The Boolean overload. On a caught failure it returns False.
        Dim e As String = String.Empty
        Try
            If (bCondition) Then
                TIIf = bTrue
            Else
                TIIf = bFalse
            End If

        Catch exc As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), e)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & e, False)
        End Try
    End Function

    Public Function TIIf(ByVal bCondition As Boolean, ByVal sTrue As String, ByVal sFalse As String) As String
        ' The String overload. A Nothing argument is returned as Nothing when its branch is
        ' chosen, and a caught failure also yields Nothing.
        Dim e As String = String.Empty
        Try
            If (bCondition) Then
                TIIf = sTrue
            Else
                TIIf = sFalse
            End If

        Catch exc As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), e)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & e, False)
        End Try
    End Function

    Public Function TIIf(ByVal bCondition As Boolean, ByVal dTrue As Date, ByVal dFalse As Date) As Date
        ' The Date overload. On a caught failure the result is the default Date, which equals
        ' DATE_INVALID.
        Dim e As String = String.Empty
        Try
            If (bCondition) Then
                TIIf = dTrue
            Else
                TIIf = dFalse
            End If

        Catch exc As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), e)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & e, False)
        End Try
    End Function


    Public Function TIIf(ByVal bCondition As Boolean, ByVal oTrue As Color, ByVal oFalse As Color) As Color
        ' The Color overload. Color is a structure, so the chosen value is returned as a copy.
        Dim e As String = String.Empty
        Try
            If (bCondition) Then
                TIIf = oTrue
            Else
                TIIf = oFalse
            End If

        Catch exc As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), e)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & e, False)
        End Try
    End Function

End Module
