' Adds file handling to the file-based database: finding the per-type client database, listing and
' loading dated data files, building subscription paths, a lock shared across machines, INI
' helpers and a split and dividend cache refresh. The lock for a file lives in an OpenFiles.INI in
' the same folder, keyed by file name, holding a share string of machines, share mode and
' timestamp. OpenFile takes that lock through LockFile before opening and CloseFile releases it
' through UnlockFile, so both must get the same bUseFileLocking value. File-request and
' corrupted-symbol calls all go through GetSymbolsDatabase and do nothing when it finds no
' database.
Imports ZenveLor
Imports VelnoMex.modUtility
Imports System.Threading
Imports System.IO
Imports VelnoMex.modAppUtils
Imports VelnoMex.modDBUtils
Imports VelnoMex

Partial Public Class CFileDatabase
    Inherits COmniDatabase

    ''' <summary>
    ''' Maps a symbol type to its client database; sCountry plays no part in the lookup.
    ''' </summary>
    Public Function GetSymbolsDatabase(ByVal sCountry As String, ByVal nType As enuSymbolType) As CClientDatabase
        If nType = enuSymbolType.enuSymbolTypeStock Or nType = enuSymbolType.enuSymbolTypeStock Then
            nType = enuSymbolType.enuSymbolTypeStock
        End If
        Dim nIndex As Integer
        ' manAllTypes and madbSymbols are parallel arrays: the database for manAllTypes(i) must
        ' sit at madbSymbols(i). A linear scan returns the first match, and Nothing when the type
        ' is absent.
        For nIndex = 0 To manAllTypes.Length - 1
            If manAllTypes(nIndex) = nType Then Return madbSymbols(nIndex)
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Removes every file that GetFileInfo reports for this type, country and symbol type. An
    ''' IOException from File.Delete, for example on a file still open, stops the loop and
    ''' propagates.
    ''' </summary>
    Public Sub DeleteFiles(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, ByVal nFileType As enuFileType)
        Dim atFiles() As TypeFileInfo, nNumFiles As Integer
        Dim nIndex As Integer
        ' The arguments match those LoadDataFiles uses, so DeleteFiles removes the same set of
        ' files that LoadDataFiles would read.
        GetFileInfo(nFileType, sCountry, nSymbolType, _
                    #1/1/1970#, False, atFiles, nNumFiles)
        For nIndex = 0 To nNumFiles - 1
            File.Delete(atFiles(nIndex).sFileName)
        Next
    End Sub

    ''' <summary>
    ''' Returns, in atDataFiles, only the listed files for which LoadData succeeded, with
    ''' nNumDataFiles as their count. If no files are listed, atDataFiles is left untouched and the
    ''' count is 0.
    ''' </summary>
    Public Sub LoadDataFiles(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, ByVal nFileType As enuFileType, ByRef atDataFiles() As TypeFileInfo, ByRef nNumDataFiles As Integer)
        nNumDataFiles = 0
        Dim atAllFiles() As TypeFileInfo, nNumFiles As Integer
        Dim nIndex As Integer
        GetFileInfo(nFileType, sCountry, nSymbolType, _
                    #1/1/1970#, False, atAllFiles, nNumFiles)
        If nNumFiles = 0 Then Exit Sub
        ' Sizes the output for the best case, where every file loads. It is shrunk afterwards if
        ' some files fail.
        ReDim Preserve atDataFiles(nNumFiles - 1)
        For nIndex = 0 To nNumFiles - 1
            ' A file that fails to load is skipped, and the next loaded file takes its slot.
            ' Example: 5 files, of which files 1 and 3 fail, leaves 3 entries at indexes 0 to 2.
            If LoadData(nFileType, sCountry, nSymbolType, atAllFiles(nIndex).dFileDate, atAllFiles(nIndex).bArchive, atAllFiles(nIndex).bTimeStamps, atAllFiles(nIndex).colData) Then
                atDataFiles(nNumDataFiles) = atAllFiles(nIndex)
                nNumDataFiles += 1
            End If
        Next
        ' Trims the unused tail. When nothing loaded, ReDim Preserve to upper bound -1 gives a
        ' zero-length array, not Nothing.
        If nNumFiles <> nNumDataFiles Then
            ReDim Preserve atDataFiles(nNumDataFiles - 1)
        End If
    End Sub

#Region " Subscriptions Path "
    ''' <summary>
    ''' Gives the dotted descriptor for the two known subscription types and an empty string for any
    ''' other type.
    ''' </summary>
    Public Shared Function GetSubscriptionsFileDescriptor(ByVal nPSType As enuSubscriptionType) As String
        Select Case nPSType
            Case enuSubscriptionType.enuSqueezeTrigger
                Return ".SqueezeTrigger"
            Case enuSubscriptionType.enuPatternScans
                Return ".PatternScans"
            Case Else
                Return ""
        End Select
    End Function
    Public Function GetSubscriptionsFileName(ByVal sCountry As String, ByVal nType As enuSymbolType, _
                                           ByVal sSubscription As String, ByVal sItem As String, _
                                           ByVal bGenericFile As Boolean, ByVal dDate As Date) As String
        Return GetSubscriptionsFileName(msRootPath, sCountry, nType, sSubscription, sItem, bGenericFile, dDate)
    End Function
    Public Shared Function GetSubscriptionsFileName(ByVal sRootPath As String, ByVal sCountry As String, ByVal nType As enuSymbolType, _
                                           ByVal sSubscription As String, ByVal sItem As String, _
                                           ByVal bGenericFile As Boolean, ByVal dDate As Date) As String
        ' Joins the folder, the date from DateToFile, the subscription name, an optional space
        ' plus item, and an extension chosen by bGenericFile. Example: with item "X" and
        ' bGenericFile False the name is <path>\<date>.<subscription> X followed by
        ' SUBSCRIPTIONS_EXT. An empty item adds nothing.
        Return GetSubscriptionsPath(sRootPath, sCountry, nType, sSubscription) & "\" & DateToFile(dDate) & "." & sSubscription & IIf(sItem.Length = 0, "", " " & sItem) & IIf(bGenericFile, GENERIC_UPDATE_EXT, SUBSCRIPTIONS_EXT)
    End Function
    Public Function GetSubscriptionsPath(ByVal sCountry As String, ByVal nType As enuSymbolType, _
                                           ByVal sSubscription As String) As String
        Return GetSubscriptionsPath(msRootPath, sCountry, nType, sSubscription)
    End Function
    Public Shared Function GetSubscriptionsPath(ByVal sRootPath As String, ByVal sCountry As String, ByVal nType As enuSymbolType, _
                                           ByVal sSubscription As String) As String
        ' With no subscription name, the symbol-type folder sits directly under Subscriptions.
        ' Otherwise a folder named after the subscription is added in between.
        If sSubscription.Length = 0 Then
            Return sRootPath & "\" & sCountry & "\Subscriptions\" & SymbolTypeToPath(nType)
        Else
            Return sRootPath & "\" & sCountry & "\Subscriptions\" & sSubscription & "\" & SymbolTypeToPath(nType)
        End If
    End Function
    ''' <summary>
    ''' Gives the country-level Subscriptions folder, with no subscription or symbol-type part.
    ''' </summary>
    Public Function GetRootSubscriptionsPath(ByVal sCountry As String) As String
        Return msRootPath & "\" & sCountry & "\Subscriptions"
    End Function
#End Region

#Region " Misc routines "
    ''' <summary>
    ''' Retries until the file opens or nTimeout milliseconds pass. Only IOException is retried. A
    ''' timeout thrown by LockFile, or any other exception, leaves at once.
    ''' </summary>
    Public Shared Function OpenFile(ByVal sPath As String, ByVal nMode As FileMode, ByVal nAccess As FileAccess, ByVal nShare As FileShare, ByVal bUseFileLocking As Boolean, ByVal nTimeout As Integer) As FileStream
        Dim nNumTrials As Integer, dStart As Date
        dStart = Date.Now
        Do
            Try
                ' LockFile runs again on every trial, so each retry also waits on the INI lock.
                If bUseFileLocking Then LockFile(sPath, nShare, nTimeout)
                ' Assigning the function name sets the return value, and Exit Do then returns the
                ' stream.
                OpenFile = File.Open(sPath, nMode, nAccess, nShare)
                Exit Do
            Catch e As IOException
                NSLogException(e)
                nNumTrials += 1
            End Try
            ' The timeout is checked only after a failed attempt and a 10 ms pause. So even with
            ' nTimeout 0 one open is tried before the CNSException is thrown.
            Thread.Sleep(10)
            If TimeSpan.FromMilliseconds(nTimeout) < Date.Now.Subtract(dStart) Then
                Throw New CNSException(enuNSError.enuTimeout, "Access to " & sPath & " timeout. " & "NumTrials=" & nNumTrials)
            End If
        Loop
    End Function
    ''' <summary>
    ''' Reads the name before closing, so the INI lock can still be released in the Finally block if
    ''' Close throws. If reading Name itself fails, sPath stays Nothing and no unlock is tried.
    ''' </summary>
    Public Shared Sub CloseFile(ByVal oFile As FileStream, ByVal bUseFileLocking As Boolean)
        Dim sPath As String
        sPath = Nothing
        Try
            sPath = oFile.Name : oFile.Close()
        Finally
            If bUseFileLocking And sPath IsNot Nothing Then
                UnlockFile(sPath)
            End If
        End Try
    End Sub
    'Thread safe file lock
    Public Shared Sub LockFile(ByVal sPath As String, ByVal nShare As FileShare, ByVal nTimeout As Integer)
        ' Each pass reads the entry and decides. An empty entry means take the lock. An entry
        ' older than 120 seconds is taken over. If both sides want FileShare.Read, the file is
        ' shared. Any other entry means wait 10 ms and read again.
        Dim asMachines() As String, dTimestamp As Date, nCurShare As FileShare
        Dim sShare As String = Nothing
        Dim nNumTrials As Integer, dStart As Date, oFileInfo As FileInfo
        dStart = Date.Now
        oFileInfo = New FileInfo(sPath)

        Do   'try multiple times until timeout
            Try
                'load the share setting from the INI file
                sShare = LoadStringFromIni(oFileInfo.DirectoryName & "\OpenFiles.INI", "OpenFiles", oFileInfo.Name, "")
                'string empty means that the file is not open by anybody
                If sShare.Length = 0 Then
                    'lock the file
                    WPPS("OpenFiles", oFileInfo.Name, BuildShareString(Nothing, nShare, Date.Now), oFileInfo.DirectoryName & "\OpenFiles.INI")
                    Exit Do
                Else
                    ParseShareString(sShare, asMachines, nCurShare, dTimestamp)
                    ' DateDiff counts whole seconds, so a lock stamped 121 s ago is taken over and
                    ' one stamped 120 s ago is not. The takeover writes only this machine,
                    ' dropping any machines listed before.
                    If DateDiff(DateInterval.Second, dTimestamp, Date.Now) > 120 Then
                        'locked for more than 2 minutes, unlock it
                        LogMsg("LockFile", "{0} unlocked because it was kept locked too long by {1}", sPath, sShare)
                        WPPS("OpenFiles", oFileInfo.Name, BuildShareString(Nothing, nShare, Date.Now), oFileInfo.DirectoryName & "\OpenFiles.INI")
                        Exit Do
                    Else
                        'if both want to read, the other machine is sharing the file
                        If nCurShare = FileShare.Read AndAlso nShare = FileShare.Read Then
                            ' Joining a read share refreshes the timestamp to now. Each new reader
                            ' therefore restarts the 120-second staleness window for the whole
                            ' entry.
                            AddThisMachineToShare(asMachines)
                            WPPS("OpenFiles", oFileInfo.Name, BuildShareString(asMachines, nShare, Date.Now), oFileInfo.DirectoryName & "\OpenFiles.INI")
                            Exit Do
                        Else
                            'file is being locked by other process
                        End If
                    End If
                End If
                ' Reached only when another process holds an incompatible share. It is counted as
                ' a trial before the pause and timeout check.
                nNumTrials += 1
            Catch e As IOException
                NSLogException(e)
                nNumTrials += 1
            End Try
            Thread.Sleep(10)
            If TimeSpan.FromMilliseconds(nTimeout) < Date.Now.Subtract(dStart) Then
                ' sShare still holds the last entry read, so the message shows which machines held
                ' the file when the wait gave up.
                Throw New CNSException(enuNSError.enuTimeout, _
                    "Lock " & sPath & " timeout. " & _
                    "Locket By=" & sShare & ", " & _
                    "NumTrials=" & nNumTrials)
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Takes this machine out of the file's entry. The entry is released when no machines remain;
    ''' otherwise it is rewritten with the remaining machines, the same share mode and a new
    ''' timestamp. A file with no entry is left alone.
    ''' </summary>
    Public Shared Sub UnlockFile(ByVal sPath As String)
        Dim asMachines() As String, dTimestamp As Date, nCurShare As FileShare
        Dim sShare As String
        Dim oFileInfo As New FileInfo(sPath)

        'load the share setting from the INI file
        sShare = LoadStringFromIni(oFileInfo.DirectoryName & "\OpenFiles.INI", "OpenFiles", oFileInfo.Name, "")
        'string empty means that the file is not open by anybody
        If sShare.Length = 0 Then
            Exit Sub
        Else
            'load the share setting
            ParseShareString(sShare, asMachines, nCurShare, dTimestamp)
            ' Only this machine's name is removed. Entries from other machines are kept even when
            ' this process opened the file.
            RemoveThisMachineFromShare(asMachines)

            If asMachines.Length = 0 Then
                'release the file
                WPPS("OpenFiles", oFileInfo.Name, 0, oFileInfo.DirectoryName & "\OpenFiles.INI")
            Else
                'release the file
                WPPS("OpenFiles", oFileInfo.Name, BuildShareString(asMachines, nCurShare, Date.Now), oFileInfo.DirectoryName & "\OpenFiles.INI")
            End If
        End If
    End Sub
    ''' <summary>
    ''' sPath is a folder, and every entry in that folder's OpenFiles.INI is processed. Example: an
    ''' entry held by this machine and one other is rewritten with just the other machine. An entry
    ''' held only by other machines finds nothing to remove, keeps a non-zero length and is logged
    ''' as not unlocked.
    ''' </summary>
    Public Shared Sub UnlockAllFiles(ByVal sPath As String)
        Dim colLocks As SortedList, asMachines() As String, dTimestamp As Date, nCurShare As FileShare
        Dim sFileName As String, sShare As String
        Dim nIndex As Integer
        colLocks = LoadSectionFromIni(sPath & "\OpenFiles.INI", "OpenFiles")
        For nIndex = 0 To colLocks.Count - 1
            sFileName = CType(colLocks.GetKey(nIndex), String)
            sShare = CType(colLocks.GetByIndex(nIndex), String)
            'load the share setting
            ParseShareString(sShare, asMachines, nCurShare, dTimestamp)
            RemoveThisMachineFromShare(asMachines)
            If asMachines.Length = 0 Then
                LogMsg("UnlockAllFiles", "Unlocked the file {0}, locked by {1}", sFileName, sShare)
                'release the file
                WPPS("OpenFiles", sFileName, 0, sPath & "\OpenFiles.INI")
            Else
                ' Unlike UnlockFile, this keeps the entry's original timestamp, so the staleness
                ' clock in LockFile is not reset.
                sShare = BuildShareString(asMachines, nCurShare, dTimestamp)
                WPPS("OpenFiles", sFileName, sShare, sPath & "\OpenFiles.INI")
                LogMsg("UnlockAllFiles", "Couldn't unlock the file {0}, locked by {1}", sFileName, sShare)
            End If
        Next
    End Sub

#End Region

#Region " Ini Files Management "
    ''' <summary>
    ''' Grows the buffer by 50 characters until the returned length is below buffer length minus 1.
    ''' Example: a return of 49 from a 50-char buffer triggers a retry with 100.
    ''' </summary>
    Public Shared Function LoadStringFromIni(ByVal sPath As String, ByVal sSection As String, ByVal sItem As String, ByVal sDefault As String) As String
        Dim nBufferLen As Integer, nLength As Integer, sBuffer As String
        Do
            nBufferLen += 50
            sBuffer = New String(Char.MinValue, nBufferLen)
            nLength = GPPS(sSection, sItem, sDefault, sBuffer, nBufferLen, sPath)
        Loop While nLength >= nBufferLen - 1
        ' Cuts the buffer at its first null character, then trims surrounding spaces.
        Return Trim(CString(sBuffer))
    End Function

    Public Shared Sub SaveStringToIni(ByVal sPath As String, ByVal sSection As String, ByVal sItem As String, ByVal sValue As String)
        WPPS(sSection, sItem, sValue, sPath)
    End Sub

    ''' <summary>
    ''' Passing Nothing as the item asks GPPS for the section's key names as null-separated text.
    ''' Each value is then read with its own LoadStringFromIni call, and the pairs are returned
    ''' sorted by key.
    ''' </summary>
    Public Shared Function LoadSectionFromIni(ByVal sPath As String, ByVal sSection As String) As SortedList
        Dim asKeys() As String, sKey As String, sValue As String
        Dim nIndex As Integer, nBufferLen As Integer, nLength As Integer, col As SortedList
        Dim sBuffer As String
        col = New SortedList
        Do
            nBufferLen += 256
            sBuffer = New String(Char.MinValue, nBufferLen)
            nLength = GPPS(sSection, Nothing, "", sBuffer, nBufferLen, sPath)
        Loop While nLength >= nBufferLen - 2
        If nLength > 0 Then
            ' Drops the last character before splitting. Example: "A", vbNullChar, "B", vbNullChar
            ' with length 4 becomes the first 3 characters, which split into "A" and "B".
            sBuffer = Left(sBuffer, nLength - 1)
            asKeys = Split(sBuffer, vbNullChar)
            For nIndex = 0 To asKeys.GetLength(0) - 1
                sKey = asKeys(nIndex)
                sValue = LoadStringFromIni(sPath, sSection, sKey, "")
                ' SortedList.Add throws on a key already present, so a repeated key name would
                ' abort the load.
                col.Add(sKey, sValue)
            Next
        End If
        Return col
    End Function

    ''' <summary>
    ''' InStr is 1-based. Example: "ab" followed by two nulls gives position 3, and Left keeps 2
    ''' characters, "ab". A string with no null is returned as is.
    ''' </summary>
    Public Shared Function CString(ByVal sz As String) As String
        Dim nZeroPos As Integer
        nZeroPos = InStr(sz, vbNullChar)
        If nZeroPos > 0 Then
            Return Left(sz, nZeroPos - 1)
        Else
            Return sz
        End If
    End Function
#End Region

#Region " Share string handling "
    'format Machine|ShareString|Timestamp
    Private Shared Function BuildShareString(ByVal asMachines() As String, ByVal nShare As FileShare, ByVal dTimestamp As Date) As String
        ' Nothing means this machine alone. Otherwise the names are joined with MACHINE_SEPARATOR
        ' and the trailing separator is cut off. Callers here pass either Nothing or an array with
        ' at least one name.
        Dim sMachines As String, nIndex As Integer
        If asMachines Is Nothing Then
            sMachines = System.Environment.MachineName
        Else
            For nIndex = 0 To asMachines.Length - 1
                sMachines &= asMachines(nIndex) & MACHINE_SEPARATOR
            Next
            sMachines = sMachines.Substring(0, sMachines.Length - 1)
        End If
        Return sMachines & SHARE_SEPARATOR & FileShareToString(nShare) & SHARE_SEPARATOR & DateFormatToUS(dTimestamp)
    End Function
    ''' <summary>
    ''' Expects exactly the three fields written by BuildShareString. The machine field is split
    ''' back into an array, and the share and date go through the converters paired with those used
    ''' when writing.
    ''' </summary>
    Private Shared Sub ParseShareString(ByVal sShare As String, ByRef asMachines() As String, ByRef nShare As FileShare, ByRef dTimestamp As Date)
        Dim asParts() As String
        asParts = sShare.Split(SHARE_SEPARATOR)
        asMachines = asParts(0).Split(MACHINE_SEPARATOR)
        nShare = StringToFileShare(asParts(1))
        dTimestamp = DateStringToUS(asParts(2))
    End Sub

    ''' <summary>
    ''' Appends this machine only when FindString does not already find it, so repeated read locks
    ''' from one machine add no duplicate.
    ''' </summary>
    Private Shared Sub AddThisMachineToShare(ByRef asMachines() As String)
        Dim nIndex As Integer
        If asMachines Is Nothing OrElse asMachines.Length = 0 Then
            ReDim asMachines(0)
            asMachines(0) = System.Environment.MachineName
        Else
            nIndex = FindString(asMachines, System.Environment.MachineName, True)
            If nIndex < 0 Then
                ReDim Preserve asMachines(asMachines.Length)
                asMachines(asMachines.Length - 1) = System.Environment.MachineName
            End If
        End If
    End Sub
    ''' <summary>
    ''' Removes the first match by shifting later names left and dropping the last slot. Example: A,
    ''' B, C without B becomes A, C, C and then A, C. A single remaining name leaves a zero-length
    ''' array, which callers treat as unlocked.
    ''' </summary>
    Private Shared Sub RemoveThisMachineFromShare(ByRef asMachines() As String)
        Dim nPos As Integer, nIndex As Integer
        If asMachines Is Nothing OrElse asMachines.Length = 0 Then
            Exit Sub
        Else
            nPos = FindString(asMachines, System.Environment.MachineName, True)
            If nPos >= 0 Then
                For nIndex = nPos To asMachines.Length - 2
                    asMachines(nIndex) = asMachines(nIndex + 1)
                Next
                ReDim Preserve asMachines(asMachines.Length - 2)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only the five listed FileShare values round-trip through StringToFileShare. Any other value,
    ''' such as a combined flag, is written as NONE and read back as FileShare.None, which LockFile
    ''' treats as exclusive.
    ''' </summary>
    Private Shared Function FileShareToString(ByVal nShare As FileShare) As String
        Select Case nShare
            Case FileShare.Read : Return "R"
            Case FileShare.ReadWrite : Return "RW"
            Case FileShare.Write : Return "W"
            Case FileShare.None : Return "NONE"
            Case FileShare.Inheritable : Return "I"
            Case Else
                Return "NONE"
        End Select
    End Function
    ''' <summary>
    ''' Any unrecognised text also maps to FileShare.None, so a garbled entry is read as an
    ''' exclusive lock.
    ''' </summary>
    Private Shared Function StringToFileShare(ByVal sShare As String) As FileShare
        Select Case sShare
            Case "R" : Return FileShare.Read
            Case "RW" : Return FileShare.ReadWrite
            Case "W" : Return FileShare.Write
            Case "NONE" : Return FileShare.None
            Case "I" : Return FileShare.Inheritable
            Case Else
                Return FileShare.None
        End Select
    End Function
#End Region

#Region " Symbol Rename "
    ''' <summary>
    ''' Reads the old symbol's bars using the day before dRenameDate and 1000000 as the count
    ''' argument, then saves them under the new name. Nothing is saved when LoadHistory returns
    ''' False.
    ''' </summary>
    Public Sub RenameSymbol(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal sOldSymbol As String, ByVal sNewSymbol As String, ByVal dRenameDate As Date)
        Dim dOldDate As Date = dRenameDate.AddDays(-1)
        Dim atBars() As TypeBar, nNumBars As Integer, tOldSymbol As TypeSymbol, tNewSymbol As TypeSymbol

        tOldSymbol = New TypeSymbol(sOldSymbol, sCountry, "", nType)
        tNewSymbol = New TypeSymbol(sNewSymbol, sCountry, "", nType)
        If LoadHistory(tOldSymbol, dOldDate, 1000000, atBars, nNumBars) Then
            SaveHistory(tNewSymbol, atBars, nNumBars, False)
        End If
    End Sub
#End Region

#Region " File Requests "
    ''' <summary>
    ''' Requests are recorded in the client database for the symbol type. When GetSymbolsDatabase
    ''' finds none, the request is silently dropped.
    ''' </summary>
    Public Sub AddFileRequest(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal nFileType As enuFileType, ByVal sFileName As String, ByVal sReason As String)
        Dim dbStocks As CClientDatabase
        dbStocks = GetSymbolsDatabase(sCountry, nType)
        If dbStocks Is Nothing Then Exit Sub
        dbStocks.AddFileRequest(nFileType, sFileName, sReason)
    End Sub
    ''' <summary>
    ''' Returns the count reported by the client database, or 0 without touching the output arrays
    ''' when no database matches the type.
    ''' </summary>
    Public Function GetFileRequests(ByVal sCountry As String, ByVal nType As enuSymbolType, ByRef adDateRecorded() As Date, _
                                    ByRef asFileNames() As String, ByRef anFileTypes() As enuFileType, ByRef asReasons() As String) As Integer
        Dim dbStocks As CClientDatabase
        dbStocks = GetSymbolsDatabase(sCountry, nType)
        If dbStocks Is Nothing Then Return 0
        Return dbStocks.GetFileRequests(adDateRecorded, asFileNames, anFileTypes, asReasons)
    End Function
    ''' <summary>
    ''' Same as the overload above but limited to one file type, with no file-type array returned.
    ''' </summary>
    Public Function GetFileRequests(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal nFileType As enuFileType, ByRef adDateRecorded() As Date, _
                                    ByRef asFileNames() As String, ByRef asReasons() As String) As Integer
        Dim dbStocks As CClientDatabase
        dbStocks = GetSymbolsDatabase(sCountry, nType)
        If dbStocks Is Nothing Then Return 0
        Return dbStocks.GetFileRequests(nFileType, adDateRecorded, asFileNames, asReasons)
    End Function
    ''' <summary>
    ''' Clears every request for the symbol type; the overload below clears only those of one file
    ''' type.
    ''' </summary>
    Public Sub DeleteFileRequests(ByVal sCountry As String, ByVal nType As enuSymbolType)
        Dim dbStocks As CClientDatabase
        dbStocks = GetSymbolsDatabase(sCountry, nType)
        If dbStocks Is Nothing Then Exit Sub
        dbStocks.DeleteFileRequests()
    End Sub
    Public Sub DeleteFileRequests(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal nFileType As enuFileType)
        Dim dbStocks As CClientDatabase
        dbStocks = GetSymbolsDatabase(sCountry, nType)
        If dbStocks Is Nothing Then Exit Sub
        dbStocks.DeleteFileRequests(nFileType)
    End Sub
    ''' <summary>
    ''' The database is chosen from the symbol's own country and type fields.
    ''' </summary>
    Public Sub DeleteFileRequest(ByVal tSymbol As TypeSymbol)
        Dim dbStocks As CClientDatabase
        dbStocks = GetSymbolsDatabase(tSymbol.sCountry, tSymbol.nType)
        If dbStocks Is Nothing Then Exit Sub
        dbStocks.DeleteFileRequest(tSymbol)
    End Sub
#End Region

#Region " Corrupted Symbols "
    ''' <summary>
    ''' Like the file-request calls, corruption marks are lost without error when no client database
    ''' exists for the symbol's type.
    ''' </summary>
    Public Sub SetSymbolCacheCorrupted(ByVal tSymbol As TypeSymbol, ByVal nCorrupted As enuCorruptedData, ByVal sDescription As String)
        Dim dbStocks As CClientDatabase
        dbStocks = GetSymbolsDatabase(tSymbol.sCountry, tSymbol.nType)
        If dbStocks Is Nothing Then Exit Sub
        dbStocks.SetSymbolCacheCorrupted(tSymbol, nCorrupted, sDescription)
    End Sub
    ''' <summary>
    ''' Returns 0 and leaves the arrays untouched when no database matches.
    ''' </summary>
    Public Function GetSymbolCorruptedRecords(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, ByRef adDateRecorded() As Date, ByRef atSymbol() As TypeSymbol, ByRef anCorruptedFlag() As enuCorruptedData, ByRef asDescription() As String) As Integer
        Dim dbStocks As CClientDatabase
        dbStocks = GetSymbolsDatabase(sCountry, nSymbolType)
        If dbStocks Is Nothing Then Return 0
        Return dbStocks.GetSymbolCorruptedRecords(adDateRecorded, atSymbol, anCorruptedFlag, asDescription)
    End Function
    Public Sub DeleteSymbolCorruptedRecords(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType)
        Dim dbStocks As CClientDatabase
        dbStocks = GetSymbolsDatabase(sCountry, nSymbolType)
        If dbStocks Is Nothing Then Exit Sub
        dbStocks.DeleteSymbolCorruptedRecords()
    End Sub
    Public Sub DeleteSymbolCorruptedRecord(ByVal tSymbol As TypeSymbol)
        Dim dbStocks As CClientDatabase
        dbStocks = GetSymbolsDatabase(tSymbol.sCountry, tSymbol.nType)
        If dbStocks Is Nothing Then Exit Sub
        dbStocks.DeleteSymbolCorruptedRecord(tSymbol)
    End Sub
#End Region

#Region " Generic Files Management "
    ''' <summary>
    ''' Returns False, with nNumFiles 0 and atFileInfo unchanged, when the folder does not exist.
    ''' Otherwise it fills atFileInfo with the matching files whose date passes the CompareDates
    ''' check against dStartDate, and returns True only if at least one was kept.
    ''' </summary>
    Private Function GetFileInfoInternal(ByVal sPath As String, ByVal nFileType As enuFileType, ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, _
                                         ByVal dStartDate As Date, ByVal bModifiedDate As Boolean, _
                                         ByRef atFileInfo() As TypeFileInfo, ByRef nNumFiles As Integer) As Boolean
        nNumFiles = 0
        Dim nIndex As Integer, dFileDate As Date = Nothing
        Dim oDir As New DirectoryInfo(sPath), oFI() As FileInfo, sFileExt As String
        If Not oDir.Exists Then Return False

        sFileExt = GetFileExt(nFileType)
        oFI = oDir.GetFiles("*" & sFileExt)
        ' Sized for every candidate first and trimmed after the loop, since some files are
        ' filtered out.
        ReDim atFileInfo(oFI.Length - 1)
        For nIndex = 0 To oFI.Length - 1
            ' A wildcard pattern can also match files whose extension only begins with sFileExt.
            ' This exact, case-insensitive check keeps only true matches.
            If String.Compare(oFI(nIndex).Extension, sFileExt, True) = 0 Then
                If bModifiedDate Then
                    dFileDate = oFI(nIndex).LastWriteTime
                Else
                    ' With bModifiedDate False the date comes from the file name. A name
                    ' FileToDate cannot turn into a date yields the default Date, and that file is
                    ' skipped.
                    dFileDate = FileToDate(oFI(nIndex).Name)
                End If
                If dFileDate <> Nothing And _
                    CompareDates(dFileDate, dStartDate) > 0 Then
                    'add an element to the collection
                    With atFileInfo(nNumFiles)
                        .sFileName = oFI(nIndex).FullName
                        ' A file counts as archived when its name before the extension ends in
                        ' ".ARC", in any case, for example name.arc.ext.
                        .bArchive = System.IO.Path.GetFileNameWithoutExtension(oFI(nIndex).FullName).ToUpper.EndsWith(".ARC")
                        .dFileDate = dFileDate
                        .nFileSize = oFI(nIndex).Length
                        .dLastUpdated = oFI(nIndex).LastWriteTime
                        nNumFiles += 1
                    End With
                End If
            End If
        Next
        ' With no kept files this gives a zero-length array, so the Array.Sort below still works.
        ReDim Preserve atFileInfo(nNumFiles - 1)
        'sort so that the newest file is the first in the array
        Array.Sort(atFileInfo)
        Return nNumFiles > 0
    End Function

    ''' <summary>
    ''' Always ends by throwing an ApplicationException that wraps e. Only for decoding errors does
    ''' it first log, record a file request and move the file aside.
    ''' </summary>
    Friend Overrides Sub HandleDecodingException(ByVal sSource As String, ByVal e As System.Exception, ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, ByVal sFileName As String, ByVal nFileType As enuFileType)
        If IsDecodingException(e) Then
            'first log the failure
            LogMsg(sSource, "Failed to load the file {0}. Possible corrupted file. Backing up the file...", sFileName)
            ' The request is recorded before the move, so it keeps the original file name and the
            ' full exception text.
            AddFileRequest(sCountry, nSymbolType, nFileType, sFileName, "DECODING ERROR: " & e.ToString)
            'move the file to the ERRFILES! folder of that country
            If File.Exists(sFileName) Then
                Dim sDestinationFile As String, sDestinationPath As String
                sDestinationPath = msRootPath & sCountry & "\ERRFILES!\"
                If Not DirectoryExists(sDestinationPath) Then MkDir(sDestinationPath)
                sDestinationFile = sDestinationPath & System.IO.Path.GetFileName(sFileName)
                ' Copying with overwrite before deleting means the original is removed only after
                ' a copy exists. An earlier backup with the same name is replaced.
                File.Copy(sFileName, sDestinationFile, True)
                File.Delete(sFileName)
                LogMsg(sSource, "{0} file successfully backed up.", sFileName)
            Else
                LogMsg(sSource, "{0} file not found !!!.", sFileName)
            End If
        End If
        Throw New ApplicationException("DECODING FILE ERROR: " & e.Message, e)
    End Sub
#End Region

#Region " Cache management "
    ''' <summary>
    ''' Refreshes the split-file cache of the cache object for this symbol type. Dividends use the
    ''' same routine below with their own list.
    ''' </summary>
    Public Sub LoadSplitFiles(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType)
        Dim oObj As CCachedData
        oObj = GetCacheDataObject(nSymbolType)
        LoadDataFiles(sCountry, nSymbolType, enuFileType.enuSplits, oObj.SplitFiles)
    End Sub
    Public Sub LoadDividendFiles(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType)
        Dim oObj As CCachedData
        oObj = GetCacheDataObject(nSymbolType)
        LoadDataFiles(sCountry, nSymbolType, enuFileType.enuDividends, oObj.DividendFiles)
    End Sub

#Region "Dividends History "
    ''' <summary>
    ''' Walks weekday dates from dStartDate through dEndDate inclusive and keeps, keyed by date,
    ''' each day for which LoadSplits succeeds. If dStartDate is after dEndDate the result is an
    ''' empty list.
    ''' </summary>
    Public Sub GetDividendsHistory(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, _
                                   ByVal bArchive As Boolean, ByVal dStartDate As Date, ByVal dEndDate As Date, _
                                   ByRef colDividendsHistory As SortedList)
        Dim di As Date, colDividendsData As SortedList
        colDividendsHistory = New SortedList(50)
        di = dStartDate
        Do While di <= dEndDate
            ' The True flag passed to LoadSplits here, against False in GetSplitsHistory, is the
            ' only difference between the two history routines.
            If LoadSplits(sCountry, nSymbolType, di, bArchive, True, False, colDividendsData) Then
                colDividendsHistory.Add(di, colDividendsData)
            End If
            di = NextWeekdayDate(di)
        Loop
    End Sub
    Public Sub GetSplitsHistory(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, _
                                ByVal bArchive As Boolean, ByVal dStartDate As Date, ByVal dEndDate As Date, _
                                ByRef colSplitsHistory As SortedList)
        Dim di As Date, colSplitsData As SortedList
        colSplitsHistory = New SortedList(50)
        di = dStartDate
        Do While di <= dEndDate
            If LoadSplits(sCountry, nSymbolType, di, bArchive, False, False, colSplitsData) Then
                colSplitsHistory.Add(di, colSplitsData)
            End If
            di = NextWeekdayDate(di)
        Loop
    End Sub
#End Region

    ''' <summary>
    ''' Brings the sorted cache, keyed by file date, in line with the files on disk. A file is
    ''' reloaded when it is not cached, when its LastWriteTime differs from the cached one, or when
    ''' it has the newest cached date, which is reloaded on every call.
    ''' </summary>
    Private Sub LoadDataFiles(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, ByVal nFileType As enuFileType, ByVal lstCachedFiles As SortedList)
        Dim atFiles() As TypeFileInfo, nNumFiles As Integer, nIndex As Integer
        Dim bFileFound As Boolean, bLastCachedDate As Boolean
        Dim dLastCachedDate As Date, oCachedFile As CCachedFile
        If lstCachedFiles.Count > 0 Then
            'this is the most recently cached date
            dLastCachedDate = CType(lstCachedFiles.GetKey(lstCachedFiles.Count - 1), Date)
        Else
            ' With an empty cache no file date equals Nothing, so only missing files are loaded.
            dLastCachedDate = Nothing
        End If

        'get the file list
        GetFileInfo(nFileType, sCountry, nSymbolType, _
                    Nothing, False, atFiles, nNumFiles)

        'cleanup all cached files that have been deleted
        CleanupNotFoundFiles(lstCachedFiles, atFiles, nNumFiles)

        For nIndex = 0 To nNumFiles - 1
            bLastCachedDate = (atFiles(nIndex).dFileDate = dLastCachedDate)
            bFileFound = lstCachedFiles.Contains(atFiles(nIndex).dFileDate)
            If bFileFound Then
                'check if the cached file has the correct timestamp
                oCachedFile = DirectCast(lstCachedFiles.Item(atFiles(nIndex).dFileDate), CCachedFile)
                ' A changed write time means the file was rewritten. The stale entry is removed
                ' first, so AddFilesToCache can add it again without a duplicate-key error.
                If oCachedFile.LastUpdated <> atFiles(nIndex).dLastUpdated Then
                    'cached file is outdated
                    lstCachedFiles.Remove(atFiles(nIndex).dFileDate)
                    bFileFound = False
                End If
            End If
            'load all files that are not cached or that are the most recently cached file
            If bLastCachedDate OrElse Not bFileFound Then
                AddFilesToCache(lstCachedFiles, sCountry, nSymbolType, nFileType, atFiles(nIndex), bLastCachedDate)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Loads the file and only then replaces the entry. If LoadData fails, an existing newest-date
    ''' entry stays cached. Removing a date that is already gone, after the outdated-file case, does
    ''' nothing in SortedList.
    ''' </summary>
    Private Sub AddFilesToCache(ByVal lstCachedFiles As SortedList, _
                                ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, ByVal nFileType As enuFileType, _
                                ByVal tFileInfo As TypeFileInfo, ByVal bRemoveOld As Boolean)
        If LoadData(nFileType, sCountry, nSymbolType, tFileInfo.dFileDate, tFileInfo.bArchive, tFileInfo.bTimeStamps, tFileInfo.colData) Then
            'remove the old copy
            If bRemoveOld Then lstCachedFiles.Remove(tFileInfo.dFileDate)
            'add an element to the collection
            lstCachedFiles.Add(tFileInfo.dFileDate, New CCachedFile(sCountry, nSymbolType, nFileType, tFileInfo))
        End If
    End Sub
#End Region
End Class
