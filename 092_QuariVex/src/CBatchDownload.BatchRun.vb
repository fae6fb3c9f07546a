' Runs the batch download of end-of-day data or subscription data for each installed US symbol
' type, and deletes stored history for single symbols. DownloadBatch follows a fixed order. It
' copies the caller's per-type arrays into class fields, builds a status form unless silent, and
' takes a mutex-based concurrency check. It then connects to the gateway, downloads each type,
' writes the caller's dates back through goDBCD, restores data files the download replaced, and
' finally updates history and scans. The three delete methods share one sequence: check
' initialization and installation, map the symbol to its vendor form, remove cached and stored
' history over a range, then queue a history file request.
Option Strict Off
Option Explicit On

Imports System.IO
Partial Public Class CBatchDownload

    ''' <summary>
    ''' Per-type subscription collections from the caller, indexed by the same slot as
    ''' manSymbolType; after each processed type, that slot's collection is saved into the type's
    ''' symbols database settings.
    ''' </summary>
    Dim maoSubscriptions() As CSubscriptionCollection

    Dim mbInitialized As Boolean

    ''' <summary>
    ''' Same array object the caller passes, not a copy. DownloadBatch writes -1 into slots whose
    ''' database is not installed, so the caller's array sees those marks too. In every later loop,
    ''' -1 means the slot is skipped.
    ''' </summary>
    Dim manSymbolType() As ZenveLor.enuSymbolType
    ''' <summary>
    ''' Number of slots the per-type loops walk; every per-type array passed in, including the ByRef
    ''' out arrays, must have at least this many elements.
    ''' </summary>
    Dim mnNumSymbolTypes As Integer
    Dim mnNumSymbolTypesInstalled As Integer

    ''' <summary>
    ''' Set from bSilent on each run; when True the form is never parented, positioned, shown or
    ''' given status text by DownloadBatch.
    ''' </summary>
    Dim mbSilent As Boolean

    ''' <summary>
    ''' Holds the return value of CalculateOverallProgressFractions for the current run.
    ''' </summary>
    Dim mbGuessUpdate As Boolean
    ''' <summary>
    ''' Status form for the current run; any form left from an earlier run is disposed before a new
    ''' one is created, and the field is set to Nothing once the form is terminated.
    ''' </summary>
    Dim moFrm As frmBatchDownload

    ''' <summary>
    ''' Caller-supplied dates, one per symbol-type slot; after a type is processed they are written
    ''' into goDBCD's matching per-type properties.
    ''' </summary>
    Dim madLastCompleteDate() As Date
    Dim madLastUpdatedDate() As Date
    Dim madFundamentalsDate() As Date
    Dim madFundamentalsLastUpdated() As Date
    Dim madFundamentalsHistoryLastUpdated() As Date

    ''' <summary>
    ''' Returns whether any DownloadOmniData call reported a database update. It returns False
    ''' without downloading when the country is not US, the user ID is blank, the concurrency check
    ''' fails or finds another update, or no type is installed in data mode. The ByRef out arrays
    ''' are filled per type only during the history phase.
    ''' </summary>
    Public Function DownloadBatch(ByVal nWndParent As IntPtr, ByVal sUserID As String, ByVal sPassWord As String, ByRef anSymbolType() As ZenveLor.enuSymbolType, ByVal nNumSymbolTypes As Integer, ByVal nNumSymbolTypesInstalled As Integer, ByVal adLastCompleteDate() As Date, ByVal adLastUpdatedDate() As Date, ByVal adFundamentalsDate() As Date, ByVal adFundamentalsLastUpdated() As Date, ByVal adFundamentalsHistoryLastUpdated() As Date, ByVal aoSubscriptions() As CSubscriptionCollection, ByRef abSymbolsDBUpdated() As Boolean, ByRef abFieldsListUpdated() As Boolean, ByVal bUpdateHistory As Boolean, ByVal bSilent As Boolean, ByVal bData As Boolean, ByVal bSelectesScansOnly As Boolean, ByVal bMoveToLeftOfFL As Boolean) As Boolean
        Dim adGWPercent() As Double
        Dim adOverallPercent() As Double

        Dim asSymbols() As System.Collections.Specialized.StringCollection

        Dim sBackupFileName() As String
        Dim afiFileInfo() As TypeFileInfo

        Dim bTempDownloaded As Boolean
        Dim bDBUpdated As Boolean

        Dim bAbort As Boolean
        Dim oDataList As System.Collections.SortedList

        Dim oException As Exception
        Dim oFirstException As Exception

        Dim nWaitTime As Integer

        Dim gwconn As CGatewayConn
        Dim dsconn As CDistributionConn

        Dim nSymbolType As Integer
        Dim nFileType As Integer

        Dim loginData As CGatewayConn.CLoginResult


        Dim anFileType() As modPrilaVikStorage.enuFileType
        Dim abRetrieveDataFiles() As Boolean
        Dim afiLatestRMFileInfo() As TypeFileInfo

        Dim nRMFiles As Integer

        Dim sSymbolDescription As String

        Dim bGWConnected As Boolean
        Dim abTypeDownloaded() As Boolean

        gwconn = New CGatewayConn
        dsconn = New CDistributionConn
        bTempDownloaded = False

        ' The four file types whose newest file is backed up before each type's download and
        ' checked afterwards; abRetrieveDataFiles, sBackupFileName and afiFileInfo are parallel
        ' arrays indexed the same way.
        anFileType = New modPrilaVikStorage.enuFileType() {modPrilaVikStorage.enuFileType.enuQuote, modPrilaVikStorage.enuFileType.enuCorrections, modPrilaVikStorage.enuFileType.enuSplits, modPrilaVikStorage.enuFileType.enuDividends}
        ReDim abRetrieveDataFiles(anFileType.Length - 1)
        ReDim sBackupFileName(anFileType.Length - 1)
        ReDim afiFileInfo(anFileType.Length - 1)

        ZenveLor.modOTError.Log("DownloadBatch: Beginning Download")

        ' The comparison ignores case, so "us" passes too. On the non-US path the out arrays are
        ' reallocated to nNumSymbolTypes elements, so the caller still receives arrays of the
        ' expected length, all False.
        If String.Compare(modDataGlobal.GlobalCountry, "US", True) <> 0 Then
            ReDim abSymbolsDBUpdated(nNumSymbolTypes - 1)
            ReDim abFieldsListUpdated(nNumSymbolTypes - 1)
            'OK, simply return, batch download not supported if the database is not the US Database.
            ZenveLor.modOTError.Log("DownloadBatch1: Batch update disabled, non-US data.")
            Return False
        End If

        CThreadPool.LastErrNumber = 0

        mbUserAbort = False

        ' Nothing, empty and all-space IDs are rejected. The message box appears even when bSilent
        ' is set. No form or mutex exists yet at this point, so returning needs no cleanup.
        If sUserID Is Nothing OrElse sUserID.Trim.Length = 0 Then
            If VelnoMex.modUtilityMain.goGlobals.BatchDownload Then
                MsgBox(ZenveLor.modLocalize.TL("OmniData user id and/or password not set. Please set the OmniData user id and password properly into your data settings, and try again."), MsgBoxStyle.ApplicationModal + MsgBoxStyle.Exclamation, ZenveLor.modLocalize.TL("OmniData Settings Error"))
            Else
                MsgBox(ZenveLor.modLocalize.TL("Dalriza id and/or password not set. Please set the Dalriza id and password properly into your registration settings, and try again."), MsgBoxStyle.ApplicationModal + MsgBoxStyle.Exclamation, ZenveLor.modLocalize.TL("Dalriza User Settings Error"))
            End If
            Return False
        End If

        ' Arrays are reference types, so these fields alias the caller's arrays; changes made
        ' through them during the run are visible to the caller.
        manSymbolType = anSymbolType
        madLastCompleteDate = adLastCompleteDate
        madLastUpdatedDate = adLastUpdatedDate
        madFundamentalsDate = adFundamentalsDate
        madFundamentalsLastUpdated = adFundamentalsLastUpdated
        madFundamentalsHistoryLastUpdated = adFundamentalsHistoryLastUpdated
        maoSubscriptions = aoSubscriptions

        mnNumSymbolTypes = nNumSymbolTypes
        mnNumSymbolTypesInstalled = nNumSymbolTypesInstalled

        ' In seconds; used as the gateway connect timeout and passed to every DownloadOmniData
        ' call.
        nWaitTime = 120

        If Not moFrm Is Nothing Then
            moFrm.Dispose()
            moFrm = Nothing
        End If
        ' The form is always created, even in silent mode, because later steps check moFrm rather
        ' than bSilent before using it.
        moFrm = New frmBatchDownload
        mbSilent = bSilent
        moFrm.Silent = bSilent

        moFrm.SetCancelable(True)
        moFrm.SetCancelVisible(True)

        If Not bSilent Then
            ZenveLor.modOTError.TraceInfo("Initializing the status message form...")

            VelnoMex.modAppUtils.SetParent(moFrm.Handle, nWndParent)

            moFrm.Initialize(ZenveLor.modLocalize.TL(IIf(bData, "OmniData Update", "Subscriptions Update")), AddressOf AbortDownloadDalriza)

            VelnoMex.modAppUtils.CenterWindow(moFrm.Handle, nWndParent, True)

            If bMoveToLeftOfFL Then
                VelnoMex.modAppUtils.MoveToLeftOfFL(modPrilaVikMain.gnFLAppWindow, moFrm.Handle)
            End If

            moFrm.Show()
            moFrm.Refresh()

            ZenveLor.modOTError.TraceInfo("Initialize the status message form complete.")

            moFrm.SetStatusMessage(ZenveLor.modLocalize.TL(IIf(bData, "Updating OmniData...", "Updating Subscriptions...")))
        End If

        Dim muConcurrentUpdate As System.Threading.Mutex
        Dim bMultipleUpdates As Boolean

        ' VB Or evaluates both operands. This return happens before the Try, so the Finally that
        ' releases the mutex does not run here. The form is terminated only when another update is
        ' running.
        If Not CheckConcurrentUpdate(muConcurrentUpdate, bMultipleUpdates) Or bMultipleUpdates Then
            If Not moFrm Is Nothing And bMultipleUpdates Then
                moFrm.Terminate()
                moFrm = Nothing
            End If
            Return False
        End If

        ' The Finally below disconnects both servers only if the gateway connection is still open.
        ' It releases the mutex on every exit from this block, including the early returns inside
        ' it.
        Try
            If bData Then
                Dim bOmniDataInstalled As Boolean

                '4/11/2006: Just check if OmniData is installed, don't check history installed.
                'Maybe there are other change needed for the same reason.
                '4/20/06: Don't use IsEODInstalled because we want to
                'check for partial download here.

                bOmniDataInstalled = False

                ReDim asSymbols(mnNumSymbolTypes - 1)
                ReDim abTypeDownloaded(mnNumSymbolTypes - 1)

                ' Classifies each slot. Partial-batch databases count as installed and collect
                ' their symbol history requests into asSymbols for marking after the download.
                ' Slots with no installed database become -1. Any other slot counts as installed.
                For nSymbolType = 0 To mnNumSymbolTypes - 1
                    If manSymbolType(nSymbolType) <> -1 Then
                        If (goDBCD.IsDatabaseSetForPartialBatchDownload("US", manSymbolType(nSymbolType))) Then
                            bOmniDataInstalled = True
                            'this is a mass data database
                            AddSymbolHistoryRequestsforProfile("US", manSymbolType(nSymbolType), asSymbols(nSymbolType))
                        ElseIf Not goDBCD.IsDatabaseInstalled("US", manSymbolType(nSymbolType), True) Then
                            manSymbolType(nSymbolType) = -1

                        Else
                            bOmniDataInstalled = True
                        End If
                    End If
                Next nSymbolType

                ' For example, if both of two slots lack a database, both become -1 and the run
                ' ends here; in silent mode no message is shown before returning.
                If bOmniDataInstalled = False Then
                    ZenveLor.modOTError.TraceInfo("OmniData is not installed.")
                    If Not bSilent And Not moFrm Is Nothing Then
                        moFrm.EnableAutoCloseTimer(True)
                        DownloadStatusNotify(enuDownloadStatus.enuError, ZenveLor.modLocalize.TL("OmniData is not installed or installation is corrupted."))
                    End If
                    Return False
                End If
            End If

            DownloadStatusNotify(enuDownloadStatus.enuMessage, ZenveLor.modLocalize.TL("Connecting to the gateway server..."))
            ' loginData is filled by Connect. bGWConnected is set only after Connect returns, so a
            ' failed connect does not trigger a disconnect in the Finally.
            gwconn.Connect(modCommDataFeed.enuDataMode.enuEODBatch, sUserID, sPassWord, TimeSpan.FromSeconds(nWaitTime), True, loginData)
            bGWConnected = True

            goDBCD.InitializeStatus(AddressOf OnFileStatus, AddressOf OnFileProgress, AddressOf ProcessIsCancelled)

            ' Title, text and message ID are stored in globals before the message form is shown;
            ' SetMessageDisplayed is called only after that form has been disposed.
            If loginData.MustDisplayMsg Then
                ZenveLor.modOTError.TraceInfo("Displaying admin message to the user...")
                gsAdminMessageTitle = loginData.sAdminMsgTitle
                gsAdminMessageText = loginData.sAdminMsgText
                gnAdminMessageId = loginData.nMessageId
                Dim oFrmAdmin As frmAdminMessage = New frmAdminMessage()
                oFrmAdmin.DisplayMessage(gsAdminMessageTitle, gsAdminMessageText)
                oFrmAdmin.Dispose()
                loginData.SetMessageDisplayed()

                ZenveLor.modOTError.TraceInfo("Display admin message complete.")
            End If

            gbOmniScanEntitled = gbOmniScanInstalled AndAlso loginData.IsEntitledForOmniScans("US", ZenveLor.enuSymbolType.enuSymbolTypeStock)

            ' Fills adGWPercent and adOverallPercent, both indexed by symbol-type slot; the first
            ' is passed to each type's download and the second to each type's history update.
            mbGuessUpdate = CalculateOverallProgressFractions(adGWPercent, adOverallPercent)

            If Not bData Then
                DownloadEarningsCalendar(False, "")
            End If

            ' When msDebugSymbol is non-empty, the whole per-type download loop and the
            ' distribution disconnect are skipped, but the gateway disconnect and the history
            ' phase still run.
            If (msDebugSymbol.Length = 0) Then

                For nSymbolType = 0 To mnNumSymbolTypes - 1

                    ZenveLor.modOTError.Log("DownloadBatch: Start Symbol Type " & manSymbolType(nSymbolType))

                    ' Option slots are skipped when options modeling data download is turned off;
                    ' Continue For also skips the completion log line at the end of the iteration.
                    If (anSymbolType(nSymbolType) = ZenveLor.enuSymbolType.enuSymbolTypeOption OrElse anSymbolType(nSymbolType) = ZenveLor.enuSymbolType.enuSymbolTypeOption) Then
                        If Not VelnoMex.modUtilityMain.goGlobals.DownloadOptionsModelingData Then
                            ZenveLor.modOTError.Log("DownloadBatch: Options modeling data download skipped, user option.")
                            Continue For
                        End If
                    End If
                    If manSymbolType(nSymbolType) <> -1 Then
                        If bData Then
                            For nFileType = 0 To anFileType.Length - 1
                                ' Before downloading, the newest file of each type is recorded and
                                ' copied to a .bak beside it. An old .bak is deleted first because
                                ' File.Copy without an overwrite flag throws when the target
                                ' exists.
                                goDBUpdates.GetFileInfo(anFileType(nFileType), "US", manSymbolType(nSymbolType), Nothing, False, afiLatestRMFileInfo, nRMFiles)
                                abRetrieveDataFiles(nFileType) = (nRMFiles > 0)
                                If abRetrieveDataFiles(nFileType) Then
                                    afiFileInfo(nFileType) = afiLatestRMFileInfo(nRMFiles - 1)
                                    sBackupFileName(nFileType) = afiFileInfo(nFileType).sFileName & ".bak"
                                    If System.IO.File.Exists(sBackupFileName(nFileType)) Then
                                        System.IO.File.Delete(sBackupFileName(nFileType))
                                    End If
                                    System.IO.File.Copy(afiLatestRMFileInfo(nRMFiles - 1).sFileName, sBackupFileName(nFileType))
                                End If
                            Next nFileType
                        End If

                        ' Nothing leaves the Date default; only a database just set for partial
                        ' batch download gets a fixed early start date, so its full history is
                        ' requested.
                        Dim dBatchSubscriptionsStart As Date = Nothing
                        If goDBCD.JustSetForPartialBatchDownload("US", manSymbolType(nSymbolType)) Then
                            'use a long ago date for full history downloads
                            dBatchSubscriptionsStart = #1/1/1990#
                        End If

                        ' VB Or evaluates both sides, so DownloadOmniData runs for every type even
                        ' after bDBUpdated is already True. Errors come back through oException
                        ' instead of being thrown. oFirstException is overwritten each time, so it
                        ' keeps the last error captured. Any type that finishes without an error
                        ' sets bTempDownloaded.
                        bDBUpdated = bDBUpdated Or DownloadOmniData(nSymbolType, sUserID, loginData, gwconn, dsconn, nWaitTime, adGWPercent(nSymbolType), dBatchSubscriptionsStart, bData, oException)
                        If Not oException Is Nothing Then
                            oFirstException = oException
                        Else
                            bTempDownloaded = True
                            If bData Then abTypeDownloaded(nSymbolType) = True
                        End If

                        ' The caller's dates are written for every processed type, whether or not
                        ' its download produced an error; for stocks the global last-complete date
                        ' keeps only the date part.
                        If bData Then
                            goDBCD.LastCompleteDate("US", manSymbolType(nSymbolType)) = madLastCompleteDate(nSymbolType)
                            If manSymbolType(nSymbolType) = ZenveLor.enuSymbolType.enuSymbolTypeStock Then gdStocksLastCompleteDate = madLastCompleteDate(nSymbolType).Date
                            goDBCD.LastUpdatedDate("US", manSymbolType(nSymbolType)) = madLastUpdatedDate(nSymbolType)
                        Else
                            If gbOmniScanEntitled AndAlso VelnoMex.modUtilityMain.goGlobals.DownloadCurrentFundamentals Then
                                goDBCD.FundamentalsDate("US", manSymbolType(nSymbolType)) = madFundamentalsDate(nSymbolType)
                                goDBCD.FundamentalsLastUpdated("US", manSymbolType(nSymbolType)) = madFundamentalsLastUpdated(nSymbolType)
                                goDBCD.LastOmniScanEntitledDate("US", manSymbolType(nSymbolType)) = madLastUpdatedDate(nSymbolType)
                            End If
                            If VelnoMex.modUtilityMain.goGlobals.DownloadHistoricalFundamentals Then
                                goDBCD.FundamentalsHistoryLastUpdated("US", manSymbolType(nSymbolType)) = madFundamentalsHistoryLastUpdated(nSymbolType)
                            End If
                        End If

                        'Always update subscriptions whether they terminated today or not
                        If bData OrElse VelnoMex.modUtilityMain.goGlobals.DownloadPremiumSubscriptions Then
                            ' bData is passed both to the last-updated property and to Save; the
                            ' local-time stamp always uses the current clock.
                            goDBCD.SubscriptionsLastUpdated("US", manSymbolType(nSymbolType), bData) = madLastUpdatedDate(nSymbolType)
                            goDBCD.SubscriptionsLastUpdatedLocalTime("US", manSymbolType(nSymbolType)) = Now
                            maoSubscriptions(nSymbolType).Save(goDBCD.GetSymbolsDatabase("US", manSymbolType(nSymbolType)).Settings, bData)
                        End If

                        If bData Then
                            For nFileType = 0 To anFileType.Length - 1
                                If abRetrieveDataFiles(nFileType) Then
                                    ' Re-reads file info starting one minute before the recorded
                                    ' file date, so the backed-up file's own date falls inside the
                                    ' query range. The newest returned file is then compared with
                                    ' the record taken before the download.
                                    goDBUpdates.GetFileInfo(anFileType(nFileType), "US", manSymbolType(nSymbolType), afiFileInfo(nFileType).dFileDate.AddMinutes(-1), False, afiLatestRMFileInfo, nRMFiles)

                                    If nRMFiles > 0 AndAlso afiLatestRMFileInfo(nRMFiles - 1).dFileDate = afiFileInfo(nFileType).dFileDate Then
                                        If afiLatestRMFileInfo(nRMFiles - 1).dLastUpdated <> afiFileInfo(nFileType).dLastUpdated Then
                                            'File has been overwritten sometime today from different file.
                                            'Delete the current file and copy the old file back into place.
                                            If goDBUpdates.LoadData(anFileType(nFileType), "US", manSymbolType(nSymbolType), afiFileInfo(nFileType).dFileDate, False, bAbort, oDataList) Then
                                                System.IO.File.Delete(afiLatestRMFileInfo(nRMFiles - 1).sFileName)
                                                VelnoMex.modAppUtils.RenameFile(sBackupFileName(nFileType), afiLatestRMFileInfo(nRMFiles - 1).sFileName, 3)
                                                goDBUpdates.UpdateData(anFileType(nFileType), "US", manSymbolType(nSymbolType), afiFileInfo(nFileType).dFileDate, afiFileInfo(nFileType).bArchive, bAbort, oDataList)
                                            Else
                                                System.IO.File.Delete(sBackupFileName(nFileType))
                                            End If
                                        Else
                                            'File hasn't changed since we made the backup.
                                            'Just delete the backup file.
                                            System.IO.File.Delete(sBackupFileName(nFileType))
                                        End If
                                    Else
                                        'Original file was deleted.
                                        'Just delete the backup file.
                                        System.IO.File.Delete(sBackupFileName(nFileType))
                                    End If
                                End If
                            Next nFileType
                        End If
                    End If
                    ZenveLor.modOTError.Log("DownloadBatch: Completed Symbol Type " & manSymbolType(nSymbolType))

                Next nSymbolType

                ZenveLor.modOTError.TraceInfo("Disconnecting from the distribution server...")
                ' Closes the distribution connection after the last type; on an exception the
                ' Finally closes it instead, but only while the gateway is still marked connected.
                dsconn.Disconnect(True)
                ZenveLor.modOTError.TraceInfo("Disconnect from the distribution server completed.")
            End If

            ZenveLor.modOTError.TraceInfo("Disconnecting from the gateway server...")
            ' bGWConnected is cleared here so the Finally does not disconnect a second time.
            gwconn.Disconnect()
            bGWConnected = False
            ZenveLor.modOTError.TraceInfo("Disconnect from the gateway server completed.")

            ' Thrown only when no processed type finished without an error; if any type succeeded,
            ' the captured errors are dropped and the run continues. A not-entitled error keeps
            ' the CNSException type and code; any other becomes an ApplicationException.
            If Not bTempDownloaded AndAlso Not oFirstException Is Nothing Then
                ' Raise this first exception here if temporary download fails
                If CNSException.IsNSException(oFirstException, enuNSError.enuNotEntitled) Then
                    Throw New CNSException(enuNSError.enuNotEntitled, ZenveLor.modLocalize.TL("Download failed: ") & oFirstException.Message)
                Else
                    Throw New ApplicationException(ZenveLor.modLocalize.TL("Download failed: ") & oFirstException.Message)
                End If
            End If

            If bData Then
                Dim aoHistoryPartialSymbolDB As CClientDatabase
                For nSymbolType = 0 To mnNumSymbolTypes - 1
                    ' Only slots downloaded without an error in this run get their collected
                    ' symbols marked as downloaded, with Now as both timestamps.
                    If manSymbolType(nSymbolType) <> -1 AndAlso abTypeDownloaded(nSymbolType) Then
                        If goDBCD.IsDatabaseSetForPartialBatchDownload("US", manSymbolType(nSymbolType)) Then
                            aoHistoryPartialSymbolDB = goDBCD.GetSymbolsDatabase("US", manSymbolType(nSymbolType))
                            If Not aoHistoryPartialSymbolDB Is Nothing Then
                                For Each sSymbolDescription In asSymbols(nSymbolType)
                                    aoHistoryPartialSymbolDB.AddDownloadedSymbol(sSymbolDescription, Now, Now)
                                Next sSymbolDescription
                            End If
                        End If
                    End If
                Next nSymbolType

            End If

            ' Cancellation is checked before the loop and at the start of each slot, so a cancel
            ' stops before the next type's history update.
            If bUpdateHistory And Not ProcessIsCancelled() Then
                For nSymbolType = 0 To mnNumSymbolTypes - 1
                    If ProcessIsCancelled() Then Exit For

                    If (anSymbolType(nSymbolType) = ZenveLor.enuSymbolType.enuSymbolTypeOption OrElse anSymbolType(nSymbolType) = ZenveLor.enuSymbolType.enuSymbolTypeOption) Then
                        If Not VelnoMex.modUtilityMain.goGlobals.DownloadOptionsModelingData Then
                            ZenveLor.modOTError.Log("DownloadBatch: Options modeling data update skipped, user option.")
                            Continue For
                        End If
                    End If

                    If manSymbolType(nSymbolType) <> -1 Then
                        If manSymbolType(nSymbolType) = ZenveLor.enuSymbolType.enuSymbolTypeStock Then
                            ' Scan setup and the goOneHistoryFile status callbacks are used only
                            ' for stock databases that are entitled and not partial. The Finally
                            ' resets that status under the same condition, so setup and reset stay
                            ' paired even when the history update throws.
                            If gbOmniScanEntitled AndAlso Not goDBCD.IsDatabaseSetForPartialBatchDownload("US", manSymbolType(nSymbolType)) Then
                                ' In subscription mode, the fundamentals dates are written again
                                ' before the scans are initialized.
                                If Not bData Then
                                    If VelnoMex.modUtilityMain.goGlobals.DownloadCurrentFundamentals Then
                                        goDBCD.FundamentalsDate("US", manSymbolType(nSymbolType)) = madFundamentalsDate(nSymbolType)
                                        goDBCD.FundamentalsLastUpdated("US", manSymbolType(nSymbolType)) = madFundamentalsLastUpdated(nSymbolType)
                                    End If
                                    If VelnoMex.modUtilityMain.goGlobals.DownloadHistoricalFundamentals Then
                                        goDBCD.FundamentalsHistoryLastUpdated("US", manSymbolType(nSymbolType)) = madFundamentalsHistoryLastUpdated(nSymbolType)
                                    End If
                                End If

                                ZenveLor.modOTError.TraceInfo("Initializing OmniScans, Forced=False...")
                                InitializeOmniScans(manSymbolType(nSymbolType), True, False, False)
                                ZenveLor.modOTError.TraceInfo("Initialize OmniScans complete.")

                                ZenveLor.modOTError.TraceInfo("Initializing the cache file message status support...")
                                goOneHistoryFile.InitializeStatus(AddressOf OnFileStatus, AddressOf OnFileProgress, AddressOf ProcessIsCancelled, AddressOf EnableCancel)
                                ZenveLor.modOTError.TraceInfo("Initialize the cache file message status support done.")
                            End If
                            Try
                                ZenveLor.modOTError.TraceInfo("Updating history for {0}, OmniScans={1}...", manSymbolType(nSymbolType).ToString, gbOmniScanEntitled)
                                ' Each slot's progress share and last-updated date are passed in.
                                ' The entitlement flag is recorded only after the update returns;
                                ' if it throws, the flag is not written.
                                UpdateHistoryForSymbolType("US", manSymbolType(nSymbolType), bData, bSelectesScansOnly, gbOmniScanEntitled, adOverallPercent(nSymbolType), madLastUpdatedDate(nSymbolType))
                                ZenveLor.modOTError.TraceInfo("Update history for {0} complete.", manSymbolType(nSymbolType).ToString)
                                goDBCD.IsEntitledForOmniScan(GetOmniScanProductName(), "US", manSymbolType(nSymbolType)) = gbOmniScanEntitled
                            Finally
                                If gbOmniScanEntitled AndAlso Not goDBCD.IsDatabaseSetForPartialBatchDownload("US", manSymbolType(nSymbolType)) Then
                                    goOneHistoryFile.ResetUserStatus()
                                End If
                            End Try
                        Else
                            ZenveLor.modOTError.TraceInfo("Updating history for {0}, OmniScans={1}...", manSymbolType(nSymbolType).ToString, gbOmniScanEntitled)
                            ' Non-stock types are always updated with scans turned off.
                            UpdateHistoryForSymbolType("US", manSymbolType(nSymbolType), bData, bSelectesScansOnly, False, adOverallPercent(nSymbolType), madLastUpdatedDate(nSymbolType))
                            ZenveLor.modOTError.TraceInfo("Update history for {0} complete.", manSymbolType(nSymbolType).ToString)
                        End If

                        ' The flags are read from class-level fields after each slot's update;
                        ' skipped slots keep whatever values the caller's arrays already held.
                        abSymbolsDBUpdated(nSymbolType) = mbSymbolsDBUpdated
                        abFieldsListUpdated(nSymbolType) = mbFieldsUpdated

                    End If

                Next nSymbolType
            End If
            ' On the normal path the form is filled to 100 percent and closed; when an exception
            ' leaves the Try, this block is skipped and the form is not terminated here.
            If Not moFrm Is Nothing Then
                moFrm.SetProgressFile(100)
                moFrm.SetProgressOverall(100)

                moFrm.Terminate()
                moFrm = Nothing
            End If

        Finally
            If bGWConnected Then
                dsconn.Disconnect(True)
                gwconn.Disconnect()
            End If
            If Not muConcurrentUpdate Is Nothing Then
                muConcurrentUpdate.ReleaseMutex()
            End If
        End Try

        ' Reports only whether the downloads changed a database; history results travel through
        ' the out arrays.
        Return bDBUpdated
    End Function


    ''' <summary>
    ''' Removes all stored history for one symbol. It returns False when the US database for the
    ''' type is not installed, or when an exception is caught and logged. The catch applies only
    ''' when FilterNativeException returns True; otherwise the exception propagates, including the
    ''' not-initialized one. The installation check uses "US" while the file request uses sCountry.
    ''' </summary>
    Public Function DeleteSymbolData(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType) As Boolean _
        Implements ZenveLor.IOmniDataBatchDownload.DeleteSymbolData

        Dim sNativeStack As String = String.Empty

        Try
            If Not mbInitialized Then Throw New CNSException(enuNSError.enuNotInitialized, "Batch Download Component Not Initialized.")

            If Not goDBCD.IsDatabaseInstalled("US", nSymbolType) Then
                DeleteSymbolData = False
                Exit Function
            End If

            ' The vendor form of the symbol is used for the TypeSymbol, so the cache, both history
            ' deletes and the history file name all refer to the vendor symbol.
            sSymbol = VendorSymbol(sSymbol, sCountry, sExchange, nSymbolType)
            Dim tSymbol As New TypeSymbol(sSymbol, sCountry, sExchange, nSymbolType)

            ' Order: cached data, then goDBUpdates history, then goDBCD history, then a file
            ' request for the history file with the reason "User Delete Data".
            DeleteCachedData(tSymbol)

            goDBUpdates.DeleteHistory(tSymbol, True)

            goDBCD.DeleteHistory(tSymbol)

            goDBCD.AddFileRequest(sCountry, nSymbolType, modPrilaVikStorage.enuFileType.enuHistory, goDBUpdates.GetHistoryFileName(tSymbol), "User Delete Data")

            DeleteSymbolData = True

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            ' Err.Number and Err.Description are logged with the native stack; the function result
            ' stays at its default of False.
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNativeStack)
        End Try
    End Function

    ''' <summary>
    ''' Deletes one symbol's bars after a given day through today, with the same guards, logging and
    ''' False results as DeleteSymbolData.
    ''' </summary>
    Public Function DeleteSymbolDataByDate(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal dDeleteAfterDate As Date) As Boolean _
       Implements ZenveLor.IOmniDataBatchDownload.DeleteSymbolDataByDate

        Dim dDeleteAtDate As Date
        Dim sNativeStack As String = String.Empty

        Try

            ' One day is added so the given day itself is kept: for input day D, the range passed
            ' to each delete runs from D+1 to today. The value is computed before the checks,
            ' which has no side effect.
            dDeleteAtDate = dDeleteAfterDate.AddDays(1)

            If Not mbInitialized Then Throw New CNSException(enuNSError.enuNotInitialized, "Batch Download Component Not Initialized.")

            If Not goDBCD.IsDatabaseInstalled("US", nSymbolType) Then
                DeleteSymbolDataByDate = False
                Exit Function
            End If

            sSymbol = VendorSymbol(sSymbol, sCountry, sExchange, nSymbolType)
            Dim tSymbol As New TypeSymbol(sSymbol, sCountry, sExchange, nSymbolType)

            DeleteCachedData(tSymbol, dDeleteAtDate, Date.Today)

            goDBUpdates.DeleteHistory(tSymbol, dDeleteAtDate, Date.Today)


            ' Unlike DeleteSymbolData, the goDBCD history is backed up before its ranged delete;
            ' the goDBUpdates delete has already run by then.
            goDBCD.BackupHistory(tSymbol)

            goDBCD.DeleteHistory(tSymbol, dDeleteAtDate, Date.Today)

            goDBCD.AddFileRequest(sCountry, nSymbolType, modPrilaVikStorage.enuFileType.enuHistory, goDBUpdates.GetHistoryFileName(tSymbol), "User Delete Data")

            DeleteSymbolDataByDate = True

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNativeStack)
        End Try
    End Function

    ''' <summary>
    ''' Deletes a symbol's most recent bars by count, following the same sequence as
    ''' DeleteSymbolDataByDate, including the backup before the goDBCD delete.
    ''' </summary>
    Public Function DeleteSymbolDataByBars(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal nNumBarsToDelete As Integer) As Boolean _
        Implements ZenveLor.IOmniDataBatchDownload.DeleteSymbolDataByBars

        Dim dDeleteAfterDate As Date
        Dim sNativeStack As String = String.Empty

        Try

            If Not mbInitialized Then Throw New CNSException(enuNSError.enuNotInitialized, "Batch Download Component Not Initialized.")

            If Not goDBCD.IsDatabaseInstalled("US", nSymbolType) Then
                DeleteSymbolDataByBars = False
                Exit Function
            End If

            sSymbol = VendorSymbol(sSymbol, sCountry, sExchange, nSymbolType)
            Dim tSymbol As New TypeSymbol(sSymbol, sCountry, sExchange, nSymbolType)

            ' GetDateNBarsAgo supplies the range start, which is passed unchanged to all three
            ' deletes; unlike DeleteSymbolDataByDate, no day is added.
            dDeleteAfterDate = GetDateNBarsAgo(tSymbol, nNumBarsToDelete)

            DeleteCachedData(tSymbol, dDeleteAfterDate, Date.Today)

            goDBUpdates.DeleteHistory(tSymbol, dDeleteAfterDate, Date.Today)


            goDBCD.BackupHistory(tSymbol)

            goDBCD.DeleteHistory(tSymbol, dDeleteAfterDate, Date.Today)

            ' The file request names the history file for the vendor symbol, so the change is
            ' queued under the same name the deletes used.
            goDBCD.AddFileRequest(sCountry, nSymbolType, modPrilaVikStorage.enuFileType.enuHistory, goDBUpdates.GetHistoryFileName(tSymbol), "User Delete Data")

            DeleteSymbolDataByBars = True

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNativeStack)
        End Try
    End Function

End Class
