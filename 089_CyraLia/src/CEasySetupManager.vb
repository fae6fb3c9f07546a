' Keeps a name-sorted collection of setups read from a folder of ".ez.txt" files, plus a Settings
' XML file holding the file version and the default setup choices, and writes them back. Load
' fixes the folder path, reads settings, loads the optional colour file, then builds the list from
' disk, so every other member expects Load to have run first. Edit loads a second instance from
' the same folder for the editor dialog, saves only the setups that changed, then disposes,
' reloads and recompiles the shared manager. Timeframe codes, 1-based palette colour indexes and
' colon-separated setup data strings are decoded here for drawing and tooltip callers. The
' palettes are Shared, so a Load on any instance replaces the simple palette for all of them.
Option Strict On
Option Explicit On

Imports System.IO
Imports System.Xml
Imports ZenveLor
Imports VelnoMex
Imports VTVBA110

Public Class CEasySetupManager
    Implements IEasySetupManager
    Implements IDisposable
    Implements IComparable

    ''' <summary>
    ''' Column timeframes below zero are relative to the active period and are resolved in
    ''' GetTimeframeInfoForColumn: -100 gives an offset of 0 (the active period itself), and -102
    ''' gives an offset of 2 (two periods before it).
    ''' </summary>
    Public Const CURRENT_TIMEFRAME As Integer = -100

    ''' <summary>
    ''' SaveSettings always writes this number, while LoadSettings and Load branch on the version
    ''' read from disk (0, below 2, 2 and 3), so raising it only affects files written from then on.
    ''' </summary>
    Private Const CURRENT_SETUP_FILE_VERSION As Integer = 4
    Private Const EZ_FILE_EXTENSION As String = ".txt"
    ''' <summary>
    ''' Gives ".ez.txt". The "*.ez.txt" pattern used by Load and DeleteAllSetupFiles does not match
    ''' "Settings.txt" or "Default.clr.txt", so those files survive a bulk delete and are not read
    ''' as setups.
    ''' </summary>
    Private Const EZ_SETUP_FILE_EXTENSION As String = ".ez" & EZ_FILE_EXTENSION

    ''' <summary>
    ''' After Load this always ends in a backslash, so file names are built by plain concatenation
    ''' with no separator.
    ''' </summary>
    Private msPath As String
    Private mnSetupFileVersion As Integer
    ''' <summary>
    ''' Session default: set from the global default at load and overridden by a non-empty profile
    ''' value. Only the profile stores it, and Remove and Rename keep it in step with setup names.
    ''' </summary>
    Private msDefaultSetup As String
    Private msGlobalDefaultSetup As String
    Private mbUseDefaultSetupWhenNoSignal As Boolean

    ''' <summary>
    ''' Span of column ordinals across all setups, recomputed only at the end of Load.
    ''' </summary>
    Private mnNumSquaresDefined As Integer
    ''' <summary>
    ''' Keyed by each setup's own Name with the default string comparer, so key lookups are
    ''' case-sensitive, while the default-name checks in Remove and Rename ignore case. Load
    ''' replaces the whole list.
    ''' </summary>
    Private mcolSetups As SortedList(Of String, IEasySetup)

    ''' <summary>
    ''' Seven rows of six fixed colours, exposed only through ColorPalette; GetColor and
    ''' GetColorIndex never read it.
    ''' </summary>
    Private Shared macColorPalette As Color()() = New Color()() _
    {New Color() {Color.FromArgb(255, 64, 0, 0), Color.Maroon, Color.FromArgb(255, 192, 0, 0), Color.Red, _
                  Color.FromArgb(255, 255, 128, 128), Color.FromArgb(255, 255, 192, 192)}, _
     New Color() {Color.FromArgb(255, 64, 0, 64), Color.Purple, Color.FromArgb(255, 192, 0, 192), Color.Magenta, _
                  Color.FromArgb(255, 255, 128, 255), Color.FromArgb(255, 255, 192, 255)}, _
     New Color() {Color.FromArgb(255, 128, 64, 64), Color.FromArgb(255, 128, 64, 0), Color.FromArgb(255, 192, 64, 0), _
                  Color.FromArgb(255, 255, 128, 0), Color.FromArgb(255, 255, 192, 128), Color.FromArgb(255, 255, 224, 192)}, _
     New Color() {Color.Black, Color.FromArgb(255, 64, 64, 64), Color.Gray, Color.Silver, Color.FromArgb(255, 224, 224, 224), _
                  Color.White}, _
     New Color() {Color.FromArgb(255, 64, 64, 0), Color.Olive, Color.FromArgb(255, 192, 192, 0), Color.Yellow, _
                  Color.FromArgb(255, 255, 255, 128), Color.FromArgb(255, 255, 255, 192)}, _
     New Color() {Color.Blue, Color.FromArgb(255, 128, 128, 255), Color.Teal, Color.FromArgb(255, 0, 192, 192), Color.Cyan, _
                  Color.FromArgb(255, 192, 255, 255)}, _
     New Color() {Color.FromArgb(255, 0, 64, 0), Color.Green, Color.FromArgb(255, 0, 192, 0), Color.Lime, _
                  Color.FromArgb(255, 128, 255, 128), Color.FromArgb(255, 192, 255, 192)} _
    }

    ''' <summary>
    ''' Nine colours used as the simple palette whenever no usable Default.clr.txt file exists, so
    ''' colour indexes 1 to 9 resolve against this array.
    ''' </summary>
    Private Shared macColorPaletteDefault As Color() = New Color() _
    {Color.FromArgb(255, 0, 130, 0), Color.FromArgb(255, 54, 192, 0), Color.FromArgb(255, 0, 255, 0), Color.FromArgb(255, 204, 255, 0), Color.FromArgb(255, 255, 255, 0), _
    Color.FromArgb(255, 255, 204, 0), Color.FromArgb(255, 255, 102, 0), Color.FromArgb(255, 255, 0, 0), Color.FromArgb(255, 192, 0, 0)}

    ''' <summary>
    ''' Starts as the same array as the default. LoadColorPalletes either points back to it or uses
    ''' ReDim, which builds a new array, so the default entries are never overwritten.
    ''' </summary>
    Private Shared macSimpleColorPalette As Color() = macColorPaletteDefault

    ''' <summary>
    ''' Disposes each setup and then empties the list. The manager keeps its path and defaults and
    ''' can be refilled by Load, which is how Edit reuses the shared instance.
    ''' </summary>
    Public Sub Dispose() Implements IEasySetupManager.Dispose, IDisposable.Dispose

        Dim sSource As String = String.Empty

        Dim oSetup As CEasySetup

        Try
            ' The loop variable is typed CEasySetup, so this expects every stored setup to be that
            ' class.
            For Each oSetup In Setups
                oSetup.Dispose()
            Next

            mcolSetups.Clear()

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource) = True
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub

    ''' <summary>
    ''' Gives 0 only when both managers match on the session default, the global default, the
    ''' no-signal flag, the number of setups, and each setup by name. Edit relies on this to skip
    ''' saving when nothing changed. Example: identical setups with a different session default give
    ''' a nonzero result from the first check.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo

        Dim sSource As String = String.Empty

        Dim nCompare As Integer
        Dim oSetupManager As CEasySetupManager
        Dim oPriorSetup As IEasySetup
        Dim oSetup As CEasySetup

        Try
            ' Any other kind of object ranks this instance first.
            If TypeOf obj IsNot CEasySetupManager Then Return -1
            oSetupManager = CType(obj, CEasySetupManager)

            ' String.Compare without a flag is case-sensitive here, so defaults differing only in
            ' case count as a change.
            nCompare = String.Compare(msDefaultSetup, oSetupManager.DefaultSetup)
            If nCompare <> 0 Then Return nCompare

            nCompare = String.Compare(msGlobalDefaultSetup, oSetupManager.GlobalDefaultSetup)
            If nCompare <> 0 Then Return nCompare

            nCompare = UseDefaultSetupWhenNoSignal.CompareTo(oSetupManager.UseDefaultSetupWhenNoSignal)
            If nCompare <> 0 Then Return nCompare

            ' Because names are unique keys, equal counts plus every own name being found in the
            ' other manager mean both hold exactly the same set of names.
            nCompare = Setups.Count.CompareTo(oSetupManager.Setups.Count)
            If nCompare <> 0 Then Return nCompare

            For Each oSetup In Setups
                ' A name missing from the other manager ends the comparison at once with -1,
                ' without looking at the remaining setups.
                If oSetupManager.TryGetSetup(oSetup.Name, oPriorSetup) = False Then Return -1
                nCompare = oSetup.CompareTo(oPriorSetup)
                If nCompare <> 0 Then Return nCompare
            Next

            Return 0

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource) = True
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Function

    ''' <summary>
    ''' Set only by Load. Edit loads its working copy from this folder.
    ''' </summary>
    Public ReadOnly Property Path() As String
        Get

            Dim sSource As String = String.Empty

            Try
                Return msPath

            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource) = True
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The setter only changes memory. SaveSettings later stores this value in the profile, not in
    ''' the Settings file.
    ''' </summary>
    Public Property DefaultSetup() As String Implements IEasySetupManager.DefaultSetup
        Get

            Dim sSource As String = String.Empty

            Try
                Return msDefaultSetup

            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource) = True
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
        Set(ByVal Value As String)
            msDefaultSetup = Value
        End Set
    End Property

    ''' <summary>
    ''' Changing this takes effect on disk only when SaveSettings runs, through either Save
    ''' overload.
    ''' </summary>
    Public Property GlobalDefaultSetup() As String Implements IEasySetupManager.GlobalDefaultSetup
        Get

            Dim sSource As String = String.Empty

            Try
                Return msGlobalDefaultSetup

            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource) = True
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
        Set(ByVal Value As String)
            msGlobalDefaultSetup = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored in the Settings file as the exact text of Boolean.TrueString or Boolean.FalseString.
    ''' </summary>
    Public Property UseDefaultSetupWhenNoSignal() As Boolean Implements IEasySetupManager.UseDefaultSetupWhenNoSignal
        Get

            Dim sSource As String = String.Empty

            Try
                Return mbUseDefaultSetupWhenNoSignal

            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource) = True
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            mbUseDefaultSetupWhenNoSignal = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the SortedList's read-only Values view, ordered by name, which reflects later Add
    ''' and Remove calls. Loops over it must not add or remove setups.
    ''' </summary>
    Public ReadOnly Property Setups() As IList(Of IEasySetup) Implements IEasySetupManager.Setups
        Get

            Dim sSource As String = String.Empty

            Try
                Return mcolSetups.Values

            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource) = True
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' A missing name makes the list indexer throw KeyNotFoundException, so callers that expect a
    ''' name may be absent should use TryGetSetup instead.
    ''' </summary>
    Public ReadOnly Property Setup(ByVal sName As String) As IEasySetup Implements IEasySetupManager.Setup
        Get

            Dim sSource As String = String.Empty

            Try
                Return CType(mcolSetups(sName), CEasySetup)

            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource) = True
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property NumSquaresDefined() As Integer Implements IEasySetupManager.NumSquaresDefined
        Get

            Dim sSource As String = String.Empty

            Try
                Return mnNumSquaresDefined

            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource) = True
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns the shared jagged array itself, so changing its elements affects every caller.
    ''' </summary>
    Public Shared ReadOnly Property ColorPalette() As Color()()
        Get

            Dim sSource As String = String.Empty

            Try
                Return macColorPalette

            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource) = True
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns whatever array LoadColorPalletes last installed, either the nine-colour default or
    ''' the array read from file.
    ''' </summary>
    Public Shared ReadOnly Property SimpleColorPalette() As Color()
        Get

            Dim sSource As String = String.Empty

            Try
                Return macSimpleColorPalette

            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource) = True
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' On a miss, oSetup is set to Nothing and the result is False.
    ''' </summary>
    Public Function TryGetSetup(ByVal sName As String, ByRef oSetup As IEasySetup) As Boolean Implements IEasySetupManager.TryGetSetup

        Dim sSource As String = String.Empty

        Try
            Return mcolSetups.TryGetValue(sName, oSetup)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource) = True
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Function

    ''' <summary>
    ''' The key is read from oSetup.Name at call time. SortedList.Add throws ArgumentException for a
    ''' name already present, so a setup must be renamed before it is added, as Rename does.
    ''' </summary>
    Public Sub Add(ByVal oSetup As IEasySetup)

        Dim sSource As String = String.Empty

        Try
            mcolSetups.Add(oSetup.Name, oSetup)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource) = True
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub

    ''' <summary>
    ''' Removing an absent name leaves the list unchanged. Either default that names the removed
    ''' setup, in any letter case, is blanked so it cannot point at a missing setup.
    ''' </summary>
    Public Sub Remove(ByVal sName As String)

        Dim sSource As String = String.Empty

        Try
            mcolSetups.Remove(sName)

            If String.Compare(sName, msDefaultSetup, True) = 0 Then msDefaultSetup = ""
            If String.Compare(sName, msGlobalDefaultSetup, True) = 0 Then msGlobalDefaultSetup = ""

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource) = True
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub

    ''' <summary>
    ''' Only removes the setup's file from disk; the in-memory list is untouched. Save(oPrevSetups)
    ''' calls this for setups that no longer exist in this manager.
    ''' </summary>
    Public Sub Delete(ByVal sName As String)

        Dim sSource As String = String.Empty

        Dim sFile As String

        Try
            sFile = msPath & sName & EZ_SETUP_FILE_EXTENSION
            If File.Exists(sFile) = True Then Kill(sFile)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource) = True
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub

    ''' <summary>
    ''' Nothing happens when the old name is unknown. Only memory changes here: Save(oPrevSetups)
    ''' then deletes the old file (the old name is gone from this manager) and writes the new one.
    ''' </summary>
    Public Sub Rename(ByVal sOldName As String, ByVal sNewName As String)

        Dim sSource As String = String.Empty

        Dim oSetup As IEasySetup

        Try
            If TryGetSetup(sOldName, oSetup) = False Then Exit Sub
            ' The defaults move to the new name before Remove runs, because Remove would otherwise
            ' find them still matching the old name and blank them. Example: with default "A",
            ' renaming "A" to "B" sets it to "B" first, so Remove("A") leaves it alone.
            If String.Compare(sOldName, msDefaultSetup, True) = 0 Then msDefaultSetup = sNewName
            If String.Compare(sOldName, msGlobalDefaultSetup, True) = 0 Then msGlobalDefaultSetup = sNewName
            Remove(sOldName)
            ' Must precede Add, since Add keys the list by the setup's current Name.
            CType(oSetup, CEasySetup).Rename(sNewName)
            Add(oSetup)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource) = True
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub

    Public Function Contains(ByVal sName As String) As Boolean

        Dim sSource As String = String.Empty

        Try
            Return mcolSetups.ContainsKey(sName)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource) = True
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Function

    ''' <summary>
    ''' Works on the global manager rather than this instance. It returns False when the dialog is
    ''' cancelled or nothing differs, and True only after saving, reloading and recompiling.
    ''' </summary>
    Public Function Edit() As Boolean Implements IEasySetupManager.Edit

        Dim sSource As String = String.Empty

        Dim oForm As frmEasySetupsEditor
        Dim oEasySetupManagerCopy As CEasySetupManager

        Try
            oForm = New frmEasySetupsEditor

            oEasySetupManagerCopy = New CEasySetupManager
            ' The copy is read from the files on disk, not cloned from memory, so the editor sees
            ' the state that was last saved.
            oEasySetupManagerCopy.Load(CType(goEasySetupManager, CEasySetupManager).Path)
            ' The editor gets the working copy together with the live manager.
            oForm.Initialize(oEasySetupManagerCopy, CType(goEasySetupManager, CEasySetupManager))

            If oForm.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Return False
            ' CompareTo against the live manager detects an OK with no real change, so no files
            ' are written in that case.
            If oEasySetupManagerCopy.CompareTo(goEasySetupManager) = 0 Then Return False

            ' Passing the live manager as the previous state makes Save write only new or changed
            ' setups and delete files of removed ones.
            oEasySetupManagerCopy.Save(CType(goEasySetupManager, CEasySetupManager))
            oEasySetupManagerCopy.Dispose()
            ' The live manager is emptied and refilled from the files just written, then compiled,
            ' so its in-memory state matches the disk.
            goEasySetupManager.Dispose()
            goEasySetupManager.Load(oEasySetupManagerCopy.Path)
            goEasySetupManager.Compile()

            Return True

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource) = True
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        Finally
            ' Runs on every exit path, including the early returns.
            If oForm IsNot Nothing Then oForm.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Order matters: ReplaceSetupFiles and settings come first so that a version check can purge
    ''' old files before the folder is listed. Setups are then read from disk and upgraded, and the
    ''' square span is computed last.
    ''' </summary>
    Public Sub Load(ByVal sPath As String) Implements IEasySetupManager.Load

        Dim sSource As String = String.Empty

        Dim asFiles As String()
        Dim sFile As String
        Dim oSetup As CEasySetup
        Dim sSettingsFile As String

        Try
            msPath = sPath
            ' Ensures every later path built by concatenation gets a separator.
            If msPath.EndsWith("\") = False Then msPath &= "\"

            ' A newly created folder has no Settings file, so the version stays at its prior value
            ' (0 on a fresh instance) and the following check runs against an empty folder.
            If Directory.Exists(msPath) = False Then
                Directory.CreateDirectory(msPath)

            Else
                ' Runs before the folder listing so that any files it puts in place are the ones
                ' loaded.
                ReplaceSetupFiles()

                sSettingsFile = msPath & "Settings" & EZ_FILE_EXTENSION
                If File.Exists(sSettingsFile) = True Then LoadSettings(sSettingsFile)

            End If
            ' A version of 0 means no Settings file was read or it had no SetupFileVersion
            ' attribute; every setup file is then deleted, and the list built below comes out
            ' empty.
            If mnSetupFileVersion = 0 Then DeleteAllSetupFiles()

            LoadColorPalletes()

            ' Only the folder itself is searched, so the "_Backup_" subfolder made by Save is
            ' never loaded.
            asFiles = Directory.GetFiles(msPath, "*" & EZ_SETUP_FILE_EXTENSION, SearchOption.TopDirectoryOnly)
            ' A new list replaces any earlier one, which lets Edit's Dispose-then-Load sequence
            ' start clean.
            mcolSetups = New SortedList(Of String, IEasySetup)(asFiles.Length)
            For Each sFile In asFiles
                oSetup = New CEasySetup()
                oSetup.Load(sFile)
                ' The key comes from the name the setup reports after loading, not from the file
                ' name. Two files yielding the same name make Add throw.
                mcolSetups.Add(oSetup.Name, oSetup)
            Next

            ' The upgrade changes memory only. It reaches disk on the next save, when SaveSettings
            ' also writes CURRENT_SETUP_FILE_VERSION.
            If mnSetupFileVersion = 2 Then
                ConvertSetupsVersion2to3()
                mnSetupFileVersion = 3
            End If

            mnNumSquaresDefined = CalculateNumSquaredDefined()

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource) = True
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub

    ''' <summary>
    ''' Compiles each setup, then asks the IDE object to update delegates once for all of them, so
    ''' delegates refresh only after every setup has compiled.
    ''' </summary>
    Public Sub Compile() Implements IEasySetupManager.Compile

        Dim sSource As String = String.Empty

        Dim oSetup As CEasySetup

        Try
            For Each oSetup In mcolSetups.Values
                oSetup.Compile()
            Next

            goIDE.UpdateDelegates(enuVBACompileProject.enuCompileSetups)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource) = True
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub

    ''' <summary>
    ''' Rewrites every column timeframe of -1 to CURRENT_TIMEFRAME, which GetTimeframeInfoForColumn
    ''' reads as the active period. Other values are kept.
    ''' </summary>
    Public Sub ConvertSetupsVersion2to3()

        Dim sSource As String = String.Empty

        Dim oSetup As IEasySetup
        Dim oColumn As IEasySetupColumn

        Try
            For Each oSetup In Setups
                For Each oColumn In oSetup.Columns
                    If oColumn.Timeframe = -1 Then oColumn.Timeframe = CURRENT_TIMEFRAME
                Next
            Next

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource) = True
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub

    ''' <summary>
    ''' Full save. The folder is first copied into a fresh "_Backup_" subfolder, and failures there
    ''' are only logged, so saving goes on without a backup. Then settings are written, all setup
    ''' files are deleted, and only setups whose SetupReadOnly is False are written again.
    ''' </summary>
    Public Sub Save() Implements IEasySetupManager.Save

        Dim sSource As String = String.Empty

        Dim oSetup As CEasySetup
        Dim sBackupDirectory As String

        Try
            sBackupDirectory = msPath & "_Backup_"
            If Directory.Exists(sBackupDirectory) = True Then
                Try
                    Directory.Delete(sBackupDirectory, True)
                Catch ex As Exception
                    Log("Couldn't delete the backup dir {0} - {1}.", sBackupDirectory, ex.Message)
                End Try
            End If
            Try
                CopyDirectory(msPath, True, sBackupDirectory, False, False, enuOverwriteMode.enuAlwaysOverwrite)
            Catch ex As Exception
                Log("Couldn't copy the files to the backup dir {0}->{1} - {2}.", msPath, sBackupDirectory, ex.Message)
            End Try

            SaveSettings(msPath & "Settings" & EZ_FILE_EXTENSION)
            ' Clearing every setup file first means setups no longer in the list leave no file
            ' behind.
            DeleteAllSetupFiles()
            For Each oSetup In mcolSetups.Values
                If oSetup.SetupReadOnly = False Then oSetup.Save(msPath & oSetup.Name & EZ_SETUP_FILE_EXTENSION)
            Next

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource) = True
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub

    ''' <summary>
    ''' Incremental save against a previous state. It makes the same backup and settings write as
    ''' Save(), deletes files of setups missing from this manager, and writes only setups that are
    ''' new or differ. Example: previous {A,B}, current {A',C} deletes B's file and writes A' and C.
    ''' </summary>
    Public Sub Save(ByVal oPrevSetups As CEasySetupManager)

        Dim sSource As String = String.Empty

        Dim bSetupChanged As Boolean
        Dim oSetup As CEasySetup
        Dim sBackupDirectory As String

        Try
            sBackupDirectory = msPath & "_Backup_"
            If Directory.Exists(sBackupDirectory) = True Then
                Try
                    Directory.Delete(sBackupDirectory, True)
                Catch ex As Exception
                    Log("Couldn't delete the backup dir {0} - {1}.", sBackupDirectory, ex.Message)
                End Try
            End If
            Try
                CopyDirectory(msPath, True, sBackupDirectory, False, False, enuOverwriteMode.enuAlwaysOverwrite)
            Catch ex As Exception
                Log("Couldn't copy the files to the backup dir {0}->{1} - {2}.", msPath, sBackupDirectory, ex.Message)
            End Try

            SaveSettings(msPath & "Settings" & EZ_FILE_EXTENSION)
            ' Here the loop walks the other manager's setups; Contains checks this one.
            For Each oSetup In oPrevSetups.Setups
                If Contains(oSetup.Name) = False Then Delete(oSetup.Name)
            Next
            For Each oSetup In mcolSetups.Values
                If oPrevSetups.Contains(oSetup.Name) = False Then
                    bSetupChanged = True
                Else
                    ' A setup present in both is rewritten only when its CompareTo reports a
                    ' difference.
                    bSetupChanged = (oSetup.CompareTo(oPrevSetups.Setup(oSetup.Name)) <> 0)
                End If
                If bSetupChanged = True Then oSetup.Save(msPath & oSetup.Name & EZ_SETUP_FILE_EXTENSION)
            Next

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource) = True
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub

    ''' <summary>
    ''' Encodes a timeframe as a letter prefix plus the compression. Minutes have no prefix, so 15
    ''' minutes gives "15" and daily 1 gives "D1". Any other periodicity throws
    ''' ApplicationException.
    ''' </summary>
    Public Function CodeTimeframe(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As String Implements IEasySetupManager.CodeTimeframe

        Dim sSource As String = String.Empty

        Dim sCode As String

        Try
            Select Case nPeriodicity
                Case enuPeriodicity.enuPeriodDaily : sCode = "D" & nCompression.ToString
                Case enuPeriodicity.enuPeriodWeekly : sCode = "W" & nCompression.ToString
                Case enuPeriodicity.enuPeriodMonthly : sCode = "M" & nCompression.ToString
                Case enuPeriodicity.enuPeriodMinutes : sCode = nCompression.ToString
                Case enuPeriodicity.enuPeriodPointAndFigure : sCode = "P" & nCompression.ToString
                Case enuPeriodicity.enuPeriodTicks : sCode = "T" & nCompression.ToString
                Case enuPeriodicity.enuPeriodVolume : sCode = "S" & nCompression.ToString
                Case enuPeriodicity.enuPeriodRange : sCode = "R" & nCompression.ToString
                Case enuPeriodicity.enuPeriodKagi : sCode = "E" & nCompression.ToString
                Case enuPeriodicity.enuPeriodRenko : sCode = "X" & nCompression.ToString
                Case enuPeriodicity.enuPeriodHeikinAshi : sCode = "H" & nCompression.ToString
                Case Else : Throw New ApplicationException("Tiframe not supported for easy columns.")
            End Select

            Return sCode

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource) = True
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Function

    ''' <summary>
    ''' Inverse of CodeTimeframe: the first character, upper-cased, picks the periodicity and the
    ''' rest parses as Short, so "w2" gives Weekly 2. A wholly numeric code means minutes, and
    ''' anything else returns False.
    ''' </summary>
    Public Function DecodeTimeframe(ByVal sCode As String, ByRef nPeriodicity As enuPeriodicity, ByRef nCompression As Short) As Boolean Implements IEasySetupManager.DecodeTimeframe

        Dim sSource As String = String.Empty

        Try
            Select Case Char.ToUpper(sCode.Chars(0))
                Case "D"c : nPeriodicity = enuPeriodicity.enuPeriodDaily : nCompression = Short.Parse(sCode.Substring(1))
                Case "W"c : nPeriodicity = enuPeriodicity.enuPeriodWeekly : nCompression = Short.Parse(sCode.Substring(1))
                Case "M"c : nPeriodicity = enuPeriodicity.enuPeriodMonthly : nCompression = Short.Parse(sCode.Substring(1))
                Case "P"c : nPeriodicity = enuPeriodicity.enuPeriodPointAndFigure : nCompression = Short.Parse(sCode.Substring(1))
                Case "T"c : nPeriodicity = enuPeriodicity.enuPeriodTicks : nCompression = Short.Parse(sCode.Substring(1))
                Case "S"c : nPeriodicity = enuPeriodicity.enuPeriodVolume : nCompression = Short.Parse(sCode.Substring(1))
                Case "R"c : nPeriodicity = enuPeriodicity.enuPeriodRange : nCompression = Short.Parse(sCode.Substring(1))
                Case "E"c : nPeriodicity = enuPeriodicity.enuPeriodKagi : nCompression = Short.Parse(sCode.Substring(1))
                Case "X"c : nPeriodicity = enuPeriodicity.enuPeriodRenko : nCompression = Short.Parse(sCode.Substring(1))
                Case "H"c : nPeriodicity = enuPeriodicity.enuPeriodHeikinAshi : nCompression = Short.Parse(sCode.Substring(1))
                Case Else
                    If IsNumeric(sCode) = True Then
                        nPeriodicity = enuPeriodicity.enuPeriodMinutes : nCompression = Short.Parse(sCode)
                    Else
                        Return False
                    End If
            End Select

            Return True

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource) = True
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Function

    ''' <summary>
    ''' Colour indexes are 1-based. Example: index 3 with the default palette gives ARGB
    ''' (255,0,255,0), while 0, negatives or 10 and above give Color.Black.
    ''' </summary>
    Public Function GetColor(ByVal nColorIndex As Integer) As Integer Implements IEasySetupManager.GetColor

        Dim sSource As String = String.Empty

        Dim nIndex As Integer

        Try
            nIndex = nColorIndex - 1
            If nIndex < 0 OrElse nIndex >= macSimpleColorPalette.Length Then Return Color.Black.ToArgb

            Return macSimpleColorPalette(nIndex).ToArgb

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource) = True
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Function

    ''' <summary>
    ''' Keeps only the low 24 RGB bits of GetColor's value, dropping alpha, before handing it to
    ''' CUtility.ReverseColor; an invalid index therefore starts from black.
    ''' </summary>
    Public Function GetColorGDI(ByVal nColorIndex As Integer) As Integer Implements IEasySetupManager.GetColorGDI

        Dim sSource As String = String.Empty

        Try
            Return CUtility.ReverseColor(GetColor(nColorIndex) And &HFFFFFF)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource) = True
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Function

    ''' <summary>
    ''' Inverse of GetColor: compares the full ARGB value, alpha included, and returns the first
    ''' 1-based match, or -1 when no palette entry matches.
    ''' </summary>
    Public Function GetColorIndex(ByVal nColor As Integer) As Integer Implements IEasySetupManager.GetColorIndex

        Dim sSource As String = String.Empty

        Dim nIndex As Integer

        Try
            For nIndex = 0 To macSimpleColorPalette.Length - 1
                If macSimpleColorPalette(nIndex).ToArgb = nColor Then Return nIndex + 1
            Next

            Return -1

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource) = True
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Function

    ''' <summary>
    ''' Follows setup, then column, then rule by priority; any missing link gives False and leaves
    ''' sFormula untouched.
    ''' </summary>
    Public Function GetRuleFormula(ByVal sSetupName As String, ByVal nColumn As Integer, ByVal nRulePriority As Integer, ByRef sFormula As String) As Boolean Implements IEasySetupManager.GetRuleFormula

        Dim sSource As String = String.Empty

        Dim oSetup As IEasySetup
        Dim oColumn As IEasySetupColumn
        Dim oRule As CEasySetupColorRule

        Try
            If TryGetSetup(sSetupName, oSetup) = False Then Return False
            If oSetup.TryGetColumn(nColumn, oColumn) = False Then Return False
            If CType(oColumn, CEasySetupColumn).TryGetRule(nRulePriority, oRule) = False Then Return False
            sFormula = oRule.Formula

            Return True

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource) = True
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Function

    ''' <summary>
    ''' Only the colour and current-timeframe arrays are wanted, so the other outputs are passed as
    ''' Nothing. ParseSetupData still sizes all of them, and the result is the number of squares
    ''' counted.
    ''' </summary>
    Public Function ExtractDrawInfo(ByVal nActivePeriodicity As enuPeriodicity, ByVal nActiveCompression As Integer, _
                                    ByVal sSetupData As String, ByRef anColors As Integer(), ByRef abCurrentTimeframe As Boolean()) As Integer Implements IEasySetupManager.ExtractDrawInfo

        Dim sSource As String = String.Empty

        Try
            Return ParseSetupData(nActivePeriodicity, nActiveCompression, sSetupData, Nothing, Nothing, Nothing, anColors, Nothing, Nothing, abCurrentTimeframe)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource) = True
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Function

    ''' <summary>
    ''' Builds "Name (period,formula)" for one sub-column index. An index outside the parsed count,
    ''' or a failed rule or period lookup, leaves just the setup name, and empty or unparsable data
    ''' gives "".
    ''' </summary>
    Public Function ExtractTooltipInfo(ByVal nActivePeriodicity As enuPeriodicity, ByVal nActiveCompression As Integer, _
                                       ByVal sSetupData As String, ByVal nSubColIndex As Integer) As String Implements IEasySetupManager.ExtractTooltipInfo

        Dim sSource As String = String.Empty

        Dim sSortFormula As String

        Dim nTotalSubCols As Integer
        Dim sSetupName As String

        Dim anPeriods As Short()
        Dim anPeriodicities As enuPeriodicity()
        Dim anSubCol As Integer()
        Dim anRuleIndex As Integer()

        Dim oPeriod As CPeriod
        Dim sTooltipInfo As String

        Try
            If sSetupData.Length = 0 Then Return ""

            nTotalSubCols = ParseSetupData(nActivePeriodicity, nActiveCompression, sSetupData, sSetupName, anSubCol, anRuleIndex, Nothing, anPeriodicities, anPeriods, Nothing)
            If nTotalSubCols = 0 Then Return ""

            sTooltipInfo = sSetupName
            If nSubColIndex >= 0 And nSubColIndex < nTotalSubCols Then
                ' The rule comes from the column ordinal and rule index that ParseSetupData chose
                ' for this position.
                If goEasySetupManager.GetRuleFormula(sSetupName, anSubCol(nSubColIndex), anRuleIndex(nSubColIndex), sSortFormula) = True Then
                    oPeriod = CProfile.GetPeriod(anPeriodicities(nSubColIndex), anPeriods(nSubColIndex))
                    If oPeriod IsNot Nothing Then
                        sTooltipInfo &= " (" & oPeriod.ShortDescriptionTL
                        ' A formula longer than 32 characters is cut to its first 20 plus "...".
                        ' Example: a 40-character formula shows as 23 characters.
                        If Len(sSortFormula) > 32 Then sSortFormula = Left(sSortFormula, 20) & "..."
                        sTooltipInfo &= "," & sSortFormula
                        sTooltipInfo &= ")"
                    End If
                End If
            End If

            Return sTooltipInfo

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource) = True
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Function

    ''' <summary>
    ''' Data format: fields split on ":", field 0 unused, field 1 the setup name, and each later
    ''' field one square whose sub-columns are split on "|". Output arrays are sized to the field
    ''' count, so the slot counter, which starts at field 2, can never overrun them. Example:
    ''' "x:Alpha:1/D1/s/2/3:" yields one slot with ordinal 1, Daily 1, rule 2 and colour 3.
    ''' </summary>
    Private Function ParseSetupData(ByVal nActivePeriodicity As enuPeriodicity, _
                                    ByVal nActiveCompression As Integer, _
                                    ByVal sSetupData As String, _
                                    ByRef sSetupName As String, _
                                    ByRef anSubColOrdinals As Integer(), _
                                    ByRef anRuleIndex As Integer(), _
                                    ByRef anColors As Integer(), _
                                    ByRef anPeriodicity As enuPeriodicity(), _
                                    ByRef anCompression As Short(), _
                                    ByRef abCurrentTimeframe As Boolean()) As Integer

        Dim asSetupData As String()
        Dim asSubColData As String()
        Dim nIndex As Integer
        Dim nSubColIndex As Integer
        Dim nSubColCount As Integer
        Dim nSubColOrdinal As Integer
        Dim ePeriodicity As enuPeriodicity
        Dim nCompression As Short
        Dim eColumnPeriodicity As enuPeriodicity
        Dim nColumnCompression As Short
        Dim sSort As String
        Dim nRuleIndex As Integer
        Dim nColor As Integer
        Dim anPeriodIndicies As CPeriod()
        Dim nActivePeriodIndex As Integer

        If sSetupData Is Nothing OrElse sSetupData = "" Then Return 0

        asSetupData = Split(sSetupData, ":")
        ' Needs the unused field, the name and at least one square; anything shorter counts as no
        ' data.
        If asSetupData.Length < 3 Then Return 0
        sSetupName = asSetupData(1)
        ReDim anSubColOrdinals(asSetupData.Length - 1)
        ReDim anRuleIndex(asSetupData.Length - 1)
        ReDim anColors(asSetupData.Length - 1)
        ReDim anPeriodicity(asSetupData.Length - 1)
        ReDim anCompression(asSetupData.Length - 1)
        ReDim abCurrentTimeframe(asSetupData.Length - 1)

        nSubColCount = 0
        nActivePeriodIndex = -1
        ' The active timeframe is located by its position in this period list; if no entry
        ' matches, nothing is parsed and 0 is returned.
        goGlobals.Utility.LoadPCs(anPeriodIndicies)
        For nIndex = 0 To anPeriodIndicies.Length - 1
            If anPeriodIndicies(nIndex).Periodicity = nActivePeriodicity And anPeriodIndicies(nIndex).Compression = nActiveCompression Then
                nActivePeriodIndex = nIndex
                Exit For
            End If
        Next
        If nActivePeriodIndex < 0 Then Return 0

        For nIndex = 2 To asSetupData.Length - 1
            ' -1 marks a slot for which no sub-column was accepted. An empty field skips the
            ' counter increment below, so the next square reuses this slot.
            anColors(nSubColCount) = -1
            If asSetupData(nIndex).Length = 0 Then Continue For

            '* If this column has multiple squares associated with it,
            '* then parse them until one matches the timeframe of the column
            If InStr(1, asSetupData(nIndex), "|") > 0 Then
                ' From several sub-columns, the first whose own timeframe equals the column's
                ' resolved timeframe is taken; the rest are ignored.
                asSubColData = Split(asSetupData(nIndex), "|")
                For nSubColIndex = 0 To asSubColData.Length - 1
                    If ParseSetupSubColumnData(asSubColData(nSubColIndex), nSubColOrdinal, ePeriodicity, nCompression, sSort, nRuleIndex, nColor) = True Then
                        If GetTimeframeInfoForColumn(sSetupName, nSubColOrdinal, nActivePeriodIndex, eColumnPeriodicity, nColumnCompression) = True Then
                            If ePeriodicity = eColumnPeriodicity And nCompression = nColumnCompression Then
                                anSubColOrdinals(nSubColCount) = nSubColOrdinal
                                anRuleIndex(nSubColCount) = nRuleIndex
                                anColors(nSubColCount) = goEasySetupManager.GetColorGDI(nColor)
                                anPeriodicity(nSubColCount) = ePeriodicity
                                anCompression(nSubColCount) = nCompression
                                ' The current-timeframe flag is set only when the chosen
                                ' sub-column's timeframe is also the active one.
                                If ePeriodicity = nActivePeriodicity And nCompression = nActiveCompression Then
                                    '* The timeframe is a match
                                    abCurrentTimeframe(nSubColCount) = True
                                End If
                                '* This column is defined for the specified setup.
                                '* Stop parsing the rest of the columns within the square
                                Exit For
                            End If
                        End If
                    End If
                Next

            Else
                ' A single sub-column is taken as-is, with no check against the column's resolved
                ' timeframe.
                If ParseSetupSubColumnData(asSetupData(nIndex), nSubColOrdinal, ePeriodicity, nCompression, sSort, nRuleIndex, nColor) = True Then
                    '* This column is defined for the specified setup
                    anSubColOrdinals(nSubColCount) = nSubColOrdinal
                    anRuleIndex(nSubColCount) = nRuleIndex
                    anColors(nSubColCount) = goEasySetupManager.GetColorGDI(nColor)
                    If ePeriodicity = nActivePeriodicity And nCompression = nActiveCompression Then
                        '* The timeframe is a match
                        abCurrentTimeframe(nSubColCount) = True
                    End If
                    anPeriodicity(nSubColCount) = ePeriodicity
                    anCompression(nSubColCount) = nCompression
                End If

            End If
            ' Every non-empty field takes a slot whether or not a sub-column was accepted, so slot
            ' positions stay aligned with the square order.
            nSubColCount += 1
        Next

        Return nSubColCount

    End Function

    ''' <summary>
    ''' Expects exactly five "/" fields: ordinal, timeframe code, sort, rule index and colour index.
    ''' A wrong count, an undecodable code or an empty rule or colour returns the default False,
    ''' with the outputs possibly part-filled. Example: "4/W1/asc/0/7" gives ordinal 4, Weekly 1,
    ''' "asc", rule 0, colour 7.
    ''' </summary>
    Private Function ParseSetupSubColumnData(ByVal sSubColumn As String, ByRef nSubColumnOrdinal As Integer, ByRef nPeriodicity As enuPeriodicity, ByRef nCompression As Short, ByRef sSort As String, ByRef nRuleIndex As Integer, ByRef nColor As Integer) As Boolean
        Dim asColumnData As String()

        asColumnData = Split(sSubColumn, "/")
        If asColumnData.Length = 5 Then
            nSubColumnOrdinal = Integer.Parse(asColumnData(0))
            If goEasySetupManager.DecodeTimeframe(asColumnData(1), nPeriodicity, nCompression) = False Then Exit Function
            sSort = asColumnData(2)
            If asColumnData(3) = "" Or asColumnData(4) = "" Then Exit Function
            nRuleIndex = Integer.Parse(asColumnData(3))
            nColor = Integer.Parse(asColumnData(4))
            Return True
        End If
    End Function


    ''' <summary>
    ''' Converts a column's stored timeframe into a period index. Negative values are offsets back
    ''' from the active index and others are absolute indexes; results outside goVote's period range
    ''' give False. Example: active index 5 and timeframe -102 give offset 2 and index 3.
    ''' </summary>
    Private Function GetTimeframeInfoForColumn(ByVal sSetupName As String, _
                                               ByVal nColumn As Integer, _
                                               ByVal nActiveTimeframe As Integer, _
                                               ByRef nPeriodicity As enuPeriodicity, _
                                               ByRef nCompression As Short) As Boolean

        Dim nTimeframe As Integer
        Dim oColumn As IEasySetupColumn
        Dim oSetup As IEasySetup

        If TryGetSetup(sSetupName, oSetup) = False Then Return False
        If oSetup.TryGetColumn(nColumn, oColumn) = False Then Return False
        If oColumn.Timeframe < 0 Then
            nTimeframe = nActiveTimeframe - GetRelativeTimeframe(oColumn.Timeframe)
        Else
            nTimeframe = oColumn.Timeframe
        End If
        If nTimeframe < 0 OrElse nTimeframe >= goVote.NumPeriods Then Return False
        nPeriodicity = goVote.Period(nTimeframe).Periodicity
        nCompression = goVote.Period(nTimeframe).Compression

        Return True
    End Function

    Private Function GetRelativeTimeframe(ByVal nTimeframe As Integer) As Integer
        ' Example: -100 gives 0, and -103 gives 3.
        Return CURRENT_TIMEFRAME - nTimeframe
    End Function

    Private Sub DeleteAllSetupFiles()
        Dim asFiles As String()
        asFiles = Directory.GetFiles(msPath, "*" & EZ_SETUP_FILE_EXTENSION)
        ' Kill with a wildcard raises an error when no file matches, so an empty folder is skipped
        ' here.
        If asFiles.Length = 0 Then Return
        Kill(msPath & "*" & EZ_SETUP_FILE_EXTENSION)
    End Sub

    ''' <summary>
    ''' Passes the setup folder, the setup extension and a translated message and title to
    ''' CUtility.ReplaceFiles, which decides what gets replaced.
    ''' </summary>
    Private Sub ReplaceSetupFiles()
        Dim oUtility As New CUtility

        oUtility.ReplaceFiles(msPath, "ReplacedSetupFiles", EZ_SETUP_FILE_EXTENSION, AppPath & "\\VelmeVik.otd", "INI", "SetupsVersion", _
                              TL("Dalriza has made some important improvements to the installed EZView setups:"), TL("Replaced Setups"), False)
    End Sub

    Private Sub LoadSettings(ByVal sFile As String)
        Dim oXmlDoc As New Xml.XmlDocument
        Dim oDefaults As Xml.XmlNode
        Dim oSettings As Xml.XmlNode
        Dim sSetupFileVersion As String

        ' With no resolver, the document does not resolve external resources while loading.
        oXmlDoc.XmlResolver = Nothing
        oXmlDoc.Load(sFile)
        If oXmlDoc.InnerXml.Length = 0 Then Return

        oSettings = oXmlDoc.SelectSingleNode("/Settings")
        sSetupFileVersion = GetXMLValue(oSettings, "@SetupFileVersion")
        ' A missing version attribute counts as 0, which makes Load delete all setup files.
        If sSetupFileVersion = "" Then
            mnSetupFileVersion = 0
        Else
            mnSetupFileVersion = CInt(sSetupFileVersion)
        End If

        oDefaults = oXmlDoc.SelectSingleNode("/Settings/Defaults")
        ' Files before version 2 carry no defaults, so the global default is cleared and the flag
        ' reset; the session default is left as it was.
        If mnSetupFileVersion < 2 Then
            msGlobalDefaultSetup = String.Empty
            mbUseDefaultSetupWhenNoSignal = False

        Else
            msGlobalDefaultSetup = GetXMLValue(oDefaults, "@DefaultSetup")
            ' True only when the attribute text equals Boolean.TrueString exactly, which is what
            ' SaveSettings writes.
            mbUseDefaultSetupWhenNoSignal = TIIf(GetXMLValue(oDefaults, "@UseDefaultSetupWhenNoSignal") = Boolean.TrueString, True, False)

            If mnSetupFileVersion = 3 AndAlso String.Compare(msGlobalDefaultSetup, "MTC", True) = 0 Then
                '* Since "MTC" setup was deprecated, force the global default setup to "EZ".
                msGlobalDefaultSetup = "EZ"
            End If
            '* When loading setupmanager at startup make the default setup our global default setup.
            msDefaultSetup = msGlobalDefaultSetup

            '* Check to see if the user selected their own default setup.
            If goProfileIni IsNot Nothing Then
                Dim sUserSelected As String = goProfileIni.LoadData("Global", "DefaultSetup", String.Empty)
                If Not sUserSelected = String.Empty Then msDefaultSetup = sUserSelected
            End If

        End If
    End Sub

    ''' <summary>
    ''' Writes the XML to a temporary file (for example "Settings.txttmp"), removes the old file,
    ''' closes the writer and renames the temporary file into place, then stores the session default
    ''' in the profile. Errors are logged, not rethrown.
    ''' </summary>
    Private Sub SaveSettings(ByVal sFile As String)
        Dim sTempFile As String

        sTempFile = sFile & "tmp"
        If System.IO.File.Exists(sTempFile) = True Then IO.File.Delete(sTempFile)

        ' UTF-8 is passed explicitly for the document's encoding.
        Dim oXmlWriter As New XmlTextWriter(sTempFile, System.Text.Encoding.UTF8)
        Try
            With oXmlWriter
                .WriteStartDocument()

                XMLNewLine(oXmlWriter, 0)
                .WriteStartElement("Settings")
                ' The current version is always stamped, even for data loaded from an older file.
                .WriteAttributeString("SetupFileVersion", CURRENT_SETUP_FILE_VERSION.ToString)

                XMLNewLine(oXmlWriter, 1)
                .WriteStartElement("Defaults")
                .WriteAttributeString("DefaultSetup", msGlobalDefaultSetup)
                .WriteAttributeString("UseDefaultSetupWhenNoSignal", TIIf(mbUseDefaultSetupWhenNoSignal = True, Boolean.TrueString, Boolean.FalseString))
                .WriteEndElement()

                XMLNewLine(oXmlWriter, 0)
                .WriteEndElement()

                .WriteEndDocument()
            End With
            ' FileSystem.Rename fails when the destination exists, so the old file is deleted
            ' first.
            If System.IO.File.Exists(sFile) = True Then System.IO.File.Delete(sFile)
            oXmlWriter.Close()
            ' Clearing the reference stops the Finally block from closing the writer a second
            ' time.
            oXmlWriter = Nothing
            FileSystem.Rename(sTempFile, sFile)
            ' The user's own default setup is the profile's, where LoadSettings looks for it.
            If goProfileIni IsNot Nothing Then goProfileIni.SaveData("Global", "DefaultSetup", msDefaultSetup)

        Catch ex As System.Exception
            LogError(ex, Err.Number, Err.Description, True)

        Finally
            If oXmlWriter IsNot Nothing Then oXmlWriter.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Gives the inclusive span from the smallest to the largest column ordinal across all setups.
    ''' Example: ordinals 2, 3 and 7 give 7 - 2 + 1 = 6; with no columns the sentinel stays and 0 is
    ''' returned.
    ''' </summary>
    Private Function CalculateNumSquaredDefined() As Integer
        Dim oSetup As CEasySetup
        Dim oColumn As CEasySetupColumn
        Dim nMinSquare As Integer
        Dim nMaxSquare As Integer

        nMinSquare = Integer.MaxValue
        nMaxSquare = Integer.MinValue
        For Each oSetup In Setups
            For Each oColumn In oSetup.Columns
                If oColumn.Ordinal > nMaxSquare Then nMaxSquare = oColumn.Ordinal
                If oColumn.Ordinal < nMinSquare Then nMinSquare = oColumn.Ordinal
            Next
        Next

        If nMinSquare = Integer.MaxValue Then Return 0

        Return nMaxSquare - nMinSquare + 1
    End Function

    ''' <summary>
    ''' Resets the simple palette to the default, then, if Default.clr.txt exists and is not empty,
    ''' replaces it with one colour per "Colors/Color" node. A file with no such nodes leaves an
    ''' empty palette, so every GetColor call returns black.
    ''' </summary>
    Private Sub LoadColorPalletes()

        Dim sColors As String()
        Dim sColor As String
        Dim sFile As String = msPath & "Default.clr" & EZ_FILE_EXTENSION
        Dim oColors As Xml.XmlNodeList
        Dim nIndex As Integer

        Dim oXMLDoc As New Xml.XmlDocument

        macSimpleColorPalette = macColorPaletteDefault
        If IO.File.Exists(sFile) = False Then Return
        oXMLDoc.XmlResolver = Nothing
        oXMLDoc.Load(sFile)
        If oXMLDoc.InnerXml.Length = 0 Then Exit Sub

        oColors = oXMLDoc.SelectNodes("Colors/Color")

        ReDim macSimpleColorPalette(oColors.Count - 1)

        For nIndex = 0 To oColors.Count - 1
            sColor = GetXMLValue(oColors(nIndex), "@Value")

            ' "a,r,g,b" gives four parts and "r,g,b" three with alpha 255, so "255,0,0" is opaque
            ' red; any other value is treated as a colour name.
            sColors = sColor.Split(","c)
            If sColors.Length = 4 Then
                macSimpleColorPalette(nIndex) = Color.FromArgb(Integer.Parse(sColors(0)), Integer.Parse(sColors(1)), Integer.Parse(sColors(2)), Integer.Parse(sColors(3)))
            ElseIf sColors.Length = 3 Then
                macSimpleColorPalette(nIndex) = Color.FromArgb(255, Integer.Parse(sColors(0)), Integer.Parse(sColors(1)), Integer.Parse(sColors(2)))
            Else
                macSimpleColorPalette(nIndex) = Color.FromName(sColor)
            End If
        Next

    End Sub
End Class
