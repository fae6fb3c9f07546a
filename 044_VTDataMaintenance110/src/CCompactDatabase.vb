' Compacts Jet database files through DAO on a background thread, using directories, masks and
' file names read from the CompactDB settings of the application configuration. For each path,
' UpdateCompactDBThread calls CompactDatabaseInternal, which calls CompactDatabase.
' CompactDatabase opens the Ini table stored inside that database, asks NeedToCompact whether the
' file has grown enough, closes the table, runs DBCompact and then records the new size with
' UpdateCompactedStatistics. The DAO engine in moDBEngine is shared by these steps; it is created
' at the start of the thread routine and released at its end. A thread abort is turned into a
' user-abort CNSException, which stops the loop over the remaining files.
Imports QuariVex

Public Class CCompactDatabase
    Inherits CThread
    ''' <summary>
    ''' Section and item names under which each database keeps its own compaction state in its Ini
    ''' table: a force flag, the size recorded after the last compaction, and a counter that
    ''' NeedToCompact increments on every check.
    ''' </summary>
    Private Const INI_SECT_COMPACT As String = "Compact Database"
    Private Const INI_ITEM_COMPACTFORCED As String = "Force"
    Private Const INI_ITEM_COMPACTSIZE As String = "Last file size"
    Private Const INI_ITEM_COMPACTCOUNT As String = "Open count"
    Private Const MAX_DB_SIZE As Long = 2000000000

    Private msDataPath As String
    Private msThreadName As String
    Private mbSilent As Boolean
    Private mbSafeStop As Boolean

    Private moDBEngine As DAO.DBEngine

    ''' <summary>
    ''' The name and safe-stop flag go to CThread, with an empty first argument, and are also kept
    ''' here.
    ''' </summary>
    Public Sub New(ByVal sName As String, ByVal bSafeStop As Boolean, ByVal bSilent As Boolean)
        MyBase.New("", sName, bSafeStop)
        msThreadName = sName
        mbSafeStop = bSafeStop
        mbSilent = bSilent
    End Sub

  
    ''' <summary>
    ''' Thread body started by StartThread. Configured directories come first: each Dir, relative to
    ''' AppPath, is searched only at its top level for each Mask. After that, each explicitly listed
    ''' File is compacted.
    ''' </summary>
    Private Sub UpdateCompactDBThread()

        Dim oDirInfo As IO.DirectoryInfo
        Dim oFileInfoArray() As IO.FileInfo
        Dim sDir As String
        Dim asDirs() As String
        Dim iDir As Integer
        Dim sFile As String
        Dim asFiles() As String
        Dim iFile As Integer
        Dim sMask As String
        Dim asMasks() As String
        Dim iMask As Integer
        Dim iFileName As Integer

        ZenveLor.modOTError.Log("Starting Database Compaction Process...")

        ' The engine exists only while this routine runs, so CompactDatabase and DBCompact must
        ' not be called from anywhere else.
        moDBEngine = New DAO.DBEngine

        'compact databases in spec'ed directories
        asDirs = CAppConfig.GetStringArray("CompactDB", "Dir")
        asFiles = CAppConfig.GetStringArray("CompactDB", "File")
        asMasks = CAppConfig.GetStringArray("CompactDB", "Mask")

        Try

            'for each dir
            For iDir = 0 To asDirs.Length - 1
                'get this directory
                sDir = VelnoMex.modAppUtils.AppPath & "\" & asDirs(iDir)
                oDirInfo = New IO.DirectoryInfo(sDir)
                'for each mask
                For iMask = 0 To asMasks.Length - 1
                    ' A configured mask such as .mdb becomes the search pattern *.mdb.
                    sMask = "*" & asMasks(iMask)
                    'get all files with this mask
                    oFileInfoArray = oDirInfo.GetFiles(sMask)
                    'for each file
                    For iFileName = 0 To oFileInfoArray.Length - 1
                        'get file name
                        sFile = VelnoMex.modAppUtils.AppPath & "\" & asDirs(iDir) & "\" & oFileInfoArray(iFileName).Name
                        'Compact this file
                        CompactDatabaseInternal(sFile)
                    Next
                Next
            Next
            'for each spec'ed file
            For iFile = 0 To asFiles.Length - 1
                sFile = VelnoMex.modAppUtils.AppPath & "\" & asFiles(iFile)
                'Compact this file
                CompactDatabaseInternal(sFile)
            Next

        Catch oEx As Threading.ThreadAbortException
            ' ResetAbort cancels the abort, so the code runs on to the cleanup below instead of
            ' the abort being raised again at the end of the handler.
            ZenveLor.modOTError.Log("Compact Databases Thread aborted.")
            System.Threading.Thread.ResetAbort()
        Catch oEx As Exception
            ' Any other failure, including the user-abort CNSException passed up from
            ' CompactDatabaseInternal, ends both loops; the exception is kept in moException
            ' instead of being rethrown.
            moException = oEx
        End Try

        Dispose()
        moDBEngine = Nothing
        ZenveLor.modOTError.Log("Exiting Update Database Process.")
    End Sub
    ''' <summary>
    ''' Handles one file. An ordinary failure is only logged, so the caller's loops go on to the
    ''' next file. An abort is rethrown as a user-abort CNSException so that the whole run stops.
    ''' </summary>
    Private Sub CompactDatabaseInternal(ByVal sDBPath As String)
        ZenveLor.modOTError.Log(String.Format("Compacting database {0}...", sDBPath))
        Try
            ' Ini is the name of the table inside the database that holds the compaction settings
            ' read and written by NeedToCompact and UpdateCompactedStatistics.
            CompactDatabase(sDBPath, "Ini")
        Catch oEx As Threading.ThreadAbortException
            Threading.Thread.ResetAbort()
            Throw New CNSException(enuNSError.enuUserAbort, String.Format("Compact Database {0} Aborted", sDBPath))
        Catch oEx As CNSException When oEx.ErrorCode = enuNSError.enuUserAbort
            ' The abort that CompactDatabase has reset goes on to the thread's handler as well.
            Throw
        Catch oEx As Exception
            ZenveLor.modOTError.Log(String.Format("Compact database {0} failed.{1}{2}", sDBPath, vbCrLf, oEx.ToString))
        End Try

    End Sub
    Private Sub CompactDatabase(ByVal sDBPath As String, ByVal sINITable As String)


        Dim oFInfo As New IO.FileInfo(sDBPath)
        Dim oIniAfter As VelnoMex.CIni = Nothing

        'Don't want to put this Thread in the zDataFiles table because it will add a database file
        'then it open this database to compact it which makes the file dirty
        'then it will change the zDataFiles table which will make this file dirty
        'therefore we will keep trying to compact it such that it will never be saved or update a Save from another user

        If oFInfo.Exists Then
            Dim oIni As New VelnoMex.CIni(sDBPath, sINITable, moDBEngine)
            Try

                ' The Ini object is disposed before DBCompact because DAO cannot compact a
                ' database that is still open. It is set to Nothing so the Finally block does not
                ' dispose it a second time. A new Ini object is opened on the compacted file to
                ' store the statistics.
                If NeedToCompact(oIni, INI_SECT_COMPACT, sDBPath) Then
                    oIni.Dispose()
                    oIni = Nothing
                    ' Statistics are written only when DBCompact returns True. After a failure,
                    ' the force flag and the old size stay as they were, so the next run checks
                    ' the file again.
                    If DBCompact(sDBPath) Then
                        oIniAfter = New VelnoMex.CIni(sDBPath, sINITable, moDBEngine)
                        UpdateCompactedStatistics(oIniAfter, INI_SECT_COMPACT, sDBPath)
                    End If

                End If
            Catch oEx As Threading.ThreadAbortException
                ' Because the abort is reset, the CNSException thrown below passes through
                ' CompactDatabaseInternal to the thread's general handler, which stops the
                ' remaining files.
                Threading.Thread.ResetAbort()
                Throw New CNSException(enuNSError.enuUserAbort, String.Format("Compact Database {0} Aborted", sDBPath))
            Finally

                If oIni IsNot Nothing Then
                    oIni.Dispose()
                End If
                If oIniAfter IsNot Nothing Then
                    oIniAfter.Dispose()
                End If
            End Try
        End If

    End Sub
    ''' <summary>
    ''' Swaps in a compacted copy using sibling files that share the database's name. For
    ''' C:\Data\a.mdb, the copy is built as C:\Data\a.cmp and the original is moved aside as
    ''' C:\Data\a.old; leftovers of both from an earlier run are deleted first. nLabel records the
    ''' step reached, so the handler can log it and undo the swap. Returns True only when every step
    ''' succeeds; a missing file or any exception gives False.
    ''' </summary>
    Private Function DBCompact(ByVal sPath As String) As Boolean
        Dim oFInfoTmp As IO.FileInfo
        Dim oFinfo As IO.FileInfo
        Dim sDBTmp As String
        Dim sDBOld As String
        Dim nLabel As Integer
        Dim oFInfoOld As IO.FileInfo

        oFInfoOld = Nothing
        Try
            nLabel = 0
            oFinfo = New IO.FileInfo(sPath)
            If oFinfo.Exists Then

                sDBOld = IO.Path.ChangeExtension(sPath, ".old")
                sDBTmp = IO.Path.ChangeExtension(sPath, ".cmp")

                oFInfoOld = New IO.FileInfo(sDBOld)
                If oFInfoOld.Exists Then
                    oFInfoOld.Delete()
                End If
                oFInfoTmp = New IO.FileInfo(sDBTmp)
                If oFInfoTmp.Exists Then
                    oFInfoTmp.Delete()
                End If

                nLabel = 2
                ' The copy is written in Jet 4.0 format with the given locale string.
                moDBEngine.CompactDatabase(sPath, sDBTmp, ";LANGID=0x0409;CP=1252;COUNTRY=0", DAO.DatabaseTypeEnum.dbVersion40)
                oFinfo.MoveTo(sDBOld)

                nLabel = 3
                ' Refresh updates the cached state of the .cmp FileInfo, which was read before
                ' CompactDatabase created the file.
                oFInfoTmp.Refresh()
                oFInfoTmp.MoveTo(sPath)

                nLabel = 4
                ' If deleting the .old file fails, the compacted file is already in place, but the
                ' function returns False, so the statistics are not updated.
                oFInfoOld.Delete()

                DBCompact = True

            End If

        Catch oEx As Exception

            If nLabel = 1 Then
                ZenveLor.modOTError.Log("")
                ZenveLor.modOTError.Log("xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx")
                ZenveLor.modOTError.Log("DBCompact: The database '" & sPath & "' is CORRUPT!" & vbCrLf & "It cannot be repaired: " & Err.Description)
                ZenveLor.modOTError.Log("xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx")
            Else
                ZenveLor.modOTError.Log("DBCompact: nLabel=" & Format(nLabel, "") & " " & Err.Description)
            End If

            ' Only a failure at step 3 needs undoing. At that point the original sits at .old and
            ' nothing is at the database path, so the old file is moved back. At step 2, the
            ' original has not yet been moved away.
            If nLabel = 3 Then
                oFInfoOld.Refresh()
                oFInfoOld.MoveTo(sPath)
            End If
           
        End Try
    End Function
    ''' <summary>
    ''' Returns True when any of three things holds: the force flag is set, the file is over
    ''' 1,900,000,000 bytes, or the file has grown to more than six times the size recorded after
    ''' the last compaction. Example: with 100,000,000 recorded, a file of 600,000,000 bytes gives
    ''' exactly 100,000,000 and is not compacted, while 600,000,006 bytes is. With no recorded size,
    ''' the default 0 makes every non-empty file qualify. Returns False if the file is missing.
    ''' </summary>
    Private Function NeedToCompact(ByVal oINI As VelnoMex.CIni, ByVal sSection As String, ByVal sPathDB As String) As Boolean
        Dim oFInfo As New IO.FileInfo(sPathDB)
        Dim lMaxSize As Long
        Dim bForce As Boolean
        Dim lCount As Long
        Dim lCurSize As Long
        Dim lLastSize As Long

        If Not oFInfo.Exists Then
            NeedToCompact = False
        Else
            'reasonable maximum size (1.9 gig)
            lMaxSize = 1900000000

            'increment open count
            lCount = oINI.LoadData(sSection, INI_ITEM_COMPACTCOUNT, 0) + 1
            ' The open count is saved on every check, whether or not compaction follows.
            oINI.SaveData(sSection, INI_ITEM_COMPACTCOUNT, lCount)

            'if forced flag then compact
            bForce = oINI.LoadData(sSection, INI_ITEM_COMPACTFORCED, False)

            'if size over maximum then compact
            lCurSize = oFInfo.Length
            lLastSize = oINI.LoadData(sSection, INI_ITEM_COMPACTSIZE, 0)

            NeedToCompact = bForce Or (lCurSize > lMaxSize) Or ((lCurSize / 6) > lLastSize)

        End If

    End Function
    ''' <summary>
    ''' Clears the force flag and the count, and stores the compacted size as the baseline that
    ''' NeedToCompact uses next time; does nothing if the file has disappeared.
    ''' </summary>
    Private Sub UpdateCompactedStatistics(ByVal oIni As VelnoMex.CIni, ByVal sSection As String, ByVal sPathDB As String)

        Dim lCurSize As Long
        Dim oFInfo As New IO.FileInfo(sPathDB)

        If Not oFInfo.Exists Then Exit Sub

        'save force flag, count open, and size
        oIni.SaveData(sSection, INI_ITEM_COMPACTFORCED, False)
        oIni.SaveData(sSection, INI_ITEM_COMPACTCOUNT, 0)
        lCurSize = oFInfo.Length
        oIni.SaveData(sSection, INI_ITEM_COMPACTSIZE, lCurSize)

    End Sub

    ''' <summary>
    ''' Hands UpdateCompactDBThread to CThread to run as the thread body.
    ''' </summary>
    Public Overrides Sub StartThread()
        MyBase.StartThread(AddressOf Me.UpdateCompactDBThread)
    End Sub


End Class
