''' <summary>
''' Finds plug-in components of six kinds, first in a built-in DLL and then in the Plugins and SDK
''' folders, and records them in shared maps. One map goes from name to type name, one from type
''' name to file path, and for indicators, stops and systems a third goes from name to a live
''' instance. Each Initialize routine recreates its maps, loads its built-in DLL, raises a critical
''' error if that found nothing, then scans Plugins and SDK with a walker that calls a per-file
''' loader and adds counts into the caller's colPaths. Library objects only get a log name if
''' SetLogFileName ran earlier; the Terminate routines dispose live instances.
''' </summary>
Public Module modSDK

    ''' <summary>
    ''' Maps stop Name to type name. InitializeStops creates it with a case-insensitive comparer; it
    ''' stays Nothing until then.
    ''' </summary>
    Public gcolAllStops As SortedList
    ''' <summary>
    ''' Maps a stop's type name to the file it was loaded from, so the same type name cannot be
    ''' added twice.
    ''' </summary>
    Friend gcolAllStopsPath As SortedList
    ''' <summary>
    ''' Holds the live stop instance for each registered name. TerminateStops disposes these
    ''' instances and swaps in an empty list, but leaves the two name maps as they are.
    ''' </summary>
    Public gcolAllStopObjects As Generic.SortedList(Of String, ZenveLor.CPlottableBase)


    ''' <summary>
    ''' InitializeFilters creates this map and the path map empty, and no routine here adds entries
    ''' to them.
    ''' </summary>
    Friend gcolAllFilters As SortedList
    Friend gcolAllfiltersPath As SortedList


    ''' <summary>
    ''' Maps indicator Name to type name, compared case-insensitively, so the first loaded "RSI"
    ''' blocks a later "rsi".
    ''' </summary>
    Public gcolAllIndicators As SortedList
    Friend gcolAllIndicatorsPath As SortedList
    ''' <summary>
    ''' Keeps each accepted indicator instance alive under its name until TerminateIndicators
    ''' disposes them all.
    ''' </summary>
    Public gcolAllIndicatorObjects As Generic.SortedList(Of String, ZenveLor.CPlottableBase)

    ''' <summary>
    ''' Keyed by each system's ShortName, not its Name, both here and in the removal and lookup
    ''' routines.
    ''' </summary>
    Public gcolAllSystems As SortedList
    Friend gcolAllSystemsPath As SortedList
    ''' <summary>
    ''' Keyed by ShortName like gcolAllSystems, holding the live system instances until
    ''' TerminateSystems.
    ''' </summary>
    Public gcolAllSystemObjects As Generic.SortedList(Of String, ZenveLor.CPlottableBase)


    ''' <summary>
    ''' Measurements have no instance map, because their loader disposes each instance once it has
    ''' read the name.
    ''' </summary>
    Public gcolAllMeasurements As SortedList
    Friend gcolAllMeasurementsPath As SortedList


    ''' <summary>
    ''' Maps PrivoTra method name to type name. It holds only the methods that passed the library-ID
    ''' licence test at load time.
    ''' </summary>
    Public gcolAllPrivoTraMethods As SortedList
    Friend gcolAllPrivoTraMethodsPath As SortedList

    ''' <summary>
    ''' Built with the default string comparer, so unlike every other map here its keys are
    ''' case-sensitive: "Trend" and "trend" would both be accepted.
    ''' </summary>
    Public gcolAllStrategyBlocks As Generic.SortedList(Of String, String)
    Friend gcolAllStrategyBlocksPath As Generic.SortedList(Of String, String)

    ''' <summary>
    ''' Passed to every library object's InitError in GetLibraryByPath. It is Nothing if
    ''' SetLogFileName has not been called.
    ''' </summary>
    Private msLogFileName As String
    ''' <summary>
    ''' Library IDs for which a licence prompt has already been shown. The indicator and system
    ''' loaders share this list, so each unlicensed library prompts at most once per run however
    ''' many types or files carry its ID.
    ''' </summary>
    Private mcolPromptedForKey As New List(Of Int32)

    Public Sub SetLogFileName(ByVal sLogFileName As String)

        Dim sHeader As String = String.Empty
        Try

            ' The name is only stored here. Libraries created before this call keep whatever value
            ' they were given.
            msLogFileName = sLogFileName

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sHeader)
            ' The When filter runs FilterNativeException with the native exception pointers before
            ' the stack unwinds, and lets it fill sHeader. Only exceptions it accepts reach this
            ' handler, where they are logged with that header appended; the rest go on to the
            ' caller. The other guarded routines in this module use the same pattern.
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sHeader, False)
        End Try
    End Sub

    Public Sub ValidateTLIIsInstalled()

        Dim sHeader As String = String.Empty
        Dim oTLI As Object

        Try

            ' Looks up a COM object by its ProgID. A Nothing result means the type-library
            ' component is not registered.
            oTLI = VelnoMex.modTypeLibUtils.SafeGetObject("", "TLI.TLIApplication")
            If oTLI Is Nothing Then
                ZenveLor.modOTError.Log("TLI.TLIApplication not found! Can't use VB system libraries!")
                ' Logging comes first so the reason is written before CriticalError runs.
                ZenveLor.modOTError.CriticalError("TLI.TLIApplication (tlbinfo32.dll) not found! Reinstall the product, or contact technical support!")
            End If


        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sHeader)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sHeader, False)
        End Try
    End Sub

    Private Function IsDotNetPlugIn(ByVal sPath As String) As Boolean

        Dim sFile As String
        sFile = IO.Path.GetFileName(sPath)
        ' The test is a case-insensitive suffix check on the file name only. "Foo.NSL.dll" gives
        ' True, while "Foo.nsl" and "Foo.dll" give False.
        IsDotNetPlugIn = sFile.ToUpper.EndsWith(".NSL.DLL")
    End Function

    ''' <summary>
    ''' Renames a plug-in of another version to .IncompatibleVersion, replacing a file of that name
    ''' left by an earlier start.
    ''' </summary>
    Private Sub SetAsideIncompatible(ByVal sFile As String)
        ' File.Move raises an error when the target already exists, so an older set-aside copy is
        ' deleted first.
        If IO.File.Exists(sFile & ".IncompatibleVersion") Then IO.File.Delete(sFile & ".IncompatibleVersion")
        IO.File.Move(sFile, sFile & ".IncompatibleVersion")
    End Sub

    Public Function Parameters2String(ByVal afParams() As Single) As String

        Dim sHeader As String = String.Empty
        Dim i As Int32
        Dim sParams As String

        Try

            sParams = ""
            ' An empty array skips the loop and returns "". This keeps the trim below from running
            ' on an empty string.
            If afParams.GetLength(0) > 0 Then
                For i = 0 To afParams.GetLength(0) - 1
                    sParams = sParams & afParams(i) & ", "
                Next
                ' Each value was followed by ", ", so the last two characters are cut. For {1.5,
                ' 2} the loop builds "1.5, 2, " and the result is "1.5, 2".
                sParams = Microsoft.VisualBasic.Left$(sParams, Len(sParams) - 2)
            End If
            ' If an exception is caught, the function falls through and returns Nothing rather
            ' than "".
            Parameters2String = sParams

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sHeader)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sHeader, False)
        End Try
    End Function

    Public Function Parameters2String(ByVal oPlottable As ZenveLor.CPlottableBase) As String

        Dim sHeader As String = String.Empty
        Dim i As Int32
        Dim sParams As String

        Try

            sParams = ""
            ' Reads the values through ParameterValue(0 .. NumParameters-1) and joins them the
            ' same way as the array overload. For example, 3 and 14 give "3, 14", and no
            ' parameters give "".
            If oPlottable.NumParameters > 0 Then
                For i = 0 To oPlottable.NumParameters - 1
                    sParams = sParams & oPlottable.ParameterValue(i) & ", "
                Next
                sParams = Microsoft.VisualBasic.Left$(sParams, Len(sParams) - 2)
            End If
            Parameters2String = sParams

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sHeader)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sHeader, False)
        End Try
    End Function

    Friend Sub AddVBAScript(ByVal nType As ZenveLor.enumVBAScriptType, ByVal colVBAObjects As SortedList, ByVal colVBAPaths As SortedList, ByVal colObjects As Generic.SortedList(Of String, ZenveLor.CPlottableBase), ByVal sVBAProgIDPrefix As String)

        Dim i As Int32
        Dim oItem As ZenveLor.CPlottableBase
        Dim sName As String
        Dim sProgID As String
        Dim asFiles() As String

        ' Asks the script IDE for every script file of the given kind, then registers each file in
        ' turn.
        asFiles = VTVBA110.CIDE.GetScriptFiles(nType)

        For i = 0 To asFiles.Length - 1

            ' The ProgID is the prefix followed by the file name without its extension. With
            ' prefix "P" and file "C:\s\Trend.x" it becomes "PTrend".
            sProgID = sVBAProgIDPrefix & System.IO.Path.GetFileNameWithoutExtension(asFiles(i))

            ' The path map is filled only once per ProgID, so a repeated call for the same scripts
            ' does not raise a duplicate-key error.
            If Not colVBAPaths.Contains(sProgID) Then
                colVBAPaths.Add(sProgID, asFiles(i))
            End If

            ' An instance is created for every file, even one already registered, because its name
            ' can only be read from an instance.
            oItem = CVotingEngineLib.CreatePlottableObject(asFiles(i), sProgID)
            ' Stop scripts are keyed by ShortName, and all other kinds by Name.
            If nType = ZenveLor.enumVBAScriptType.enuStop Then
                sName = oItem.ShortName
            Else
                sName = oItem.Name
            End If


            ' The first script under a given name wins; a later file with the same name keeps only
            ' its path entry.
            If Not colVBAObjects.ContainsKey(sName) Then
                colVBAObjects.Add(sName, sProgID)
            End If

            ' An instance is kept only when an instance map is given and the name is new. In every
            ' other case it is disposed at once, so no unowned instance is left alive.
            If colObjects IsNot Nothing Then
                If Not colObjects.ContainsKey(sName) Then
                    colObjects.Add(sName, oItem)
                Else
                    oItem.Dispose()
                End If
            Else
                oItem.Dispose()
            End If


        Next

    End Sub

    Friend Sub DeleteVBAScript(ByVal sProgId As String, ByVal colVBAObjects As SortedList, ByVal colVBAPaths As SortedList, ByVal colActualObjects As Generic.SortedList(Of String, ZenveLor.CPlottableBase))


        Dim sName As String
        Dim oItem As ZenveLor.CPlottableBase

        sName = ""
        ' This is a reverse lookup by value: ContainsValue and IndexOfValue scan linearly, and the
        ' name comes from the key at that index. An unknown ProgID leaves all three maps
        ' untouched.
        If colVBAObjects.ContainsValue(sProgId) Then
            sName = colVBAObjects.GetKey(colVBAObjects.IndexOfValue(sProgId))
            colVBAObjects.Remove(sName)
            colVBAPaths.Remove(sProgId)
            If colActualObjects IsNot Nothing Then
                ' When an instance map is passed, it must hold this name: Item raises
                ' KeyNotFoundException otherwise. The instance is disposed before its entry is
                ' removed.
                oItem = colActualObjects.Item(sName)
                oItem.Dispose()
                colActualObjects.Remove(sName)
            End If
        End If


    End Sub

#Region "Indicators"
    Public Sub InitializeIndicators(ByVal sAppPath As String, ByVal colPaths As SortedList)

        Dim sHeader As String = String.Empty
        Dim oLibrary As ZenveLor.CLibraryBase

        Try


            ' All three maps are replaced, so a second call starts from empty maps and does not
            ' dispose earlier instances.
            gcolAllIndicators = New SortedList(New System.Collections.CaseInsensitiveComparer)
            gcolAllIndicatorsPath = New SortedList(New System.Collections.CaseInsensitiveComparer)
            gcolAllIndicatorObjects = New Generic.SortedList(Of String, ZenveLor.CPlottableBase)(System.StringComparer.CurrentCultureIgnoreCase)

            ' The built-in DLL is loaded without a wrapper and without licence checks, and its
            ' count is not added to colPaths.
            oLibrary = GetLibraryByPath(sAppPath, sAppPath & "\Dlls\VTIndicators110.dll")
            InitializeIndicatorsByDllPath(sAppPath & "\Dlls\VTIndicators110.dll", oLibrary, False, False)
            ' No indicator from the built-in DLL means it is missing or could not be read. This is
            ' treated as a broken installation.
            If gcolAllIndicators.Count = 0 Then
                ZenveLor.modOTError.CriticalError(ZenveLor.modLocalize.TL("The installation is corrupt! %1 is missing or not properly registered. ", sAppPath & "\Dlls\VTIndicators110.dll") & "Reinstall the product, or contact technical support.")
            End If

            ' Plugins is scanned before SDK, so on a name clash the Plugins indicator is kept.
            ' Only SDK files go through SDKAuthorized and get an SDK wrapper.
            InitializeIndicatorsByPath(sAppPath, sAppPath & "\Plugins\", "*.nsl*", colPaths, False, False)
            InitializeIndicatorsByPath(sAppPath, sAppPath & "\SDK\", "*.nsl*", colPaths, True, True)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sHeader)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sHeader, False)
        End Try
    End Sub

    ''' <summary>
    ''' Walks one folder's files matching the pattern, loads the indicators of each accepted file,
    ''' and adds each file's type count into colPaths under the bare file name. A file that holds
    ''' several kinds adds up across calls: 3 indicators and then 2 systems give 5.
    ''' </summary>
    Friend Sub InitializeIndicatorsByPath(ByVal sAppPath As String, ByVal sDir As String, ByVal sFile As String, ByVal colPaths As SortedList, ByVal bGenerateWrapper As Boolean, ByVal bSDK As Boolean)

        Dim sPath As String
        Dim iNumIndicators As Int32
        Dim oLibrary As ZenveLor.CLibraryBase
        Dim bSkipMZ2 As Boolean
        Dim bMoneyZone2Excluded As Boolean
        Dim bProcess As Boolean
        Dim sExt As String

        ' A missing folder is skipped silently, because the Plugins and SDK folders need not
        ' exist.
        If Not System.IO.Directory.Exists(sDir) Then
            Exit Sub
        End If

        ' Dir keeps a single search state for the process, and each Dir() call below continues it.
        ' Nothing inside this loop may start another Dir search, or the walk would jump to that
        ' search's results.
        sPath = Dir(sDir & sFile, FileAttribute.Normal)
        ' ExcludeMZ1 is evaluated for the first name and again for each next name. When the name
        ' is VTMoneyZoneTwo110.nsl.dll and that licence is held, it can drop
        ' VTMoneyZone110.nsl.dll's count from colPaths and its indicators from the maps.
        bSkipMZ2 = ExcludeMZ1(sDir, sPath, colPaths, True, False)
        Do While Len(sPath) > 0
            bProcess = True
            If StrComp(sPath, "VTMoneyZone110.nsl.dll", CompareMethod.Text) = 0 Then
                bProcess = Not bSkipMZ2
            End If
            If bProcess Then
                If bSDK Then
                    bProcess = SDKAuthorized(sDir, sPath)
                End If
            End If
            If bProcess Then
                sExt = IO.Path.GetExtension(sPath)
                ' The "*.nsl*" pattern matches both "X.nsl" and "X.nsl.dll", so extensions ".nsl"
                ' and ".dll" are accepted, in any case. A set-aside
                ' "X.nsl.dll.IncompatibleVersion" also matches the pattern but fails this test, so
                ' it is skipped on later starts.
                If StrComp(sExt, ".DLL", CompareMethod.Text) = 0 Or StrComp(sExt, ".nsl", CompareMethod.Text) = 0 Then

                    oLibrary = GetLibraryByPath(sAppPath, sDir & sPath)

                    iNumIndicators = InitializeIndicatorsByDllPath(sDir & sPath, oLibrary, bGenerateWrapper, True)
                    ' Zero is a valid count and still records the file. Only -1, meaning the file
                    ' could not be read for types, sends it to SetAsideIncompatible.
                    If iNumIndicators >= 0 Then
                        If colPaths.ContainsKey(sPath) Then
                            ' The existing value is read with CInt because the non-generic list
                            ' stores boxed objects. Adding to it keeps one running total per file
                            ' name.
                            colPaths.Item(sPath) = CInt(colPaths.Item(sPath)) + iNumIndicators
                        Else
                            colPaths.Add(sPath, iNumIndicators)
                        End If
                    Else
                        SetAsideIncompatible(sDir & sPath)
                    End If
                End If
            End If
            sPath = Dir()
            bSkipMZ2 = ExcludeMZ1(sDir, sPath, colPaths, True, False)
        Loop

    End Sub

    Private Function InitializeIndicatorsByDllPath(ByVal sPath As String, ByVal oLibrary As ZenveLor.CLibraryBase, ByVal bGenerateWrapper As Boolean, ByVal bAuthorize As Boolean) As Int32

        Dim adt As System.Type = GetType(ZenveLor.CIndicatorBase)
        Dim oIndicator As ZenveLor.CIndicatorBase
        Dim asNames() As String = Nothing
        Dim nCount As Short
        Dim i As Int32
        Dim iLicenseKey As Int32
        Dim iNumMoneyZone2 As Int32
        Dim dLastModified As Date
        Dim bMoneyZone2Loaded As Boolean
        Dim sLibraryKey As String
        Dim sDir As String

        ' The call fills asNames with type names deriving from CIndicatorBase and sets nCount. A
        ' False result makes the loader return -1 without creating anything.
        If VelnoMex.modTypeLibUtils.GetObjectsByBaseTypeNET(sPath, adt, asNames, nCount) Then

            ' The file's last write time is taken once and passed to each generated wrapper.
            dLastModified = IO.File.GetLastWriteTime(sPath)

            bMoneyZone2Loaded = False

            For i = 0 To nCount - 1

                oIndicator = CVotingEngineLib.CreatePlottableObject(sPath, asNames(i))
                oIndicator.Library = oLibrary

                If bAuthorize Then

                    ' The indicator's library ID is the licence key. The prompt shown by
                    ' SystemsAuthorization does not decide registration, because the indicator is
                    ' registered below whatever the answer.
                    iLicenseKey = oIndicator.LibraryID
                    If Not AuthorizedSystem(iLicenseKey) Then
                        If Not mcolPromptedForKey.Contains(iLicenseKey) Then
                            goSecurity.SystemsAuthorization(oLibrary, iLicenseKey, sPath)
                            mcolPromptedForKey.Add(iLicenseKey)
                        End If
                    End If

                End If

                sLibraryKey = IO.Path.GetFileName(sPath)
                ' For this file, types are skipped without a log entry when the MoneyZone2 licence
                ' is missing. On the first accepted type, ExcludeMZ1 removes the
                ' VTMoneyZone110.nsl.dll indicators from the same folder; colPaths is passed as
                ' Nothing, so only the maps change.
                If StrComp(sLibraryKey, "VTMoneyZoneTwo110.nsl.dll", CompareMethod.Text) = 0 Then
                    ' Only load the MZ2 indicators if license allows it
                    If Not goSecurity.AuthorizedMoneyZone2 Then Continue For
                    ' Make sure NOT to load indicators from MZ1
                    If Not bMoneyZone2Loaded Then
                        sDir = IO.Path.GetDirectoryName(sPath)
                        ExcludeMZ1(sDir, sLibraryKey, Nothing, True, False)
                        bMoneyZone2Loaded = True
                    End If
                End If

                ' This should never happen!
                If Len(Trim$(oIndicator.Name)) <> Len(oIndicator.Name) Then
                    ' Leading or trailing blanks change the length after Trim: " RSI" has length 4
                    ' but trims to 3. The indicator is logged and disposed.
                    ZenveLor.modOTError.Log(ZenveLor.modLocalize.TL("Indicator name cannot contain white space. Indicator '%1', defined in %2, is not valid!", oIndicator.Name, asNames(i)))
                    oIndicator.Dispose()
                ElseIf StrComp(oIndicator.Name, "Indicator", CompareMethod.Text) = 0 Or _
                        StrComp(oIndicator.Name, "Float", CompareMethod.Text) = 0 Then
                    ' The comparison ignores case, so "float" is rejected as well.
                    ZenveLor.modOTError.Log(ZenveLor.modLocalize.TL("Indicator '%1', defined in %2, is not valid! 'Indicator', and 'Float' are reserved indicator names.", oIndicator.Name, asNames(i)))
                    oIndicator.Dispose()
                ElseIf gcolAllIndicators.Contains(oIndicator.Name) Then
                    ' The first registration wins. The built-in DLL loads first, so a plug-in
                    ' cannot replace a built-in indicator of the same name.
                    ZenveLor.modOTError.Log(ZenveLor.modLocalize.TL("Indicator name is not unique! Indicator '%1' is defined in: %2 and in %3", oIndicator.Name, gcolAllIndicators(oIndicator.Name), asNames(i)))
                    oIndicator.Dispose()
                Else
                    ' All three maps are filled together, so a name present in one is present in
                    ' the others.
                    gcolAllIndicators.Add(oIndicator.Name, asNames(i))
                    gcolAllIndicatorsPath.Add(asNames(i), sPath)
                    gcolAllIndicatorObjects.Add(oIndicator.Name, oIndicator)
                    ' Only non-proprietary indicators are counted here, and this count feeds the
                    ' log line below, not the return value.
                    If Not oIndicator.Proprietary Then iNumMoneyZone2 += 1

                    If bGenerateWrapper Then
                        AddSDKWrapper(oIndicator, asNames(i), dLastModified)
                    End If
                End If

            Next

        Else
            ' -1 tells the walker that the file is incompatible and must be set aside.
            Return -1
        End If

        If iNumMoneyZone2 > 0 Then
            ' The file path is padded to 55 characters and the label to 25, so log lines from all
            ' kinds line up in columns.
            ZenveLor.modOTError.Log((sPath & ": ").PadRight(55) & "indicator-plugins: ".PadRight(25) & CStr(iNumMoneyZone2))
        End If

        ' The return counts every type found, including those rejected as invalid or duplicate.
        ' Four types with one duplicate still return 4.
        Return nCount

    End Function

    Friend Sub TerminateIndicators()

        Dim oIndicator As ZenveLor.CIndicatorBase

        If gcolAllIndicatorObjects IsNot Nothing Then
            For Each oIndicator In gcolAllIndicatorObjects.Values
                oIndicator.Dispose()
            Next
        End If

        ' A fresh empty list, with the same culture-aware case-insensitive comparer, replaces the
        ' disposed instances. Later lookups then see no instances rather than disposed ones.
        gcolAllIndicatorObjects = New Generic.SortedList(Of String, ZenveLor.CPlottableBase)(System.StringComparer.CurrentCultureIgnoreCase)

    End Sub

    Private Sub AddSDKWrapper(ByVal oIndicator As ZenveLor.CIndicatorBase, ByVal sProgID As String, ByVal dDllModified As DateTime)

        Dim oCreateWrapper As VTVBA110.CCreateWrapper

        ' The wrapper builder comes from GetInstance rather than New. Init must run before
        ' GenerateWrapper, and GetWrapper is read only after both.
        oCreateWrapper = VTVBA110.CCreateWrapper.GetInstance
        oCreateWrapper.Init(oIndicator, sProgID)
        oCreateWrapper.GenerateWrapper()
        ' The wrapper is added under the indicator's type name, together with the DLL's
        ' modification time.
        VTVBA110.modSDKWrapper.AddToModule(oCreateWrapper.GetWrapper, sProgID, dDllModified)

    End Sub

#End Region

#Region "Stops"

    Public Sub InitializeStops(ByVal sAppPath As String, ByVal colPaths As SortedList)

        Dim sHeader As String = String.Empty
        Dim oLibrary As ZenveLor.CLibraryBase

        Try


            ' Recreates the three stop maps, then loads the built-in stops DLL and raises a
            ' critical error if it yields no stop.
            gcolAllStops = New SortedList(New System.Collections.CaseInsensitiveComparer)
            gcolAllStopsPath = New SortedList(New System.Collections.CaseInsensitiveComparer)
            gcolAllStopObjects = New Generic.SortedList(Of String, ZenveLor.CPlottableBase)(System.StringComparer.CurrentCultureIgnoreCase)

            oLibrary = GetLibraryByPath(sAppPath, sAppPath & "\Dlls\VTStops110.dll")
            ' Stops have no licence check and no wrapper, and the built-in count is not added to
            ' colPaths.
            InitializeStopsByDllPath(sAppPath & "\Dlls\VTStops110.dll", oLibrary)
            If gcolAllStops.Count = 0 Then
                ZenveLor.modOTError.CriticalError(ZenveLor.modLocalize.TL("The installation is corrupt! %1 is missing or not properly registered. ", sAppPath & "\Dlls\VTStops110.dll") & "Reinstall the product, or contact technical support.")
            End If

            ' Plugins is scanned before SDK; only SDK files must pass SDKAuthorized.
            InitializeStopsByPath(sAppPath, sAppPath & "\Plugins\", "*.nsl*", colPaths, False)
            InitializeStopsByPath(sAppPath, sAppPath & "\SDK\", "*.nsl*", colPaths, True)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sHeader)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sHeader, False)
        End Try
    End Sub

    ''' <summary>
    ''' Walks one folder in the same way as the indicator walker, but without the MoneyZone checks.
    ''' Each readable file's stop count is added into colPaths, and unreadable ones are renamed
    ''' aside.
    ''' </summary>
    Private Sub InitializeStopsByPath(ByVal sAppPath As String, ByVal sDir As String, ByVal sFile As String, ByVal colPaths As SortedList, ByVal bSDK As Boolean)

        Dim sPath As String
        Dim iNumStops As Int32
        Dim sExt As String
        Dim oLibrary As ZenveLor.CLibraryBase
        Dim bProcess As Boolean

        If Not System.IO.Directory.Exists(sDir) Then
            Exit Sub
        End If

        sPath = Dir(sDir & sFile, FileAttribute.Normal)
        Do While Len(sPath) > 0

            bProcess = True
            If bSDK Then
                ' Checked for each file in the SDK folder only. A file that fails is neither
                ' counted nor set aside.
                bProcess = SDKAuthorized(sDir, sPath)
            End If

            sExt = IO.Path.GetExtension(sPath)
            If bProcess Then
                If StrComp(sExt, ".DLL", CompareMethod.Text) = 0 Or StrComp(sExt, ".nsl", CompareMethod.Text) = 0 Then

                    oLibrary = GetLibraryByPath(sAppPath, sDir & sPath)

                    iNumStops = InitializeStopsByDllPath(sDir & sPath, oLibrary)
                    If iNumStops >= 0 Then
                        If colPaths.ContainsKey(sPath) Then
                            colPaths.Item(sPath) = CInt(colPaths.Item(sPath)) + iNumStops
                        Else
                            colPaths.Add(sPath, iNumStops)
                        End If
                    Else
                        SetAsideIncompatible(sDir & sPath)
                    End If
                End If
            End If

            sPath = Dir()
        Loop
    End Sub

    Private Function InitializeStopsByDllPath(ByVal sPath As String, ByVal oLibrary As ZenveLor.CLibraryBase) As Int32

        Dim adt As System.Type = GetType(ZenveLor.CStopBase)
        Dim oStop As ZenveLor.CStopBase
        Dim asNames() As String = Nothing
        Dim nCount As Short
        Dim i As Int32

        Dim iNumStops As Int32

        If VelnoMex.modTypeLibUtils.GetObjectsByBaseTypeNET(sPath, adt, asNames, nCount) Then
            For i = 0 To nCount - 1
                ' Every type found is instantiated. Stops are keyed by Name here, while
                ' AddVBAScript keys stop scripts by ShortName.
                oStop = CVotingEngineLib.CreatePlottableObject(sPath, asNames(i))
                oStop.Library = oLibrary

                If gcolAllStops.Contains(oStop.Name) Then
                    ZenveLor.modOTError.Log(ZenveLor.modLocalize.TL("Stop name is not unique! Stop '%1' is defined in: %2 and in %3", oStop.Name, gcolAllStops(oStop.Name), asNames(i)))
                    ' Along with the log entry, a duplicate shows a modal message box, so loading
                    ' waits until the user closes it. The first stop keeps the name.
                    MsgBox(ZenveLor.modLocalize.TL("Stop name is not unique! Stop '%1' is defined in:\n" & _
                                                            "- %2 \n" & _
                                                            "\tand in \n" & _
                                                            "- %3", oStop.Name, gcolAllStops(oStop.Name), asNames(i)), MsgBoxStyle.Exclamation, "Duplicate Stop")
                Else
                    gcolAllStops.Add(oStop.Name, asNames(i))
                    gcolAllStopsPath.Add(asNames(i), sPath)
                    gcolAllStopObjects.Add(oStop.Name, oStop)
                    ' Only non-proprietary stops are counted for the log. The function returns
                    ' nCount, which includes duplicates and proprietary stops.
                    If Not oStop.Proprietary Then iNumStops += 1
                End If
            Next
        Else

            Return -1
        End If
        If iNumStops > 0 Then
            ZenveLor.modOTError.Log((sPath & ": ").PadRight(55) & "stop-plugins: ".PadRight(25) & CStr(iNumStops))
        End If

        Return nCount


    End Function

    Friend Sub TerminateStops()

        Dim oStop As ZenveLor.CStopBase

        If gcolAllStopObjects IsNot Nothing Then
            For Each oStop In gcolAllStopObjects.Values
                oStop.Dispose()
            Next
        End If

        ' The name maps stay filled after termination, so name and type-name lookups keep working.
        gcolAllStopObjects = New Generic.SortedList(Of String, ZenveLor.CPlottableBase)(System.StringComparer.CurrentCultureIgnoreCase)

    End Sub

#End Region

#Region "Filters"
    Public Sub InitializeFilters(ByVal sAppPath As String, ByVal colPaths As SortedList)

        Dim sHeader As String = String.Empty
        Dim oLibrary As ZenveLor.CLibraryBase

        Try


            ' Only empty filter maps are created. No filter DLL or folder is scanned, and colPaths
            ' is left unchanged.
            gcolAllFilters = New SortedList(New System.Collections.CaseInsensitiveComparer)
            gcolAllfiltersPath = New SortedList(New System.Collections.CaseInsensitiveComparer)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sHeader)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sHeader, False)
        End Try
    End Sub
#End Region

#Region "Systems"
    Public Sub InitializeSystems(ByVal sAppPath As String, ByVal colPaths As SortedList)

        Dim sHeader As String = String.Empty
        Dim oLibrary As ZenveLor.CLibraryBase

        Try


            ' Recreates the three system maps before loading. The built-in systems DLL follows,
            ' loaded without licence checks.
            gcolAllSystems = New SortedList(New System.Collections.CaseInsensitiveComparer)
            gcolAllSystemsPath = New SortedList(New System.Collections.CaseInsensitiveComparer)
            gcolAllSystemObjects = New Generic.SortedList(Of String, ZenveLor.CPlottableBase)(System.StringComparer.CurrentCultureIgnoreCase)

            oLibrary = GetLibraryByPath(sAppPath, sAppPath & "\Dlls\QuareRo.dll")
            InitializeSystemsByDllPath(sAppPath & "\Dlls\QuareRo.dll", oLibrary, False)
            ' An empty system map after the built-in DLL means a broken installation, and
            ' CriticalError is raised.
            If gcolAllSystems.Count = 0 Then
                ZenveLor.modOTError.CriticalError(ZenveLor.modLocalize.TL("The installation is corrupt! %1 is missing or not properly registered. ", sAppPath & "\Dlls\QuareRo.dll") & "Reinstall the product, or contact technical support.")
            End If


            ' Plugins is scanned before SDK. System loading from both folders checks licences,
            ' because the walker always passes True to the loader.
            InitializeSystemsByPath(sAppPath, sAppPath & "\Plugins\", "*.nsl*", colPaths, False)
            InitializeSystemsByPath(sAppPath, sAppPath & "\SDK\", "*.nsl*", colPaths, True)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sHeader)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sHeader, False)
        End Try
    End Sub

    ''' <summary>
    ''' Same walk as the stop walker, but the whole body is inside a guarded Try. A filtered
    ''' exception therefore ends the folder scan at the current file.
    ''' </summary>
    Public Sub InitializeSystemsByPath(ByVal sAppPath As String, ByVal sDir As String, ByVal sFile As String, ByVal colPaths As SortedList, ByVal bSDK As Boolean)

        Dim sHeader As String = String.Empty
        Try


            Dim sPath As String
            Dim iNumSystems As Int32
            Dim oLibrary As ZenveLor.CLibraryBase
            Dim bProcess As Boolean
            Dim sExt As String

            If Not System.IO.Directory.Exists(sDir) Then
                Exit Sub
            End If

            sPath = Dir(sDir & sFile, FileAttribute.Normal)
            Do While Len(sPath) > 0
                bProcess = True

                If bSDK Then
                    bProcess = SDKAuthorized(sDir, sPath)
                End If

                sExt = IO.Path.GetExtension(sPath)
                If bProcess Then

                    If StrComp(sExt, ".DLL", CompareMethod.Text) = 0 Or StrComp(sExt, ".nsl", CompareMethod.Text) = 0 Then

                        oLibrary = GetLibraryByPath(sAppPath, sDir & sPath)

                        ' If the loader catches an exception it returns 0, not -1, so such a file
                        ' is counted as empty and is not set aside.
                        iNumSystems = InitializeSystemsByDllPath(sDir & sPath, oLibrary, True)
                        If iNumSystems >= 0 Then
                            If colPaths.ContainsKey(sPath) Then
                                colPaths.Item(sPath) = CInt(colPaths.Item(sPath)) + iNumSystems
                            Else
                                colPaths.Add(sPath, iNumSystems)
                            End If
                        Else
                            SetAsideIncompatible(sDir & sPath)
                        End If

                    End If
                End If

                sPath = Dir()
            Loop

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sHeader)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sHeader, False)
        End Try
    End Sub

    'NOTE: Newer versions of the indicators are now including MZ1 already. 
    '      This small fix removes MZ1 from indicator and system dictionaries.
    '      This needs to be done before loading indicators and systems.
    Private Function ExcludeMZ1(ByVal sDir As String, ByVal sPath As String, ByRef colPaths As SortedList, ByVal bIndicator As Boolean, ByVal bSystem As Boolean) As Boolean
        ' Acts only when the file is VTMoneyZoneTwo110.nsl.dll and the MoneyZone2 licence is held.
        ' In every other case the function returns False, its default value.
        If StrComp(sPath, "VTMoneyZoneTwo110.nsl.dll", CompareMethod.Text) = 0 Then
            If goSecurity.AuthorizedMoneyZone2 Then

                ' With a colPaths list: if the older file's entry exists it is removed and the map
                ' cleanup below runs. If no entry exists, the function returns True and skips the
                ' cleanup. A Nothing list goes straight to the cleanup.
                If colPaths IsNot Nothing Then
                    If colPaths.Contains("VTMoneyZone110.nsl.dll") Then
                        colPaths.Remove("VTMoneyZone110.nsl.dll")
                    Else
                        Return True
                    End If
                End If

                If bIndicator Then
                    ' Builds the older file's path from the same folder and removes its
                    ' indicators, or its systems if bSystem is set.
                    RemoveLoadedIndicatorFromCollections(sDir & "\VTMoneyZone110.nsl.dll")
                ElseIf bSystem Then
                    RemoveLoadedSystemsFromCollections(sDir & "\VTMoneyZone110.nsl.dll")
                End If


            End If
        End If

    End Function

    ''' <summary>
    ''' The licence of a plug-in's library. 090's CSecurity.AuthorizedSystem answers only for a
    ''' library its table holds (SystemsAuthorization adds it) and throws for one it was not asked
    ''' about yet: such a library is not authorized, and the loader then asks for it.
    ''' </summary>
    Private Function AuthorizedSystem(ByVal nLibraryID As Integer) As Boolean
        Try
            Return goSecurity.AuthorizedSystem(nLibraryID)
        Catch ex As IndexOutOfRangeException
            Return False
        End Try
    End Function

    Private Function SDKAuthorized(ByVal sDir As String, ByVal sPath As String) As Boolean

        Dim oHandle As System.Runtime.Remoting.ObjectHandle
        Dim oIndicator As ZenveLor.ISDKAuthorize
        Try

            ' Create an instance of the first dot-net object found in the assembly.
            oHandle = Activator.CreateInstanceFrom(sDir & sPath, sPath.Substring(0, sPath.IndexOf(".")) & ".CAuthorize")
            ' Unwrap the new instance.
            oIndicator = oHandle.Unwrap
            ' The plug-in decides from the customer number whether it may load.
            SDKAuthorized = oIndicator.Authorized(goSecurity.CustomerNumber)

        Catch ex As Exception
            ' Any failure, such as no CAuthorize class, a load error or a failed cast, counts as
            ' authorized. SDK files without that class are therefore loaded.
            Return True
        End Try
    End Function

    Private Sub RemoveLoadedIndicatorFromCollections(ByVal sPath As String)
        Dim adt As System.Type
        Dim oIndicator As ZenveLor.CIndicatorBase
        Dim asNames() As String = Nothing
        Dim nCount As Short
        Dim i As Int32

        Try

            adt = GetType(ZenveLor.CIndicatorBase)
            ' Each indicator type in the older file is instantiated only to read its Name. The
            ' removals match the keys used at load time: name for two maps, type name for the path
            ' map. Removing a key that is not present leaves the list unchanged.
            If VelnoMex.modTypeLibUtils.GetObjectsByBaseTypeNET(sPath, adt, asNames, nCount) Then
                For i = 0 To nCount - 1
                    oIndicator = CVotingEngineLib.CreatePlottableObject(sPath, asNames(i))
                    gcolAllIndicators.Remove(oIndicator.Name)
                    gcolAllIndicatorsPath.Remove(asNames(i))
                    gcolAllIndicatorObjects.Remove(oIndicator.Name)
                Next

            End If
        Catch ex As Exception
            ' Callers receive a plain Exception that keeps only the original message.
            Throw New System.Exception(ex.Message)
        End Try
    End Sub

    Private Sub RemoveLoadedSystemsFromCollections(ByVal sPath As String)
        Dim adt As System.Type
        Dim oSystem As ZenveLor.CSystemBase
        Dim asNames() As String = Nothing
        Dim nCount As Short
        Dim i As Int32
        Try

            adt = GetType(ZenveLor.CSystemBase)
            ' Systems are removed by ShortName, matching how InitializeSystemsByDllPath keyed
            ' them.
            If VelnoMex.modTypeLibUtils.GetObjectsByBaseTypeNET(sPath, adt, asNames, nCount) Then
                For i = 0 To nCount - 1
                    oSystem = CVotingEngineLib.CreatePlottableObject(sPath, asNames(i))
                    gcolAllSystems.Remove(oSystem.ShortName)
                    gcolAllSystemsPath.Remove(asNames(i))
                    gcolAllSystemObjects.Remove(oSystem.ShortName)
                Next

            End If
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        End Try
    End Sub

    Public Function InitializeSystemsByDllPath(ByVal sPath As String, ByVal oLibrary As ZenveLor.CLibraryBase, ByVal bAuthorize As Boolean) As Int32

        Dim sHeader As String = String.Empty
        Try

            Dim adtSystem As System.Type = GetType(ZenveLor.CSystemBase)
            Dim oSystem As ZenveLor.CSystemBase
            Dim asNames() As String = Nothing
            Dim nCount As Short
            Dim i As Int32
            Dim iNumSystems As Int32
            Dim iLicenseKey As Int32

            ' False from the type scan returns -1, which makes the walker set the file aside.
            If VelnoMex.modTypeLibUtils.GetObjectsByBaseTypeNET(sPath, adtSystem, asNames, nCount) Then
                For i = 0 To nCount - 1
                    oSystem = CVotingEngineLib.CreatePlottableObject(sPath, asNames(i))
                    oSystem.Library = oLibrary

                    If bAuthorize Then
                        ' The licence flow is the same as for indicators: at most one prompt per
                        ' library ID per run, and the system is registered whatever the answer.
                        iLicenseKey = oSystem.LibraryID
                        If Not AuthorizedSystem(iLicenseKey) Then
                            If Not mcolPromptedForKey.Contains(iLicenseKey) Then
                                goSecurity.SystemsAuthorization(oLibrary, iLicenseKey, sPath)
                                mcolPromptedForKey.Add(iLicenseKey)
                            End If
                        End If

                    End If


                    ' Is it Unique?
                    If gcolAllSystems.Contains(oSystem.ShortName) Then
                        ' A duplicate ShortName is only logged: no message box is shown, and the
                        ' first system keeps the name.
                        ZenveLor.modOTError.Log(ZenveLor.modLocalize.TL("System name is not unique! System '%1' is defined in: %2 and in %3", oSystem.ShortName, gcolAllSystems(oSystem.ShortName), asNames(i)))
                    Else
                        gcolAllSystems.Add(oSystem.ShortName, asNames(i))
                        gcolAllSystemsPath.Add(asNames(i), sPath)
                        gcolAllSystemObjects.Add(oSystem.ShortName, oSystem)
                        If Not oSystem.Proprietary Then iNumSystems += 1
                    End If
                Next

            Else
                Return -1
            End If
            If iNumSystems > 0 Then
                ZenveLor.modOTError.Log((sPath & ": ").PadRight(55) & "system-plugins: ".PadRight(25) & CStr(iNumSystems))
            End If
            ' Returns every type found, including duplicates. If an exception is caught, the
            ' function falls through and returns 0.
            Return nCount

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sHeader)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sHeader, False)
        End Try
    End Function


    Private Function GetLibraryByPath(ByVal sAppPath As String, ByVal sPath As String) As ZenveLor.CLibraryBase

        Dim oLibrary As ZenveLor.CLibraryBase
        Dim adtLibrary As System.Type = GetType(ZenveLor.CLibraryBase)
        Dim oHandle As System.Runtime.Remoting.ObjectHandle

        Dim asNames() As String = Nothing
        Dim nCount As Short
        ' The Boolean result is ignored; only nCount decides. When no CLibraryBase type is found,
        ' the function returns Nothing, and callers store that as each component's Library.
        VelnoMex.modTypeLibUtils.GetObjectsByBaseTypeNET(sPath, adtLibrary, asNames, nCount)

        If nCount > 0 Then

            ' Create an instance of the first dot-net object found in the assembly.
            oHandle = Activator.CreateInstanceFrom(sPath, asNames(0))
            ' Unwrap the new instance.
            oLibrary = oHandle.Unwrap
            ' AppPath is set before InitError, and InitError gets the log file name stored by
            ' SetLogFileName.
            oLibrary.AppPath = sAppPath

            'NOTE: This is the Safest call
            oLibrary.InitError(sAppPath, msLogFileName)

            Return oLibrary
        Else
            Return Nothing
        End If

    End Function

    Friend Sub TerminateSystems()

        Dim oSystem As ZenveLor.CSystemBase


        If gcolAllSystemObjects IsNot Nothing Then
            For Each oSystem In gcolAllSystemObjects.Values
                oSystem.Dispose()
            Next
        End If

        ' The instance list is replaced with an empty one using the same comparer. gcolAllSystems
        ' and its path map stay filled.
        gcolAllSystemObjects = New Generic.SortedList(Of String, ZenveLor.CPlottableBase)(System.StringComparer.CurrentCultureIgnoreCase)

    End Sub

    Public Function GetNameFromProgId(ByVal sProgId As String, ByVal nType As ZenveLor.enuPlotType, ByRef bFound As Boolean) As String

        Dim sHeader As String = String.Empty
        Dim sName As String

        Try

            ' bFound is reset first, so an unknown type name, enuPlotTypeNone or an unlisted kind
            ' returns Nothing with bFound False.
            sName = Nothing
            bFound = False

            Select Case nType
                Case ZenveLor.enuPlotType.enuPlotTypeIndicator
                    ' The search is by value, so it is linear. ContainsValue compares with Equals,
                    ' which means the type name must match case exactly, while name keys match
                    ' without regard to case.
                    If gcolAllIndicators.ContainsValue(sProgId) Then
                        sName = gcolAllIndicators.GetKey(gcolAllIndicators.IndexOfValue(sProgId))
                        bFound = True
                    End If

                Case ZenveLor.enuPlotType.enuPlotTypeSystem
                    If gcolAllSystems.ContainsValue(sProgId) Then
                        sName = gcolAllSystems.GetKey(gcolAllSystems.IndexOfValue(sProgId))
                        bFound = True
                    End If

                Case ZenveLor.enuPlotType.enuPlotTypeMeasurement
                    If gcolAllMeasurements.ContainsValue(sProgId) Then
                        sName = gcolAllMeasurements.GetKey(gcolAllMeasurements.IndexOfValue(sProgId))
                        bFound = True
                    End If

                Case ZenveLor.enuPlotType.enuPlotTypeNone

            End Select
            Return sName
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sHeader)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sHeader, False)
        End Try

    End Function

    Public Function GetProgIDFromName(ByVal sName As String, ByVal nType As ZenveLor.enuPlotType, ByRef bFound As Boolean) As String

        Dim sHeader As String = String.Empty
        Dim sProgId As String
        Dim bDeleted As Boolean

        Try

            sProgId = Nothing
            bFound = False

            Select Case nType
                Case ZenveLor.enuPlotType.enuPlotTypeIndicator
                    ' Key lookups use the map's case-insensitive comparer, so "rsi" finds "RSI".
                    If gcolAllIndicators.ContainsKey(sName) Then
                        sProgId = gcolAllIndicators(sName)
                        bFound = True
                    End If

                Case ZenveLor.enuPlotType.enuPlotTypeSystem
                    If gcolAllSystems.ContainsKey(sName) Then
                        sProgId = gcolAllSystems(sName)
                        bFound = True
                    End If

                Case ZenveLor.enuPlotType.enuPlotTypeMeasurement
                    ' Measurements must already be initialised, because gcolAllMeasurements is
                    ' Nothing until InitializeMeasurements runs.
                    If gcolAllMeasurements.ContainsKey(sName) Then
                        sProgId = gcolAllMeasurements(sName)
                        bFound = True
                    End If

                Case ZenveLor.enuPlotType.enuPlotTypeNone

            End Select
            Return sProgId
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sHeader)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sHeader, False)
        End Try

    End Function

#End Region

#Region "Measurement"
    Public Sub InitializeMeasurements(ByVal sAppPath As String, ByVal colPaths As SortedList)

        Dim sHeader As String = String.Empty

        Try


            ' Only the name and path maps are made. Measurement instances are never kept.
            gcolAllMeasurements = New SortedList(New System.Collections.CaseInsensitiveComparer)
            gcolAllMeasurementsPath = New SortedList(New System.Collections.CaseInsensitiveComparer)


            ' No library object is made for measurements, unlike indicators, stops and systems.
            InitializeMeasurementsByDllPath(sAppPath & "\Dlls\VTMeasure110.dll")
            If gcolAllMeasurements.Count = 0 Then
                ZenveLor.modOTError.CriticalError(ZenveLor.modLocalize.TL("The installation is corrupt! %1 is missing or not properly registered. ", sAppPath & "\Dlls\VTMeasure110.dll") & "Reinstall the product, or contact technical support.")
            End If


            InitializeMeasurementsByPath(sAppPath & "\Plugins\", "*.nsl*", colPaths, False)
            InitializeMeasurementsByPath(sAppPath & "\SDK\", "*.nsl*", colPaths, True)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sHeader)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sHeader, False)
        End Try
    End Sub

    Private Sub InitializeMeasurementsByPath(ByVal sDir As String, ByVal sFile As String, ByVal colPaths As SortedList, ByVal bSDK As Boolean)

        Dim sPath As String
        Dim iNumMeasurements As Int32
        Dim sExt As String
        Dim bProcess As Boolean

        If Not System.IO.Directory.Exists(sDir) Then
            Exit Sub
        End If

        ' Walks the folder like the other walkers; measurements get no MoneyZone handling and no
        ' licence prompt.
        sPath = Dir(sDir & sFile, FileAttribute.Normal)
        Do While Len(sPath) > 0
            sExt = IO.Path.GetExtension(sPath)

            bProcess = True
            If bSDK Then
                bProcess = SDKAuthorized(sDir, sPath)
            End If

            If bProcess Then

                If StrComp(sExt, ".DLL", CompareMethod.Text) = 0 Or StrComp(sExt, ".nsl", CompareMethod.Text) = 0 Then
                    iNumMeasurements = InitializeMeasurementsByDllPath(sDir & sPath)
                    If iNumMeasurements >= 0 Then
                        If colPaths.ContainsKey(sPath) Then
                            colPaths.Item(sPath) = CInt(colPaths.Item(sPath)) + iNumMeasurements
                        Else
                            colPaths.Add(sPath, iNumMeasurements)
                        End If
                    Else
                        SetAsideIncompatible(sDir & sPath)
                    End If
                End If
            End If

            sPath = Dir()
        Loop
    End Sub

    Private Function InitializeMeasurementsByDllPath(ByVal sPath As String) As Int32
        Dim adt As System.Type = GetType(ZenveLor.CMeasurementBase)
        Dim oMeasurement As ZenveLor.CMeasurementBase
        Dim asNames() As String = Nothing
        Dim nCount As Short
        Dim i As Int32
        Dim iNumMeasurements As Int32
        Dim sHandle As String

        If VelnoMex.modTypeLibUtils.GetObjectsByBaseTypeNET(sPath, adt, asNames, nCount) Then
            For i = 0 To nCount - 1
                oMeasurement = CVotingEngineLib.CreatePlottableObject(sPath, asNames(i))

                ' A duplicate is logged and shown in a modal message box, and the first
                ' registration keeps the name.
                If gcolAllMeasurements.Contains(oMeasurement.Name) Then
                    ZenveLor.modOTError.Log(ZenveLor.modLocalize.TL("Measurement name is not unique! Measurement '%1' is defined in: %2 and in %3", oMeasurement.Name, gcolAllMeasurements(oMeasurement.Name), asNames(i)))
                    MsgBox(ZenveLor.modLocalize.TL("Measurement name is not unique! Measurement '%1' is defined in:\n" & _
                                                            "- %2 \n" & _
                                                            "\tand in \n" & _
                                                            "- %3", oMeasurement.Name, gcolAllMeasurements(oMeasurement.Name), asNames(i)), MsgBoxStyle.Exclamation, "Duplicate Measurement")
                Else
                    gcolAllMeasurements.Add(oMeasurement.Name, asNames(i))
                    gcolAllMeasurementsPath.Add(asNames(i), sPath)
                    ' Every accepted measurement is counted for the log, with no Proprietary
                    ' filter.
                    iNumMeasurements += 1
                End If
                ' The instance is disposed on both paths, whether accepted or duplicate, because
                ' only its name was needed.
                oMeasurement.Dispose()
            Next
        Else
            Return -1
        End If

        If iNumMeasurements > 0 Then
            ZenveLor.modOTError.Log((sPath & ": ").PadRight(55) & "measurement-plugins: ".PadRight(25) & CStr(iNumMeasurements))
        End If

        Return nCount
    End Function

#End Region

#Region "PrivoTra Methods"
    Public Sub InitializePrivoTraMethods(ByVal sAppPath As String, ByVal colPaths As SortedList)

        Dim sHeader As String = String.Empty
        Dim oPrivoTra As VelnoMex.CPrivoTraMethodBase
        Dim asMethodsNames() As String
        Dim i As Int32
        Dim iNumMethods As Int32
        Try


            gcolAllPrivoTraMethods = New SortedList(New System.Collections.CaseInsensitiveComparer)
            gcolAllPrivoTraMethodsPath = New SortedList(New System.Collections.CaseInsensitiveComparer)


            ' The built-in DLL is loaded first; no method surviving the licence filter counts as a
            ' broken installation.
            InitializePrivoTraMethodsByDllPath(sAppPath & "\Dlls\VTTradeThrottle110.dll")
            If gcolAllPrivoTraMethods.Count = 0 Then
                ZenveLor.modOTError.CriticalError(ZenveLor.modLocalize.TL("The installation is corrupt! %1 is missing or not properly registered. ", sAppPath & "\Dlls\VTTradeThrottle110.dll") & "Reinstall the product, or contact technical support.")
            End If


            InitializePrivoTraMethodsByPath(sAppPath & "\Plugins\", "*.nsl*", colPaths, False)
            InitializePrivoTraMethodsByPath(sAppPath & "\SDK\", "*.nsl*", colPaths, True)
            ' Each registered method is instantiated again from its type name, in the map's sorted
            ' key order, to collect the names for the UI.
            For i = 0 To gcolAllPrivoTraMethods.Count - 1

                oPrivoTra = CVotingEngineLib.CreatePrivoTraMethodObject(gcolAllPrivoTraMethods.GetByIndex(i).ToString)

                If oPrivoTra IsNot Nothing Then
                    ' The array grows by one for each created method. Three methods resize it to
                    ' 1, 2 and then 3 elements, and Nothing results leave no gap.
                    ReDim Preserve asMethodsNames(iNumMethods)
                    asMethodsNames(iNumMethods) = oPrivoTra.Name
                    iNumMethods += 1
                End If

            Next

            ' The array is still Nothing when no method could be created, and the UI is then not
            ' updated.
            If asMethodsNames IsNot Nothing Then
                VelnoMex.modUtilityMain.goOTProcessCallback.UpdatePrivoTraUI(asMethodsNames)
            End If

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sHeader)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sHeader, False)
        End Try
    End Sub

    ''' <summary>
    ''' Same folder walk as the other kinds; SDK files must pass SDKAuthorized, and counts are added
    ''' into colPaths.
    ''' </summary>
    Private Sub InitializePrivoTraMethodsByPath(ByVal sDir As String, ByVal sFile As String, ByVal colPaths As SortedList, ByVal bSDK As Boolean)

        Dim sPath As String
        Dim iNumPrivoTra As Int32
        Dim sExt As String
        Dim bProcess As Boolean

        If Not System.IO.Directory.Exists(sDir) Then
            Exit Sub
        End If

        sPath = Dir(sDir & sFile, FileAttribute.Normal)

        Do While Len(sPath) > 0
            sExt = IO.Path.GetExtension(sPath)
            bProcess = True
            If bSDK Then
                bProcess = SDKAuthorized(sDir, sPath)
            End If

            If bProcess Then

                If StrComp(sExt, ".DLL", CompareMethod.Text) = 0 Or StrComp(sExt, ".nsl", CompareMethod.Text) = 0 Then
                    iNumPrivoTra = InitializePrivoTraMethodsByDllPath(sDir & sPath)
                    If iNumPrivoTra >= 0 Then
                        If colPaths.ContainsKey(sPath) Then
                            colPaths.Item(sPath) = CInt(colPaths.Item(sPath)) + iNumPrivoTra
                        Else
                            colPaths.Add(sPath, iNumPrivoTra)
                        End If
                    Else
                        SetAsideIncompatible(sDir & sPath)
                    End If
                End If
            End If
            sPath = Dir()
        Loop

    End Sub

    Private Function InitializePrivoTraMethodsByDllPath(ByVal sPath As String) As Int32
        Dim asNames() As String = Nothing
        Dim nCount As Short
        Dim adt As System.Type = GetType(VelnoMex.CPrivoTraMethodBase)

        If VelnoMex.modTypeLibUtils.GetObjectsByBaseTypeNET(sPath, adt, asNames, nCount) Then
            Dim i As Int32
            Dim oPrivoTraMethod As VelnoMex.CPrivoTraMethodBase
            Dim oHandle As System.Runtime.Remoting.ObjectHandle
            Dim iNumPrivoTra As Int32

            For i = 0 To nCount - 1
                ' Methods are made directly with Activator.CreateInstanceFrom and unwrapped, not
                ' through CVotingEngineLib, and are not kept after the name is read.
                oHandle = Activator.CreateInstanceFrom(sPath, asNames(i))
                ' Unwrap the new instance.
                oPrivoTraMethod = oHandle.Unwrap
                ' The duplicate check runs before the licence test, so only a name already
                ' accepted can trigger the message box.
                If gcolAllPrivoTraMethods.Contains(oPrivoTraMethod.Name) Then
                    ZenveLor.modOTError.Log(ZenveLor.modLocalize.TL("PrivoTra Method name is not unique! Method '%1' is defined in: %2 and in %3", oPrivoTraMethod.Name, gcolAllPrivoTraMethods(oPrivoTraMethod.Name), asNames(i)))
                    MsgBox(ZenveLor.modLocalize.TL("PrivoTra Method name is not unique! Method '%1' is defined in:\n" & _
                                                            "- %2 \n" & _
                                                            "\tand in \n" & _
                                                            "- %3", oPrivoTraMethod.Name, gcolAllPrivoTraMethods(oPrivoTraMethod.Name), asNames(i)), MsgBoxStyle.Exclamation, "Duplicate PrivoTra Method")
                Else
                    ' Library ID 0 is always accepted. 267 needs AuthorizedPrivoTra and 262 needs
                    ' AuthorizedTradeEqualizer. Any other ID, or a missing licence, drops the
                    ' method without a log entry.
                    If oPrivoTraMethod.LibraryID = 0 OrElse _
                            (goSecurity.AuthorizedPrivoTra AndAlso oPrivoTraMethod.LibraryID = 267) OrElse _
                            (goSecurity.AuthorizedTradeEqualizer AndAlso oPrivoTraMethod.LibraryID = 262) Then

                        gcolAllPrivoTraMethods.Add(oPrivoTraMethod.Name, asNames(i))
                        gcolAllPrivoTraMethodsPath.Add(asNames(i), sPath)
                        iNumPrivoTra += 1
                    End If
                End If
            Next

            If iNumPrivoTra > 0 Then
                ZenveLor.modOTError.Log((sPath & ": ").PadRight(55) & "privotramethods-plugins: ".PadRight(25) & CStr(iNumPrivoTra))
            End If
        Else
            Return -1
        End If

        ' nCount includes methods dropped by the licence test, so a file whose methods were all
        ' rejected still returns a positive count.
        Return nCount
    End Function
#End Region


#Region "Strategy Blocks"

    Public Sub InitializeStrategyBlocks(ByVal sAppPath As String, ByVal colPaths As SortedList)

        Dim sHeader As String = String.Empty

        Try


            ' Created without a comparer, so names are matched case-sensitively.
            gcolAllStrategyBlocks = New Generic.SortedList(Of String, String)
            gcolAllStrategyBlocksPath = New Generic.SortedList(Of String, String)



            ' The built-in strategy blocks come from VTVotingEngine110.dll in the Dlls folder,
            ' with the same critical error if none are found.
            InitializeStrategyBlocksByDllPath(sAppPath & "\Dlls\VTVotingEngine110.dll")
            If gcolAllStrategyBlocks.Count = 0 Then
                ZenveLor.modOTError.CriticalError(ZenveLor.modLocalize.TL("The installation is corrupt! %1 is missing or not properly registered. ", sAppPath & "\Dlls\VTVotingEngine110.dll") & "Reinstall the product, or contact technical support.")
            End If

            ' Neither folder is checked with SDKAuthorized for strategy blocks, and the walker has
            ' no flag for it.
            InitializeStrategyBlocksByPath(sAppPath & "\Plugins\", "*.nsl*", colPaths)
            InitializeStrategyBlocksByPath(sAppPath & "\SDK\", "*.nsl*", colPaths)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sHeader)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sHeader, False)
        End Try
    End Sub


    Private Sub InitializeStrategyBlocksByPath(ByVal sDir As String, ByVal sFile As String, ByVal colPaths As SortedList)

        Dim sPath As String
        Dim iNumStrategyBlocks As Int32
        Dim sExt As String

        If Not System.IO.Directory.Exists(sDir) Then
            Exit Sub
        End If

        sPath = Dir(sDir & sFile, FileAttribute.Normal)
        Do While Len(sPath) > 0
            sExt = IO.Path.GetExtension(sPath)
            ' Same extension filter and counting as the other walkers; a -1 result sets the file
            ' aside.
            If StrComp(sExt, ".DLL", CompareMethod.Text) = 0 Or StrComp(sExt, ".nsl", CompareMethod.Text) = 0 Then
                iNumStrategyBlocks = InitializeStrategyBlocksByDllPath(sDir & sPath)
                If iNumStrategyBlocks >= 0 Then
                    If colPaths.ContainsKey(sPath) Then
                        colPaths.Item(sPath) = CInt(colPaths.Item(sPath)) + iNumStrategyBlocks
                    Else
                        colPaths.Add(sPath, iNumStrategyBlocks)
                    End If
                Else
                    SetAsideIncompatible(sDir & sPath)
                End If
            End If
            sPath = Dir()
        Loop
    End Sub

    Private Function InitializeStrategyBlocksByDllPath(ByVal sPath As String) As Int32
        Dim adt As System.Type = GetType(ZenveLor.CStrategyBlockBase)
        Dim oStrategyBlock As ZenveLor.CStrategyBlockBase
        Dim asNames() As String = Nothing
        Dim nCount As Short
        Dim i As Int32
        Dim iNumStrategyBlocks As Int32


        If VelnoMex.modTypeLibUtils.GetObjectsByBaseTypeNET(sPath, adt, asNames, nCount) Then
            For i = 0 To nCount - 1
                ' Blocks are created through CreateStrategyBlock, and only Name is read; no
                ' instance is stored.
                oStrategyBlock = CVotingEngineLib.CreateStrategyBlock(sPath, asNames(i))

                ' ContainsKey is case-sensitive here, so only an exact name match counts as a
                ' duplicate.
                If gcolAllStrategyBlocks.ContainsKey(oStrategyBlock.Name) Then
                    ZenveLor.modOTError.Log(ZenveLor.modLocalize.TL("StrategyBlock name is not unique! StrategyBlock '%1' is defined in: %2 and in %3", oStrategyBlock.Name(), gcolAllStrategyBlocks(oStrategyBlock.Name()), asNames(i)))
                    MsgBox(ZenveLor.modLocalize.TL("StrategyBlock name is not unique! StrategyBlock '%1' is defined in:\n" & _
                                                            "- %2 \n" & _
                                                            "\tand in \n" & _
                                                            "- %3", oStrategyBlock.Name(), gcolAllStrategyBlocks(oStrategyBlock.Name()), asNames(i)), MsgBoxStyle.Exclamation, "Duplicate StrategyBlock")
                Else
                    gcolAllStrategyBlocks.Add(oStrategyBlock.Name(), asNames(i))
                    gcolAllStrategyBlocksPath.Add(asNames(i), sPath)
                    iNumStrategyBlocks += 1
                End If
            Next
        Else
            Return -1
        End If

        ' Every accepted block is counted for the log line; the return value also includes
        ' duplicates.
        If iNumStrategyBlocks > 0 Then
            ZenveLor.modOTError.Log((sPath & ": ").PadRight(55) & "stategyblock-plugins: ".PadRight(25) & CStr(iNumStrategyBlocks))
        End If

        Return nCount
    End Function

#End Region

#Region "Version"

    Public Sub UpdateVersion(ByRef oIni As VelnoMex.CIni)
        Dim sHeader As String = String.Empty
        Try
            ' A missing key reads as "", which is the default given to LoadData.
            Dim sGeneralVersion As String = oIni.LoadData("Default", "Version", "")
            Dim sStrategyVersion As String = oIni.LoadData("General", "StrategyVersion", "")
            ' On the first run without StrategyVersion, the old Default Version is copied there
            ' before being overwritten. For example, Version "X" with no StrategyVersion ends with
            ' StrategyVersion "X".
            If sStrategyVersion = "" Then
                oIni.SaveData("General", "StrategyVersion", sGeneralVersion)
                oIni.SaveData("Default", "Version", "2005 R1")
            Else
                ' Both branches write the same fixed Version string. Only the first run copies the
                ' earlier value, and later runs leave StrategyVersion unchanged.
                oIni.SaveData("Default", "Version", "2005 R1")
            End If

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sHeader)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sHeader, False)
        End Try
    End Sub

#End Region


End Module
