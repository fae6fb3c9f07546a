' Applies downloaded update files during a batch download, in two groups: critical files (database
' definitions and file-command scripts) that need the database released while they run, and
' content files (industry groups, folders, lists, fundamental fields, fundamentals data,
' fundamentals history). Each processor asks goDBUpdates.GetFileInfo for the files of one type and
' walks the returned array. It hands each file to goDBCD or to the command parser, deletes it, and
' updates moFrm's progress and status. Between files it yields to the UI. Command scripts may only
' touch paths that resolve under gsRootPath. The content processors share moFrm's overall progress
' bar, each adding its own dOverallPercent slice to the value it finds on entry.
Option Strict Off
Option Explicit On

Imports System.IO
Imports ZenveLor
Imports ZenveLor.modMain
Imports ZenveLor.modLocalize
Imports ZenveLor.modOTError
Imports VelnoMex.modUtilityMain
Imports VelnoMex.modAppUtils
Imports System.Windows.Forms.Application
Imports VelnoMex.modUtilityWeb
Imports VTOmniVestAPI110.modOmniVestAPI
Imports VelnoMex.modUpgrade
Imports VelnoMex.modDBUtils
Imports VelnoMex.modZipFile
Imports ZenveLor.modStringsL
Imports SharpZLib = ICSharpCode.SharpZipLib
Imports ZenveLor.modLocal
Imports ZenveLor.modIO

Partial Public Class CBatchDownload

    ''' <summary>
    ''' Frees memory held for one symbol type. Unloading the one-file cache comes before
    ''' TerminateCache and ForceGC, so whatever that unload releases is already unreferenced when
    ''' collection is forced.
    ''' </summary>
    Private Sub ReleaseCacheMemory(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType)
        ' unload the one file cache if database is not used for partial batch download		
        If gbOmniScanEntitled AndAlso Not goOneHistoryFile Is Nothing AndAlso Not goDBCD.IsDatabaseSetForPartialBatchDownload(sCountry, nSymbolType) Then goOneHistoryFile.Unload()

        ' Runs whether or not the one-file cache was unloaded above.
        TerminateCache(nSymbolType)
        ' release all memory
        ForceGC()
    End Sub
	
    ''' <summary>
    ''' Applies critical updates for one country and symbol type. The database is released only when
    ''' there is work to do, and it is reacquired even if an update throws.
    ''' </summary>
    Private Sub ProcessCriticalUpdates(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType)

        ' These two calls are used only as presence tests: the Nothing array and 0 count mean no
        ' file list is kept here, and the processing methods fetch their own lists later.
        Dim bDBDefn As Boolean = goDBUpdates.GetFileInfo(enuFileType.enuDatabaseUpdate, sCountry, nSymbolType, #1/1/1970#, False, Nothing, 0)
        Dim bCmds As Boolean = goDBUpdates.GetFileInfo(enuFileType.enuFileCommands, sCountry, nSymbolType, #1/1/1970#, False, Nothing, 0)
        ' Both flags are already computed, so Or versus OrElse makes no difference here. With
        ' neither file type present, the database stays open and nothing else runs.
        If (Not (bDBDefn Or bCmds)) Then Exit Sub

        ' unload the database 
        ReleaseDatabase(sCountry, nSymbolType, True)
        ' There is no Catch, so an exception from either update still propagates. The Finally
        ' block re-enables cancel and reopens the database first, leaving the form and database
        ' usable.
        Try
            ' disable cancel
            moFrm.SetCancelable(False)

            ' Definition updates run before command files, so any command sees the updated
            ' database definition.
            If bDBDefn Then
                UpdateDBDefinition(nSymbolType)
            End If
            If bCmds Then
                ProcessFileCommands(sCountry, nSymbolType)
            End If
        Finally
            moFrm.SetCancelable(True)

            ' open database that was previously unloaded
            AcquireDatabase(sCountry, nSymbolType, True)
        End Try
    End Sub
	
	''' <summary>
	''' Applies each database-definition update file through goDBCD and then deletes it. The list is
	''' requested under the country code "US" whatever country the caller is processing.
	''' </summary>
	Private Sub UpdateDBDefinition(ByVal nSymbolType As enuSymbolType)

        Dim lStart As Long
        Dim lIndex, lCount As Integer
        Dim oFiles() As TypeFileInfo
        Dim sSymbolType As String
        Dim lTime As Date = Date.Now
        lStart = lTime.Ticks
        sSymbolType = SymbolTypeDisplayName(nSymbolType)

        ' log the event
        HistUpdateStatusNotify(0, TL("%1: Updating Database Definition...", sSymbolType))
        Log("{0}: Updating Database Definition...", sSymbolType)

        ' get only one file, applicable to all users
        goDBUpdates.GetFileInfo(enuFileType.enuDatabaseUpdate, "US", nSymbolType, #1/1/1970#, False, oFiles, lCount)

        ' process all database update files
        For lIndex = 0 To lCount - 1
            Log("{0}: Updating Database Definition ({1})...", sSymbolType, oFiles(lIndex).sFileName)
            moFrm.SetStatusMessageMinor(TL("Updating Database Definition  %1...", oFiles(lIndex).dFileDate.ToShortDateString()))

            ' The delete below runs only after this call returns normally. A file whose update
            ' throws is left on disk, and the exception stops the loop.
            Call goDBCD.UpdateDatabaseDefinition("US", nSymbolType, oFiles(lIndex).sFileName)

            File.Delete(oFiles(lIndex).sFileName)
            ' The short sleep plus DoEvents lets the form repaint and handle input between files.
            Threading.Thread.Sleep(5)
            DoEvents()
        Next

        ' lStart holds Date.Now ticks taken on entry, which TraceTiming uses for the elapsed time.
        TraceTiming(lStart, String.Format(TL("Updating Database for %1 files took ", lCount)))
    End Sub
	
    ''' <summary>
    ''' Runs every command file found for this country and symbol type, deleting each one once its
    ''' commands have been processed without an exception.
    ''' </summary>
    Private Sub ProcessFileCommands(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType)
        Dim lStart As Long
        Dim lIndex, lCount As Integer
        Dim oFiles() As TypeFileInfo
        Dim sSymbolType As String
        Dim lTime As Date = Date.Now
        lStart = lTime.Ticks
        sSymbolType = SymbolTypeDisplayName(nSymbolType)

        ' log the event
        HistUpdateStatusNotify(0, TL("%1: Processing File Commands...", sSymbolType))
        Log("{0}: Processing File Commands...", sSymbolType)

        ' get file info for commands file
        goDBUpdates.GetFileInfo(enuFileType.enuFileCommands, sCountry, nSymbolType, #1/1/1970#, False, oFiles, lCount)

        ' process all command files
        For lIndex = 0 To lCount - 1
            Log("{0}: Processing File Commands ({1})...", sSymbolType, oFiles(lIndex).sFileName)
            moFrm.SetStatusMessageMinor(TL("Processing Commands %1...", oFiles(lIndex).dFileDate.ToShortDateString()))

            ' If the script throws (empty file, unsupported version, unhandled command error), the
            ' delete below is skipped and the loop ends, so the file stays on disk.
            Call ProcessFileCommandsFile(sCountry, nSymbolType, oFiles(lIndex).sFileName)
            File.Delete(oFiles(lIndex).sFileName)

            Threading.Thread.Sleep(5)
            DoEvents()
        Next

        TraceTiming(lStart, String.Format(TL("Processing File Commands for %1 files took ", lCount)))
    End Sub

    ''' <summary>
    ''' Expects a header line of the form name=version, followed by one command per line. Text after
    ''' the first '=' must parse as a Version, or the Version constructor throws. A script is
    ''' rejected when its version is higher than moVersionFCM: for example, with moVersionFCM at
    ''' 1.3, a header "Version=1.2" or "Version=1.3" is accepted, but "Version=2.0" throws. Blank or
    ''' whitespace-only lines are skipped.
    ''' </summary>
    Private Sub ProcessFileCommandsFile(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, ByVal sCmdFile As String)
        Dim sCmds As StreamReader
        Dim sLine As String
        Dim vParts() As String

        ' The True argument lets the reader pick the encoding from a byte-order mark if the file
        ' has one.
        sCmds = New StreamReader(sCmdFile, True)
        Try

            sLine = sCmds.ReadLine()
            If sLine Is Nothing Then Throw New ApplicationException(TL("Empty SQL commands file."))

            vParts = sLine.Split("=".ToCharArray())
            If New Version(vParts(1)).CompareTo(moVersionFCM) > 0 Then Throw New ApplicationException(TL("Invalid version. SQL commands file not processed."))

            Do
                sLine = sCmds.ReadLine
                If sLine Is Nothing Then Exit Do

                If sLine.Trim.Length > 0 Then
                    Call ProcessFileCommand(sCountry, nSymbolType, sLine)
                End If
            Loop

        Finally
            ' The reader is closed even when the header check or a command throws, so the file is
            ' not held open when the caller tries to delete it.
            sCmds.Close()
        End Try


    End Sub

    ''' <summary>
    ''' Splits the line on single spaces and matches the first token case-insensitively. Only the
    ''' second token is used as an argument, so a path containing a space is cut at that space. For
    ''' example, "delete Cache\*.tmp" yields DELETE with "Cache\*.tmp". Unknown verbs are logged and
    ''' skipped rather than failing the script.
    ''' </summary>
    Private Sub ProcessFileCommand(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, ByVal sCommand As String)
        Dim vParts() As String

        Log("Processing File Command: {0}", sCommand)
        vParts = sCommand.Split(" ".ToCharArray)

        Select Case vParts(0).ToUpper
            Case "DELETE"
                Call ProcessDeleteCommand(vParts(1))

            ' A bare COMPACT compacts the database goDBCD holds for this country and symbol type;
            ' COMPACT with an argument compacts the named file relative to gsRootPath.
            Case "COMPACT"
                If vParts.Length = 1 Then
                    ProcessCompactCommand(sCountry, nSymbolType)
                Else
                    Call ProcessCompactCommand(vParts(1))
                End If

            Case Else
                Log("File Command not supported: {0}", sCommand)
        End Select

    End Sub
	
	''' <summary>
	''' Deletes files matching a pattern relative to gsRootPath. The directory part must resolve
	''' under the root, and the file-name part is passed to GetFiles as a search pattern, so
	''' wildcards can match several files. For example, "Cache\*.idx" searches root\Cache for
	''' "*.idx". A failed delete is logged and the remaining matches are still tried.
	''' </summary>
	Private Sub ProcessDeleteCommand(ByVal sFileToDelete As String)
        Dim sDir As String
        Dim sFile As String
        Dim oDir As System.IO.DirectoryInfo
        Dim vFiles() As System.IO.FileInfo
        Dim lIndex As Integer

        sDir = System.IO.Path.GetDirectoryName(gsRootPath & "\" & sFileToDelete)
        ' The trailing "\" lets a directory equal to the root pass the prefix test, because sRoot
        ' also ends with "\".
        If Not IsUnderRootPath(sDir & "\") Then
            Log("ProcessDeleteCommand: path outside root folder - {0}", sFileToDelete)
            Exit Sub
        End If
        oDir = New System.IO.DirectoryInfo(sDir)
        ' A missing directory is treated as nothing to delete, with no log entry.
        If Not oDir.Exists Then Exit Sub

        sFile = System.IO.Path.GetFileName(sFileToDelete)

        vFiles = oDir.GetFiles(sFile)
        For lIndex = 0 To vFiles.Length - 1
            Try
                File.Delete(vFiles(lIndex).FullName)

            Catch ex As Exception
                LogError(ex, Err.Number, Err.Description, True)

            End Try
        Next

    End Sub
	
	''' <summary>
	''' Compacts a database file named relative to gsRootPath, but only when it resolves under the
	''' root and exists. Each failure is logged instead of thrown, so the remaining commands in the
	''' script still run.
	''' </summary>
	Private Sub ProcessCompactCommand(ByVal sDatabase As String)
        Dim sFullname As String


        sFullname = gsRootPath & "\" & sDatabase

        Try
            If Not IsUnderRootPath(sFullname) Then
                Log("ProcessCompactCommand: path outside root folder - {0}", sFullname)
            ElseIf File.Exists(sFullname) Then
                DBCompact(sFullname)
            Else
                Log("ProcessCompactCommand: database not found - {0}", sFullname)
            End If

        Catch ex As Exception
            LogError(ex, Err.Number, Err.Description, True)

        End Try

    End Sub
	
	''' <summary>
	''' Both paths go through GetFullPath before comparison, so ".." segments are resolved first;
	''' "..\Other" from the root therefore fails. The root always ends with "\", so with root
	''' "C:\App\" a path "C:\AppData\x" does not match. The comparison ignores case.
	''' </summary>
	Private Function IsUnderRootPath(ByVal sPath As String) As Boolean
        Dim sRoot As String = System.IO.Path.GetFullPath(gsRootPath & "\")
        Dim sFull As String = System.IO.Path.GetFullPath(sPath)
        Return sFull.StartsWith(sRoot, StringComparison.OrdinalIgnoreCase)
    End Function

	''' <summary>
	''' Errors from compacting are logged and swallowed, so the script continues.
	''' </summary>
	Private Sub ProcessCompactCommand(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType)
		Try
			goDBCD.CompactDatabase(sCountry, nSymbolType)

		Catch ex As Exception
			LogError(ex, Err.Number, Err.Description, True)

		End Try
	End Sub
	
	''' <summary>
	''' Applies every industry-group file, using the loop pattern shared by the content updaters
	''' below. The overall bar's value on entry is the base, and dOverallPercent is this step's
	''' slice of it. Progress for file lIndex is reported after that file is applied, as a fraction
	''' lIndex/lCount, so it trails by one file until the final set after the loop. For example,
	''' with base 40, slice 10 and 4 files, the overall bar shows 40, 42, 45, 48 (CInt rounds 2.5 to
	''' 2 and 7.5 to 8) and then 50. With no files the loop and its divisions are skipped, the bar
	''' moves straight to base plus slice, and the result is False.
	''' </summary>
	Private Function UpdateIndustryGroupInfo(ByVal nSymbolType As enuSymbolType, ByVal dOverallPercent As Double) As Boolean
		Dim lStart As Long
		Dim lIndex, lCount, lProgressOverall As Integer
		Dim oFiles() As TypeFileInfo
        Dim sSymbolType As String

        sSymbolType = SymbolTypeDisplayName(nSymbolType)

        ' log the event
        HistUpdateStatusNotify(0, TL("%1: Updating Industry Group Info...", sSymbolType))
		Log("{0}: Updating Industry Group Info ...", sSymbolType)

        ' reset the file progress bar
        moFrm.SetProgressFile(0)
		
		lStart = Date.Now.Ticks
		
		' get only one file, applicable to all users
		goDBUpdates.GetFileInfo(enuFileType.enuFunIndustryGroup, "US", nSymbolType, #1/1/1970#, False, oFiles, lCount)

        ' get overall progress: update may be split into batches
        lProgressOverall = moFrm.ProgressOverall

        ' process files
        For lIndex = 0 To lCount - 1
            ' Cancellation is checked before each file, so a file that has been applied is also
            ' deleted before a cancel can take effect.
            CheckHistUpdateCanceled()

            TraceInfo("{0}: Processing Industry Group updates ({1})...", sSymbolType, oFiles(lIndex).sFileName)
            moFrm.SetStatusMessageMinor(TL("%1: Processing Industry Group updates for %2...", sSymbolType, oFiles(lIndex).dFileDate.ToShortDateString()))
			
			Call goDBCD.UpdateIndustryGroupInfo("US", nSymbolType, oFiles(lIndex).sFileName)
            File.Delete(oFiles(lIndex).sFileName)

            ' report the overall file progress
            moFrm.SetProgressFile(CInt(100 * lIndex / lCount))

            ' report the overall progress
            moFrm.SetProgressOverall(lProgressOverall + CInt(dOverallPercent * lIndex / lCount))

            ' allow UI thread 
			If Not moUpdateHistThread Is Nothing Then moUpdateHistThread.Sleep(5)
			' moUpdateHistThread may be Nothing; DoEvents still runs, so the UI is serviced either
			' way.
			DoEvents()
		Next 
		
		TraceTiming(lStart, String.Format("Updating Industry Groups for {0} files took ", lCount))

        ' report the overall progress
        moFrm.SetProgressOverall(lProgressOverall + CInt(dOverallPercent))

        HistUpdateStatusNotify(0, TL("%1: Update Industry Groups completed.", sSymbolType))

        ' True means at least one file was listed and applied, not that the data changed.
        Return (lCount > 0)

	End Function
	
	''' <summary>
	''' Same loop and progress handling as UpdateIndustryGroupInfo for folder files, but it reports
	''' nothing back to the caller.
	''' </summary>
	Private Sub UpdateFoldersInfo(ByVal nSymbolType As enuSymbolType, ByVal dOverallPercent As Double)
		Dim lStart As Long
		Dim lIndex, lCount, lProgressOverall As Integer
		Dim oFiles() As TypeFileInfo
        Dim sSymbolType As String

        sSymbolType = SymbolTypeDisplayName(nSymbolType)

        ' log the event
        HistUpdateStatusNotify(0, TL("%1: Updating Folders ...", sSymbolType))

        ' reset the file progress bar
        moFrm.SetProgressFile(0)
		
		lStart = Date.Now.Ticks
		
		' get only one file, applicable to all users
		goDBUpdates.GetFileInfo(enuFileType.enuFunFolders, "US", nSymbolType, #1/1/1970#, False, oFiles, lCount)
		
        ' get overall progress: update may be split into batches
        lProgressOverall = moFrm.ProgressOverall

        ' process files
        For lIndex = 0 To lCount - 1
            CheckHistUpdateCanceled()

            Log("{0}: Processing Folders updates ({1})...", sSymbolType, oFiles(lIndex).sFileName)
            moFrm.SetStatusMessageMinor(TL("%1: Processing Folders updates for  %2...", sSymbolType, oFiles(lIndex).dFileDate.ToShortDateString()))
			
			Call goDBCD.UpdateFoldersInfo("US", nSymbolType, oFiles(lIndex).sFileName)
            File.Delete(oFiles(lIndex).sFileName)

            ' report the overall file progress
            moFrm.SetProgressFile(CInt(100 * lIndex / lCount))

            ' report the overall progress
            moFrm.SetProgressOverall(lProgressOverall + CInt(dOverallPercent * lIndex / lCount))

            ' allow UI thread 
			If Not moUpdateHistThread Is Nothing Then moUpdateHistThread.Sleep(5)
			DoEvents()
		Next 
		
		TraceTiming(lStart, TL("Updating Folders for {%1} files took ", lCount))

        ' report the overall progress
        moFrm.SetProgressOverall(lProgressOverall + CInt(dOverallPercent))

        HistUpdateStatusNotify(0, TL("%1: Update Folders completed.", sSymbolType))
    End Sub

    ''' <summary>
    ''' Same pattern for list files; returns True when any list file was found.
    ''' </summary>
    Private Function UpdateListsInfo(ByVal nSymbolType As enuSymbolType, ByVal dOverallPercent As Double) As Boolean
        Dim lStart As Long
        Dim lIndex, lCount, lProgressOverall As Integer
        Dim oFiles() As TypeFileInfo
        Dim sSymbolType As String

        sSymbolType = SymbolTypeDisplayName(nSymbolType)

        ' log the event
        HistUpdateStatusNotify(0, TL("%1: Updating Lists ...", sSymbolType))

        ' reset the file progress bar
        moFrm.SetProgressFile(0)

        lStart = Date.Now.Ticks

        ' get only one file, applicable to all users
        goDBUpdates.GetFileInfo(enuFileType.enuFunLists, "US", nSymbolType, #1/1/1970#, False, oFiles, lCount)

        ' get overall progress: update may be split into batches
        lProgressOverall = moFrm.ProgressOverall

        ' process files
        For lIndex = 0 To lCount - 1
            CheckHistUpdateCanceled()

            Log("{0}: Processing Lists updates ({1})...", sSymbolType, oFiles(lIndex).sFileName)
            moFrm.SetStatusMessageMinor(TL("%1: Processing Lists updates for  %2...", sSymbolType, oFiles(lIndex).dFileDate.ToShortDateString()))

            Call goDBCD.UpdateListsInfo("US", nSymbolType, oFiles(lIndex).sFileName)
            File.Delete(oFiles(lIndex).sFileName)

            ' report the overall file progress
            moFrm.SetProgressFile(CInt(100 * lIndex / lCount))

            ' report the overall progress
            moFrm.SetProgressOverall(lProgressOverall + CInt(dOverallPercent * lIndex / lCount))

            ' allow UI thread 
            If Not moUpdateHistThread Is Nothing Then moUpdateHistThread.Sleep(5)
            DoEvents()
        Next

        TraceTiming(lStart, TL("Updating Lists for {%1} files took ", lCount))

        ' report the overall progress
        moFrm.SetProgressOverall(lProgressOverall + CInt(dOverallPercent))

        HistUpdateStatusNotify(0, TL("%1: Update Lists completed.", sSymbolType))

        Return (lCount > 0)
    End Function

    ''' <summary>
    ''' Same pattern for fundamental-field definition files; returns True when any were found.
    ''' </summary>
    Private Function UpdateFundamentalCriteriaInfo(ByVal nSymbolType As enuSymbolType, ByVal dOverallPercent As Double) As Boolean
        Dim lStart As Long
        Dim lIndex, lCount, lProgressOverall As Integer
        Dim oFiles() As TypeFileInfo
        Dim sSymbolType As String

        sSymbolType = SymbolTypeDisplayName(nSymbolType)

        ' log the event
        HistUpdateStatusNotify(0, TL("%1: Updating Fundamental Fields...", sSymbolType))
        Log("{0}: Updating Fundamental Fields...", sSymbolType)

        ' reset the file progress bar
        moFrm.SetProgressFile(0)

        lStart = Date.Now.Ticks

        ' get only one file, applicable to all users
        goDBUpdates.GetFileInfo(enuFileType.enuFunCriteria, "US", nSymbolType, #1/1/1970#, False, oFiles, lCount)

        ' get overall progress: update may be split into batches
        lProgressOverall = moFrm.ProgressOverall

        ' process files
        For lIndex = 0 To lCount - 1
            CheckHistUpdateCanceled()

            TraceInfo("{0}: Updating Fundamental Fields ({1})...", sSymbolType, oFiles(lIndex).sFileName)
            moFrm.SetStatusMessageMinor(TL("%1: Processing Fundamental Fields updates for  %2...", sSymbolType, oFiles(lIndex).dFileDate.ToShortDateString()))

            Call goDBCD.UpdateFundamentalCriteriaInformation("US", nSymbolType, oFiles(lIndex).sFileName)
            File.Delete(oFiles(lIndex).sFileName)

            ' report the overall file progress
            moFrm.SetProgressFile(CInt(100 * lIndex / lCount))

            ' report the overall progress
            moFrm.SetProgressOverall(lProgressOverall + CInt(dOverallPercent * lIndex / lCount))

            ' allow UI thread 
            If Not moUpdateHistThread Is Nothing Then moUpdateHistThread.Sleep(5)
            DoEvents()
        Next

        TraceTiming(lStart, String.Format("Updating Fundamental Fields for {0} files took ", lCount))

        ' report the overall progress
        moFrm.SetProgressOverall(lProgressOverall + CInt(dOverallPercent))

        HistUpdateStatusNotify(0, TL("%1: Update Fundamental Fields completed.", sSymbolType))

        Return (lCount > 0)
    End Function

    ''' <summary>
    ''' Only the entry at index lCount - 1 is applied, and every earlier entry is deleted unapplied.
    ''' For example, with three files, indexes 0 and 1 are logged as old and deleted, and index 2 is
    ''' applied and deleted. Progress and the return value still count all listed files.
    ''' </summary>
    Private Function UpdateFundamentalInfo(ByVal nSymbolType As enuSymbolType, ByVal dOverallPercent As Double) As Boolean
        Dim lStart As Long
        Dim lIndex, lCount, lProgressOverall As Integer
        Dim oFiles() As TypeFileInfo
        Dim sSymbolType As String

        sSymbolType = SymbolTypeDisplayName(nSymbolType)

        ' log the event
        HistUpdateStatusNotify(0, TL("%1: Updating Fundamental Data ...", sSymbolType))
        Log("{0}: Updating Fundamentals Data...", sSymbolType)

        ' reset the file progress bar
        moFrm.SetProgressFile(0)

        lStart = Date.Now.Ticks

        ' get only one file, applicable to all users
        goDBUpdates.GetFileInfo(enuFileType.enuFundamental, "US", nSymbolType, #1/1/1970#, False, oFiles, lCount)

        ' get overall progress: update may be split into batches
        lProgressOverall = moFrm.ProgressOverall

        ' process files
        For lIndex = 0 To lCount - 1
            CheckHistUpdateCanceled()

            ' Only process the newest fundamentals file available
            If lIndex = lCount - 1 Then
                TraceInfo("{0}: Processing Fundamentals Data ({1})...", sSymbolType, oFiles(lIndex).sFileName)
                moFrm.SetStatusMessageMinor(TL("%1: Processing fundamentals updates for  %2...", sSymbolType, oFiles(lIndex).dFileDate.ToShortDateString()))

                Call goDBCD.UpdateFundamentalInformation("US", nSymbolType, oFiles(lIndex).sFileName)
                ' A second cancel check after the potentially long apply, placed before the file
                ' is deleted.
                CheckHistUpdateCanceled()
            Else
                TraceInfo("{0}: Found Old Fundamentals Data file ({1}). File not processed.", sSymbolType, oFiles(lIndex).sFileName)
            End If

            File.Delete(oFiles(lIndex).sFileName)

            ' report the overall file progress
            moFrm.SetProgressFile(CInt(100 * lIndex / lCount))

            ' report the overall progress
            moFrm.SetProgressOverall(lProgressOverall + CInt(dOverallPercent * lIndex / lCount))

            ' allow UI thread 
            If Not moUpdateHistThread Is Nothing Then moUpdateHistThread.Sleep(5)
            DoEvents()
        Next

        TraceTiming(lStart, String.Format("Updating Fundamental Data {0} files took ", lCount))

        ' report the overall progress
        moFrm.SetProgressOverall(lProgressOverall + CInt(dOverallPercent))

        HistUpdateStatusNotify(0, TL("%1: Update Fundamental Data completed.", sSymbolType))

        Return (lCount > 0)
    End Function

    ''' <summary>
    ''' Applies every fundamentals-history file through the generic data updater. The fundamentals
    ''' cache held by goOmniScans is cleared once, and only when at least one file exists, so its
    ''' entries are not left over from the data the new history replaces.
    ''' </summary>
    Private Function UpdateFundamentalHistory(ByVal nSymbolType As enuSymbolType, ByVal dOverallPercent As Double) As Boolean
        Dim lStart As Long
        Dim lIndex, lCount As Integer
        Dim lProgressOverall As Integer
        Dim oFiles() As TypeFileInfo
        Dim sSymbolType As String

        sSymbolType = SymbolTypeDisplayName(nSymbolType)

        ' log the event
        HistUpdateStatusNotify(0, TL("%1: Updating Fundamentals History...", sSymbolType))
        Log("{0}: Updating Fundamentals History...", sSymbolType)

        ' reset the file progress bar
        moFrm.SetProgressFile(0)

        lStart = Date.Now.Ticks

        ' get only one file, applicable to all users
        goDBUpdates.GetFileInfo(enuFileType.enuFundamentalsHistory, "US", nSymbolType, #1/1/1970#, False, oFiles, lCount)

        ' get overall progress: update may be split into batches
        lProgressOverall = moFrm.ProgressOverall

        ' Reset the cache  
        If lCount > 0 Then
            ' The cast requires goOmniScans to be a COmniScans at run time; any other type throws
            ' InvalidCastException here, before any file is processed.
            CType(goOmniScans, COmniScans).ResetFundamentalsCache()
        End If

        ' process all fundamentals files
        For lIndex = 0 To lCount - 1
            CheckHistUpdateCanceled()

            TraceInfo("{0}: Processing Fundamentals History ({1})...", sSymbolType, oFiles(lIndex).sFileName)
            moFrm.SetStatusMessageMinor(TL("%1: Processing fundamentals history updates for  %2...", sSymbolType, oFiles(lIndex).dFileDate.ToShortDateString()))

            Call goDBCD.UpdateGenericData("US", nSymbolType, oFiles(lIndex).sFileName, Nothing)
            ' Checked after each apply so a cancel takes effect before the next file, and before
            ' this one is deleted.
            CheckHistUpdateCanceled()

            File.Delete(oFiles(lIndex).sFileName)

            ' report the overall file progress
            moFrm.SetProgressFile(CInt(100 * lIndex / lCount))

            ' report the overall progress
            moFrm.SetProgressOverall(lProgressOverall + CInt(dOverallPercent * lIndex / lCount))

            ' allow UI thread 
            If Not moUpdateHistThread Is Nothing Then moUpdateHistThread.Sleep(5)
            DoEvents()
        Next

        Timing(lStart, String.Format("Processing {0} Fundamentals History files took ", lCount))

        ' report the overall progress
        moFrm.SetProgressOverall(lProgressOverall + CInt(dOverallPercent))

        HistUpdateStatusNotify(0, TL("%1: Update Fundamentals History completed.", sSymbolType))

        ' True when any history file was listed, matching the other content updaters.
        Return (lCount > 0)
    End Function
	
End Class
