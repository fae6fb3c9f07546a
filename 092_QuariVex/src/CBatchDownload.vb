' Wraps the local market-data store behind the batch-download interface: it checks which history
' databases are installed, prompts for installs or periodic compaction, refreshes the data cache,
' and runs single-symbol and batch downloads. Initialize must run first, because it stores the
' data path and credentials and sets the initialized flag that DownloadSymbol checks; the
' credentials are later passed to the inner DownloadBatch overload. State is shared through class
' fields. The in-update flag blocks overlapping batch updates, the feed-current flag set by
' CheckDataInstallStatus or SetOmniDataCurrentFeedFlag is read back through IsOmniDataCurrentFeed,
' and the not-installed-shown flag stops InitializeSymbolType from repeating the install check.
' Most public members wrap their body in a filtered catch that logs and swallows an exception only
' when FilterNativeException returns True; any other exception propagates to the caller.
Imports ZenveLor
Imports VelnoMex
Imports VTNDSServices110
Imports VTWeb110
Imports VTOmniVestAPI110
Imports System.Windows.Forms
Imports VTVendorUtils110
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports ICSharpCode

Partial Public Class CBatchDownload

    ''' <summary>
    ''' Upper bound of quote files before compaction. MustCompactHistory adds a margin to it, so
    ''' with the margin below the prompt starts at 35 + 15 = 50 files.
    ''' </summary>
    Public Shared ReadOnly MAX_NUM_QUOTE_FILES As Integer = 35
    ''' <summary>
    ''' Slack over MAX_NUM_QUOTE_FILES that InitializeSymbolType passes in, so compaction is offered
    ''' only well past the limit rather than on every small overshoot.
    ''' </summary>
    Private Shared ReadOnly NUM_QUOTE_FILES_MARGIN As Integer = 15
    ''' <summary>
    ''' Copied into the force-update flag at the start of every public DownloadBatch call; while it
    ''' is False, each batch starts with that flag cleared.
    ''' </summary>
    Private Shared ReadOnly FORCE_COMPACT_HISTORY As Boolean = False

#Region "Public Events"
    Public Event DownloadStatus(ByVal nStatus As enuDownloadStatus, ByVal sMessage As String)
#End Region

#Region "Public interface methods and properties"
    ''' <summary>
    ''' True while a public DownloadBatch call is between its re-entry guard and its Finally block.
    ''' </summary>
    Friend ReadOnly Property InDataUpdate() As Boolean
        Get
            Return mbInDataUpdated
        End Get
    End Property
    ''' <summary>
    ''' The getter reads the flag last set by CheckDataInstallStatus or SetOmniDataCurrentFeedFlag;
    ''' if the filtered catch fires, the property returns the default False.
    ''' </summary>
    Public ReadOnly Property IsOmniDataCurrentFeed() As Boolean Implements IOmniDataBatchDownload.IsOmniDataCurrentFeed
        Get
            Dim nativeStackTrace As String = String.Empty
            Try
                IsOmniDataCurrentFeed = mbOmniDataFeedCurrent
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, nativeStackTrace) = True
                LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + nativeStackTrace, False)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Sets the feed flag directly, without the install checks that CheckDataInstallStatus runs
    ''' alongside setting it.
    ''' </summary>
    Friend Sub SetOmniDataCurrentFeedFlag(ByVal bCurrent As Boolean)
        mbOmniDataFeedCurrent = bCurrent
    End Sub
    ''' <summary>
    ''' Waits at most 15 seconds for the store to finish opening, pumping the message loop with
    ''' DoEvents and sleeping 10 ms per pass, so roughly 1,500 passes at most; it returns at once
    ''' when goDBCD is Nothing.
    ''' </summary>
    Public Sub WaitOpenObjectsFinished() Implements ZenveLor.IOmniDataBatchDownload.WaitOpenObjectsFinished
        Dim nativeStackTrace As String = String.Empty
        Try
            'During start up, wait for OmniData to open so up to date datestamps are displayed. Wait for 15 seconds max.
            Dim dtStart As Date = Now
            If goDBCD Is Nothing Then Return
            While Not goDBCD.OpenObjectsFinished AndAlso dtStart.AddSeconds(15) > Now
                System.Windows.Forms.Application.DoEvents()
                System.Threading.Thread.Sleep(10)
                ' goDBCD is checked again inside the loop because DoEvents runs other queued
                ' handlers while waiting, and the loop must not dereference it once it is Nothing.
                If goDBCD Is Nothing Then Return
            End While
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, nativeStackTrace) = True
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + nativeStackTrace, False)
        End Try
    End Sub
#End Region

#Region "Public Initialization methods, Terminate "
    ''' <summary>
    ''' Calls Terminate first, so re-initializing goes through the same teardown path before the new
    ''' settings are stored.
    ''' </summary>
    Public Sub Initialize(ByVal sDataPath As String, ByVal sUser As String, ByVal sPassWord As String, ByVal bMaintenance As Boolean) Implements ZenveLor.IOmniDataBatchDownload.Initialize
        Dim nativeStackTrace As String = String.Empty
        Try
            Terminate()
            msDataPath = sDataPath
            ' Makes the stored path end in a backslash, e.g. "C:\Data" becomes "C:\Data\"; an
            ' empty path makes Chars throw before the credentials are stored.
            If (msDataPath.Chars(msDataPath.Length - 1) <> "\") Then
                msDataPath = msDataPath + "\"
            End If
            msUser = sUser
            msPassword = sPassWord
            InitializeGlobals(True, bMaintenance, False)
            ' Set last, after the globals are initialized, so this call does not raise the flag
            ' when an earlier step throws.
            mbInitialized = True
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, nativeStackTrace) = True
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + nativeStackTrace, False)
        End Try
    End Sub
    ''' <summary>
    ''' Prepares one symbol type at start-up. It returns early when the store is not open or the
    ''' database is not installed, offers history compaction once the quote file count reaches the
    ''' threshold, and then initializes that type's cache.
    ''' </summary>
    Public Sub InitializeSymbolType(ByVal nSymbolType As enuSymbolType, ByVal bAutomatic As Boolean) Implements ZenveLor.IOmniDataBatchDownload.InitializeSymbolType
        Dim nativeStackTrace As String = String.Empty
        Try
            ' One-element arrays, because UpdateHistory takes parallel per-type arrays of the same
            ' shape DownloadBatch builds for many types.
            Dim anSymbolType(0) As enuSymbolType
            Dim abSymbolsDBUpdated(0) As Boolean
            Dim abFieldsListUpdated(0) As Boolean

            If goDBCD Is Nothing Then Return
            ' Runs the install check only until a prompt has been shown, since
            ' CheckDataInstallStatus sets mbDataNotInstalledShown when it offers an install.
            If Not mbDataNotInstalledShown Then CheckDataInstallStatus("US", nSymbolType, mbOmniDataFeedCurrent)
            If Not goDBCD.IsDatabaseInstalled("US", nSymbolType, True) Then Return
            ' With 50 or more quote files (35 plus the margin of 15) compaction is offered; at 49
            ' files it is not.
            If MustCompactHistory("US", nSymbolType, NUM_QUOTE_FILES_MARGIN) Then
                Dim eStatus As enuOmniScanStatus
                Dim eResult As MsgBoxResult
                ' Automatic mode answers Yes without asking, so compaction then always runs.
                If bAutomatic Then
                    eResult = MsgBoxResult.Yes
                Else
                    eResult = MsgBox(TL("OmniData must perform some periodic data maintenance tasks." + vbCrLf + "Selecting Yes may take a significant amount of time to process if you haven’t updated your data in several months." + vbCrLf + "If you select No you can update your data later at a time of your convenience." + vbCrLf + "Do you want to run these data maintenance tasks now?"), MsgBoxStyle.YesNo Or MsgBoxStyle.Question, TL("OmniData Maintenance"))
                End If
                ' On No, compaction is skipped, but the cache is still initialized after this
                ' block.
                If eResult = vbYes Then
                    eStatus = COmniScans.GetOmniScanStatus(goDBCD.GetSymbolsDatabase("US", nSymbolType))
                    abSymbolsDBUpdated(0) = True
                    ' The symbols database is always marked updated, while the fields list counts
                    ' as updated only when the OmniScan status of that database is enuOK.
                    abFieldsListUpdated(0) = (eStatus = enuOmniScanStatus.enuOK)
                    anSymbolType(0) = nSymbolType
                    UpdateHistory(anSymbolType, abSymbolsDBUpdated, abFieldsListUpdated, True, 1, False, False, False)
                End If
            End If
            'Initializes the data cache
            InitializeCache(nSymbolType)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, nativeStackTrace) = True
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + nativeStackTrace, False)
        End Try
    End Sub

    ''' <summary>
    ''' Decides whether the user must be asked to install data. It marks a type as present when it
    ''' is installed or allows partial download, checks full history for specific types, and then
    ''' either checks the options V2 data or prompts for the missing type.
    ''' </summary>
    Public Sub CheckDataInstallStatus(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, ByVal bUsingOmniDataFeed As Boolean) Implements ZenveLor.IOmniDataBatchDownload.CheckDataInstallStatus
        Dim nativeStackTrace As String = String.Empty
        Try
            Dim oLS As INSLoadSave = New CLSNSData
            Dim anSymbolType() As enuSymbolType
            Dim bHistoryInstalled As Boolean
            Dim bInstalled As Boolean
            Dim nSymbolIndex As Integer

            'Display warning if no history data installed
            mbOmniDataFeedCurrent = bUsingOmniDataFeed
            ' The country setting defaults to "US" when absent; non-US data skips every check
            ' unless the feed is current.
            Dim sCountrySymbolsDB As String = goGlobals.goIni.LoadData("Options", "CountrySymbolsDB", "US")
            If (Not mbOmniDataFeedCurrent) AndAlso (sCountrySymbolsDB <> "US") Then Return
            ' Returns without prompting when partial download is not allowed for this type and all
            ' three DontAskToInstall flags in the OmniData section are True.
            If (Not AllowPartialBatchDownload(nSymbolType)) AndAlso _
                        CIni.LoadStringBooleanFromIni(gsDalrizaINI, "OmniData", "DontAskToInstall", False) AndAlso _
                        CIni.LoadStringBooleanFromIni(gsDalrizaINI, "OmniData", "DontAskToInstallOptionsV2", False) AndAlso _
                        CIni.LoadStringBooleanFromIni(gsDalrizaINI, "OmniData", "DontAskToInstallFutures", False) Then Return

            ' The invalid type means check everything: it expands to stock and future, and the
            ' loop below then stops at the first installed one.
            If nSymbolType = enuSymbolType.enuSymbolTypeInvalid Then
                ReDim anSymbolType(1)
                anSymbolType(0) = enuSymbolType.enuSymbolTypeStock
                anSymbolType(1) = enuSymbolType.enuSymbolTypeFuture
            Else
                ReDim anSymbolType(0)
                anSymbolType(0) = nSymbolType
            End If
            ' The loop reads anSymbolType.Length after AdjustSymbolTypes, so it works on whatever
            ' array that call leaves.
            AdjustSymbolTypes(anSymbolType, anSymbolType.Length)
            For nSymbolIndex = 0 To anSymbolType.Length - 1
                If oLS.IsInstalled(anSymbolType(nSymbolIndex), False) Then
                    bInstalled = True
                    If nSymbolType = enuSymbolType.enuSymbolTypeInvalid Then Exit For
                    If Not AllowPartialBatchDownload(anSymbolType(nSymbolIndex)) Then
                        ' For a specific type that needs full history, the installed history is
                        ' tested, and ForceInstallHistory decides whether an install prompt is
                        ' forced, with True as the last argument.
                        bHistoryInstalled = IsFullHistoryInstalled(sCountry, nSymbolType)
                        If ForceInstallHistory(sCountry, anSymbolType(nSymbolIndex), bHistoryInstalled) Then
                            CheckInstallSymbolType(sCountry, nSymbolType, bUsingOmniDataFeed, True)
                        End If
                    End If
                ElseIf AllowPartialBatchDownload(anSymbolType(nSymbolIndex)) Then
                    ' A type that allows partial download counts as present even when it is not
                    ' installed, and it is set to fetch today's data only, so no full-install
                    ' prompt follows for it.
                    bInstalled = True
                    'Get partial data (today only)
                    SetForPartialBatchDownload(sCountry, anSymbolType(nSymbolIndex), True)
                End If
            Next

            ' Once any data is present, only the options V2 data is checked, and only for users
            ' authorized for that module.
            If bInstalled Then
                If goSecurity.AuthorizedOptionsModule2 Then
                    If Not oLS.IsInstalled(enuSymbolType.enuSymbolTypeOptionableEquityV2, False) Then
                        CheckInstallSymbolType(sCountry, enuSymbolType.enuSymbolTypeOptionableEquityV2, bUsingOmniDataFeed, False)
                        mbDataNotInstalledShown = True
                    End If
                End If
            Else
                'Data not installed at all.
                CheckInstallSymbolType(sCountry, nSymbolType, bUsingOmniDataFeed, False)
                ' Setting this flag stops InitializeSymbolType from calling this check again on
                ' later calls.
                mbDataNotInstalledShown = True
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, nativeStackTrace) = True
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + nativeStackTrace, False)
        End Try
    End Sub

    ''' <summary>
    ''' Passes True to RefreshCache so the cache for the given type is reloaded.
    ''' </summary>
    Public Sub Refresh(ByVal nSymbolType As enuSymbolType) Implements ZenveLor.IOmniDataBatchDownload.Refresh
        Dim nativeStackTrace As String = String.Empty
        Try
            RefreshCache(nSymbolType, True)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, nativeStackTrace) = True
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + nativeStackTrace, False)
        End Try
    End Sub

    Public Function IsOptionableSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, _
                                       ByVal nSymbolType As enuSymbolType, ByRef bOptionable As Boolean) As Boolean Implements IOmniDataBatchDownload.IsOptionableSymbol
        Dim nativeStackTrace As String = String.Empty
        Try
            Return False
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, nativeStackTrace) = True
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + nativeStackTrace, False)
        End Try
    End Function

    Private Function MustCompactHistory(ByVal sCountry As String, ByVal nSymbolTypes As enuSymbolType, ByVal nMargin As Integer) As Boolean
        Dim nOmniScanFiles As Integer

        Call goDBUpdates.GetFileInfo(enuFileType.enuQuote, "US", nSymbolTypes, #1/1/1970#, False, Nothing, nOmniScanFiles)
        Return (nOmniScanFiles >= (MAX_NUM_QUOTE_FILES + nMargin))
    End Function
#End Region

#Region "Terminate"
    Public Sub Terminate() Implements ZenveLor.IOmniDataBatchDownload.Terminate
        Dim nativeStackTrace As String = String.Empty
        Try
            If Not mbInitialized Then Return
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, nativeStackTrace) = True
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + nativeStackTrace, False)
        End Try
    End Sub
#End Region

#Region "EditSettings"
    ''' <summary>
    ''' Loads the proxy settings from the given ini file's proxy section, runs the edit step on them
    ''' with the same ini and section, then disposes the ini object.
    ''' </summary>
    Public Sub EditSettings(ByVal sIniPath As String) Implements ZenveLor.IOmniDataBatchDownload.EditSettings
        Dim nativeStackTrace As String = String.Empty
        Try
            Dim oIni As CIni
            Dim oProxy As CProxySettings
            oProxy = New CProxySettings
            oIni = New CIni(sIniPath, "Ini")
            oProxy.Load(oIni, INISECTIONPROXY)
            oProxy.EditSettings(oIni, INISECTIONPROXY)
            oIni.Dispose()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, nativeStackTrace) = True
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + nativeStackTrace, False)
        End Try
    End Sub
#End Region

#Region "DownloadSymbol"
    ''' <summary>
    ''' Downloads one symbol. It throws enuNotInitialized before Initialize has run, returns False
    ''' when the symbol's database is not installed, and otherwise converts the symbol to vendor
    ''' form and downloads it.
    ''' </summary>
    Public Function DownloadSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As Boolean Implements ZenveLor.IOmniDataBatchDownload.DownloadSymbol
        Dim nativeStackTrace As String = String.Empty
        Try
            mbUserAbort = False
            If Not mbInitialized Then
                Throw New CNSException(enuNSError.enuNotInitialized, "Batch Download Component Not Initialized.")
            End If
            ' The install check is skipped in FL-only mode, for MG symbols and for cash
            ' equivalents, so these download even without the type's database; an uninstalled
            ' stock symbol outside those cases returns False.
            If Not goGlobals.DownloadFLSymbolsOnly AndAlso Not modPrilaVikStorage.IsMGSymbol(sSymbol) AndAlso nSymbolType <> enuSymbolType.enuCashEq AndAlso (goDBCD.IsDatabaseInstalled("US", nSymbolType, True) = False) Then
                Return False
            Else
                ' Reassigning the ByVal parameter changes only the local copy, so the caller's
                ' symbol string is untouched.
                sSymbol = VendorSymbol(sSymbol, sCountry, sExchange, nSymbolType)
                Dim bResult As Boolean
                Dim typeSymbol As New TypeSymbol(sSymbol, sCountry, sExchange, nSymbolType)
                bResult = DownloadSymbolInternal(typeSymbol)
                If goGlobals.EntitledForOptions Then
                    ' Or-ing the results makes the call report True if either the price download
                    ' or the options update succeeded.
                    bResult = bResult Or goOptionsDataManager.UpdateOptionable(typeSymbol.sSymbol, typeSymbol.sCountry, typeSymbol.sExchange, typeSymbol.nType, True, True, False)
                End If
                Return bResult
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, nativeStackTrace) = True
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + nativeStackTrace, False)
        End Try
    End Function
#End Region

#Region "DownloadBatch"
    ''' <summary>
    ''' Public batch entry. It gathers per-type dates and subscription settings from the installed
    ''' databases, then hands them to the inner DownloadBatch overload together with the stored
    ''' credentials. Every per-type array is indexed by position in anSymbolType, and the two output
    ''' arrays are reallocated, so callers receive fresh arrays of nNumSymbolTypes entries.
    ''' </summary>
    Public Function DownloadBatch(ByVal nWndParent As Integer, ByVal bSilent As Boolean, ByRef anSymbolType() As enuSymbolType, ByVal nNumSymbolTypes As Integer, ByVal bData As Boolean, ByVal bSelectedScansOnly As Boolean, ByVal bMoveToLeftOfFL As Boolean, ByRef abSymbolsDBUpdated() As Boolean, ByRef abFieldsListUpdated() As Boolean) As Boolean Implements IOmniDataBatchDownload.DownloadBatch
        Dim adLastCompleteDate() As DateTime
        Dim adLastSubscriptionsUpdatedDate() As DateTime
        Dim adFundamentalsDate() As DateTime
        Dim adFundamentalsLastUpdated() As DateTime
        Dim adFundamentsHistoryLastUpdated() As DateTime
        Dim anInstalledSymbolType() As enuSymbolType
        Dim alSubscriptionCollections() As CSubscriptionCollection

        Dim nSymbolType As Integer
        Dim nSymbolTypeCount As Integer
        Dim bUpdated As Boolean
        Dim bRetry As Boolean

        'Mass update in progress causes a logoff of the current data feed
        If mbInDataUpdated = True Then
            ' The guard sits before the Try, so a refused call never reaches the Finally block
            ' that would clear the flag of the update already running.
            Log("There is already an OmniData update in progress.")
            Return False
        ElseIf String.Compare(GlobalCountry(), "US", True) <> 0 Then
            ' Even when refused, the output arrays are sized to nNumSymbolTypes with all entries
            ' False, so callers can still index them.
            ReDim abSymbolsDBUpdated(nNumSymbolTypes - 1)
            ReDim abFieldsListUpdated(nNumSymbolTypes - 1)
            Log("DownloadBatch2: Batch update disabled, non-US data.")
            Return False
        End If
        ' From here until Finally the flag marks an update in progress, and InDataUpdate exposes
        ' it.
        mbInDataUpdated = True
        mbGuessUpdate = True
        mbForceUpdate = FORCE_COMPACT_HISTORY
        mbMaintenance = False
        mbUserAbort = False

        Try
            ' Symbol types are adjusted before the arrays are sized; all of those arrays use
            ' nNumSymbolTypes as their length.
            AdjustSymbolTypes(anSymbolType, nNumSymbolTypes)
            ReDim adLastCompleteDate(nNumSymbolTypes - 1)
            ReDim adLastSubscriptionsUpdatedDate(nNumSymbolTypes - 1)
            ReDim adFundamentalsDate(nNumSymbolTypes - 1)
            ReDim adFundamentalsLastUpdated(nNumSymbolTypes - 1)
            ReDim adFundamentsHistoryLastUpdated(nNumSymbolTypes - 1)
            ReDim alSubscriptionCollections(nNumSymbolTypes - 1)
            ReDim anInstalledSymbolType(nNumSymbolTypes - 1)
            ReDim abSymbolsDBUpdated(nNumSymbolTypes - 1)
            ReDim abFieldsListUpdated(nNumSymbolTypes - 1)
            For nSymbolType = 0 To nNumSymbolTypes - 1
                abSymbolsDBUpdated(nSymbolType) = False
                abFieldsListUpdated(nSymbolType) = False
                ' Example: for three requested types where only the second is not installed,
                ' anInstalledSymbolType becomes {t0, -1, t2} and nSymbolTypeCount ends at 2.
                If goDBCD.IsDatabaseInstalled("US", anSymbolType(nSymbolType), False) = True Then
                    anInstalledSymbolType(nSymbolType) = anSymbolType(nSymbolType)
                    ' Data mode takes the last complete and last updated dates, while subscription
                    ' mode uses the subscriptions update date for both.
                    If bData = True Then
                        adLastCompleteDate(nSymbolType) = goDBCD.LastCompleteDate("US", anSymbolType(nSymbolType))
                        adLastSubscriptionsUpdatedDate(nSymbolType) = goDBCD.LastUpdatedDate("US", anSymbolType(nSymbolType))
                    Else
                        adLastSubscriptionsUpdatedDate(nSymbolType) = goDBCD.SubscriptionsLastUpdatedDate("US", anSymbolType(nSymbolType), False)
                        adLastCompleteDate(nSymbolType) = adLastSubscriptionsUpdatedDate(nSymbolType)
                    End If
                    adFundamentalsDate(nSymbolType) = goDBCD.FundamentalsDate("US", anSymbolType(nSymbolType))
                    adFundamentalsLastUpdated(nSymbolType) = goDBCD.FundamentalsLastUpdated("US", anSymbolType(nSymbolType))
                    adFundamentsHistoryLastUpdated(nSymbolType) = goDBCD.FundamentalsHistoryLastUpdated("US", anSymbolType(nSymbolType))
                    alSubscriptionCollections(nSymbolType) = New CSubscriptionCollection
                    ' Subscription settings load from the symbols database with the same bData
                    ' flag, so each type gets the collection for the mode being run.
                    alSubscriptionCollections(nSymbolType).Load(goDBCD.GetSymbolsDatabase("US", anSymbolType(nSymbolType)).Settings, bData)
                    nSymbolTypeCount += 1
                Else
                    anInstalledSymbolType(nSymbolType) = -1
                End If
            Next

            ' Any nonzero count converts to True; with no installed types nothing is downloaded
            ' and False is returned.
            If nSymbolTypeCount Then
                bUpdated = DownloadBatch(New IntPtr(nWndParent), msUser, msPassword, anInstalledSymbolType, nNumSymbolTypes, nSymbolTypeCount, adLastCompleteDate, adLastSubscriptionsUpdatedDate, adFundamentalsDate, adFundamentalsLastUpdated, adFundamentsHistoryLastUpdated, alSubscriptionCollections, abSymbolsDBUpdated, abFieldsListUpdated, True, bSilent, bData, bSelectedScansOnly, bMoveToLeftOfFL)
                ' A subscription run that gets this far records the user as entitled, replacing a
                ' False stored by the not-entitled branch below.
                If bData = False Then CIni.SaveStringToIni(gsDalrizaINI, "Subscriptions", "Entitled", "True")
                Return bUpdated
            Else
                Return False
            End If
        Catch objException As CNSException
            ' Not being entitled during a subscription run is not treated as an error: it stores
            ' Entitled as False, closes any progress form and returns False without reporting a
            ' status.
            If (bData = False) And (objException.ErrorCode = enuNSError.enuNotEntitled) Then
                'If update is on subscriptions and user is not entitled, disable the subscription update and continue
                Log("Updating subscriptions: Not entiled for OmniScan or any other subscription")
                CIni.SaveStringToIni(gsDalrizaINI, "Subscriptions", "Entitled", "False")
                If moFrm IsNot Nothing Then
                    moFrm.Terminate()
                    moFrm = Nothing
                End If
            Else
                LogException(objException, False)
                If moFrm IsNot Nothing Then
                    moFrm.EnableAutoCloseTimer(True)
                End If
                ' Login-type failures are reported as enuLoginFailed with a False retry flag
                ' passed to CheckException; for every other CNSException the flag follows bSilent.
                If objException.ErrorCode = enuNSError.enuAccountViolation Or objException.ErrorCode = enuNSError.enuInvalidUserPassword Or objException.ErrorCode = enuNSError.enuNotEntitled Then
                    DownloadStatusNotify(enuDownloadStatus.enuLoginFailed, objException.Message)
                    bRetry = False
                Else
                    DownloadStatusNotify(enuDownloadStatus.enuError, objException.Message)
                    bRetry = bSilent
                End If
                CheckException(objException, bRetry, False, "OmniData Error")
            End If
            Return False
        Catch objException As SocketException
            ' Socket errors are reported as an internet problem, and the retry flag again follows
            ' bSilent.
            LogException(objException, False)
            If moFrm IsNot Nothing Then
                moFrm.EnableAutoCloseTimer(True)
            End If
            DownloadStatusNotify(enuDownloadStatus.enuInternetProblem, objException.Message)
            CheckException(objException, bSilent, False, "OmniData Error")
            Return False
        Catch objException As Exception
            LogException(objException, False)
            If moFrm IsNot Nothing Then
                moFrm.EnableAutoCloseTimer(True)
            End If
            ' TL fills %1 with the exception message before the status is reported.
            DownloadStatusNotify(enuDownloadStatus.enuError, TL("Download failed: %1", objException.Message))
            CheckException(objException, bSilent, False, "OmniData Error")
            Return False
        Finally
            ' Runs on every path after the guard, including each catch, so a failed batch does not
            ' leave later updates blocked.
            mbUserAbort = False
            mbInDataUpdated = False
        End Try
    End Function
#End Region

End Class
