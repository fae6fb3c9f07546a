' Turns user scripts kept in folders under the user's VBA directory into compiled assemblies, and
' passes the results to the editor window and to registered subscribers. Compile takes a compile
' type, CompileDLLs maps it to one or more projects, and CompileDLL asks IsOutdatedDLL, through
' the INI stats file, whether a project must be rebuilt. An up-to-date project reloads its saved
' assembly. Otherwise each script is parsed by ParseScript into a copy in Temp, and those copies
' are handed to the project's CVBCompiler. The global project must be compiled first, because
' other projects link to the compiler stored under the global key, and user-defined projects come
' before the groups that link to custom projects. After a build, compile notifications rebuild
' their delegates and script subscribers are told in priority order.
Option Explicit On
Option Strict On

Imports System.Reflection
Imports ZenveLor
Imports VelnoMex
Imports VTLanguage110
Imports NorraVel

Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.Runtime.InteropServices

''' <summary>
''' Exposed to COM. The three GUIDs are, in order, the class, interface and events identifiers that
''' COM clients bind to, so they have to stay fixed for existing registrations to keep working.
''' </summary>
<ComClass("CD498C04-8D10-483E-A2E8-95708FCE89E0", "4FE248F4-0092-49A0-B938-02794BEEA31A", "05C41A26-08B4-4939-A4F7-87E0784C1E6F")> _
Public Class CIDE
    Implements IDisposable, ICIDE

#Region " VBA LAYER - CIDE CLASS "

    '=================================================================================================================
    'This whole section is dedicated to the compiling of VBA scripts
    '=================================================================================================================
    Public Structure VBAErrorMsg
        ''' <summary>
        ''' One error record, as read by ConvertErrorMsgIntoString and DeleteFailedScripts. sName is
        ''' the script file name, which DeleteFailedScripts passes straight to DeleteScript. nLine
        ''' is the line number shown when asked for. sDescription is the message text.
        ''' </summary>
        Dim sName As String
        Dim nLine As Integer
        Dim sDescription As String
    End Structure

    Public Const sERRORFILENAME As String = "FileName"
    Public Const sERRORLINE As String = "Line"
    Public Const sERRORITEMSEP As String = ";"
    Public Const sERRORVALUESEP As String = ":"

    ''' <summary>
    ''' Prefixes that GetVBAProgID joins with a script's file name without extension. For example,
    ''' an indicator script RSI.txt gets the ID VBAIndicator.RSI. Subscribers receive these IDs in
    ''' delete notifications.
    ''' </summary>
    Public Const VBAINDICATORID As String = "VBAIndicator."
    Public Const VBASYSTEMID As String = "VBASystem."
    Public Const VBASTOPID As String = "VBAStop."
    Public Const VBAFILTERID As String = "VBAFilter."
    Public Const VBAMEASUREMENTID As String = "VBAMeasurement."
    Public Const VBAQUICKINDICATORID As String = "VBAQuickIndicator."

    ''' <summary>
    ''' States of the scan in RestoreFromUniqueVBAIdentifier. In enuNone, letters and digits are
    ''' copied. enuUnderscore means an escape underscore has just been read. enuCharCode collects
    ''' decimal digits of a character code until the closing underscore.
    ''' </summary>
    Private Enum enuVBAIdentifierState
        enuNone
        enuCharDigit
        enuUnderscore
        enuCharCode
    End Enum

    ''' <summary>
    ''' One CVBCompiler per project, keyed by its NameSpaceName. Entries live for the whole session,
    ''' so up-to-date projects keep their loaded assembly and later projects can reference them.
    ''' GetDelegate and GetVBAArgType walk this list in key order.
    ''' </summary>
    Private mcolVBCompilers As SortedList(Of String, CVBCompiler)
    ''' <summary>
    ''' Last ID handed out by AddVBAScriptNotification. It only grows, so larger IDs belong to later
    ''' registrations.
    ''' </summary>
    Private mnNotifyUniqueID As Integer
    Friend WithEvents mfrmIDE As frmIDE
    Private moListener As CListener
    ''' <summary>
    ''' Script subscribers keyed by their unique ID. Because the list is sorted by that ID, each
    ''' priority pass visits subscribers in the order they registered.
    ''' </summary>
    Private mcolNotify As SortedList(Of Integer, IOTVBAScriptNotify)
    ''' <summary>
    ''' Maps each script file name to a table from generated-code line to script line, both counted
    ''' from 0. ParseDLL fills it and AddRuntimeError reads it. The key is the bare file name, so a
    ''' later script with the same name replaces the earlier table.
    ''' </summary>
    Private moHashNameLineTable As Dictionary(Of String, SortedList(Of Integer, Integer))

    ''' <summary>
    ''' Project name and stats INI section of the global project. The compiler key and the stats
    ''' lookups for the global assembly are both built from it.
    ''' </summary>
    Private Const msGLOBAL As String = "Global"
    ''' <summary>
    ''' Start of every generated assembly name, which has the form PREFIX &amp; AppName &amp; "_"
    ''' &amp; project. DeleteAllVBAStrategyDLLs matches on it so that it only considers files named
    ''' this way.
    ''' </summary>
    Friend Const PREFIX As String = "tmpVBA"
    ''' <summary>
    ''' Path of the INI stats file. For each project section it holds the last build's newest script
    ''' time, the path hash, the assembly path, the version and copies of the global and SDK wrapper
    ''' stats. It is shared by all instances.
    ''' </summary>
    Private Shared msStatsFile As String
    ''' <summary>
    ''' Projects whose older numbered files in Temp have already been removed this session. This
    ''' makes the cleanup in CompileDLL run at most once per project.
    ''' </summary>
    Private mcolProjectsCleanup As Specialized.StringCollection

#Region " General Utilities "

    ''' <summary>
    ''' Prefix of the generated module name for each script. ParseScript passes MODULEPREFIX &amp;
    ''' script name to the parser, and GetVBAArgType searches assemblies for that same module name,
    ''' so both depend on this one constant.
    ''' </summary>
    Public Const MODULEPREFIX As String = "_mod"
    ''' <summary>
    ''' Folder names below the user application path, each starting with a backslash so they can be
    ''' concatenated directly, e.g. UserAppPath &amp; VBA_DIRECTORY &amp; VBA_TEMPDIRECTORY.
    ''' </summary>
    Public Const VBA_DIRECTORY As String = "\VBA"
    Public Const VBA_EXTENSION As String = ".txt"
    Public Const VBNET_EXTENSION As String = ".vb"
    ''' <summary>
    ''' Temp receives the parsed script copies, the numbered assemblies and their pdb files for
    ''' every project.
    ''' </summary>
    Friend Const VBA_TEMPDIRECTORY As String = "\Temp"
    Friend Const VBA_STRATEGIES As String = "\Strategies"
    Friend Const VBA_LISTS As String = "\Lists"
    Friend Const VBA_COLORCHARTS As String = "\ColorCharts"
    Friend Const VBA_TRADEPLANS As String = "\TradePlans"
    Friend Const VBA_SETUPS As String = "\Setups"
    Friend Const VBA_DYNAMICTRENDS As String = "\DynamicTrends"
    Friend Const VBA_OPTIONTARGETS As String = "\OptionTargets"
    Friend Const VBA_TRADESCOPES As String = "\TradeScopes"
    Friend Const VBA_DSSSIGNALRANKS As String = "\DSSSignalRanks"
    Friend Const VBA_DSSMARKETFILTERS As String = "\DSSMarketFilters"
    Friend Const VBA_ALERTS As String = "\Alerts"
    Friend Const VBA_QUICKINDICATORS As String = "\QuickIndicators"

    ''' <summary>
    ''' Startup sequence. It first refreshes the shipped script folders. If the executing assembly
    ''' version differs from the one last recorded, it wipes Temp and the stats file, then records
    ''' the new version. Finally it builds the global project and every user-defined project. If the
    ''' exception filter catches an error, the function ends without a Return and yields False.
    ''' </summary>
    Public Function InitCompileGlobals() As Boolean

        Dim sFilter As String = String.Empty
        Dim sErrorLog As String = Nothing

        Try
            UpdateDalrizaScripts()

            ' Cleanup and the version update only run when Temp exists. Without Temp the recorded
            ' version stays as it was until a later start finds the folder.
            If System.IO.Directory.Exists(modAppUtils.UserAppPath & VBA_DIRECTORY & VBA_TEMPDIRECTORY) Then
                If VersionChanged() Then
                    goProcess.ProcessMajor = "Cleaning up temporary files..."
                    ' The stats file is deleted along with the files, so every later IsOutdatedDLL
                    ' call finds no saved version and reports the project as outdated. All
                    ' projects therefore rebuild under the new version.
                    DeleteAllVBAFiles(modAppUtils.UserAppPath & VBA_DIRECTORY & VBA_TEMPDIRECTORY, "*", True)
                    UpdateVersion()
                    goProcess.ProcessMajor = ""
                End If
            End If

            ' Date.MinValue has 0 ticks. IsOutdatedDLL reads 0 as "no known date" and falls back
            ' to the scripts' own last write times.
            Return Compile(enuVBACompileProject.enuCompileAllUserDefinedGlobal, "", False, False, False, False, Date.MinValue, sErrorLog)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)

        End Try

    End Function

    ''' <summary>
    ''' _Terminate runs before anything else is released. The compiler and subscriber collections
    ''' are then replaced with empty ones rather than cleared to Nothing. goIDE is cleared before
    ''' the form is disposed, so GetInstance returns Nothing afterwards.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose

        Dim sFilter As String = String.Empty

        Try
            _Terminate()

            'Reset colections:
            mcolVBCompilers = New SortedList(Of String, CVBCompiler)(StringComparer.CurrentCultureIgnoreCase)

            mcolCompileNotification = Nothing

            'Dispose of resources;
            moListener.Dispose()
            moListener = Nothing

            'Reset colections:
            mcolNotify = New SortedList(Of Integer, IOTVBAScriptNotify)

            goIDE = Nothing
            Me.mfrmIDE.Dispose()
            Me.mfrmIDE = Nothing

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)

        End Try

    End Sub

#End Region

#Region " Compile Notification "

    Private mcolCompileNotification As System.Collections.Hashtable

    Private Function DumpNotifyObjects() As Boolean

        Dim oNotify As ICompileNotification

        For Each oNotify In mcolCompileNotification.Values
        Next oNotify

        Return True

    End Function

    ''' <summary>
    ''' Number of compile notifications registered through AddCompileNotification and not yet
    ''' removed.
    ''' </summary>
    Public Function NumNotifyObjects() As Integer

        Dim sFilter As String = String.Empty

        Try
            NumNotifyObjects = mcolCompileNotification.Count
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)
        End Try

    End Function

    ''' <summary>
    ''' Builds one text block per compile notification: a header with its name and key, then its
    ''' StackTrace text and a blank line. Each object is cast to CPlottableBase to read Name, so
    ''' CType throws if a registered object is of another class.
    ''' </summary>
    Public Function NotifyObjectsStackTrace() As String

        Dim sFilter As String = String.Empty

        Try
            Dim sTrace As String = ""
            Dim oNotify As ICompileNotification

            For Each oNotify In mcolCompileNotification.Values
                sTrace &= "--- " & CType(oNotify, CPlottableBase).Name & "; " & oNotify.Key & " ---------------------------------------" & vbCrLf
                sTrace &= oNotify.StackTrace & vbCrLf & vbCrLf
            Next oNotify

            Return sTrace

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)
        End Try

    End Function

#End Region

#Region " Events "

    ''' <summary>
    ''' Counts the entries of mcolCompiledDlls. CompileDLL adds the new assembly path after each
    ''' successful build and skips a path it already holds.
    ''' </summary>
    Public ReadOnly Property NumCompiledDlls() As Integer
        Get
            Dim sFilter As String = String.Empty
            Try
                NumCompiledDlls = mcolCompiledDlls.Count
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sFilter)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Editor Compile event. It runs Compile without debug, strict or partial options and with no
    ''' known modified date. The result and the error log are not used here, because CompileDLL and
    ''' ParseDLL already write their messages to this form.
    ''' </summary>
    Private Sub mfrmIDE_Compile(ByVal sender As Object, ByVal nCompileType As enuVBACompileProject, ByVal sProject As String, ByVal bForce As Boolean) Handles mfrmIDE.Compile

        Dim sFilter As String = String.Empty
        Dim sErrorLog As String = Nothing

        Try
            Compile(nCompileType, sProject, False, False, False, bForce, Date.MinValue, sErrorLog)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, True)

        End Try

    End Sub

    ''' <summary>
    ''' Deletes a script chosen in the editor, deletes its parsed copy in Temp, then notifies
    ''' subscribers. The type and program ID are worked out before the delete, because
    ''' DetermineScriptType may have to load the file to read its directive.
    ''' </summary>
    Private Sub mfrmIDE_Delete(ByVal sFileFullPath As String) Handles mfrmIDE.Delete

        Dim sFilter As String = String.Empty
        Dim sScriptID As String
        Dim nNotify As enumNotifyPriority
        Dim nType As enumVBAScriptType
        Dim oNotify As IOTVBAScriptNotify
        Dim sScriptCompiled As String

        Try

            'Determine script type and project from path:
            nType = DetermineScriptType(sFileFullPath)
            sScriptID = GetVBAProgID(sFileFullPath)

            If IO.File.Exists(sFileFullPath) Then
                IO.File.Delete(sFileFullPath)
            End If

            ' The Temp copy name keeps the script's own file name and extension, as ParseDLL
            ' writes it.
            sScriptCompiled = modAppUtils.UserAppPath & VBA_DIRECTORY & VBA_TEMPDIRECTORY & "\" & System.IO.Path.GetFileName(sFileFullPath)
            If IO.File.Exists(sScriptCompiled) Then
                IO.File.Delete(sScriptCompiled)
            End If

            ' Walks priorities from enuHighest1 down to enuLowest with Step -1 and makes one full
            ' pass over the subscribers for each level. A subscriber is called only in the pass
            ' that matches its priority, so every higher level finishes before a lower one starts.
            For nNotify = enumNotifyPriority.enuHighest1 To enumNotifyPriority.enuLowest Step CType(-1, enumNotifyPriority)
                For Each oNotify In mcolNotify.Values
                    If oNotify.VBAScriptNotifyPriority = nNotify Then
                        oNotify.VBAScriptDeleted(nType, sScriptID)
                    End If
                Next oNotify
            Next nNotify

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, True)

        End Try

    End Sub

    ''' <summary>
    ''' Forwards the assembly path to the editor control returned by GetEditor, which adds that SDK
    ''' wrapper to its collection. It needs the form, so it only works before Dispose.
    ''' </summary>
    Public Sub UpdateEditorCollection(ByVal sDllPath As String)

        Dim sFilter As String = String.Empty

        Try
            mfrmIDE.GetEditor().AddSDKWrapperIntoCollection(sDllPath)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)

        End Try

    End Sub

    ''' <summary>
    ''' Gives each subscriber the next unique ID, writes the ID onto the subscriber and stores the
    ''' subscriber under that key. A Nothing argument is ignored. Registering the same object twice
    ''' gives it a second ID and a second entry, and the object then carries only the newer ID.
    ''' </summary>
    Public Sub AddVBAScriptNotification(ByVal oNotify As IOTVBAScriptNotify)

        Dim sFilter As String = String.Empty

        Try

            If oNotify Is Nothing Then Exit Sub

            mnNotifyUniqueID += 1
            oNotify.VBAScriptNotifyUniqueID = mnNotifyUniqueID

            mcolNotify.Add(oNotify.VBAScriptNotifyUniqueID, oNotify)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)

        End Try

    End Sub

    ''' <summary>
    ''' Removes the subscriber by the ID stored on it and resets that ID to 0. An object whose ID is
    ''' not in the list, such as one already removed, is left as it is.
    ''' </summary>
    Public Sub RemoveVBAScriptNotification(ByVal oNotify As IOTVBAScriptNotify)

        Dim sFilter As String = String.Empty

        Try

            If mcolNotify Is Nothing Then Exit Sub
            If mcolNotify.ContainsKey(oNotify.VBAScriptNotifyUniqueID) Then
                mcolNotify.Remove(oNotify.VBAScriptNotifyUniqueID)
                oNotify.VBAScriptNotifyUniqueID = 0
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)

        End Try

    End Sub

#End Region

#Region " IDE Handling "

    ''' <summary>
    ''' Initialisation and loading the file list happen only while the form is hidden, so showing a
    ''' window that is already visible keeps its current state. A minimised window is restored
    ''' before it gets focus.
    ''' </summary>
    Public Sub ShowIDE(ByVal bAuthorizedPro As Boolean) Implements ICIDE.ShowIDE
        '**********************************************************************
        '* Procedure:  ShowIDE
        '**********************************************************************

        Dim sFilter As String = String.Empty

        Try

            If mfrmIDE.Visible = False Then

                mfrmIDE.Initialize(bAuthorizedPro)

                mfrmIDE.SetFiles(GetScriptFiles(enumVBAScriptType.enuAny), bAuthorizedPro)
            End If

            mfrmIDE.Show()
            If mfrmIDE.WindowState = FormWindowState.Minimized Then mfrmIDE.WindowState = FormWindowState.Normal

            mfrmIDE.Focus()

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)

        End Try

    End Sub

    Public Sub HideIDE() Implements ICIDE.HideIDE
        '**********************************************************************
        '* Procedure:  HideIDE
        '**********************************************************************

        Dim sFilter As String = String.Empty

        Try

            mfrmIDE.Hide()

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)

        End Try

    End Sub

#End Region

#Region " Compile "

    ''' <summary>
    ''' Compile notifications are kept in a Hashtable by their Key. Hashtable.Add throws
    ''' ArgumentException for a key already present, while Remove of a missing key does nothing.
    ''' </summary>
    Friend Sub AddCompileNotification(ByVal oNotify As ICompileNotification)
        mcolCompileNotification.Add(oNotify.Key, oNotify)
    End Sub

    Friend Sub RemoveCompileNotification(ByVal oNotify As ICompileNotification)
        mcolCompileNotification.Remove(oNotify.Key)
    End Sub

    ''' <summary>
    ''' Asks each compiled project's assembly in turn, in the list's key order, and returns the
    ''' first delegate found. A module and method present in several assemblies therefore resolve to
    ''' the one under the lowest key. Uncompiled compilers are skipped, and Nothing means no
    ''' assembly had a match.
    ''' </summary>
    Friend Function GetDelegate(ByVal sModuleName As String, ByVal sMethodName As String, ByVal typeDelegate As Type, ByVal atParamType() As Type, ByVal tReturnType As Type) As System.Delegate

        Dim delResult As [Delegate]
        Dim oVBCompiler As CVBCompiler

        For Each oVBCompiler In mcolVBCompilers.Values
            If oVBCompiler.Compiled Then
                delResult = oVBCompiler.GetDelegateFromAssembly(sModuleName, sMethodName, typeDelegate, atParamType, tReturnType)
                If delResult IsNot Nothing Then
                    Return delResult
                End If
            End If
        Next oVBCompiler

        Return Nothing

    End Function

    ''' <summary>
    ''' Formats a runtime exception from script code for the Runtime tab. Frames are read from the
    ''' top of the exception's stack until the first frame whose method's reflected type name
    ''' contains this class's namespace. That frame and all below it are hidden, because bShowFrame
    ''' never turns back on. sName must be the script file name that ParseDLL used as the key, or no
    ''' line mapping is applied.
    ''' </summary>
    Friend Sub AddRuntimeError(ByVal sSymbol As String, ByVal sName As String, ByVal oEx As Exception)

        Dim nFrame As Integer
        Dim nLine As Integer
        Dim oFrame As StackFrame
        Dim oStack As StackTrace
        Dim bShowFrame As Boolean = True
        Dim colLineNumbers As SortedList(Of Integer, Integer)

        Dim sStack As String = ""

        oStack = New StackTrace(oEx, True)

        If moHashNameLineTable.ContainsKey(sName) Then
            colLineNumbers = moHashNameLineTable.Item(sName)
        Else
            colLineNumbers = New SortedList(Of Integer, Integer)
        End If

        While (bShowFrame And nFrame < oStack.FrameCount)
            oFrame = oStack.GetFrame(nFrame)
            bShowFrame = bShowFrame And (oFrame.GetMethod().ReflectedType.FullName.IndexOf(Me.GetType().Namespace) < 0)
            If bShowFrame Then
                sStack &= "FileName: " & sName & "; "
                nLine = oFrame.GetFileLineNumber()
                ' Generated line numbers are mapped back to script lines through the parser's
                ' table, whose lines count from 0 on both sides. Lines not in the table are shown
                ' unchanged.
                If colLineNumbers.ContainsKey(nLine - 1) Then
                    nLine = CInt(colLineNumbers.Item(nLine - 1)) + 1
                End If
                sStack &= "Line: " & CStr(nLine) & "; "
                sStack = sStack & " Symbol :" & sSymbol & ";  "
                sStack = sStack & oEx.Message & vbCrLf
            End If
            nFrame += 1
        End While

        ' The exception may be raised on a worker thread. BeginInvoke posts the display to the
        ' thread that owns gfrmThreadSynch and returns at once, so the message can appear after
        ' this method has returned.
        If gfrmThreadSynch.InvokeRequired Then
            gfrmThreadSynch.BeginInvoke(New DelegateThreadSynchSubString(AddressOf DisplayRuntimeError), New Object() {sStack})
        Else
            DisplayRuntimeError(sStack)
        End If

    End Sub

    ''' <summary>
    ''' Touches the form directly, so it must run on the form's thread; AddRuntimeError makes sure
    ''' of this before calling it.
    ''' </summary>
    Private Sub DisplayRuntimeError(ByVal sStackTrace As String)
        mfrmIDE.SwitchToTab(frmIDE.enuSwitchToTab.enuRuntime)
        mfrmIDE.ShowRuntimeMessage(sStackTrace, True)
    End Sub

    ''' <summary>
    ''' Full rebuild of every project group. Compile clears Temp first, keeping files that loaded
    ''' compilers still use, and also removes the stats file, so every project is rebuilt.
    ''' </summary>
    Public Function CompileAll(ByVal bDebug As Boolean, ByVal bForce As Boolean) As Boolean

        Dim sFilter As String = String.Empty
        Dim sErrorLog As String = Nothing

        Try
            CompileAll = Compile(enuVBACompileProject.enuCompileAll, "", bDebug, False, False, bForce, Date.MinValue, sErrorLog)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)
        End Try

    End Function

    ''' <summary>
    ''' Public entry for every build. It resets sErrorLog and clears earlier output, builds the SDK
    ''' wrapper, then builds the projects for nCompileType through CompileDLLs. Depending on the
    ''' type, it then rebuilds delegates in compile notifications and tells subscribers about every
    ''' script. sErrorLog collects the parse and build error text of all projects built in this
    ''' call.
    ''' </summary>
    Public Function Compile(ByVal nCompileType As enuVBACompileProject, ByVal sProject As String, ByVal bDebug As Boolean, ByVal bStrict As Boolean, ByVal bAllowPartialCompile As Boolean, ByVal bForce As Boolean, ByVal dKnownModified As Date, ByRef sErrorLog As String) As Boolean Implements ICIDE.Compile

        '**********************************************************************
        '* Procedure:  Compile
        '**********************************************************************

        Dim sFilter As String = String.Empty

        Try

            Dim bSuccess As Boolean
            Dim dTimerStart As Date = Now
            Dim nTicks As Long = dTimerStart.Ticks

            sErrorLog = ""

            goMouse.Busy()

            ' Only a full compile clears Temp. Passing mcolVBCompilers keeps dll and pdb files
            ' that any compiler reports as in use. The True argument also deletes the stats file,
            ' so every project in this build counts as outdated.
            If nCompileType = enuVBACompileProject.enuCompileAll Then
                If IO.Directory.Exists(modAppUtils.UserAppPath & VBA_DIRECTORY & VBA_TEMPDIRECTORY) Then
                    DeleteAllVBAFiles(modAppUtils.UserAppPath & VBA_DIRECTORY & VBA_TEMPDIRECTORY, "*", True, mcolVBCompilers)
                    'Delete any leftover files
                End If
            End If

            mfrmIDE.SwitchToTab(frmIDE.enuSwitchToTab.enuBuild)
            ' A strategy build keeps the messages already shown, so several strategy builds in a
            ' row accumulate in the Build tab. Every other type starts with cleared Build, Runtime
            ' and Debug output.
            If nCompileType <> enuVBACompileProject.enuCompileStrategies Then
                mfrmIDE.ShowBuildMessage("", False)
                mfrmIDE.ShowRuntimeMessage("", False)
                mfrmIDE.ShowDebugMessage("", False)
            End If
            ' The missing-folder exception is thrown inside the Try, so the filtered handler deals
            ' with it and the function then yields False.
            If Not IO.Directory.Exists(modAppUtils.UserAppPath & VBA_DIRECTORY) Then
                Throw New System.IO.DirectoryNotFoundException(TL("Directory '%1' does not exist!", modAppUtils.UserAppPath & VBA_DIRECTORY))
            End If

            ' The plug-ins' SDK wrappers are built first, so that the scripts calling them parse.
            modSDKWrapper.CompileSDKWrapper()
            bSuccess = CompileDLLs(nCompileType, sProject, bDebug, bStrict, bAllowPartialCompile, dKnownModified, bForce, sErrorLog)

            ' Delegate refresh is skipped for color charts, setups, dynamic trends, lists, market
            ' filters, signal ranks, option targets, alerts, quick indicators and trade scopes.
            ' Every other type, including all the combined types, calls UpdateDelegates.
            Select Case nCompileType
                Case enuVBACompileProject.enuCompileColorCharts
                Case enuVBACompileProject.enuCompileSetups
                Case enuVBACompileProject.enuCompileDynamicTrends
                Case Else
                    Select Case nCompileType
                        Case enuVBACompileProject.enuCompileLists, enuVBACompileProject.enuCompileDSSMarketFilters
                            'Do not update delegates for these dlls
                        Case Else
                            If nCompileType <> enuVBACompileProject.enuCompileDSSSignalRanks AndAlso nCompileType <> enuVBACompileProject.enuCompileOptionTargets AndAlso nCompileType <> enuVBACompileProject.enuCompileAlerts AndAlso nCompileType <> enuVBACompileProject.enuCompileQuickIndicators AndAlso nCompileType <> enuVBACompileProject.enuCompileTradeScopes Then
                                UpdateDelegates(nCompileType)
                            End If
                    End Select
            End Select

            ' A change notice for every script is sent only after builds that can change global,
            ' user-defined or quick indicator scripts. Project-only builds such as setups or trade
            ' plans send none.
            If nCompileType = enuVBACompileProject.enuCompileAll OrElse nCompileType = enuVBACompileProject.enuCompileAllUserDefined OrElse nCompileType = enuVBACompileProject.enuCompileAllUserDefinedGlobal OrElse nCompileType = enuVBACompileProject.enuCompileGlobal OrElse nCompileType = enuVBACompileProject.enuCompileQuickIndicators OrElse nCompileType = enuVBACompileProject.enuCompileUserDefined Then _
                NotifyAllChanges()

            goMouse.Done()
            goProcess.ProcessMajor = ""
            TraceTiming(nTicks, "Total build time (" & nCompileType.ToString & ", " & sProject & "): ")

            Return bSuccess

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)

        End Try

    End Function

    ''' <summary>
    ''' Looks up the global project's compiler under a key built with ScriptNameFix, which doubles
    ''' underscores. For example, AppName "App" gives the key App__tmpVBAApp__Global. The compiler
    ''' is found only when this key equals the NameSpaceName under which CompileDLL stored it. The
    ''' result is False when no global build has been attempted.
    ''' </summary>
    Public Function GlobalCompiled() As Boolean

        Dim sFilter As String = String.Empty

        Try

            Dim oVBCompiler As CVBCompiler
            Dim sNamespace As String

            sNamespace = ScriptNameFix(modAppUtils.AppName & "_" & PREFIX & modAppUtils.AppName & "_" & msGLOBAL)

            If mcolVBCompilers.ContainsKey(sNamespace) Then
                oVBCompiler = mcolVBCompilers(sNamespace)
                Return oVBCompiler.Compiled
            Else
                Return False
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)

        End Try

    End Function

    ''' <summary>
    ''' Error text from the last global compile. It is empty when the global compiler is not
    ''' registered.
    ''' </summary>
    Public Function GlobalErrorString() As String

        Dim sFilter As String = String.Empty

        Try

            Dim oVBCompiler As CVBCompiler
            Dim sNamespace As String

            sNamespace = ScriptNameFix(modAppUtils.AppName & "_" & PREFIX & modAppUtils.AppName & "_" & msGLOBAL)

            If mcolVBCompilers.ContainsKey(sNamespace) Then
                oVBCompiler = mcolVBCompilers(sNamespace)
                Return oVBCompiler.CompileErrorString
            Else
                Return ""
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)

        End Try

    End Function

    ''' <summary>
    ''' Compiles dlls for specified compile type.
    ''' </summary>
    ''' <param name="nCompileType">Type of compile.</param>
    ''' <param name="sProject">Project name (only valid for projects that allow multiple projects: setups, colorcharts, trade plans and user-defined.</param>
    ''' <param name="bDebug">True= debug compile</param>
    ''' <param name="bStrict">True= strict option</param>
    ''' <param name="bAllowPartialCompile">True= Allows partial compiling for CompileAll</param>
    ''' <param name="bForce">True= force recompile, even if not changed.</param>
    ''' <returns>True when compile successful.</returns>
    Private Function CompileDLLs(ByVal nCompileType As enuVBACompileProject, ByVal sProject As String, ByVal bDebug As Boolean, ByVal bStrict As Boolean, ByVal bAllowPartialCompile As Boolean, ByVal dKnownModified As Date, ByVal bForce As Boolean, ByRef sErrorLog As String) As Boolean

        ' Each single-project case calls CompileDLL with a project name and a display name. The
        ' project name is used for the assembly name, the compiler key and the stats section; the
        ' display name appears in messages. The combined cases loop over project folders and join
        ' the results with And, which in VB evaluates both sides. A failed project therefore does
        ' not stop the remaining ones from building.
        Dim asDirectories() As String
        ' Starts True, so a loop case with no project folders reports success.
        Dim bCurrentSuccess As Boolean = True
        Dim nCount As Integer

        Select Case nCompileType
            ' The global project links to nothing. It is also the only project that reports "no
            ' script files" in the Build tab when empty.
            Case enuVBACompileProject.enuCompileGlobal

                'Global compile
                bCurrentSuccess = CompileDLL(msGLOBAL, msGLOBAL, GetScriptFilesForProject(nCompileType, sProject), nCompileType, False, False, bDebug, bStrict, bAllowPartialCompile, True, dKnownModified, bForce, sErrorLog)

            ' Like the global project, this case gets no reference to the global or custom
            ' assemblies, and it draws its scripts only from global folders.
            Case enuVBACompileProject.enuCompileOuterloop

                'OmniPilot compile
                bCurrentSuccess = CompileDLL("OmniPilot", "OmniPilot", GetScriptFilesForProject(nCompileType, sProject), nCompileType, False, False, bDebug, bStrict, bAllowPartialCompile, False, dKnownModified, bForce, sErrorLog)

            ' User-defined projects link to the global assembly but are not given references to
            ' other custom projects. Every project type after this one in the list links to both.
            Case enuVBACompileProject.enuCompileUserDefined

                'User-defined project compile
                bCurrentSuccess = CompileDLL(sProject, sProject, GetScriptFilesForProject(nCompileType, sProject), nCompileType, True, False, bDebug, bStrict, bAllowPartialCompile, False, dKnownModified, bForce, sErrorLog)

            Case enuVBACompileProject.enuCompileStrategies

                bCurrentSuccess = CompileDLL("Strategies" & sProject, "Strategies - " & sProject, GetScriptFilesForProject(nCompileType, sProject), nCompileType, True, True, bDebug, bStrict, bAllowPartialCompile, False, dKnownModified, bForce, sErrorLog)

            ' A list project's folder holds the escaped identifier form of its name, so the
            ' display name is restored with RestoreFromUniqueVBAIdentifier. For example, folder
            ' _My_45_List is shown as My-List.
            Case enuVBACompileProject.enuCompileLists

                bCurrentSuccess = CompileDLL(sProject, RestoreFromUniqueVBAIdentifier(sProject), GetScriptFilesForProject(nCompileType, sProject), nCompileType, True, True, bDebug, bStrict, bAllowPartialCompile, False, dKnownModified, bForce, sErrorLog)

            Case enuVBACompileProject.enuCompileColorCharts

                bCurrentSuccess = CompileDLL("ColorCharts" & sProject, "ColorCharts - " & sProject, GetScriptFilesForProject(nCompileType, sProject), nCompileType, True, True, bDebug, bStrict, bAllowPartialCompile, False, dKnownModified, bForce, sErrorLog)

            Case enuVBACompileProject.enuCompileTradePlans

                'Trade Plan script compile
                bCurrentSuccess = CompileDLL("TradePlans" & sProject, "TradePlans - " & sProject, GetScriptFilesForProject(nCompileType, sProject), nCompileType, True, True, bDebug, bStrict, bAllowPartialCompile, False, dKnownModified, bForce, sErrorLog)

            Case enuVBACompileProject.enuCompileSetups

                bCurrentSuccess = CompileDLL("Setups" & sProject, "Setups - " & sProject, GetScriptFilesForProject(nCompileType, sProject), nCompileType, True, True, bDebug, bStrict, bAllowPartialCompile, False, dKnownModified, bForce, sErrorLog)

            Case enuVBACompileProject.enuCompileDynamicTrends

                bCurrentSuccess = CompileDLL("DynamicTrends" & sProject, "DynamicTrends - " & sProject, GetScriptFilesForProject(nCompileType, sProject), nCompileType, True, True, bDebug, bStrict, bAllowPartialCompile, False, dKnownModified, bForce, sErrorLog)

            Case enuVBACompileProject.enuCompileDSSSignalRanks

                bCurrentSuccess = CompileDLL("DSSSignalRanks" & sProject, "SignalRanks - " & sProject, GetScriptFilesForProject(nCompileType, sProject), nCompileType, True, True, bDebug, bStrict, bAllowPartialCompile, False, dKnownModified, bForce, sErrorLog)

            Case enuVBACompileProject.enuCompileDSSMarketFilters

                bCurrentSuccess = CompileDLL("DSSMarketFilters" & sProject, "MarketFilters - " & sProject, GetScriptFilesForProject(nCompileType, sProject), nCompileType, True, True, bDebug, bStrict, bAllowPartialCompile, False, dKnownModified, bForce, sErrorLog)

            ' The project name is sProject itself. GetScriptFilesForProject ignores it for this
            ' type and reads the single OptionTargets folder.
            Case enuVBACompileProject.enuCompileOptionTargets

                bCurrentSuccess = CompileDLL(sProject, sProject, GetScriptFilesForProject(nCompileType, sProject), nCompileType, True, True, bDebug, bStrict, bAllowPartialCompile, False, dKnownModified, bForce, sErrorLog)

            Case enuVBACompileProject.enuCompileTradeScopes

                bCurrentSuccess = CompileDLL("TradeScopes" & sProject, "TradeScopes - " & sProject, GetScriptFilesForProject(nCompileType, sProject), nCompileType, True, True, bDebug, bStrict, bAllowPartialCompile, False, dKnownModified, bForce, sErrorLog)

            Case enuVBACompileProject.enuCompileAlerts

                bCurrentSuccess = CompileDLL("Alerts" & sProject, "Alerts - " & sProject, GetScriptFilesForProject(nCompileType, sProject), nCompileType, True, True, bDebug, bStrict, bAllowPartialCompile, False, dKnownModified, bForce, sErrorLog)
            Case enuVBACompileProject.enuCompileQuickIndicators

                bCurrentSuccess = CompileDLL("QuickIndicators" & sProject, "QuickIndicators - " & sProject, GetScriptFilesForProject(nCompileType, sProject), nCompileType, True, True, bDebug, bStrict, bAllowPartialCompile, False, dKnownModified, bForce, sErrorLog)

            ' Every folder directly under VBA that IsReservedDirectory does not claim is treated
            ' as a user-defined project named after that folder. Quick indicators are built after
            ' them, with partial compile off and no known modified date.
            Case enuVBACompileProject.enuCompileAllUserDefined

                'Compiles all custom projects. There is a dll for each of the directories under VBA
                asDirectories = IO.Directory.GetDirectories(modAppUtils.UserAppPath & VBA_DIRECTORY)

                For nCount = 0 To asDirectories.Length - 1
                    If Not IsReservedDirectory(asDirectories(nCount)) Then
                        sProject = System.IO.Path.GetFileName(asDirectories(nCount))
                        bCurrentSuccess = bCurrentSuccess And CompileDLL(sProject, sProject, GetScriptFilesForProject(enuVBACompileProject.enuCompileUserDefined, sProject), enuVBACompileProject.enuCompileUserDefined, True, False, bDebug, bStrict, bAllowPartialCompile, False, dKnownModified, bForce, sErrorLog)
                    End If
                Next nCount
                'Compile Quick indicators
                bCurrentSuccess = bCurrentSuccess And CompileDLLs(enuVBACompileProject.enuCompileQuickIndicators, String.Empty, bDebug, bStrict, False, Date.MinValue, bForce, sErrorLog)

            ' Each folder under Strategies is its own project, named Strategies plus the folder
            ' name, and is built from its Boolean and Float subfolders.
            Case enuVBACompileProject.enuCompileAllStrategies

                'Compiles all strategies
                If IO.Directory.Exists(modAppUtils.UserAppPath & VBA_DIRECTORY & VBA_STRATEGIES) Then
                    asDirectories = IO.Directory.GetDirectories(modAppUtils.UserAppPath & VBA_DIRECTORY & VBA_STRATEGIES)

                    For nCount = 0 To asDirectories.Length - 1
                        sProject = System.IO.Path.GetFileName(asDirectories(nCount))
                        bCurrentSuccess = bCurrentSuccess And CompileDLL("Strategies" & sProject, "Strategies - " & sProject, GetScriptFilesForProject(enuVBACompileProject.enuCompileStrategies, sProject), enuVBACompileProject.enuCompileStrategies, True, True, bDebug, bStrict, bAllowPartialCompile, False, dKnownModified, bForce, sErrorLog)
                    Next nCount
                End If

            Case enuVBACompileProject.enuCompileAllLists

                'Compiles all lists
                If IO.Directory.Exists(modAppUtils.UserAppPath & VBA_DIRECTORY & VBA_LISTS) Then
                    asDirectories = IO.Directory.GetDirectories(modAppUtils.UserAppPath & VBA_DIRECTORY & VBA_LISTS)

                    For nCount = 0 To asDirectories.Length - 1
                        sProject = System.IO.Path.GetFileName(asDirectories(nCount))
                        bCurrentSuccess = bCurrentSuccess And CompileDLL(sProject, RestoreFromUniqueVBAIdentifier(sProject), GetScriptFilesForProject(enuVBACompileProject.enuCompileLists, sProject), enuVBACompileProject.enuCompileLists, True, True, bDebug, bStrict, bAllowPartialCompile, False, dKnownModified, bForce, sErrorLog)
                    Next nCount
                End If

            Case enuVBACompileProject.enuCompileAllColorCharts

                'Compiles all Color Charts
                If IO.Directory.Exists(modAppUtils.UserAppPath & VBA_DIRECTORY & VBA_COLORCHARTS) Then
                    asDirectories = IO.Directory.GetDirectories(modAppUtils.UserAppPath & VBA_DIRECTORY & VBA_COLORCHARTS)

                    For nCount = 0 To asDirectories.Length - 1
                        sProject = System.IO.Path.GetFileName(asDirectories(nCount))
                        ' Color charts, trade plans and setups go back through the single-project
                        ' case for each folder, so the naming rules live in one place.
                        bCurrentSuccess = bCurrentSuccess And CompileDLLs(enuVBACompileProject.enuCompileColorCharts, sProject, bDebug, bStrict, bAllowPartialCompile, dKnownModified, bForce, sErrorLog)
                    Next nCount
                End If

            Case enuVBACompileProject.enuCompileAllTradePlans

                'Compiles all Trade Plans
                If IO.Directory.Exists(modAppUtils.UserAppPath & VBA_DIRECTORY & VBA_TRADEPLANS) Then
                    asDirectories = IO.Directory.GetDirectories(modAppUtils.UserAppPath & VBA_DIRECTORY & VBA_TRADEPLANS)

                    For nCount = 0 To asDirectories.Length - 1
                        sProject = System.IO.Path.GetFileName(asDirectories(nCount))
                        bCurrentSuccess = bCurrentSuccess And CompileDLLs(enuVBACompileProject.enuCompileTradePlans, sProject, bDebug, bStrict, bAllowPartialCompile, dKnownModified, bForce, sErrorLog)
                    Next nCount
                End If

            Case enuVBACompileProject.enuCompileAllSetups

                'Compiles all Setups
                If IO.Directory.Exists(modAppUtils.UserAppPath & VBA_DIRECTORY & VBA_SETUPS) Then
                    asDirectories = IO.Directory.GetDirectories(modAppUtils.UserAppPath & VBA_DIRECTORY & VBA_SETUPS)

                    For nCount = 0 To asDirectories.Length - 1
                        sProject = System.IO.Path.GetFileName(asDirectories(nCount))
                        bCurrentSuccess = bCurrentSuccess And CompileDLLs(enuVBACompileProject.enuCompileSetups, sProject, bDebug, bStrict, bAllowPartialCompile, dKnownModified, bForce, sErrorLog)
                    Next nCount
                End If


            ' The order matters. Global comes first, then the user-defined projects that reference
            ' it, then the groups that reference both. All seven calls run even after a failure,
            ' because And does not short-circuit.
            Case enuVBACompileProject.enuCompileAll

                'Compile all dlls:
                bCurrentSuccess = CompileDLLs(enuVBACompileProject.enuCompileGlobal, "", bDebug, bStrict, bAllowPartialCompile, dKnownModified, bForce, sErrorLog) And CompileDLLs(enuVBACompileProject.enuCompileAllUserDefined, "", bDebug, bStrict, bAllowPartialCompile, dKnownModified, bForce, sErrorLog) _
                                     And CompileDLLs(enuVBACompileProject.enuCompileAllStrategies, "", bDebug, bStrict, bAllowPartialCompile, dKnownModified, bForce, sErrorLog) And CompileDLLs(enuVBACompileProject.enuCompileAllColorCharts, "", bDebug, bStrict, bAllowPartialCompile, dKnownModified, bForce, sErrorLog) _
                                     And CompileDLLs(enuVBACompileProject.enuCompileAllTradePlans, "", bDebug, bStrict, bAllowPartialCompile, dKnownModified, bForce, sErrorLog) And CompileDLLs(enuVBACompileProject.enuCompileAllSetups, "", bDebug, bStrict, bAllowPartialCompile, dKnownModified, bForce, sErrorLog) _
                                     And CompileDLLs(enuVBACompileProject.enuCompileAllLists, "", bDebug, bStrict, bAllowPartialCompile, dKnownModified, bForce, sErrorLog)


            ' The startup build: global first, then every user-defined project and the quick
            ' indicators.
            Case enuVBACompileProject.enuCompileAllUserDefinedGlobal

                'Compile global and project dlls:
                bCurrentSuccess = CompileDLLs(enuVBACompileProject.enuCompileGlobal, "", bDebug, bStrict, bAllowPartialCompile, dKnownModified, bForce, sErrorLog) And CompileDLLs(enuVBACompileProject.enuCompileAllUserDefined, "", bDebug, bStrict, bAllowPartialCompile, dKnownModified, bForce, sErrorLog)

            Case enuVBACompileProject.enuCompileInvalid

                'Do Nothing
                Return False

            Case Else
                Return False

        End Select

        Return bCurrentSuccess

    End Function

    Private mcolCompiledDlls As System.Collections.Generic.HashSet(Of String)

    '*****************************************************************************
    '* Function:     CompileDLL
    '*
    '* Type:         Compile
    '*
    '* Purpose:      Compile one of the several supported DLL Types Objects
    '*
    '* Imports:      DLL Name
    '*
    '* Exports:      True if compile successful.
    '*****************************************************************************
    Private Function CompileDLL(ByVal sProjectName As String, ByVal sProjectDisplayName As String, ByVal asPaths() As String, ByVal nCompileType As enuVBACompileProject, ByVal bLinkToGlobal As Boolean, ByVal bLinkToCustomProjects As Boolean, ByVal bDebug As Boolean, ByVal bStrict As Boolean, ByVal bAllowPartialCompile As Boolean, ByVal bDislayNoFilesMessage As Boolean, ByVal dKnownModified As Date, ByVal bForce As Boolean, ByRef sErrorLog As String) As Boolean

        ' Builds one project. The assembly gets a fresh numbered name in Temp, and the project's
        ' CVBCompiler is fetched or created and registered. An empty file list ends here with
        ' success, and an up-to-date project reuses its saved assembly. Otherwise the scripts are
        ' parsed and compiled with references to the Dlls and Temp folders, the global and SDK
        ' wrapper assemblies and, when asked, the compiled user-defined projects. After a
        ' successful build the stats are saved, so a later call can skip the build.
        Dim asParsedPaths() As String
        Dim bParseFailure As Boolean
        Dim nParsedPathCount As Integer
        Dim oVBCompiler As CVBCompiler
        Dim oGlobalVBCompiler As CVBCompiler
        Dim oCustomVBCompiler As CVBCompiler
        Dim sDllName As String
        Dim sError As String
        Dim sErrorString As String
        Dim sTempProjectName As String

        Dim nAssemblyHashcode As Integer
        Dim lAssemblyLastModified As Long
        Dim sAssembly As String
        Dim sAssemblyVersion As String

        ' Framework and application assemblies that every project references, found through the
        ' search folders given to the compiler. The namespace list is passed along with them and
        ' is extended below for each linked assembly.
        Dim sReferenceLinks As String =
            "Microsoft.VisualBasic.dll,System.dll,System.Data.dll,System.Drawing.dll,System.Windows.Forms.dll,System.XML.dll,ZenveLor.dll,VTLanguage110.dll,VTEditor110.dll"

        Dim sReferenceNameSpaces As String =
            "Microsoft.VisualBasic,System,System.Collections,System.Data,System.Diagnostics,System.Drawing,System.Windows.Forms,System.Drawing.Color,ZenveLor,VTLanguage110,VTLanguage110.Signal"

        Dim bBuildSuccess As Boolean


        Dim dTimerStart As Date = Now
        Dim nTicks As Long = dTimerStart.Ticks

        Dim sTemporaryDirectory As String = modAppUtils.UserAppPath & VBA_DIRECTORY & VBA_TEMPDIRECTORY


        '=======
        ' INITIALIZE GLOBAL VARIABLES FOR COMPILE
        '=======

        sDllName = VBATempFileName(sTemporaryDirectory, PREFIX & modAppUtils.AppName & "_" & sProjectName, ".dll", sTempProjectName)

        ' VBATempFileName returns the full path of the next unused numbered dll and, through its
        ' ByRef argument, the name with spaces removed. For example, project "My Proj" gives
        ' tmpVBAApp_MyProj, and the path ends in tmpVBAApp_MyProj4.dll once the counter has
        ' reached 4. The compiler key is derived from that name.
        If mcolVBCompilers.ContainsKey(CVBCompiler.SafeNameSpaceName(modAppUtils.AppName & "_" & sTempProjectName)) Then
            oVBCompiler = CType(mcolVBCompilers(CVBCompiler.SafeNameSpaceName(modAppUtils.AppName & "_" & sTempProjectName)), CVBCompiler)
        Else
            oVBCompiler = New CVBCompiler(modAppUtils.AppName & "_" & sTempProjectName, nCompileType)
        End If
        ' The compiler is registered before the empty-project check, so a project with no scripts
        ' still has an entry. Lookups by key, such as the global link below and GetVBAArgType,
        ' rely on finding it.
        mcolVBCompilers(oVBCompiler.NameSpaceName) = oVBCompiler


        If asPaths.Length <= 0 Then
            If bDislayNoFilesMessage Then
                mfrmIDE.ShowBuildMessage(TL("Build (%1): No script files to compile", sProjectDisplayName) & vbCrLf, True)
            End If
            Return True
        End If

        If Not IO.Directory.Exists(modAppUtils.UserAppPath & VBA_DIRECTORY & VBA_TEMPDIRECTORY) Then
            IO.Directory.CreateDirectory(modAppUtils.UserAppPath & VBA_DIRECTORY & VBA_TEMPDIRECTORY)
        End If

        ' VB And evaluates both operands, so IsOutdatedDLL runs even when bForce is True. It
        ' therefore always fills in the modified date, path hash and version that SetCompiledStats
        ' stores after the build. When the project is current and its saved assembly loads, no
        ' parse or build happens. If loading fails, the code falls through to a full rebuild.
        If Not bForce And Not IsOutdatedDLL(sProjectName, bLinkToGlobal, True, asPaths, dKnownModified.Ticks, sAssembly, lAssemblyLastModified, nAssemblyHashcode, sAssemblyVersion) Then
            Dim bLoad As Boolean = oVBCompiler.LoadAssembly(sAssembly)
            If bLoad Then
                'If not already done, delete all files except for the ones currently in use;
                'Skip the file currently in use:
                If Not mcolProjectsCleanup.Contains(sProjectName) Then
                    ' Removes older numbered files of this project from Temp and keeps every
                    ' extension of the loaded one. For example, with tmpVBAApp_Global7.dll loaded,
                    ' tmpVBAApp_Global3.dll and tmpVBAApp_Global3.pdb are deleted, while
                    ' tmpVBAApp_Global7.pdb stays.
                    DeleteFilesExcept(sTemporaryDirectory, VBATempFileNameRoot(PREFIX & modAppUtils.AppName & "_" & sProjectName), sAssembly)
                    mcolProjectsCleanup.Add(sProjectName)
                End If
                Return True
            End If
        End If

        '=======
        ' PARSE PHASE
        '=======

        goProcess.ProcessMajor = TL("Parsing: %1", sProjectDisplayName)
        ' ParseDLL writes parsed copies to Temp, fills asParsedPaths and nParsedPathCount, adds
        ' its error text to sErrorLog and sets bParseFailure if any script failed.
        ParseDLL(bLinkToCustomProjects, asPaths, asParsedPaths, nParsedPathCount, sErrorLog, bParseFailure)

        ' Compiles when every script parsed, or, when partial compile is allowed, when at least
        ' one did. asParsedPaths then holds only the scripts that parsed, so failed ones are left
        ' out of the assembly.
        If bParseFailure = False Or (bAllowPartialCompile AndAlso nParsedPathCount > 0) Then

            '=======
            ' COMPILE PHASE
            '=======

            goProcess.ProcessMajor = TL("Compiling: %1", sProjectDisplayName)

            ' Search folders for references: the application's Dlls folder and Temp, where the
            ' other projects' numbered assemblies are built. The SDK wrapper's folder is added
            ' further down when that wrapper was compiled.
            Dim sFile(), as2AddRefPaths(1) As String
            as2AddRefPaths(0) = modAppUtils.AppPath & "\Dlls"
            as2AddRefPaths(1) = modAppUtils.UserAppPath & VBA_DIRECTORY & VBA_TEMPDIRECTORY

            ' sFile refers to the same array at first. ReDim Preserve below gives sFile a new,
            ' larger array and leaves as2AddRefPaths unchanged.
            sFile = as2AddRefPaths


            ' The global compiler is fetched with the indexer, so it must already be registered.
            ' Its assembly is referenced only if its last build succeeded; after a failed global
            ' build, linked projects compile without that reference.
            If bLinkToGlobal Then
                oGlobalVBCompiler = mcolVBCompilers(ScriptNameFix(modAppUtils.AppName & "_" & PREFIX & modAppUtils.AppName & "_" & msGLOBAL))
                If oGlobalVBCompiler.Compiled Then
                    sReferenceLinks &= "," & System.IO.Path.GetFileName(oGlobalVBCompiler.DLLPath) & ""
                    sReferenceNameSpaces &= "," & oGlobalVBCompiler.NameSpaceName
                End If
            End If

            If modSDKWrapper.SDKCompiled Then
                ReDim Preserve sFile(sFile.Length)
                sFile(sFile.Length - 1) = System.IO.Path.GetDirectoryName(modSDKWrapper.OutPutDllPath)
                sReferenceLinks &= "," & System.IO.Path.GetFileName(modSDKWrapper.OutPutDllPath) & ""
                sReferenceNameSpaces &= ",SDKWrapper"
            End If

            ' Only user-defined compilers that report Compiled are referenced, so every user
            ' project must be built before a project that links to custom projects.
            If bLinkToCustomProjects Then
                For Each oCustomVBCompiler In mcolVBCompilers.Values
                    If oCustomVBCompiler.Compiled AndAlso oCustomVBCompiler.CompileType = enuVBACompileProject.enuCompileUserDefined Then
                        sReferenceLinks &= "," & System.IO.Path.GetFileName(oCustomVBCompiler.DLLPath) & ""
                        sReferenceNameSpaces &= "," & oCustomVBCompiler.NameSpaceName
                    End If
                Next oCustomVBCompiler
            End If

            bBuildSuccess = oVBCompiler.Compile(True, asParsedPaths, bDebug, bStrict, sReferenceLinks, sReferenceNameSpaces, sFile, sDllName, sError, sErrorString, moHashNameLineTable)

            If bBuildSuccess Then
                ' The values saved are IsOutdatedDLL's outputs. SetCompiledStats also copies the
                ' current global and SDK wrapper stats into this project's section, for the next
                ' up-to-date check.
                SetCompiledStats(sProjectName, sDllName, Now, lAssemblyLastModified, nAssemblyHashcode, sAssemblyVersion)

                TraceTiming(nTicks, TL("Build (%1): succeeded", sProjectDisplayName))
                mfrmIDE.ShowBuildMessage(TL("Build (%1): succeeded.", sProjectDisplayName) & vbCrLf, True)

                ' A HashSet ignores duplicates anyway, and the Contains check keeps the Add
                ' explicit.
                If Not mcolCompiledDlls.Contains(sDllName) Then
                    mcolCompiledDlls.Add(sDllName)
                End If

                ' A successful build still appends whatever text the compiler returned, so the
                ' caller's log includes it.
                sErrorLog &= sErrorString

                goProcess.ProcessMajor = ""
                Return True
            Else
                mfrmIDE.ShowBuildMessage(sErrorString, True)
                sErrorLog &= sErrorString

            End If
        Else
            mfrmIDE.ShowBuildMessage(sErrorString, True)
            sErrorLog &= sErrorString
        End If

        goProcess.ProcessMajor = ""
        Return bBuildSuccess

    End Function

#Region " DLL PROPERTIES INI FILE "

    ''' <summary>
    ''' Decides whether a project must be rebuilt and returns the values to record if it is. The
    ''' current state is the newest script write time (or lKnownModified when it is positive), a
    ''' hash of the upper-cased and sorted script paths, and the executing assembly's version. A
    ''' rebuild is needed when the version differs, when the saved assembly is missing or older than
    ''' the newest script, when the global or SDK wrapper stats differ from the copies taken at the
    ''' last build, or when the saved date or hash differs.
    ''' </summary>
    Friend Shared Function IsOutdatedDLL(ByVal sProjectName As String, ByVal bLinkToGlobal As Boolean, ByVal bLinkToSDK As Boolean, ByVal asPaths() As String, ByVal lKnownModified As Long, ByRef sSavedDll As String, ByRef lNewModified As Long, ByRef nNewHash As Integer, ByRef sNewVersion As String) As Boolean

        Dim lSavedModified As Long
        Dim lNewGlobalModified As Long
        Dim lSavedGlobalModified As Long
        Dim lNewSDKModified As Long, lSavedSDKModified As Long
        Dim nNewGlobalHash As Integer, nSavedGlobalHash As Integer
        Dim nNewSDKHash As Integer, nSavedSDKHash As Integer
        Dim nSavedHash As Integer
        Dim sSavedVersion As String
        Dim asCopy() As String
        Dim nCount As Integer

        sSavedDll = VelnoMex.CIni.LoadStringFromIni(msStatsFile, sProjectName, "Dll", "")
        sNewVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName.Version.ToString

        ' Date.MinValue.Ticks is 0, so callers without a known date fall back to the files' last
        ' write times.
        If lKnownModified > 0 Then
            lNewModified = lKnownModified
        Else
            lNewModified = VelnoMex.modAppUtils.GetLastModifiedDate(asPaths).Ticks
        End If

        ' The paths are copied, upper-cased and sorted before hashing. Listing order and letter
        ' case then do not change the hash, while adding, removing or renaming a script does.
        ReDim asCopy(asPaths.Length - 1)
        asPaths.CopyTo(asCopy, 0)
        For nCount = 0 To asCopy.Length - 1
            asCopy(nCount) = asCopy(nCount).ToUpper
        Next nCount
        System.Array.Sort(asCopy)
        nNewHash = VelnoMex.modAppUtils.CalculateHash(asCopy)

        lSavedModified = ParseLong(VelnoMex.CIni.LoadStringFromIni(msStatsFile, sProjectName, "Modified", "0"))
        nSavedHash = ParseInteger(VelnoMex.CIni.LoadStringFromIni(msStatsFile, sProjectName, "Hash", "0"))

        sSavedVersion = VelnoMex.CIni.LoadStringFromIni(msStatsFile, sProjectName, "Version", "")
        ' A missing Version key reads as empty and never equals a real version, so projects with
        ' no recorded stats are always outdated.
        If sNewVersion <> sSavedVersion Then
            'If version changed, then need to build all scripts;
            Return True
        End If

        If Not IO.File.Exists(sSavedDll) Then
            Return True
        End If

        ' For example, with the newest script written at tick 500 and the saved assembly at tick
        ' 400, the assembly predates the edit and the project rebuilds.
        Dim lSavedFileModify As Long = System.IO.File.GetLastWriteTime(sSavedDll).Ticks
        If lSavedFileModify < lNewModified Then
            Return True
        End If


        'If project is linked to global, need to check that modified dates match
        'Also need to check if SDK interfaces Modified Date matches
        If bLinkToGlobal Then

            ' The Global section holds the global project's own Modified and Hash. This project's
            ' GlobalModified and GlobalHash are the copies made when it was last built. Any global
            ' rebuild that records a different date or hash therefore marks every linked project
            ' outdated.
            lNewGlobalModified = ParseLong(VelnoMex.CIni.LoadStringFromIni(msStatsFile, msGLOBAL, "Modified", "0"))
            lSavedGlobalModified = ParseLong(VelnoMex.CIni.LoadStringFromIni(msStatsFile, sProjectName, "GlobalModified", "0"))
            If lNewGlobalModified <> lSavedGlobalModified Then
                Return True
            End If

            nNewGlobalHash = ParseInteger(VelnoMex.CIni.LoadStringFromIni(msStatsFile, msGLOBAL, "Hash", "0"))
            nSavedGlobalHash = ParseInteger(VelnoMex.CIni.LoadStringFromIni(msStatsFile, sProjectName, "GlobalHash", "0"))
            If nNewGlobalHash <> nSavedGlobalHash Then
                Return True
            End If
        End If

        ' CompileDLL always passes True here. The SDKWrapper section values are compared with this
        ' project's SDKModified and SDKHash copies in the same way as the global check.
        If bLinkToSDK Then
            lNewSDKModified = ParseLong(VelnoMex.CIni.LoadStringFromIni(msStatsFile, "SDKWrapper", "Modified", "0"))
            lSavedSDKModified = ParseLong(VelnoMex.CIni.LoadStringFromIni(msStatsFile, sProjectName, "SDKModified", "0"))
            If lNewSDKModified <> lSavedSDKModified Then
                Return True
            End If

            nNewSDKHash = ParseInteger(VelnoMex.CIni.LoadStringFromIni(msStatsFile, "SDKWrapper", "Hash", "0"))
            nSavedSDKHash = ParseInteger(VelnoMex.CIni.LoadStringFromIni(msStatsFile, sProjectName, "SDKHash", "0"))
            If nNewSDKHash <> nSavedSDKHash Then
                Return True
            End If
        End If

        ' The last test catches scripts that changed or were added, removed or renamed without
        ' producing a newer write time than the saved assembly.
        If lNewModified <> lSavedModified OrElse nNewHash <> nSavedHash Then
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Writes the project's section after a successful build: Modified, Hash, Dll (the full
    ''' assembly path) and Version. It then copies the live global and SDKWrapper Modified and Hash
    ''' values into GlobalModified, GlobalHash, SDKModified and SDKHash, which IsOutdatedDLL later
    ''' compares with the live values. For the global project the section is Global itself, so its
    ''' copies are the values just written.
    ''' </summary>
    Friend Shared Sub SetCompiledStats(ByVal sProjectName As String, ByVal sDll As String, ByVal dLastCompiled As Date, ByVal lLastModified As Long, ByVal nHashcode As Integer, ByVal sVersion As String)

        VelnoMex.CIni.SaveStringToIni(msStatsFile, sProjectName, "Modified", lLastModified.ToString)
        VelnoMex.CIni.SaveStringToIni(msStatsFile, sProjectName, "Hash", nHashcode.ToString)
        VelnoMex.CIni.SaveStringToIni(msStatsFile, sProjectName, "Dll", sDll)
        VelnoMex.CIni.SaveStringToIni(msStatsFile, sProjectName, "Version", sVersion)

        Dim sTemp As String
        sTemp = VelnoMex.CIni.LoadStringFromIni(msStatsFile, msGLOBAL, "Modified", "0")
        VelnoMex.CIni.SaveStringToIni(msStatsFile, sProjectName, "GlobalModified", sTemp)
        sTemp = VelnoMex.CIni.LoadStringFromIni(msStatsFile, msGLOBAL, "Hash", "0")
        VelnoMex.CIni.SaveStringToIni(msStatsFile, sProjectName, "GlobalHash", sTemp)
        sTemp = VelnoMex.CIni.LoadStringFromIni(msStatsFile, "SDKWrapper", "Modified", "0")
        VelnoMex.CIni.SaveStringToIni(msStatsFile, sProjectName, "SDKModified", sTemp)
        sTemp = VelnoMex.CIni.LoadStringFromIni(msStatsFile, "SDKWrapper", "Hash", "0")
        VelnoMex.CIni.SaveStringToIni(msStatsFile, sProjectName, "SDKHash", sTemp)

    End Sub

    ''' <summary>
    ''' Uses the _General_ section, which is separate from the per-project Version keys.
    ''' InitCompileGlobals pairs it with UpdateVersion after cleaning Temp.
    ''' </summary>
    Friend Shared Function VersionChanged() As Boolean

        Dim sSavedVersion As String
        sSavedVersion = VelnoMex.CIni.LoadStringFromIni(msStatsFile, "_General_", "Version", "")
        Dim sNewVersion As String
        sNewVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName.Version.ToString

        Return (sNewVersion <> sSavedVersion)

    End Function

    Friend Shared Sub UpdateVersion()
        VelnoMex.CIni.SaveStringToIni(msStatsFile, "_General_", "Version", System.Reflection.Assembly.GetExecutingAssembly().GetName.Version.ToString)
    End Sub

#End Region

    ''' <summary>
    ''' Parses each script into Temp under its bare file name and collects the paths of the scripts
    ''' that parsed. Files whose names are not valid identifiers are skipped and reported together
    ''' in one message box. Each parse records its line map in moHashNameLineTable. Failures are
    ''' shown in the Build tab, appended to sErrorLog and flagged through bHasAnyFailure, which this
    ''' method only ever sets to True.
    ''' </summary>
    Private Sub ParseDLL(ByVal bLinkToCustom As Boolean, ByVal asPaths() As String, ByRef asParsedPaths() As String, ByRef nParsedPathCount As Integer,
                         ByRef sErrorLog As String, ByRef bHasAnyFailure As Boolean)

        '=======
        ' PARSE PHASE
        '=======

        ReDim asParsedPaths(asPaths.Length - 1)

        Dim nPathCount As Integer

        Dim sPath As String
        Dim sScript As String
        Dim sCode As String

        Dim sFileName As String
        Dim sPError As String
        Dim sError As String
        Dim colLineNumbers As Generic.SortedList(Of Integer, Integer)

        Dim bParseFailure As Boolean

        Dim sName As String

        For nPathCount = 0 To asPaths.Length - 1

            sPath = asPaths(nPathCount)
            sScript = CFile.Load(sPath)
            sFileName = System.IO.Path.GetFileName(sPath)
            ' All Temp copies sit in one flat folder named by file name, so scripts with the same
            ' name from different folders share one Temp path. GetRightParsedFilePath and
            ' mfrmIDE_Delete build the same path when deleting.
            sPath = modAppUtils.UserAppPath & VBA_DIRECTORY & VBA_TEMPDIRECTORY & "\" & sFileName

            ' The check uses the file name without its extension. For example, "My Script.txt"
            ' fails the identifier pattern, so it is listed in the message box and not parsed.
            If IsValidFileName(System.IO.Path.GetFileNameWithoutExtension(asPaths(nPathCount))) Then
                ' bParseFailure is reset after each reported failure, so the Or always combines
                ' with False and the result reflects this script alone.
                bParseFailure = bParseFailure Or Not ParseScript(sScript, asPaths(nPathCount), sCode, bLinkToCustom, sError, colLineNumbers, _
                                                                 AddressOf Editor.TextEditorControl.GetOtherName, _
                                                                 AddressOf GetArgType, AddressOf GetVBAArgType, AddressOf IsNETConstant, _
                                                                 AddressOf Editor.TextEditorControl.IsValidDotNetKeyWord, AddressOf IsOmniLanguageKeyword)
                ' The output is saved before the failure check, so a failed parse still replaces
                ' the Temp copy, possibly with empty text.
                CFile.Save(sPath, sCode)

                If (moHashNameLineTable.ContainsKey(sFileName)) Then
                    moHashNameLineTable.Item(sFileName) = colLineNumbers
                Else
                    moHashNameLineTable.Add(sFileName, colLineNumbers)
                End If

                If bParseFailure Then
                    sPError = FormParsingErrors(sError, sFileName)
                    mfrmIDE.ShowBuildMessage(sPError, True)
                    sErrorLog &= sPError
                    bParseFailure = False
                    bHasAnyFailure = True
                Else
                    asParsedPaths(nParsedPathCount) = sPath
                    nParsedPathCount += 1
                End If
            Else
                sName &= sFileName & "; "
                modOTError.Log(asPaths(nPathCount) & " is invalid script file name, so it is not compiled")
            End If
        Next nPathCount
        ' The trailing "; " is cut off before the names are shown; the length test only guards
        ' that cut.
        If Not sName Is Nothing AndAlso sName.Length > 2 Then
            sName = sName.Substring(0, sName.Length - 2)
            MessageBox.Show(TL($"These files '{sName}' have invalid file names and are not compiled"), "Files Not Compiled", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
        ' Shrinks the array to the parsed count. When nothing parsed, ReDim to -1 leaves an empty
        ' array.
        ReDim Preserve asParsedPaths(nParsedPathCount - 1)

    End Sub

    ''' <summary>
    ''' Used as a parser delegate and by SafeVBAName. oType is cleared first, so a miss leaves
    ''' Nothing behind.
    ''' </summary>
    Public Function IsNETConstant(ByVal sToken As String, ByRef oType As System.Type) As Boolean

        Dim sFilter As String = String.Empty

        Try
            oType = Nothing
            Return Editor.TextEditorControl.IsValidConstant(sToken, oType)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)

        End Try

    End Function


    ''' <summary>
    ''' Resolves a built-in function by name through the editor's signature table. bFoundMethod is
    ''' set as soon as the name is known, so the caller can tell an unknown name from a call with
    ''' the wrong arguments. The first signature with nNumArgs parameters whose types match the
    ''' known argument types wins; a Nothing argument type acts as a wildcard. On a match,
    ''' aoArgTypes is replaced with the signature's types and oReturnType is set.
    ''' </summary>
    Public Function GetArgType(ByVal sScriptPath As String, ByVal sFuncName As String, ByVal nNumArgs As Integer, ByVal bLinkToCustom As Boolean, ByRef aoArgTypes() As System.Type, ByRef oReturnType As System.Type, ByRef bFoundMethod As Boolean) As Boolean

        Dim tsi() As Editor.CMethodSignature
        Dim nCount As Integer
        Dim nCount1 As Integer
        Dim bSameParam As Boolean
        Dim sFilter As String = String.Empty

        Try

            If Not Editor.TextEditorControl.GetSignatures(sFuncName, tsi) Then
                Return False
            End If

            bFoundMethod = True

            For nCount = 0 To tsi.Length - 1
                If tsi(nCount).ParamTypes.Length = nNumArgs Then
                    bSameParam = True
                    For nCount1 = 0 To tsi(nCount).ParamTypes.Length - 1
                        ' For example, arguments {Single, Nothing} match a signature (Single,
                        ' Integer) but not (Integer, Single). Types are compared by identity, so
                        ' no widening conversion is considered.
                        bSameParam = bSameParam AndAlso ((aoArgTypes(nCount1) Is Nothing) OrElse aoArgTypes(nCount1) Is tsi(nCount).ParamTypes(nCount1))
                    Next nCount1
                    If bSameParam Then
                        aoArgTypes = tsi(nCount).ParamTypes
                        oReturnType = tsi(nCount).ReturnType
                        Return True
                    End If
                End If
            Next nCount

            Return False

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)

        End Try

    End Function

    ''' <summary>
    ''' Any name that has a signature in the editor's table counts as a keyword; SafeVBAName uses
    ''' this to refuse such names for scripts.
    ''' </summary>
    Public Function IsOmniLanguageKeyword(ByVal sToken As String) As Boolean

        Dim sFilter As String = String.Empty
        Try

            Dim tsi() As Editor.CMethodSignature
            If Editor.TextEditorControl.GetSignatures(sToken, tsi) Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)

        End Try

    End Function

    ''' <summary>
    ''' Resolves a call to another script function. A script file with that name decides first. It
    ''' is looked for in the calling script's folder, or in the Indicators folder when the caller
    ''' sits in a global type folder. If no file is found, the global assembly is asked for a method
    ''' in module _mod plus the name, and then, with bLinkToCustom, every registered assembly.
    ''' </summary>
    Public Function GetVBAArgType(ByVal sScriptPath As String, ByVal sFuncName As String, ByVal nNumArgs As Integer, ByVal bLinkToCustom As Boolean, ByRef aoArgTypes() As System.Type, ByRef oReturnType As System.Type, ByRef bFoundMethod As Boolean) As Boolean

        Dim sPath As String
        Dim oVBCompiler As CVBCompiler

        Dim nArgCount As Integer
        Dim sFilter As String = String.Empty


        Try

            bFoundMethod = False


            'Script functions always return float
            If IsGlobalDirectory(System.IO.Path.GetDirectoryName(sScriptPath)) Then
                ' For example, a caller in VBA\Systems that names Avg looks for
                ' VBA\Indicators\Avg.txt, while a caller in VBA\MyProj looks for
                ' VBA\MyProj\Avg.txt.
                sPath = modAppUtils.UserAppPath & VBA_DIRECTORY & GetScriptDirectory(enumVBAScriptType.enuIndicator, "") & "\" & sFuncName & VBA_EXTENSION
            Else
                sPath = System.IO.Path.GetDirectoryName(sScriptPath) & "\" & sFuncName & VBA_EXTENSION
            End If

            If System.IO.File.Exists(sPath) Then

                ' A script function gets Single for every argument and Single() as its return
                ' type. For example, 3 arguments give {Single, Single, Single}, and nNumArgs 0
                ' gives an empty array.
                ReDim aoArgTypes(nNumArgs - 1)
                For nArgCount = 0 To nNumArgs - 1
                    aoArgTypes(nArgCount) = GetType(System.Single)
                Next nArgCount

                oReturnType = GetType(System.Single())

                bFoundMethod = True
                Return True

            End If

            ' Item throws if the global compiler is not registered. The global compile must
            ' therefore have run first, which InitCompileGlobals and the combined compile types
            ' ensure.
            oVBCompiler = CType(mcolVBCompilers.Item(ScriptNameFix(modAppUtils.AppName & "_" & PREFIX & modAppUtils.AppName & "_" & msGLOBAL)), CVBCompiler)
            Dim bValidType As Boolean = oVBCompiler.MethodInfoFromAssembly(MODULEPREFIX & sFuncName, sFuncName, nNumArgs, aoArgTypes, oReturnType, bFoundMethod)

            If bFoundMethod Then
                Return bValidType
            End If

            ' The loop reaches the global compiler a second time, since it is also in the list.
            If bLinkToCustom Then
                'Search in all dlls for program
                For Each oVBCompiler In mcolVBCompilers.Values
                    bValidType = oVBCompiler.MethodInfoFromAssembly(MODULEPREFIX & sFuncName, sFuncName, nNumArgs, aoArgTypes, oReturnType, bFoundMethod)
                    If bFoundMethod Then
                        Return bValidType
                    End If
                Next oVBCompiler
            End If

            'During compilation, types can not be found yet. Not necessarily an error;
            ReDim aoArgTypes(-1)
            oReturnType = Nothing
            Return False

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)

        End Try

    End Function

    Private Function FormParsingErrors(ByVal sPerror As String, ByVal sFileName As String) As String
        'Each error gets a FileName prefix for the user to easily locate the error
        Dim sError() As String
        Dim nErrorCount As Integer
        Dim nErrors As String = Nothing
        sError = Split(sPerror, vbCrLf)

        'return whole error string if only has one error. Otherwise, need to parse
        If sError.Length <= 1 Then
            nErrors = sPerror
        Else
            For nErrorCount = 0 To sError.Length - 2
                nErrors = nErrors & "FileName: " & sFileName
                nErrors = nErrors & "; " & sError(nErrorCount).Trim & vbCrLf

            Next nErrorCount
        End If

        Return nErrors

    End Function

    ''' <summary>
    ''' Every compile notification first rebuilds its delegates for the compile type. Only then do
    ''' subscribers receive DelegatesUpdated, in priority passes, so they see delegates that have
    ''' already been refreshed.
    ''' </summary>
    Public Sub UpdateDelegates(ByVal nCompileType As enuVBACompileProject)

        Dim sFilter As String = String.Empty

        Try

            Dim oNotify As ICompileNotification

            goProcess.ProcessMajor = "Updating Delegates"

            For Each oNotify In mcolCompileNotification.Values
                oNotify.UpdateDelegate(nCompileType)
            Next oNotify

            goProcess.ProcessMajor = ""


            Dim nNotify As enumNotifyPriority
            Dim oScriptNotify As IOTVBAScriptNotify


            For nNotify = enumNotifyPriority.enuHighest1 To enumNotifyPriority.enuLowest Step CType(-1, enumNotifyPriority)
                For Each oScriptNotify In mcolNotify.Values
                    If oScriptNotify.VBAScriptNotifyPriority = nNotify Then
                        oScriptNotify.DelegatesUpdated(nCompileType)
                    End If
                Next oScriptNotify
            Next nNotify
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)

        End Try

    End Sub

    ''' <summary>
    ''' Collects every script from GetScriptFiles(enuAny), with its type and program ID in parallel
    ''' arrays, and sends the full arrays to each subscriber in priority passes. A second round of
    ''' passes sends VBAScriptChangedFinalCall only after every subscriber has had the change call.
    ''' Nothing is sent when there are no scripts. Types without a program ID appear with an empty
    ''' string.
    ''' </summary>
    Private Sub NotifyAllChanges()

        Dim asPath() As String
        Dim anScriptType() As enumVBAScriptType
        Dim asProgID() As String
        Dim nCount As Integer
        Dim nNotify As enumNotifyPriority
        Dim oNotify As IOTVBAScriptNotify


        asPath = GetScriptFiles(enumVBAScriptType.enuAny)

        If asPath.Length > 0 Then
            ReDim anScriptType(asPath.Length - 1)
            ReDim asProgID(asPath.Length - 1)

            For nCount = 0 To asPath.Length - 1
                anScriptType(nCount) = DetermineScriptType(asPath(nCount))
                asProgID(nCount) = GetVBAProgID(asPath(nCount), anScriptType(nCount))
            Next nCount

            For nNotify = enumNotifyPriority.enuHighest1 To enumNotifyPriority.enuLowest Step CType(-1, enumNotifyPriority)
                For Each oNotify In mcolNotify.Values
                    If oNotify.VBAScriptNotifyPriority = nNotify Then
                        oNotify.VBAScriptChanged(anScriptType, asProgID)
                    End If
                Next oNotify
            Next nNotify

            For nNotify = enumNotifyPriority.enuHighest1 To enumNotifyPriority.enuLowest Step CType(-1, enumNotifyPriority)
                For Each oNotify In mcolNotify.Values
                    If oNotify.VBAScriptNotifyPriority = nNotify Then
                        oNotify.VBAScriptChangedFinalCall()
                    End If
                Next oNotify
            Next nNotify
        End If

    End Sub

    ''' <summary>
    ''' Registers or replaces a compiler under its NameSpaceName, the same key CompileDLL uses, so a
    ''' later CompileDLL for that project reuses it.
    ''' </summary>
    Friend Sub AddVBCompiler(ByVal oVBCompiler As CVBCompiler)
        mcolVBCompilers(oVBCompiler.NameSpaceName) = oVBCompiler
    End Sub

    ''' <summary>
    ''' Calls CUtility.ReplaceFiles for the Stops folder, the Indicators folder and the MyProject
    ''' folder, each with its own version key and notice text, against the same data file in the
    ''' user application path. InitCompileGlobals runs this before any compile, so the builds see
    ''' the refreshed scripts.
    ''' </summary>
    Friend Shared Sub UpdateDalrizaScripts()

        Dim oUtility As CUtility
        Dim sDirectory As String

        oUtility = New CUtility

        sDirectory = modAppUtils.UserAppPath & VBA_DIRECTORY & GetScriptDirectory(enumVBAScriptType.enuStop, "") & "\"
        oUtility.ReplaceFiles(sDirectory, "ReplacedScriptFiles", VBA_EXTENSION, modAppUtils.UserAppPath & "\\VelmeVik.otd", "INI", _
                                 "StopsVersion", TL("Dalriza has made some important improvements to the installed OmniLanguage Stops Scripts:"), TL("Replaced Scripts"), False)

        sDirectory = modAppUtils.UserAppPath & VBA_DIRECTORY & GetScriptDirectory(enumVBAScriptType.enuIndicator, "") & "\"
        oUtility.ReplaceFiles(sDirectory, "ReplacedScriptFiles", VBA_EXTENSION, modAppUtils.UserAppPath & "\\VelmeVik.otd", "INI", _
                                 "IndicatorsVersion", TL("Dalriza has made some important improvements to the installed OmniLanguage Indicators Scripts:"), TL("Replaced Scripts"), False)

        ' The MyProject path is written out in full here rather than taken from
        ' GetScriptDirectory, because it is not a script type folder.
        sDirectory = modAppUtils.UserAppPath & "\VBA\" & "MyProject" & "\"
        oUtility.ReplaceFiles(sDirectory, "ReplacedScriptFiles", VBA_EXTENSION, modAppUtils.UserAppPath & "\\VelmeVik.otd", "INI", _
                         "DemoVersion", TL("Dalriza has made some important improvements to the installed OmniLanguage MyProject Scripts:"), TL("Replaced Scripts"), False)
    End Sub

#End Region

#Region " Validation "

    ''' <summary>
    ''' The name is escaped first, so CheckReservedFileName sees the underscore-prefixed form.
    ''' </summary>
    Public Shared Function MakeValidVBAFileName(ByVal sString As String) As String

        Dim sFilter As String = String.Empty

        Try
            'This routine is called prior to writing an IL building block to a file. The file name
            'needs to be different from any reserved file name. If the file gets a reserved name,
            'it creates VB Compiler errors.
            Return CheckReservedFileName(MakeValidUniqueVBAIdentifier(sString))

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)
        End Try

    End Function

    Public Shared Function MakeValidUniqueVBAIdentifier(ByVal sString As String) As String

        '*****************************************************************************
        '* Function:   MakeValidUniqueVBAIdentifier
        '*
        '* Purpose:    Fix the passed String to be an Unique Identifier.
        '*             In addition to the standard VBA identifier checks, we are going to take
        '*             advantage of special characters allowed in string names. However, before
        '*             closing the script as VB.Net code, we need to replace all illegal characters with
        '*             a pattern that is legal to follow in VB.Net.
        '*
        '* Imports:    Name
        '*
        '* Exports:    Conditioned Name
        '*****************************************************************************
        Dim sFilter As String = String.Empty

        Try
            Dim oChar() As Char
            Dim nCount As Integer
            Dim sName As String

            oChar = sString.ToCharArray

            'Replace any illegal character for a VB Identifier.
            sName = "_"
            For nCount = 0 To sString.Length - 1
                If Char.IsLetterOrDigit(oChar(nCount)) Then
                    sName &= CType(oChar(nCount), String)
                ElseIf oChar(nCount) = CChar("_") Then
                    sName &= "__"
                Else
                    sName &= "_" & AscW(oChar(nCount)).ToString & "_"
                End If
            Next nCount

            Return sName

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)
        End Try

    End Function

    ''' <summary>
    ''' Reverses MakeValidUniqueVBAIdentifier. Tracing _My_45_List__A: M and y are copied; "_"
    ''' switches to enuUnderscore; 4 and 5 collect the code 45; the next "_" appends ChrW(45), a
    ''' hyphen; List is copied; "__" yields one underscore; A is copied, giving My-List_A. Input
    ''' that fits no state is returned unchanged, leading underscore included.
    ''' </summary>
    Public Shared Function RestoreFromUniqueVBAIdentifier(ByVal sString As String) As String

        Dim sFilter As String = String.Empty

        Try
            Dim oChar() As Char
            Dim nCount As Integer
            Dim sCharCode As String = Nothing
            Dim sName As String
            Dim nState As enuVBAIdentifierState
            Dim sDefault As String

            If sString.Length = 0 Then
                Return ""
            End If

            'This conversion only applies to identifiers which start with an underscore.
            If sString.Chars(0) <> CChar("_") Then
                Return sString
            End If

            'Use the passed string when an error happens, but the name will still contain
            'the underscore. Caller needs to handle that.
            sDefault = sString

            oChar = sString.ToCharArray

            sName = ""
            nState = enuVBAIdentifierState.enuNone

            ' Starts at index 1 to skip the marker underscore.
            For nCount = 1 To sString.Length - 1
                Select Case nState
                    Case enuVBAIdentifierState.enuNone
                        If Char.IsLetterOrDigit(oChar(nCount)) Then
                            sName &= CType(oChar(nCount), String)
                        ElseIf oChar(nCount) = CChar("_") Then
                            nState = enuVBAIdentifierState.enuUnderscore
                        Else
                            Return sDefault
                        End If
                    Case enuVBAIdentifierState.enuUnderscore
                        If oChar(nCount) = CChar("_") Then
                            sName &= "_"
                            nState = enuVBAIdentifierState.enuNone
                        ElseIf Char.IsDigit(oChar(nCount)) Then
                            sCharCode &= CType(oChar(nCount), String)
                            nState = enuVBAIdentifierState.enuCharCode
                        Else
                            Return sDefault
                        End If
                    Case enuVBAIdentifierState.enuCharCode
                        If oChar(nCount) = CChar("_") Then
                            sName &= ChrW(Integer.Parse(sCharCode))
                            sCharCode = ""
                            nState = enuVBAIdentifierState.enuNone
                        ElseIf Char.IsDigit(oChar(nCount)) Then
                            sCharCode &= CType(oChar(nCount), String)
                        End If
                    Case Else
                        Return sDefault
                End Select
            Next nCount

            Return sName

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)
        End Try

    End Function

    ''' <summary>
    ''' The trimmed name must start with an ASCII letter. The rest may be word characters, which in
    ''' .NET regular expressions include the underscore and non-ASCII letters and digits. Empty or
    ''' blank names fail.
    ''' </summary>
    Public Shared Function IsValidNETName(ByVal sName As String) As Boolean

        '*****************************************************************************
        '* Function:   IsValidNETName
        '*
        '* Purpose:    Checks that the passed String is a valid .Net name
        '*
        '* Imports:    Name
        '*****************************************************************************

        Dim sFilter As String = String.Empty

        Try
            Dim oRegex As Regex
            Dim sPattern As String

            sPattern = "^[a-zA-Z]\w*$"

            oRegex = New Regex(sPattern, RegexOptions.IgnoreCase)

            Return oRegex.IsMatch(sName.Trim)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)
        End Try

    End Function


    ''' <summary>
    ''' Rejects names in the editor's keyword list, then requires an ASCII letter or underscore
    ''' followed by ASCII letters, digits or underscores; IgnoreCase makes a-z cover capitals as
    ''' well. For example, _tmp1 passes, while 1abc and my-func fail.
    ''' </summary>
    Public Shared Function IsValidFileName(ByVal sName As String) As Boolean

        '*****************************************************************************
        '* Function:   IsValidFileName
        '*
        '* Purpose:    Checks for VB.Net allowed file names
        '*
        '* Imports:    Name
        '*****************************************************************************

        Dim sFilter As String = String.Empty

        Try
            Dim oRegex As Regex
            Dim sPattern As String

            If IsDalrizaKeyword(sName) Then
                Return False
            End If

            sPattern = "^[_a-z][a-z0-9_]*$"

            oRegex = New Regex(sPattern, RegexOptions.IgnoreCase)

            Return oRegex.IsMatch(sName.Trim)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)
        End Try

    End Function

    Public Shared Function IsDalrizaKeyword(ByVal sName As String) As Boolean

        Dim sFilter As String = String.Empty

        Try
            If Editor.TextEditorControl.IsValidKeyWord(sName) Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)
        End Try

    End Function


    ''' <summary>
    ''' Underscore doubling is on by default, so every underscore in the input is doubled.
    ''' </summary>
    Public Shared Function ScriptNameFix(ByVal sString As String) As String

        '*****************************************************************************
        '* Function:   ScriptNameFix
        '*
        '* Purpose:    Change all non-alphanumeric and non-underscore characters in
        '*             sString to underscore. If the first character is a number,
        '*             surround the first character with underscores.
        '*
        '* Imports:    sString
        '*
        '* Exports:    Modified sString
        '*****************************************************************************
        Dim sFilter As String = String.Empty

        Try

            Return ScriptNameFix(sString, True)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)
        End Try

    End Function

    Public Shared Function ScriptNameFix(ByVal sString As String, ByVal bUnderscoreReplace As Boolean) As String

        '*****************************************************************************
        '* Function:   ScriptNameFix
        '*
        '* Purpose:    Change all non-alphanumeric and non-underscore characters in
        '*             sString to underscore. If the first character is a number,
        '*             surround the first character with underscores.
        '*
        '* Imports:    sString
        '*
        '* Exports:    Modified sString
        '*****************************************************************************
        Dim sFilter As String = String.Empty

        Try
            ' For example, "My Proj_2" becomes "My Proj__2" after doubling, then the space becomes
            ' an underscore, giving "My_Proj__2". "3D" becomes "_3D". Nothing and empty strings
            ' are returned as given.
            If sString Is Nothing OrElse sString.Length = 0 Then
                Return sString
            Else
                If bUnderscoreReplace Then
                    'MakeValidFileName could prohibit:
                    sString = sString.Replace("_", "__")       'the use of the underscore (a reserved character)
                End If
                ' All characters other than A-Z, _, 0-9 are replaced with '_'
                sString = Text.RegularExpressions.Regex.Replace(sString, "[^A-Z_0-9]{1}", "_", RegexOptions.IgnoreCase)
                ' If first character is a number, it is prefixed with "_"
                sString = Text.RegularExpressions.Regex.Replace(sString, "^([0-9])", "_$&", RegexOptions.IgnoreCase)
                Return sString

            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)
        End Try

    End Function

#End Region

#Region " Getters "

    ''' <summary>
    ''' Writes one line per error: the file type and name, then, if asked, the line and the
    ''' description, each joined with "; " and ended with CRLF. A Nothing array gives an empty
    ''' string.
    ''' </summary>
    Public Shared Function ConvertErrorMsgIntoString(ByVal aoErrMsg() As VBAErrorMsg, ByVal bShowLineNum As Boolean, ByVal bShowDesc As Boolean, ByVal sFileType As String) As String

        '**********************************************************************
        '* Procedure:  ConvertErrorMsgIntoString
        '* Purpose:    Converts the array of error info into a string
        '* Inputs: aoErrMsg - array or error info
        '*         bShowLinNum - show the line number
        '*     bShowDesc: show meaning of the vb error
        '*         sFileType: the type of the file containing the error
        '**********************************************************************

        Dim sFilter As String = String.Empty

        Try

            Dim nCount As Integer
            Dim sError As String = ""


            If aoErrMsg Is Nothing Then Return ""

            For nCount = 0 To aoErrMsg.Length - 1

                sError &= TL(" %1: %2", sFileType, aoErrMsg(nCount).sName)

                If bShowLineNum Then sError &= "; " & TL(" Line Num : %1", aoErrMsg(nCount).nLine)
                If bShowDesc Then sError &= "; " & TL(" Description: %1", aoErrMsg(nCount).sDescription)

                sError &= vbCrLf

            Next nCount

            Return sError

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)
        End Try

    End Function

    ''' <summary>
    ''' Returns the shared goIDE reference, which is Nothing after Dispose has cleared it.
    ''' </summary>
    Public Shared Function GetInstance() As CIDE
        Dim sFilter As String = String.Empty
        Try
            Return goIDE

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)
        End Try
    End Function

    ''' <summary>
    ''' Maps a script type to its folder below VBA, starting with a backslash. Global types ignore
    ''' sProject, while project types insert it; for example, enuFloatFunc with Trend gives
    ''' \Strategies\Trend\Float. With an empty project, color charts, setups, trade plans, dynamic
    ''' trends, signal ranks and market filters return just their top folder, while strategies,
    ''' trade scopes and alerts keep the empty segment. Unknown types give a lone backslash.
    ''' </summary>
    Public Shared Function GetScriptDirectory(ByVal nScriptType As enumVBAScriptType, ByVal sProject As String) As String

        Dim sFilter As String = String.Empty

        Try
            Select Case nScriptType
                Case enumVBAScriptType.enuIndicator
                    Return "\Indicators"
                Case enumVBAScriptType.enuSystem
                    Return "\Systems"
                Case enumVBAScriptType.enuStop
                    Return "\Stops"
                Case enumVBAScriptType.enuNamedFormulas
                    Return "\NamedFormulas"
                Case enumVBAScriptType.enuFloatFunc
                    Return "\Strategies\" & sProject & "\Float"
                Case enumVBAScriptType.enuBoolFunc, enumVBAScriptType.enuFilter
                    Return "\Strategies\" & sProject & "\Boolean"
                Case enumVBAScriptType.enuTechFormula
                    Return "\Lists\" & sProject
                Case enumVBAScriptType.enuMeasurement
                    Return "\Measurements"
                Case enumVBAScriptType.enuOmniPilot
                    Return "\OmniPilot"
                Case enumVBAScriptType.enuColorChartsFunc
                    Return VBA_COLORCHARTS & CStr(IIf(sProject = "", "", "\" & sProject))
                Case enumVBAScriptType.enuSetupFunc
                    Return VBA_SETUPS & CStr(IIf(sProject = "", "", "\" & sProject))
                Case enumVBAScriptType.enuTradePlans
                    Return VBA_TRADEPLANS & CStr(IIf(sProject = "", "", "\" & sProject))
                Case enumVBAScriptType.enuOptionTarget
                    Return VBA_OPTIONTARGETS
                Case enumVBAScriptType.enuTradeScopeFloat
                    Return "\TradeScopes\" & sProject & "\Float"
                Case enumVBAScriptType.enuTradeScopeBool
                    Return "\TradeScopes\" & sProject & "\Boolean"
                Case enumVBAScriptType.enuDynamicTrendFunc
                    Return VBA_DYNAMICTRENDS & CStr(IIf(sProject = "", "", "\" & sProject))
                Case enumVBAScriptType.enuDSSSignalRankFunc
                    Return VBA_DSSSIGNALRANKS & CStr(IIf(sProject = "", "", "\" & sProject))
                Case enumVBAScriptType.enuDSSMarketFilterFunc
                    Return VBA_DSSMARKETFILTERS & CStr(IIf(sProject = "", "", "\" & sProject))
                Case enumVBAScriptType.enuAlertFunc
                    Return "\Alerts\" & sProject
                Case enumVBAScriptType.enuQuickIndicator
                    Return VBA_QUICKINDICATORS
                Case Else
                    Return "\"
            End Select

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)
        End Try

    End Function

    ''' <summary>
    ''' Marker text that DetermineScriptType looks for at the start of a line. Several types share
    ''' one marker: signal ranks, market filters and quick indicators use #Indicator, trade scope
    ''' functions use #Float and #Boolean, and alerts use #Boolean. The marker alone cannot tell
    ''' those apart, and DetermineScriptType's folder check runs before the marker check. Unknown
    ''' types return an empty string, which the caller skips.
    ''' </summary>
    Public Shared Function GetScriptDirective(ByVal nScriptType As enumVBAScriptType) As String

        Dim sFilter As String = String.Empty


        Try
            Select Case nScriptType
                Case enumVBAScriptType.enuIndicator
                    Return "#Indicator"
                Case enumVBAScriptType.enuSystem
                    Return "#System"
                Case enumVBAScriptType.enuStop
                    Return "#Stop"
                Case enumVBAScriptType.enuNamedFormulas
                    Return "#NamedFormula"
                Case enumVBAScriptType.enuFloatFunc
                    Return "#Float"
                Case enumVBAScriptType.enuBoolFunc
                    Return "#Boolean"
                Case enumVBAScriptType.enuFilter
                    Return "#Filter"
                Case enumVBAScriptType.enuColorChartsFunc
                    Return "#ColorCharts"
                Case enumVBAScriptType.enuTradePlans
                    Return "#TradePlans"
                Case enumVBAScriptType.enuSetupFunc
                    Return "#Setups"
                Case enumVBAScriptType.enuTechFormula
                    Return "#TechnicalFormula"
                Case enumVBAScriptType.enuMeasurement
                    Return "#Measurement"
                Case enumVBAScriptType.enuOmniPilot
                    Return "#OmniPilot"
                Case enumVBAScriptType.enuOptionTarget
                    Return "#OptionTargets"
                Case enumVBAScriptType.enuTradeScopeFloat
                    Return "#Float"
                Case enumVBAScriptType.enuTradeScopeBool
                    Return "#Boolean"
                Case enumVBAScriptType.enuDynamicTrendFunc
                    Return "#DynamicTrends"
                Case enumVBAScriptType.enuDSSSignalRankFunc
                    Return "#Indicator"
                Case enumVBAScriptType.enuDSSMarketFilterFunc
                    Return "#Indicator"
                Case enumVBAScriptType.enuAlertFunc
                    Return "#Boolean"
                Case enumVBAScriptType.enuQuickIndicator
                    Return "#Indicator"
                Case Else
                    Return ""
            End Select

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)
        End Try

    End Function


    ''' <summary>
    ''' Classifies a file by extension, then by folder, then by content. Only .txt and .vb files
    ''' count. A type matches when the parent folder's name equals its top folder, or when the
    ''' parent path equals its folder with the parent or grandparent folder name used as the
    ''' project. List scripts are skipped in this folder pass. Files in Temp are invalid. Otherwise
    ''' the file is read, and the first type whose directive starts a line, with or without a
    ''' leading apostrophe, wins.
    ''' </summary>
    Public Shared Function DetermineScriptType(ByVal sPath As String) As enumVBAScriptType

        '***************************************************************************
        '* Function:   DetermineScriptType
        '*
        '* Purpose:    Gets the VBA Script Type based on the script Path or Contents
        '*
        '***************************************************************************

        Dim sFilter As String = String.Empty

        Try

            Dim nScriptType As enumVBAScriptType

            Dim sDirective As String
            Dim sScript As String
            Dim sScriptDirectory As String
            Dim sDirectory As String
            Dim sTypeDirectory As String


            If StrComp(System.IO.Path.GetExtension(sPath), VBA_EXTENSION, CompareMethod.Text) <> 0 AndAlso _
                StrComp(System.IO.Path.GetExtension(sPath), VBNET_EXTENSION, CompareMethod.Text) <> 0 Then
                Return enumVBAScriptType.enuInvalid
            End If

            sScriptDirectory = modAppUtils.UserAppPath & VBA_DIRECTORY

            '=======
            'Check if file directory maches a script type keyword
            '=======
            sDirectory = System.IO.Path.GetFileName(System.IO.Path.GetDirectoryName(sPath))

            sTypeDirectory = System.IO.Path.GetFileName(System.IO.Path.GetDirectoryName(System.IO.Path.GetDirectoryName(sPath)))

            ' For example, in VBA\Strategies\Trend\Boolean\X.txt, sDirectory is Boolean and
            ' sTypeDirectory is Trend, so enuBoolFunc matches \Strategies\Trend\Boolean through
            ' the grandparent name. VBA\Indicators\RSI.txt matches enuIndicator by folder name
            ' alone, wherever that folder lies. Types that share a folder resolve to the one met
            ' first in enumeration order.
            For nScriptType = enumVBAScriptType.enuIndicator To enumVBAScriptType.enuQuickIndicator
                If nScriptType <> enumVBAScriptType.enuTechFormula Then     'Skip List scripts for this comparison.
                    If StrComp("\" & sDirectory, GetScriptDirectory(nScriptType, ""), CompareMethod.Text) = 0 OrElse IsSamePath(System.IO.Path.GetDirectoryName(sPath), sScriptDirectory & GetScriptDirectory(nScriptType, sDirectory)) OrElse _
    IsSamePath(System.IO.Path.GetDirectoryName(sPath), sScriptDirectory & GetScriptDirectory(nScriptType, sTypeDirectory)) Then

                        Return nScriptType
                    End If
                End If
            Next nScriptType

            '=======
            'TempDir is project dependant. Can't be recognized by directory.
            '=======
            If IsSamePath(System.IO.Path.GetDirectoryName(sPath), sScriptDirectory & VBA_TEMPDIRECTORY) Then
                Return enumVBAScriptType.enuInvalid
            End If

            '=======
            'Check if file contains a script directive
            '=======

            sScript = CFile.Load(sPath)

            ' Because the loop starts at enuIndicator, text beginning with #Indicator always
            ' yields enuIndicator, never another type that shares the marker. Matching is by
            ' prefix, so #IndicatorX also matches.
            For nScriptType = enumVBAScriptType.enuIndicator To enumVBAScriptType.enuQuickIndicator
                sDirective = GetScriptDirective(nScriptType)

                If sDirective.Length > 0 Then
                    If Regex.IsMatch(sScript, "^\s*" & sDirective, RegexOptions.IgnoreCase Or RegexOptions.Multiline) OrElse Regex.IsMatch(sScript, "^\s*'" & sDirective, RegexOptions.IgnoreCase Or RegexOptions.Multiline) Then
                        Return nScriptType
                    End If
                End If
            Next nScriptType

            '=======
            'Return default
            '=======
            Log("No VBA script type defined for: '" & sPath & "'. This file will be ignored")
            Return enumVBAScriptType.enuInvalid

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)
        End Try

    End Function


    Public Shared Function DetermineScriptTypeFromFunctionName(ByVal sFunctionName As String, ByVal sDirectory As String) As enumVBAScriptType

        ' Search every script type directory to see if script exists.
        ' The first script file with the given name determines the script type.

        Dim sFilter As String = String.Empty

        Try

            Dim sPath As String
            Dim nPos As Integer
            Dim nScriptType As enumVBAScriptType

            sPath = sDirectory & "\" & sFunctionName & VBA_EXTENSION
            If System.IO.File.Exists(sPath) Then
                Return DetermineScriptType(sPath)
            End If


            sPath = sDirectory & "\" & sFunctionName & VBNET_EXTENSION
            If System.IO.File.Exists(sPath) Then
                Return DetermineScriptType(sPath)
            End If

            ' For example, for C:\U\VBA\MyProj, InStr finds \VBA\ at position 5 (counting from 1),
            ' nPos is 4 and sMainDir is C:\U\VBA. Each type's top folder is then probed for .txt
            ' first and then .vb.
            nPos = InStr(sDirectory, "\VBA\", CompareMethod.Text) - 1
            Dim sMainDir As String = sDirectory.Substring(0, nPos + VBA_DIRECTORY.Length)

            For nScriptType = enumVBAScriptType.enuIndicator To enumVBAScriptType.enuQuickIndicator
                sPath = sMainDir & GetScriptDirectory(nScriptType, "") & "\" & sFunctionName & VBA_EXTENSION
                If System.IO.File.Exists(sPath) Then
                    Return DetermineScriptType(sPath)
                End If
                sPath = sMainDir & GetScriptDirectory(nScriptType, "") & "\" & sFunctionName & VBNET_EXTENSION
                If System.IO.File.Exists(sPath) Then
                    Return DetermineScriptType(sPath)
                End If


            Next nScriptType

            'Script not found.
            Return enumVBAScriptType.enuInvalid

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)
        End Try

    End Function

    Public Shared Function GetVBAProgID(ByVal sPath As String) As String

        Dim sFilter As String = String.Empty

        Try

            ' The type is worked out here, which may read the file, so the file must still exist.
            Return GetVBAProgID(sPath, DetermineScriptType(sPath))

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)
        End Try

    End Function

    ''' <summary>
    ''' Only indicator, system, stop, filter, measurement and quick indicator scripts get an ID,
    ''' made of the matching prefix plus the file name without extension; for example,
    ''' ...\Indicators\RSI.txt gives VBAIndicator.RSI. All other types return an empty string, which
    ''' the instance DeleteScript takes as a reason to skip notifying.
    ''' </summary>
    Public Shared Function GetVBAProgID(ByVal sPath As String, ByVal nType As enumVBAScriptType) As String

        Dim sFilter As String = String.Empty

        Try

            If nType = enumVBAScriptType.enuInvalid Then
                Return ""
            End If

            Select Case nType
                Case enumVBAScriptType.enuIndicator
                    Return VBAINDICATORID & System.IO.Path.GetFileNameWithoutExtension(sPath)
                Case enumVBAScriptType.enuSystem
                    Return VBASYSTEMID & System.IO.Path.GetFileNameWithoutExtension(sPath)
                Case enumVBAScriptType.enuStop
                    Return VBASTOPID & System.IO.Path.GetFileNameWithoutExtension(sPath)

                Case enumVBAScriptType.enuFilter
                    Return VBAFILTERID & System.IO.Path.GetFileNameWithoutExtension(sPath)
                Case enumVBAScriptType.enuMeasurement
                    Return VBAMEASUREMENTID & System.IO.Path.GetFileNameWithoutExtension(sPath)
                Case enumVBAScriptType.enuNamedFormulas, enumVBAScriptType.enuTechFormula, enumVBAScriptType.enuOmniPilot, enumVBAScriptType.enuTradePlans, enumVBAScriptType.enuSetupFunc, enumVBAScriptType.enuAlertFunc
                    Return ""
                Case enumVBAScriptType.enuFloatFunc, enumVBAScriptType.enuBoolFunc, enumVBAScriptType.enuTradeScopeFloat, enumVBAScriptType.enuTradeScopeBool, enumVBAScriptType.enuOptionTarget, enumVBAScriptType.enuColorChartsFunc, enumVBAScriptType.enuDynamicTrendFunc, enumVBAScriptType.enuDSSSignalRankFunc, enumVBAScriptType.enuDSSMarketFilterFunc
                    'Functions not addressable by progid, but addressable by name.
                    Return ""
                Case enumVBAScriptType.enuQuickIndicator
                    Return VBAQUICKINDICATORID & System.IO.Path.GetFileNameWithoutExtension(sPath)
                Case enumVBAScriptType.enuInvalid
                    'Not a script
                    Return ""
                Case enumVBAScriptType.enuAny
                    Return ""
                Case Else
                    Return ""
            End Select

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)
        End Try

    End Function

    ''' <summary>
    ''' For enuAny, gathers the .txt and .vb files at the top of every folder under VBA except Temp,
    ''' then adds the nested list projects and the Boolean and Float folders of every strategy.
    ''' Other types go to GetScriptFilesForSpecificType, which searches only global folders for
    ''' enuOmniPilot and returns Nothing for project-based types. The result is an empty array when
    ''' VBA is missing.
    ''' </summary>
    Public Shared Function GetScriptFiles(ByVal nType As enumVBAScriptType) As String()

        '***************************************************************************
        '* GetScriptFiles: Return string array of script paths
        '*
        '* Inputs:  nType, the script type
        '* Outputs: string arrar of paths (or nothing is no scripts)
        '***************************************************************************

        Dim sFilter As String = String.Empty

        Dim asReturn(), asTemp(), asProjectDirs() As String
        Dim nCount As Integer
        Dim nIndex As Integer

        Try

            If nType = enumVBAScriptType.enuAny Then
                ReDim asReturn(-1)
                If Not IO.Directory.Exists(modAppUtils.UserAppPath & VBA_DIRECTORY) Then
                    Return asReturn
                End If

                asProjectDirs = IO.Directory.GetDirectories(modAppUtils.UserAppPath & VBA_DIRECTORY)
                For nCount = 0 To asProjectDirs.Length - 1
                    If IsSamePath(asProjectDirs(nCount), modAppUtils.UserAppPath & VBA_DIRECTORY & VBA_TEMPDIRECTORY) Then Continue For
                    asTemp = GetScriptFiles(asProjectDirs(nCount), True)
                    ' Grows the result by exactly this folder's count, then copies while advancing
                    ' nIndex. For example, 3 files so far plus 2 more give an upper bound of 4.
                    ReDim Preserve asReturn(nIndex + asTemp.Length - 1)
                    For nIndex2 As Integer = 0 To asTemp.Length - 1
                        asReturn(nIndex) = asTemp(nIndex2)
                        nIndex += 1
                    Next nIndex2

                Next nCount


                asTemp = GetScriptFilesForProject(enuVBACompileProject.enuCompileAllLists, "")
                ReDim Preserve asReturn(nIndex + asTemp.Length - 1)
                Array.Copy(asTemp, 0, asReturn, nIndex, asTemp.Length)
                nIndex += asTemp.Length

                asTemp = GetScriptFilesForProject(enuVBACompileProject.enuCompileAllStrategies, "")
                ReDim Preserve asReturn(nIndex + asTemp.Length - 1)
                Array.Copy(asTemp, 0, asReturn, nIndex, asTemp.Length)
                nIndex += asTemp.Length

                ReDim Preserve asReturn(nIndex - 1)

                Return asReturn
            Else
                Return GetScriptFilesForSpecificType(nType, (nType = enumVBAScriptType.enuOmniPilot))
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)
        End Try

    End Function

    ''' <summary>
    ''' Concatenates indicator, system, stop, named formula, option target and measurement scripts
    ''' found in global folders, in that fixed order. Each ReDim grows the array by the new count
    ''' and CopyTo fills the tail. This order becomes the file order of the global project.
    ''' </summary>
    Private Shared Function GetScriptFilesGlobal() As String()

        Dim asReturn(), asTemp() As String

        ReDim asReturn(-1)

        asTemp = GetScriptFilesForSpecificType(enumVBAScriptType.enuIndicator, True)
        ReDim Preserve asReturn(asReturn.Length + asTemp.Length - 1)
        asTemp.CopyTo(asReturn, asReturn.Length - asTemp.Length)

        asTemp = GetScriptFilesForSpecificType(enumVBAScriptType.enuSystem, True)
        ReDim Preserve asReturn(asReturn.Length + asTemp.Length - 1)
        asTemp.CopyTo(asReturn, asReturn.Length - asTemp.Length)

        asTemp = GetScriptFilesForSpecificType(enumVBAScriptType.enuStop, True)
        ReDim Preserve asReturn(asReturn.Length + asTemp.Length - 1)
        asTemp.CopyTo(asReturn, asReturn.Length - asTemp.Length)

        asTemp = GetScriptFilesForSpecificType(enumVBAScriptType.enuNamedFormulas, True)
        ReDim Preserve asReturn(asReturn.Length + asTemp.Length - 1)
        asTemp.CopyTo(asReturn, asReturn.Length - asTemp.Length)


        asTemp = GetScriptFilesForSpecificType(enumVBAScriptType.enuOptionTarget, True)
        ReDim Preserve asReturn(asReturn.Length + asTemp.Length - 1)
        asTemp.CopyTo(asReturn, asReturn.Length - asTemp.Length)

        asTemp = GetScriptFilesForSpecificType(enumVBAScriptType.enuMeasurement, True)
        ReDim Preserve asReturn(asReturn.Length + asTemp.Length - 1)
        asTemp.CopyTo(asReturn, asReturn.Length - asTemp.Length)

        Return asReturn

    End Function


    ''' <summary>
    ''' Returns Nothing for enuAny and for project-based types, which callers must handle. Otherwise
    ''' it reads each top-level folder (only global ones when bGlobalOnly is set), classifies every
    ''' file with DetermineScriptType, which may read it, and keeps the files of nScriptType. The
    ''' array is sized for all files of a folder and then trimmed to the matches; no matches or no
    ''' VBA folder give an empty array.
    ''' </summary>
    Private Shared Function GetScriptFilesForSpecificType(ByVal nScriptType As enumVBAScriptType, ByVal bGlobalOnly As Boolean) As String()

        Dim asReturn(), asTemp(), asScriptDirectory() As String
        Dim nCount As Integer
        Dim nCount2 As Integer
        Dim nIndex As Integer

        If nScriptType = enumVBAScriptType.enuAny Or nScriptType = enumVBAScriptType.enuBoolFunc Or nScriptType = enumVBAScriptType.enuFloatFunc Or _
           nScriptType = enumVBAScriptType.enuTechFormula Or nScriptType = enumVBAScriptType.enuColorChartsFunc Or nScriptType = enumVBAScriptType.enuTradePlans Or _
           nScriptType = enumVBAScriptType.enuSetupFunc Or nScriptType = enumVBAScriptType.enuDynamicTrendFunc Or nScriptType = enumVBAScriptType.enuDSSSignalRankFunc Or _
           nScriptType = enumVBAScriptType.enuDSSMarketFilterFunc Then Return Nothing

        If System.IO.Directory.Exists(modAppUtils.UserAppPath & VBA_DIRECTORY) Then
            asScriptDirectory = System.IO.Directory.GetDirectories(modAppUtils.UserAppPath & VBA_DIRECTORY)
            For nCount = 0 To asScriptDirectory.Length - 1
                If bGlobalOnly AndAlso Not IsGlobalDirectory(asScriptDirectory(nCount)) Then Continue For
                asTemp = GetScriptFiles(asScriptDirectory(nCount), True)
                ReDim Preserve asReturn(nIndex + asTemp.Length - 1)
                For nCount2 = 0 To asTemp.Length - 1
                    If DetermineScriptType(asTemp(nCount2)) = nScriptType Then
                        asReturn(nIndex) = asTemp(nCount2)
                        nIndex = nIndex + 1
                    End If
                Next nCount2
            Next nCount
        End If
        ReDim Preserve asReturn(nIndex - 1)

        Return asReturn

    End Function


    ''' <summary>
    ''' Reads only the top level of the folder; .txt files come before .vb files.
    ''' </summary>
    Private Shared Function GetScriptFiles(ByVal sDirectory As String, ByVal bIncludeVBNetFiles As Boolean) As String()

        Dim asString() As String


        asString = System.IO.Directory.GetFiles(sDirectory, "*" & VBA_EXTENSION)
        If bIncludeVBNetFiles Then
            Dim asVBNETString As String() = System.IO.Directory.GetFiles(sDirectory, "*" & VBNET_EXTENSION)
            ReDim Preserve asString(asString.Length + asVBNETString.Length - 1)
            Array.Copy(asVBNETString, 0, asString, asString.Length - asVBNETString.Length, asVBNETString.Length)
        End If

        Return asString

    End Function


    Public Shared Function GetScriptFilesForProject(ByVal nCompileType As enuVBACompileProject, ByVal sProject As String) As String()

        '***************************************************************************
        '* Function: GetScriptFileForProject
        '*
        '* Purpose:   This function will return an array of all script file names, including path,
        '*            to be compiled for a project.  Files in the Temp, Strategies, or Lists directory are NOT
        '*            considered part of the script files for a project.  Those files are assigned to their own projects.
        '*
        '* Inputs:   nCompileType, the compile type.
        '*           sProject, the project name.  Note that this input is only valid when the compile type allows for multiple users.  These compile
        '*                     types now include:  strategies, trade plans, setups.
        '*
        '* Outputs:  An array of script file names, including path, to be compiled for the given project.
        '*           An empty array if the project did not corresond to a folder.
        '***************************************************************************

        Dim sFilter As String = String.Empty

        Try

            Dim sDirectory As String
            Dim asPaths(-1), asProjectDirectory() As String
            Dim nCount As Integer

            Dim asBoolFunc(-1), asFloatFunc(-1) As String

            ' enuCompileAll has no files of its own, because CompileDLLs splits it into groups.
            ' For the single-folder types below, a missing folder falls through to the final
            ' return of the empty asPaths.
            If nCompileType = enuVBACompileProject.enuCompileAll Then
                Return asPaths


            ElseIf nCompileType = enuVBACompileProject.enuCompileGlobal Then
                ' Global files come only from the global type folders, not from project folders.
                asPaths = GetScriptFilesGlobal()
                Return asPaths

            ElseIf nCompileType = enuVBACompileProject.enuCompileOuterloop Then
                asPaths = GetScriptFilesForSpecificType(enumVBAScriptType.enuOmniPilot, True)
                Return asPaths

            ElseIf nCompileType = enuVBACompileProject.enuCompileAllLists Then

                'Set up a project for each list under Lists.
                If IO.Directory.Exists(modAppUtils.UserAppPath & VBA_DIRECTORY & VBA_LISTS) Then

                    asProjectDirectory = IO.Directory.GetDirectories(modAppUtils.UserAppPath & VBA_DIRECTORY & VBA_LISTS)

                    For nCount = 0 To asProjectDirectory.Length - 1
                        ' asFloatFunc is reused here as a scratch array holding each list's files.
                        asFloatFunc = GetScriptFilesForProject(enuVBACompileProject.enuCompileLists, System.IO.Path.GetFileName(asProjectDirectory(nCount)))
                        ReDim Preserve asPaths(asPaths.Length + asFloatFunc.Length - 1)
                        Array.Copy(asFloatFunc, 0, asPaths, asPaths.Length - asFloatFunc.Length, asFloatFunc.Length)
                    Next nCount

                End If

            ElseIf nCompileType = enuVBACompileProject.enuCompileLists Then

                'There should be exactly one directory for each list
                sDirectory = modAppUtils.UserAppPath & VBA_DIRECTORY & VBA_LISTS & "\" & sProject
                If IO.Directory.Exists(sDirectory) Then
                    'All the scripts in the one directory are for a project
                    Return GetScriptFiles(sDirectory, False)
                End If

            ElseIf nCompileType = enuVBACompileProject.enuCompileColorCharts Then

                'There should be exactly one directory for each color chart
                sDirectory = modAppUtils.UserAppPath & VBA_DIRECTORY & VBA_COLORCHARTS & "\" & sProject
                If IO.Directory.Exists(sDirectory) Then
                    'All the scripts in the one directory are for a project
                    Return GetScriptFiles(sDirectory, False)
                End If

            ElseIf nCompileType = enuVBACompileProject.enuCompileTradePlans Then

                'There should be exactly one directory for each trade plan
                sDirectory = modAppUtils.UserAppPath & VBA_DIRECTORY & VBA_TRADEPLANS & "\" & sProject
                If IO.Directory.Exists(sDirectory) Then
                    'All the scripts in the one directory are for a project
                    Return GetScriptFiles(sDirectory, False)
                End If

            ElseIf nCompileType = enuVBACompileProject.enuCompileSetups Then

                'There should be exactly one directory for each setup
                sDirectory = modAppUtils.UserAppPath & VBA_DIRECTORY & VBA_SETUPS & "\" & sProject
                If IO.Directory.Exists(sDirectory) Then
                    'All the scripts in the one directory are for a project
                    Return GetScriptFiles(sDirectory, False)
                End If

            ElseIf nCompileType = enuVBACompileProject.enuCompileDynamicTrends Then

                'There should be exactly one directory for each dynamic trend
                sDirectory = modAppUtils.UserAppPath & VBA_DIRECTORY & VBA_DYNAMICTRENDS & "\" & sProject
                If IO.Directory.Exists(sDirectory) Then
                    'All the scripts in the one directory are for a project
                    Return GetScriptFiles(sDirectory, False)
                End If

            ElseIf nCompileType = enuVBACompileProject.enuCompileDSSSignalRanks Then

                'There should be exactly one directory for each signal rank
                sDirectory = modAppUtils.UserAppPath & VBA_DIRECTORY & VBA_DSSSIGNALRANKS & "\" & sProject
                If IO.Directory.Exists(sDirectory) Then
                    'All the scripts in the one directory are for a project
                    Return GetScriptFiles(sDirectory, False)
                End If

            ElseIf nCompileType = enuVBACompileProject.enuCompileDSSMarketFilters Then

                'There should be exactly one directory for each market filter
                sDirectory = modAppUtils.UserAppPath & VBA_DIRECTORY & VBA_DSSMARKETFILTERS & "\" & sProject
                If IO.Directory.Exists(sDirectory) Then
                    'All the scripts in the one directory are for a project
                    Return GetScriptFiles(sDirectory, False)
                End If

            ElseIf nCompileType = enuVBACompileProject.enuCompileOptionTargets Then

                ' Option targets ignore sProject and always read the single OptionTargets folder.
                sDirectory = modAppUtils.UserAppPath & VBA_DIRECTORY & VBA_OPTIONTARGETS
                If IO.Directory.Exists(sDirectory) Then
                    Return GetScriptFiles(sDirectory, False)
                End If

            ElseIf nCompileType = enuVBACompileProject.enuCompileTradeScopes Then

                Dim nFloatFuncCount As Integer

                sDirectory = modAppUtils.UserAppPath & VBA_DIRECTORY & VBA_TRADESCOPES & "\" & sProject
                ' Boolean scripts come first and Float scripts after them; a missing subfolder
                ' leaves its array empty.
                If IO.Directory.Exists(sDirectory & "\Boolean") Then asBoolFunc = GetScriptFiles(sDirectory & "\Boolean", False)
                If IO.Directory.Exists(sDirectory & "\Float") Then asFloatFunc = GetScriptFiles(sDirectory & "\Float", False)

                nFloatFuncCount = asBoolFunc.Length
                ReDim Preserve asBoolFunc(asBoolFunc.Length + asFloatFunc.Length - 1)
                Array.Copy(asFloatFunc, 0, asBoolFunc, nFloatFuncCount, asFloatFunc.Length)

                Return asBoolFunc

            ElseIf nCompileType = enuVBACompileProject.enuCompileUserDefined Then

                'There should be exactly one directory for each project
                sDirectory = modAppUtils.UserAppPath & VBA_DIRECTORY & "\" & sProject
                ' User-defined, alert and quick indicator projects include .vb files. List, chart,
                ' plan, setup, trend, rank, market filter, option target, trade scope and strategy
                ' projects take only .txt files.
                If IO.Directory.Exists(sDirectory) Then
                    'All the scripts in the one directory are for a project
                    Return GetScriptFiles(sDirectory, True)
                End If

                'Check for Alerts
            ElseIf nCompileType = enuVBACompileProject.enuCompileAlerts Then
                sDirectory = modAppUtils.UserAppPath & VBA_DIRECTORY & VBA_ALERTS & "\" & sProject
                If IO.Directory.Exists(sDirectory) Then
                    Return GetScriptFiles(sDirectory, True)
                End If
            ElseIf nCompileType = enuVBACompileProject.enuCompileQuickIndicators Then
                sDirectory = modAppUtils.UserAppPath & VBA_DIRECTORY & VBA_QUICKINDICATORS & "\" & sProject
                If IO.Directory.Exists(sDirectory) Then
                    Return GetScriptFiles(sDirectory, True)
                End If

            ElseIf nCompileType = enuVBACompileProject.enuCompileAllStrategies Then

                'Set up a project for each strategy under Strategies.        
                If IO.Directory.Exists(modAppUtils.UserAppPath & VBA_DIRECTORY & VBA_STRATEGIES) Then

                    asProjectDirectory = IO.Directory.GetDirectories(modAppUtils.UserAppPath & VBA_DIRECTORY & VBA_STRATEGIES)

                    For nCount = 0 To asProjectDirectory.Length - 1
                        asFloatFunc = GetScriptFilesForProject(enuVBACompileProject.enuCompileStrategies, System.IO.Path.GetFileName(asProjectDirectory(nCount)))
                        ReDim Preserve asPaths(asPaths.Length + asFloatFunc.Length - 1)
                        Array.Copy(asFloatFunc, 0, asPaths, asPaths.Length - asFloatFunc.Length, asFloatFunc.Length)
                    Next nCount
                End If

            ElseIf nCompileType = enuVBACompileProject.enuCompileStrategies Then

                'There should be two directories for each strategy:  one for floating point functions and one for boolean functions.
                sDirectory = modAppUtils.UserAppPath & VBA_DIRECTORY & VBA_STRATEGIES & "\" & sProject

                If IO.Directory.Exists(sDirectory & "\Boolean") Then asBoolFunc = GetScriptFiles(sDirectory & "\Boolean", False)
                If IO.Directory.Exists(sDirectory & "\Float") Then asFloatFunc = GetScriptFiles(sDirectory & "\Float", False)

                nCount = asBoolFunc.Length
                ReDim Preserve asBoolFunc(asBoolFunc.Length + asFloatFunc.Length - 1)
                Array.Copy(asFloatFunc, 0, asBoolFunc, nCount, asFloatFunc.Length)

                Return asBoolFunc

            ElseIf nCompileType = enuVBACompileProject.enuCompileAll Then

                'Do Nothing
                Return asPaths

            ElseIf nCompileType = enuVBACompileProject.enuCompileInvalid Then

                'Do Nothing
                Return asPaths

            Else
                Return asPaths

            End If

            Return asPaths

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)
        End Try

    End Function

    ''' <summary>
    ''' True when the folder is exactly one of the type folders built with an empty project, for
    ''' example VBA\Indicators. Some of those are the top folders of project types, so VBA\Setups
    ''' itself counts, but VBA\Setups\X does not.
    ''' </summary>
    Friend Shared Function IsGlobalDirectory(ByVal sDirectory As String) As Boolean
        Dim nScriptType As enumVBAScriptType
        Dim sProjectRoot As String

        sProjectRoot = modAppUtils.UserAppPath & VBA_DIRECTORY
        For nScriptType = enumVBAScriptType.enuIndicator To enumVBAScriptType.enuQuickIndicator
            If IsSamePath(sDirectory, sProjectRoot & GetScriptDirectory(nScriptType, "")) Then Return True
        Next nScriptType

        Return False
    End Function

    ''' <summary>
    ''' Uses the same type-folder check plus Temp, Strategies and Lists. CompileDLLs treats every
    ''' other folder under VBA as a user-defined project.
    ''' </summary>
    Private Shared Function IsReservedDirectory(ByVal sDirectory As String) As Boolean
        Dim nScriptType As enumVBAScriptType
        Dim sProjectRoot As String

        sProjectRoot = modAppUtils.UserAppPath & VBA_DIRECTORY
        For nScriptType = enumVBAScriptType.enuIndicator To enumVBAScriptType.enuQuickIndicator
            If IsSamePath(sDirectory, sProjectRoot & GetScriptDirectory(nScriptType, "")) Then Return True
        Next nScriptType
        If IsSamePath(sDirectory, modAppUtils.UserAppPath & VBA_DIRECTORY & VBA_TEMPDIRECTORY) Then Return True
        If IsSamePath(sDirectory, sProjectRoot & VBA_STRATEGIES) Then Return True
        If IsSamePath(sDirectory, sProjectRoot & VBA_LISTS) Then Return True

        Return False
    End Function

#End Region

#Region " Delete "

    ''' <summary>
    ''' Deletes strategy assemblies in sPath that no .ots strategy file refers to. It lists the .ots
    ''' files in UserAppPath\Strategies and collects the names of PREFIX&amp;AppName_Strategies*.dll
    ''' files in sPath. Each name recorded as Dll in a Strategies plus .ots-name section of the
    ''' stats file is removed from that set, and the files left lose their .dll and .pdb. Nothing
    ''' happens when the Strategies folder is missing.
    ''' </summary>
    Public Shared Sub DeleteAllVBAStrategyDLLs(ByVal sPath As String)

        Dim sFilter As String = String.Empty

        Try
            '=======
            '  Any dlls in the strategy directory but not in the stats file are deleted.
            '=======

            Dim oFileInfoDlls() As System.IO.FileInfo
            Dim oFileInfoOTS() As System.IO.FileInfo
            Dim oDirectoryInfo As System.IO.DirectoryInfo
            Dim colPDBDlls As Generic.SortedSet(Of String)
            Dim sCurrentDll As String
            Dim oFileInfoCurrentDll As System.IO.FileInfo
            Dim oFileInfoCurrentOTS As System.IO.FileInfo
            Dim sCurrentOTS As String
            Dim sCurrentDllName As String
            Dim ex As System.UnauthorizedAccessException


            colPDBDlls = New System.Collections.Generic.SortedSet(Of String)

            If Not IO.Directory.Exists(modAppUtils.UserAppPath & VBA_STRATEGIES) Then
                Exit Sub
            End If

            oDirectoryInfo = New System.IO.DirectoryInfo(modAppUtils.UserAppPath & VBA_STRATEGIES)

            oFileInfoOTS = oDirectoryInfo.GetFiles("*.ots")

            oDirectoryInfo = New System.IO.DirectoryInfo(sPath)

            'Guard against deleting dlls not created by this program
            oFileInfoDlls = oDirectoryInfo.GetFiles(PREFIX & modAppUtils.AppName & "_Strategies*.dll")

            For Each oFileInfoCurrentDll In oFileInfoDlls
                sCurrentDll = oFileInfoCurrentDll.Name
                colPDBDlls.Add(System.IO.Path.GetFileNameWithoutExtension(sCurrentDll))
            Next oFileInfoCurrentDll

            For Each oFileInfoCurrentOTS In oFileInfoOTS
                sCurrentOTS = oFileInfoCurrentOTS.Name
                sCurrentDllName = CIni.LoadStringFromIni(msStatsFile, "Strategies" & System.IO.Path.GetFileNameWithoutExtension(sCurrentOTS), "Dll", "")
                If sCurrentDllName.Length > 0 Then
                    ' The stats file stores a full path, so only the file name without extension
                    ' is compared.
                    colPDBDlls.Remove(System.IO.Path.GetFileNameWithoutExtension(sCurrentDllName))
                End If
            Next oFileInfoCurrentOTS


            ' Catch ex uses the UnauthorizedAccessException variable declared above, so only that
            ' type is swallowed here. Any other error reaches the outer handler and ends the loop.
            For Each sCurrentDll In colPDBDlls
                Try
                    System.IO.File.Delete(sPath & "\" & sCurrentDll & ".dll")
                    System.IO.File.Delete(sPath & "\" & sCurrentDll & ".pdb")
                Catch ex
                End Try
            Next sCurrentDll

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)

        End Try

    End Sub

    Public Shared Sub DeleteAllVBAFiles(ByVal sPath As String, ByVal sFilter As String, ByVal bDeletteStatsFile As Boolean)

        '***************************************************************************
        '* Procedure: DeleteAllVBAFiles
        '*
        '* Purpose: Delete all vba dlls, debug symbol files and other script cache files.
        '*
        '* Inputs: sPath, directory path
        '*         bDeletteStatsFile, if true the stats file is deleted.
        '*
        '* Only delete a dll if the file has no active processes. An access violation
        '* is ignored in case the dll is loaded in another application.
        '* Files are deleted in the order dll, pdb, txt.
        '***************************************************************************
        Dim sNativeFilter As String = String.Empty

        Try
            DeleteAllVBAFiles(sPath, sFilter, bDeletteStatsFile, Nothing)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeFilter, False)

        End Try

    End Sub

    ''' <summary>
    ''' Deletes the stats file if asked, then the dll, pdb and .txt files in sPath that match
    ''' sFilter, in that order. The in-use check applies only to dll and pdb files.
    ''' </summary>
    Public Shared Sub DeleteAllVBAFiles(ByVal sPath As String, ByVal sFilter As String, ByVal bDeletteStatsFile As Boolean, ByVal colVBCompilers As Generic.SortedList(Of String, CVBCompiler))

        '***************************************************************************
        '* Procedure: DeleteAllVBAFiles
        '*
        '* Purpose: Delete all vba dlls, debug symbol files and other script cache files.
        '*
        '* Inputs: sPath, directory path
        '*         bDeletteStatsFile, if true the stats file is deleted.
        '*         colVBCompiler, the collection of vb compilers that are in use.
        '*
        '* Outputs: none
        '***************************************************************************

        Dim sNativeFilter As String = String.Empty

        Try

            If bDeletteStatsFile AndAlso IO.File.Exists(msStatsFile) Then
                IO.File.Delete(msStatsFile)
            End If

            DeleteAllFilesWithExtension(sPath, sFilter, ".dll", colVBCompilers)
            DeleteAllFilesWithExtension(sPath, sFilter, ".pdb", colVBCompilers)
            DeleteAllFilesWithExtension(sPath, sFilter, VBA_EXTENSION, Nothing)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeFilter, False)

        End Try

    End Sub

    ''' <summary>
    ''' Deletes each file matching sFilter &amp; sExtension unless any compiler reports it in use.
    ''' Access-denied errors are ignored file by file, so a locked file does not stop the rest.
    ''' </summary>
    <DebuggerStepThrough()> _
    Private Shared Sub DeleteAllFilesWithExtension(ByVal sPath As String, ByVal sFilter As String, ByVal sExtension As String, ByVal colVBCompilers As Generic.SortedList(Of String, CVBCompiler))
        Dim nFile As Integer
        Dim oDirectoryInfo As System.IO.DirectoryInfo
        Dim oFileInfo() As System.IO.FileInfo
        Dim bDelete As Boolean
        Dim oVBCompiler As CVBCompiler
        Dim ex As System.UnauthorizedAccessException

        oDirectoryInfo = New System.IO.DirectoryInfo(sPath)

        oFileInfo = oDirectoryInfo.GetFiles(sFilter & sExtension)

        For nFile = 0 To oFileInfo.Length - 1

            ' Directory.GetFiles with a three-letter extension pattern also returns longer
            ' extensions that start with it, so the exact extension is checked again here.
            If StrComp(System.IO.Path.GetExtension(oFileInfo(nFile).FullName), sExtension, CompareMethod.Text) <> 0 Then Continue For

            bDelete = True

            If Not colVBCompilers Is Nothing Then
                For Each oVBCompiler In colVBCompilers.Values
                    If oVBCompiler.DLLInUse(oFileInfo(nFile).FullName) Then
                        bDelete = False
                    End If
                Next oVBCompiler
            End If

            Try
                If bDelete Then
                    oFileInfo(nFile).Delete()
                End If
            Catch ex
            End Try
        Next nFile

    End Sub

    ''' <summary>
    ''' naMaxIndex is a Static local in a Shared function, so one counter serves all projects in the
    ''' process and keeps rising after each name; numbers are not reused within a session. For
    ''' example, with the counter at 3 and a ...3.dll present, it tries 3, then 4, returns ...4.dll,
    ''' and the next call starts at 5. sProjectName receives sFileName with its spaces removed.
    ''' </summary>
    Public Shared Function VBATempFileName(ByVal sPath As String, ByVal sFileName As String, ByVal sExtension As String, ByRef sProjectName As String) As String

        '***************************************************************************
        '* Function:    VBATempFileName
        '*
        '* Purpose:     Generate a unique file name inside a VBA temp directory.
        '*
        '* Imports:     sPath: The VBA Temp directory
        '*              sFileName: The unique file name prefix.
        '*              sExtension: The required file extension
        '*
        '* Exports:     VBATempFileName: The new file name
        '*
        '* A sequential index makes sure older files can be removed before compile
        '* and avoids the file name becoming too long.
        '***************************************************************************

        Dim sFilter As String = String.Empty

        Try
            Dim sName As String
            Static naMaxIndex As Integer = 1


            sProjectName = Replace(sFileName, " ", "")
            If Not sPath.EndsWith("\") Then
                sPath = sPath & "\"
            End If

            '=======
            'Unique = Project name + sequential number
            '=======
            Do
                sName = sProjectName & naMaxIndex.ToString & sExtension
                naMaxIndex = naMaxIndex + 1
            Loop While IO.File.Exists(sPath & sName)

            Return sPath & sName

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)

        End Try

    End Function

    ''' <summary>
    ''' Applies the same space removal as VBATempFileName, so DeleteFilesExcept matches the names
    ''' that VBATempFileName created.
    ''' </summary>
    Private Shared Function VBATempFileNameRoot(ByVal sFileName As String) As String
        Return Replace(sFileName, " ", "")
    End Function

    ''' <summary>
    ''' Turns one script into VB.NET source through CParser.Parse. A script with a '#NATIVE comment
    ''' line is passed through unchanged with an empty line map. Otherwise the file name becomes the
    ''' function and module name, GetProcInfo supplies the declaration and return type for the
    ''' script type, and the record range is chosen to fit the type. Returns False when GetProcInfo
    ''' fails, when the parser throws, or when it reports errors; sError then holds the messages.
    ''' </summary>
    Friend Shared Function ParseScript(ByVal sScript As String, ByVal sPath As String,
                                       ByRef sCode As String, ByVal bLinkToCustom As Boolean,
                                       ByRef sError As String, ByRef colLineNumbers As Generic.SortedList(Of Integer, Integer),
                                       ByVal delGetRealName As NorraVel.CParser.DelegateTranslateFunctionName,
                                       ByVal delArgType As NorraVel.CParser.DelegateGetArgType,
                                       ByVal delVBAArgType As NorraVel.CParser.DelegateGetArgType,
                                       ByVal delIsNETConstant As NorraVel.CParser.DelegateIsNETConstant,
                                       ByVal delIsNETKeyword As NorraVel.CParser.DelegateIsKeyWord,
                                       ByVal delIsOmniLanguageKeyword As NorraVel.CParser.DelegateIsKeyWord) As Boolean

        Dim objParser As NorraVel.CParser = New NorraVel.CParser()
        Dim oStatus As NorraVel.CParseStatus = New NorraVel.CParseStatus()
        Dim sStartRec As String
        Dim sEndRec As String
        Dim sPlotVBA As String
        Dim sDecl As String = ""
        Dim sParamID As String
        Dim oReturnType As Type
        Dim bQuery As Boolean
        Dim sScriptType As String


        sParamID = ""
        sPlotVBA = ""
        sError = ""
        colLineNumbers = New Generic.SortedList(Of Integer, Integer)

        If System.Text.RegularExpressions.Regex.IsMatch(sScript, "^\s*'#NATIVE", RegexOptions.IgnoreCase Or RegexOptions.Multiline) Then
            sCode = sScript
            Return True
        End If

        sCode = ""

        sScriptType = System.IO.Path.GetFileNameWithoutExtension(sPath)
        Dim nScriptType As enumVBAScriptType = DetermineScriptType(sPath)

        ' Named formulas, list formulas and measurements are parsed with bQuery False; every other
        ' type uses True.
        bQuery = (nScriptType <> enumVBAScriptType.enuTechFormula) And (nScriptType <> enumVBAScriptType.enuNamedFormulas) And (nScriptType <> enumVBAScriptType.enuMeasurement)

        If GetProcInfo(nScriptType, sPath, sScriptType, sDecl, sParamID, oReturnType, sError, sPlotVBA) = False Then
            ' Return Nothing in a Boolean function yields False.
            Return Nothing
        End If

        'stop uses Signal records instead of bar records
        If nScriptType = enumVBAScriptType.enuStop Then
            ' Stop scripts loop over the signal's records. Boolean, setup, trend, list, signal
            ' rank and market filter scripts use StartRec to EndRec, float functions use StartRec
            ' to NumRec-1, and all other types cover every record from 0 to NumRec-1.
            sStartRec = "Signal.EntryRecord - 1"
            sEndRec = "Signal.ExitRecord + 1 - 1"
        Else
            If nScriptType = enumVBAScriptType.enuSetupFunc OrElse nScriptType = enumVBAScriptType.enuDynamicTrendFunc OrElse nScriptType = enumVBAScriptType.enuTechFormula OrElse nScriptType = enumVBAScriptType.enuDSSSignalRankFunc OrElse nScriptType = enumVBAScriptType.enuDSSMarketFilterFunc OrElse nScriptType = enumVBAScriptType.enuBoolFunc Then
                sStartRec = "StartRec"
                sEndRec = "EndRec"
            ElseIf nScriptType = enumVBAScriptType.enuFloatFunc Then
                sStartRec = "StartRec"
                sEndRec = "NumRec-1"
            Else
                sStartRec = "0"
                sEndRec = "NumRec-1"
            End If
        End If

        Try

            sCode = CParser.Parse(MODULEPREFIX & sScriptType, sPath, sScript, sStartRec, sEndRec, _
                    bLinkToCustom, sDecl, sScriptType, sParamID, sPlotVBA, bQuery, oReturnType, _
                    (sPlotVBA.Length > 0), oStatus, colLineNumbers, _
                    delGetRealName, delArgType, delVBAArgType, delIsNETConstant, delIsNETKeyword, delIsOmniLanguageKeyword)

        Catch ex As Exception
            ' A parser exception is logged together with the whole script text and turned into an
            ' error message, so ParseDLL reports it the same way as an ordinary parse error.
            Log("CParser.Parse (" & sScriptType & "): " & ex.Message)
            Log("=== Script parsed:" & vbCrLf & sScript & vbCrLf & "=== end script")
            LogError(New ApplicationException("Parsing errors: " & sScriptType, ex), Err.Number, Err.Description, True, True)
            sError = sError + TL("Internal compiler error: " & ex.Message) + vbCrLf
            Return False
        End Try

        If oStatus.bOK = False Then
            sError = oStatus.sErrorMsg
            Return Nothing
        End If

        Return True

    End Function

#End Region

#Region " Save "

    Public Shared Function GetProcInfo(ByVal nScriptType As enumVBAScriptType, ByVal sPath As String, ByVal sFileName As String, ByRef sProcDeclaration As String, ByRef sParamID As String, ByRef oReturnType As System.Type, ByRef sError As String, ByRef sPlotFlag As String) As Boolean

        Dim sFilter As String = String.Empty

        Try
            Select Case nScriptType
                Case enumVBAScriptType.enuIndicator
                    CVBAIndicator.GetProcInfo(sFileName, sProcDeclaration, sParamID, oReturnType, sPlotFlag)

                Case enumVBAScriptType.enuStop
                    CVBAStop.GetProcInfo(sFileName, sProcDeclaration, sParamID, oReturnType, sPlotFlag)

                Case enumVBAScriptType.enuSystem
                    CVBASystem.GetProcInfo(sFileName, sProcDeclaration, sParamID, oReturnType, sPlotFlag)

                Case enumVBAScriptType.enuBoolFunc, enumVBAScriptType.enuFilter
                    CVBAFuncBool.GetProcInfo(sFileName, sProcDeclaration, sParamID, oReturnType, sPlotFlag)

                Case enumVBAScriptType.enuFloatFunc
                    CVBAFuncFloat.GetProcInfo(sFileName, sProcDeclaration, sParamID, oReturnType, sPlotFlag)

                Case enumVBAScriptType.enuColorChartsFunc
                    CVBAFuncBool.GetProcInfo(sFileName, sProcDeclaration, sParamID, oReturnType, sPlotFlag)

                Case enumVBAScriptType.enuTradePlans
                    CVBAFuncBool.GetProcInfo(sFileName, sProcDeclaration, sParamID, oReturnType, sPlotFlag)

                Case enumVBAScriptType.enuSetupFunc
                    CVBAFuncBool.GetProcInfo(sFileName, sProcDeclaration, sParamID, oReturnType, sPlotFlag)

                Case enumVBAScriptType.enuDynamicTrendFunc
                    CVBAFuncFloat.GetProcInfo(sFileName, sProcDeclaration, sParamID, oReturnType, sPlotFlag)

                Case enumVBAScriptType.enuDSSSignalRankFunc
                    CVBAIndicator.GetProcInfo(sFileName, sProcDeclaration, sParamID, oReturnType, sPlotFlag)

                Case enumVBAScriptType.enuDSSMarketFilterFunc
                    CVBAIndicator.GetProcInfo(sFileName, sProcDeclaration, sParamID, oReturnType, sPlotFlag)
                Case enumVBAScriptType.enuOptionTarget
                    CVBAFuncFloat.GetProcInfo(sFileName, sProcDeclaration, sParamID, oReturnType, sPlotFlag)

                Case enumVBAScriptType.enuTradeScopeFloat
                    CVBAFuncFloat.GetProcInfo(sFileName, sProcDeclaration, sParamID, oReturnType, sPlotFlag)

                Case enumVBAScriptType.enuTradeScopeBool
                    CVBAFuncBool.GetProcInfo(sFileName, sProcDeclaration, sParamID, oReturnType, sPlotFlag)

                Case enumVBAScriptType.enuTechFormula
                    ' List formulas and measurements leave sPlotFlag untouched. ParseScript passes
                    ' an empty one, so its length test gives False for these types.
                    CVBATechnicalFormula.GetProcInfo(sFileName, sProcDeclaration, sParamID, oReturnType)

                Case enumVBAScriptType.enuAlertFunc
                    CVBAFuncBool.GetProcInfo(sFileName, sProcDeclaration, sParamID, oReturnType, sPlotFlag)
                Case enumVBAScriptType.enuQuickIndicator
                    CVBAIndicator.GetProcInfo(sFileName, sProcDeclaration, sParamID, oReturnType, sPlotFlag)

                Case enumVBAScriptType.enuMeasurement
                    CVBAMeasurement.GetProcInfo(sFileName, sProcDeclaration, sParamID, oReturnType)

                Case enumVBAScriptType.enuNamedFormulas
                    sProcDeclaration = "Public Function _NamedFormula() As Boolean()".Replace("_NamedFormula", sFileName)
                    sParamID = ""
                    oReturnType = GetType(Boolean())


                Case enumVBAScriptType.enuInvalid
                    sError = "Line 1, " + TL("Script type needs to be defined (e.g. #Indicator, #System, etc).") + vbCrLf
                    Return False

                Case enumVBAScriptType.enuOmniPilot
                    sError = "Line 1, " + TL("ParseScript: Script Type not implemented! (OmniPilot)") + vbCrLf
                    Return False

                Case Else
                    sError = "Line 1, " + TL("ParseScript: Script Type not implemented!") + vbCrLf
                    Return False

            End Select

            Return True

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)

        End Try

    End Function

    ''' <summary>
    ''' Adds .txt unless the name already contains .txt or .vb anywhere (a case-sensitive test),
    ''' creates the folder, and writes the script. With bOverwrite False an existing file is kept.
    ''' The path is returned either way; for example, enuSetupFunc with project A and name Go gives
    ''' UserAppPath\VBA\Setups\A\Go.txt.
    ''' </summary>
    Public Shared Function SaveScript(ByVal nType As enumVBAScriptType, ByVal sProject As String, ByVal sFileName As String, ByVal sScript As String, ByVal bOverwrite As Boolean) As String

        '*****************************************************************************
        '* Procedure:  SaveScript
        '* Purpose:    Save a script to the appropriate directory
        '* Imports:    filename, type, script
        '* Exports:    complete path of file written to disk
        '*****************************************************************************

        Dim sFilter As String = String.Empty

        Try

            Dim sPath As String

            If sFileName.IndexOf(VBA_EXTENSION) = -1 AndAlso sFileName.IndexOf(VBNET_EXTENSION) = -1 Then
                sFileName = sFileName & VBA_EXTENSION
            End If

            sPath = modAppUtils.UserAppPath & VBA_DIRECTORY & GetScriptDirectory(nType, sProject) & "\"
            If Not System.IO.Directory.Exists(sPath) Then IO.Directory.CreateDirectory(sPath)
            sPath &= sFileName

            If bOverwrite Then
                CFile.Save(sPath, sScript)
            Else
                If Not System.IO.File.Exists(sPath) Then CFile.Save(sPath, sScript)
            End If

            Return sPath

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)
        End Try

    End Function

    ''' <summary>
    ''' Deletes the script and its Temp copy. The result is True only when the script existed and
    ''' both deletes succeeded. A missing script, a failed delete or an empty name give False. Names
    ''' without an extension get .txt.
    ''' </summary>
    Public Shared Function DeleteScript(ByVal sFileName As String, ByVal nType As enumVBAScriptType, ByVal sProject As String) As Boolean

        '*****************************************************************************
        '* Procedure:  DeleteScript
        '*****************************************************************************

        Dim sFilter As String = String.Empty

        Try

            Dim sPath As String
            Dim sParsedPath As String
            If sFileName Is Nothing OrElse sFileName.Trim.Length = 0 Then
                Return Nothing
            End If

            If System.IO.Path.GetExtension(sFileName).Length = 0 Then
                sFileName = sFileName & VBA_EXTENSION
            End If

            sPath = modAppUtils.UserAppPath & VBA_DIRECTORY & GetScriptDirectory(nType, sProject) & "\" & sFileName
            sParsedPath = GetRightParsedFilePath(sPath)

            If System.IO.File.Exists(sPath) Then
                Try
                    System.IO.File.Delete(sPath)
                    If System.IO.File.Exists(sParsedPath) Then
                        System.IO.File.Delete(sParsedPath)
                    End If
                    Return True
                Catch ex As Exception
                    Return False
                End Try

            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)

        End Try

    End Function

    ''' <summary>
    ''' Deletes through the shared overload, then, if asked, sends VBAScriptDeleted to subscribers
    ''' in priority passes. Types without a program ID stop before any subscriber is notified.
    ''' </summary>
    Public Function DeleteScript(ByVal sFileName As String, ByVal nType As enumVBAScriptType, ByVal sProject As String, ByVal bNotifySubscribers As Boolean) As Boolean

        Dim sScriptID As String
        Dim nNotify As enumNotifyPriority
        Dim oNotify As IOTVBAScriptNotify
        Dim sFilter As String = String.Empty

        Try

            If DeleteScript(sFileName, nType, sProject) = False Then
                Return False
            End If

            If bNotifySubscribers Then
                sScriptID = GetVBAProgID(sFileName, nType)
                If sScriptID = String.Empty Then Return False

                For nNotify = enumNotifyPriority.enuHighest1 To enumNotifyPriority.enuLowest Step CType(-1, enumNotifyPriority)
                    For Each oNotify In mcolNotify.Values
                        If oNotify.VBAScriptNotifyPriority = nNotify Then
                            oNotify.VBAScriptDeleted(nType, sScriptID)
                        End If
                    Next oNotify
                Next nNotify
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)

        End Try

    End Function

    Public Shared Sub DeleteProjectScripts(ByVal nCompileType As enuVBACompileProject, ByVal sProject As String)

        'Given a compile type and project, identify the scripts and delete parsed copies where
        'the script has been deleted (not a Cancel in the Save As form).  
        'A parsed copy gets deleted when the script name part of the parsed name matches the
        'project name for the script or is a prefix to the project name.  Such parsed scripts
        'and the compiled versions of them have the name of the project embedded in the name,
        'which the VB compiler does not allow to be  changed.

        Dim sFilter As String = String.Empty

        Try

            Dim asFiles() As String
            Dim nScriptIndex As Integer
            Dim asParts() As String

            asFiles = GetScriptFilesForProject(nCompileType, sProject)

            For nScriptIndex = 0 To asFiles.Length - 1
                asParts = Split(asFiles(nScriptIndex), "\")
                ' For example, project Alpha deletes _ALPHA_Main.txt and __alpha__X.txt, compared
                ' in upper case, but not Alphabet.txt.
                If asParts(asParts.Length - 1).ToUpper.StartsWith("__" & sProject.ToUpper & "__") OrElse asParts(asParts.Length - 1).ToUpper.StartsWith("_" & sProject.ToUpper & "_") Then
                    DeleteScriptWithFullPath(asFiles(nScriptIndex))
                End If
            Next nScriptIndex

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)

        End Try

    End Sub

    ''' <summary>
    ''' Same deletion as the shared DeleteScript, but for a full path, so no type or project is
    ''' needed.
    ''' </summary>
    Public Shared Function DeleteScriptWithFullPath(ByVal sPath As String) As Boolean

        '*****************************************************************************
        '* Procedure:  DeleteScriptWithFullPath
        '*****************************************************************************

        Dim sFilter As String = String.Empty

        Try

            Dim sParsedPath As String

            If sPath Is Nothing OrElse sPath.Trim.Length = 0 Then
                Return Nothing
            End If

            sParsedPath = GetRightParsedFilePath(sPath)

            If System.IO.File.Exists(sPath) Then
                Try
                    System.IO.File.Delete(sPath)
                    If System.IO.File.Exists(sParsedPath) Then
                        System.IO.File.Delete(sParsedPath)
                    End If
                    Return True
                Catch ex As Exception
                    Return False
                End Try

            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)

        End Try

    End Function

    ''' <summary>
    ''' Maps a script path under VBA to its Temp copy by replacing the folders between \VBA and the
    ''' file name with \Temp. For example, in C:\U\VBA\Indicators\RSI.txt, \VBA\ is found at index 4
    ''' and the last backslash at 19, so the part replaced is the 11 characters \Indicators and the
    ''' result is C:\U\VBA\Temp\RSI.txt, the same path ParseDLL writes. The search for \VBA\ ignores
    ''' case and takes the first occurrence.
    ''' </summary>
    Private Shared Function GetRightParsedFilePath(ByVal sFullPath As String) As String
        'given the full path where the script is under VBA directory, return the right parsed file path
        'under VBA\Temp folder. VBA name can contains path such as C:\v6.2\vba, so need to compute
        'first path upto VBA folder, and compute the relative path with droplet remove

        Dim nLastBackSlash = sFullPath.LastIndexOf("\"c)
        Dim nFirstBackSlashLastIndex = InStr(sFullPath, "\VBA\", CompareMethod.Text) - 1
        'droplet starts right after "\VBA" in the file path
        Dim sDroplet = sFullPath.Substring(nFirstBackSlashLastIndex + VBA_DIRECTORY.Length, nLastBackSlash - nFirstBackSlashLastIndex - VBA_DIRECTORY.Length)
        'get the parsed file path by replacing droplet with Temp folder
        Return sFullPath.Replace(sDroplet, VBA_TEMPDIRECTORY)

    End Function

    ''' <summary>
    ''' Deletes every script named in the error records from the folder of the given type and
    ''' project; a Nothing array does nothing.
    ''' </summary>
    Public Shared Sub DeleteFailedScripts(ByVal aoErrMsg() As VBAErrorMsg, ByVal nType As enumVBAScriptType, ByVal sProject As String)

        Dim sFilter As String = String.Empty

        Try

            Dim nError As Integer

            If aoErrMsg Is Nothing Then Return

            For nError = 0 To aoErrMsg.Length - 1
                DeleteScript(aoErrMsg(nError).sName, nType, sProject)
            Next nError

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)

        End Try

    End Sub

    ''' <summary>
    ''' From folder in sPath, delete all files that start with sRoot (excluding extension), not sExceptRoot, and have a number following sRoot
    ''' </summary>
    ''' <param name="sPath">Path to search for files</param>
    ''' <param name="sRoot">String before number at end of file name</param>
    ''' <param name="sExceptRoot">File name Root not To delete</param>
    ''' <remarks></remarks>
    Private Sub DeleteFilesExcept(sPath As String, sRoot As String, sExceptRoot As String)
        Dim asFile As String() = System.IO.Directory.GetFiles(sPath, sRoot & "*.*", IO.SearchOption.TopDirectoryOnly)
        Dim nCount As Integer
        sExceptRoot = System.IO.Path.GetFileNameWithoutExtension(sExceptRoot)
        For nCount = 0 To asFile.Length - 1
            Dim sName As String = IO.Path.GetFileNameWithoutExtension(asFile(nCount))
            If String.Compare(sName, sExceptRoot, True) = 0 Then
                'Do not delete the file to be excluded
                Continue For
            End If
            ' Only names that are exactly the root plus a number are deleted. For example, with
            ' root tmpVBAApp_Set, tmpVBAApp_Set3.dll goes, but tmpVBAApp_Setups3.dll stays because
            ' "ups3" is not numeric. The root name itself also stays. Failed deletes are logged
            ' and skipped.
            If sRoot.Length < sName.Length AndAlso IsNumeric(sName.Substring(sRoot.Length)) Then
                Try
                    IO.File.Delete(asFile(nCount))
                Catch ex As Exception
                    Log("Failed to delete {0}: {1}.", asFile(nCount), ex.ToString)
                End Try
            End If
        Next
    End Sub

#End Region

#Region " Script fix "

    ''' <summary>
    ''' Checks a proposed script name and explains the first problem in a message box. FileNameFixup
    ''' must leave the name unchanged, and then so must ScriptNameFix. That second check refuses any
    ''' underscore, because ScriptNameFix doubles it (my_func becomes my__func), and any name
    ''' starting with a digit. After that, .NET keywords, .NET constants, the editor's function
    ''' names and keywords are refused. The constant and function checks go through goIDE, which
    ''' must be set.
    ''' </summary>
    Public Shared Function SafeVBAName(ByVal sName As String) As Boolean

        Dim sFilter As String = String.Empty

        Try

            Dim sFix As String = modAppUtils.FileNameFixup(sName)

            If sFix <> sName Then
                MsgBox(TL("'%1' is an invalid filename! Filenames cannot include the characters \/:?*""<>|", sName), MsgBoxStyle.Exclamation, TL("Invalid filename"))
                Return False
            End If

            Dim sFix2 As String = ScriptNameFix(sFix)

            If sFix <> sFix2 Then
                MsgBox(TL("'%1' is an invalid VB.Net name!\nVB.Net names can only contain letters, and numbers, and must start with a letter.", sName), MsgBoxStyle.Exclamation, TL("Invalid VB.Net name"))
                Return False
            End If

            If Editor.TextEditorControl.IsValidDotNetKeyWord(sFix2) Then
                MsgBox(TL("'%1' is a reserved .Net keyword.", sName), MsgBoxStyle.Exclamation, TL("Invalid file name"))
                Return False
            End If

            Dim oType As Type
            If modGlobals.goIDE.IsNETConstant(sFix2, oType) Then
                MsgBox(TL("'%1' is a reserved .Net keyword.", sName), MsgBoxStyle.Exclamation, TL("Invalid file name"))
                Return False
            End If

            If modGlobals.goIDE.IsOmniLanguageKeyword(sFix2) Then
                MsgBox(TL("'%1' is a reserved keyword in OmniLanguage.", sName), MsgBoxStyle.Exclamation, TL("Invalid file name"))
                Return False
            End If

            If CIDE.IsDalrizaKeyword(sFix2) Then
                MsgBox(TL("'%1' is a reserved keyword in OmniLanguage.", sName), MsgBoxStyle.Exclamation, TL("Invalid file name"))
                Return False
            End If

            'Look for improper characters
            If InStr("0123456789", sFix.Substring(0, 1), CompareMethod.Text) > 0 Then
                MsgBox(TL("'%1' is an invalid function name! Function names cannot start with a number.", sName), MsgBoxStyle.Exclamation, TL("Invalid function name"))
                Return False
            End If

            Return True

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sFilter)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFilter, False)
        End Try

    End Function

    ''' <summary>
    ''' Parses using the current culture and allows surrounding blanks, a sign and group separators.
    ''' Other text, including an empty string, throws FormatException; the INI reads in this class
    ''' pass "0" as the default for missing keys.
    ''' </summary>
    Private Shared Function ParseLong(ByVal sValue As String) As Long
        Return Long.Parse(sValue, System.Globalization.NumberStyles.AllowLeadingWhite Or System.Globalization.NumberStyles.AllowTrailingWhite Or System.Globalization.NumberStyles.AllowLeadingSign Or System.Globalization.NumberStyles.AllowThousands)
    End Function

    Private Shared Function ParseInteger(ByVal sValue As String) As Integer
        Return Integer.Parse(sValue, System.Globalization.NumberStyles.AllowLeadingWhite Or System.Globalization.NumberStyles.AllowTrailingWhite Or System.Globalization.NumberStyles.AllowLeadingSign Or System.Globalization.NumberStyles.AllowThousands)
    End Function

#End Region

#End Region

End Class
