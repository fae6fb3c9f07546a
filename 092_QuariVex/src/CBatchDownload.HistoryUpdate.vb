' Runs the history-database update for each installed symbol type, and cancels or finishes an
' asynchronous quote download. UpdateHistory walks the symbol types and calls
' UpdateHistoryForSymbolType for each. That method has BeginUpdateHistory queue a worker thread
' running UpdateHistoryDatabaseThread, then blocks in EndUpdateHistory, pumping UI messages until
' the worker signals the shared state held in moUpdateHistState. The worker and the UI thread
' share module fields such as moFrm, mnCurProcess, the mb*Updated flags and gbOmniScanEntitled.
' The flags are only read back after EndUpdateHistory returns. AbortUpdateHistory is the form's
' cancel handler: it stops the worker and closes the form through mdelAbortCloseForm.
Imports System.IO.Compression
Imports System.Windows.Forms
Imports ICSharpCode.SharpZipLib.Zip
Imports ZenveLor
Imports VTNDSServices110
Imports VelnoMex
Imports VTVendorUtils110
Imports VTWeb110
Imports VTOmniVestAPI110
Imports OTError = ZenveLor.modOTError

Partial Public Class CBatchDownload

#Region "History Update"

    ''' <summary>
    ''' Cancels an in-flight quote download. It stops the transfer, disconnects both connections and
    ''' completes any pending result with a user-abort exception, so a caller waiting on that result
    ''' wakes up. bFormClosed is True when the form is already closing; the form is then neither
    ''' notified nor terminated again.
    ''' </summary>
    Friend Sub AbortDownloadDalriza(ByVal bFormClosed As Boolean)

        mbUserAbort = True

        If moActiveDownload IsNot Nothing Then
            moActiveDownload.DistrConn.AbortDownloadQuoteFiles()
            moActiveDownload.GateConn.Disconnect()
            moActiveDownload.DistrConn.Disconnect(True)

            If moActiveDownload.Result IsNot Nothing Then
                ' The exception is set before SignalCompletion, so a waiter sees a user abort
                ' rather than a normal finish.
                moActiveDownload.Result.Exception = New CNSException(enuNSError.enuUserAbort)
                moActiveDownload.Result.SignalCompletion()
            End If
        End If

        If moFrm IsNot Nothing And Not bFormClosed Then
            DownloadStatusNotify(enuDownloadStatus.enuDownloadCancelled, TL("User initiated cancel"))
            moFrm.Terminate()
            moFrm = Nothing
        End If

    End Sub

    ''' <summary>
    ''' oAsyncResult must be the CASyncStateDownloadDalriza state from the matching begin call. The
    ''' ByRef outputs are copied from its Result only after EndDownloadQuoteFiles returns. If that
    ''' call throws, the outputs keep their incoming values and the exception propagates.
    ''' </summary>
    Private Sub EndDownload( _
            ByVal oAsyncResult As System.IAsyncResult, _
            ByRef dLastCompleteDate As Date, _
            ByRef dLastUpdateDate As Date, _
            ByRef dFundamentalsDate As Date, _
            ByRef dFundamentalsLastUpdated As Date, _
            ByRef dFundamentalsHistoryLastUpdated As Date, _
            ByRef colSubscriptions As CSubscriptionCollection, _
            ByRef nNumFiles As Integer)

        Dim oState As CASyncStateDownloadDalriza = oAsyncResult

        Try
            moActiveDownload.DistrConn.EndDownloadQuoteFiles(oState.Result, oState.Result)

            ' These reads must follow the End call above, which completes the download whose
            ' result they copy.
            dLastCompleteDate = oState.Result.dQuotesCompleteDate
            dLastUpdateDate = oState.Result.dQuotesLastUpdated
            dFundamentalsDate = oState.Result.dFundamentalsDate
            dFundamentalsLastUpdated = oState.Result.dFundamentalsLastUpdated
            dFundamentalsHistoryLastUpdated = oState.Result.dFundamentalsHistoryLastUpdated
            colSubscriptions = oState.Result.colSubscriptions
            nNumFiles = oState.Result.nNumFiles

        Finally
            ' This runs on success and failure alike, so a later download starts without an active
            ' download or maintenance mode left over.
            oState.Dispose()
            moActiveDownload = Nothing
            mbMaintenance = False
        End Try

    End Sub

    ''' <summary>
    ''' Entry point for a full update. anSymbolType, abData and abOmniScan are parallel arrays
    ''' bounded by nNumSymbolTypes; an entry of -1 in anSymbolType marks a type that isn't
    ''' installed, and it is skipped. A user abort is only logged. Other failures are reported
    ''' through HistUpdateStatusNotify and rethrown wrapped.
    ''' </summary>
    Public Sub UpdateHistory( _
            ByVal anSymbolType() As enuSymbolType, _
            ByVal abData() As Boolean, _
            ByVal abOmniScan() As Boolean, _
            ByVal bSelectedScansOnly As Boolean, _
            ByVal nNumSymbolTypes As Integer, _
            ByVal bSilent As Boolean, _
            ByVal bForceUpdate As Boolean, _
            ByVal bMaintenanceMode As Boolean)

        Dim e As Exception
        Dim nSymbolType As Integer

        CThreadPool.LastErrNumber = 0

        manSymbolType = anSymbolType
        mnNumSymbolTypes = nNumSymbolTypes
        mnNumSymbolTypesInstalled = 0
        ' The installed count later splits 100 percent of progress between the types.
        For nSymbolType = 0 To mnNumSymbolTypes - 1
            If manSymbolType(nSymbolType) <> -1 Then mnNumSymbolTypesInstalled = mnNumSymbolTypesInstalled + 1
        Next
        ' With nothing installed, the method returns before a form is created, so no window
        ' appears.
        If mnNumSymbolTypesInstalled = 0 Then Exit Sub

        mbSilent = bSilent
        mbGuessUpdate = True
        mbForceUpdate = bForceUpdate
        mbMaintenance = bMaintenanceMode

        ' The form is created even in silent mode, because later steps write status text to moFrm.
        moFrm = New frmBatchDownload()
        moFrm.Silent = bSilent

        Try
            If Not bSilent Then
                moFrm.StartPosition = FormStartPosition.CenterScreen
                ' The initial title uses only abData(0); the loop below retitles the form for each
                ' type.
                moFrm.Initialize(TL(IIf(abData(0), "OmniData Update", "Subscriptions Update")), AddressOf AbortDownloadDalriza)
                moFrm.Show()
                moFrm.Refresh()
                moFrm.SetStatusMessage(TL(IIf(abData(0), "Updating OmniData...", "Updating Subscriptions...")))
                goDBCD.InitializeStatus(AddressOf OnFileStatus, AddressOf OnFileProgress, AddressOf ProcessIsCancelled)
            End If

            For nSymbolType = 0 To mnNumSymbolTypes - 1
                If manSymbolType(nSymbolType) <> -1 Then
                    moFrm.Text = TL(IIf(abData(nSymbolType), "OmniData Update", "Subscriptions Update."))
                    moFrm.SetStatusMessage(TL(IIf(abData(nSymbolType), "Updating OmniData...", "Updating Subscriptions...")))

                    ' OmniScans are set up only outside maintenance mode and when the database
                    ' isn't set for partial batch download. The Finally re-evaluates the same
                    ' condition, so ResetUserStatus pairs with this InitializeStatus.
                    If abOmniScan(nSymbolType) AndAlso Not bMaintenanceMode AndAlso Not goDBCD.IsDatabaseSetForPartialBatchDownload("US", manSymbolType(nSymbolType)) Then
                        InitializeOmniScans(manSymbolType(nSymbolType), True, False, False)
                        goOneHistoryFile.InitializeStatus(AddressOf OnFileStatus, AddressOf OnFileProgress, AddressOf ProcessIsCancelled, AddressOf EnableCancel)
                    End If
                    Try
                        ' Each installed type gets an equal share of progress. For example, 3
                        ' installed types give 100 / 3 ≈ 33.3 each. The update date comes from the
                        ' database's LastUpdatedDate for that type.
                        UpdateHistoryForSymbolType("US", manSymbolType(nSymbolType), abData(nSymbolType), abOmniScan(nSymbolType), bSelectedScansOnly, 100 / mnNumSymbolTypesInstalled, goDBCD.LastUpdatedDate("US", manSymbolType(nSymbolType)))
                    Finally
                        If abOmniScan(nSymbolType) AndAlso Not bMaintenanceMode AndAlso Not goDBCD.IsDatabaseSetForPartialBatchDownload("US", manSymbolType(nSymbolType)) Then goOneHistoryFile.ResetUserStatus()
                    End Try
                End If
            Next

            If moFrm IsNot Nothing Then
                moFrm.Terminate()
                moFrm = Nothing
            End If

        Catch ex As Exception
            e = ex
            If TypeOf e Is CNSException Then
                ' A user abort is swallowed. Only this branch and the thread-abort branch fall
                ' through to the form cleanup below, because the other branches throw out of the
                ' Catch.
                If CNSException.IsNSException(e, enuNSError.enuUserAbort) Then
                    OTError.Log("Update history interrupted. User aborted the process.")
                Else
                    HistUpdateStatusNotify(enuHistoryUpdateStatus.enuError, TL("Update history failed: %1", e.Message))
                    ' Err.Number is captured before rethrowing, so CThreadPool.LastErrNumber
                    ' carries the failure code to its readers.
                    CThreadPool.LastErrNumber = Err.Number
                    Throw New CNSException("Update history failed.", e)
                End If
            ElseIf TypeOf e Is System.Threading.ThreadAbortException Then
                ' Thread aborted: nothing to report
            Else
                HistUpdateStatusNotify(enuHistoryUpdateStatus.enuError, TL("Update history failed: %1", e.Message))
                CThreadPool.LastErrNumber = Err.Number
                Throw New System.Exception("Update history failed.", e)
            End If

            If moFrm IsNot Nothing Then
                moFrm.Terminate()
                moFrm = Nothing
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Updates one symbol type. The global gbOmniScanEntitled is swapped for bOmniScan while the
    ''' worker runs, so its entitlement checks follow this type; the Finally restores it even on
    ''' failure. After the worker completes, stock updates outside maintenance reload lists and
    ''' fields and re-analyse the scans.
    ''' </summary>
    Private Sub UpdateHistoryForSymbolType( _
            ByVal sCountry As String, _
            ByVal nSymbolType As enuSymbolType, _
            ByVal bData As Boolean, _
            ByVal bOmniScan As Boolean, _
            ByVal bSelectedScansOnly As Boolean, _
            ByVal dProgressFraction As Double, _
            ByVal dUpdateDate As Date)

        Dim bGlobOmniScanEntitled As Boolean

        bGlobOmniScanEntitled = gbOmniScanEntitled

        gbOmniScanEntitled = bOmniScan

        Try
            Dim lProfBeginTicks As Long = Date.Now.Ticks

            ProcessCriticalUpdates(sCountry, nSymbolType)

            CThreadPool.LastErrNumber = 0

            ' mnCurProcess indexes madProcessPercent. Resetting it to 0 makes the worker's first
            ' step use the first share.
            mnCurProcess = 0

            moUpdateHistState = BeginUpdateHistory(AddressOf CallBackUpdateHistory, Nothing, nSymbolType, bData, dProgressFraction, dUpdateDate)
            dProgressFraction = moUpdateHistState.ProgressFraction
            ' This blocks until the worker signals and rethrows any exception it recorded, so the
            ' flags read below are final.
            EndUpdateHistory(moUpdateHistState, sCountry, nSymbolType)

            If Not mbMaintenance AndAlso nSymbolType = enuSymbolType.enuSymbolTypeStock Then
                If goSymbolListManager IsNot Nothing AndAlso goSymbolListManager.IsInitialized Then
                    ' If the list manager is already initialised, only the changed parts are
                    ' reloaded; otherwise OmniScans is initialised fresh.
                    If mbListsUpdated Then goSymbolListManager.LoadAllLists()
                    If mbFieldsUpdated Then goFundamentalScans.RaiseFieldsUpdatedEvent()
                Else
                    If bOmniScan AndAlso Not goDBCD.IsDatabaseSetForPartialBatchDownload(sCountry, nSymbolType) Then
                        InitializeOmniScans(nSymbolType, True, False, False)
                        goOneHistoryFile.InitializeStatus(AddressOf OnFileStatus, AddressOf OnFileProgress, AddressOf ProcessIsCancelled, AddressOf EnableCancel)
                    End If
                End If

                If mbFundamentalsUpdated Or mbListsUpdated Or mbSubscriptionsUpdated OrElse mcolFieldsUpdated.Count > 0 Then
                    If mbFundamentalsUpdated Or mbListsUpdated Then mcolFieldsUpdated.Clear()
                    ' The progress share uses mnCurProcess as the worker left it, which is the
                    ' index after its last step.
                    COmniScans.AnalyzeSymbolLists(nSymbolType, bSelectedScansOnly, True, False, True, True, mcolFieldsUpdated, dProgressFraction * madProcessPercent(mnCurProcess), moFrm)
                End If
                If (mbListsUpdated Or mbFieldsUpdated) AndAlso gctlOmniScans IsNot Nothing Then gctlOmniScans.Reload()
            End If

            Timing(lProfBeginTicks, String.Format("{0}: Update history took ", SymbolTypeDisplayName(nSymbolType)))
        Finally
            ' The global entitlement flag is restored even when the update throws.
            gbOmniScanEntitled = bGlobOmniScanEntitled
        End Try

    End Sub

    ''' <summary>
    ''' Prepares the form, wires its cancel to AbortUpdateHistory, stores the call's parameters in a
    ''' new CASyncStateHistUpdate and queues the worker thread. mdelAbortCloseForm is created first
    ''' so an abort during the run can close the form.
    ''' </summary>
    Private Function BeginUpdateHistory( _
            ByVal oCallback As AsyncCallback, _
            ByVal oState As Object, _
            ByVal nSymbolType As enuSymbolType, _
            ByVal bData As Boolean, _
            ByVal dProgressFraction As Double, _
            ByVal dUpdateDate As Date) As IAsyncResult

        mdelAbortCloseForm = New DelegateAbortCloseForm(AddressOf AbortCloseForm)

        moFrm.Initialize(TL(IIf(bData, "OmniData Update", "Subscriptions Update.")), AddressOf AbortUpdateHistory)
        moFrm.SetStatusMessageMinor(TL("%1: Updating History Data...", SymbolTypeDisplayName(nSymbolType)))

        ' The state is assigned to moUpdateHistState before the thread is added, because the
        ' worker reads its symbol type and fraction from that field as soon as it starts.
        moUpdateHistState = New CASyncStateHistUpdate( _
            oState, _
            oCallback, _
            nSymbolType, _
            bData, _
            dProgressFraction, _
            dUpdateDate)

        moUpdateHistThread = New CThread("", "UpdateHistoryDatabase", AddressOf UpdateHistoryDatabaseThread, True)
        CThreadPool.AddThread(moUpdateHistThread)
        Return moUpdateHistState

    End Function

    ''' <summary>
    ''' Waits for the worker, then cleans up. A worker exception is rethrown wrapped. A CNSException
    ''' stays a CNSException, so UpdateHistory's handler still takes its CNSException branch. The
    ''' Finally checks compaction, refreshes symbol info and disposes the state on every path.
    ''' </summary>
    Private Sub EndUpdateHistory(ByVal oAsyncResult As System.IAsyncResult, ByVal sCountry As String, ByVal nSymbolType As enuSymbolType)

        Dim bComplete As Boolean
        Dim oUpdateHistState As CASyncStateHistUpdate = oAsyncResult
        Dim oDatabase As CClientDatabase

        Try
            OTError.TraceVerbose("Entering EndUpdateHistory...")
            Do Until bComplete
                ' Waiting in 10 ms slices with DoEvents keeps the form repainting and its cancel
                ' button working while this UI-thread method blocks.
                Application.DoEvents()
                bComplete = oAsyncResult.AsyncWaitHandle.WaitOne(10, False)
            Loop
            OTError.TraceVerbose("EndUpdateHistory: exiting the waiting loop with complete={0}", bComplete)

            If oUpdateHistState.Exception IsNot Nothing Then
                OTError.TraceVerbose("EndUpdateHistory: State has an exception: {0}", oUpdateHistState.Exception.ToString())

                If TypeOf oUpdateHistState.Exception Is CNSException Then
                    Throw New CNSException(oUpdateHistState.Exception.Message, oUpdateHistState.Exception)
                Else
                    Throw New Exception(oUpdateHistState.Exception.Message, oUpdateHistState.Exception)
                End If
            End If

        Finally
            oDatabase = goDBCD.GetSymbolsDatabase(sCountry, nSymbolType)
            ' The compaction check runs even after a worker failure, because it sits in the
            ' Finally.
            If NeedToCompact(oDatabase.Settings, oDatabase.DBPath, 2) Then CompactDatabase(sCountry, nSymbolType)
            If mbSymbolsDBUpdated Then
                OTError.TraceVerbose("RefreshSymbolInfo")
                goDBCD.RefreshSymbolInfo(sCountry, nSymbolType)
            End If

            mdelAbortCloseForm = Nothing

            oUpdateHistState.Dispose()

            ' After a cancel, AbortUpdateHistory has already stopped the thread and cleared the
            ' field, so it is not stopped a second time here.
            If Not ProcessIsCancelled() AndAlso moUpdateHistThread IsNot Nothing Then
                OTError.TraceVerbose("EndUpdateHistory: Stopping moUpdateHistThread...")
                moUpdateHistThread.StopThread()
                OTError.TraceVerbose("EndUpdateHistory: moUpdateHistThread stopped successfully.")
                moUpdateHistThread = Nothing
            End If
            moUpdateHistState = Nothing

        End Try

    End Sub

    ''' <summary>
    ''' Cancel handler. It requests a cooperative cancel, then pumps messages while waiting up to 60
    ''' seconds for the thread to exit, and forces StopThread if it is still alive. The form is then
    ''' closed through mdelAbortCloseForm, marshalled with Invoke when called off the UI thread.
    ''' Exceptions accepted by FilterNativeException are logged with native stack details; others
    ''' propagate.
    ''' </summary>
    Public Sub AbortUpdateHistory(ByVal bFormClosed As Boolean)

        Dim sNativeStackTrace As String = String.Empty

        Try
            mbUserAbort = True

            If (moUpdateHistThread IsNot Nothing) Then

                moUpdateHistThread.Cancel()
                Dim dStartTime As Date = Now
                ' The field is re-checked each pass because the worker sets it to Nothing when it
                ' finishes successfully.
                Do While (moUpdateHistThread IsNot Nothing) AndAlso moUpdateHistThread.Thread.IsAlive
                    If Now.Subtract(dStartTime) > System.TimeSpan.FromSeconds(60) Then
                        Log("AbortUpdateHistory: Timeout")
                        Exit Do
                    End If
                    System.Windows.Forms.Application.DoEvents()
                Loop
                If (moUpdateHistThread IsNot Nothing) AndAlso moUpdateHistThread.Thread.IsAlive Then
                    moUpdateHistThread.StopThread()
                End If
                moUpdateHistThread = Nothing

            End If

            If moFrm IsNot Nothing And Not bFormClosed Then
                If moFrm.InvokeRequired Then
                    ' mdelAbortCloseForm exists only between BeginUpdateHistory and
                    ' EndUpdateHistory, which create and clear it.
                    moFrm.Invoke(mdelAbortCloseForm)
                Else
                    mdelAbortCloseForm.Invoke()
                End If
            End If

        Catch ex As Exception When OTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStackTrace)
            OTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackTrace, False)
        End Try


    End Sub

    ''' <summary>
    ''' Runs on the form's thread through mdelAbortCloseForm. It reports the cancel and disposes the
    ''' form once; moFrm is cleared so a repeated call does nothing.
    ''' </summary>
    Sub AbortCloseForm()

        Dim sNativeStackTrace As String = String.Empty

        Try
            If moFrm IsNot Nothing Then
                HistUpdateStatusNotify(enuHistoryUpdateStatus.enuCancelled, TL("User initiated cancel"))
                moFrm.Terminate()
                moFrm = Nothing
            End If
        Catch ex As Exception When OTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStackTrace)
            OTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackTrace, False)
        End Try

    End Sub

    ''' <summary>
    ''' Invoked by the worker through InvokeCallback just before completion, so it runs on the
    ''' worker thread. It sets the completion message for the data or subscriptions update.
    ''' </summary>
    Private Sub CallBackUpdateHistory(ByVal oAsyncResult As System.IAsyncResult)

        Dim oUpdateHistState As CASyncStateHistUpdate = oAsyncResult

        moFrm.SetStatusMessageMinor(TL(IIf(oUpdateHistState.Data, "%1: Update History Database Completed.", "%1: Update Subscriptions Completed."), SymbolTypeDisplayName(oUpdateHistState.SymbolType)))

    End Sub

    ''' <summary>
    ''' Worker body. Steps run in a fixed order, and each step's progress share is ProgressFraction
    ''' × madProcessPercent(mnCurProcess). For example, a fraction of 50 and a share of 0.1 give 5.
    ''' mnCurProcess must advance in step with the table SetPercentageStatusValues builds.
    ''' CheckHistUpdateCanceled runs between steps. A failure is stored on the state and signalled
    ''' for EndUpdateHistory to rethrow.
    ''' </summary>
    Private Sub UpdateHistoryDatabaseThread()

        Dim atRenames() As TypeRenameRec
        Dim bCacheRefreshed As Boolean
        Dim bGuessCompact As Boolean
        Dim nNumRenames As Integer

        OTError.TraceVerbose("Entering UpdateHistoryThread...")

        Dim oDatabase As CClientDatabase = goDBCD.GetSymbolsDatabase("US", moUpdateHistState.SymbolType)
        ' Paired with EndThreadUpdate in the Finally, so the database leaves thread-update mode on
        ' every exit.
        oDatabase.BeginThreadUpdate()

        Try

            ' These flags are reset for each run; UpdateHistoryForSymbolType reads them after the
            ' worker completes.
            mbListsUpdated = False
            mbFieldsUpdated = False
            mbFundamentalsUpdated = False
            mcolFieldsUpdated.Clear()

            If mbGuessUpdate Then
                OTError.TraceVerbose("Guess update...")
                If mbForceUpdate Then
                    bGuessCompact = True
                Else
                    ' A forced update always plans compaction. Otherwise MustCompactHistory
                    ' decides, with a margin of 0 in maintenance mode and NUM_QUOTE_FILES_MARGIN
                    ' otherwise.
                    bGuessCompact = MustCompactHistory("US", moUpdateHistState.SymbolType, IIf(mbMaintenance, 0, NUM_QUOTE_FILES_MARGIN))
                End If
            End If

            OTError.TraceVerbose("SetPercentageStatusValues")
            ' This must run before the first madProcessPercent lookup below.
            SetPercentageStatusValues(gbOmniScanEntitled, mbMaintenance, bGuessCompact)
            OTError.TraceVerbose("UpdateSymbolList")
            ' atRenames and nNumRenames are handed on to RenameSymbols near the end of the run.
            mbSymbolsDBUpdated = UpdateSymbolList(moUpdateHistState.SymbolType, moUpdateHistState.UpdateDate, moUpdateHistState.ProgressFraction * madProcessPercent(mnCurProcess), atRenames, nNumRenames)
            mnCurProcess += 1

            If gbOmniScanEntitled Then
                OTError.TraceVerbose("CreateCacheFile")
                CreateCacheFile("US", moUpdateHistState.SymbolType)
            End If

            ' Criteria, groups, folders, lists and fundamentals are skipped in maintenance mode
            ' and when msDebugSymbol is set.
            If Not mbMaintenance AndAlso msDebugSymbol.Length = 0 Then

                CheckHistUpdateCanceled()
                OTError.TraceVerbose("UpdateFundamentalCriteriaInfo")
                mbFieldsUpdated = UpdateFundamentalCriteriaInfo(moUpdateHistState.SymbolType, 0)

                CheckHistUpdateCanceled()
                OTError.TraceVerbose("UpdateIndustryGroupInfo")
                UpdateIndustryGroupInfo(moUpdateHistState.SymbolType, 0)
                CheckHistUpdateCanceled()
                OTError.TraceVerbose("UpdateFoldersInfo")
                UpdateFoldersInfo(moUpdateHistState.SymbolType, 0)
                CheckHistUpdateCanceled()
                OTError.TraceVerbose("UpdateListsInfo")
                mbListsUpdated = UpdateListsInfo(moUpdateHistState.SymbolType, 0)

                If gbOmniScanEntitled Then
                    CheckHistUpdateCanceled()
                    OTError.TraceVerbose("UpdateFundamentalInfo")
                    mbFundamentalsUpdated = UpdateFundamentalInfo(moUpdateHistState.SymbolType, moUpdateHistState.ProgressFraction * madProcessPercent(mnCurProcess))
                    mnCurProcess += 1

                    OTError.TraceVerbose("UpdateFundamentalHistory")
                    mbFundamentalsUpdated = mbFundamentalsUpdated Or UpdateFundamentalHistory(moUpdateHistState.SymbolType, moUpdateHistState.ProgressFraction * madProcessPercent(mnCurProcess))
                End If
            End If

            mnCurProcess += 1
            CheckHistUpdateCanceled()
            OTError.TraceVerbose("UpdateSubscriptionsData")
            mbSubscriptionsUpdated = UpdateSubscriptionsData(False, moUpdateHistState.SymbolType, moUpdateHistState.ProgressFraction * madProcessPercent(mnCurProcess), mcolFieldsUpdated)
            mnCurProcess += 1
            OTError.TraceVerbose("UpdateSubscriptionsDataV2")
            mbSubscriptionsUpdated = mbSubscriptionsUpdated Or UpdateSubscriptionsData(True, moUpdateHistState.SymbolType, moUpdateHistState.ProgressFraction * madProcessPercent(mnCurProcess), mcolFieldsUpdated)
            mnCurProcess += 1

            ' Compaction goes ahead only when entitled, planned earlier, and MustCompactHistory
            ' with the normal margin now returns False.
            Dim bNeedToCompact As Boolean = gbOmniScanEntitled AndAlso
                                  bGuessCompact AndAlso
                                  Not MustCompactHistory("US", moUpdateHistState.SymbolType, NUM_QUOTE_FILES_MARGIN)


            ' The cache is loaded before updates are applied when compaction is planned or
            ' GetFileInfo returns True. bCacheRefreshed stops the non-compaction branch from
            ' loading it again.
            If bNeedToCompact OrElse _
               goDBUpdates.GetFileInfo(enuFileType.enuHistory, "US", moUpdateHistState.SymbolType, #1/1/1970#, True, Nothing, 0) Then
                OTError.TraceVerbose("SetStatusMessageMinor")
                moFrm.SetStatusMessageMinor(TL("Loading the data files into memory..."))

                OTError.TraceVerbose("RefreshCache1")
                RefreshCache(moUpdateHistState.SymbolType, gbOmniScanEntitled)
                bCacheRefreshed = True
            End If
            CheckHistUpdateCanceled()
            OTError.TraceVerbose("ApplyHistoryUpdates")
            ApplyHistoryUpdates(moUpdateHistState.SymbolType, moUpdateHistState.ProgressFraction * madProcessPercent(mnCurProcess))
            mnCurProcess += 1

            ' The compaction branch saves quotes, applies corrections and compacts split and
            ' dividend files, then records LastCompleteDate as LastHistUpdateDate. Its Finally
            ' refreshes the cache whether or not those steps throw.
            If bGuessCompact Then

                If bNeedToCompact AndAlso msDebugSymbol.Length = 0 Then
                    OTError.TraceVerbose("UpdateCacheFile")
                    UpdateCacheFile("US", moUpdateHistState.SymbolType)
                End If

                OTError.TraceVerbose("ReleaseCacheMemory")
                ReleaseCacheMemory("US", moUpdateHistState.SymbolType)

                Try
                    CheckHistUpdateCanceled()
                    OTError.TraceVerbose("SaveQuotes")
                    SaveQuotes(moUpdateHistState.SymbolType, moUpdateHistState.ProgressFraction * madProcessPercent(mnCurProcess))
                    mnCurProcess += 1

                    OTError.TraceVerbose("ApplyCorrections")
                    ApplyCorrections(moUpdateHistState.SymbolType, moUpdateHistState.ProgressFraction * madProcessPercent(mnCurProcess))
                    mnCurProcess += 1

                    OTError.TraceVerbose("CompactSplitFiles (splits)")
                    CompactSplitFiles(moUpdateHistState.SymbolType, False, moUpdateHistState.ProgressFraction * madProcessPercent(mnCurProcess))
                    OTError.TraceVerbose("CompactSplitFiles (dividends)")
                    CompactSplitFiles(moUpdateHistState.SymbolType, True, moUpdateHistState.ProgressFraction * madProcessPercent(mnCurProcess))
                    mnCurProcess += 1

                    goDBCD.LastHistUpdateDate("US", moUpdateHistState.SymbolType) = goDBCD.LastCompleteDate("US", moUpdateHistState.SymbolType)

                    ' Free up any extra memory used by the history update:
                    ForceGC()

                    If gbOmniScanEntitled AndAlso Not bNeedToCompact AndAlso msDebugSymbol.Length = 0 Then
                        OTError.TraceVerbose("UpdateCacheFileComplete")
                        UpdateCacheFileComplete("US", moUpdateHistState.SymbolType)
                    End If

                Finally
                    OTError.TraceVerbose("ForceGC")
                    ForceGC()
                    OTError.TraceVerbose("RefreshCache2")
                    ' Refresh data cache and free up any extra memory used by the history update:
                    RefreshCache(moUpdateHistState.SymbolType, True)
                End Try
                OTError.TraceVerbose("GetSymbolsDatabase")
                ' The CacheFile settings section is removed once compaction has finished and the
                ' cache has been refreshed.
                goDBCD.GetSymbolsDatabase("US", moUpdateHistState.SymbolType).Settings.DeleteSection("CacheFile")

            Else
                If Not bCacheRefreshed Then
                    OTError.TraceVerbose("RefreshCache3")
                    RefreshCache(moUpdateHistState.SymbolType, gbOmniScanEntitled)
                End If
                ' This skips the three progress slots that the compaction branch would use for
                ' SaveQuotes, ApplyCorrections and CompactSplitFiles, so later indices line up.
                mnCurProcess += 3
            End If

            OTError.TraceVerbose("RenameSymbols")
            ' The results are OR-ed, so any step reporting a change makes EndUpdateHistory call
            ' RefreshSymbolInfo.
            mbSymbolsDBUpdated = mbSymbolsDBUpdated Or RenameSymbols(moUpdateHistState.SymbolType, moUpdateHistState.ProgressFraction * madProcessPercent(mnCurProcess), atRenames, nNumRenames)
            OTError.TraceVerbose("DeleteFiles")
            goDBUpdates.DeleteFiles("US", moUpdateHistState.SymbolType, enuFileType.enuSymbolInfoV2)
            mnCurProcess += 1

            OTError.TraceVerbose("ProcessSQLCommands")
            mbSymbolsDBUpdated = mbSymbolsDBUpdated Or ProcessSQLCommands("US", moUpdateHistState.SymbolType, moUpdateHistState.ProgressFraction * madProcessPercent(mnCurProcess))
            mnCurProcess += 1

        Catch ex As System.Threading.ThreadAbortException
            ' A thread abort is recorded as a user abort, so UpdateHistory only logs it. The
            ' runtime re-raises ThreadAbortException at the end of this Catch, so the callback
            ' below is not reached.
            moUpdateHistThread.Exception = New CNSException(enuNSError.enuUserAbort)
            moUpdateHistState.Exception = New CNSException(enuNSError.enuUserAbort)
            moUpdateHistState.SignalCompletion()

            OTError.TraceVerbose("UpdateHistoryThread thread aborted.")

        Catch ex As Exception
            OTError.TraceVerbose("UpdateHistoryThread thread error: {0}", ex.ToString())

            CThreadPool.LastErrNumber = Err.Number
            If moUpdateHistThread IsNot Nothing Then moUpdateHistThread.Exception = ex

            If moUpdateHistState IsNot Nothing Then
                moUpdateHistState.Exception = ex
                moUpdateHistState.SignalCompletion()
            End If

            ' Exit Sub skips the success callback; the Finally still ends the thread update.
            Exit Sub
        Finally
            oDatabase.EndThreadUpdate()
        End Try

        OTError.TraceVerbose("InvokeCallback")
        ' The callback runs before completion is signalled, so the completion message is set
        ' before EndUpdateHistory wakes.
        moUpdateHistState.InvokeCallback()

        OTError.TraceVerbose("SignalCompletion")
        moUpdateHistState.SignalCompletion()

        ' Clearing the field lets AbortUpdateHistory's wait loop end, and EndUpdateHistory then
        ' skips StopThread.
        moUpdateHistThread = Nothing

        OTError.TraceVerbose("Exiting UpdateHistoryThread with success")

    End Sub

#End Region

End Class
