' Applies downloaded update files to the local history database during a batch download, covering
' subscription or generic data, symbol lists, symbol renames, SQL commands, fundamental fields,
' per-symbol history files and daily quote files. Most steps follow one pattern:
' goDBUpdates.GetFileInfo lists the files of one type, each file goes to goDBCD or goDBUpdates,
' processed files are usually deleted, and the file and overall progress bars advance from the
' overall value captured at the start by a share of dOverallPercent. RenameSymbols takes the same
' rename-record array and count that UpdateSymbolList passes by reference into
' goDBCD.UpdateSymbolInformation. Between items, CheckHistUpdateCanceled, short sleeps and
' Application.DoEvents give the run a chance to stop and keep the window responsive. When
' gbOmniScanEntitled is set and the database is not set for partial batch download, renames and
' history updates are also written to goOneHistoryFile between BeginWrite and EndWrite.
Option Strict Off
Option Explicit On

Imports System.Collections.Specialized
Imports QuariVex.modConstants
Imports QuariVex.modPrilaVikStorage
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ZenveLor
Imports ZenveLor.modLocalize
Imports ZenveLor.modOTFunctions
Imports ZenveLor.modOTError
Imports ZenveLor.modGlobals
Imports VelnoMex
Imports System.Threading

Partial Public Class CBatchDownload

#Region "History Updates"
    ''' <summary>
    ''' Processes every US subscription file, or every generic-update file when bGeneric is True,
    ''' through the matching goDBCD method. The same colFieldsAffected is passed by reference to
    ''' each call, so whatever those calls record there reaches the caller. Returns True only when
    ''' at least one file was listed.
    ''' </summary>
    Private Function UpdateSubscriptionsData(ByVal bGeneric As Boolean, ByVal nSymbolType As enuSymbolType, ByVal dOverallPercent As Double, _
                                             ByRef colFieldsAffected As StringCollection) As Boolean
        Dim tFileInfo() As TypeFileInfo
        Dim lDownloadStart As Long
        Dim nFile As Int32
        Dim nNumFiles As Int32
        Dim nInitialProgress As Int32
        Dim sSymbolType As String
        Dim sScanTypeName As String = Nothing

        sSymbolType = SymbolTypeDisplayName(nSymbolType)
        Me.HistUpdateStatusNotify(enuHistoryUpdateStatus.enuUpdateStatusProgress, TL("%1: Updating Subscriptions Data ...", sSymbolType))
        Log("{0}: Updating Subscriptions Data...", sSymbolType)

        moFrm.SetProgressFile(0)

        lDownloadStart = Date.Now.Ticks

        ' IIf returns Object, and with Option Strict Off it is converted back to enuFileType here.
        ' The 1970 date and the False flag are passed the same way in every GetFileInfo call in
        ' this file except ApplyHistoryUpdates, which passes True.
        goDBUpdates.GetFileInfo(IIf(bGeneric, enuFileType.enuGenericUpdate, enuFileType.enuSubscriptions), "US", nSymbolType, _
                                #1/1/1970#, False, tFileInfo, nNumFiles)
        nInitialProgress = moFrm.ProgressOverall

        ' With zero files the body never runs, the progress bars jump straight to the end value,
        ' and the function returns False.
        For nFile = 0 To nNumFiles - 1
            CheckHistUpdateCanceled()
            ' sScanTypeName keeps the value from the last file, so the timing message after the
            ' loop names only that file's scan type, or nothing when no files were listed.
            sScanTypeName = ParseSubscriptionName(tFileInfo(nFile).sFileName, "PatternScans")
            TraceInfo("{0}: Processing {1} Data ({2})...", sSymbolType, sScanTypeName, tFileInfo(nFile).sFileName)
            moFrm.SetStatusMessageMinor(TL("%1: Processing %2 updates for  %3...", sSymbolType, sScanTypeName, tFileInfo(nFile).dFileDate.ToShortDateString))

            If bGeneric Then
                goDBCD.UpdateGenericData("US", nSymbolType, tFileInfo(nFile).sFileName, colFieldsAffected)
            Else
                goDBCD.UpdateSubscriptionsData("US", nSymbolType, tFileInfo(nFile).sFileName, colFieldsAffected)
            End If
            ' Cancellation is checked again after the database update but before the delete, so if
            ' this check ends the run the current file stays on disk.
            CheckHistUpdateCanceled()
            File.Delete(tFileInfo(nFile).sFileName)
            ' Progress uses the index before the item completes, so it tops out at (n-1)/n; with 4
            ' files and dOverallPercent 20 the overall bar moves by 0, 5, 10 and 15, and the final
            ' step adds the full 20.
            moFrm.SetProgressFile(CInt(100 * nFile / nNumFiles))
            moFrm.SetProgressOverall(nInitialProgress + CInt(dOverallPercent * nFile / nNumFiles))
            ' The pause goes through moUpdateHistThread only when that object exists; DoEvents
            ' then pumps pending window messages.
            If moUpdateHistThread IsNot Nothing Then
                moUpdateHistThread.Sleep(5)
            End If
            Application.DoEvents()
        Next

        TraceTiming(lDownloadStart, String.Format("Updating {0} Data {1} files took ", sScanTypeName, nNumFiles))

        moFrm.SetProgressOverall(nInitialProgress + CInt(dOverallPercent))
        Me.HistUpdateStatusNotify(enuHistoryUpdateStatus.enuUpdateStatusProgress, TL("%1: Update subscriptions completed.", sSymbolType))
        Return nNumFiles > 0
    End Function

    ''' <summary>
    ''' Reads each US symbol-information file into goDBCD.UpdateSymbolInformation with dUpdateDate
    ''' and the True flag. atRenRecs and nNumRenRecs are passed by reference on every call, so the
    ''' rename records gathered there are returned to the caller. Unlike the subscription and SQL
    ''' steps, this loop does not delete the files it processes.
    ''' </summary>
    Private Function UpdateSymbolList(ByVal nSymbolType As enuSymbolType, ByVal dUpdateDate As Date, _
                                     ByVal dOverallPercent As Double, ByRef atRenRecs() As TypeRenameRec, _
                                     ByRef nNumRenRecs As Integer) As Boolean
        Dim tFileInfo() As TypeFileInfo
        Dim lDownloadStart As Long
        Dim nFile As Int32
        Dim nNumFiles As Int32
        Dim nInitialProgress As Int32
        Dim sSymbolType As String

        sSymbolType = SymbolTypeDisplayName(nSymbolType)
        Me.HistUpdateStatusNotify(enuHistoryUpdateStatus.enuUpdateStatusProgress, TL("%1: Updating symbols list...", sSymbolType))
        Log("{0}: Updating symbols list...", sSymbolType)

        moFrm.SetProgressFile(0)

        lDownloadStart = Date.Now.Ticks
        goDBUpdates.GetFileInfo(enuFileType.enuSymbolInfoV2, "US", nSymbolType, _
                                #1/1/1970#, False, tFileInfo, nNumFiles)
        nInitialProgress = moFrm.ProgressOverall

        For nFile = 0 To nNumFiles - 1
            CheckHistUpdateCanceled()
            TraceInfo("{0}: Processing symbols updates ({1})...", sSymbolType, tFileInfo(nFile).sFileName)

            moFrm.SetStatusMessageMinor(TL("%1: Processing symbols updates for  %2...", sSymbolType, tFileInfo(nFile).dFileDate.ToShortDateString))
            goDBCD.UpdateSymbolInformation("US", nSymbolType, tFileInfo(nFile).sFileName, dUpdateDate, True, atRenRecs, nNumRenRecs)
            ' Same progress arithmetic as in UpdateSubscriptionsData: the bar reaches (n-1)/n
            ' inside the loop and the full share only after it.
            moFrm.SetProgressFile(CInt(100 * nFile / nNumFiles))
            moFrm.SetProgressOverall(nInitialProgress + CInt(dOverallPercent * nFile / nNumFiles))
            If moUpdateHistThread IsNot Nothing Then
                moUpdateHistThread.Sleep(5)
            End If
            Application.DoEvents()
        Next

        TraceTiming(lDownloadStart, String.Format("Updating symbols for {0} files took ", nNumFiles))

        moFrm.SetProgressOverall(nInitialProgress + CInt(dOverallPercent))
        Me.HistUpdateStatusNotify(enuHistoryUpdateStatus.enuUpdateStatusProgress, TL("%1: Update symbols completed.", sSymbolType))
        Return nNumFiles > 0
    End Function

    ''' <summary>
    ''' For each rename record, moves the old symbol's history under the new symbol, mirrors the
    ''' change into goOneHistoryFile when the entitlement condition holds, and then renames cached
    ''' data. With no records nothing is written, but the progress bars still jump to the end of
    ''' this step. Returns True only when records were supplied.
    ''' </summary>
    Private Function RenameSymbols(ByVal nSymbolType As enuSymbolType, ByVal dOverallPercent As Double, _
                                   ByVal atRenRecs() As TypeRenameRec, ByVal nNumRenRecs As Integer) As Boolean
        Dim lRenameStart As Long
        Dim nRenRec As Int32
        Dim nInitialProgress As Int32
        Dim sSymbolType As String
        Dim dLastUpdateDate As Date
        Dim dHistUpdateDate As Date
        Dim bwLog As BinaryWriter = Nothing

        sSymbolType = SymbolTypeDisplayName(nSymbolType)
        Me.HistUpdateStatusNotify(enuHistoryUpdateStatus.enuUpdateStatusProgress, TL("%1: Processing symbol's identifiers changes...", sSymbolType))
        Log("{0}: Processing symbol's identifiers changes...", sSymbolType)

        moFrm.SetProgressFile(0)

        lRenameStart = Date.Now.Ticks
        nInitialProgress = moFrm.ProgressOverall

        If nNumRenRecs > 0 Then
            ' The same condition is checked again before each mirrored rename and in the Finally
            ' block, so BeginWrite and EndWrite stay paired only while gbOmniScanEntitled and the
            ' partial-download setting do not change during the loop; otherwise bwLog remains
            ' Nothing. The last-updated date is read for moUpdateHistState.SymbolType, not for the
            ' nSymbolType parameter.
            If gbOmniScanEntitled AndAlso Not goDBCD.IsDatabaseSetForPartialBatchDownload("US", nSymbolType) Then
                bwLog = goOneHistoryFile.BeginWrite
                dLastUpdateDate = goDBCD.LastUpdatedDate("US", moUpdateHistState.SymbolType)
            End If

            Try
                ' Each record is renamed in the order given, so if several records touch the same
                ' symbol, later records see the history saved by earlier ones.
                For nRenRec = 0 To nNumRenRecs - 1
                    CheckHistUpdateCanceled()
                    TraceInfo("{0}: Processing symbol change: {1} => {2}...", sSymbolType, atRenRecs(nRenRec).tOldSym.sSymbol, atRenRecs(nRenRec).tNewSym.sSymbol)
                    dHistUpdateDate = atRenRecs(nRenRec).dRenameDate.AddDays(-1)
                    RenameSymbol(atRenRecs(nRenRec).tOldSym, atRenRecs(nRenRec).tNewSym)
                    If gbOmniScanEntitled AndAlso Not goDBCD.IsDatabaseSetForPartialBatchDownload("US", nSymbolType) Then
                        goOneHistoryFile.RenameSymbol(dLastUpdateDate, atRenRecs(nRenRec).tOldSym, atRenRecs(nRenRec).tNewSym, bwLog)
                    End If

                    moFrm.SetProgressFile(CInt(100 * nRenRec / nNumRenRecs))
                    moFrm.SetProgressOverall(nInitialProgress + CInt(dOverallPercent * nRenRec / nNumRenRecs))
                    If moUpdateHistThread IsNot Nothing Then
                        moUpdateHistThread.Sleep(1)
                    End If
                    Application.DoEvents()
                Next nRenRec

                'renames need to be handle in the cache
                RenameCachedData("US", nSymbolType, atRenRecs, nNumRenRecs)
            Finally
                If gbOmniScanEntitled AndAlso Not goDBCD.IsDatabaseSetForPartialBatchDownload("US", nSymbolType) Then
                    goOneHistoryFile.EndWrite(bwLog)
                End If
            End Try
        End If

        TraceTiming(lRenameStart, String.Format("Symbol changes for {0} symbols took ", nNumRenRecs))

        moFrm.SetProgressOverall(nInitialProgress + CInt(dOverallPercent))
        Me.HistUpdateStatusNotify(enuHistoryUpdateStatus.enuUpdateStatusProgress, TL("%1: Symbol changes completed.", sSymbolType))
        Return nNumRenRecs > 0
    End Function


    ''' <summary>
    ''' Used also by custom code
    ''' </summary>
    Sub RenameSymbol(ByVal tOldSymbol As TypeSymbol, ByVal tNewSymbol As TypeSymbol)
        ' Loads the whole history of both symbols by passing the largest date and count. The old
        ' symbol's bars go to the new symbol, merged with any bars the new symbol already has. The
        ' old symbol's history is not removed here.
        Dim sNativeInfo As String = String.Empty
        Dim tBars() As TypeBar
        Dim tBars1() As TypeBar
        Dim tBars2() As TypeBar
        Dim nNumBars As Int32
        Dim nNumBars1 As Int32
        Dim nNumBars2 As Int32

        Try
            ' When the old symbol has no history there is nothing to move, and the new symbol is
            ' left untouched.
            If Not LoadHistory(tOldSymbol, Date.MaxValue, Int32.MaxValue, tBars2, nNumBars2) Then
                Return
            End If

            ' CombineBars gets the new symbol's bars first and the old symbol's second. If the
            ' merge fails, or the new symbol has no history, only the old symbol's bars are saved,
            ' replacing whatever the new symbol had.
            If LoadHistory(tNewSymbol, Date.MaxValue, Int32.MaxValue, tBars1, nNumBars1) Then
                If Not CombineBars(tBars1, nNumBars1, tBars2, nNumBars2, tBars, nNumBars) Then
                    tBars = tBars2
                    nNumBars = nNumBars2
                End If
            Else
                tBars = tBars2
                nNumBars = nNumBars2
            End If
            SaveNewHistory(tNewSymbol, tBars, nNumBars, True)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Runs each SQL command file listed for the given country through goDBCD.ProcessSQLCommands
    ''' and then deletes it. This loop makes no CheckHistUpdateCanceled call and does not move the
    ''' progress bars. Returns True when at least one file was listed.
    ''' </summary>
    Private Function ProcessSQLCommands(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, ByVal dOverallPercent As Double) As Boolean
        Dim tFileInfo() As TypeFileInfo
        Dim lDownloadStart As Long
        Dim nFile As Int32
        Dim nNumFiles As Int32
        Dim sSymbolType As String

        lDownloadStart = Date.Now.Ticks

        sSymbolType = SymbolTypeDisplayName(nSymbolType)
        goDBUpdates.GetFileInfo(enuFileType.enuSQLCommands, sCountry, nSymbolType, _
                                #1/1/1970#, False, tFileInfo, nNumFiles)
        For nFile = 0 To nNumFiles - 1
            Log("{0}: Processing SQL Commands ({1})...", sSymbolType, tFileInfo(nFile).sFileName)
            moFrm.SetStatusMessageMinor(TL("Processing Database Commands %1...", tFileInfo(nFile).dFileDate.ToShortDateString))
            goDBCD.ProcessSQLCommands(sCountry, nSymbolType, tFileInfo(nFile).sFileName)
            File.Delete(tFileInfo(nFile).sFileName)
            ' Thread.Sleep pauses the calling thread itself, unlike the other loops, which pause
            ' through moUpdateHistThread when it exists.
            Thread.Sleep(5)
            Application.DoEvents()
        Next nFile

        ' TL already substitutes nNumFiles for %1, so String.Format receives a finished string
        ' with no placeholders left.
        TraceTiming(lDownloadStart, String.Format(TL("Processing SQL Commands for %1 files took ", nNumFiles)))

        Return nNumFiles > 0
    End Function

    ''' <summary>
    ''' Updates the data points of every fundamental field returned by goFundamentalScans.GetFields,
    ''' one at a time. Then it raises a single fields-updated event once all fields are done.
    ''' </summary>
    Private Sub UpdateFundamentalFields(ByVal nSymbolType As enuSymbolType, ByVal dOverallPercent As Double)
        Dim atOmniFields() As TypeOmniField
        Dim lDownloadStart As Long
        Dim nField As Int32
        Dim nNumFiles As Int32
        Dim nInitialProgress As Int32
        Dim sSymbolType As String

        sSymbolType = SymbolTypeDisplayName(nSymbolType)

        Me.HistUpdateStatusNotify(enuHistoryUpdateStatus.enuUpdateStatusProgress, TL("%1: Updating fundamental fields...", sSymbolType))
        Log("{0}: Updating fundamental fields...", sSymbolType)

        moFrm.SetProgressFile(0)

        lDownloadStart = Date.Now.Ticks
        nInitialProgress = moFrm.ProgressOverall
        nNumFiles = goFundamentalScans.GetFields(atOmniFields)

        ' The loop bound is the array length, not the value GetFields returns into nNumFiles.
        For nField = 0 To atOmniFields.Length - 1
            CheckHistUpdateCanceled()
            TraceInfo("{0}: Updating field {1}...", sSymbolType, atOmniFields(nField).sName)
            moFrm.SetStatusMessageMinor(TL("Updating field %1...", atOmniFields(nField).sName))
            goFundamentalScans.UpdateFieldDataPoints(atOmniFields(nField))
            moFrm.SetProgressFile(CInt(100 * nField / atOmniFields.Length))
            moFrm.SetProgressOverall(nInitialProgress + CInt(dOverallPercent * nField / atOmniFields.Length))
            If moUpdateHistThread IsNot Nothing Then
                moUpdateHistThread.Sleep(1)
            End If
            Application.DoEvents()
        Next

        ' The event is raised once, after the loop, so listeners are notified after all fields in
        ' the list have been updated.
        goFundamentalScans.RaiseFieldsUpdatedEvent()
        TraceTiming(lDownloadStart, String.Format("Updating {0} fields took ", atOmniFields.Length))
        moFrm.SetProgressOverall(nInitialProgress + CInt(dOverallPercent))
        Me.HistUpdateStatusNotify(enuHistoryUpdateStatus.enuUpdateStatusProgress, TL("%1: Updating fields completed.", sSymbolType))
    End Sub

    ''' <summary>
    ''' Each history update file holds the bars for one symbol. The symbol name is parsed from the
    ''' file, its bars are loaded, sorted and saved as that symbol's new history, and the symbol is
    ''' refreshed in goOneHistoryFile when the entitlement condition holds. Every listed file is
    ''' deleted after its turn, whether or not it was processed.
    ''' </summary>
    Private Sub ApplyHistoryUpdates(ByVal nSymbolType As enuSymbolType, ByVal dOverallPercent As Double)
        Dim tTrash() As TypeBar
        Dim tFileInfo() As TypeFileInfo
        Dim lHistoryStart As Long
        Dim nFile As Int32
        Dim nTrash As Int32
        Dim nNumFiles As Int32
        Dim nInitialProgress As Int32
        Dim sSymbolType As String
        Dim sSymbol As String
        Dim tSymbol As TypeSymbol
        Dim bwLog As BinaryWriter = Nothing

        sSymbolType = SymbolTypeDisplayName(nSymbolType)
        Me.HistUpdateStatusNotify(enuHistoryUpdateStatus.enuUpdateStatusProgress, TL("%1: Applying history updates...", sSymbolType))
        Log("{0}: Applying history updates...", sSymbolType)

        moFrm.SetProgressFile(0)

        lHistoryStart = Date.Now.Ticks
        goDBUpdates.GetFileInfo(enuFileType.enuHistory, "US", nSymbolType, _
                                #1/1/1970#, True, tFileInfo, nNumFiles)
        nInitialProgress = moFrm.ProgressOverall

        If nNumFiles > 0 Then
            If gbOmniScanEntitled AndAlso Not goDBCD.IsDatabaseSetForPartialBatchDownload("US", nSymbolType) Then
                bwLog = goOneHistoryFile.BeginWrite
            End If

            Try
                For nFile = 0 To nNumFiles - 1
                    CheckHistUpdateCanceled()
                    TraceInfo("{0}: Processing history updates ({1})...", sSymbolType, tFileInfo(nFile).sFileName)
                    ' Future symbol names in these files carry {47} and {58} codes, which
                    ' ConvertASCIINameToString turns back into "/" and ":" before the name is
                    ' used.
                    If nSymbolType = enuSymbolType.enuSymbolTypeFuture Then
                        CFileDatabase.ParseHistoryUpdateFileFutures(tFileInfo(nFile).sFileName, Date.MinValue, sSymbol)
                        sSymbol = CBatchDownload.ConvertASCIINameToString(sSymbol)
                    Else
                        CFileDatabase.ParseHistoryUpdateFile(tFileInfo(nFile).sFileName, Date.MinValue, sSymbol)
                    End If
                    moFrm.SetStatusMessageMinor(TL("%1: Processing history updates for  %2...", sSymbolType, sSymbol))

                    tSymbol = New TypeSymbol(sSymbol, "US", "", nSymbolType)
                    ' An empty msDebugSymbol processes every symbol. Otherwise only the matching
                    ' symbol is applied, but the files for all other symbols are still deleted
                    ' further down.
                    If msDebugSymbol.Length = 0 OrElse msDebugSymbol = tSymbol.sSymbol Then
                        If goDBUpdates.LoadHistory(tSymbol, tFileInfo(nFile).sFileName, tTrash, nTrash) Then
                            If nTrash > 0 Then
                                ' Array.Sort orders the bars with TypeBar's own comparison before
                                ' they are saved; an empty result is neither sorted nor skipped.
                                Array.Sort(tTrash)
                            End If

                            SaveNewHistory(tSymbol, tTrash, nTrash, True)
                        End If

                        If gbOmniScanEntitled AndAlso Not goDBCD.IsDatabaseSetForPartialBatchDownload("US", nSymbolType) Then
                            ' The goOneHistoryFile refresh runs even when LoadHistory returned
                            ' False, as long as the symbol passed the debug filter.
                            goOneHistoryFile.UpdateSymbolData(tSymbol, True, True, True, bwLog)
                        End If
                    End If
                    File.Delete(tFileInfo(nFile).sFileName)
                    moFrm.SetProgressFile(CInt(100 * nFile / nNumFiles))
                    moFrm.SetProgressOverall(nInitialProgress + CInt(dOverallPercent * nFile / nNumFiles))
                    If moUpdateHistThread IsNot Nothing Then
                        moUpdateHistThread.Sleep(1)
                    End If
                    Application.DoEvents()
                Next
            Finally
                If gbOmniScanEntitled AndAlso Not goDBCD.IsDatabaseSetForPartialBatchDownload("US", nSymbolType) Then
                    goOneHistoryFile.EndWrite(bwLog)
                End If
            End Try
        End If

        TraceTiming(lHistoryStart, String.Format("Applying history updated for {0} symbol took ", nNumFiles))

        moFrm.SetProgressOverall(nInitialProgress + CInt(dOverallPercent))
        Me.HistUpdateStatusNotify(enuHistoryUpdateStatus.enuUpdateStatusProgress, TL("%1: Apply history updates completed.", sSymbolType))
    End Sub

    ''' <summary>
    ''' Replaces "{47}" with "/" and "{58}" with ":" only when "{58}" occurs after the first
    ''' character. For example, "AB{58}C{47}D" becomes "AB:C/D", while a name that contains only
    ''' {47}, or starts with {58}, comes back unchanged. If a filtered exception is caught, the
    ''' function returns Nothing.
    ''' </summary>
    Public Shared Function ConvertASCIINameToString(ByVal sFileName As String) As String
        Dim sNativeInfo As String = String.Empty
        Try
            Dim sName As String = sFileName
            If sFileName.IndexOf("{58}") > 0 Then
                sName = sFileName.Replace("{47}", "/")
                sName = sName.Replace("{58}", ":")
            End If
            ConvertASCIINameToString = sName

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Writes daily quote files into the history database in chunks of 60 files through
    ''' SaveQuotesForRange. The progress share is split across the chunks by nFilePercent.
    ''' </summary>
    Private Sub SaveQuotes(ByVal nSymbolType As enuSymbolType, ByVal dOverallPercent As Double)
        Dim tFileInfo() As TypeFileInfo
        Dim daLastUpdate As Date
        Dim lHistoryStart As Long
        Dim nInitialProgress As Integer
        Dim nInitialOverallProgress As Int32
        Dim nNumFiles As Int32
        Dim nFilePercent As Int32
        Dim nChunkStart As Int32
        Dim nChunkSize As Int32
        Dim sSymbolType As String

        sSymbolType = SymbolTypeDisplayName(nSymbolType)

        Me.HistUpdateStatusNotify(enuHistoryUpdateStatus.enuUpdateStatusProgress, TL("%1: Updating the history database...", sSymbolType))
        Log("{0}: Updating the history database...", sSymbolType)

        moFrm.SetProgressFile(0)

        lHistoryStart = Date.Now.Ticks
        goDBUpdates.GetFileInfo(enuFileType.enuQuote, "US", nSymbolType, _
                                #1/1/1970#, False, tFileInfo, nNumFiles)
        nInitialOverallProgress = moFrm.ProgressOverall

        daLastUpdate = goDBCD.LastCompleteDate("US", nSymbolType)
        If nNumFiles > 0 Then
            ' If the last listed file is dated after the last complete date, it is left out of
            ' this run. It is not deleted, because deletion only covers the ranges actually
            ' processed.
            If tFileInfo(nNumFiles - 1).dFileDate.Date > daLastUpdate.Date Then
                nNumFiles -= 1
            End If
        End If

        ' Example: 120 files gives CInt(2) = 2, so each of the two 60-file chunks gets 50 points
        ' of the file bar and half of dOverallPercent; below 90 files the value is 1.
        nFilePercent = Math.Max(CInt(nNumFiles / 60), 1)
        moFrm.SetProgressFile(0)

        ' Do…Loop While runs at least once, so with zero files SaveQuotesForRange is still called
        ' with a count of 0; its arrays are then empty and its loops do nothing.
        Do
            If nChunkStart + 60 > nNumFiles Then
                nChunkSize = nNumFiles - nChunkStart
            Else
                nChunkSize = 60
            End If

            SaveQuotesForRange(nSymbolType, tFileInfo, nChunkStart, nChunkSize, 100 / nFilePercent, dOverallPercent / nFilePercent)
            nChunkStart += nChunkSize
        Loop While nChunkStart < nNumFiles

        moFrm.SetProgressOverall(nInitialOverallProgress + CInt(dOverallPercent))
        Me.HistUpdateStatusNotify(enuHistoryUpdateStatus.enuUpdateStatusProgress, TL("%1: Update history database completed.", sSymbolType))
    End Sub

    ''' <summary>
    ''' Works in two phases. First, each file's quotes are loaded into htHistoryCache and grouped by
    ''' symbol into CMultiBars, with each bar dated by its file's date. Second, for each symbol, the
    ''' history summary is set, the bars are appended to the history, and the symbol is removed from
    ''' every file's quote list. Finally, all files in the range are deleted.
    ''' </summary>
    Private Sub SaveQuotesForRange(ByVal nSymbolType As enuSymbolType, ByVal atFileInfo() As TypeFileInfo, _
                                         ByVal nStartIndex As Integer, ByVal nCount As Integer, ByVal dFilePercent As Double, _
                                         ByVal dOverallPercent As Double)
        Dim lDownloadStart As Long
        Dim htHistoryCache() As SortedList
        Dim tMultiBars As CMultiBars
        Dim tBar As TypeBar
        Dim tHistoryInfo As TypeHistoryInfo
        Dim tCompleteSymbols As SortedList
        Dim tQuote As CSymbolQuote
        Dim nFile As Integer
        Dim nSymbol As Integer
        Dim nInitialProgress As Integer
        Dim nInitialOverallProgress As Integer
        Dim sSymbolType As String

        sSymbolType = SymbolTypeDisplayName(nSymbolType)

        lDownloadStart = Date.Now.Ticks
        tCompleteSymbols = New SortedList(10000)
        ReDim htHistoryCache(nCount - 1)

        For nFile = 0 To nCount - 1
            CheckHistUpdateCanceled()
            TraceInfo("{0}: Pre-processing quotes ({1})...", sSymbolType, atFileInfo(nFile + nStartIndex).sFileName)
            moFrm.SetStatusMessageMinor(TL("%1: Pre-processing quotes for  %2...", sSymbolType, atFileInfo(nFile + nStartIndex).dFileDate.ToShortDateString))

            'load the quotes from the file
            goDBUpdates.LoadQuotes("US", nSymbolType, atFileInfo(nFile + nStartIndex).dFileDate, False, htHistoryCache(nFile))

            'put the quotes into the memory cache 
            For nSymbol = 0 To htHistoryCache(nFile).Count - 1
                CheckHistUpdateCanceled()
                tQuote = CType(htHistoryCache(nFile).GetByIndex(nSymbol), CSymbolQuote)
                If msDebugSymbol.Length = 0 OrElse msDebugSymbol = tQuote.tSymbol.sSymbol Then
                    ' SortedList.Item returns Nothing for a missing key, so the first quote seen
                    ' for a symbol creates its CMultiBars, sized for one bar per file in the
                    ' range.
                    tMultiBars = CType(tCompleteSymbols.Item(tQuote.tSymbol), CMultiBars)

                    If tMultiBars Is Nothing Then
                        tMultiBars = New CMultiBars(tQuote.tSymbol, nCount)
                        tCompleteSymbols.Add(tQuote.tSymbol, tMultiBars)
                    End If

                    ' tBar is a single variable reused for every quote; both of its fields are
                    ' overwritten each time before AddBar receives it.
                    With tBar
                        .tQuote = tQuote.tQuote
                        .dDate = atFileInfo(nFile + nStartIndex).dFileDate
                    End With
                    tMultiBars.AddBar(tBar, False)
                End If
            Next nSymbol
            ' In silent mode the pause is made through moUpdateHistThread without the Nothing
            ' check used elsewhere.
            If mbSilent Then
                moUpdateHistThread.Sleep(5)
            End If
        Next nFile

        'foreach symbol, add its quotes to the history
        moFrm.SetStatusMessageMinor(TL("%1: Adding the quotes to the history database...", sSymbolType))
        nInitialProgress = moFrm.ProgressFile
        nInitialOverallProgress = moFrm.ProgressOverall
        For nSymbol = 0 To tCompleteSymbols.Count - 1
            CheckHistUpdateCanceled()
            tMultiBars = CType(tCompleteSymbols.GetByIndex(nSymbol), CMultiBars)

            'get the symbol information.
            tHistoryInfo.dStartDate = tMultiBars.Bars(0).dDate
            tHistoryInfo.dEndDate = tMultiBars.Bars(tMultiBars.NumBars - 1).dDate
            tHistoryInfo.tLastBar = tMultiBars.Bars(tMultiBars.NumBars - 1).tQuote

            If tMultiBars.NumBars > 1 Then
                tHistoryInfo.fPrevClose = tMultiBars.Bars(tMultiBars.NumBars - 2).tQuote.fClose
            Else
                ' Single.MinValue marks that this chunk holds only one bar for the symbol, so no
                ' previous close is available from it.
                tHistoryInfo.fPrevClose = Single.MinValue
            End If
            ' Only the type of the symbol inside tHistoryInfo is set; the symbol name goes to
            ' SetHistoryInfo as a separate argument.
            tHistoryInfo.tSymbol.nType = nSymbolType

            goDBCD.SetHistoryInfo("US", nSymbolType, tMultiBars.Symbol.sSymbol, tHistoryInfo, False)
            CheckHistUpdateCanceled()

            If mbSilent Then
                moUpdateHistThread.Sleep(5)
            End If

            goDBUpdates.AppendHistory(tMultiBars.Symbol, tMultiBars.Bars, tMultiBars.NumBars)
            For nFile = 0 To nCount - 1
                ' After removal, each file's list holds only symbols not yet appended. Every 500th
                ' symbol, those remaining lists are passed to goDBUpdates.SaveQuotes for each file
                ' date in the range.
                htHistoryCache(nFile).Remove(tMultiBars.Symbol.sSymbol)
                If nSymbol > 0 AndAlso nSymbol Mod 500 = 0 Then
                    'save the quotes
                    goDBUpdates.SaveQuotes("US", nSymbolType, atFileInfo(nFile + nStartIndex).dFileDate, False, htHistoryCache(nFile))
                    If moUpdateHistThread IsNot Nothing Then
                        moUpdateHistThread.Sleep(1)
                    End If
                End If
            Next

            If mbSilent Then
                moUpdateHistThread.Sleep(5)
            Else
                ' Example: with dFilePercent 50, a start of 0, symbol 400 of 1000 and
                ' dOverallPercent 10, the file bar becomes CInt(50*400/1000) = 20 and the overall
                ' bar rises by CInt(10*0.5*0.4) = 2.
                If nSymbol Mod 100 = 0 Then
                    moFrm.SetProgressFile(nInitialProgress + CInt(dFilePercent * nSymbol / tCompleteSymbols.Count))
                    moFrm.SetProgressOverall(nInitialOverallProgress + CInt(dOverallPercent * (dFilePercent * 0.01) * nSymbol / tCompleteSymbols.Count))
                    CheckHistUpdateCanceled()
                    If moUpdateHistThread IsNot Nothing Then
                        moUpdateHistThread.Sleep(5)
                    End If
                    Application.DoEvents()
                End If
            End If
        Next nSymbol

        ' The files in the range are deleted only after every symbol has been appended, so a run
        ' stopped in either phase leaves them on disk.
        For nFile = nStartIndex To nStartIndex + nCount - 1
            File.Delete(atFileInfo(nFile).sFileName)
        Next

        TraceTiming(lDownloadStart, String.Format("Update history for {0} quote files, {1} symbols took ", nCount, tCompleteSymbols.Count))
        ' The overall start value was captured before the second phase, so this adds the chunk's
        ' full share on top of that value.
        moFrm.SetProgressOverall(nInitialOverallProgress + CInt(dOverallPercent))
    End Sub
#End Region

End Class
