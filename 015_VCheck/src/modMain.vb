' Helpers for a version-check utility that writes its findings to a plain text log through eLog.
' Sections of an ini file under the application's Database folder list files with required
' versions and registry paths. CompareFileVersions, GetRegistryValues and CheckDotNetVersions
' compare those entries with what is installed and write aligned report lines, while UpdateINIFile
' writes the installed versions back into the ini file. GetProductInfo locates the product through
' its App Paths registry entry and derives the three reference versions held in the module fields.
' It must run before CompareFileVersions, or the MainVer, VB6MainVer and InteropVer placeholders
' resolve to Nothing. Most methods wrap their body in a Try whose filter records native exception
' details and passes them to LogError.
Option Strict Off
Option Explicit On
#Region " "
Imports Microsoft.VisualBasic
Imports System.Collections


#End Region

Public Module modMain
    Private msVB6MainVer As String
    Private msMainVer As String
    Private msInteropVer As String


    Public gbAutoTesting As Boolean = False


    ''' <summary>
    ''' The numbering follows the classic VB MousePointer constants, including 99 for a custom icon.
    ''' </summary>
    Public Enum enuMousePointers
        enuDefault = 0 ' Standard mouse pointer.
        enuArrow = 1 ' Arrow pointer.
        enuCrossHair = 2 ' CrossHair pointer.
        enuIBeam = 3 ' I-beam pointer.
        enuIconPointer = 4 ' Icon pointer.
        enuSizePointer = 5 ' Size pointer.
        enuSizeNESW = 6 ' Size NE SW pointer.
        enuSizeNS = 7 ' Size N S pointer.
        enuSizeNWSE = 8 ' Size NW SE pointer.
        enuSizeWE = 9 ' Size W E pointer.
        enuUpArrow = 10 ' Up Arrow pointer.
        enuHourGlass = 11 ' Hour glass pointer.
        enuNoDrop = 12 ' No drop pointer.
        enuArrowHourGlass = 13 ' Arrow and hour glass pointer.
        enuArrowQuestion = 14 ' Arrow and question mark pointer.
        enuSizeAll = 15 ' Size all pointer.
        enuCustom = 99 ' Custom icon specified by the MouseIcon property.
    End Enum
#Region " "


    ''' <summary>
    ''' Stores the DAO engine passed in into the shared goDBEngine.
    ''' </summary>
    <CLSCompliant(False)>
    Public Sub SetDBEngine(ByVal oDBEngine As DAO.DBEngine)
        Dim sNativeEI As String = String.Empty

        ' The When filter runs before the stack unwinds, so GetExceptionPointers still sees the
        ' faulting context. Exceptions the filter rejects propagate to the caller.
        Try
            goDBEngine = oDBEngine
        Catch excep As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeEI)
            LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeEI, False)
        End Try     'End of "Try"
    End Sub


    ''' <summary>
    ''' Writes the full executable path of each running process to the log, one line per process.
    ''' </summary>
    Public Sub LogRunningProcesses()
        Dim i As Integer
        Dim sFileName As String
        Dim ex As Exception
        Dim sNativeEI As String = String.Empty

        Try
            Dim currentProcesses() As System.Diagnostics.Process
            currentProcesses = System.Diagnostics.Process.GetProcesses

            For i = 0 To currentProcesses.GetLength(0) - 1
                Try
                    ' MainModule throws for processes whose modules cannot be read. The inner
                    ' catch turns those into an empty name so the loop continues.
                    sFileName = currentProcesses(i).MainModule.FileName
                Catch ex
                    sFileName = ""
                End Try
                ' Processes without a readable path are skipped rather than logged as blank lines.
                If sFileName = "" Then
                Else
                    eLog((sFileName))
                End If
            Next i

        Catch excep As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeEI)
            LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeEI, False)
        End Try     'End of "Try"
    End Sub

    ''' <summary>
    ''' Returns every entry of one ini section as a SortedList ordered by key. When bKeys is True,
    ''' oKeys receives the sorted key list, so oKeys(i) and GetByIndex(i) refer to the same entry,
    ''' which CompareFileVersions and UpdateINIFile rely on. After a caught error the function
    ''' returns Nothing.
    ''' </summary>
    Public Function GetLists(ByVal sSection As String, ByVal bKeys As Boolean, ByRef oKeys As IList) As SortedList
        Const SZINIFILE As String = "vtcln.ini"
        Dim sNativeEI As String = String.Empty

        Try
            Dim sFile As String
            Dim oValues As SortedList
            ' The ini file is always read from gsAppPath\Database, whatever section is requested.
            sFile = gsAppPath & "\" & "Database" & "\" & SZINIFILE
            oValues = CIni.LoadSectionFromIni(sFile, sSection, "")
            If bKeys = True Then
                oKeys = oValues.GetKeyList
            End If
            Return oValues

        Catch excep As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeEI)
            LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeEI, False)
        End Try     'End of "Try"
    End Function

    ''' <summary>
    ''' sMainKey must be one of the seven hive names spelled as in the cases. Any other text leaves
    ''' rkRegKey Nothing, and the function then reports "not found".
    ''' </summary>
    Public Function ReadRegistry(ByVal sMainKey As String, ByVal sSubKey As String, ByVal sKey As String) As String
        Dim rkRegKey As Microsoft.Win32.RegistryKey
        Dim sNativeEI As String = String.Empty

        Try

            ' Each branch opens the subkey read-only, with False as the writable argument, so the
            ' function never changes the registry.
            Select Case sMainKey
                Case "HKEY_CLASSES_ROOT"
                    rkRegKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(sSubKey, False)
                Case "HKEY_CURRENT_USER"
                    rkRegKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(sSubKey, False)
                Case "HKEY_LOCAL_MACHINE"
                    rkRegKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(sSubKey, False)
                Case "HKEY_USERS"
                    rkRegKey = Microsoft.Win32.Registry.Users.OpenSubKey(sSubKey, False)
                Case "HKEY_PERFORMANCE_DATA"
                    rkRegKey = Microsoft.Win32.Registry.PerformanceData.OpenSubKey(sSubKey, False)
                Case "HKEY_CURRENT_CONFIG"
                    rkRegKey = Microsoft.Win32.Registry.CurrentConfig.OpenSubKey(sSubKey, False)
                Case "HKEY_DYN_DATA"
                    rkRegKey = Microsoft.Win32.Registry.DynData.OpenSubKey(sSubKey, False)
            End Select

            ' "not found" is a sentinel that callers such as GetRegistryValues and GetProductInfo
            ' compare against. It differs from an existing key whose value is missing, which
            ' yields Nothing instead.
            If rkRegKey Is Nothing Then
                ReadRegistry = "not found"
            Else
                ' Passing Nothing as sKey reads the key's default, unnamed value. Under Option
                ' Strict Off the object is converted to String implicitly.
                ReadRegistry = rkRegKey.GetValue(sKey)
                rkRegKey.Close()
            End If

        Catch excep As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeEI)
            LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeEI, False)
        End Try     'End of "Try"
    End Function

    ''' <summary>
    ''' Logs the default value of every registry key listed in an ini section. With bVersion set,
    ''' that value is treated as a file path and the file's version is logged beside it.
    ''' </summary>
    Public Sub GetRegistryValues(ByVal sSection As String, ByVal bVersion As Boolean)
        Dim vReg As System.Collections.SortedList
        Dim iRegEntry As Integer
        Dim sRegKey As String
        Dim sRegValue As String
        Dim sRegSection As String
        Dim sSubKey As String
        Dim sTemp As String
        Dim sRegVersion As String
        Dim sVersion As String
        Dim sNativeEI As String = String.Empty

        Try

            ' Only the values matter here. Each value is a full registry path beginning with the
            ' hive name.
            vReg = GetLists(sSection, False, Nothing)

            If vReg.Count = 0 Then
                Exit Sub
            End If

            If bVersion = True Then
                sTemp = " VERSIONS"
            Else
                sTemp = " ENTRIES"
            End If

            eLog("")
            eLog("-----------------------------------------CHECKING REGISTRY" & sTemp & "------------------------------------------")
            eLog("")

            For iRegEntry = 0 To vReg.Count - 1
                sSubKey = ""
                ' The value is split on backslashes. For "HKEY_LOCAL_MACHINE\SOFTWARE\A\B\Name",
                ' sRegValue becomes "HKEY_LOCAL_MACHINE" and sRegSection becomes
                ' "SOFTWARE\A\B\Name".
                sRegKey = vReg.GetByIndex(iRegEntry)
                sRegSection = sRegKey

                sRegValue = Mid(sRegSection, 1, InStr(sRegSection, "\") - 1) 'everything before 1st backslash is your section
                sRegSection = Mid(sRegSection, InStr(sRegSection, "\") + 1) 'everything after 1st backslash onwards

                ' The loop moves each segment up to and including its backslash into sSubKey. In
                ' the example, sSubKey ends as "SOFTWARE\A\B\" and the last segment, "Name", is
                ' dropped, because the default value is read rather than a named one.
                Do While InStr(sRegSection, "\")
                    sSubKey = sSubKey & Mid(sRegSection, 1, InStr(sRegSection, "\"))
                    sRegSection = Mid(sRegSection, InStr(sRegSection, "\") + 1)
                Loop

                If bVersion = True Then
                    ' A missing key ("not found") or an empty or missing value is reported as a
                    ' version of "N/A" instead of being passed to FileVersionInfo.
                    sRegVersion = ReadRegistry(sRegValue, sSubKey, Nothing)
                    If sRegVersion = "not found" OrElse String.IsNullOrEmpty(sRegVersion) Then
                        sVersion = "N/A"
                    Else
                        ' Builds a four-part file version from the path stored in the registry,
                        ' for example "6.1.7601.17514".
                        sVersion = FileVersionInfo.GetVersionInfo(sRegVersion).FileMajorPart & "." & FileVersionInfo.GetVersionInfo(sRegVersion).FileMinorPart & "." & FileVersionInfo.GetVersionInfo(sRegVersion).FileBuildPart & "." & FileVersionInfo.GetVersionInfo(sRegVersion).FilePrivatePart
                    End If
                    eLog("Registry key " & sRegKey)
                    eLog(vbTab & vbTab & sRegVersion & " = " & sVersion)
                Else
                    sRegVersion = ReadRegistry(sRegValue, sSubKey, Nothing)
                    eLog(sRegKey)
                    eLog(vbTab & vbTab & sRegVersion)
                End If
                eLog("")
            Next iRegEntry
            eLog("---------------------------------------END CHECKING REGISTRY" & sTemp & "----------------------------------------")
            eLog("")

        Catch excep As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeEI)
            LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeEI, False)
        End Try     'End of "Try"
    End Sub

    ''' <summary>
    ''' Compares the installed version of each file listed in a section with its required version
    ''' and logs one aligned row per file. oForm's status label shows the file being checked.
    ''' </summary>
    Public Sub CompareFileVersions(ByVal sSection As String, ByVal bOptionalFiles As Boolean, ByRef oForm As frmMain)
        Dim vFiles As System.Collections.SortedList
        Dim vFileVer As String()
        Dim vReqFileVer As String()
        Dim bDotNetCase As Boolean
        Dim bGoodInGacCase As Boolean
        Dim iFile As Integer
        Dim iArray As Integer
        Dim sFileVers As String
        Dim sReqVers As String
        Dim sResult As String
        Dim sFileName As String
        Dim sDotNet As String
        Dim iNoOfFiles As Integer
        Dim sFilePath As String
        Dim vKeys As System.Collections.IList
        Dim sNativeEI As String = String.Empty

        Try
            System.Windows.Forms.Cursor.Current = Cursors.WaitCursor

            ' The keys are file names and the values are the required versions.
            vFiles = GetLists(sSection, True, vKeys)

            If vFiles.Count = 0 Then
                Exit Sub
            End If

            iNoOfFiles = vFiles.Count

            ' The section name selects the folder that holds the listed files. Every listed file
            ' name is appended to the folder with a trailing backslash.
            Select Case sSection
                Case "WINSYSDIR"
                    sFilePath = gsWinSysDir
                Case "WINDIR"
                    sFilePath = gsWinDir
                Case "TEMPDIR"
                    sFilePath = gsTempDir
                Case "VTDIR"
                    sFilePath = gsProductDir
                Case "VTDIRDlls"
                    sFilePath = gsProductDir & "\Dlls"
                Case "PLUGINS"
                    sFilePath = gsProductDir & "\Plugins"
                Case "ROOTDIR"
                    sFilePath = gsWinDrive
                Case "MSADO"
                    sFilePath = gsCommonDir & "\microsoft shared\ADO"
                Case "SYSADO"
                    sFilePath = gsCommonDir & "\system\ado"
                Case "MSDAO"
                    sFilePath = gsCommonDir & "\microsoft shared\dao"
            End Select

            sFilePath = sFilePath & "\"

            eLog(" ")
            eLog("Beginning File Comparison [" & sFilePath & "]: " & Now)
            eLog(iNoOfFiles & " Files to compare")
            eLog(" ")

            ' PadRight widths of 12, 33 and 20 align the columns. Longer text is not cut, so it
            ' pushes the following columns right.
            sResult = "Result".PadRight(12)
            sFileName = "FileName".PadRight(33)
            sFileVers = "Current Version".PadRight(20)
            sReqVers = "Required Version".PadRight(20)
            sDotNet = ".Net - DAC".PadRight(4)
            eLog(sResult & vbTab & sFileName & sFileVers & sReqVers & sDotNet)
            sResult = "------".PadRight(12)
            sFileName = "--------".PadRight(33)
            sFileVers = "---------------".PadRight(20)
            sReqVers = "----------------".PadRight(20)
            sDotNet = "----------".PadRight(4)
            eLog(sResult & vbTab & sFileName & sFileVers & sReqVers & sDotNet)
            ' Clears the dash text used for the header so that it does not carry into the first
            ' data row.
            sDotNet = ""
            For iFile = 0 To iNoOfFiles - 1
                sFileName = vKeys(iFile)
                oForm.lblstatus1.Text = sFileName
                oForm.Refresh()

                sReqVers = vFiles.GetByIndex(iFile)

                ' These three placeholders are replaced by the versions GetProductInfo derived.
                ' Any other value is used as written in the ini file.
                Select Case sReqVers
                    Case "MainVer"
                        sReqVers = msMainVer
                    Case "VB6MainVer"
                        sReqVers = msVB6MainVer
                    Case "InteropVer"
                        sReqVers = msInteropVer
                End Select

                ' Native files are read with FileVersionInfo. For .NET assemblies the assembly
                ' version is used, and the last column records whether the assembly is in the GAC.
                If FileExists(sFilePath & sFileName) Then
                    If IsValidTypeLibNET(sFilePath & sFileName) = False Then
                        sFileVers = FileVersionInfo.GetVersionInfo(sFilePath & sFileName).FileMajorPart & "." & FileVersionInfo.GetVersionInfo(sFilePath & sFileName).FileMinorPart & "." & FileVersionInfo.GetVersionInfo(sFilePath & sFileName).FileBuildPart & "." & FileVersionInfo.GetVersionInfo(sFilePath & sFileName).FilePrivatePart
                        sDotNet = " No"
                        bDotNetCase = False
                    Else
                        bDotNetCase = True
                        'Use GetAssemblyVersion to get the "Assembly Version" of a .NET assembly.
                        If IsAssemblyInGAC(sFileName, sFileVers) Then
                            'Assembly in GAC.
                            bGoodInGacCase = True
                            ' The column text reads ".NET - in GAC". "Yes - Yes" means a .NET
                            ' assembly found in the GAC, "Yes - No" means a .NET assembly outside
                            ' it, and "No" means a native file.
                            sDotNet = " Yes" & " - Yes"
                        Else
                            'Assembly not in GAC
                            sFileVers = GetAssemblyVersion(sFilePath & sFileName)
                            bGoodInGacCase = False
                            sDotNet = " Yes" & " - No"
                        End If
                    End If
                Else
                    sFileVers = "N/A"
                    sDotNet = ""
                End If

                If sFileVers <> "N/A" Then

                    vFileVer = Split(sFileVers, ".")
                    vReqFileVer = Split(sReqVers, ".")
                    sResult = "current:"

                    ' The loop runs over the installed version's parts. A non-numeric part ends it
                    ' with "*error*".
                    For iArray = 0 To UBound(vFileVer)
                        If IsNumeric(vFileVer(iArray)) Then
                            ' The parts are compared as Int16 numbers, so "10" ranks above "9". As
                            ' strings it would rank below.
                            If CType(vFileVer(iArray), Int16) < CType(vReqFileVer(iArray), Int16) Then
                                sResult = "*error*"
                                Exit For
                            ElseIf CType(vFileVer(iArray), Int16) > CType(vReqFileVer(iArray), Int16) Then
                                sResult = "newer:"
                                Exit For
                            End If
                        Else
                            sResult = "*error*"
                            Exit For
                        End If

                    Next
                Else
                    ' A file that does not exist counts as an error row.
                    sResult = "*error*"
                End If

                ' Padding is applied only after the comparison, so the comparison works on the
                ' unpadded strings.
                sResult = sResult.PadRight(12)
                sFileName = sFileName.PadRight(33)
                sFileVers = sFileVers.PadRight(20)
                sReqVers = sReqVers.PadRight(20)

                ' Missing optional files are meant to be left out of the log. Missing required
                ' files still produce an "*error*" row.
                If bOptionalFiles = False OrElse FileExists(sFilePath & sFileName) Then 'do not list if file not found, do not log
                    eLog(sResult & vbTab & sFileName & sFileVers & sReqVers & sDotNet)
                End If

            Next iFile

            System.Windows.Forms.Cursor.Current = Cursors.Default

        Catch excep As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeEI)
            LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeEI, False)
        End Try     'End of "Try"
    End Sub

    ''' <summary>
    ''' Logs, for .NET Framework 1.0, 1.1, 2.0, 3.0 and 3.5, whether it is installed and its service
    ''' pack level.
    ''' </summary>
    Public Sub CheckDotNetVersions()
        Dim versions() As CDotNetVersionInfo.FrameworkVersion
        Dim spLevels As SortedList
        Dim sNativeEI As String = String.Empty
        Try
            Dim sMsg As String = ""
            versions = New CDotNetVersionInfo.FrameworkVersion() {CDotNetVersionInfo.FrameworkVersion.Fx10, CDotNetVersionInfo.FrameworkVersion.Fx11, _
                                                                 CDotNetVersionInfo.FrameworkVersion.Fx20, CDotNetVersionInfo.FrameworkVersion.Fx30, _
                                                                 CDotNetVersionInfo.FrameworkVersion.Fx35}

            ' spLevels is filled by reference and keyed by FrameworkVersion. It is looked up for
            ' each installed version below.
            CDotNetVersionInfo.GetAllInstalledFrameworkSPLevel(spLevels)

            eLog(StrDup(40, "-") & "Checking .NET Installs" & StrDup(40, "-"))
            eLog(" ")

            For Each fxVersion As CDotNetVersionInfo.FrameworkVersion In versions
                sMsg = CDotNetVersionInfo.GetFrameworkName(fxVersion) & "  -  "
                If CDotNetVersionInfo.IsInstalled(fxVersion) Then
                    sMsg += "Installed"
                    ' A missing entry and a level of "0" both produce the "no service pack"
                    ' wording.
                    If spLevels.ContainsKey(fxVersion) AndAlso spLevels(fxVersion).ToString <> "0" Then
                        sMsg += ", SP " & spLevels(fxVersion).ToString
                    Else
                        sMsg += " (No service pack installed)"
                    End If
                Else
                    sMsg += "Not Installed"
                End If
                eLog(sMsg)
            Next

            eLog(" ")
            eLog(StrDup(39, "-") & "Done Checking .NET Installs" & StrDup(38, "-"))


        Catch excep As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeEI)
            LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeEI, False)
        End Try     'End of "Try"
    End Sub

    ''' <summary>
    ''' Writes the installed file version back into the ini file for each listed file whose version
    ''' differs from the stored value. Missing files and files with empty versions are left as they
    ''' are.
    ''' </summary>
    Public Sub UpdateINIFile(ByVal sSection As String, ByRef oForm As frmMain)
        Dim vFiles As System.Collections.SortedList
        Dim iFile As Integer
        Dim sFileName As String
        Dim sReqVers As String
        Dim sFileVers As String
        Dim iNoOfFiles As Integer
        Dim sFilePath As String
        Dim vKeys As System.Collections.IList
        Dim sNativeEI As String = String.Empty

        Try
            System.Windows.Forms.Cursor.Current = Cursors.WaitCursor

            vFiles = GetLists(sSection, True, vKeys)

            If vFiles.Count = 0 Then
                Exit Sub
            End If

            iNoOfFiles = vFiles.Count

            ' Covers a subset of the sections CompareFileVersions accepts.
            Select Case sSection
                Case "WINSYSDIR"
                    sFilePath = gsWinSysDir
                Case "WINDIR"
                    sFilePath = gsWinDir
                Case "TEMPDIR"
                    sFilePath = gsTempDir
                Case "VTDIR"
                    sFilePath = gsProductDir
                Case "VTDIRDlls"
                    sFilePath = gsProductDir & "\Dlls"
                Case "ROOTDIR"
                    sFilePath = gsWinDrive
            End Select

            sFilePath = sFilePath & "\"


            eLog("File Comparison [" & sSection & "]: " & Now)
            eLog(iNoOfFiles & " Files to compare")

            eLog("File Version, Reference Version ")

            eLog("--------------")
            For iFile = 0 To iNoOfFiles - 1

                sFileName = vKeys(iFile)
                sReqVers = vFiles.GetByIndex(iFile)
                oForm.lblstatus1.Text = sFileName
                oForm.Refresh()

                If FileExists(sFilePath & sFileName) Then
                    sFileVers = FileVersionInfo.GetVersionInfo(sFilePath & sFileName).FileMajorPart & "." & FileVersionInfo.GetVersionInfo(sFilePath & sFileName).FileMinorPart & "." & FileVersionInfo.GetVersionInfo(sFilePath & sFileName).FileBuildPart & "." & FileVersionInfo.GetVersionInfo(sFilePath & sFileName).FilePrivatePart
                Else
                    sFileVers = "N/A"
                End If

                ' The stored value is compared as written, without the placeholder substitution
                ' CompareFileVersions does. An entry holding "MainVer", for example, is
                ' overwritten whenever its file exists.
                If sFileVers <> sReqVers And sFileVers <> "N/A" And sFileVers <> "" Then
                    CIni.SaveStringToIni(gsAppPath & "\" & "Database" & "\" & "vtcln.ini", sSection, sFileName, sFileVers)
                End If
            Next iFile

            System.Windows.Forms.Cursor.Current = Cursors.Default

        Catch excep As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeEI)
            LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeEI, False)
        End Try     'End of "Try"
    End Sub

    ''' <summary>
    ''' Appends one line to the log file in AppPath. The file is opened and closed on every call, so
    ''' each line is on disk before the next one is written.
    ''' </summary>
    Public Sub eLog(ByVal sMsg As String)
        Const cLogFile As String = "vtclnlog.txt"
        Dim sNativeEI As String = String.Empty

        Try

            ' Trimming means eLog(" ") writes the same empty line as eLog(""). It also removes the
            ' leading tabs some callers add.
            sMsg = Trim(sMsg)

            ' FreeFile supplies an unused file number, so this call does not clash with other
            ' files opened through the VB file functions.
            Dim FileFree As Integer = FreeFile()
            FileOpen(FileFree, AppPath & "\" & cLogFile, OpenMode.Append)
            PrintLine(FileFree, sMsg)
            FileClose(FileFree)

        Catch excep As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeEI)
            LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeEI, False)
        End Try     'End of "Try"
    End Sub

    ''' <summary>
    ''' Reads the product executable name, display name and project ini name from the GENERAL
    ''' section. It then finds the product folder in the App Paths registry key and derives the
    ''' three reference versions from the executable's file version.
    ''' </summary>
    Friend Sub GetProductInfo(ByRef sProductExe As String, ByRef sProductName As String, ByRef sProductDir As String, ByRef sProductINI As String)
        Const SZINIFILE As String = "vtcln.ini"

        sProductExe = CIni.LoadStringFromIni(gsAppPath & "\" & "Database" & "\" & SZINIFILE, "GENERAL", "PRODUCT", "")
        sProductName = CIni.LoadStringFromIni(gsAppPath & "\" & "Database" & "\" & SZINIFILE, "GENERAL", "ProductName", "")
        sProductINI = CIni.LoadStringFromIni(gsAppPath & "\" & "Database" & "\" & SZINIFILE, "GENERAL", "ProjectINI", "")

        'Default version in case reading fail
        msMainVer = "0.0.0.0"
        msVB6MainVer = "0.0.0.0"
        msInteropVer = "0.0.0.0"


        ' Reads the "Path" value under App Paths\<exe>. A missing key returns "not found", which
        ' the next check compares without regard to case.
        sProductDir = ReadRegistry("HKEY_LOCAL_MACHINE", "SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\" & sProductExe, "Path")

        'Prod. Version differently to match corresponding files manifest
        If LCase(sProductDir) <> "not found" Then
            Log("VelmeVik(" & sProductExe & ") - Directory found")
            Log(sProductDir)

            Dim sMajor As String
            Dim sMinor As String
            Dim sBuild As String
            Dim sRev As String

            ' The four file version parts are kept as strings, so their lengths can be tested and
            ' digits padded below.
            sMajor = FileVersionInfo.GetVersionInfo(sProductDir & "\" & sProductExe).FileMajorPart
            sMinor = FileVersionInfo.GetVersionInfo(sProductDir & "\" & sProductExe).FileMinorPart
            sBuild = FileVersionInfo.GetVersionInfo(sProductDir & "\" & sProductExe).FileBuildPart
            sRev = FileVersionInfo.GetVersionInfo(sProductDir & "\" & sProductExe).FilePrivatePart

            If IsValidTypeLibNET(sProductDir & "\" & sProductExe) = True Then
                'for .net product
                msVB6MainVer = sMajor & "." & sBuild & ".0." & IIf(Len(sMinor) = 1, sMinor & "0", sMinor).ToString & IIf(Len(sBuild) = 1, sBuild & "0", sBuild).ToString
                msMainVer = sMajor & "." & sMinor & "." & sBuild & "." & sRev
                msInteropVer = sMajor & "." & sBuild & ".0.0"

            Else

                ' The native-executable scheme takes the first digit of the revision as a version
                ' part, so the log warns when the revision has fewer than four digits.
                If sRev.Length < 4 Then
                    Log("Version issue!!!! Make sure that VB60.Revision is four digits. I.e. Major cannot be 0, and build number at least 10!")
                End If

                'for vb6 product
                msVB6MainVer = sMajor & "." & sMinor & "." & sBuild & "." & sRev
                msMainVer = sMajor & "." & Mid(sRev, 1, 1) & "." & sMinor & "." & sBuild
                'msInteropVer should be the same regardless
                msInteropVer = sMajor & "." & sMinor & "." & "0" & "." & "0"

            End If

            If msMainVer = "0.0.0.0" Or msVB6MainVer = "0.0.0.0" Or msInteropVer = "0.0.0.0" Then
                Log("Unable To find default version")
            End If
        Else
            Log("VelmeVik Directory Not Found")
        End If
    End Sub

    ''' <summary>
    ''' Replaces occurrences of sChar in sStr in place, using the comparison mode given (binary or
    ''' text).
    ''' </summary>
    Public Sub ReplaceChar(ByRef sStr As String, ByVal sChar As String, ByVal sReplace As String, _
                                   ByVal nCompareMode As CompareMethod, ByVal bAll As Boolean)
        Dim nIndex As Integer
        Dim sTempStr As String
        Dim nLoop As Integer
        Dim sNativeEI As String = String.Empty

        Try

            nIndex = InStr(1, sStr, sChar, nCompareMode)

            ' The loop ends when no match remains. With bAll it also ends after 200 replacements,
            ' which stops a replacement that contains sChar from being matched forever.
            Do While nIndex > 0 And nLoop < 200

                sTempStr = Left(sStr, nIndex - 1)
                sTempStr = sTempStr & sReplace
                sTempStr = sTempStr & Mid(sStr, nIndex + Len(sChar))

                sStr = sTempStr

                ' With bAll, the search restarts at position 1, so text inserted by sReplace is
                ' searched again.
                If bAll = True Then
                    nIndex = InStr(1, sStr, sChar, nCompareMode)
                    nLoop = nLoop + 1
                Else
                    ' Without bAll, the search resumes just past the inserted text, so later
                    ' occurrences are still replaced but the replacement itself is not rescanned.
                    ' For "a--b", "-" to "+": matches at 2 and then 3 give "a++b".
                    nIndex = InStr(nIndex + Len(sReplace), sStr, sChar, nCompareMode)
                End If

            Loop

        Catch excep As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeEI)
            LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeEI, False)
        End Try     'End of "Try"
    End Sub

    ''' <summary>
    ''' Cuts a buffer string at its first null character and trims it. For example, "abc " followed
    ''' by nulls and "xyz" becomes "abc".
    ''' </summary>
    Public Sub FixZStr(ByRef sz As String)
        Dim sNativeEI As String = String.Empty

        Try
            Dim i As Integer
            ' InStr returns 0 when there is no null character, so a string without one is only
            ' trimmed.
            i = InStr(sz, vbNullChar)
            If i > 0 Then sz = Left(sz, i - 1)
            sz = Trim(sz)


        Catch excep As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeEI)
            LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeEI, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the all-users application data folder plus a vendor subfolder, creating the
    ''' subfolder if needed.
    ''' </summary>
    Public Function GetDirectoryCommonApplicationData() As String
        Dim sNativeEI As String = String.Empty
        Try
            Dim sAppDataDir As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData)
            ' An empty system path returns "", so no folder is created from a relative path.
            If sAppDataDir.Length = 0 Then Return ""

            ' CreateDirectory also creates any missing parent folders. An existing folder is left
            ' untouched.
            sAppDataDir &= "\Contoso Software"
            If Not System.IO.Directory.Exists(sAppDataDir) Then
                System.IO.Directory.CreateDirectory(sAppDataDir)
            End If
            Return sAppDataDir

        Catch excep As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeEI)
            LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeEI, False)
        End Try
    End Function

#End Region


End Module
