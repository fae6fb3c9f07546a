' Resolves COM registrations and finds plug-in classes in a COM type library or a .NET assembly,
' so that the host can list and create objects that implement given interfaces or derive from a
' base type. Registry helpers translate between ProgIDs and CLSIDs under HKEY_CLASSES_ROOT. The
' .NET path first gates each assembly on the version it references, checked against the
' bindingRedirect in the application's .exe.config or against the application's own version. It
' then reflects over public types, and where type info is needed it walks the COM ITypeInfo of
' each coclass. Each Public function wraps its body in a Try whose Catch runs LogError only when
' FilterNativeException accepts the exception pointers, so on that path the function ends with its
' default value (Nothing or False).
Option Strict On
Option Explicit On
Imports Microsoft.Win32
Imports ZenveLor.modOTError
Imports VelnoMex.modAppUtils
Imports VTVendorUtils110.modUtils
Imports TLI
Imports System.Runtime.InteropServices
Imports System.Runtime.Remoting
Imports System.Reflection
Imports System.Xml

Public Module modTypeLibUtils

#Region "Public Methods"
    ''' <summary>
    ''' Reads the ProgId subkey under HKCR\CLSID for the given class ID. Guid.ToString yields the
    ''' bare lowercase "D" form, so the braces are added by hand to build the key name. A missing
    ''' key returns False without logging, while an empty default value is logged and returns False.
    ''' sProgID is assigned before the emptiness test, so the caller sees the empty string on that
    ''' path.
    ''' </summary>
    Public Function GetProgId(ByRef tGUID As System.Guid, ByRef sProgID As String) As Boolean
        Dim sNativeStack As String = String.Empty

        Try
            Dim oKey As RegistryKey, oYek As RegistryKey, sGUID As String, sTemp As String

            oKey = Registry.ClassesRoot
            sGUID = tGUID.ToString

            oYek = oKey.OpenSubKey("CLSID\{" & tGUID.ToString & "}\ProgId")
            If oYek Is Nothing Then Return False
            sProgID = CStr(oYek.GetValue("", ""))

            If sProgID.Length = 0 Then
                Log("GetProgId: CLSID Value not set (empty) in registry." & vbCrLf & vbTab & sProgID & ", GUID={{" & tGUID.ToString.ToUpper & "}}")
                Return False
            End If

            oKey = Nothing
            Return True
        Catch exError As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(exError, Err.Number, Err.Description, exError.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' CreateObject is attempted only when GetCLSID returns True for the ProgID. Any failure during
    ''' creation is swallowed: Err is cleared, the ProgID is logged and Nothing is returned. Callers
    ''' must therefore test the result for Nothing instead of catching an exception.
    ''' </summary>
    Public Function SafeCreateObject(ByVal sProgID As String) As Object
        Dim sNativeStack As String = String.Empty
        Dim oCOMObj As Object = Nothing, oCLSID As System.Guid

        Try
            oCOMObj = Nothing

            If GetCLSID(sProgID, oCLSID) Then
                Try
                    oCOMObj = CreateObject(sProgID)
                Catch ex As Exception
                    Err.Clear()
                    Log("SafeCreateObject; Error while creating object: '" & sProgID & "'")
                End Try
            End If

            Return oCOMObj
        Catch exError As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(exError, Err.Number, Err.Description, exError.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Same guard and swallow-and-log pattern as SafeCreateObject, but binds through GetObject with
    ''' a file path and class name. An unresolvable ProgID or a failed bind both yield Nothing.
    ''' </summary>
    Public Function SafeGetObject(ByVal sPath As String, ByVal sProgID As String) As Object
        Dim sNativeStack As String = String.Empty
        Dim oCOMObj As Object = Nothing, oCLSID As System.Guid

        Try
            oCOMObj = Nothing

            If GetCLSID(sProgID, oCLSID) Then
                Try
                    oCOMObj = GetObject(sPath, sProgID)
                Catch ex As Exception
                    Err.Clear()
                    Log("SafeGetObject; Error while creating object: '" & sPath & "' ; '" & sProgID & "'")
                End Try
            End If

            Return oCOMObj
        Catch exError As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(exError, Err.Number, Err.Description, exError.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Single-GUID convenience overload that wraps the interface GUID in a one-element array and
    ''' defers everything to the array overload below.
    ''' </summary>
    Public Function GetObjectsByInterface(ByVal sObjectsFile As String, ByVal sInterfaceGUID As String, ByVal sCOMPrefix As String, ByVal oBaseType As System.Type, ByVal bCheckRegistrationLocation As Boolean, ByVal bDotNet As Boolean, ByRef asProgIDs() As String, ByRef nCount As Short) As Boolean
        Dim sNativeStack As String = String.Empty

        Try
            Dim asInterfaceGUID(0) As String

            asInterfaceGUID(0) = sInterfaceGUID
            Return GetObjectsByInterface(sObjectsFile, asInterfaceGUID, sCOMPrefix, oBaseType, bCheckRegistrationLocation, bDotNet, asProgIDs, nCount)
        Catch exError As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(exError, Err.Number, Err.Description, exError.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Chooses the discovery back end from what the file actually is. With bDotNet set, a file that
    ''' loads as an assembly goes straight to the .NET search. Otherwise the COM search is preferred
    ''' when the file is a registered type library, and the .NET search is the fallback for a
    ''' loadable assembly. A file that is neither is logged and gives False. Exceptions from either
    ''' search are logged with the file name and rethrown to the outer native-exception filter.
    ''' </summary>
    Public Function GetObjectsByInterface(ByVal sObjectsFile As String, ByVal asInterfaceGUID() As String, ByVal sCOMPrefix As String, ByVal oBaseType As System.Type, ByVal bCheckRegistrationLocation As Boolean, ByVal bDotNet As Boolean, ByRef asProgIDs() As String, ByRef nCount As Short) As Boolean
        Dim sNativeStack As String = String.Empty

        Try
            Try
                If bDotNet AndAlso IsValidTypeLibNET(sObjectsFile) Then
                    Return GetObjectsByInterfaceNET(sObjectsFile, asInterfaceGUID, oBaseType, bCheckRegistrationLocation, asProgIDs, nCount)
                Else
                    If IsValidTypeLibCOM(sObjectsFile) Then
                        Return GetObjectsByInterfaceCOM(sObjectsFile, asInterfaceGUID, sCOMPrefix, bCheckRegistrationLocation, asProgIDs, nCount)
                    ElseIf IsValidTypeLibNET(sObjectsFile) Then
                        Return GetObjectsByInterfaceNET(sObjectsFile, asInterfaceGUID, oBaseType, bCheckRegistrationLocation, asProgIDs, nCount)
                    Else
                        Log("GetObjectsByInterface: Type library invalid or not registered - " & sObjectsFile)
                        Return False
                    End If
                End If
            Catch ex As Exception
                Log("{0}: GetObjectsByInterface failed - {1}", sObjectsFile, ex.Message)
                Throw ex
            End Try
        Catch exError As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(exError, Err.Number, Err.Description, exError.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' A file counts as a valid COM type library only if TLI can read it from disk and can also
    ''' find the same GUID, major/minor version and LCID in the registry. Any exception from either
    ''' call yields False, so an unregistered but readable library is rejected.
    ''' </summary>
    Public Function IsValidTypeLibCOM(ByVal sTypeLibFile As String) As Boolean
        Dim sNativeStack As String = String.Empty

        Try
            Dim oTLIApp As TLIApplication
            Dim oTLIInfoFile As TypeLibInfo
            Dim oTLIInfoReg As TypeLibInfo

            oTLIApp = New TLIApplication
            'Need the type info from the file
            Try
                oTLIInfoFile = oTLIApp.TypeLibInfoFromFile(sTypeLibFile)
                oTLIInfoReg = oTLIApp.TypeLibInfoFromRegistry(oTLIInfoFile.GUID, oTLIInfoFile.MajorVersion, oTLIInfoFile.MinorVersion, oTLIInfoFile.LCID)

                Return True
            Catch ex As Exception
                Return False
            End Try
        Catch exError As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(exError, Err.Number, Err.Description, exError.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Success is judged solely by Assembly.LoadFrom not throwing. Setting asm to Nothing does not
    ''' unload it: the assembly stays loaded in the current AppDomain, and later LoadFrom calls on
    ''' the same path reuse it.
    ''' </summary>
    Public Function IsValidTypeLibNET(ByVal sTypeLibFile As String) As Boolean
        Dim sNativeStack As String = String.Empty

        Try
            Dim asm As System.Reflection.Assembly

            Try
                asm = Assembly.LoadFrom(sTypeLibFile)
                asm = Nothing
                Return True
            Catch ex As Exception
                Return False
            End Try
        Catch exError As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(exError, Err.Number, Err.Description, exError.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Checks that a ProgID is registered for the expected class. It reads
    ''' HKCR\&lt;ProgID&gt;\CLSID, then the InprocServer32 default value of that CLSID. A missing
    ''' key or an empty CLSID string returns False with a log entry. When the server file name is
    ''' VB6DEBUG.DLL (case-insensitive), the GUID comparison is skipped and True is returned.
    ''' Otherwise the registry CLSID must equal tGUID. A CLSID string that Guid cannot parse throws
    ''' a FormatException, which goes to the outer filter.
    ''' </summary>
    Public Function CheckRegistryProgId(ByVal sProgID As String, ByRef tGUID As System.Guid) As Boolean
        Dim sNativeStack As String = String.Empty

        Try
            Dim oTop As RegistryKey, oUs As RegistryKey, sCLSID As String, sFilename As String, tCLSID As Guid

            oTop = Registry.ClassesRoot

            oUs = oTop.OpenSubKey(sProgID & "\CLSID")

            If oUs Is Nothing Then
                Log("CheckRegistryProgId: Failed to open CLSID subkey." & vbCrLf & vbTab & sProgID & ", GUID={{" & tGUID.ToString.ToUpper & "}}")
                Return False
            End If

            sCLSID = CStr(oUs.GetValue(""))

            ' CStr of a missing default value gives Nothing, which Len reports as 0, so an absent
            ' value and an empty one take the same branch.
            If Len(sCLSID) = 0 Then
                Log("CheckRegistryProgId: CLSID value not set (empty) in registry." & vbCrLf & vbTab & sProgID & ", GUID={{" & tGUID.ToString.ToUpper & "}}")
                Return False
            End If

            oUs = oTop.OpenSubKey("CLSID\" & sCLSID & "\InprocServer32")

            If oUs Is Nothing Then
                Log("CheckRegistryProgId: Failed to open InprocServer32 subkey." & vbCrLf & vbTab & sProgID & ", GUID={{" & tGUID.ToString.ToUpper & "}}")
                Return False
            End If

            ' Only the file name is compared, so the debug-host check holds whatever folder the
            ' DLL was registered from.
            sFilename = System.IO.Path.GetFileName(CStr(oUs.GetValue("")))
            oTop = Nothing

            If StrComp(sFilename, "VB6DEBUG.DLL", CompareMethod.Text) = 0 Then
                Log("CheckRegistryProgId: Detected DLL running in VB6 debug mode." & vbCrLf & vbTab & sProgID & ", GUID={{" & tGUID.ToString.ToUpper & "}}")
                Return True
            End If

            tCLSID = New System.Guid(sCLSID)

            If Not tGUID.Equals(tCLSID) Then
                Log("CheckRegistryProgId: Not equals GUIDs. " & sProgID & vbCrLf & vbTab & "Required GUID={{" & tGUID.ToString.ToUpper & "}}, " & vbCrLf & vbTab & "Registry GUID={{" & tCLSID.ToString.ToUpper & "}}")
                Return False
            End If

            Return True
        Catch exError As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(exError, Err.Number, Err.Description, exError.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Wraps the single interface GUID in a one-element array and forwards it to the array overload
    ''' of GetObjectsByInterfaceCOM.
    ''' </summary>
    Public Function GetObjectsByInterfaceCOM(ByVal sObjectsFile As String, ByVal sInterfaceGUID As String, ByVal sCOMPrefix As String, ByVal bCheckRegistrationLocation As Boolean, ByRef asProgIDs() As String, ByRef nCount As Short) As Boolean
        Dim sNativeStack As String = String.Empty

        Try
            Dim asInterfaceGUID(0) As String

            asInterfaceGUID(0) = sInterfaceGUID
            Return GetObjectsByInterfaceCOM(sObjectsFile, asInterfaceGUID, sCOMPrefix, bCheckRegistrationLocation, asProgIDs, nCount)
        Catch exError As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(exError, Err.Number, Err.Description, exError.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Wraps the single interface GUID in a one-element array and forwards it to the array overload
    ''' of GetObjectsByInterfaceNET.
    ''' </summary>
    Public Function GetObjectsByInterfaceNET(ByVal sObjectsFile As String, ByVal sInterfaceGUID As String, ByVal oBaseType As System.Type, ByVal bCheckRegistrationLocation As Boolean, ByRef asProgIDs() As String, ByRef nCount As Short) As Boolean
        Dim sNativeStack As String = String.Empty

        Try
            Dim asInterfaceGUID(0) As String

            asInterfaceGUID(0) = sInterfaceGUID
            Return GetObjectsByInterfaceNET(sObjectsFile, asInterfaceGUID, oBaseType, bCheckRegistrationLocation, asProgIDs, nCount)
        Catch exError As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(exError, Err.Number, Err.Description, exError.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    Private Function IsVersionValid(ByVal sCheckVer As String, ByVal sOldVer As String, ByVal sNewVer As String, ByVal sAppVer As String) As Boolean
        Dim iPosition As Integer
        Dim version_check As System.Version
        Dim version_low As System.Version
        Dim version_high As System.Version
        Dim version_new As System.Version
        Dim version_app As System.Version

        If sNewVer.CompareTo(sCheckVer) = 0 Then
            Return True
        End If

        ' With no '-', iPosition is -1, so both the low and high bounds become the whole
        ' oldVersion string and the range collapses to a single version.
        iPosition = sOldVer.LastIndexOf("-"c)

        Dim sOldVer_low As String = sOldVer
        If iPosition >= 0 Then sOldVer_low = sOldVer.Substring(0, iPosition)
        Dim sOldVer_hi As String = sOldVer.Substring(iPosition + 1, sOldVer.Length - iPosition - 1)

        If (sOldVer_low.IndexOf("*"c) >= 0) Or (sOldVer_hi.IndexOf("*"c) >= 0) Then
            Return True
        Else
            version_check = New Version(sCheckVer)
            version_low = New Version(sOldVer_low)
            version_high = New Version(sOldVer_hi)
            version_new = New Version(sNewVer)
            version_app = New Version(sAppVer)

            ' When the redirect target differs from the running application's version, the range
            ' is ignored and only an exact match with the application version passes.
            If version_new.CompareTo(version_app) <> 0 Then
                If version_check.CompareTo(version_app) <> 0 Then
                    Return False
                Else
                    Return True
                End If
            Else
                ' A single-version range equal to newVersion accepts any sCheckVer. Otherwise the
                ' bounds are swapped if written high-first, and the check is an inclusive range
                ' test, so the three branches below cover every ordering.
                If (version_low.CompareTo(version_high) = 0) And (version_low.CompareTo(version_new) = 0) Then
                    Return True
                Else
                    If version_high.CompareTo(version_low) < 0 Then
                        version_low = New Version(sOldVer_hi)
                        version_high = New Version(sOldVer_low)
                    End If

                    If version_check.CompareTo(version_low) < 0 Then
                        Return False
                    ElseIf (version_check.CompareTo(version_low) >= 0) And (version_check.CompareTo(version_high) <= 0) Then
                        Return True
                    ElseIf (version_check.CompareTo(version_high) > 0) Then
                        Return False
                    End If
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Gates a .NET plug-in on the version of the host assembly it references. With no usable
    ''' bindingRedirect in the config, every file passes. References are scanned from last to first,
    ''' and the first name match decides the result. If the redirect names an assembly,
    ''' IsVersionValid is applied to it. Otherwise the first reference whose name starts with the
    ''' hard-coded prefix must equal the application version exactly. If no reference matches, the
    ''' file is treated as incompatible.
    ''' </summary>
    Private Function IsAssemblyVersionMatched(ByVal sObjectsFile As String) As Boolean
        Dim iCount As Integer
        Dim iLower As Integer
        Dim iUpper As Integer
        Dim asm As System.Reflection.Assembly
        Dim arrRefAsm As System.Reflection.AssemblyName()
        Dim refAsm As System.Reflection.AssemblyName
        Dim sAppStartVer As String
        Dim sOTBaseName As String = "otbase"
        Dim sAsm As String = Nothing, sOldVer As String = Nothing, sNewVer As String = Nothing, sAsmName As String

        Try
            If Not GetOTBindRedirectString(sAsm, sOldVer, sNewVer) Then
                Return True
            End If

            asm = System.Reflection.Assembly.LoadFrom(sObjectsFile)
            arrRefAsm = asm.GetReferencedAssemblies()
            iLower = arrRefAsm.GetLowerBound(0)
            iUpper = arrRefAsm.GetUpperBound(0)
            sAppStartVer = VelnoMex.modAppUtils.GetAssemblyVersion()

            For iCount = iUpper To iLower Step -1
                refAsm = CType(arrRefAsm.GetValue(iCount), System.Reflection.AssemblyName)
                sAsmName = refAsm.Name.ToString().ToLower()

                If sAsm.Length > 0 Then
                    If sAsmName.ToLower.CompareTo(sAsm.ToLower) = 0 Then
                        If Not IsVersionValid(refAsm.Version.ToString, sOldVer, sNewVer, sAppStartVer) Then
                            refAsm = Nothing
                            asm = Nothing
                            arrRefAsm = Nothing
                            Throw New Exception("Incompatible version found: " & sObjectsFile)
                        End If

                        Return True
                    End If
                Else
                    If sAsmName.ToLower.StartsWith(sOTBaseName.ToLower) Then
                        If refAsm.Version.ToString <> sAppStartVer Then
                            refAsm = Nothing
                            asm = Nothing
                            arrRefAsm = Nothing
                            Throw New Exception("Incompatible version found: " & sObjectsFile)
                        End If

                        Return True
                    End If
                End If
            Next iCount

            refAsm = Nothing
            asm = Nothing
            arrRefAsm = Nothing
            Throw New Exception("Incompatible version found: " & sObjectsFile & " - No matching Assembly.")
        Catch oEx As Exception
            Log("IsAssemblyVersionMatched(" & sObjectsFile & "). Exception: " & oEx.Message)

            If oEx.Message.StartsWith("Incompatible version") Then
                Dim dResult As System.Windows.Forms.DialogResult = MessageBox.Show("Incompatible version found: " & sObjectsFile & " may need to be recompiled." & vbCrLf & vbCrLf & "Select Yes button to continue running OmniTrader and all your setting related to this file will be lost." & vbCrLf & "Select No button to terminate OmniTrader and prevent lost settings related to this file.", "WARNING - File incompatible", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)

                If dResult = Windows.Forms.DialogResult.No Then
                    Log("IsAssemblyVersionMatched(" & sObjectsFile & "). Exception: " & oEx.Message & "  User select terminating OT.")
                    Throw New Exception(oEx.Message)
                Else
                    Return False
                End If
            Else
                Throw New Exception(oEx.Message)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Walks forward through the siblings of nav's current node, comparing names
    ''' case-insensitively. Because nav is moved in place, on return it rests on the match, or on
    ''' the last sibling when nothing matched. The current node itself is tested first.
    ''' </summary>
    Private Function IsNameFound(ByVal sNode As String, ByRef nav As XPath.XPathNavigator) As Boolean
        Dim bFound As Boolean = False
        Dim sNodeName As String

        While 1 = 1
            sNodeName = nav.Name.ToLower()

            bFound = (sNodeName.CompareTo(sNode.ToLower()) = 0)

            If bFound Then
                Exit While
            Else
                If Not nav.MoveToNext() Then
                    Exit While
                End If
            End If
        End While

        Return bFound
    End Function

    ''' <summary>
    ''' Reads the application's own .exe.config (AppPath\&lt;exe name&gt;.exe.config) and returns
    ''' the first assemblyIdentity name plus the first bindingRedirect oldVersion and newVersion in
    ''' document order, all in the asm.v1 namespace. A missing file or any missing attribute returns
    ''' False. Outputs set before the failing lookup keep their values.
    ''' </summary>
    Private Function GetOTBindRedirectString(ByRef sAssembly As String, ByRef sOldVer As String, ByRef sNewVer As String) As Boolean
        Dim sConfigFilePath As String
        Dim xmlConfig As System.Xml.XmlDocument = New Xml.XmlDocument()
        Dim xmlNodeAssembly As Xml.XmlNode = Nothing
        Dim nsmgr As System.Xml.XmlNamespaceManager = New Xml.XmlNamespaceManager(xmlConfig.NameTable)

        sConfigFilePath = VelnoMex.modAppUtils.AppPath & "\" & VelnoMex.modAppUtils.GetEXEName() & ".exe.config"

        If Not VelnoMex.modAppUtils.FileExists(sConfigFilePath) Then
            Return False
        End If

        nsmgr.AddNamespace("a", "urn:schemas-microsoft-com:asm.v1")

        ' Clearing XmlResolver stops Load from fetching external DTDs or entities referenced by
        ' the config file.
        xmlConfig.XmlResolver = Nothing
        xmlConfig.Load(sConfigFilePath)
        xmlNodeAssembly = xmlConfig.SelectSingleNode("//a:assemblyIdentity/@name", nsmgr)

        If xmlNodeAssembly Is Nothing Then
            Return False
        End If

        sAssembly = xmlNodeAssembly.Value

        xmlNodeAssembly = xmlConfig.SelectSingleNode("//a:bindingRedirect/@oldVersion", nsmgr)

        If xmlNodeAssembly Is Nothing Then
            Return False
        End If

        sOldVer = xmlNodeAssembly.Value

        xmlNodeAssembly = xmlConfig.SelectSingleNode("//a:bindingRedirect/@newVersion", nsmgr)

        If xmlNodeAssembly Is Nothing Then
            Return False
        End If

        sNewVer = xmlNodeAssembly.Value

        xmlConfig = Nothing
        xmlNodeAssembly = Nothing
        nsmgr = Nothing

        Return True
    End Function
#End Region

#Region ".NET Support"
    ''' <summary>
    ''' Lists the full names of concrete classes that derive, at any depth, from oBaseClassType. The
    ''' assembly must first pass IsAssemblyVersionMatched, and a Nothing base type returns False.
    ''' nCount is reset to 0, but asProgIDs is only overwritten as matches are found, so with no
    ''' matches it keeps whatever the caller passed in. Exceptions are logged and rethrown as a new
    ''' Exception with the message.
    ''' </summary>
    Public Function GetObjectsByBaseTypeNET(ByVal sObjectsFile As String, ByVal oBaseClassType As Type, ByRef asProgIDs() As String, ByRef nCount As Short) As Boolean
        Dim sNativeStack As String = String.Empty

        Try
            Dim bIsAbstract As Boolean, asm As System.Reflection.Assembly, ty As Type, tyBase As Type
            Dim iCounter As Integer
            Dim oTypes() As Object

            Try
                If Not IsAssemblyVersionMatched(sObjectsFile) Then
                    Return False
                End If

                If oBaseClassType Is Nothing Then
                    Return False
                End If

                nCount = 0
                asm = Assembly.LoadFrom(sObjectsFile)
                oTypes = GetTypes(asm)

                For Each ty In oTypes
                    bIsAbstract = False

                    tyBase = ty.BaseType
                    ' Walks the whole BaseType chain rather than only the immediate parent.
                    ' Matching is by type identity, so a base type loaded from a different copy of
                    ' its assembly will not match.
                    Do While tyBase IsNot Nothing
                        bIsAbstract = bIsAbstract Or (tyBase Is oBaseClassType)
                        tyBase = tyBase.BaseType
                    Loop

                    If bIsAbstract AndAlso (Not ty.IsAbstract) Then
                        ' The array grows by one element per match. Because nCount is a Short,
                        ' more than 32767 matches overflows.
                        ReDim Preserve asProgIDs(nCount)
                        asProgIDs(nCount) = ty.FullName
                        nCount += 1S
                    End If
                Next ty

                Return True
            Catch oEx As Exception
                Log("GetObjectsByBaseTypeNET(" & sObjectsFile & "). Exception: " & oEx.Message)
                Throw New Exception(oEx.Message)
            End Try
        Catch exError As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(exError, Err.Number, Err.Description, exError.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Collects the public or nested-public classes and interfaces from every module of the
    ''' assembly, and rejects a Nothing assembly up front. On failure, oModule is still Nothing if
    ''' GetModules itself threw; otherwise it names the module being scanned, which is reported both
    ''' to the log and in a message box before rethrowing.
    ''' </summary>
    Private Function GetTypes(ByVal oAssembly As System.Reflection.Assembly) As Object()
        Dim list As ArrayList = New ArrayList
        Dim cur As Type
        Dim oModule As System.Reflection.Module = Nothing

        If oAssembly Is Nothing Then
            Throw New ArgumentNullException("assembly")
        End If

        Try
            For Each oModule In oAssembly.GetModules()
                For Each cur In oModule.GetTypes()
                    If (cur.IsPublic Or cur.IsNestedPublic) And (cur.IsClass Or cur.IsInterface) Then
                        list.Add(cur)
                    End If
                Next cur
            Next oModule
        Catch ex As Exception
            If oModule Is Nothing Then
                Log("Module GetTypes(Nothing). Exception: " & ex.Message)
                MsgBox("Module GetTypes(Nothing). Exception: " & ex.Message)
            Else
                Log("Module GetTypes(" & oModule.Name & "). Exception: " & ex.Message)
                MsgBox("Module GetTypes(" & oModule.Name & "). Exception: " & ex.Message)
            End If
            Throw New Exception(ex.Message)
        End Try

        Return list.ToArray()
    End Function

    ''' <summary>
    ''' Extracts a COM view of a .NET class: its ProgID, its class GUID and the GUIDs of the
    ''' interfaces its coclass type info implements. The type must carry ClassInterfaceAttribute
    ''' (inherited ones count) and must map to a TKIND_COCLASS. The outputs are cleared first. A
    ''' False return from the final check can still leave atyInterfaces and tyClassId filled.
    ''' </summary>
    Private Function GetClassInfoNET(ByVal tyType As Type, ByRef sProgId As String, ByRef tyClassId As Guid, ByRef atyInterfaces() As Guid) As Boolean
        Dim sCustomAttributes() As Object = tyType.GetCustomAttributes(GetType(Runtime.InteropServices.ClassInterfaceAttribute), True)
        Dim i As Int32, j As Int32, hTypeInfo As IntPtr, oTLITypeInfo As UCOMITypeInfo, hTypeAttr As IntPtr, tTypeAttr As System.Runtime.InteropServices.ComTypes.TYPEATTR, hImplTypeInfo As IntPtr, oImplTLITypeInfo As UCOMITypeInfo, hImplTypeAttr As IntPtr, tImplTypeAttr As System.Runtime.InteropServices.ComTypes.TYPEATTR, iRefType As Int32
        sProgId = ""
        tyClassId = System.Guid.Empty
        atyInterfaces = Nothing

        If sCustomAttributes.Length = 0 Then
            Return False
        End If

        'CoClass is of prime interest to us
        hTypeInfo = System.Runtime.InteropServices.Marshal.GetITypeInfoForType(tyType)

        If hTypeInfo.Equals(System.IntPtr.Zero) Then
            Return False
        End If

        ' The runtime callable wrapper holds its own reference to the ITypeInfo, so the raw
        ' pointer from GetITypeInfoForType is released straight away.
        oTLITypeInfo = CType(System.Runtime.InteropServices.Marshal.GetObjectForIUnknown(hTypeInfo), UCOMITypeInfo)
        System.Runtime.InteropServices.Marshal.Release(hTypeInfo)
        oTLITypeInfo.GetTypeAttr(hTypeAttr)
        tTypeAttr = CType(System.Runtime.InteropServices.Marshal.PtrToStructure(hTypeAttr, GetType(System.Runtime.InteropServices.ComTypes.TYPEATTR)), System.Runtime.InteropServices.ComTypes.TYPEATTR)

        If tTypeAttr.typekind <> Runtime.InteropServices.ComTypes.TYPEKIND.TKIND_COCLASS Then
            Return False
        End If

        ' Each implemented type with a nonzero href contributes its interface GUID, packed densely
        ' through j. The TYPEATTR of each interface is released right after its GUID is copied
        ' out.
        For i = 0 To tTypeAttr.cImplTypes - 1
            oTLITypeInfo.GetRefTypeOfImplType(i, iRefType)

            If iRefType <> 0 Then
                oTLITypeInfo.GetRefTypeInfo(iRefType, oImplTLITypeInfo)
                oImplTLITypeInfo.GetTypeAttr(hImplTypeAttr)
                tImplTypeAttr = CType(System.Runtime.InteropServices.Marshal.PtrToStructure(hImplTypeAttr, GetType(System.Runtime.InteropServices.ComTypes.TYPEATTR)), System.Runtime.InteropServices.ComTypes.TYPEATTR)
                ReDim Preserve atyInterfaces(j)
                atyInterfaces(j) = tImplTypeAttr.guid
                j += 1
                oImplTLITypeInfo.ReleaseTypeAttr(hImplTypeAttr)
            End If
        Next i

        oTLITypeInfo.ReleaseTypeAttr(hTypeAttr)

        tyClassId = tyType.GUID

        If (j = 0) Or (tyClassId.Equals(Guid.Empty)) Then Return False

        ' An explicit ProgIdAttribute wins. Otherwise the full type name stands in, which matches
        ' the naming used by GetProgIdNET.
        sCustomAttributes = tyType.GetCustomAttributes(GetType(System.Runtime.InteropServices.ProgIdAttribute), True)

        If sCustomAttributes.Length = 0 Then
            sProgId = tyType.FullName
        Else
            sProgId = CType(sCustomAttributes(0), System.Runtime.InteropServices.ProgIdAttribute).Value
        End If

        Return True
    End Function

    ''' <summary>
    ''' Returns the ProgIdAttribute value when present, else the type's FullName. This is the same
    ''' rule that GetClassInfoNET applies.
    ''' </summary>
    Private Function GetProgIdNET(ByVal tyType As Type) As String
        Dim sCustomAttributes() As Object = tyType.GetCustomAttributes(GetType(System.Runtime.InteropServices.ProgIdAttribute), True)

        If sCustomAttributes.Length = 0 Then
            Return tyType.FullName
        Else
            Return CType(sCustomAttributes(0), System.Runtime.InteropServices.ProgIdAttribute).Value
        End If
    End Function

    ''' <summary>
    ''' Requires every listed interface GUID to be implemented and stops at the first miss. An empty
    ''' array returns True.
    ''' </summary>
    Private Function ImplementsInterfaceNET(ByVal sObjectsFile As String, ByVal tyType As Type, ByVal atyInterfaceId() As Guid) As Boolean
        Dim i As Integer

        For i = 0 To atyInterfaceId.Length - 1
            If Not ImplementsInterfaceNET(sObjectsFile, tyType, atyInterfaceId(i)) Then Return False
        Next i

        Return True
    End Function

    ''' <summary>
    ''' Walks the coclass ITypeInfo of tyType the same way GetClassInfoNET does, stopping at the
    ''' first implemented interface whose GUID equals tyInterfaceId. iLine records the last step
    ''' reached, so the log entry written on an exception shows how far the walk got before the
    ''' exception is rethrown.
    ''' </summary>
    Private Function ImplementsInterfaceNET(ByVal sObjectsFile As String, ByVal tyType As Type, ByVal tyInterfaceId As Guid) As Boolean
        Dim sCustomAttributes() As Object
        Dim hTypeInfo As IntPtr
        Dim oTLITypeInfo As UCOMITypeInfo
        Dim hTypeAttr As IntPtr
        Dim tTypeAttr As System.Runtime.InteropServices.ComTypes.TYPEATTR
        Dim iRefType As Int32
        Dim hImplTypeInfo As IntPtr
        Dim oImplTLITypeInfo As UCOMITypeInfo
        Dim hImplTypeAttr As IntPtr
        Dim tImplTypeAttr As System.Runtime.InteropServices.ComTypes.TYPEATTR
        Dim bFound As Boolean
        Dim iLine As Int32

        Try
            sCustomAttributes = tyType.GetCustomAttributes(GetType(System.Runtime.InteropServices.ClassInterfaceAttribute), True)
            iLine = 0

            If sCustomAttributes.Length = 0 Then
                Return False
            End If

            iLine = 1
            hTypeInfo = System.Runtime.InteropServices.Marshal.GetITypeInfoForType(tyType)

            If hTypeInfo.Equals(System.IntPtr.Zero) Then
                Return False
            End If

            iLine = 2
            oTLITypeInfo = CType(System.Runtime.InteropServices.Marshal.GetObjectForIUnknown(hTypeInfo), UCOMITypeInfo)
            iLine = 3
            oTLITypeInfo.GetTypeAttr(hTypeAttr)
            tTypeAttr = CType(System.Runtime.InteropServices.Marshal.PtrToStructure(hTypeAttr, GetType(System.Runtime.InteropServices.ComTypes.TYPEATTR)), System.Runtime.InteropServices.ComTypes.TYPEATTR)

            If tTypeAttr.typekind <> Runtime.InteropServices.ComTypes.TYPEKIND.TKIND_COCLASS Then
                Return False
            End If

            iLine = 4

            For i = 0 To tTypeAttr.cImplTypes - 1
                oTLITypeInfo.GetRefTypeOfImplType(i, iRefType)

                If iRefType <> 0 Then
                    iLine = 5
                    oTLITypeInfo.GetRefTypeInfo(iRefType, oImplTLITypeInfo)
                    iLine = 6
                    iLine = 7
                    oImplTLITypeInfo.GetTypeAttr(hImplTypeAttr)
                    tImplTypeAttr = CType(System.Runtime.InteropServices.Marshal.PtrToStructure(hImplTypeAttr, GetType(System.Runtime.InteropServices.ComTypes.TYPEATTR)), System.Runtime.InteropServices.ComTypes.TYPEATTR)
                    iLine = 8
                    bFound = tImplTypeAttr.guid.Equals(tyInterfaceId)
                    iLine = 9
                    oImplTLITypeInfo.ReleaseTypeAttr(hImplTypeAttr)
                    iLine = 10
                    If bFound Then Exit For
                End If
            Next i

            iLine = 11
            oTLITypeInfo.ReleaseTypeAttr(hTypeAttr)
            Return bFound
        Catch ex As Exception
            Log("Error Implementing " & sObjectsFile & " -" & iLine)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' For COM it activates by ProgID through the registry. For .NET, Activator.CreateInstanceFrom
    ''' loads the assembly at sPath and instantiates the type named by sProgID, which therefore must
    ''' be a full type name such as those returned by GetObjectsByBaseTypeNET. Failures are logged
    ''' with the kind, ProgID and path, then rethrown.
    ''' </summary>
    Public Function CreateDotNetObject(ByVal sProgID As String, ByVal sPath As String, ByVal bComObj As Boolean) As Object
        Dim sNativeStack As String = String.Empty

        Try
            Dim oObjHandle As System.Runtime.Remoting.ObjectHandle

            Try
                If bComObj Then
                    ' Create an instance of the specified object for use by the caller.
                    CreateDotNetObject = CreateObject(sProgID)
                Else
                    oObjHandle = Activator.CreateInstanceFrom(sPath, sProgID)
                    CreateDotNetObject = oObjHandle.Unwrap
                End If

                Return CreateDotNetObject
            Catch ex As Exception
                Log("Failed to create {0} object. ProgId={1}, Dll={2}", CStr(IIf(bComObj, "COM", ".NET")), sProgID, sPath)
                Throw ex
            End Try
        Catch exError As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(exError, Err.Number, Err.Description, exError.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Registration is judged only by whether GetCLSID returns True for the ProgID. The resolved
    ''' CLSID is discarded.
    ''' </summary>
    Public Function ObjectRegistered(ByVal sProgID As String) As Boolean
        Dim sNativeStack As String = String.Empty
        Dim tCLSID As System.Guid

        Try
            ObjectRegistered = GetCLSID(sProgID, tCLSID)
        Catch exError As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(exError, Err.Number, Err.Description, exError.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

#End Region

End Module
