' Shared helpers for settings and global state. The INI helpers wrap the Win32 private-profile
' functions, and settings live in DALRIZA.INI under the common application data folder; the
' OmniData path falls back to a folder next to the application. InitializeGlobals loads the vendor
' translation object, then the computer ID, then the data globals, and TerminateGlobals tears the
' translation object and the data globals down again. VendorSymbol goes through the translation
' object only when one is held. Most public routines catch an exception only when
' FilterNativeException accepts it, log it with the native stack and return the type's default
' value; any other exception reaches the caller.
Option Strict Off
Option Explicit On

Imports ZenveLor
Imports ZenveLor.modOTError
Imports VelnoMex
Imports VTVendorUtils110
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Net
Imports System.Management

Public Module modGeneral
	
	Public Enum enuFundsGroups
		All = 0
		AL = 1
		MZ = 2
	End Enum

    ''' <summary>
    ''' Forwards to GetPrivateProfileStringA, which fills the preallocated buffer and returns the
    ''' number of characters copied, not counting the terminating null; when the value does not fit,
    ''' it is truncated and nSize - 1 is returned.
    ''' </summary>
    Private Function GPPS(ByVal sSection As String, ByVal sItem As String, ByVal sDefault As String, ByRef lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
        Return Kernel32.PrivateProfile.GetPrivateProfileStringA(sSection, sItem, sDefault, lpReturnedString, nSize, lpFileName)
    End Function
    ''' <summary>
    ''' Forwards to WritePrivateProfileStringA, which creates the file, section or key as needed;
    ''' its return code is handed back to the caller.
    ''' </summary>
    Private Function WPPS(ByVal sSection As String, ByVal sItem As String, ByVal sValue As String, ByVal sFileName As String) As Integer
        Return Kernel32.PrivateProfile.WritePrivateProfileStringA(sSection, sItem, sValue, sFileName)
    End Function
    ''' <summary>
    ''' The number at the start of the item's value, as GetPrivateProfileInt reads it; nDefault when
    ''' the item is missing.
    ''' </summary>
    Private Function GPPI(ByVal sSection As String, ByVal sItem As String, ByVal nDefault As Integer, ByVal lpFileName As String) As Integer
        ' The fixed 64-character buffer caps the text read at 63 characters.
        Dim sBuffer As String = New String(Chr(0), 64)
        ' A Nothing default makes a missing item and an empty item both come back as length 0.
        Dim nLen As Integer = GPPS(sSection, sItem, Nothing, sBuffer, 64, lpFileName)
        If nLen <= 0 Then Return nDefault
        ' Val parses only the leading number, so "42abc" gives 42 and "abc" gives 0, not nDefault;
        ' CInt rounds to even, so "2.5" gives 2. A number outside the Integer range makes CInt
        ' throw an OverflowException.
        Return CInt(Val(sBuffer.Substring(0, nLen)))
    End Function

    ''' <summary>
    ''' Shows a standard message box and returns the button the user chose.
    ''' </summary>
    Public Function NSMsgBox(ByVal sMessage As String, ByVal nStyle As MsgBoxStyle, ByVal sTitle As String) As MsgBoxResult
        Dim sOtherStack As String = String.Empty

        Try
            '--- this function is used when it is expected to display message boxes
            If gbServerScans Then
                NSMsgBox = MsgBox(sMessage, nStyle, sTitle)
            Else
                NSMsgBox = MsgBox(sMessage, nStyle, sTitle)
            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sOtherStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sOtherStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Asks a new VelnoMex CUtility for the common application data directory; after a filtered
    ''' failure the result is Nothing.
    ''' </summary>
    Public Function GetCommonApplicationDirectory() As String
        Dim sOtherStack As String = String.Empty

        Try
            Dim oUtil As VelnoMex.CUtility
            oUtil = New VelnoMex.CUtility
            GetCommonApplicationDirectory = oUtil.GetDirectoryCommonApplicationData

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sOtherStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sOtherStack, False)
        End Try
    End Function


	Public Function GetDalrizaIniFile() As String
        Dim sOtherStack As String = String.Empty

        Try
            ' If the directory came back Nothing, & treats it as empty and the result is just
            ' "\DALRIZA.INI".
            GetDalrizaIniFile = GetCommonApplicationDirectory & "\" & "DALRIZA.INI"

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sOtherStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sOtherStack, False)
        End Try
    End Function

	Public Function GetOmniDataPath() As String
        Dim sOtherStack As String = String.Empty

        Try
            ' GetDefaultOmniDataPath runs on every call, even when the key exists, because the
            ' default is evaluated before LoadStringFromIni is called.
            GetOmniDataPath = LoadStringFromIni(GetDalrizaIniFile, "OmniData", "Path", GetDefaultOmniDataPath)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sOtherStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sOtherStack, False)
        End Try
    End Function
	
	Public Sub SetOmniDataPath(ByVal sPath As String)
        Dim sOtherStack As String = String.Empty

        Try
            ' Writes the same section and key that GetOmniDataPath reads, so the new path is
            ' returned from then on.
            SaveStringToIni(GetDalrizaIniFile, "OmniData", "Path", sPath)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sOtherStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sOtherStack, False)
        End Try
    End Sub
	
	''' <summary>
	''' Order matters: the vendor translation database is loaded first, the computer ID is set only
	''' outside maintenance mode, and the data globals are initialized last and only when bData is
	''' set. A failure that InitializeVendorUtils or SetComputerId logs in its own handler does not
	''' stop the later steps.
	''' </summary>
	Public Sub InitializeGlobals(ByVal bData As Boolean, ByVal bMaintenance As Boolean, ByVal bForce As Boolean)
        Dim sOtherStack As String = String.Empty

        Try
            '--- Initialize the Vendors conversion files
            InitializeVendorUtils()

            If Not bMaintenance Then
                '--- Set the computer ID
                SetComputerId()
            End If

            If bData Then
                modDataGlobal.InitializeDataGlobals(bMaintenance, bForce)
            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sOtherStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sOtherStack, False)
        End Try
    End Sub
	
	''' <summary>
	''' Releases the vendor translation object before terminating the data globals, undoing what
	''' InitializeGlobals set up.
	''' </summary>
	Public Sub TerminateGlobals()
        Dim sOtherStack As String = String.Empty

        Try
            '--- Terminate vendors utilites
            TerminateVendorUtils()

            modDataGlobal.TerminateDataGlobals()

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sOtherStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sOtherStack, False)
        End Try
    End Sub
	
	''' <summary>
	''' mnTranslation works as a loaded flag. It becomes 1 only after InitDatabase succeeds, so
	''' later calls return at once, and it stays 0 when the file is missing, so the next call tries
	''' again.
	''' </summary>
	Public Sub InitializeVendorUtils()
        Dim sOtherStack As String = String.Empty

        Try
            Dim vVendorsFile As String

            '--- If already initialized, exit
            If mnTranslation Then Exit Sub

            ' moTranslation is assigned before the file check, so it is already set even when the
            ' database file turns out to be missing.
            moTranslation = VTVendorUtils110.CVendorsUtils.GetInstance
            vVendorsFile = gsPath & "\Dlls\Vendors.otd"

            '--- Must be configured to use an index file
            If Len(Dir(vVendorsFile)) > 0 Then
                Call moTranslation.InitDatabase(vVendorsFile)
                mnTranslation = 1
            Else
                '--- invalid configuration
                mnTranslation = 0
                ' This exception is thrown inside this routine's own Try, so whether it is logged
                ' here or reaches the caller depends on FilterNativeException.
                Throw New System.IO.FileNotFoundException("Vendors translation database not found(" & vVendorsFile & "). Indexes will not work!!!", vVendorsFile)
            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sOtherStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sOtherStack, False)
        End Try
    End Sub
	
	''' <summary>
	''' Computes the ID only once per process; gsComputerId must already hold a string, since its
	''' Length is read first.
	''' </summary>
	Public Sub SetComputerId()
        Dim sOtherStack As String = String.Empty

        Try
            If gsComputerId.Length <> 0 Then Exit Sub

            ' The "ERROR!" fallback is non-empty too, so once stored it is never recomputed.
            gsComputerId = GetComputerID()

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sOtherStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sOtherStack, False)
        End Try
    End Sub
	
	''' <summary>
	''' Clears both the object and the loaded flag, so the next InitializeVendorUtils fetches an
	''' instance and loads the database again.
	''' </summary>
	Public Sub TerminateVendorUtils()
        Dim sOtherStack As String = String.Empty

        Try
            '--- Terminate all of the translation objects
            If Not moTranslation Is Nothing Then
                moTranslation.Dispose()
            End If

            moTranslation = Nothing
            mnTranslation = 0

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sOtherStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sOtherStack, False)
        End Try
    End Sub
	
	Public Function VendorSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType) As String
        Dim sOtherStack As String = String.Empty

        Try
            ' Without a translation object, the symbol is returned unchanged.
            If Not moTranslation Is Nothing Then
                If nSymbolType = enuSymbolType.enuSymbolTypeInvalid Then
                    '--- use the custom code path (no context necessary except the code, ISIN or NSI, itself)
                    VendorSymbol = moTranslation.VendorSymbol("14", "", sSymbol, sCountry, sExchange, nSymbolType)
                Else
                    VendorSymbol = moTranslation.VendorSymbol("11", "PrilaVik", sSymbol, sCountry, sExchange, nSymbolType)
                End If
            Else
                VendorSymbol = sSymbol
            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sOtherStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sOtherStack, False)
        End Try
    End Function
	
	''' <summary>
	''' Returns sSymbol unchanged; the country, exchange and symbol type are not used.
	''' </summary>
	Public Function DalrizaSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType) As String
        Dim sOtherStack As String = String.Empty

        Try
            DalrizaSymbol = sSymbol

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sOtherStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sOtherStack, False)
        End Try
    End Function
	
	''' <summary>
	''' The buffer grows by 50 characters until the value fits. Because a truncated read returns
	''' size - 1, a 70-character value returns 49 with a 50-character buffer, so the loop retries;
	''' at 100 it returns 70, which is below 99, and the loop ends. A value of exactly 49 characters
	''' costs one extra pass.
	''' </summary>
	Public Function LoadStringFromIni(ByVal sPath As String, ByVal sSection As String, ByVal sItem As String, ByVal sDefault As String) As String
        Dim sOtherStack As String = String.Empty

        Dim nActualSize As Integer = 0

        Try
            Dim nReturnSize As Integer
            Dim sReturnBuffer As String

            Do
                nActualSize += 50
                sReturnBuffer = New String(Chr(0), nActualSize)
                nReturnSize = GPPS(sSection, sItem, sDefault, sReturnBuffer, nActualSize, sPath)
            Loop While nReturnSize >= nActualSize - 1

            ' Cuts at the first null left in the buffer and then trims surrounding spaces, so the
            ' padding and any trailing blanks are dropped.
            LoadStringFromIni = Trim(CString(sReturnBuffer))

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sOtherStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sOtherStack, False)
        End Try
    End Function
	
	Public Sub SaveStringToIni(ByVal sPath As String, ByVal sSection As String, ByVal sItem As String, ByVal sValue As String)
        Dim sOtherStack As String = String.Empty

        Try
            ' The Win32 return code is discarded, so this routine does not report a failed write.
            Call WPPS(sSection, sItem, sValue, sPath)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sOtherStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sOtherStack, False)
        End Try
    End Sub
	
	Public Function LoadIntFromIni(ByVal sPath As String, ByVal sSection As String, ByVal sItem As String, ByVal nDefault As Integer) As Integer
        Dim sOtherStack As String = String.Empty

        Try
            ' See GPPI for how partial numbers, empty items and out-of-range values are handled.
            LoadIntFromIni = GPPI(sSection, sItem, nDefault, sPath)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sOtherStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sOtherStack, False)
        End Try
    End Function
	
	Public Sub SaveIntToIni(ByVal sPath As String, ByVal sSection As String, ByVal sItem As String, ByVal nValue As Integer)
        Dim sOtherStack As String = String.Empty

        Try
            Dim sValue As String
            ' The text is read back by LoadIntFromIni through Val, which parses a leading number
            ' regardless of culture.
            sValue = NumericToUS(nValue)
            Call WPPS(sSection, sItem, sValue, sPath)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sOtherStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sOtherStack, False)
        End Try
    End Sub
	
	''' <summary>
	''' InStr is 1-based, so "abc" followed by nulls gives nNull = 4 and Left keeps 3 characters,
	''' "abc". A string with no null is returned as it is.
	''' </summary>
	Public Function CString(ByVal sz As String) As String
        Dim sOtherStack As String = String.Empty

        Try
            Dim nNull As Integer

            '--- truncate the string at null (null-terminated strings from C++)
            nNull = InStr(sz, vbNullChar)
            If nNull > 0 Then sz = Left(sz, nNull - 1)

            CString = sz

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sOtherStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sOtherStack, False)
        End Try
    End Function
	
	''' <summary>
	''' Tries in turn the MAC address of the first IP-enabled adapter (dash-separated), then the
	''' first address of the local host, and finally the literal "ERROR!". The inner handler logs
	''' any failure and returns "ERROR!" instead of throwing.
	''' </summary>
	Public Function GetComputerID() As String
        Dim sOtherStack As String = String.Empty

        Try
            Try

                ' determine the MAC address of the first working network adapter
                Dim sMAC As String = GetMACAddress("-"c)
                ' if no MAC address...
                If sMAC.Length = 0 Then
                    ' take the first IP address of the local computer
                    Dim address As IPHostEntry = Dns.GetHostByName(Dns.GetHostName)
                    If address Is Nothing Then
                        Return "ERROR!"                           ' fallback value if error
                    End If
                    ' check we have at least one address
                    If address.AddressList.Length = 0 Then
                        Return "ERROR!"                           ' fallback value if error
                    End If
                    ' use first address
                    sMAC = address.AddressList(0).ToString
                    ' if blank, use a fallback value
                    If sMAC.Length = 0 Then
                        Return "ERROR!"
                    End If
                End If
                ' return the value
                Return sMAC

            Catch ex As Exception
                ' handle error
                If Environment.OSVersion.Platform = PlatformID.Win32Windows Then
                    ' this can be ignored - it always happens with Win9x
                    Log("GetComputerID error: WIN95/98 OS, so the actual error is not logged.")
                Else
                    ' write full error details to log
                    Log("GetComputerID error: " & ex.Message)
                End If
                ' return fallback value

                Return "ERROR!"
            End Try

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sOtherStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sOtherStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Queries WMI for the adapter configurations and takes the first one in enumeration order
    ''' whose IPEnabled is true. An empty string means no adapter qualified or the query failed; the
    ''' failure is logged by the inner handler.
    ''' </summary>
    Public Function GetMACAddress(ByVal cDelimiter As Char) As String
        Dim sOtherStack As String = String.Empty

        Try
            Try
                ' Get the MAC address of the first network adapter
                ' The separator is passed in (typically "-" to make a Windows MAC address or ":" to make a
                ' UNIX version).
                Dim objMOS As ManagementObjectSearcher
                ' retrieve a ManagementObjectCollection object with a list of
                ' all available networks...
                objMOS = New ManagementObjectSearcher("SELECT * " & "FROM Win32_NetworkAdapterConfiguration")
                Dim objMOC As ManagementObjectCollection
                objMOC = objMOS.Get()

                Dim objMO As ManagementObject
                ' and iterate on it
                For Each objMO In objMOC
                    ' take the first adapter with IP enabled
                    If CBool(objMO("IPEnabled")) Then
                        ' replace colons with user specified delimiter
                        Dim strMac As String = CStr(objMO("MacAddress"))
                        ' WMI reports the MAC with colons, so "00:1A:2B:3C:4D:5E" becomes
                        ' "00-1A-2B-3C-4D-5E" when '-' is passed.
                        Return strMac.Replace(":", cDelimiter)
                    End If
                Next

            Catch ex As Exception
                ' handle error
                If Environment.OSVersion.Platform = PlatformID.Win32Windows Then
                    ' this can be ignored - it always happens with Win9x
                    Log("GetMACAddress error: WIN95/98 OS, so the actual error is not logged.")
                Else
                    ' write full error details to log
                    Log("GetMACAddress error: " & ex.Message)
                End If
            End Try

            ' none found
            Return ""

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sOtherStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sOtherStack, False)
        End Try
    End Function
	
	''' <summary>
	''' Interlocked.Increment gives each concurrent caller a distinct value, one above the counter's
	''' previous value; past Integer.MaxValue it wraps to Integer.MinValue rather than throwing.
	''' </summary>
	Public Function GetConnectionHandle() As Integer
        Dim sOtherStack As String = String.Empty

        Try
            GetConnectionHandle = Threading.Interlocked.Increment(mnConnectionHandle)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sOtherStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sOtherStack, False)
        End Try
    End Function
	
	''' <summary>
	''' A product name that is Nothing or empty falls back to the executable's name.
	''' </summary>
	Public Function GetOmniScanProductName() As String
        Dim sOtherStack As String = String.Empty

        Try
            Dim sName As String

            sName = GetProductName()
            If sName Is Nothing OrElse sName.Length = 0 Then
                sName = GetEXEName()
            End If


            GetOmniScanProductName = sName

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sOtherStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sOtherStack, False)
        End Try
    End Function
	
	''' <summary>
	''' Strips characters from the end of AppPath until it ends with a backslash, so "C:\Prog\Bin"
	''' becomes "C:\Prog\OmniData". An AppPath ending in "\" keeps its last folder. AppPath must
	''' contain a backslash, or the string empties and Left throws an ArgumentException.
	''' </summary>
	Private Function GetDefaultOmniDataPath() As String
		Dim sTemp As String
		sTemp = AppPath
		Do While Right(sTemp, 1) <> "\"
			sTemp = Left(sTemp, Len(sTemp) - 1)
		Loop 
		GetDefaultOmniDataPath = sTemp & "OmniData"
	End Function
	
	
	''' <summary>
	''' Sorts the exception in order: bGenerateError forces a rethrow, then socket exceptions, then
	''' NS errors as returned in nError by IsNSError, are only reported; anything else is rethrown.
	''' A rethrow wraps the exception in a VelnoMex CException with the original as the inner
	''' exception and skips the report. A user-abort NS error is neither reported nor thrown.
	''' </summary>
	Friend Sub CheckException(ByVal e As Exception, ByVal bReport As Boolean, ByVal bGenerateError As Boolean, ByVal sTitle As String)
        Dim bNativeException As Boolean
		Dim nError As enuNSError
		
		If bGenerateError Then
			bNativeException = True
        ElseIf CNSException.IsSocketException(e) Then
            bNativeException = False
        ElseIf CNSException.IsNSError(e, nError) Then
            bNativeException = False
            If nError = enuNSError.enuUserAbort Then
                '--- do not report user aborts
                bReport = False
            End If
        Else
            bNativeException = True
        End If

        If bNativeException Then
            '--- rethrow all vap errors and wrap net exceptions as Utility exceptions
            Throw New VelnoMex.CException(e.Message, e)
        Else
            ' The report text is the title, " - " and the exception message.
            If bReport Then Report(sTitle & " - " & e.Message)
        End If
    End Sub
	
	
End Module
