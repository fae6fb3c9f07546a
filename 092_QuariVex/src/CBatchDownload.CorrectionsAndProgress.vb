' Private helpers of the batch download. They merge downloaded correction files into per-symbol
' bar lists and write those lists to the history databases, and they merge split or dividend files
' into one saved list. They also maintain the cached history file through goOneHistoryFile and
' raise cancellation as a CNSException. The rest weights the progress steps, computes the progress
' share of each symbol type, and passes status and progress callbacks on to the form in moFrm.
' Most methods share moFrm, moUpdateHistThread, mbSilent and mbMaintenance, and each long loop
' checks for cancellation on every pass.
Option Strict On
Option Explicit On

Imports System.IO
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex


Partial Public Class CBatchDownload

#Region " Private Methods "

    ''' <summary>
    ''' Reads every correction file and groups its bars by symbol into two SortedLists keyed by
    ''' tSymbol. Bars dated on or before the goDBCD.LastHistDate date go to slCorrectionsPre and are
    ''' written through goDBCD.UpdateHistory. Later bars go to slCorrectionsPost and are written
    ''' through goDBUpdates.UpdateHistory. The correction files are deleted last. dOverallPercent is
    ''' the span of overall progress this step may add.
    ''' </summary>
    Private Sub ApplyCorrections(ByVal nSymbolType As enuSymbolType, ByVal dOverallPercent As Double)
        Dim sSymbolType As String

        sSymbolType = modPrilaVikStorage.SymbolTypeDisplayName(nSymbolType)

        Dim asFiles() As TypeFileInfo
        Dim oHistBarLoader As CBatchDownload.CMultiBars
        Dim oSymbolCorrection As CSymbolCorrection
        Dim sl As SortedList, slDest As SortedList
        Dim slCorrectionsPre As SortedList
        Dim slCorrectionsPost As SortedList
        Dim nSC As Integer
        Dim nC As Integer
        Dim nNumFiles As Integer
        Dim dLastDate As Date
        Dim nTicks As Long
        Dim nF As Integer

        HistUpdateStatusNotify(enuHistoryUpdateStatus.enuMessage, TL("%1: Applying price corrections...", sSymbolType))
        Log("{0}: Applying price corrections...", sSymbolType)
        moFrm.SetProgressFile(0)
        ' Start time for the TraceTiming call at the end.
        nTicks = DateTime.Now.Ticks

        ' 100 is only the starting capacity; SortedList grows as symbols are added.
        slCorrectionsPost = New SortedList(100)
        slCorrectionsPre = New SortedList(100)

        ' Fills asFiles and nNumFiles; only the first nNumFiles entries of asFiles are read below,
        ' and with no files both lists stay empty.
        goDBUpdates.GetFileInfo(enuFileType.enuCorrections, "US", nSymbolType, _
                                    New Date(1970, 1, 1), False, asFiles, nNumFiles)
        ' iterate files by date...so we don't overwrite corrections prior to the most recent that has been uploaded...

        For nF = 0 To nNumFiles - 1
            ' A cancel throws out of the method before anything is written, so every correction
            ' file is kept for a later run.
            CheckHistUpdateCanceled()

            TraceInfo("{0}: Pre-processing corrections ({1})...", sSymbolType, asFiles(nF).sFileName)
            moFrm.SetStatusMessageMinor(TL("%1: Pre-processing corrections for  %2...", sSymbolType, asFiles(nF).dFileDate.ToShortDateString))
            ' gather the corrections for the file date
            ' get the latest date that is in the quote database for the symbol type
            sl = Nothing
            ' Read again for each file and cut to midnight, so a bar on the last history day
            ' itself counts as Pre.
            dLastDate = goDBCD.LastHistDate("US", nSymbolType).Date
            ' Get the corrections in the correction files that would apply to data in the quote database (in the "CD" database)
            goDBUpdates.LoadCorrections("US", nSymbolType, False, asFiles(nF).dFileDate, _
                                        False, sl)
            ' Extract the corrections for the correction file ("File")...
            ' This is complicated since the correction's effect depends on where in the history it is being applied.
            For nSC = 0 To sl.Count - 1
                CheckHistUpdateCanceled()

                oSymbolCorrection = CType(sl.GetByIndex(nSC), CSymbolCorrection)
                ' An empty msDebugSymbol lets every symbol through; otherwise only corrections for
                ' that one symbol are collected.
                If msDebugSymbol.Length = 0 OrElse msDebugSymbol = oSymbolCorrection.tSymbol.sSymbol Then
                    ' Splits by date per bar. With dLastDate = 2 May, a bar dated 2 May goes to
                    ' the Pre list and one dated 3 May goes to the Post list, so one symbol can
                    ' appear in both lists.
                    For nC = 0 To oSymbolCorrection.nNumCorrections - 1
                        ' the list of corrections to apply to the time frame is in oSymbolCorrection.atCorrections(c)
                        If oSymbolCorrection.atCorrections(nC).tBar.dDate <= dLastDate Then
                            slDest = slCorrectionsPre
                        Else
                            slDest = slCorrectionsPost
                        End If
                        ' The SortedList indexer returns Nothing for a missing key, so the first
                        ' bar of a symbol in a given list creates its CMultiBars, built with the
                        ' symbol and the file count.
                        oHistBarLoader = CType(slDest(oSymbolCorrection.tSymbol), CBatchDownload.CMultiBars)
                        ' obtain list from corrections list for the symbol 
                        If oHistBarLoader Is Nothing Then
                            oHistBarLoader = New CBatchDownload.CMultiBars(oSymbolCorrection.tSymbol, nNumFiles)
                            slDest.Add(oSymbolCorrection.tSymbol, oHistBarLoader)
                        End If

                        ' Bars are appended in the order the files come back from GetFileInfo, so
                        ' for one symbol the bars of an earlier file come before those of a later
                        ' one.
                        oHistBarLoader.AddBar(oSymbolCorrection.atCorrections(nC).tBar, True)
                    Next nC
                End If
            Next nSC

        Next nF

        ' Both write loops add a fraction of dOverallPercent on top of this starting value instead
        ' of replacing it.
        Dim nStartProgressFileSymbols As Integer = moFrm.ProgressOverall
        moFrm.SetStatusMessageMinor(TL("%1: Applying corrections to the history database...", sSymbolType))
        ' Pre...since we are going from start to finish
        For nC = 0 To slCorrectionsPre.Count - 1
            CheckHistUpdateCanceled()

            ' obtain list from corrections list for the symbol 
            oHistBarLoader = CType(slCorrectionsPre.GetByIndex(nC), CBatchDownload.CMultiBars)
            ' Pre bars fall within the range already held by goDBCD, so they go to that database.
            goDBCD.UpdateHistory(oHistBarLoader.Symbol, oHistBarLoader.Bars, oHistBarLoader.NumBars, False)
            ' Silent runs only yield for 1 ms per symbol and skip all form updates.
            If mbSilent Then
                moUpdateHistThread.Sleep(1)
            Else
                ' Form updates happen every 10th symbol. With 30 Pre and 20 Post symbols, nC = 10
                ' gives file progress 100*10/50 = 20 and overall start + 0.2*dOverallPercent. When
                ' both lists are empty neither loop runs, so the division by zero never happens.
                If nC Mod 10 = 0 Then
                    moFrm.SetProgressFile(CInt((100 * nC / (slCorrectionsPre.Count + slCorrectionsPost.Count))))
                    moFrm.SetProgressOverall(nStartProgressFileSymbols + CInt(dOverallPercent * nC / (slCorrectionsPre.Count + slCorrectionsPost.Count)))
                    If moUpdateHistThread IsNot Nothing Then moUpdateHistThread.Sleep(5)
                    Application.DoEvents()
                End If
            End If
        Next nC

        For nC = 0 To slCorrectionsPost.Count - 1
            CheckHistUpdateCanceled()

            ' obtain list from corrections list for the symbol 
            oHistBarLoader = CType(slCorrectionsPost.GetByIndex(nC), CBatchDownload.CMultiBars)
            ' Post bars are newer than the goDBCD history, so they go to goDBUpdates instead.
            goDBUpdates.UpdateHistory(oHistBarLoader.Symbol, oHistBarLoader.Bars, oHistBarLoader.NumBars, False)
            If mbSilent Then
                moUpdateHistThread.Sleep(1)
            Else
                If nC Mod 10 = 0 Then
                    ' Offset by the Pre count so the bar keeps rising. With 30 Pre, nC = 10 gives
                    ' 100*40/50 = 80.
                    moFrm.SetProgressFile(CInt((100 * (slCorrectionsPre.Count + nC) / (slCorrectionsPre.Count + slCorrectionsPost.Count))))
                    moFrm.SetProgressOverall(nStartProgressFileSymbols + CInt(dOverallPercent * (slCorrectionsPre.Count + nC) / (slCorrectionsPre.Count + slCorrectionsPost.Count)))
                    If moUpdateHistThread IsNot Nothing Then moUpdateHistThread.Sleep(5)
                    Application.DoEvents()
                End If
            End If
        Next nC

        ' Deletion comes only after both lists are fully written; a cancel or failure above skips
        ' it.
        For nF = 0 To nNumFiles - 1
            File.Delete(asFiles(nF).sFileName)
        Next
        TraceTiming(nTicks, String.Format("Applying corrections for {0} correction files, {1} symbols took ", nNumFiles, slCorrectionsPre.Count + slCorrectionsPost.Count))
        ' Sets the full span, because the loops report only every 10th symbol and never reach
        ' 100%.
        moFrm.SetProgressOverall(nStartProgressFileSymbols + CInt(dOverallPercent))


        HistUpdateStatusNotify(enuHistoryUpdateStatus.enuMessage, TL("%1: Apply corrections completed.", sSymbolType))

    End Sub

    ''' <summary>
    ''' Merges every non-archive split file, or dividend file when bDividends is True, into one
    ''' SortedList keyed by the symbol string. It saves that list once with the date of the last
    ''' merged file and the archive flag True, then deletes the merged source files. Archive files
    ''' are never read or deleted.
    ''' </summary>
    Private Sub CompactSplitFiles(ByVal nSymbolType As enuSymbolType, ByVal bDividends As Boolean, ByVal dOverallPercent As Double)

        Dim sSymbolType As String
        sSymbolType = modPrilaVikStorage.SymbolTypeDisplayName(nSymbolType)

        Dim asFiles() As TypeFileInfo
        Dim oSplit As CSymbolSplit
        Dim sl As SortedList
        Dim slCompacted As SortedList
        Dim dNewestDate As Date = Date.MinValue
        Dim nTicks As Long
        Dim nNumFiles As Integer

        HistUpdateStatusNotify(enuHistoryUpdateStatus.enuMessage, TL("%1: Compacting %2...", sSymbolType, CStr(IIf(bDividends, "dividends", "splits"))))
        Log("{0}: Compacting {1}...", sSymbolType, CStr(IIf(bDividends, "dividends", "splits")))
        moFrm.SetProgressFile(0)

        nTicks = DateTime.Now.Ticks

        ' IIf returns Object, so the chosen file type has to be converted back with CType.
        goDBUpdates.GetFileInfo(CType(IIf(bDividends, enuFileType.enuDividends, enuFileType.enuSplits), enuFileType), "US", nSymbolType, _
                                                        New Date(1970, 1, 1), False, asFiles, nNumFiles)
        Dim nIndexDest As Integer
        ' Progress below is added on top of this value, as in ApplyCorrections.
        Dim nStartOverallProgress As Integer = moFrm.ProgressOverall
        If nNumFiles > 0 Then
            slCompacted = New SortedList
            ' add the dividends list to the compact list
            For nIndexDest = 0 To nNumFiles - 1
                CheckHistUpdateCanceled()

                ' Archive files are skipped, but the progress update after this block still counts
                ' them.
                If asFiles(nIndexDest).bArchive = False Then

                    TraceInfo("{0}: Compacting {1} ({2})...", sSymbolType, _
                              CStr(IIf(bDividends, "dividends", "splits")), asFiles(nIndexDest).sFileName)
                    moFrm.SetStatusMessageMinor(TL("%1: Compacting %2 for %3...", sSymbolType, CStr(IIf(bDividends, "dividends", "splits")), asFiles(nIndexDest).dFileDate.ToShortDateString))
                    sl = Nothing
                    goDBUpdates.LoadSplits("US", nSymbolType, _
                                            asFiles(nIndexDest).dFileDate, asFiles(nIndexDest).bArchive, _
                                            bDividends, False, _
                                            sl)
                    Dim nIndexSplit As Integer
                    For nIndexSplit = 0 To sl.Count - 1
                        oSplit = CType(sl.GetByIndex(nIndexSplit), CSymbolSplit)
                        ' The first CSymbolSplit seen for a symbol is stored as is; the splits of
                        ' later files are appended into that same object through Add.
                        If slCompacted.Contains(oSplit.tSymbol.sSymbol) Then
                            ' add the array of splits into the existing array
                            Dim oExistingSplit As CSymbolSplit
                            oExistingSplit = CType(slCompacted.Item(oSplit.tSymbol.sSymbol), CSymbolSplit)
                            oExistingSplit.Add(oSplit.atSplits, oSplit.nNumSplits)
                        Else
                            slCompacted.Add(oSplit.tSymbol.sSymbol, oSplit)
                        End If
                    Next
                    ' Takes the date of the last non-archive file in GetFileInfo order, which
                    ' becomes the date of the compacted file.
                    dNewestDate = asFiles(nIndexDest).dFileDate
                End If
                ' Uses the index before it is counted, so with 4 files the bar shows 0, 25, 50 and
                ' 75; the end of the method fills the rest.
                moFrm.SetProgressFile(CInt(100 * nIndexDest / nNumFiles))
                moFrm.SetProgressOverall(nStartOverallProgress + CInt(dOverallPercent * nIndexDest / nNumFiles))
                If moUpdateHistThread IsNot Nothing Then moUpdateHistThread.Sleep(1)
                Application.DoEvents()
            Next
            ' save the compact list if we actually found any dividend files...
            If dNewestDate <> Date.MinValue Then
                goDBUpdates.SaveSplits("US", nSymbolType, dNewestDate, _
                                         True, bDividends, False, _
                                         slCompacted)
                ' Deletes only after SaveSplits returns, so a throw from the save leaves the
                ' source files in place; a cancel in the loop also leaves them, since it throws
                ' before this point.
                For nIndexDest = 0 To nNumFiles - 1
                    If asFiles(nIndexDest).bArchive = False Then

                        File.Delete(asFiles(nIndexDest).sFileName)
                    End If
                Next
            End If

        End If
        TraceTiming(nTicks, String.Format("Compacting for {0} {1} files took ", nNumFiles, CStr(IIf(bDividends, "dividend", "split"))))
        moFrm.SetProgressOverall(nStartOverallProgress + CInt(dOverallPercent))
        ' The same completion text is shown for dividends and for splits.
        HistUpdateStatusNotify(enuHistoryUpdateStatus.enuMessage, TL("%1: Apply splits completed.", sSymbolType))

    End Sub


    ''' <summary>
    ''' Builds the cached history file only when it doesn't exist yet and the database isn't set for
    ''' partial batch download. In maintenance mode ProcessIsCancelled is registered as the cancel
    ''' callback, status reporting is off and cancel is on; in other modes status is on and cancel
    ''' is off.
    ''' </summary>
    Private Sub CreateCacheFile(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType)
        ' create a cached file if it doesn;t exist for the symbol type
        If goDBCD.IsDatabaseSetForPartialBatchDownload(sCountry, nSymbolType) Then Exit Sub
        If goOneHistoryFile Is Nothing Then Exit Sub
        If goOneHistoryFile.Exists Then Exit Sub

        If mbMaintenance Then
            goOneHistoryFile.InitializeStatus(Nothing, Nothing, AddressOf ProcessIsCancelled, Nothing)
        End If
        goOneHistoryFile.StatusEnabled = Not mbMaintenance
        goOneHistoryFile.CancelEnabled = mbMaintenance

        goOneHistoryFile.Create()
    End Sub

    ''' <summary>
    ''' Refreshes an existing cache file by loading it and saving it again, with the same guards and
    ''' status and cancel setup as CreateCacheFile, except that the file must already exist.
    ''' </summary>
    Private Sub UpdateCacheFile(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType)

        ' if the cache file exists and the DB hasn't been set for archive, update it
        If goOneHistoryFile Is Nothing Then Exit Sub
        If goOneHistoryFile.Exists = False Then Exit Sub
        If goDBCD.IsDatabaseSetForPartialBatchDownload(sCountry, nSymbolType) Then Exit Sub

        If mbMaintenance Then
            goOneHistoryFile.InitializeStatus(Nothing, Nothing, AddressOf ProcessIsCancelled, Nothing)
        End If
        goOneHistoryFile.StatusEnabled = Not mbMaintenance
        goOneHistoryFile.CancelEnabled = mbMaintenance

        goOneHistoryFile.Load()
        goOneHistoryFile.Save()
    End Sub
    ''' <summary>
    ''' Applies the saved data to an existing cache file and then unloads it, with the same guards
    ''' and status and cancel setup as UpdateCacheFile.
    ''' </summary>
    Private Sub UpdateCacheFileComplete(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType)

        If goOneHistoryFile Is Nothing Then Exit Sub
        If goOneHistoryFile.Exists = False Then Exit Sub
        If goDBCD.IsDatabaseSetForPartialBatchDownload(sCountry, nSymbolType) Then Exit Sub

        If mbMaintenance Then
            goOneHistoryFile.InitializeStatus(Nothing, Nothing, AddressOf ProcessIsCancelled, Nothing)
        End If
        goOneHistoryFile.StatusEnabled = Not mbMaintenance
        goOneHistoryFile.CancelEnabled = mbMaintenance

        goOneHistoryFile.UpdateWithSavedData()
        goOneHistoryFile.Unload()
    End Sub


    ''' <summary>
    ''' Returns only when nothing is cancelled and the update thread exists and has neither MustStop
    ''' nor Canceled set. A Nothing moUpdateHistThread therefore throws as a user abort, so this
    ''' check suits only code that runs while that thread object is set.
    ''' </summary>
    Private Sub CheckHistUpdateCanceled()

        If ProcessIsCancelled() = False AndAlso _
        moUpdateHistThread IsNot Nothing AndAlso moUpdateHistThread.MustStop = False AndAlso _
        moUpdateHistThread.Canceled = False Then Exit Sub

        Throw New CNSException(enuNSError.enuUserAbort)
    End Sub

    ''' <summary>
    ''' Checks only ProcessIsCancelled, so unlike CheckHistUpdateCanceled it works without an update
    ''' thread.
    ''' </summary>
    Private Sub CheckUpdateCanceled()

        If ProcessIsCancelled() = False Then
            Exit Sub
        End If

        Throw New CNSException(enuNSError.enuUserAbort)
    End Sub


    ''' <summary>
    ''' Fills madProcessPercent with the share of overall progress given to each step, choosing one
    ''' of four tables by whether OmniScans run outside maintenance and whether history is updated.
    ''' </summary>
    Private Sub SetPercentageStatusValues(ByVal bOmniScans As Boolean, ByVal bMaintenance As Boolean, ByVal bHistUpdate As Boolean)

        ' And evaluates both sides here, which is harmless because both are plain Boolean values.
        If bOmniScans And bMaintenance = False Then

            If bHistUpdate Then
                ' this includes omniscans

                madProcessPercent(CInt(enuBatchDownloadProcess.enuConnectDalriza)) = 0.05
                madProcessPercent(CInt(enuBatchDownloadProcess.enuLoginFTP)) = 0.03
                madProcessPercent(CInt(enuBatchDownloadProcess.enuLoadSymbology)) = 0.07
                madProcessPercent(CInt(enuBatchDownloadProcess.enuLoadPortfolio)) = 0.05
                madProcessPercent(CInt(enuBatchDownloadProcess.enuLoadCountryList)) = 0.05
                madProcessPercent(CInt(enuBatchDownloadProcess.enuDownloadData)) = 0.05
                madProcessPercent(CInt(enuBatchDownloadProcess.enuProcessOmniScans)) = 0.4
                ' Don't use these!
                madProcessPercent(CInt(enuBatchDownloadProcess.enuDownloadFinancials)) = 0
                madProcessPercent(CInt(enuBatchDownloadProcess.enuLoadMarketWatch)) = 0
                madProcessPercent(CInt(enuBatchDownloadProcess.enuSplitsDividends)) = 0.1
                madProcessPercent(CInt(enuBatchDownloadProcess.enuUpdateHistory)) = 0.05
                madProcessPercent(CInt(enuBatchDownloadProcess.enuPostProcessing)) = 0.15
            Else
                ' other folks keep low-end users happy...don;t updated unless necessary.
                madProcessPercent(CInt(enuBatchDownloadProcess.enuConnectDalriza)) = 0.2
                madProcessPercent(CInt(enuBatchDownloadProcess.enuLoginFTP)) = 0.03
                madProcessPercent(CInt(enuBatchDownloadProcess.enuLoadSymbology)) = 0.07
                madProcessPercent(CInt(enuBatchDownloadProcess.enuLoadPortfolio)) = 0.05
                madProcessPercent(CInt(enuBatchDownloadProcess.enuLoadCountryList)) = 0.05
                madProcessPercent(CInt(enuBatchDownloadProcess.enuDownloadData)) = 0.1
                madProcessPercent(CInt(enuBatchDownloadProcess.enuProcessOmniScans)) = 0.05
                madProcessPercent(CInt(enuBatchDownloadProcess.enuDownloadFinancials)) = 0
                madProcessPercent(CInt(enuBatchDownloadProcess.enuLoadMarketWatch)) = 0
                madProcessPercent(CInt(enuBatchDownloadProcess.enuSplitsDividends)) = 0.15
                madProcessPercent(CInt(enuBatchDownloadProcess.enuUpdateHistory)) = 0.05
                madProcessPercent(CInt(enuBatchDownloadProcess.enuPostProcessing)) = 0.25
            End If

        Else
            If bHistUpdate Then
                ' This table and the next leave the split/dividend, update-history and
                ' post-processing entries untouched, so those keep whatever values they held
                ' before.
                madProcessPercent(CInt(enuBatchDownloadProcess.enuConnectDalriza)) = 0.08
                madProcessPercent(CInt(enuBatchDownloadProcess.enuLoginFTP)) = 0
                madProcessPercent(CInt(enuBatchDownloadProcess.enuLoadSymbology)) = 0
                madProcessPercent(CInt(enuBatchDownloadProcess.enuLoadPortfolio)) = 0.02
                madProcessPercent(CInt(enuBatchDownloadProcess.enuLoadCountryList)) = 0.6
                madProcessPercent(CInt(enuBatchDownloadProcess.enuDownloadData)) = 0.05
                madProcessPercent(CInt(enuBatchDownloadProcess.enuProcessOmniScans)) = 0.05
                madProcessPercent(CInt(enuBatchDownloadProcess.enuDownloadFinancials)) = 0.15
                madProcessPercent(CInt(enuBatchDownloadProcess.enuLoadMarketWatch)) = 0.04

            Else
                ' other folks keep low-end users happy...don;t updated unless necessary.
                madProcessPercent(CInt(enuBatchDownloadProcess.enuConnectDalriza)) = 0.33
                madProcessPercent(CInt(enuBatchDownloadProcess.enuLoginFTP)) = 0
                madProcessPercent(CInt(enuBatchDownloadProcess.enuLoadSymbology)) = 0
                madProcessPercent(CInt(enuBatchDownloadProcess.enuLoadPortfolio)) = 0.33
                madProcessPercent(CInt(enuBatchDownloadProcess.enuLoadCountryList)) = 0
                madProcessPercent(CInt(enuBatchDownloadProcess.enuDownloadData)) = 0
                madProcessPercent(CInt(enuBatchDownloadProcess.enuProcessOmniScans)) = 0
                madProcessPercent(CInt(enuBatchDownloadProcess.enuDownloadFinancials)) = 0.28
                madProcessPercent(CInt(enuBatchDownloadProcess.enuLoadMarketWatch)) = 0.05
            End If
        End If
    End Sub

    ''' <summary>
    ''' Byte-count callback for a transfer. With 500 of 2000 bytes, mnProgressInitial 40 and
    ''' mdProgressFraction 20, the file bar shows 25 and the overall bar 40 + 20*0.25 = 45. A total
    ''' of zero or less is ignored, which also keeps the division safe.
    ''' </summary>
    Private Sub DalrizaTransferProgress(ByVal oSender As Object, ByVal lTotalBytes As Long, ByVal lNumBytesTransfered As Long)

        Dim sBuf As String = String.Empty

        ' The filter calls FilterNativeException with the current exception pointers and its text
        ' in sBuf. Only exceptions it accepts are caught and logged with that text; all others
        ' propagate to the caller.
        Try
            If lTotalBytes > 0 Then
                moFrm.SetProgressFile(CInt(100 * lNumBytesTransfered / lTotalBytes))
                moFrm.SetProgressOverall(CInt(moActiveDownload.mnProgressInitial + moActiveDownload.mdProgressFraction _
                                                * (lNumBytesTransfered / lTotalBytes)))
                moFrm.SetStatusMessageMinor(TL("%1: Download progress: %2/%3", SymbolTypeDisplayName(moActiveDownload.mnSymbolType), lNumBytesTransfered, lTotalBytes))
            End If

        Catch oExcept As Exception When FilterNativeException(Marshal.GetExceptionPointers, sBuf)
            ' handle the native exception
            LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sBuf, False)
        End Try


    End Sub
    ''' <summary>
    ''' Every notify callback returns quietly when there is no form.
    ''' </summary>
    Private Sub TransferStatusNotify(ByVal nStatus As enuTransferStatus)
        If moFrm Is Nothing Then Exit Sub
        moFrm.Status = nStatus

    End Sub
    ''' <summary>
    ''' The failure statuses also relabel the cancel button as Close, since there is nothing left to
    ''' cancel.
    ''' </summary>
    Private Sub DownloadStatusNotify(ByVal nDownloadStatus As enuDownloadStatus, ByVal sMessage As String)
        If moFrm Is Nothing Then Exit Sub

        Select Case nDownloadStatus
            Case enuDownloadStatus.enuMessage
                moFrm.SetStatusMessageMinor(sMessage)
            Case enuDownloadStatus.enuLoginSuccess
                moFrm.SetStatusMessageMinor(sMessage)
            Case enuDownloadStatus.enuDownloadComplete
                moFrm.SetStatusMessageMinor(TL("Done"))
            Case enuDownloadStatus.enuDownloadCancelled
                moFrm.SetStatusMessageMinor(TL("Download cancelled: %1", sMessage))
            Case enuDownloadStatus.enuLoginFailed
                moFrm.cmdCancel.Text = TL("&Close")
                moFrm.SetStatusMessageMinor(sMessage)
            Case enuDownloadStatus.enuInternetProblem
                moFrm.cmdCancel.Text = TL("&Close")
                moFrm.SetStatusMessageMinor(TL("Internet problem: %1", sMessage))
            Case enuDownloadStatus.enuFileDoesNotExist
                moFrm.cmdCancel.Text = TL("&Close")
                moFrm.SetStatusMessageMinor(TL("File does not exist: %1", sMessage))
            Case enuDownloadStatus.enuError
                moFrm.cmdCancel.Text = TL("&Close")
                moFrm.SetStatusMessageMinor(TL("Error: %1", sMessage))
        End Select
    End Sub
    ''' <summary>
    ''' Complete ignores sMessage and shows a fixed text; the other statuses show sMessage directly
    ''' or inside a translated template.
    ''' </summary>
    Private Sub HistUpdateStatusNotify(ByVal nStatus As enuHistoryUpdateStatus, ByVal sMessage As String)
        If moFrm Is Nothing Then Exit Sub

        Select Case nStatus
            Case enuHistoryUpdateStatus.enuMessage
                moFrm.SetStatusMessageMinor(sMessage)
            Case enuHistoryUpdateStatus.enuComplete
                moFrm.SetStatusMessageMinor(TL("Done"))
            Case enuHistoryUpdateStatus.enuCancelled
                moFrm.SetStatusMessageMinor(TL("Download cancelled: %1", sMessage))
            Case enuHistoryUpdateStatus.enuError
                moFrm.SetStatusMessageMinor(TL("%1", sMessage))
        End Select
    End Sub

    Private Sub FundamentalsFileStatus(ByVal sMessage As String)
        If moFrm Is Nothing Then Exit Sub

        moFrm.SetStatusMessageMinor(sMessage)

    End Sub
    ''' <summary>
    ''' Unlike the status callbacks, this one and OnFileProgress and OnOverallProgress don't check
    ''' for a missing form.
    ''' </summary>
    Private Sub FundamentalsFileProgress(ByVal nProgress As Integer)

        moFrm.SetProgressFile(nProgress)
    End Sub


    Private Sub OnFileStatus(ByVal sMessage As String)
        If moFrm Is Nothing Then Exit Sub
        moFrm.SetStatusMessageMinor(sMessage)

    End Sub
    Private Sub OnMajorStatus(ByVal sMessage As String)
        If moFrm Is Nothing Then Exit Sub
        moFrm.SetStatusMessage(sMessage)

    End Sub
    Private Sub OnFileProgress(ByVal nProgress As Integer)
        moFrm.SetProgressFile(nProgress)
    End Sub
    Private Sub OnOverallProgress(ByVal nProgress As Integer)
        moFrm.SetProgressOverall(nProgress)

    End Sub
    ''' <summary>
    ''' Silent runs started under goProcess also honour that process's cancel flag; in all other
    ''' cases only mbUserAbort counts.
    ''' </summary>
    Private Function ProcessIsCancelled() As Boolean
        If mbSilent AndAlso (goProcess IsNot Nothing) Then
            Return mbUserAbort = True OrElse goProcess.ProcessIsCanceled = True
        Else
            Return mbUserAbort
        End If
    End Function
    Private Sub EnableCancel(ByVal bEnable As Boolean)
        If moFrm Is Nothing Then Exit Sub
        moFrm.SetCancelable(bEnable)
    End Sub

    ''' <summary>
    ''' Sizes both arrays to mnNumSymbolTypes and fills them with the progress share of each symbol
    ''' type's download and history update, out of 100 in total. It returns whether a complete
    ''' history update is needed. Entries for invalid symbol types stay 0.
    ''' </summary>
    Private Function CalculateOverallProgressFractions(ByRef adDownload() As Double, ByRef adUpdateHistory() As Double) As Boolean

        ReDim adDownload(mnNumSymbolTypes - 1)
        ReDim adUpdateHistory(mnNumSymbolTypes - 1)

        Dim bUpdateHistoryComplete As Boolean
        Dim dLastDate As Date
        Dim dTemp As Double, dUpdateHistoryDays As Double
        Dim nDaysForSymbolType As Integer
        Dim nDownloadDaysTotal As Integer
        Dim nUpdateHistoryDaysTotal As Integer
        Dim nUpdateReservedDays As Integer
        Dim nSymbolType As Integer
        Dim sSymbolType As String


        ' download
        ' only allow for days if over 60 OR the number of quotes is near max(120) or force update.
        'find the total days for all symbol types
        For nSymbolType = 0 To mnNumSymbolTypes - 1
            If manSymbolType(nSymbolType) <> enuSymbolType.enuSymbolTypeInvalid Then
                sSymbolType = modPrilaVikStorage.SymbolTypeDisplayName(manSymbolType(nSymbolType))
                dLastDate = madLastCompleteDate(nSymbolType) ' this list MUST be in the same order as manSymbolType(nSymbolType) array
                ' Counts whole calendar days since the last complete update, including the current
                ' time of day.
                nDaysForSymbolType = Now.Subtract(dLastDate).Days
                ' if the symbol-type has been updated today, use the fundamentals date as THE MARKER!
                If nDaysForSymbolType = 0 And manSymbolType(nSymbolType) = enuSymbolType.enuSymbolTypeStock Then
                    ' for stock: if a download took place today, use the fundamentals download date as lastcomplete date
                    dLastDate = madFundamentalsDate(nSymbolType)
                    ' A stock type already updated today falls back to the fundamentals date. It
                    ' stays at 0 when the fundamentals are also from today; otherwise it is set to
                    ' a fixed 5 days.
                    nDaysForSymbolType = Now.Subtract(dLastDate).Days
                    ' if the fundamentals date is good, but not in the last two days, give partial use
                    If nDaysForSymbolType > 0 Then
                        nDaysForSymbolType = 5
                    End If
                End If
                ' the # of days = # calendar days.
                adDownload(nSymbolType) = nDaysForSymbolType
                nDownloadDaysTotal += nDaysForSymbolType

                Dim nTotalFileCount As Integer
                ' set the update history to ALL if the # of archive files is over our MAX allowable amount
                bUpdateHistoryComplete = mbForceUpdate Or bUpdateHistoryComplete Or nDaysForSymbolType > 60
                If Not bUpdateHistoryComplete Then
                    ' Passing Nothing for the file list asks only for the count of quote files.
                    goDBUpdates.GetFileInfo(enuFileType.enuQuote, "US", _
                                        manSymbolType(nSymbolType), _
                                        New Date(1970, 1, 1), False, Nothing, nTotalFileCount)
                    bUpdateHistoryComplete = nTotalFileCount >= MAX_NUM_QUOTE_FILES + 15
                    If bUpdateHistoryComplete Then
                        ' When the file count triggers a complete update, that count replaces the
                        ' days as this type's weight.
                        nDaysForSymbolType = nTotalFileCount
                    End If
                End If
                adUpdateHistory(nSymbolType) = nDaysForSymbolType
                nUpdateHistoryDaysTotal += nDaysForSymbolType

            End If
        Next nSymbolType
        ' A complete update gives history 80 and downloads 20; otherwise history gets 15 and
        ' downloads 65. With no history days at all, downloads get all 100 and dTemp stays 0.
        If nUpdateHistoryDaysTotal > 0 Then
            If bUpdateHistoryComplete Then
                dTemp = 80 / nUpdateHistoryDaysTotal
                nUpdateReservedDays = 20
            Else
                dTemp = 15 / nUpdateHistoryDaysTotal ' we'll use actual file counts... so this range could vary.
                nUpdateReservedDays = 65
            End If
        Else
            nUpdateReservedDays = 100
        End If

        If nDownloadDaysTotal > 0 Then
            ' Share of progress per download day. With types at 3 and 7 days and no complete
            ' update, this is 65/10 = 6.5, so the downloads get 19.5 and 45.5, and history gets
            ' 1.5 per day, which is 4.5 and 10.5.
            dUpdateHistoryDays = nUpdateReservedDays / nDownloadDaysTotal
        End If
        ' UpdateHistoryDays IS the actual amount of time to process one day.
        ' the actual amount is dependent upon how much time we have left for that calendar day
        ' thus, the following calculation:
        For nSymbolType = 0 To mnNumSymbolTypes - 1
            adDownload(nSymbolType) = adDownload(nSymbolType) * dUpdateHistoryDays
            adUpdateHistory(nSymbolType) = adUpdateHistory(nSymbolType) * dTemp
        Next nSymbolType
        Return bUpdateHistoryComplete
    End Function

    ''' <summary>
    ''' Linear search of the parallel manSymbolType array. It returns the first matching index, or
    ''' -1 when the type isn't listed, and the result indexes arrays like madLastCompleteDate.
    ''' </summary>
    Private Function GetSymbolTypeIndex(ByVal nSymbolType As enuSymbolType) As Integer

        For nIndex As Integer = 0 To manSymbolType.Length - 1
            If manSymbolType(nIndex) = nSymbolType Then
                Return nIndex
            End If
        Next
        Return -1
    End Function

#End Region

End Class
