' Keeps a set of price, trendline, signal, pattern and indicator alerts, plus a watch list of
' symbols, in memory and mirrors both in the profile database's Alerts and WatchList tables.
' Initialize loads and prunes the rows, subscribes each alert to the data manager, compiles the
' alerts, raises the change events and starts a background sound thread. Terminate reverses these
' steps and stops the thread. Analysis callbacks (NotifyVote, NotifyPattern) pass through
' ProcessAlerts or ProcessAlertsForPatterns into CheckAlert, which fires, expires or clones alerts
' and queues their sounds. The add, edit and remove methods keep the collection and the table in
' step through SaveAlert and then raise AlertsChanged. New IDs come from the shared counter
' mnAlertID, and the sound queue is shared with the sound thread under a reader-writer lock.
Imports ZenveLor
Imports VelnoMex
Imports VTVBA110
Imports VTTradePlanEngine110
Imports VTMBTrading110
Imports VTGateway110
Imports VTReportingEngine110


<ComClass("A2FB2B72-B24F-478A-94FE-BFD0D4B53766", "DA96FED0-1625-4920-8D1C-C898ED253151", "EE674C5B-CBEA-4A7A-923B-774CCBF8246E")> _
Partial Public Class CVTAlertManager : Implements IAlertManager, INSAnalyzeNotify


    ''' <summary>
    ''' Raised with the live alert collection after every load, add, edit, acknowledge, fire or
    ''' removal. Terminate raises it with a fresh empty collection so listeners can drop old
    ''' entries.
    ''' </summary>
    Public Event AlertsChanged(ByVal oAlerts As INSCollection)
    ''' <summary>
    ''' Raised with the live watch-list collection after Initialize, Terminate and each successful
    ''' add or removal.
    ''' </summary>
    Public Event WatchListChanged(ByVal oWatchList As INSCollection)

    ''' <summary>
    ''' Viewer form created with the main window's handle as its parent. CheckAlert pushes each
    ''' alert it examines to this form, and Terminate shuts it down and clears the field.
    ''' </summary>
    Private WithEvents moAlertsViewer As frmAlertsViewer

    ''' <summary>
    ''' Source of real-time data objects and of the per-alert notification subscriptions
    ''' (AddNotify/Notify/RemoveNotify).
    ''' </summary>
    Private moDataManager As IDataManager
    ''' <summary>
    ''' Analysis manager that calls back through INSAnalyzeNotify once this object has registered
    ''' with Notify.
    ''' </summary>
    Private moAnalyzeManager As IAnalyzeManager
    ''' <summary>
    ''' Set only in the constructor. Initialize uses it without receiving it, so the constructor
    ''' must run first.
    ''' </summary>
    Private moOTUtility As IOTUtility
    ''' <summary>
    ''' Set through the UserInterface property. ProcessAlertsForPatterns reads its pattern power
    ''' setting, so it has to be assigned before pattern notifications arrive.
    ''' </summary>
    Private moUserInterface As IVTUserInterface

    ''' <summary>
    ''' Alerts keyed by their integer AlertID. Key lookups pass the ID as Object, while the
    ''' processing loops read entries by plain Integer position.
    ''' </summary>
    Private mcolAlerts As New CNSCollection
    ''' <summary>
    ''' Watch-list entries keyed by the string built in Key, for example "ABC;US;NYSE;Stock".
    ''' </summary>
    Private mcolWatchList As New CNSCollection

    ''' <summary>
    ''' Highest alert ID in use. Each new, added or cloned alert takes the next value, and
    ''' Initialize resets it to the largest ID it loads.
    ''' </summary>
    Private mnAlertID As Integer

    ''' <summary>
    ''' Recreated empty in both the constructor and Initialize.
    ''' </summary>
    Private mcolSignalAlerts As System.Collections.SortedList

    ' Alert sound processing
    Private mcolSoundQueue As SortedList(Of Integer, tAlertSound)
    ''' <summary>
    ''' Taken for writing by AddAlertSound and RemoveAlertSound around every change to the sound
    ''' queue.
    ''' </summary>
    Private moSoundLock As Threading.ReaderWriterLockSlim
    ''' <summary>
    ''' Set by Terminate. SoundThread waits on it in short slices and leaves its loop once it is
    ''' signalled.
    ''' </summary>
    Private moExitThreadEvent As Threading.ManualResetEvent
    ''' <summary>
    ''' Created and started only at the end of a successful Initialize.
    ''' </summary>
    Private moSoundThread As System.Threading.Thread
    ''' <summary>
    ''' One queued alert sound. nCountdown counts the plays still due, and dLastPlay spaces them
    ''' out, starting at Date.MinValue so the first play is due at once.
    ''' </summary>
    Private Class tAlertSound
        Public nID As Integer
        Public sPath As String
        Public nCountdown As Integer
        Public dLastPlay As Date
    End Class

    ''' <summary>
    ''' Stores the managers, registers as an analysis listener and builds the alerts viewer under
    ''' the main window. The utility reference kept here is what Initialize later uses.
    ''' </summary>
    Friend Sub New(ByVal oDataManager As IDataManager, ByVal oAnalyzeManager As IAnalyzeManager, ByVal oOTUtility As IOTUtility)

        moDataManager = oDataManager
        moAnalyzeManager = oAnalyzeManager
        moAnalyzeManager.Notify(Me)

        moOTUtility = oOTUtility

        mcolSignalAlerts = New System.Collections.SortedList

        moAlertsViewer = New frmAlertsViewer
        Dim oWindowInfo As IWindowInfo
        moOTUtility.MainWindowDetails(oWindowInfo)
        moAlertsViewer.Initialize(oWindowInfo.Handle)
    End Sub

    ''' <summary>
    ''' Loads alerts and the watch list from the profile database and starts the sound thread. Any
    ''' exception is logged by the catch filter, and the steps after the failing one do not run.
    ''' </summary>
    Public Sub Initialize(ByVal oDataManager As IDataManager, ByVal oAnalyzeManager As IAnalyzeManager)

        Const sPROC As String = "CVTAlertManager.Initialize"
        Dim sCallStack As String = String.Empty

        Try

            ' The given managers replace those from the constructor, and this object registers
            ' with the analysis manager that was passed in.
            moDataManager = oDataManager
            moAnalyzeManager = oAnalyzeManager
            moAnalyzeManager.Notify(Me)

            mcolSignalAlerts = New System.Collections.SortedList

            ' A new viewer replaces the one the constructor made. It is again parented to the main
            ' window reported by the utility.
            moAlertsViewer = New frmAlertsViewer
            Dim oWindowInfo As IWindowInfo
            moOTUtility.MainWindowDetails(oWindowInfo)
            moAlertsViewer.Initialize(oWindowInfo.Handle)

            ' Make sure there is no exsisting trend line information for symbols
            ' that are no longer associated with the profile
            ' Keep only non group profile alerts if there are no symbols in profile
            Dim sSQL As String = "DELETE FROM Alerts WHERE " & _
                                    " Alerts.Symbol NOT IN " & _
                                    "(SELECT Symbol " & _
                                     "FROM FocusList)  " & _
                                    "And Alerts.Symbol NOT IN " & _
                                    "(SELECT NVIndustry " & _
                                    "FROM FocusList) " & _
                                    " AND Alerts.Symbol <> 'All Symbols'"
            ' nRecords becomes the combined row count of both recordsets and sizes the array of
            ' outdated alert IDs. nExecuteOptions is left at zero.
            Dim nRecords As Integer
            Dim nExecuteOptions As Integer

            ' Removes alerts whose symbol is neither a focus-list symbol, a focus-list industry
            ' nor the all-symbols entry, before anything is read.
            goGlobals.gdbProfile.Execute(sSQL, nExecuteOptions)

            ' Alerts joined to focus-list rows whose industry differs from the alert symbol. One
            ' alert can match many focus-list rows, and Distinct plus the ascending AlertID order
            ' keep repeats together so the load loop can skip them.
            sSQL = "SELECT Distinct alerts.*, FocusList.Name AS Name, FocusList.NVIndustry AS NVIndustry FROM Alerts " & _
                   "INNER JOIN FocusList ON Alerts.Symbol<>focuslist.nvindustry   ORDER BY AlertID ASC"

            ' Both recordsets are read-only snapshots. Outdated rows are therefore only collected
            ' during the loop and deleted once it has finished.
            Dim oRS As dao.Recordset = goGlobals.gdbProfile.OpenRecordset(sSQL, dao.RecordsetTypeEnum.dbOpenSnapshot, dao.RecordsetOptionEnum.dbReadOnly)
            Dim bGRS As Boolean = False
            Dim oGRS As dao.Recordset

            ' A DAO snapshot reports in RecordCount only the rows visited so far. Moving to the
            ' last row gives the full count, and MoveFirst then rewinds before the loop.
            If Not oRS.EOF Then oRS.MoveLast()
            If oRS.RecordCount > 0 Then
                nRecords = oRS.RecordCount
                oRS.MoveFirst()
            End If
            ' Second source: Type 9 alerts whose symbol equals a focus-list industry, with the
            ' alert's own symbol used as Name. These rows are walked after the first set.
            sSQL = "select distinct alerts.*, Alerts.symbol AS Name, FocusList.NVIndustry AS NVIndustry from alerts inner join " & _
                   " focuslist on alerts.symbol = focuslist.nvindustry " & _
                   "Where Alerts.Type = 9 " & _
                   "ORDER BY AlertID ASC"

            ' Counted the same way as the first set. bGRS records that this set has rows still to
            ' be walked.
            oGRS = goGlobals.gdbProfile.OpenRecordset(sSQL, dao.RecordsetTypeEnum.dbOpenSnapshot, dao.RecordsetOptionEnum.dbReadOnly)
            If Not oGRS.EOF Then
                oGRS.MoveLast()
            End If
            If oGRS.RecordCount > 0 Then
                nRecords = nRecords + oGRS.RecordCount
                bGRS = True
                oGRS.MoveFirst()
            End If

            ' Example: 3 rows in the first set and 2 in the second give slots 0 to 4. With no rows
            ' the upper bound is -1, which gives an empty array.
            Dim nAlertsToDelete(nRecords - 1) As Integer
            Dim nNumAlerts As Integer
            mnAlertID = 0
            ' If the first set is empty but the second has rows, the loop starts directly on the
            ' second set.
            If oRS.EOF AndAlso bGRS = True Then
                oRS.Close()
                bGRS = False
                oRS = oGRS
            End If

            ' Walks both recordsets as one sequence. Rows whose periodicity and compression are
            ' not defined in the profile are neither loaded nor deleted.
            Do Until oRS.EOF
                Dim bTrendline As Boolean
                Dim nPeriodicity As enuPeriodicity
                Dim nCompression As Short
                ' Read before the period check because the periodicity and compression may be
                ' rewritten for the price-container lookup. LoadAlert still reads the stored
                ' values from the row.
                bTrendline = oRS.Fields("TrendLine").Value
                nPeriodicity = oRS.Fields("Periodicity").Value
                nCompression = oRS.Fields("Compression").Value

                If CProfile.PeriodExists(nPeriodicity, nCompression) = True Then
                    ' Non-time-based periods are looked up through their base period. An invalid
                    ' periodicity is treated as ticks with compression 1.
                    If CPeriod.IsNonTimeBased(nPeriodicity) Then
                        If nPeriodicity = enuPeriodicity.enuPeriodInvalid Then
                            nPeriodicity = enuPeriodicity.enuPeriodTicks
                            nCompression = 1
                        Else
                            Dim oPeriod As CPeriod = CProfile.GetPeriod(nPeriodicity, nCompression)
                            nPeriodicity = oPeriod.BasePeriodicity
                            nCompression = oPeriod.BaseCompression
                        End If
                    End If
                    ' Fetches the price container for the alert's symbol and period in Eastern
                    ' time. GetDateBounds returns the first and last loaded bar dates, which are
                    ' used to judge trendline anchors.
                    Dim oPC As INSTradePeriodPC = goTradePeriodMgr.GetReference(oRS.Fields("Symbol").Value, oRS.Fields("Country").Value, oRS.Fields("Exchange").Value, nPeriodicity, nCompression, enuNSTimeZone.enuTZEastern, Nothing)
                    Dim dX1 As Date
                    Dim dX2 As Date
                    oPC.GetDateBounds(dX1, dX2)

                    ' A trendline alert is dropped when either anchor date lies outside the loaded
                    ' bars. Example: bars cover days 100 to 200 and Date1 is day 90, so the alert
                    ' is logged, queued for deletion and removed from its chart.
                    If bTrendline AndAlso (CDate(oRS.Fields("Date1").Value) < dX1 Or CDate(oRS.Fields("Date1").Value) > dX2 _
                    Or CDate(oRS.Fields("Date2").Value) < dX1 Or CDate(oRS.Fields("Date2").Value) > dX2) Then
                        modOTError.Log("Deleteting outdated alert: " + CStr(oRS.Fields("Symbol").Value) + ";" + CStr(oRS.Fields("Country").Value) + ";" + CStr(oRS.Fields("Exchange").Value) + " " + CStr(CInt(oRS.Fields("Periodicity").Value)) + "/" + CStr(CShort(oRS.Fields("Compression").Value)) + " Id=" + CStr(CInt(oRS.Fields("AlertId").Value)) + ", CreationDate=" + CStr(CDate(oRS.Fields("CreationDate").Value)) + ", Date1=" + CStr(CDate(oRS.Fields("Date1").Value)) + ", Date2=" + CStr(CDate(oRS.Fields("Date2").Value)))
                        nAlertsToDelete(nNumAlerts) = oRS.Fields("AlertId").Value
                        nNumAlerts = nNumAlerts + 1
                        moOTUtility.RemoveTrendlineAlert(oRS.Fields("Symbol").Value, oRS.Fields("Country").Value, oRS.Fields("Exchange").Value, oRS.Fields("Type").Value, oRS.Fields("AlertId").Value, False)
                    ElseIf CInt(oRS.Fields("AlertId").Value) <> mnAlertID Then
                        ' The alert is subscribed to its symbol and given its data object before
                        ' LoadAlert runs, because LoadAlert's trendline edit works against that
                        ' data.
                        Dim oAlert As New CVTAlert(Me)
                        oAlert.AlertID = oRS.Fields("AlertID").Value
                        moDataManager.AddNotify(oAlert)
                        moDataManager.Notify(oRS.Fields("Symbol").Value, oRS.Fields("Country").Value, oRS.Fields("Exchange").Value, oRS.Fields("Type").Value, oAlert)
                        oAlert.RTData = moDataManager.GetDataObject(oRS.Fields("Symbol").Value, oRS.Fields("Country").Value, oRS.Fields("Exchange").Value, oRS.Fields("Type").Value)
                        LoadAlert(oAlert, oRS)
                        If Not mcolAlerts.Contains(oAlert.AlertID) Then mcolAlerts.Add(oAlert.AlertID, oAlert)
                        ' Keeps mnAlertID at the largest loaded ID so IDs handed out later do not
                        ' collide with stored rows.
                        If oAlert.AlertID > mnAlertID Then mnAlertID = oAlert.AlertID
                    End If
                End If

                oRS.MoveNext()

                ' When the first set runs out, it is closed and the second set, already positioned
                ' on its first row, takes its place.
                If oRS.EOF Then
                    If bGRS = True Then
                        oRS.Close()
                        oRS = oGRS
                        bGRS = False
                    End If
                End If

            Loop
            oRS.Close()

            ' Outdated rows are deleted one at a time by ID. Format$ with an empty format string
            ' turns the integer into its plain digits.
            For nIndex As Integer = 0 To nNumAlerts - 1
                sSQL = "DELETE From ALERTS WHERE AlertId=" & Format$(nAlertsToDelete(nIndex), "")
                goGlobals.gdbProfile.Execute(sSQL, nExecuteOptions)
            Next

            ' Load watch list symbol references
            sSQL = "SELECT * FROM [WatchList] ORDER BY Symbol ASC"
            ' The watch list is read once, front to back, so a forward-only recordset is enough.
            oRS = goGlobals.gdbProfile.OpenRecordset(sSQL, dao.RecordsetTypeEnum.dbOpenForwardOnly, dao.RecordsetOptionEnum.dbReadOnly)
            Do Until oRS.EOF
                Dim oWLI As New CVTWatchList
                ' The symbol details are copied out of the item, filled from the row, then written
                ' back through the SymbolInfo property.
                Dim tSymbolInfo As tSymbol = oWLI.SymbolInfo
                tSymbolInfo.sSymbol = oRS.Fields("Symbol").Value
                tSymbolInfo.sCountry = oRS.Fields("Country").Value
                tSymbolInfo.sExchange = oRS.Fields("Exchange").Value
                tSymbolInfo.nSymbolType = oRS.Fields("Type").Value
                oWLI.SymbolInfo = tSymbolInfo
                Dim sKey As String = Key(tSymbolInfo.sSymbol, tSymbolInfo.sCountry, tSymbolInfo.sExchange, tSymbolInfo.nSymbolType)
                ' A second row with the same symbol, country, exchange and type adds nothing to
                ' memory.
                If Not mcolWatchList.Contains(sKey) Then mcolWatchList.Add(sKey, oWLI)
                oRS.MoveNext()
            Loop

            ' Compiles every loaded alert, then updates the alert delegates once.
            Compile()

            RaiseEvent AlertsChanged(mcolAlerts)

            RaiseEvent WatchListChanged(mcolWatchList)

            ' The queue, lock, exit event and thread are created last. Terminate checks the exit
            ' event for Nothing to learn whether this point was reached.
            mcolSoundQueue = New SortedList(Of Integer, tAlertSound)
            moSoundLock = New System.Threading.ReaderWriterLockSlim
            moExitThreadEvent = New System.Threading.ManualResetEvent(False)
            moSoundThread = New System.Threading.Thread(AddressOf SoundThread)
            moSoundThread.Name = THREAD_NAME_SOUND
            moSoundThread.Start()

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sCallStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sCallStack, False)
        End Try

    End Sub

    ''' <summary>
    ''' Unsubscribes and releases every alert, shuts the viewer, unregisters from the analysis
    ''' manager, empties the collections and stops the sound thread.
    ''' </summary>
    Public Sub Terminate()

        Const sPROC As String = "CVTAlertManager.Terminate"
        Dim sCallStack As String = String.Empty

        Try
            ' Each alert is taken off the data manager's notify list and its data reference
            ' cleared before the collection is replaced.
            For Each oAlert As CVTAlert In mcolAlerts.Values
                moDataManager.RemoveNotify(oAlert)
                oAlert.RTData = Nothing
            Next
            If Not moAlertsViewer Is Nothing Then moAlertsViewer.Shutdown()
            moAlertsViewer = Nothing

            moAnalyzeManager.UnNotify(Me)

            ' New empty collections replace the old ones, so references obtained earlier through
            ' Alerts or WatchList still hold the old contents.
            mcolAlerts = New CNSCollection
            mcolWatchList = New CNSCollection
            mnAlertID = 0

            RaiseEvent AlertsChanged(mcolAlerts)

            RaiseEvent WatchListChanged(mcolWatchList)

            ' If Initialize never reached its end there is no sound thread, and the method stops
            ' after clearing the alerts.
            If moExitThreadEvent Is Nothing Then Exit Sub
            moExitThreadEvent.Set()

            ' The thread spends most of its time inside WaitOne, which shows as WaitSleepJoin. It
            ' is given 5 seconds to see the exit event before it is aborted.
            If moSoundThread.ThreadState = Threading.ThreadState.Running OrElse moSoundThread.ThreadState = Threading.ThreadState.WaitSleepJoin Then
                If Not moSoundThread.Join(5000) Then
                    modOTError.Log("CAlertManager_SoundThread couldn't be terminated gracefully. Aborting it...")
                    moSoundThread.Abort()
                    modOTError.Log("CAlertManager_SoundThread aborted.")
                End If
            End If
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sCallStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sCallStack, False)
        End Try

    End Sub

    ''' <summary>
    ''' Re-sends the current collection so listeners redraw without any change to the alerts.
    ''' </summary>
    Public Sub RefreshAlerts()

        Const sPROC As String = "CVTAlertManager.RefreshAlerts"
        Dim sCallStack As String = String.Empty

        Try
            ' Inform the alerts viewer to refresh
            RaiseEvent AlertsChanged(mcolAlerts)
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sCallStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sCallStack, False)
        End Try

    End Sub

    ''' <summary>
    ''' Compiles each alert and then updates the delegates for the alerts project once, after all
    ''' alerts are compiled.
    ''' </summary>
    Private Sub Compile()

        For Each oAlert As CVTAlert In mcolAlerts.Values
            oAlert.Compile()
        Next

        goIDE.UpdateDelegates(enuVBACompileProject.enuCompileAlerts)

    End Sub
    ''' <summary>
    ''' Copies one Alerts row into an alert. Periodicity, compression and band count are set before
    ''' the trendline edit, which is called with automatic price calculation off and the stored
    ''' PriceAbove.
    ''' </summary>
    Private Sub LoadAlert(ByVal oAlert As CVTAlert, ByVal oRS As dao.Recordset)

        Dim bTrendline As Boolean
        bTrendline = oRS.Fields("TrendLine").Value
        oAlert.Periodicity = oRS.Fields("Periodicity").Value
        oAlert.Compression = oRS.Fields("Compression").Value
        oAlert.NumBands = oRS.Fields("NumBands").Value
        If bTrendline Then oAlert.EditTrendlineAlert(oRS.Fields("Date1").Value, oRS.Fields("Price1").Value, oRS.Fields("Date2").Value, oRS.Fields("Price2").Value, False, oRS.Fields("PriceAbove").Value, moDataManager)
        oAlert.DateCreated = oRS.Fields("CreationDate").Value
        oAlert.Mode = oRS.Fields("Mode").Value
        ' NumBands is read before this line because LastLimit is applied only to banded alerts
        ' and to the fixed limits of alerts that are not trend lines.
        If oAlert.NumBands > 0 OrElse Not bTrendline Then oAlert.Limit = oRS.Fields("LastLimit").Value
        oAlert.Fired = oRS.Fields("Fired").Value
        oAlert.FiredAt = oRS.Fields("FiredAt").Value
        oAlert.DateFired = oRS.Fields("DateFired").Value
        oAlert.Acknowledged = oRS.Fields("Acknowledged").Value
        oAlert.DateAcknowledged = oRS.Fields("DateAcknowledged").Value
        ' ScreenForNull substitutes a default for a null column, for example Expired for Status,
        ' -1 for RTField and 1 for PlayTimes.
        oAlert.Trendline = modDBUtils.ScreenForNull(oRS.Fields("Trendline").Value, False)
        oAlert.AlertType = modDBUtils.ScreenForNull(oRS.Fields("AlertType").Value, 0)
        oAlert.WAVPath = modDBUtils.ScreenForNull(oRS.Fields("WAVPath").Value, "")
        oAlert.RTField = modDBUtils.ScreenForNull(oRS.Fields("RTField").Value, -1)
        oAlert.Status = modDBUtils.ScreenForNull(oRS.Fields("Status").Value, IAlertManager.enuAlertStatus.Alert_Expired)
        oAlert.GTC = modDBUtils.ScreenForNull(oRS.Fields("GTC").Value, False)
        oAlert.AlertAlwaysActive = modDBUtils.ScreenForNull(oRS.Fields("AlwaysActive").Value, False)
        oAlert.AlertSignalDirection = modDBUtils.ScreenForNull(oRS.Fields("SigDirection").Value, enuSignalAlertDirections.Both)
        oAlert.AlertSignalType = modDBUtils.ScreenForNull(oRS.Fields("SigType").Value, enuSignalTypes.Bias)
        ' Patterns are stored as one comma-separated string and split back into an array. An empty
        ' column yields a one-element array holding an empty string.
        oAlert.AlertPatterns = CStr(modDBUtils.ScreenForNull(oRS.Fields("Patterns").Value, "")).Split(",".ToCharArray)
        oAlert.Timeout = CInt(modDBUtils.ScreenForNull(oRS.Fields("Timeout").Value, 0))
        oAlert.ShowChart = modDBUtils.ScreenForNull(oRS.Fields("ShowChart").Value, False)
        oAlert.LongIndicator = CStr(modDBUtils.ScreenForNull(oRS.Fields("LongIndicator").Value, ""))
        oAlert.ShortIndicator = CStr(modDBUtils.ScreenForNull(oRS.Fields("ShortIndicator").Value, ""))
        oAlert.PlayTimes = CInt(modDBUtils.ScreenForNull(oRS.Fields("PlayTimes").Value, 1))
        oAlert.Strategy = CStr(modDBUtils.ScreenForNull(oRS.Fields("Strategy").Value, ""))
        oAlert.PriceAbove = CBool(modDBUtils.ScreenForNull(oRS.Fields("PriceAbove").Value, True))
    End Sub

    ''' <summary>
    ''' Writes the alert's row by deleting any row with its ID and inserting a fresh one. The same
    ''' call therefore serves both new and changed alerts.
    ''' </summary>
    Private Sub SaveAlert(ByVal oAlert As CVTAlert)

        Dim nIndex As Integer
        Dim sSQL As String
        Dim sPatterns As String
        With oAlert

            DeleteAlert(oAlert)

            ' Joins the pattern names with commas and no trailing comma. This is the form that
            ' LoadAlert splits.
            sPatterns = ""
            If Not .AlertPatterns Is Nothing Then
                For nIndex = 0 To .AlertPatterns.Length - 1
                    sPatterns += .AlertPatterns(nIndex).ToString
                    If nIndex < .AlertPatterns.Length - 1 Then sPatterns += ","
                Next
            End If

            ' String values go through SQLFixup, dates through DateFormatToUS inside # delimiters,
            ' and numbers and booleans through the US formatters. This keeps the literal
            ' independent of the machine's locale. The column list and the value list must stay in
            ' the same order.
            sSQL = "INSERT INTO Alerts " & _
                   "(AlertID, Symbol, Country, Exchange, Type, Periodicity, [Compression], CreationDate, NumBands, Date1, Price1, Date2, Price2, PriceAbove, LastLimit, " & _
                    "Fired, FiredAt, DateFired, Acknowledged, DateAcknowledged, Mode, TrendLine, WAVPath, RTField, GTC, AlertType, Status, " & _
                    "AlwaysActive, SigDirection, SigType, Patterns, Timeout, ShowChart, LongIndicator, ShortIndicator, PlayTimes, Strategy) " & _
                   "VALUES (" & CStr(.AlertID) & ", '" & modDBUtils.SQLFixup(.Symbol) & "', '" & _
                    modDBUtils.SQLFixup(.Country) & "', '" & _
                    modDBUtils.SQLFixup(.Exchange) & "', " & _
                    CStr(.SymbolType) & ", " & _
                    CStr(.Periodicity) & ", " & _
                    CStr(.Compression) & ", #" & _
                    modDBUtils.DateFormatToUS(.DateCreated) & "#, " & _
                    CStr(.NumBands) & ", #" & _
                    modDBUtils.DateFormatToUS(.TrendlineDate1) & "#, " & _
                    modDBUtils.NumericToUS(.TrendlinePrice1) & ", #" & _
                    modDBUtils.DateFormatToUS(.TrendlineDate2) & "#, " & _
                    modDBUtils.NumericToUS(.TrendlinePrice2) & ", " & _
                    modDBUtils.BooleanToUS(.PriceAbove) & ", " & _
                    modDBUtils.NumericToUS(.Limit) & ", " & _
                    modDBUtils.BooleanToUS(.Fired) & ", " & _
                    modDBUtils.NumericToUS(.FiredAt) & ", #" & modDBUtils.DateFormatToUS(.DateFired) & "#, " & _
                    modDBUtils.BooleanToUS(.Acknowledged) & ", #" & _
                    modDBUtils.DateFormatToUS(.DateAcknowledged) & "#, " & _
                    CStr(.Mode) & ", " & _
                    CStr(.Trendline) & ", " & _
                    "'" & modDBUtils.SQLFixup(.WAVPath) & "', " & _
                    CStr(.RTField) & ", " & _
                    CStr(.GTC) & ", " & _
                    CStr(.AlertType) & ", " & _
                    CStr(.Status) & "," & _
                    CStr(.AlertAlwaysActive) & ", " & _
                    CStr(.AlertSignalDirection) & ", " & _
                    CStr(.AlertSignalType) & ",'" & _
                    modDBUtils.SQLFixup(sPatterns) & "'," & _
                    modDBUtils.NumericToUS(CDbl(.Timeout)) & ", " & _
                    modDBUtils.BooleanToUS(.ShowChart) & ",'" & _
                    modDBUtils.SQLFixup(.LongIndicator) & "','" & modDBUtils.SQLFixup(.ShortIndicator) & "'," & _
                   modDBUtils.NumericToUS(CDbl(.PlayTimes)) & ",'" & modDBUtils.SQLFixup(.Strategy) & "')"

            goGlobals.gdbProfile.Execute(sSQL)
        End With

    End Sub

    ''' <summary>
    ''' Deletes the row matching the alert's ID. A missing row deletes nothing.
    ''' </summary>
    Private Sub DeleteAlert(ByVal oAlert As CVTAlert)

        Dim sSQL As String

        sSQL = "DELETE FROM Alerts WHERE " & _
                "AlertID=" & _
                CStr(oAlert.AlertID)

        goGlobals.gdbProfile.Execute(sSQL)

    End Sub

    ''' <summary>
    ''' Saves the alert, enables or disables its trendline on the chart according to Fired, notifies
    ''' listeners, then plays a sound when it has fired.
    ''' </summary>
    Public Sub AlertFired(ByVal oAlert As CVTAlert)

        Const sPROC As String = "CVTAlertManager.AlertFired"
        Dim sCallStack As String = String.Empty
        Dim sWAV As String

        Try

            SaveAlert(oAlert)

            With oAlert.RTData
                ' The trendline is enabled while the alert has not fired and disabled once it has,
                ' using the band the alert reports.
                moOTUtility.EnableTrendlineAlert(.Symbol, .Country, .Exchange, .SymbolType, oAlert.AlertID, Not oAlert.Fired, oAlert.Band)
            End With
            RaiseEvent AlertsChanged(mcolAlerts)

            ' Only a fired alert plays a sound. PriceAbove True plays the resistance sound and
            ' False the support sound, both from the WAV folder under the application path.
            If oAlert.Fired Then
                If oAlert.PriceAbove Then
                    sWAV = AppPath() + "\WAV\Resistance Level.wav"
                Else
                    sWAV = AppPath() + "\WAV\Support Level.wav"
                End If
                VelnoMex.CUtility.PlaySound(sWAV)
            End If

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sCallStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sCallStack, False)
        End Try

    End Sub

    ''' <summary>
    ''' Marks the alert acknowledged, saves it and notifies listeners. Unknown IDs and alerts
    ''' already acknowledged cause no write and no event.
    ''' </summary>
    Public Sub Acknowledge(ByVal nAlertID As Integer)

        Const sPROC As String = "CVTAlertManager.Acknowledge"
        Dim sCallStack As String = String.Empty

        Try

            If Not mcolAlerts.Contains(nAlertID) Then Exit Sub
            Dim oAlert As CVTAlert = CType(mcolAlerts.Item(CObj(nAlertID)), CVTAlert)
            If Not oAlert.Acknowledged Then
                oAlert.Acknowledged = True
                SaveAlert(oAlert)
                RaiseEvent AlertsChanged(mcolAlerts)
            End If

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sCallStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sCallStack, False)
        End Try

    End Sub

    ''' <summary>
    ''' Returns False when the key is already present. Otherwise the item is added in memory, and a
    ''' row is inserted only if the table does not already hold one for the same symbol, country,
    ''' exchange and type.
    ''' </summary>
    Public Function AddWatchListItem(ByRef tSymbolInfo As tSymbol) As Boolean

        Const sPROC As String = "CVTAlertManager.AddWatchListItem"
        Dim sCallStack As String = String.Empty

        Dim sSQL As String

        Try

            Dim oWatchList As New CVTWatchList, oRS As dao.Recordset
            Dim sKey As String = KeyEx(tSymbolInfo)
            If mcolWatchList.Contains(sKey) Then Return False
            oWatchList.SymbolInfo = tSymbolInfo
            mcolWatchList.Add(sKey, oWatchList)

            ' Matching on all four columns mirrors the in-memory key. A row left from earlier is
            ' reused instead of being inserted twice.
            sSQL = "SELECT Symbol FROM [WatchList] " & _
                "WHERE [Symbol]='" & modDBUtils.SQLFixup(tSymbolInfo.sSymbol) & _
                "' AND [Country]='" & modDBUtils.SQLFixup(tSymbolInfo.sCountry) & _
                "' AND [Exchange]='" & modDBUtils.SQLFixup(tSymbolInfo.sExchange) & _
                "' AND [Type]=" & CStr(tSymbolInfo.nSymbolType)
            oRS = goGlobals.gdbProfile.OpenRecordset(sSQL)
            If oRS.EOF Then
                sSQL = String.Format("INSERT INTO [WatchList] ([Symbol], [Country], [Exchange], [Type]) VALUES('{0}','{1}','{2}',{3})", modDBUtils.SQLFixup(tSymbolInfo.sSymbol), modDBUtils.SQLFixup(tSymbolInfo.sCountry), modDBUtils.SQLFixup(tSymbolInfo.sExchange), CInt(tSymbolInfo.nSymbolType))
                goGlobals.gdbProfile.Execute(sSQL)
            End If

            RaiseEvent WatchListChanged(mcolWatchList)

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sCallStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sCallStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Builds the same key as AddWatchListItem. Returns False when the key is unknown, and
    ''' otherwise removes the entry from memory and its row from the table.
    ''' </summary>
    Public Function RemoveWatchListItem(ByVal sSymbol As String, ByVal sGroup As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As Boolean

        Const sPROC As String = "CVTAlertManager.RemoveWatchListItem"
        Dim sCallStack As String = String.Empty

        Try

            Dim sKey As String = Key(sSymbol, sCountry, sExchange, nSymbolType)
            If Not mcolWatchList.Contains(sKey) Then Return False
            mcolWatchList.Remove(sKey)

            Dim sSQL As String
            sSQL = "DELETE FROM [WatchList] " & _
                "WHERE Symbol='" & modDBUtils.SQLFixup(sSymbol) & _
                "' AND Country='" & modDBUtils.SQLFixup(sCountry) & _
                "' AND Exchange='" & modDBUtils.SQLFixup(sExchange) & _
                "' AND Type=" & CStr(nSymbolType)
            goGlobals.gdbProfile.Execute(sSQL)

            RaiseEvent WatchListChanged(mcolWatchList)

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sCallStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sCallStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Returns the alert stored under this ID. The ID is passed as Object so the collection looks
    ''' it up by key.
    ''' </summary>
    Public Function GetAlert(ByVal nAlertID As Integer) As CVTAlert

        Const sPROC As String = "CVTAlertManager.GetAlert"
        Dim sCallStack As String = String.Empty

        Try

            Return CType(mcolAlerts.Item(CObj(nAlertID)), CVTAlert)

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sCallStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sCallStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Creates a trendline alert with the next ID, subscribes it to the symbol's data, lets the
    ''' alert compute its price side, saves it and returns the new ID.
    ''' </summary>
    Public Function AddTrendlineAlert(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal dCreationDate As Date, ByVal dX1 As Date, ByVal fY1 As Single, ByVal dX2 As Date, ByVal fY2 As Single, ByVal nNumBands As Short, ByRef nAlertBand As Short, ByRef bPriceAbove As Boolean) As Integer

        Const sPROC As String = "CVTAlertManager.AddTrendlineAlert"
        Dim sCallStack As String = String.Empty
        Dim oAlert As CVTAlert

        ' Attempts to add a trendline alert.  If the resulting alert would conflict with 
        ' a previously-set line, or if the line passes through a bar below the outside
        ' band, the method returns 0.  nAlertBand and bPriceAbove are returned by reference.

        Try

            ' The counter is raised before anything else, so a failure later in the method still
            ' uses up the ID. The caller then receives the default 0.
            mnAlertID += 1

            oAlert = New CVTAlert(Me)
            oAlert.AlertID = mnAlertID
            moDataManager.AddNotify(oAlert)
            moDataManager.Notify(sSymbol, sCountry, sExchange, nSymbolType, oAlert)
            oAlert.RTData = moDataManager.GetDataObject(sSymbol, sCountry, sExchange, nSymbolType)
            oAlert.Mode = goGlobals.Mode
            oAlert.Periodicity = nPeriodicity
            oAlert.Compression = nCompression
            oAlert.NumBands = nNumBands
            oAlert.Trendline = True
            ' Automatic price calculation is on here, so the alert itself decides which side of
            ' the line the price is on.
            oAlert.EditTrendlineAlert(dX1, fY1, dX2, fY2, True, bPriceAbove, moDataManager)
            oAlert.DateCreated = dCreationDate

            mcolAlerts.Add(oAlert.AlertID, oAlert)
            SaveAlert(oAlert)
            ' The band and price side are returned only for banded alerts. Without bands the ByRef
            ' arguments keep the caller's values.
            If oAlert.NumBands > 0 Then
                nAlertBand = oAlert.Band
                bPriceAbove = oAlert.PriceAbove
            End If
            RaiseEvent AlertsChanged(mcolAlerts)
            Return oAlert.AlertID

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sCallStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sCallStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Opens the edit dialog for an existing alert. Only when it is confirmed are its values copied
    ''' back, saved and recompiled.
    ''' </summary>
    Public Sub EditAlert(ByVal nAlertID As Integer)

        Const sPROC As String = "CVTAlertManager.EditAlert"
        Dim sCallStack As String = String.Empty
        Dim nPriceLayers() As Short, nBottomLayers() As enuPeriodicity

        Try

            If Not mcolAlerts.Contains(nAlertID) Then Exit Sub
            ' LoadPCs supplies the period layers the dialog offers. If it fails, the dialog is not
            ' shown.
            If Not goGlobals.Utility.LoadPCs(nBottomLayers, nPriceLayers) Then
                Exit Sub
            End If

            Dim oAlert As CVTAlert = CType(mcolAlerts.Item(CObj(nAlertID)), CVTAlert)
            Dim bAccepted As Boolean
            Dim oDialog As frmEditAlert
            Dim oResult As System.Windows.Forms.DialogResult

            oDialog = New frmEditAlert
            oDialog.Initialize(oAlert, nBottomLayers, nPriceLayers, moOTUtility)
            oResult = oDialog.ShowDialog()
            bAccepted = (oResult = System.Windows.Forms.DialogResult.OK)

            If Not bAccepted Then Exit Sub
            oDialog.GetValues(oAlert)
            SaveAlert(oAlert)
            oAlert.Compile()
            RaiseEvent AlertsChanged(mcolAlerts)

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sCallStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sCallStack, False)
        End Try

    End Sub

    ''' <summary>
    ''' Moves the anchors of an existing trendline alert and saves it. Unknown IDs are ignored.
    ''' </summary>
    Public Sub EditTrendlineAlert(ByVal nAlertID As Integer, ByVal dX1 As Date, ByVal fY1 As Single, ByVal dX2 As Date, ByVal fY2 As Single, ByVal nNumBands As Short, ByRef nAlertBand As Short, ByVal bAutoPriceCalc As Boolean, ByRef bPriceAbove As Boolean)

        Const sPROC As String = "CVTAlertManager.EditTrendlineAlert"
        Dim sCallStack As String = String.Empty
        Dim oAlert As CVTAlert

        Try

            If Not mcolAlerts.Contains(nAlertID) Then Exit Sub
            oAlert = CType(mcolAlerts.Item(CObj(nAlertID)), CVTAlert)
            ' With bands and manual calculation, the caller's side is set before the edit. With
            ' automatic calculation, the side the alert computes is passed back through
            ' bPriceAbove.
            If oAlert.NumBands > 0 And Not bAutoPriceCalc Then oAlert.PriceAbove = bPriceAbove
            oAlert.EditTrendlineAlert(dX1, fY1, dX2, fY2, bAutoPriceCalc, bPriceAbove, moDataManager)
            SaveAlert(oAlert)
            If oAlert.NumBands > 0 Then
                nAlertBand = oAlert.Band
                If bAutoPriceCalc Then bPriceAbove = oAlert.PriceAbove
            End If
            RaiseEvent AlertsChanged(mcolAlerts)

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sCallStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sCallStack, False)
        End Try

    End Sub

    Public Sub RemoveAlert(ByVal nAlertID As Integer)

        Const sPROC As String = "CVTAlertManager.RemoveAlert"
        Dim sCallStack As String = String.Empty
        Dim oAlert As CVTAlert

        Try

            ' Unknown IDs are ignored. The row is deleted and the alert dropped from memory, then
            ' taken off the data manager's notify list, which keeps its listeners by name (the ID),
            ' so that a later alert given the same ID is told of trades.
            If Not mcolAlerts.Contains(nAlertID) Then Exit Sub
            oAlert = CType(mcolAlerts.Item(CObj(nAlertID)), CVTAlert)
            DeleteAlert(oAlert)
            mcolAlerts.Remove(CObj(nAlertID))
            moDataManager.RemoveNotify(oAlert)
            RaiseEvent AlertsChanged(mcolAlerts)

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sCallStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sCallStack, False)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the collection instance itself, not a copy, so callers see later additions and
    ''' removals until Terminate replaces it.
    ''' </summary>
    Public ReadOnly Property Alerts() As INSCollection
        Get
            Const sPROC As String = "CVTAlertManager.Alerts"
            Dim sCallStack As String = String.Empty

            Try

                Return mcolAlerts

            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sCallStack)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sCallStack, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property WatchList() As INSCollection
        Get
            Const sPROC As String = "CVTAlertManager.WatchList"
            Dim sCallStack As String = String.Empty

            Try
                Return mcolWatchList
            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sCallStack)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sCallStack, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Kept for pattern processing, which exits early when pattern power is off.
    ''' </summary>
    Public WriteOnly Property UserInterface() As IVTUserInterface
        Set(ByVal Value As IVTUserInterface)
            Const sPROC As String = "CVTAlertManager.UserInterface"
            Dim sCallStack As String = String.Empty

            Try
                moUserInterface = Value
            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sCallStack)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sCallStack, False)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Key built from a tSymbol structure, in the same format as Key.
    ''' </summary>
    Private Function KeyEx(ByRef tSymbolInfo As tSymbol) As String

        KeyEx = Key(tSymbolInfo.sSymbol, tSymbolInfo.sCountry, tSymbolInfo.sExchange, tSymbolInfo.nSymbolType)

    End Function

    ''' <summary>
    ''' Joins symbol, country and exchange with semicolons and adds the type name. Example: symbol
    ''' ABC, country US, exchange NYSE of stock type gives "ABC;US;NYSE;Stock". A type value not
    ''' listed is appended as its number.
    ''' </summary>
    Private Function Key(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As String

        Key = sSymbol + ";" + sCountry + ";" + sExchange + ";"
        Select Case nSymbolType
            Case enuSymbolType.enuSymbolTypeCommodity : Key = Key + "Commodity"
            Case enuSymbolType.enuSymbolTypeFund : Key = Key + "Fund"
            Case enuSymbolType.enuSymbolTypeFuture : Key = Key + "Future"
            Case enuSymbolType.enuSymbolTypeFutureSpread : Key = Key + "FutureSpread"
            Case enuSymbolType.enuSymbolTypeGroup : Key = Key + "Group"
            Case enuSymbolType.enuSymbolTypeIndex : Key = Key + "Index"
            Case enuSymbolType.enuSymbolTypeInvalid : Key = Key + "Invalid"
            Case enuSymbolType.enuSymbolTypeStock : Key = Key + "Stock"
            Case enuSymbolType.enuSymbolTypeStockSpread : Key = Key + "StockSpread"
            Case enuSymbolType.enuSymbolTypeComposite : Key = Key + "Composite"
            Case Else : Key = Key + Format(nSymbolType, "")
        End Select

    End Function

    ''' <summary>
    ''' Interface entry point that forwards to AddTrendlineAlert with the same arguments.
    ''' </summary>
    Private Function IAlertManager_AddTrendlineAlertEx(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal dCreationDate As Date, ByVal dX1 As Date, ByVal fY1 As Single, ByVal dX2 As Date, ByVal fY2 As Single, ByVal nNumBands As Short, ByRef nAlertBand As Short, ByRef bPriceAbove As Boolean) As Integer Implements IAlertManager.AddTrendlineAlertEx

        Return AddTrendlineAlert(sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression, dCreationDate, dX1, fY1, dX2, fY2, nNumBands, nAlertBand, bPriceAbove)

    End Function

    ''' <summary>
    ''' Interface entry point that forwards to EditTrendlineAlert.
    ''' </summary>
    Private Sub IAlertManager_EditTrendlineAlert(ByVal lAlertID As Integer, ByVal dX1 As Date, ByVal fY1 As Single, ByVal dX2 As Date, ByVal fY2 As Single, ByVal nNumBands As Short, ByRef nAlertBand As Short, ByVal bAutoPriceCalc As Boolean, ByRef bPriceAbove As Boolean) Implements IAlertManager.EditTrendlineAlert

        EditTrendlineAlert(lAlertID, dX1, fY1, dX2, fY2, nNumBands, nAlertBand, bAutoPriceCalc, bPriceAbove)

    End Sub

    ''' <summary>
    ''' Forwards to RemoveAlert. The chart flag is not used here.
    ''' </summary>
    Private Sub IAlertManager_RemoveAlert(ByVal nAlertID As Integer, ByVal bRemoveChart As Boolean) Implements IAlertManager.RemoveAlert
        RemoveAlert(nAlertID)
    End Sub

    ''' <summary>
    ''' Disposing runs the same teardown as Terminate.
    ''' </summary>
    Private Sub System_IDisposable_Dispose() Implements IDisposable.Dispose
        Terminate()
    End Sub

    ''' <summary>
    ''' Interface entry point that forwards to AddGroupAlert.
    ''' </summary>
    Private Function IAlertManager_AddGroupAlert(ByVal sGroup As String, ByRef asSymbol() As String, ByRef asCountry() As String, ByRef asExchange() As String, ByRef anSymbolType() As enuSymbolType, ByRef nAlertID As Integer) As Boolean Implements IAlertManager.AddGroupAlert
        Return AddGroupAlert(sGroup, asSymbol, asCountry, asExchange, anSymbolType, nAlertID)
    End Function

    ''' <summary>
    ''' Interface entry point that forwards to AddRegularAlert.
    ''' </summary>
    Private Function IAlertManager_AddRegularAlert(ByVal oSymbol As INSSymbol, ByVal fPrice As Single, ByVal bChart As Boolean, ByRef nAlertID As Integer) As Boolean Implements IAlertManager.AddRegularAlert
        Return AddRegularAlert(oSymbol, fPrice, bChart, nAlertID)
    End Function

    Private Sub IAlertManager_AddTrendlineAlert(ByVal oSymbol As INSSymbol, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal dCreateDate As Date, ByVal dX1 As Date, ByVal fY1 As Single, ByVal dX2 As Date, ByVal fY2 As Single, ByRef nAlertID As Integer, ByRef nRTField As IAlertManager.enuAlertType) Implements IAlertManager.AddTrendlineAlert
        Throw New NotImplementedException("IAlertManager_AddTrendlineAlert: not implemented.")
    End Sub

    Private Sub IAlertManager_EditAlert(ByVal nAlertID As Integer, ByRef nRTField As IAlertManager.enuAlertType, ByVal oSymbol As INSSymbol) Implements IAlertManager.EditAlert
        Throw New NotImplementedException("IAlertManager_EditAlert: not implemented.")
    End Sub

    Private Sub IAlertManager_ImportAlerts(ByVal sPortfolioDBPath As String, ByVal sOTDBPath As String) Implements IAlertManager.ImportAlerts
        Throw New NotImplementedException("IAlertManager_ImportAlerts: not implemented.")
    End Sub

    Private Sub IAlertManager_UpdateAlert(ByVal nAlertID As Integer, ByVal dX1 As Date, ByVal fY1 As Single, ByVal dX2 As Date, ByVal fY2 As Single) Implements IAlertManager.UpdateAlert
        Throw New NotImplementedException("IAlertManager_UpdateAlert: not implemented.")
    End Sub

    ''' <summary>
    ''' Restores the viewer from a minimized state and brings it to the front. Nothing happens after
    ''' Terminate has cleared it.
    ''' </summary>
    Private Sub IAlertManager_ViewAlerts() Implements IAlertManager.ViewAlerts
        If moAlertsViewer Is Nothing Then Exit Sub
        moAlertsViewer.WindowState = FormWindowState.Normal
        moAlertsViewer.Show()
        moAlertsViewer.BringToFront()
    End Sub

    Private Sub IAlertManager_HideAlerts() Implements IAlertManager.HideAlerts
        Throw New NotImplementedException("IAlertManager_HideAlerts: not implemented.")
    End Sub

    ''' <summary>
    ''' Opens the edit dialog for a new alert on a symbol. The symbol's data object is fetched first
    ''' when a symbol is given, and the alert is stored only when the dialog returns OK.
    ''' </summary>
    Private Function AddRegularAlert(ByVal oSymbol As INSSymbol, ByVal fPrice As Single, ByVal bChart As Boolean, ByRef nAlertID As Integer) As Boolean

        Dim nPriceLayers() As Short, sSymbol As String
        Dim nBottomLayers() As enuPeriodicity
        If Not goGlobals.Utility.LoadPCs(nBottomLayers, nPriceLayers) Then
            Return False
        End If

        Dim oAlert As New CVTAlert(Me)
        Dim oDialog As New frmEditAlert
        Dim bAccepted As Boolean
        Dim oResult As System.Windows.Forms.DialogResult

        ' An empty symbol leaves the alert without data and sends an empty name to the dialog.
        If Not oSymbol Is Nothing AndAlso oSymbol.Symbol.Length > 0 Then
            moDataManager.ObtainDataObject(oSymbol.Symbol, oSymbol.Country, oSymbol.Exchange, oSymbol.SymbolType)
            oAlert.RTData = moDataManager.GetDataObject(oSymbol.Symbol, oSymbol.Country, oSymbol.Exchange, oSymbol.SymbolType)
            sSymbol = oSymbol.Symbol
        Else
            sSymbol = ""
        End If
        oAlert.Mode = goGlobals.Mode
        ' A composite symbol not opened from a chart is handed to the dialog in its group
        ' argument. Other symbols go in the symbol argument.
        If oSymbol.SymbolType <> enuSymbolType.enuSymbolTypeComposite OrElse bChart Then
            oDialog.Initialize(sSymbol, "", nBottomLayers, nPriceLayers, moOTUtility)
        Else
            oDialog.Initialize("", sSymbol, nBottomLayers, nPriceLayers, moOTUtility)
        End If
        oDialog.InitRegularAlert(sSymbol, fPrice)
        oResult = oDialog.ShowDialog()
        bAccepted = (oResult = System.Windows.Forms.DialogResult.OK)

        If bAccepted Then
            oDialog.GetValues(oAlert)
            ' IDs are handed out only after OK, so a cancelled dialog uses none. Trendline and
            ' price-field alerts are subscribed to data notifications here.
            mnAlertID = mnAlertID + 1
            oAlert.AlertID = mnAlertID
            If oAlert.Trendline OrElse oAlert.RTField > 0 Then
                moDataManager.AddNotify(oAlert)
                moDataManager.Notify(oSymbol.Symbol, oSymbol.Country, oSymbol.Exchange, oSymbol.SymbolType, oAlert)
            End If
            mcolAlerts.Add(oAlert.AlertID, oAlert)
            SaveAlert(oAlert)
            oAlert.Compile()
        End If
        ' The dialog is disposed and AlertsChanged raised whether or not the user confirmed. The
        ' return value reports whether the user confirmed.
        oDialog.Dispose()
        RaiseEvent AlertsChanged(mcolAlerts)
        Return bAccepted

    End Function

    ''' <summary>
    ''' Opens the edit dialog preset to a group. No data object or notification is set up, and on OK
    ''' the alert gets the next ID, is saved and is compiled.
    ''' </summary>
    Private Function AddGroupAlert(ByVal sGroup As String, ByRef asSymbol() As String, ByRef asCountry() As String, ByRef asExchange() As String, ByRef anSymbolType() As enuSymbolType, ByRef nAlertID As Integer) As Boolean

        Dim nPriceLayers() As Short
        Dim nBottomLayers() As enuPeriodicity

        If Not goGlobals.Utility.LoadPCs(nBottomLayers, nPriceLayers) Then
            Return False
        End If

        Dim oDialog As New frmEditAlert
        Dim bAccepted As Boolean
        Dim oResult As System.Windows.Forms.DialogResult

        Dim oAlert As New CVTAlert(Me)
        oAlert.Mode = goGlobals.Mode
        oDialog.Initialize("", sGroup, nBottomLayers, nPriceLayers, moOTUtility)
        oResult = oDialog.ShowDialog()
        bAccepted = (oResult = System.Windows.Forms.DialogResult.OK)
        If bAccepted Then

            oDialog.GetValues(oAlert)
            mnAlertID = mnAlertID + 1
            oAlert.AlertID = mnAlertID
            mcolAlerts.Add(oAlert.AlertID, oAlert)
            SaveAlert(oAlert)
            oAlert.Compile()

        End If

        oDialog.Dispose()

        RaiseEvent AlertsChanged(mcolAlerts)
        Return bAccepted

    End Function

    ''' <summary>
    ''' Returns the data object only if the data manager already holds it, and sets bExits to match.
    ''' Unlike the notify handlers, it never asks for a new object.
    ''' </summary>
    Public Function GetRTData(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, Optional ByRef bExits As Boolean = False) As IOTRTData

        Const sPROC As String = "CAlertManager.GetRTData"
        Dim sCallStack As String = String.Empty

        Try

            Dim oRT As IOTRTData = Nothing
            bExits = False
            If moDataManager.ContainsDataObject(sSymbol, sCountry, sExchange, nSymbolType) Then
                bExits = True
                oRT = moDataManager.GetDataObject(sSymbol, sCountry, sExchange, nSymbolType)
            End If
            Return oRT
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sCallStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sCallStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Fixed name under which this listener identifies itself to the analysis manager.
    ''' </summary>
    Public ReadOnly Property INSAnalyzeNotify_Name() As String Implements INSAnalyzeNotify.Name
        Get
            Const sPROC As String = "CVTAlertManager.INSAnalyzeNotify.Name"
            Dim sCallStack As String = String.Empty

            Try

                Return "AlertManager"
            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sCallStack)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sCallStack, False)
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Handles a new vote for one symbol and period. It runs only in simulation or real mode, makes
    ''' sure a data object exists, and then checks alerts against the signal.
    ''' </summary>
    Public Sub INSAnalyzeNotify_NotifyVote(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sProfile As String, ByVal sStrategy As String, ByVal nCurrentSignal As Integer, ByVal nCurrentAdv As Short, ByVal nPreviousSignal As Integer, ByVal nPreviousAdv As Short, ByVal nCurrentSignalOP As Integer, ByVal nPreviousSignalOP As Integer, ByVal nCurrentSignalEnum As enuSignals, ByVal nPevSignalEnum As enuSignals) Implements INSAnalyzeNotify.NotifyVote

        Const sPROC As String = "CVTAlertManager.INSAnalyzeNotify.NotifyVote"
        Dim sCallStack As String = String.Empty
        Dim oD As IOTRTData
        Dim tSymbolInfo As tSymbol

        Try
            oD = Nothing

            If moOTUtility.Mode <> enuMode.SIMULATION_MODE And moOTUtility.Mode <> enuMode.REAL_MODE Then
                Exit Sub
            End If

            tSymbolInfo.sSymbol = sSymbol
            tSymbolInfo.sCountry = sCountry
            tSymbolInfo.sExchange = sExchange
            tSymbolInfo.nSymbolType = nSymbolType

            If moDataManager.ContainsDataObject(sSymbol, sCountry, sExchange, nSymbolType) Then
                oD = moDataManager.GetDataObject(sSymbol, sCountry, sExchange, nSymbolType)
            Else
                ' Asks the data manager to create the object when it is missing, then reads it
                ' back. ProcessAlerts does nothing if the result is still Nothing.
                moDataManager.ObtainDataObject(sSymbol, sCountry, sExchange, nSymbolType)
                oD = moDataManager.GetDataObject(sSymbol, sCountry, sExchange, nSymbolType)
            End If
            If Not oD Is Nothing Then ProcessAlerts(oD, False, nPeriodicity, nCompression, nCurrentSignal, sStrategy, tSymbolInfo) Else ProcessAlerts(Nothing, False, nPeriodicity, nCompression, nCurrentSignal, sStrategy, tSymbolInfo)
            ' For minute periodicity or any value ordered above it, a second pass runs with the
            ' invalid periodicity, compression 0, no signal and no strategy. CheckAlert's period
            ' test then lets through only alerts stored with those values.
            If nPeriodicity >= enuPeriodicity.enuPeriodMinutes Then
                ProcessAlerts(oD, False, enuPeriodicity.enuPeriodInvalid, 0, enuSignals.enuSignalsNone, "", tSymbolInfo)
            End If

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sCallStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sCallStack, False)
        End Try

    End Sub

    ''' <summary>
    ''' Handles detected patterns for one symbol: makes sure a data object exists, fills the symbol
    ''' details and passes the pattern list on.
    ''' </summary>
    Private Sub INSAnalyzeNotify_NotifyPattern(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sProfile As String, ByRef atPatternInfo() As TypePatternInfo) Implements INSAnalyzeNotify.NotifyPattern

        Dim oD As IOTRTData = Nothing
        If moDataManager.ContainsDataObject(sSymbol, sCountry, sExchange, nSymbolType) Then
            oD = moDataManager.GetDataObject(sSymbol, sCountry, sExchange, nSymbolType)
        Else
            moDataManager.ObtainDataObject(sSymbol, sCountry, sExchange, nSymbolType)
            oD = moDataManager.GetDataObject(sSymbol, sCountry, sExchange, nSymbolType)
        End If
        Dim tSymbolInfo As tSymbol
        tSymbolInfo.sSymbol = sSymbol
        tSymbolInfo.sCountry = sCountry
        tSymbolInfo.sExchange = sExchange
        tSymbolInfo.nSymbolType = nSymbolType
        ' The symbol's group, which the group pattern alerts are matched against.
        If oD IsNot Nothing Then tSymbolInfo.sGroup = oD.Group
        ProcessAlertsForPatterns(oD, tSymbolInfo, atPatternInfo, nPeriodicity, nCompression)

    End Sub

    ''' <summary>
    ''' Throttle notifications lead to no action here.
    ''' </summary>
    Private Sub INSAnalyzeNotify_NotifyThrottle() Implements INSAnalyzeNotify.NotifyThrottle
    End Sub

    ''' <summary>
    ''' Checks active, non-trendline pattern alerts against the detected patterns and fires matches
    ''' through CheckAlert with the pattern flag set.
    ''' </summary>
    Private Sub ProcessAlertsForPatterns(ByVal oData As IOTRTData, ByVal tSymbolInfo As tSymbol, ByVal atPatternInfo() As TypePatternInfo, ByVal nPeriod As enuPeriodicity, ByVal nCompression As Short)

        'This procedure is used for checking all non-real-time alerts.
        Dim nAlert As Integer, nCount As Integer

        If oData Is Nothing Then Exit Sub
        If moUserInterface.PatternPower = enuPatternPower.enuPatternPowerOff Then Exit Sub
        If mcolAlerts.Count() = 0 Then Exit Sub ' No point in doing anything if there are no alerts

        Dim oAlert As CVTAlert
        Dim oTypePatternInfo As New TypePatternInfo

        nCount = mcolAlerts.Count()

        Dim dTimeStamp As Date
        Dim bPriceAbove As Boolean
        ' Time stamp derived for this symbol and period from the alert collection. Patterns dated
        ' before it do not fire, and 1/1/1970 means there is no stamp.
        dTimeStamp = CAlertUtil.GetTimeStampPatternCheckedVT(tSymbolInfo.sSymbol, mcolAlerts, nPeriod, nCompression)

        For nAlert = 0 To nCount - 1
            oAlert = mcolAlerts.Item(nAlert)

            'Check if the alert is active and the alert symbol matches.
            If oAlert.Status = IAlertManager.enuAlertStatus.Alert_Active AndAlso Not oAlert.Trendline Then 'The trendline alerts were using the System.Symbol to hold the trendline ID, it was not showing. 

                ' Only these three RTField codes are pattern alerts. Code -3 must match the
                ' notified symbol and -6 the symbol's group, both case-insensitively, while -4 has
                ' no symbol test here.
                If oAlert.RTField = -3 _
                        OrElse oAlert.RTField = -4 _
                        OrElse oAlert.RTField = -6 Then


                    If oAlert.RTField <> -3 OrElse StrComp(oAlert.Symbol, tSymbolInfo.sSymbol, vbTextCompare) = 0 Then
                        If oAlert.RTField <> -6 OrElse StrComp(oAlert.Symbol, tSymbolInfo.sGroup, vbTextCompare) = 0 Then

                            ' Picks one pattern from the list. GetPattern also sets bPriceAbove by
                            ' reference, and that flag decides whether the scan continues.
                            oTypePatternInfo = CAlertUtil.GetPattern(atPatternInfo, bPriceAbove)

                            'Screen for direction of the signal.
                            If oAlert.AlertSignalDirection <> enuSignalAlertDirections.Both Then
                                ' A long-only alert needs a long current, recent or distant
                                ' direction, and a short-only alert needs one of the short
                                ' directions. A mismatch skips to the next alert.
                                If CBool(IIf(oAlert.AlertSignalDirection = enuSignalAlertDirections.SigLong, ((oTypePatternInfo.nDirection = enuPatternDirection.enuLongCurrent) OrElse (oTypePatternInfo.nDirection = enuPatternDirection.enuLongRecent) OrElse (oTypePatternInfo.nDirection = enuPatternDirection.enuLongDistant)), ((oTypePatternInfo.nDirection = enuPatternDirection.enuShortCurrent) OrElse (oTypePatternInfo.nDirection = enuPatternDirection.enuShortRecent) OrElse (oTypePatternInfo.nDirection = enuPatternDirection.enuShortDistant)))) = False Then
                                    Continue For
                                End If
                            End If
                            If Not oAlert.AlertPatterns Is Nothing AndAlso oAlert.AlertPatterns.Contains(oTypePatternInfo.sShortName) Then
                                ' A True flag from GetPattern ends the scan of every remaining
                                ' alert.
                                If bPriceAbove Then
                                    Exit For
                                End If
                                'Check if the time stamp matches.
                                If dTimeStamp <> #1/1/1970# Then
                                    ' A pattern dated before the stamp ends the whole method, not
                                    ' just this alert.
                                    If oTypePatternInfo.dDate < dTimeStamp Then
                                        Return
                                    End If
                                End If
                                ' The alert's side follows the pattern: any long direction sets
                                ' PriceAbove True, and any short direction sets it False.
                                oAlert.PriceAbove = (oTypePatternInfo.nDirection = enuPatternDirection.enuLongCurrent OrElse oTypePatternInfo.nDirection = enuPatternDirection.enuLongRecent OrElse oTypePatternInfo.nDirection = enuPatternDirection.enuLongDistant)
                                CheckAlert(oAlert, oData, False, nPeriod, nCompression, enuSignals.enuSignalsNone, tSymbolInfo, True, oTypePatternInfo.sShortName)
                            End If
                        End If
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Runs every alert past the signal check. Active, non-trendline alerts that match a new signal
    ''' or are indicator alerts then go to CheckAlert.
    ''' </summary>
    Private Sub ProcessAlerts(ByVal oData As IOTRTData, ByVal bRealTime As Boolean, ByVal nSignalPeriodicity As enuPeriodicity, ByVal nSignalCompression As Short, ByVal nSignal As enuSignals, ByVal sStrategy As String, ByVal tSymbolInfo As tSymbol)

        'This procedure is used for checking all non-real-time alerts.
        Const sPROC As String = "CVTAlertManager.ProcessAlerts"
        Dim nAlert As Integer, nCount As Integer

        If oData Is Nothing Then Exit Sub
        If mcolAlerts.Count() = 0 Then Exit Sub ' No point in doing anything if there are no alerts

        ' The count is taken once, so alerts cloned by CheckAlert during this pass are added past
        ' the end and not revisited.
        nCount = mcolAlerts.Count()
        For nAlert = 0 To nCount - 1
            Dim oAlert As CVTAlert = CType(mcolAlerts.Item(nAlert), CVTAlert)

            Dim bNewSignal As Boolean, bIndicator As Boolean, bPriceAbove As Boolean
            ' sStrategy is passed by reference, so a suffix stripped for the first alert stays
            ' stripped for the rest of the pass.
            bNewSignal = CheckNewSignal(oAlert, nSignal, sStrategy, bPriceAbove)
            ' Indicator alerts reach CheckAlert even without a new signal. CheckAlert then
            ' evaluates their indicators.
            bIndicator = (oAlert.RTField = IAlertManager.enuAlertType.ALERT_IndicatorAnySymbol OrElse oAlert.RTField = IAlertManager.enuAlertType.ALERT_IndicatorByGroup OrElse oAlert.RTField = IAlertManager.enuAlertType.ALERT_IndicatorByGroup)


            If bNewSignal OrElse bIndicator Then
                If oAlert.Status = IAlertManager.enuAlertStatus.Alert_Active AndAlso Not oAlert.Trendline Then 'The trendline alerts were using the System.Symbol to hold the trendline ID, it was not showing. 
                    oAlert.PriceAbove = bPriceAbove
                    CheckAlert(oAlert, oData, bNewSignal, nSignalPeriodicity, nSignalCompression, nSignal, tSymbolInfo, False, "")
                End If
            End If
        Next

    End Sub

    ' Looks at the strategy and whether an alert was enabled to fire on the new signal.
    Private Function CheckNewSignal(ByVal oAlert As CVTAlert, ByVal nSignal As enuSignals, ByRef sStrategy As String, ByRef bPriceAbove As Boolean) As Boolean

        ' An alert with no strategy, or an empty incoming strategy, skips the strategy test.
        ' Otherwise the names must match, ignoring case.
        If oAlert.Strategy IsNot Nothing AndAlso oAlert.Strategy.Length > 0 Then

            If sStrategy IsNot Nothing AndAlso sStrategy.Length > 0 Then
                ' Drops a trailing "(+...)" suffix and the character before it. Example: "Trend
                ' (+2)" has "(+" at index 6, so the substring of length 5 is "Trend".
                If sStrategy.EndsWith(")") AndAlso sStrategy.Contains("(+") Then
                    sStrategy = sStrategy.Substring(0, sStrategy.LastIndexOf("(+") - 1)
                End If

                If Not String.Compare(sStrategy, oAlert.Strategy, True) = 0 Then Return False
            End If
        End If


        ' The alert's direction becomes the long and short permissions for the signal test. A
        ' direction not listed returns the default False.
        If oAlert.AlertSignalDirection = enuSignalAlertDirections.Both Then
            Return CheckNewSignal(oAlert, nSignal, True, True, bPriceAbove)
        ElseIf oAlert.AlertSignalDirection = enuSignalAlertDirections.SigLong Then
            Return CheckNewSignal(oAlert, nSignal, True, False, bPriceAbove)
        ElseIf oAlert.AlertSignalDirection = enuSignalAlertDirections.SigShort Then
            Return CheckNewSignal(oAlert, nSignal, False, True, bPriceAbove)
        End If

    End Function

    ''' <summary>
    ''' The signal type is a set of flags tested in order Bias, Flip, TrendLong, Enter, ExitLong.
    ''' Example: an alert with Bias and Flip that receives a long signal passes through the Bias
    ''' block and matches in the Flip block with PriceAbove True.
    ''' </summary>
    Private Function CheckNewSignal(ByVal oAlert As CVTAlert, ByVal nSignal As enuSignals, ByVal bLong As Boolean, ByVal bShort As Boolean, ByRef bPriceAbove As Boolean) As Boolean

        If (oAlert.AlertSignalType And enuSignalTypes.Bias) = enuSignalTypes.Bias Then
            If nSignal = enuSignals.enuSignalsPendingLong Then
                If bLong Then
                    bPriceAbove = True
                    Return True
                End If
            End If
            If nSignal = enuSignals.enuSignalsPendingShort Then
                If bShort Then
                    bPriceAbove = False
                    Return True
                End If
            End If
        End If

        If (oAlert.AlertSignalType And enuSignalTypes.Flip) = enuSignalTypes.Flip Then
            If nSignal = enuSignals.enuSignalsLong Then
                If bLong Then
                    bPriceAbove = True
                    Return True
                End If
            End If
            If nSignal = enuSignals.enuSignalsShort Then
                If bShort Then
                    bPriceAbove = False
                    Return True
                End If
            End If
        End If

        If (oAlert.AlertSignalType And enuSignalTypes.TrendLong) = enuSignalTypes.TrendLong Then
            If nSignal = enuSignals.enuSignalsTradingLong Then
                If bLong Then
                    bPriceAbove = True
                    Return True
                End If
            End If
            If nSignal = enuSignals.enuSignalsTradingShort Then
                If bShort Then
                    bPriceAbove = False
                    Return True
                End If
            End If
        End If

        ' Enter and ExitLong match without checking the direction permissions and leave
        ' bPriceAbove as the caller had it.
        If (oAlert.AlertSignalType And enuSignalTypes.Enter) = enuSignalTypes.Enter Then
            If nSignal = enuSignals.enuSignalsReinforcingLong Then
                Return True
            End If
        End If

        If (oAlert.AlertSignalType And enuSignalTypes.ExitLong) = enuSignalTypes.ExitLong Then
            If nSignal = enuSignals.enuSignalsExit Then
                Return True
            End If
        End If

    End Function

    ''' <summary>
    ''' Applies symbol and group filters, expires alerts left from an earlier day, evaluates
    ''' indicators, and fires the alert when the period matches. Firing queues sound, opens a chart,
    ''' shows a popup and marks or clones the alert as triggered.
    ''' </summary>
    Private Sub CheckAlert(ByVal oAlert As CVTAlert, ByVal oData As IOTRTData, ByVal bNewSignal As Boolean, ByVal nAlertPeriodicity As enuPeriodicity, ByVal nAlertCompression As Short, ByVal nSignal As enuSignals, ByVal tSymbolInfo As tSymbol, ByVal bNewPattern As Boolean, ByVal sPatternName As String)
        Dim bElapsed As Boolean, bGo As Boolean, bTriggered As Boolean, sIndicator As String

        If oAlert Is Nothing Then Exit Sub
        Dim bSignalAlert As Boolean = (oAlert.RTField = IAlertManager.enuAlertType.ALERT_NewSignalAnySymbol OrElse oAlert.RTField = IAlertManager.enuAlertType.ALERT_NewSignalByGroup OrElse oAlert.RTField = IAlertManager.enuAlertType.ALERT_NewSignalByGroup)

        If oAlert.RTField = IAlertManager.enuAlertType.ALERT_NewSignalAnySymbol OrElse oAlert.RTField = IAlertManager.enuAlertType.ALERT_NewPatternAnySymbol OrElse oAlert.RTField = IAlertManager.enuAlertType.ALERT_IndicatorAnySymbol Then
            ' Any-symbol alerts must name the notified symbol, ignoring case, or be the
            ' all-symbols entry, matched exactly.
            If StrComp(oAlert.Symbol, tSymbolInfo.sSymbol, vbTextCompare) <> 0 AndAlso StrComp(oAlert.Symbol, CAlertUtil.AllSymbols, vbBinaryCompare) <> 0 Then
                Exit Sub
            End If
        End If

        ' Group-based alert types never fire for composite data.
        If oData.SymbolType = enuSymbolType.enuSymbolTypeComposite Then
            Select Case oAlert.RTField
                Case IAlertManager.enuAlertType.ALERT_NewSignalByGroup, _
                     IAlertManager.enuAlertType.ALERT_NewSignalByGroup, _
                     IAlertManager.enuAlertType.ALERT_NewPatternByGroup, _
                     IAlertManager.enuAlertType.ALERT_NewPatternByGroup, _
                     IAlertManager.enuAlertType.ALERT_IndicatorByGroup, _
                     IAlertManager.enuAlertType.ALERT_IndicatorByGroup
                    Exit Sub
            End Select
        End If

        ' If the alert is using group alignment and the oAlert.Symbol
        ' doesn't belong to the oData.Group group, get out.
        If oAlert.RTField = IAlertManager.enuAlertType.ALERT_NewSignalByGroup Then
            If StrComp(oAlert.Symbol, oData.Group, vbTextCompare) <> 0 Then
                Exit Sub
            End If
        End If

        ' Fix of the OLE date gives the day number. Example: a non-GTC active alert created on day
        ' 100 and checked on day 101 is expired, not fired.
        bElapsed = (Not oAlert.GTC And CLng(Fix(oAlert.DateCreated.ToOADate())) < CLng(Fix(Now.ToOADate))) And oAlert.Status = IAlertManager.enuAlertStatus.Alert_Active
        ' Signal alerts go ahead on a new signal and pattern alerts on a new pattern. Indicator
        ' alerts are decided just below.
        bGo = ((bSignalAlert And bNewSignal) OrElse bNewPattern)

        If Not bGo AndAlso (oAlert.RTField = IAlertManager.enuAlertType.ALERT_IndicatorAnySymbol Or _
                oAlert.RTField = IAlertManager.enuAlertType.ALERT_IndicatorByGroup Or _
                oAlert.RTField = IAlertManager.enuAlertType.ALERT_IndicatorByGroup) Then

            ' Unless the alert is short-only, the long indicator is tried first. The short
            ' indicator is tried only if the long one did not trigger and the alert is not
            ' long-only, and PriceAbove records which side triggered.
            If oAlert.AlertSignalDirection <> enuSignalAlertDirections.SigShort Then

                bTriggered = oAlert.IndicatorTriggered(True, oData.DP(oAlert.Periodicity, oAlert.Compression), moOTUtility.IndicatorLib())
                bGo = bTriggered
                sIndicator = oAlert.LongIndicator
                oAlert.PriceAbove = True
            End If
            If Not (bGo) AndAlso oAlert.AlertSignalDirection <> enuSignalAlertDirections.SigLong Then
                bTriggered = oAlert.IndicatorTriggered(False, oData.DP(oAlert.Periodicity, oAlert.Compression), moOTUtility.IndicatorLib())
                bGo = bTriggered
                sIndicator = oAlert.ShortIndicator
                oAlert.PriceAbove = False
            End If
        End If

        ' Whatever triggered, the alert fires only when its own periodicity and compression equal
        ' the notified ones.
        bGo = bGo AndAlso (oAlert.Periodicity = nAlertPeriodicity And oAlert.Compression = nAlertCompression)

        Dim oAlertSound As tAlertSound

        ' Check if this is a one-time expiration alert
        If bElapsed Then
            oAlert.Status = IAlertManager.enuAlertStatus.Alert_Expired
        ElseIf bGo Then

            ' Fire the alert
            If oAlert.AlertType Mod 2 = 1 Then
                oAlertSound = New tAlertSound
                oAlertSound.nID = oAlert.AlertID
                oAlertSound.sPath = oAlert.WAVPath
                ' At least one play is queued even when PlayTimes is 0 or negative, and the
                ' minimum last-play time makes the first play due at once.
                oAlertSound.nCountdown = Math.Max(1, oAlert.PlayTimes)
                oAlertSound.dLastPlay = Date.MinValue
                AddAlertSound(oAlert.AlertID, oAlertSound)
            End If
            If oAlert.ShowChart Then
                moOTUtility.ReplaceChart(oData.Symbol, oData.Country, oData.Exchange, oData.SymbolType, oAlert.Periodicity, oAlert.Compression, False)
            End If
            If oAlert.AlertType \ 2 Mod 2 = 1 And moOTUtility.Mode <> enuMode.STARTUP_MODE Then
                CAlertManager.ShowAlert(oAlert, bNewSignal, nAlertPeriodicity, nAlertCompression, nSignal, 0, tSymbolInfo.sSymbol, bNewPattern, sPatternName, bTriggered, sIndicator)
            End If
            ' Group alerts, and any-symbol alerts marked always active, stay active as templates.
            ' A clone bound to the notified symbol is added as the triggered record.
            If oAlert.RTField = IAlertManager.enuAlertType.ALERT_NewSignalByGroup _
            OrElse oAlert.RTField = IAlertManager.enuAlertType.ALERT_NewPatternByGroup _
            OrElse oAlert.RTField = IAlertManager.enuAlertType.ALERT_IndicatorByGroup _
            OrElse oAlert.RTField = IAlertManager.enuAlertType.ALERT_NewSignalByGroup _
            OrElse oAlert.RTField = IAlertManager.enuAlertType.ALERT_NewPatternByGroup _
            OrElse oAlert.RTField = IAlertManager.enuAlertType.ALERT_IndicatorByGroup _
            OrElse ((oAlert.RTField = IAlertManager.enuAlertType.ALERT_NewSignalAnySymbol _
                OrElse oAlert.RTField = IAlertManager.enuAlertType.ALERT_NewPatternAnySymbol _
                OrElse oAlert.RTField = IAlertManager.enuAlertType.ALERT_IndicatorAnySymbol) _
                AndAlso oAlert.AlertAlwaysActive) Then

                Dim oNewAlert As CVTAlert

                oNewAlert = DirectCast(oAlert.Clone(), CVTAlert)
                ' The clone takes the next ID from the shared counter, as new alerts do.
                oNewAlert.AlertID = mnAlertID + 1
                mnAlertID = mnAlertID + 1
                If oData Is Nothing Then
                    oNewAlert.SetAlertSymbolInfo(tSymbolInfo.sSymbol, tSymbolInfo.sCountry, tSymbolInfo.sExchange, tSymbolInfo.nSymbolType)
                Else
                    oNewAlert.RTData = oData
                    oNewAlert.Symbol = tSymbolInfo.sSymbol
                    oNewAlert.Country = tSymbolInfo.sCountry
                    oNewAlert.Exchange = tSymbolInfo.sExchange
                    oNewAlert.SymbolType = tSymbolInfo.nSymbolType
                End If

                oNewAlert.Fired = True
                oNewAlert.DateHit = Now
                oNewAlert.Status = IAlertManager.enuAlertStatus.Alert_Triggered
                mcolAlerts.Add(oNewAlert.AlertID, oNewAlert)

            ElseIf oAlert.RTField = IAlertManager.enuAlertType.ALERT_NewSignalAnySymbol _
                    OrElse oAlert.RTField = IAlertManager.enuAlertType.ALERT_NewPatternAnySymbol _
                    OrElse oAlert.RTField = IAlertManager.enuAlertType.ALERT_IndicatorAnySymbol Then

                oAlert.Fired = True
                oAlert.Status = IAlertManager.enuAlertStatus.Alert_Triggered
                oAlert.DateHit = Now

            End If
            RaiseEvent AlertsChanged(mcolAlerts)

        End If

        ' The viewer is updated for every alert that gets past the filters, whether it fired,
        ' expired or did neither.
        moAlertsViewer.UpdateAlert(oAlert)

    End Sub

    ''' <summary>
    ''' Plays queued alert sounds until the exit event is set. Each pass handles at most one entry,
    ''' then restarts the scan of the queue.
    ''' </summary>
    Private Sub SoundThread()

        Const sPROC As String = "CVTAlertManager.SoundThread"

        Do

            Try

                ' Check for exit condition
                If moExitThreadEvent.WaitOne(10, True) Then Exit Do

                For Each oPendingSound As tAlertSound In mcolSoundQueue.Values
                    ' An entry with no plays left is removed. The loop is then left at once so the
                    ' enumerator is not advanced over a changed list.
                    If oPendingSound.nCountdown <= 0 Then
                        RemoveAlertSound(oPendingSound.nID)
                        Exit For
                    End If
                    ' Plays are spaced at least 5 seconds apart. Example: PlayTimes 3 plays at
                    ' about 0, 5 and 10 seconds, and the next pass removes the entry.
                    If Now.Subtract(oPendingSound.dLastPlay).TotalMilliseconds > 5000 Then
                        ' ".Wav" is appended here, so WAVPath is kept without the extension.
                        CAlertManager.PlayAlertSound(oPendingSound.sPath + ".Wav")
                        oPendingSound.nCountdown -= 1
                        oPendingSound.dLastPlay = Now
                        Exit For
                    End If
                Next

            Catch ex As Exception
                ' Errors are logged and the loop keeps running, so one bad sound does not stop
                ' later ones.
                modOTError.LogException(ex, True)

            End Try

        Loop

    End Sub

    ''' <summary>
    ''' Removes a queued sound under the write lock. An ID that is not queued is ignored.
    ''' </summary>
    Private Sub RemoveAlertSound(ByVal nID As Integer)

        moSoundLock.EnterWriteLock()
        Try
            If mcolSoundQueue.ContainsKey(nID) Then mcolSoundQueue.Remove(nID)
        Finally
            moSoundLock.ExitWriteLock()
        End Try

    End Sub

    ''' <summary>
    ''' Queues a sound under the write lock. If the alert already has a queued sound, the new one is
    ''' dropped and the remaining count is not reset.
    ''' </summary>
    Private Sub AddAlertSound(ByVal nID As Integer, ByVal oSound As tAlertSound)

        moSoundLock.EnterWriteLock()
        Try
            If Not mcolSoundQueue.ContainsKey(nID) Then mcolSoundQueue.Add(nID, oSound)
        Finally
            moSoundLock.ExitWriteLock()
        End Try

    End Sub

End Class
