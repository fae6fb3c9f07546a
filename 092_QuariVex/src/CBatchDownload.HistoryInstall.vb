' Downloads one symbol's daily bars from the OmniData feed into local history stores, and offers,
' downloads and runs full-history install packages. DownloadSymbolInternal gets a start date from
' DetermineSymbolEndDate and fetches bars from that date. It then either replaces the stored
' history or adds the new bars to it, and refreshes caches, history info and the OmniScan
' one-history file. The install path starts at CheckInstallSymbolType, which picks the V1 or V2
' prompt by recurring authorization and hands the choices to InstallHistory. InstallHistory tears
' down the globals, runs the package, records forced dates and rebuilds the globals. The VTWeb.INI
' keys are shared by GetInstallURL, both SetHistoryForcedDate overloads and ForceInstallHistory,
' whose user-INI copies decide whether a newer package is due.
Option Strict Off
Option Explicit On
Imports System.Threading
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Imports ZenveLor
Imports VelnoMex.CIni
Imports VelnoMex.modDBUtils
Imports VelnoMex.modUtilityMain
Imports VelnoMex.modUtility
Imports VelnoMex.modAppUtils


Partial Public Class CBatchDownload


    ''' <summary>
    ''' Returns True only after the bars are fetched and stored. It returns False on a failed date
    ''' lookup, connection, entitlement or fetch. When FilterNativeException accepts an exception,
    ''' it is logged and the function falls through to its default False.
    ''' </summary>
    Function DownloadSymbolInternal(ByVal tSymbol As TypeSymbol) As Boolean
        Dim sNativeErrorInfo As String = String.Empty
        Try
            Dim dForceFullUpdateCheck As Date
            Dim bSymbolCached As Boolean
            
            ' Clears the abort flag that CheckConcurrentUpdate polls, so an abort from an earlier
            ' run is not seen during this download.
            mbUserAbort = False
            
            'If symbol history is not on file then this is a load all history as a result of symbol change or if just building a batch for collecting names in that case we download from 1/2/1970
            If Not (goDBCD.HistoryExists(tSymbol) OrElse goDBUpdates.HistoryExists(tSymbol)) Then
                ' Neither the client nor the updates database has this symbol, so the fetch starts
                ' from this fixed early date.
                dForceFullUpdateCheck = New Date(1970, 1, 2)
            ElseIf Not DetermineSymbolEndDate(tSymbol, dForceFullUpdateCheck, bSymbolCached) Then
                Return False
            End If
            
            'Make sure that we are entitled to futures before downloading the history.
            If tSymbol.nType = enuSymbolType.enuSymbolTypeFuture AndAlso goDBCD.IsDatabaseInstalled("US", enuSymbolType.enuSymbolTypeFuture, True) = False Then
                ' Futures entitlement is checked only when the US futures database is not
                ' installed, and the feed connects only if it is not already connected.
                If goOmniDataDownload.Connected = False AndAlso goOmniDataDownload.Connect() = False Then
                    Return False
                ElseIf CType(goOmniDataDownload, CEODNSData).LoginResult.IsEntitledForSymbolType(tSymbol.sCountry, enuSymbolType.enuSymbolTypeFuture, False) = False Then
                    MsgBox(TL("Not entitled for futures."), MsgBoxStyle.Exclamation, TL("OmniData Login"))
                    Return False
                End If
            End If
            
            'Get the history from the FE
            Dim nBarCount As Integer
            Dim dDates() As Date
            Dim fOpen() As Single
            Dim fLow() As Single
            Dim fHigh() As Single
            Dim fClose() As Single
            Dim fVolume() As Single
            Dim fAdjClose() As Single
            Dim bComplete As Boolean
            ' GetHistoryEx fills the arrays and nBarCount ByRef for the range from the start date
            ' to Date.MaxValue, and sets bComplete. fAdjClose is fetched but never copied into the
            ' bars.
            If CType(goOmniDataDownload, CEODNSData).GetHistoryEx(tSymbol.sSymbol, tSymbol.sCountry, tSymbol.sExchange, tSymbol.nType, dForceFullUpdateCheck, Date.MaxValue, 2, nBarCount, dDates, fOpen, fHigh, fLow, fClose, fVolume, fAdjClose, bComplete) = False Then
                Return False
            End If
            
            ' With nBarCount 0 this declares tBars(-1), an empty array, and the loop below does
            ' not run.
            Dim tBars(nBarCount - 1) As TypeBar
            Dim i As Integer
            For i = 0 To nBarCount - 1
                ' The time part is dropped, so each bar is keyed by calendar day only.
                tBars(i).dDate = CDate(dDates.GetValue(i)).Date
                tBars(i).tQuote.SetQuote(fOpen(i), fHigh(i), fLow(i), fClose(i), fVolume(i))
            Next
            
            Dim bWroteToHistFile As Boolean
            ' Takes the full-replacement path when the feed sets bComplete, or when the start date
            ' is Nothing, meaning no store had bars. Any other case goes to the incremental
            ' UpdateHistory.
            If bComplete Or (dForceFullUpdateCheck = Nothing) Then
                ' A complete flag on a dated request means the stored history must be replaced.
                ' The history is fetched again with no start date, and tBars is rebuilt from that
                ' result.
                If dForceFullUpdateCheck <> Nothing Then
                    'partial history does not have full symbol history - reload from day one
                    If CType(goOmniDataDownload, CEODNSData).GetHistoryEx(tSymbol.sSymbol, tSymbol.sCountry, tSymbol.sExchange, tSymbol.nType, Nothing, Date.MaxValue, 2, nBarCount, dDates, fOpen, fHigh, fLow, fClose, fVolume, fAdjClose, bComplete) = True Then
                        ' ReDim without Preserve discards the bars from the first, partial fetch.
                        ReDim tBars(nBarCount - 1)
                        For i = 0 To nBarCount - 1
                            tBars(i).dDate = CDate(dDates.GetValue(i)).Date
                            tBars(i).tQuote.SetQuote(fOpen(i), fHigh(i), fLow(i), fClose(i), fVolume(i))
                        Next
                    Else
                        ' Nothing has been written yet, so a failed reload leaves every store
                        ' unchanged.
                        modOTError.Log("{0}: DownloadSymbol - Reload the whole data failed", tSymbol.ToString())
                        Return False
                    End If
                End If
                
                'We need to update the symbol we got a new price split.
                SaveNewHistory(tSymbol, tBars, nBarCount, False)
                
                ' A full save always counts as a history-file write. In the incremental branch
                ' below, it counts only when UpdateHistory succeeds and the end date did not come
                ' from the memory cache.
                bWroteToHistFile = True
            Else
                'if symbol is not in updates db then file.dat was not created
                bWroteToHistFile = goDBUpdates.UpdateHistory(tSymbol, tBars, nBarCount, False) AndAlso Not bSymbolCached
            End If
            
            'UpdateCachedCorrections makes sure all the prices are promptly up to date
            UpdateCachedQuotes(tSymbol, tBars, nBarCount)
            ' Both branches reach here with whichever bar set was kept, so the caches see the same
            ' bars that were saved.
            UpdateCachedCorrections(tSymbol, False, tBars, nBarCount)
            
            'save info about download time on symbol
            goDBCD.SetHistoryInfo(tSymbol, tBars, nBarCount, bComplete, False)
            
            ' The symbol's pending file request is removed only after its history info has been
            ' recorded.
            goDBCD.DeleteFileRequest(tSymbol)
            
            'Update omniscan one history file if necessary.
            If (gbOmniScanEntitled = True) AndAlso (goDBCD.IsDatabaseSetForPartialBatchDownload(tSymbol.sCountry, tSymbol.nType) = False) Then
                ' Runs only when OmniScan is entitled, the database is not set for partial batch
                ' download, and the one-history file exists.
                If goOneHistoryFile IsNot Nothing AndAlso goOneHistoryFile.Exists Then
                    'Lock/unlock the binary stream once here, rather than repeatedly locking/unlocking the binary stream once for each history update.
                    If (bWroteToHistFile = True) Then
                        ' One writer is held for the whole update, and Finally releases it through
                        ' EndWrite even if UpdateSymbolData throws.
                        Dim oBinWriter As BinaryWriter = goOneHistoryFile.BeginWrite()
                        Try
                            ' This overload receives the writer but not the bars.
                            goOneHistoryFile.UpdateSymbolData(tSymbol, False, True, True, oBinWriter)
                        Finally
                            goOneHistoryFile.EndWrite(oBinWriter)
                        End Try
                    Else
                        ' When no history-file write is counted, the bars fetched above are passed
                        ' in directly with no writer.
                        goOneHistoryFile.UpdateSymbolData(tSymbol, tBars, nBarCount, False, False, Nothing)
                    End If
                End If
            End If
            
            Return True
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrorInfo)
            ' After logging, the function returns its default value, False.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorInfo, False)
        End Try
    End Function
    
    ' determines which date to get updated history from
    ' determines correct date by comparing endDate of data in client db and history db
    ' and choosing the greater (latest) of the two
    ' returns symbol data cached
    Private Function DetermineSymbolEndDate(ByRef tSymbol As TypeSymbol, ByRef dEndDate As Date, ByRef bSymbolCached As Boolean) As Boolean
        ' The loaders below fill this array and nBarCount ByRef; the last element is read as the
        ' end date.
        Dim tBars() As TypeBar
        Dim nBarCount As Integer
        
        ' Reset first, so only a memory-cache hit reports True to the caller.
        bSymbolCached = False
        
        ' try to find end date in memory cache
        If LoadCachedHistory(tSymbol, Date.MaxValue, 1, tBars, nBarCount) = True Then
            ' The memory cache is checked before either database. A hit also tells
            ' DownloadSymbolInternal that an incremental update does not count as a history-file
            ' write.
            dEndDate = tBars(nBarCount - 1).dDate
            bSymbolCached = True
            Return True
        End If
        
        ' Only the database lookups are guarded; an exception from LoadCachedHistory reaches the
        ' caller's handler.
        Try
            ' try to find end date in updates db
            If goDBUpdates.LoadHistory(tSymbol, Date.MaxValue, 1, tBars, nBarCount) = True Then
                ' sort the data in case something is off
                Array.Sort(tBars)
                ' After Array.Sort, the last element is taken as the latest bar, using TypeBar's
                ' own comparison.
                dEndDate = tBars(nBarCount - 1).dDate
                Return True
            End If
            
            ' try to find end date in client db
            If goDBCD.LoadHistory(tSymbol, Date.MaxValue, 1, tBars, nBarCount) = True Then
                ' Bars from the client database are read without sorting.
                dEndDate = tBars(nBarCount - 1).dDate
                Return True
            End If
            
            ' No store has bars, yet the function still returns True. Date.MinValue equals
            ' Nothing, so the caller takes the full-replacement path.
            dEndDate = Date.MinValue
        Catch ex As Exception
            Dim sFilePath As String
            
            'We get here for example on Decoding exceptions with update databases
            sFilePath = goDBUpdates.GetHistoryFileName(tSymbol)
            ' The path handed over is always the updates-database history file, whichever lookup
            ' threw.
            goDBCD.HandleDecodingException("CBatchDownload.DownloadSymbol", ex, tSymbol.sCountry, tSymbol.nType, sFilePath, modPrilaVikStorage.enuFileType.enuHistory)
            ' False makes DownloadSymbolInternal return False before any feed request.
            Return False
        End Try
        
        Return True
    End Function
    
    ''' <summary>
    ''' Takes the machine-wide named mutex "OmniDataUpdate" so only one process updates OmniData at
    ''' a time, and passes the mutex out ByRef. It returns True once the mutex is owned, and False
    ''' on user abort or application exit. After 180 seconds of waiting it throws instead.
    ''' </summary>
    Private Function CheckConcurrentUpdate(ByRef oMutex As Threading.Mutex, ByRef bAbort As Boolean) As Boolean
        Dim dStarted As Date
        Dim sTimeout As TimeSpan
        
        dStarted = Now
        sTimeout = TimeSpan.FromSeconds(180)
        ' The mutex is created unowned; ownership comes only from a successful WaitOne.
        oMutex = New Threading.Mutex(False, "OmniDataUpdate")
        
        ' A one-second first try; if it succeeds, the wait loop is skipped entirely.
        If oMutex.WaitOne(1000, False) = False Then
            Log("Detected a concurrent OmniData update process. Waiting for the concurrent process to finish...")
            moFrm.SetStatusMessageMinor("OmniData is currently updating from another application. Waiting for the concurrent application to finish updating...")
            ' Waits in one-second slices and pumps messages between them, so the form stays
            ' responsive and an abort click can set mbUserAbort.
            Do Until oMutex.WaitOne(1000, False) = True
                Call Application.DoEvents()
                If mbUserAbort = True Then
                    Log("Concurrent OmniData Update: Exiting->User aborted the process.")
                    Return False
                ElseIf VelnoMex.modUtilityMain.goGlobals.gbExit = True Then
                    Log("Concurrent OmniData Update: Exiting->Application exit.")
                    Return False
                ElseIf sTimeout < Now.Subtract(dStarted) Then
                    Log("Concurrent OmniData Update: Wait timeout.")
                    'CNSException propagates the error to the user so that OmniTrader does not hang silently.
                    Throw New CNSException(enuNSError.enuTimeout, "Timeout:  Concurrent OmniData update still running.")
                End If
            Loop
        End If
        ' Logged on both the immediate and the waited acquisition.
        Log("Concurrent OmniData Update: The concurrent process finished.")
        
        Return True
    End Function


    Private Function CheckInstallSymbolType(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, ByVal bUsingOmniDataFeed As Boolean, ByVal bOutdated As Boolean) As Boolean
        ' Recurring authorization selects the V2 prompt with its FL-symbols and full-history
        ' choices; otherwise the V1 prompt is used.
        If goSecurity.AuthorizedRecurring() Then
            Return CheckInstallSymbolTypeV2(sCountry, nSymbolType, bUsingOmniDataFeed, bOutdated)
        Else
            Return CheckInstallSymbolTypeV1(sCountry, nSymbolType, bUsingOmniDataFeed, bOutdated)
        End If
    End Function
    
    ''' <summary>
    ''' Asks whether to install history for one symbol type, or for all when nSymbolType is -1, and
    ''' runs InstallHistory on the chosen packages. Returns False when the prompt is suppressed,
    ''' cancelled or declined.
    ''' </summary>
    Private Function CheckInstallSymbolTypeV1(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, ByVal bUsingOmniDataFeed As Boolean, ByVal bOutdated As Boolean) As Boolean
        Dim frmInstall As New frmDownloadInstallData
        Dim sMessage As String
        Dim bDontAskAgain As Boolean
        Dim nResult As DialogResult
        Dim InstallStocksIndexesFunds As Boolean
        Dim InstallFunds As Boolean
        Dim InstallOptionsV2 As Boolean
        ' Any of the three don't-ask flags that applies suppresses the prompt. The general
        ' DontAskToInstall flag applies to every type.
        If (nSymbolType = enuSymbolType.enuSymbolTypeOptionableEquityV2 And LoadStringBooleanFromIni(gsDalrizaINI, "OmniData", "DontAskToInstallOptionsV2", False)) _
        OrElse (nSymbolType = enuSymbolType.enuSymbolTypeFuture And LoadStringBooleanFromIni(gsDalrizaINI, "OmniData", "DontAskToInstallFutures", False)) _
        OrElse LoadStringBooleanFromIni(gsDalrizaINI, "OmniData", "DontAskToInstall", False) Then
            Return False
        End If
        
        'Setup goOTProcessCallback for new OmniSplash progress bar
        goOTProcessCallback.ShowSplash(False)
        ' Both callback steps run before any install URL or package size is read below.
        goOTProcessCallback.DownloadWEBIniFile(False)
        
        ' -1 means no single type was given, so one dialog offers every package with its download
        ' size.
        If nSymbolType = -1 Then
            Dim lStocksIndexFundsSize As Long
            Dim lOptionsSize As Long
            Dim lFuturesSize As Long
            
            goMouse.Busy()
            Try
                ' These calls read the StocksFull, StocksFundsFull and OptionablesV2Full keys, in
                ' that order.
                lStocksIndexFundsSize = GetFileSize(GetInstallURL(True, False, False))
                lOptionsSize = GetFileSize(GetInstallURL(True, True, False))
                lFuturesSize = GetFileSize(GetInstallURL(False, False, True))
            Finally
                ' The busy cursor is restored even if a size request throws.
                goMouse.Done()
            End Try
            
            frmInstall.Initialize(bUsingOmniDataFeed, bOutdated, lStocksIndexFundsSize, lOptionsSize, lFuturesSize)
            nResult = frmInstall.ShowDialog()
            ' The checkbox is stored under both keys before the result is checked, so it sticks
            ' even when the dialog is cancelled.
            SaveStringBooleanToIni(gsDalrizaINI, "OmniData", "DontAskToInstall", frmInstall.chkDontAskAgain.Checked)
            SaveStringBooleanToIni(gsDalrizaINI, "OmniData", "DontAskToInstallOptionsV2", frmInstall.chkDontAskAgain.Checked)
            If nResult <> Windows.Forms.DialogResult.OK _
            OrElse frmInstall.optNo.Checked = True Then
                Return False
            End If

            ' The everything choice ties funds to the stocks checkbox; the other choice never
            ' installs funds.
            If frmInstall.optYesEverything.Checked = True Then
                InstallStocksIndexesFunds = frmInstall.chkStocksIndexesFull.Checked
                InstallFunds = InstallStocksIndexesFunds
                InstallOptionsV2 = frmInstall.chkOptionsFull.Checked
            Else
                InstallStocksIndexesFunds = frmInstall.chkStocksIndexesFull.Checked
                InstallFunds = False
                InstallOptionsV2 = frmInstall.chkOptionsFull.Checked
            End If
        Else
        
            ' The options prompt keeps its own don't-ask key, so declining it does not silence
            ' prompts for other types.
            If nSymbolType = enuSymbolType.enuSymbolTypeOptionableEquityV2 Then
                sMessage = String.Format(TL("Options2 Modeling Data is {0}.") & vbCrLf _
                                         & TL("Would you like to download and install it now?"), _
                                         TIIf(bOutdated, TL("outdated"), TL("not installed")))
                nResult = frmNSMessageBox.Show(sMessage, MessageBoxButtons.YesNo, MessageBoxIcon.Warning, TL("Options Modeling Data not Installed"), bDontAskAgain)
                SaveStringBooleanToIni(gsDalrizaINI, "OmniData", "DontAskToInstallOptionsV2", bDontAskAgain)
            Else
                sMessage = String.Format(TL("OmniData history for {0} is {1}.") & vbCrLf _
                                         & TL("Would you like to download and install it now?"), _
                                         SymbolTypeToList(nSymbolType), _
                                         TIIf(bOutdated, TL("outdated"), TL("not installed")))
                nResult = frmNSMessageBox.Show(sMessage, MessageBoxButtons.YesNo, MessageBoxIcon.Warning, TL("OmniData not Installed"), bDontAskAgain)
                SaveStringBooleanToIni(gsDalrizaINI, "OmniData", "DontAskToInstall", bDontAskAgain)
            End If
            If nResult <> Windows.Forms.DialogResult.Yes Then
                Return False
            End If
            
            ' Traced: Stock gives stocks only (StocksFull); Fund sets both flags
            ' (StocksFundsFull). Future leaves both False, so InstallHistory returns True without
            ' a download.
            InstallStocksIndexesFunds = nSymbolType = enuSymbolType.enuSymbolTypeStock
            InstallFunds = nSymbolType = enuSymbolType.enuSymbolTypeFund
            If InstallFunds Then InstallStocksIndexesFunds = True
            InstallOptionsV2 = nSymbolType = enuSymbolType.enuSymbolTypeOptionableEquityV2
        End If
        
        ' The stocks and funds package is installed before the options package. The second call
        ' runs even when the first fails, and the result is True only if both succeed. When only
        ' options are chosen, the first call returns True at once.
        CheckInstallSymbolTypeV1 = InstallHistory(sCountry, nSymbolType, bOutdated, InstallStocksIndexesFunds, InstallFunds, False)
        
        If InstallOptionsV2 Then
            CheckInstallSymbolTypeV1 = InstallHistory(sCountry, nSymbolType, bOutdated, False, False, True) AndAlso CheckInstallSymbolTypeV1
        End If
        
    End Function
    
    
    ''' <summary>
    ''' Same prompt flow as V1, plus an FL-symbols-only setting and a full-history choice. Choosing
    ''' a non-full download returns True after saving preferences, with nothing installed.
    ''' </summary>
    Private Function CheckInstallSymbolTypeV2(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, ByVal bUsingOmniDataFeed As Boolean, ByVal bOutdated As Boolean) As Boolean
        Dim frmInstall As New frmDownloadInstallDataV2
        Dim sMessage As String
        Dim bDontAskAgain As Boolean
        Dim nResult As DialogResult
        Dim bFullHistory As Boolean
        Dim InstallStocksIndexesFunds As Boolean
        Dim InstallFunds As Boolean
        Dim InstallOptionsV2 As Boolean
        If (nSymbolType = enuSymbolType.enuSymbolTypeOptionableEquityV2 And LoadStringBooleanFromIni(gsDalrizaINI, "OmniData", "DontAskToInstallOptionsV2", False)) _
           OrElse (nSymbolType = enuSymbolType.enuSymbolTypeFuture And LoadStringBooleanFromIni(gsDalrizaINI, "OmniData", "DontAskToInstallFutures", False)) _
           OrElse LoadStringBooleanFromIni(gsDalrizaINI, "OmniData", "DontAskToInstall", False) Then
            Return False
        End If
        
        'DownloadFLSymbolsOnly is already true and does not need to be asked.
        If (VelnoMex.modUtilityMain.goGlobals.goIni IsNot Nothing) AndAlso (VelnoMex.modUtilityMain.goGlobals.goIni.LoadData("OmniData", "DownloadFLSymbolsOnly", False) = True) Then
            Return False
        End If
        
        'Setup goOTProcessCallback for new OmniSplash progress bar
        goOTProcessCallback.ShowSplash(False)
        goOTProcessCallback.DownloadWEBIniFile(False)
        
        If nSymbolType = -1 Then
            Dim lStocksIndexFundsSize As Long
            Dim lMutualFundsSize As Long
            Dim lOptionsV2Size As Long
            Dim lOptionsSize As Long
            Dim lFuturesSize As Long
            
            goMouse.Busy()
            Try
                lStocksIndexFundsSize = GetFileSize(GetInstallURL(True, False, False))
                lOptionsSize = GetFileSize(GetInstallURL(True, True, False))
                lFuturesSize = GetFileSize(GetInstallURL(False, False, True))
            Finally
                goMouse.Done()
            End Try
            
            ' lMutualFundsSize and lOptionsV2Size are never assigned, so the dialog receives 0 for
            ' both.
            frmInstall.Initialize(bUsingOmniDataFeed, bOutdated, lStocksIndexFundsSize, lMutualFundsSize, lOptionsV2Size, lOptionsSize, lFuturesSize)
            nResult = frmInstall.ShowDialog()
            
            SaveStringBooleanToIni(gsDalrizaINI, "OmniData", "DontAskToInstall", frmInstall.chkDontAskAgain.Checked)
            SaveStringBooleanToIni(gsDalrizaINI, "OmniData", "DontAskToInstallOptionsV2", frmInstall.chkDontAskAgain.Checked)

            ' Unlike V1, no option button counts as declining; only a non-OK result stops here.
            If nResult <> Windows.Forms.DialogResult.OK Then
                Return False
            End If

            bFullHistory = frmInstall.optYesFull.Checked

            'If the user checks download FL symbols then this is the new default for downloading.
            'If the user checks download all then this is the new default for downloading.
            VelnoMex.modUtilityMain.goGlobals.DownloadFLSymbolsOnly = frmInstall.optDownloadDataFL.Checked
            
            ' The FL-only choice is saved only when the global INI object exists. Choosing FL-only
            ' also saves chkDemand as True under Data Settings.
            If VelnoMex.modUtilityMain.goGlobals.goIni IsNot Nothing Then
                VelnoMex.modUtilityMain.goGlobals.goIni.SaveData("OmniData", "DownloadFLSymbolsOnly", VelnoMex.modUtilityMain.goGlobals.DownloadFLSymbolsOnly)
                If VelnoMex.modUtilityMain.goGlobals.DownloadFLSymbolsOnly = True Then
                    VelnoMex.modUtilityMain.goGlobals.goIni.SaveData("Data Settings", "chkDemand", True)
                End If
            End If
            
            
            If bFullHistory = True Then
                'SYMBOL TYPES
                InstallStocksIndexesFunds = frmInstall.chkStocksIndexesFull.Checked
                InstallFunds = frmInstall.chkMutualFundsFull.Checked
                InstallOptionsV2 = frmInstall.chkOptionsFull.Checked
            Else
                ' A non-full choice ends here with True. The saved FL-only setting stops later
                ' calls at the check above.
                Return True
            End If

        Else
            If nSymbolType = enuSymbolType.enuSymbolTypeOptionableEquityV2 Then
                sMessage = String.Format(TL("Options2 Modeling Data is {0}.") & vbCrLf _
                                         & TL("Would you like to download and install it now?"), _
                                         TIIf(bOutdated, TL("outdated"), TL("not installed")))
                nResult = frmNSMessageBox.Show(sMessage, MessageBoxButtons.YesNo, MessageBoxIcon.Warning, TL("Options Modeling Data not Installed"), bDontAskAgain)
                SaveStringBooleanToIni(gsDalrizaINI, "OmniData", "DontAskToInstallOptionsV2", bDontAskAgain)
            Else
                sMessage = String.Format(TL("OmniData history for {0} is {1}.") & vbCrLf _
                                         & TL("Would you like to download and install it now?"), _
                                         SymbolTypeToList(nSymbolType), _
                                         TIIf(bOutdated, TL("outdated"), TL("not installed")))
                nResult = frmNSMessageBox.Show(sMessage, MessageBoxButtons.YesNo, MessageBoxIcon.Warning, TL("OmniData not Installed"), bDontAskAgain)
                SaveStringBooleanToIni(gsDalrizaINI, "OmniData", "DontAskToInstall", bDontAskAgain)
            End If
            If nResult <> Windows.Forms.DialogResult.Yes Then
                Return False
            End If
            
            'determine if currently installed database is full history; this will save a db complete this round
            bFullHistory = IsFullHistoryInstalled(sCountry, nSymbolType)
            'SYMBOL TYPES
            InstallStocksIndexesFunds = nSymbolType = enuSymbolType.enuSymbolTypeStock
            ' Unlike V1, a Fund request does not also set the stocks flag.
            InstallFunds = nSymbolType = enuSymbolType.enuSymbolTypeFund
            InstallOptionsV2 = nSymbolType = enuSymbolType.enuSymbolTypeOptionableEquityV2
        End If
        
        'SYMBOL TYPES
        CheckInstallSymbolTypeV2 = InstallHistory(sCountry, nSymbolType, bOutdated, InstallStocksIndexesFunds, InstallFunds, False)
        
        If InstallOptionsV2 Then
            ' Combined as in V1: options installed second, and both results must be True.
            CheckInstallSymbolTypeV2 = InstallHistory(sCountry, nSymbolType, bOutdated, False, False, True) AndAlso CheckInstallSymbolTypeV2
        End If
        
    End Function
        
    ''' <summary>
    ''' Downloads the package for the selected types, runs it and waits for it to exit, then
    ''' rebuilds the globals. Returns True when nothing is selected or the install finishes, and its
    ''' default False when the download fails.
    ''' </summary>
    Private Function InstallHistory(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, ByVal bOutdated As Boolean, ByVal bStocks As Boolean, ByVal bFunds As Boolean, ByVal bOptionableV2 As Boolean) As Boolean

        If bStocks = False And bFunds = False And bOptionableV2 = False Then
            InstallHistory = True
            Exit Function
        End If
       
        Dim sWEBUrl As String
        Dim sInstallFile As String
        Dim oProcess As System.Diagnostics.Process

        sWEBUrl = GetInstallURL(bStocks, bFunds, bOptionableV2)
       
        ' The Downloads folder under AppPath is created on first use.
        If Not IO.Directory.Exists(AppPath & "\Downloads\") Then IO.Directory.CreateDirectory(AppPath & "\Downloads\")

        ' The file name is fixed, so every install reuses it and the Finally block removes it.
        sInstallFile = AppPath & "\Downloads\" & "OmniDataPackage.exe"
        Try
            ' The progress caption depends only on whether the type is OptionableEquityV2.
            If DownloadFile(TIIf(nSymbolType = enuSymbolType.enuSymbolTypeOptionableEquityV2, TL("Downloading Options Modeling Data..."), TL("Downloading OmniData History...")), sWEBUrl, sInstallFile) = False Then
                MsgBox(TL("Failed to download the OmniData install package."), MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, TL("OmniData Download Error"))
                Exit Function
            ElseIf IO.File.Exists(sInstallFile) = False OrElse FileLen(sInstallFile) = 0 Then
                MsgBox(TL("Failed to download the OmniData install package."), MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, TL("OmniData Download Error"))
                Exit Function
            End If

            ' Global objects are torn down before the package runs and rebuilt by
            ' InitializeGlobals after it exits.
            TerminateGlobals()

            oProcess = System.Diagnostics.Process.Start(sInstallFile, "/runfromOT /ByPassAnyProcessRunning")
            ' Blocks the calling thread until the package process exits.
            oProcess.WaitForExit()

            If bOutdated = True Then
                ' Only outdated installs record forced dates, always as full installs, which
                ' ForceInstallHistory later compares against VTWeb.INI.
                SetHistoryForcedDate(sCountry, bStocks, bFunds, bOptionableV2, True)
            End If

            ' The data root is re-read from the user INI, defaulting to the current path, and
            ' given a trailing backslash; for example, D:\Data becomes D:\Data\.
            gsRootPath = LoadStringFromIni(gsDalrizaINI, "OmniData", "Path", msDataPath)
            msDataPath = gsRootPath
            If msDataPath.Chars(msDataPath.Length - 1) <> "\"c Then msDataPath = msDataPath & "\"
            
            InitializeGlobals(True, mbMaintenance, True)

            InstallHistory = True
        Finally
            ' The package file is deleted on success and on failure; a failed delete is logged,
            ' not thrown.
            If IO.File.Exists(sInstallFile) Then
                Try
                    IO.File.Delete(sInstallFile)
                Catch ex As Exception
                    Log("Failed to delete the OmniData package file {0}: {1}", sInstallFile, ex.Message)
                End Try
            End If
        End Try

    End Function

    ''' <summary>
    ''' Stocks plus funds reads StocksFundsFull, stocks alone reads StocksFull, and options alone
    ''' reads OptionablesV2Full, all from VTWeb.INI. Stocks take precedence, so (True, False, True)
    ''' reads StocksFull, and funds alone give an empty string.
    ''' </summary>
    Private Function GetInstallURL(ByVal bStocks As Boolean, ByVal bFunds As Boolean, ByVal bOptionablesV2 As Boolean) As String
        Dim sINIFile As String
        sINIFile = AppPath & "\Database\" & "VTWeb.INI"

        If bStocks And bFunds Then
            GetInstallURL = LoadStringFromIni(sINIFile, "OmniData", "StocksFundsFull", "")
        ElseIf bStocks Then
            GetInstallURL = LoadStringFromIni(sINIFile, "OmniData", "StocksFull", "")
        ElseIf bOptionablesV2 Then
            GetInstallURL = LoadStringFromIni(sINIFile, "OmniData", "OptionablesV2Full", "")
        Else
            GetInstallURL = ""
        End If
            
    End Function

    ''' <summary>
    ''' Calls the per-type overload once for each selected flag, in the order stocks, funds,
    ''' options.
    ''' </summary>
    Private Sub SetHistoryForcedDate(ByVal sCountry As String, ByVal bStocks As Boolean, ByVal bFunds As Boolean, ByVal bOptionablesV2 As Boolean, ByVal bFullInstall As Boolean)

        If bStocks Then
            SetHistoryForcedDate(sCountry, enuSymbolType.enuSymbolTypeStock, bFullInstall)
        End If

        If bFunds Then
            SetHistoryForcedDate(sCountry, enuSymbolType.enuSymbolTypeFund, bFullInstall)
        End If
        
        If bOptionablesV2 Then
            SetHistoryForcedDate(sCountry, enuSymbolType.enuSymbolTypeOptionableEquityV2, bFullInstall)
        End If

    End Sub

    Private Sub SetHistoryForcedDate(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, ByVal bFullInstall As Boolean)

        Dim sForceDateVTWeb As String
        Dim sINIFile As String
        Dim sForceDateFieldName As String

        ' For a list name L, the key is LFullForce or LSmallForce; ForceInstallHistory builds the
        ' same key.
        sForceDateFieldName = SymbolTypeToListEx(nSymbolType) & TIIf(bFullInstall = True, "Full", "Small") & "Force"

        sINIFile = AppPath & "\Database\" & "VTWeb.INI"
        ' The web value is copied into the user INI under the same key, defaulting to 1/1/1970.
        ' ForceInstallHistory reports False until VTWeb.INI gets a later date.
        sForceDateVTWeb = LoadStringFromIni(sINIFile, "OmniData", sForceDateFieldName, "1/1/1970")
        
        SaveStringToIni(gsDalrizaINI, "OmniData", sForceDateFieldName, sForceDateVTWeb)

    End Sub
    
    ''' <summary>
    ''' Reports whether VTWeb.INI holds a newer forced date than the one recorded at the last
    ''' install. Returns False when the type is not installed.
    ''' </summary>
    Private Function ForceInstallHistory(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, ByVal bFullHistory As Boolean) As Boolean
        Dim dForceDATDate As Date
        Dim dForceDateVTWeb As Date
        Dim sINIFile As String
        Dim sForceDateFieldName As String
        Dim sListName As String
        Dim loInstalledData As INSLoadSave
            
        sINIFile = AppPath & "\Database\VTWeb.INI"
        sListName = SymbolTypeToListEx(nSymbolType)

        loInstalledData = New CLSNSData
        If loInstalledData.IsInstalled(nSymbolType, False) = False Then
            Return False
        End If

        ' The web INI download is requested before the forced date is read from VTWeb.INI.
        goOTProcessCallback.DownloadWEBIniFile(False)

        sForceDateFieldName = sListName & TIIf(bFullHistory = True, "Full", "Small") & "Force"
        dForceDATDate = DateStringToUS(LoadStringFromIni(gsDalrizaINI, "OmniData", sForceDateFieldName, DateFormatToUS(New Date(1900, 1, 1))))
        dForceDateVTWeb = DateStringToUS(LoadStringFromIni(sINIFile, "OmniData", sForceDateFieldName, DateFormatToUS(New Date(1900, 1, 1))))
        ' Both reads default to 1900-01-01. A key missing from both files compares equal and gives
        ' False, while a key present only in VTWeb.INI gives True.
        Return dForceDateVTWeb > dForceDATDate
        
    End Function

    ''' <summary>
    ''' Returns False when the type is not installed. Otherwise it reads the full-history flag from
    ''' the live goDBCD when one exists, or else from a temporary CFileDatabase.
    ''' </summary>
    Private Function IsFullHistoryInstalled(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType) As Boolean
        Dim loInstalledData As INSLoadSave
        Dim fdb As CFileDatabase
            
        ' determine if currently installed database is full history
        loInstalledData = New CLSNSData
        
        If loInstalledData.IsInstalled(nSymbolType, False) = False Then
            Return False
        End If
        
        If (goDBCD IsNot Nothing) Then
            Return goDBCD.GetSymbolsDatabase(sCountry, nSymbolType).IsFullHistoryDatabase
        Else
            ' The temporary database is always terminated by Finally, including after an exception
            ' from Initialize.
            fdb = New CFileDatabase(nSymbolType)
            Try
                fdb.Initialize(gsRootPath, sCountry, True, False, False, False, False)
                Return fdb.GetSymbolsDatabase(sCountry, nSymbolType).IsFullHistoryDatabase
            Finally
                fdb.Terminate()
            End Try
        End If
    End Function
    
    ''' <summary>
    ''' Reports the partial-batch setting of the symbols database for the country and type, and
    ''' returns False when no such database exists. It uses the live goDBCD when present, otherwise
    ''' a temporary CFileDatabase that Finally terminates.
    ''' </summary>
    Public Function IsSetForPartialBatchDownload(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType) As Boolean
        Dim sNativeErrorInfo As String = String.Empty
        Try
            Dim loInstalledData As INSLoadSave
            Dim dbcdClientDatabase As CClientDatabase
            Dim dbfdFileDatabase As CFileDatabase
                
            loInstalledData = New CLSNSData()
            If goDBCD IsNot Nothing Then
                dbcdClientDatabase = goDBCD.GetSymbolsDatabase(sCountry, nSymbolType)
                If dbcdClientDatabase Is Nothing Then
                    Return False
                End If
                Return dbcdClientDatabase.IsSetForPartialBatchDownload
            Else
                dbfdFileDatabase = New CFileDatabase(nSymbolType)
                Try
                    dbfdFileDatabase.Initialize(gsRootPath, sCountry, True, False, False, False, False)
                    
                    dbcdClientDatabase = dbfdFileDatabase.GetSymbolsDatabase(sCountry, nSymbolType)
                    If dbcdClientDatabase Is Nothing Then
                        Return False
                    End If
                    Return dbcdClientDatabase.IsSetForPartialBatchDownload
                Finally
                    dbfdFileDatabase.Terminate()
                End Try
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrorInfo)
            ' After logging, the function returns its default value, False.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorInfo, False)
        End Try
    End Function
    
End Class
