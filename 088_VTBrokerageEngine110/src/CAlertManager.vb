' Manages price, trendline, signal, pattern and indicator alerts: it keeps them in memory,
' persists them through CAlertData and shows them in an alerts viewer form. Ticks arrive through
' NotifyTick, votes through NotifyVote and pattern results through NotifyPattern, and each leads
' to CheckAlert. CheckAlert decides whether an alert has expired or triggered, fires the
' notifications, and writes the updated alert back to the store and the viewer. Two shared lookups
' must stay consistent: one maps alert IDs to alert objects, the other maps symbol keys to lists
' of IDs. Only AddAlertToCache and RemoveAlertFromCache change both lookups together.
Imports System.Windows.Forms
Imports ZenveLor
Imports VelnoMex
Imports VTVBA110

''' <summary>
''' Acts as the alert manager for the host and registers itself as a listener for both data-engine
''' ticks and analysis votes and patterns. Events from the WithEvents viewer are routed back into
''' the same add, edit and remove paths used by the interface methods.
''' </summary>
Public Class CAlertManager
    Implements IAlertManager
    Implements IOTDataNotify
    Implements INSAnalyzeNotify
    Implements IDisposable

    ''' <summary>
    ''' Supplies real-time field values and last-bar information, and holds the per-symbol tick
    ''' subscriptions that the cache adds and removes.
    ''' </summary>
    Private moDataManager As IDataManager
    ''' <summary>
    ''' Analysis source of votes and patterns; Dispose unregisters from it.
    ''' </summary>
    Private moAnalyzeManager As IAnalyzeManager
    ''' <summary>
    ''' Host utility that provides the loaded periodicity/compression list, symbol lookup, chart
    ''' actions, the current mode and the IAlertNotify callback.
    ''' </summary>
    Private moOTUtility As IOTUtility
    ''' <summary>
    ''' Maps a SignalKey (symbol plus periodicity/compression) to the last signal processed for it,
    ''' stored as the signal enum's text joined with "_" to the time of day of the trade date.
    ''' NotifyVote uses it to skip repeated votes.
    ''' </summary>
    Private mcolSignalAlert As SortedList(Of String, String)

    ''' <summary>
    ''' Persistent alert store. Its AddAlert result decides whether a new alert also enters the
    ''' in-memory cache.
    ''' </summary>
    Private moAlertData As CAlertData
    ''' <summary>
    ''' Maps a CollectionKey built from symbol, country, exchange and symbol type to an ArrayList of
    ''' alert IDs. ProcessAlerts uses it to find the alerts that belong to one symbol.
    ''' </summary>
    Private mcolAlertTracker As SortedList
    ''' <summary>
    ''' Maps alert ID to IAlert and is the single in-memory copy of each alert. Edits made through
    ''' dialogs change these objects in place.
    ''' </summary>
    Private mcolAlerts As SortedList
    ''' <summary>
    ''' Viewer form. Its OnAddAlert, OnEditAlert, OnDeleteAlert and OnReplaceChart events are
    ''' handled in the AlertsViewer Events region.
    ''' </summary>
    Private WithEvents moAlertsViewer As frmAlertsViewer


    ''' <summary>
    ''' Unsubscribes from both notification sources before the viewer and the store are torn down,
    ''' so that no tick or vote handler runs against a shut-down viewer or a disposed store.
    ''' </summary>
    Private Sub IDisposable_Dispose() Implements IDisposable.Dispose
        moDataManager.RemoveNotify(Me)

        moAnalyzeManager.UnNotify(Me)

        ' Shuts the viewer down before the store is disposed.
        moAlertsViewer.Shutdown()

        moAlertData.Dispose()

        ' Clears the references so that later calls cannot reach the released collaborators.
        moDataManager = Nothing
        moAnalyzeManager = Nothing
        moAlertsViewer = Nothing
        moAlertData = Nothing
        moOTUtility = Nothing

        GC.SuppressFinalize(Me)
    End Sub

    Private Function IAlertManager_AddGroupAlert(ByVal sGroup As String, ByRef asSymbol() As String, ByRef asCountry() As String, ByRef asExchange() As String, ByRef anSymbolType() As enuSymbolType, ByRef nAlertID As Integer) As Boolean Implements IAlertManager.AddGroupAlert

    End Function


    ''' <summary>
    ''' Opens the edit dialog preset for a price alert at fPrice and stores the result. It returns
    ''' False without showing the dialog when no periodicity/compression is loaded, or when an equal
    ''' active price alert already exists. Otherwise it returns whether the user pressed OK.
    ''' nAlertID is set only when the store also accepted the alert.
    ''' </summary>
    Private Function AddRegularAlert(ByVal oSymbol As INSSymbol, ByVal fPrice As Single, ByVal bChart As Boolean, ByRef nAlertID As Integer) As Boolean Implements IAlertManager.AddRegularAlert
        Dim nPeriodicityPCs() As enuPeriodicity
        Dim nCompressions() As Short
        Dim lPCCount As Long
        Dim bAlertExists As Boolean

        ' LoadedPCs fills the two parallel arrays that the dialog offers as choices. A count of
        ' zero means there is nothing to offer, so the method stops at once.
        lPCCount = moOTUtility.LoadedPCs(nPeriodicityPCs, nCompressions)
        If lPCCount = 0 Then Return False

        ' The duplicate check needs a symbol to compare against. The viewer's Add button passes
        ' Nothing, which skips the check and opens a blank dialog.
        If Not oSymbol Is Nothing Then
            For nIdx As Integer = 0 To mcolAlerts.Count - 1
                Dim oTemp As IAlert
                oTemp = mcolAlerts.GetByIndex(nIdx)

                ' True only for alerts whose RTField is neither a new-pattern nor a new-signal
                ' type. Only such alerts can count as price duplicates.
                bAlertExists = CBool( _
                    CBool(oTemp.RTField <> IAlertManager.enuAlertType.ALERT_NewPattern) AndAlso _
                    CBool(oTemp.RTField <> IAlertManager.enuAlertType.ALERT_NewPattern) AndAlso _
                    CBool(oTemp.RTField <> IAlertManager.enuAlertType.ALERT_NewPattern) AndAlso _
                    CBool(oTemp.RTField <> IAlertManager.enuAlertType.ALERT_NewSignal) AndAlso _
                    CBool(oTemp.RTField <> IAlertManager.enuAlertType.ALERT_NewSignal) AndAlso _
                    CBool(oTemp.RTField <> IAlertManager.enuAlertType.ALERT_NewSignal))

                ' Symbol identity is compared field by field with case-insensitive text
                ' comparison. SymbolType is compared exactly.
                If StrComp(oTemp.Symbol, oSymbol.Symbol, vbTextCompare) = 0 AndAlso _
                    StrComp(oTemp.Country, oSymbol.Country, vbTextCompare) = 0 AndAlso _
                    StrComp(oTemp.Exchange, oSymbol.Exchange, vbTextCompare) = 0 AndAlso _
                    oTemp.SymbolType = oSymbol.SymbolType Then
                    If bAlertExists Then
                        ' fPrice goes through its text form before the comparison. An existing
                        ' active alert with the same limit makes this call return False with no
                        ' dialog.
                        If oTemp.Limit = CSng(Format(fPrice)) AndAlso _
                            oTemp.Status = IAlertManager.enuAlertStatus.Alert_Active Then

                            Return False
                        End If
                    End If
                End If
            Next nIdx
        End If

        Dim oNewAlert As IAlert = New CVTAlert
        Dim dlgEditAlert As frmEditAlert
        Dim eResult As DialogResult
        Dim bResult As Boolean
        Dim sSymbol As String

        dlgEditAlert = New frmEditAlert

        ' With no symbol given, the dialog opens with an empty symbol for the user to fill in.
        If Not oSymbol Is Nothing Then
            sSymbol = oSymbol.Symbol
        Else
            sSymbol = ""
        End If

        ' Initialize must run before InitRegularAlert, because it supplies the symbol and the
        ' periodicity/compression choices that the regular-alert setup builds on.
        dlgEditAlert.Initialize(sSymbol, "", nPeriodicityPCs, nCompressions, moOTUtility)
        dlgEditAlert.InitRegularAlert(sSymbol, fPrice)

        eResult = dlgEditAlert.ShowDialog

        ' The return value reflects only the dialog result. An OK whose store insert fails still
        ' returns True while nAlertID stays unchanged.
        bResult = (eResult = Windows.Forms.DialogResult.OK)

        If bResult Then
            dlgEditAlert.GetValues(oNewAlert)

            ' The alert is cached and shown only when the store accepts it, so cache and store
            ' never hold an alert the other lacks from this path.
            If moAlertData.AddAlert(oNewAlert) Then
                AddAlertToCache(oNewAlert)

                nAlertID = oNewAlert.AlertID
            End If
        End If

        dlgEditAlert.Dispose()

        Return bResult
    End Function

    ''' <summary>
    ''' Adds a trendline alert for a chart line through (dX1,fY1) and (dX2,fY2). If an identical
    ''' active one exists, its ID and RTField are returned with no dialog. Otherwise the dialog is
    ''' preset with the line and with the side of the line the current value lies on. oSymbol must
    ''' not be Nothing, because its members are read unconditionally.
    ''' </summary>
    Private Sub IAlertManager_AddTrendlineAlert(ByVal oSymbol As INSSymbol, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal dCreateDate As Date, ByVal dX1 As Date, ByVal fY1 As Single, ByVal dX2 As Date, ByVal fY2 As Single, ByRef nAlertID As Integer, ByRef nRTField As IAlertManager.enuAlertType) Implements IAlertManager.AddTrendlineAlert
        Dim nPeriodicityPCs() As enuPeriodicity
        Dim nCompressions() As Short
        Dim lPCCount As Long

        ' Nothing can be created without loaded periodicity/compression choices, so the ByRef
        ' results are left untouched.
        lPCCount = moOTUtility.LoadedPCs(nPeriodicityPCs, nCompressions)
        If lPCCount = 0 Then Return

        For nIdx As Integer = 0 To mcolAlerts.Count - 1
            Dim oTemp As IAlert
            oTemp = mcolAlerts.GetByIndex(nIdx)

            ' Unlike AddRegularAlert, this uses = on the strings, so case handling follows the
            ' module's Option Compare setting. Every endpoint coordinate and the
            ' periodicity/compression must match exactly.
            If oTemp.Symbol = oSymbol.Symbol AndAlso _
                oTemp.SymbolType = oSymbol.SymbolType AndAlso _
                oTemp.Country = oSymbol.Country AndAlso _
                oTemp.Exchange = oSymbol.Exchange AndAlso _
                oTemp.Periodicity = nPeriodicity AndAlso _
                oTemp.Compression = nCompression AndAlso _
                oTemp.TrendlineDate1 = dX1 AndAlso _
                oTemp.TrendlineDate2 = dX2 AndAlso _
                oTemp.TrendlinePrice1 = fY1 AndAlso _
                oTemp.TrendlinePrice2 = fY2 AndAlso _
                oTemp.Status = IAlertManager.enuAlertStatus.Alert_Active Then

                ' Returning the existing alert's ID lets the chart attach to it instead of
                ' creating a second alert for the same line.
                nAlertID = oTemp.AlertID
                nRTField = oTemp.RTField
                Return
            End If
        Next nIdx

        Dim oNewAlert As IAlert
        Dim dlgEditAlert As frmEditAlert
        Dim eResult As DialogResult
        Dim bAboveTrendline As Boolean

        oNewAlert = New CVTAlert
        dlgEditAlert = New frmEditAlert

        ' The boolean result is not checked. When the calculation cannot run, bAboveTrendline
        ' keeps its default False and the dialog is preset that way.
        CalculateTrendlineDirection(oSymbol, nPeriodicity, nCompression, dCreateDate, dX1, fY1, dX2, fY2, bAboveTrendline)

        dlgEditAlert.Initialize(oSymbol.Symbol, "", nPeriodicityPCs, nCompressions, moOTUtility)
        dlgEditAlert.InitTrendlineAlert(oSymbol.Symbol, nPeriodicity, nCompression, dCreateDate, dX1, fY1, dX2, fY2, bAboveTrendline)
        eResult = dlgEditAlert.ShowDialog

        ' nAlertID and nRTField are written only when the dialog returns OK and the store accepts
        ' the alert.
        If eResult = Windows.Forms.DialogResult.OK Then
            dlgEditAlert.GetValues(oNewAlert)

            If moAlertData.AddAlert(oNewAlert) Then
                AddAlertToCache(oNewAlert)

                nAlertID = oNewAlert.AlertID
                nRTField = oNewAlert.RTField
            End If
        End If

        dlgEditAlert.Dispose()
    End Sub

    ''' <summary>
    ''' Decides on which side of the trendline the latest value lies, at dCreateDate. It makes sure
    ''' the symbol's data object exists first, reads the last-bar information and projects the line
    ''' through CalcTrendlineLimit. bPriceAbove becomes True when the projected line value is
    ''' greater than dNow.
    ''' </summary>
    Private Function CalculateTrendlineDirection(oSymbol As INSSymbol, nPeriodicity As enuPeriodicity, nCompression As Short, dCreateDate As Date, dX1 As Date, fY1 As Single, dX2 As Date, fY2 As Single, ByRef bPriceAbove As Boolean) As Boolean
        Dim oData As IOTRTData
        Dim oDP As COTDPBase
        Dim dLastTradeDate As Date
        Dim dNow As Double
        Dim fTrendlineLimit As Single
        Dim nMaxBars As Integer

        ' The data object is obtained on demand so that a chart-created alert still has data for
        ' the projection.
        If moDataManager.ContainsDataObject(oSymbol.Symbol, oSymbol.Country, oSymbol.Exchange, oSymbol.SymbolType) = False Then
            moDataManager.ObtainDataObject(oSymbol.Symbol, oSymbol.Country, oSymbol.Exchange, oSymbol.SymbolType)
        End If

        oData = moDataManager.GetDataObject(oSymbol.Symbol, oSymbol.Country, oSymbol.Exchange, oSymbol.SymbolType)

        ' Returns False when the data object or the requested periodicity/compression is
        ' unavailable, leaving bPriceAbove as the caller passed it.
        If oData Is Nothing Then Return False

        oDP = CType(oData.DP(nPeriodicity, nCompression), COTDPBase)
        If oDP Is Nothing Then Return False

        ' Fills nMaxBars, dLastTradeDate and dNow by reference. Only dNow is used below.
        moDataManager.GetLastBarInfo(oDP, False, nMaxBars, dLastTradeDate, dNow)

        If CalcTrendlineLimit(oData, nPeriodicity, nCompression, dCreateDate, dX1, fY1, dX2, fY2, fTrendlineLimit) Then
            ' A non-positive dNow gives no usable value, so the direction is left unchanged while
            ' the method still reports success. Example: a line projected at 25.0 with dNow 24.5
            ' sets bPriceAbove to True.
            If dNow > 0 Then bPriceAbove = CBool(fTrendlineLimit > dNow)

            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Edits a cached alert in place through the dialog. On OK it persists the change, refreshes
    ''' the viewer row, recompiles the alert and returns its possibly changed RTField. It does
    ''' nothing when no periodicity/compression is loaded or the ID is not cached.
    ''' </summary>
    Private Sub EditAlert(ByVal nAlertID As Integer, ByRef nRTField As IAlertManager.enuAlertType, ByVal oSymbol As INSSymbol) Implements IAlertManager.EditAlert
        Dim nPeriodicityPCs() As enuPeriodicity
        Dim nCompressions() As Short
        Dim lPCCount As Long

        lPCCount = moOTUtility.LoadedPCs(nPeriodicityPCs, nCompressions)
        If lPCCount = 0 Then Return

        ' Only cached alerts can be edited. The store is never read here.
        If Not mcolAlerts.Contains(nAlertID) Then Return

        Dim oAlert As IAlert
        Dim dlgEditAlert As frmEditAlert
        Dim eResult As DialogResult

        oAlert = mcolAlerts.Item(nAlertID)
        dlgEditAlert = New frmEditAlert
        dlgEditAlert.Initialize(oAlert.Symbol, "", nPeriodicityPCs, nCompressions, moOTUtility)
        dlgEditAlert.InitData(oAlert)
        eResult = dlgEditAlert.ShowDialog

        If eResult = Windows.Forms.DialogResult.OK Then
            ' GetValues writes straight into the cached object, so the store and the viewer are
            ' updated from that same instance.
            dlgEditAlert.GetValues(oAlert)
            moAlertData.UpdateAlert(oAlert)
            moAlertsViewer.UpdateAlert(oAlert)
            oAlert.Compile()

            nRTField = oAlert.RTField
        End If

        dlgEditAlert.Dispose()
    End Sub

    ''' <summary>
    ''' Moves an existing alert after its chart object was dragged. Trendline alerts take both
    ''' endpoints; any other alert takes only fY1 as its new limit, and the date arguments and fY2
    ''' are ignored. Unknown IDs are ignored.
    ''' </summary>
    Private Sub IAlertManager_UpdateAlert(ByVal nAlertID As Integer, ByVal dX1 As Date, ByVal fY1 As Single, ByVal dX2 As Date, ByVal fY2 As Single) Implements IAlertManager.UpdateAlert
        If Not mcolAlerts.Contains(nAlertID) Then Return

        Dim oAlert As IAlert

        oAlert = mcolAlerts(nAlertID)

        If Not oAlert Is Nothing Then
            If oAlert.Trendline Then
                oAlert.TrendlineDate1 = dX1
                oAlert.TrendlineDate2 = dX2
                oAlert.TrendlinePrice1 = fY1
                oAlert.TrendlinePrice2 = fY2
            Else
                oAlert.Limit = fY1
            End If
            ' Persists first, then refreshes the viewer row from the same object.
            moAlertData.UpdateAlert(oAlert)
            moAlertsViewer.UpdateAlert(oAlert)
        End If
    End Sub

    ''' <summary>
    ''' Deletes an alert. A trendline alert first has its chart-side alert removed through the host
    ''' utility, with bRemoveChart controlling the chart object. The cache entry and the symbol
    ''' subscription go next, and the store delete always runs last, even for an ID that was not
    ''' cached.
    ''' </summary>
    Private Sub RemoveAlert(ByVal nAlertID As Integer, ByVal bRemoveChart As Boolean) Implements IAlertManager.RemoveAlert
        If mcolAlerts.Contains(nAlertID) Then
            Dim oAlert As IAlert
            oAlert = mcolAlerts.Item(nAlertID)

            ' The trendline fields are read before RemoveAlertFromCache drops the cached object.
            If oAlert.Trendline Then
                moOTUtility.RemoveTrendlineAlert(oAlert.Symbol, oAlert.Country, oAlert.Exchange, oAlert.SymbolType, oAlert.AlertID, bRemoveChart)
            End If

            RemoveAlertFromCache(nAlertID)
        End If

        moAlertData.RemoveAlert(nAlertID)
    End Sub

    ''' <summary>
    ''' Restores and raises the viewer. The call is ignored when no viewer exists.
    ''' </summary>
    Private Sub IAlertManager_ViewAlerts() Implements IAlertManager.ViewAlerts
        If moAlertsViewer Is Nothing Then Return

        ' The window state is reset before Show so that a minimized viewer comes back at normal
        ' size.
        moAlertsViewer.WindowState = FormWindowState.Normal
        moAlertsViewer.Show()
        moAlertsViewer.BringToFront()
    End Sub

    Private Sub IAlertManager_HideAlerts() Implements IAlertManager.HideAlerts
        If moAlertsViewer Is Nothing Then Return

        moAlertsViewer.Hide()
    End Sub

    ''' <summary>
    ''' Imports alerts from the [Alerts] table of a portfolio database opened through DAO. Each row
    ''' becomes a CVTAlert, is added to the store and the cache, and for trendline rows brings along
    ''' the matching GraphicalObjects from sOTDBPath. Rows whose symbol cannot be resolved are
    ''' dropped.
    ''' </summary>
    Private Sub IAlertManager_ImportAlerts(ByVal sPortfolioDBPath As String, ByVal sOTDBPath As String) Implements IAlertManager.ImportAlerts
        Dim dbPortfolio As dao.Database
        Dim rsPortfolio As dao.Recordset
        Dim sSQL As String
        Dim oAlert As IAlert
        Dim oSymbol As INSSymbol

        ' The database is opened outside the Try, so an open failure propagates without reaching
        ' the Finally that closes it.
        dbPortfolio = goDBEngine().OpenDatabase(sPortfolioDBPath)

        Try
        sSQL = "Select * From [Alerts]"
        ' A forward-only recordset is enough, because each row is read once in order.
        rsPortfolio = dbPortfolio.OpenRecordset(sSQL, dao.RecordsetTypeEnum.dbOpenForwardOnly)

        Do While rsPortfolio.EOF = False
            oAlert = New CVTAlert
            oAlert.Symbol = CStr(ScreenForNull(rsPortfolio.Fields("Symbol").Value, ""))
            ' The symbol is resolved with an empty country. oSymbol decides whether the row is
            ' kept and which country, exchange and type it receives.
            moOTUtility.GetSymbolInfo(oAlert.Symbol, "", oSymbol)

            ' The all-symbols marker is always kept and gets CAlertUtil's default country,
            ' exchange and type, so it shares the key that ProcessAlerts uses for
            ' symbol-independent alerts.
            If StrComp(oAlert.Symbol, CAlertUtil.AllSymbols, vbTextCompare) = 0 Or Not oSymbol Is Nothing Then
                If StrComp(oAlert.Symbol, CAlertUtil.AllSymbols, vbTextCompare) = 0 Then
                    oAlert.Country = CAlertUtil.DefaultCountry
                    oAlert.Exchange = CAlertUtil.DefaultExchange
                    oAlert.SymbolType = CAlertUtil.DefaultSymbolType
                Else
                    oAlert.Country = oSymbol.Country
                    oAlert.Exchange = oSymbol.Exchange
                    oAlert.SymbolType = oSymbol.SymbolType
                End If

                ' ScreenForNull replaces database nulls with the given default before each
                ' conversion, so a missing value becomes False, 0, an empty string, daily
                ' periodicity or the fixed default date instead of failing the cast.
                oAlert.DirectionBelow = CBool(ScreenForNull(rsPortfolio.Fields("Direction_Below").Value, False))
                oAlert.RTField = CType(ScreenForNull(rsPortfolio.Fields("RTField").Value, 0), IAlertManager.enuAlertType)
                oAlert.Status = CType(ScreenForNull(rsPortfolio.Fields("Status").Value, 0), IAlertManager.enuAlertStatus)
                oAlert.GTC = CBool(ScreenForNull(rsPortfolio.Fields("GTC").Value, False))

                oAlert.DateCreated = CDate(ScreenForNull(rsPortfolio.Fields("DateCreated").Value, #1/1/1970#))
                oAlert.AlertType = CInt(ScreenForNull(rsPortfolio.Fields("AlertType").Value, 0))
                oAlert.WAVPath = CStr(ScreenForNull(rsPortfolio.Fields("WAV Path").Value, ""))

                oAlert.DateHit = CDate(ScreenForNull(rsPortfolio.Fields("DateHit").Value, #1/1/1970#))
                oAlert.RTValueHit = CSng(ScreenForNull(rsPortfolio.Fields("RTValueHit").Value, 0.0F))

                oAlert.Periodicity = CType(ScreenForNull(rsPortfolio.Fields("Periodicity").Value, enuPeriodicity.enuPeriodDaily), enuPeriodicity)
                oAlert.Compression = CShort(ScreenForNull(rsPortfolio.Fields("Compression").Value, CShort(0)))

                oAlert.Trendline = CBool(ScreenForNull(rsPortfolio.Fields("Trendline").Value, False))

                oAlert.TrendlineDate1 = CDate(ScreenForNull(rsPortfolio.Fields("TrendlineDate1").Value, #1/1/1970#))
                oAlert.TrendlineDate2 = CDate(ScreenForNull(rsPortfolio.Fields("TrendlineDate2").Value, #1/1/1970#))
                oAlert.TrendlinePrice1 = CSng(ScreenForNull(rsPortfolio.Fields("TrendlinePrice1").Value, 0.0F))
                oAlert.TrendlinePrice2 = CSng(ScreenForNull(rsPortfolio.Fields("TrendlinePrice2").Value, 0.0F))

                ' The store result is not checked, so the row is cached and shown even if the
                ' store rejects it.
                moAlertData.AddAlert(oAlert)
                AddAlertToCache(oAlert)

                ' Only trendline alerts need their chart lines, because the host's trendline alert
                ' is tied to a graphical object for that symbol.
                If oAlert.Trendline Then
                    ImportGOs(sOTDBPath, oAlert.Symbol, oAlert.Country, oAlert.Exchange, oAlert.SymbolType)
                End If
            Else
                oAlert = Nothing
            End If

            rsPortfolio.MoveNext()
        Loop

        Finally
            ' rsPortfolio can still be Nothing here if OpenRecordset failed, hence the guard. The
            ' database is closed on every path that entered the Try.
            If Not rsPortfolio Is Nothing Then rsPortfolio.Close()
            dbPortfolio.Close()
        End Try
        rsPortfolio = Nothing
        dbPortfolio = Nothing
    End Sub

    ''' <summary>
    ''' Replaces one symbol's GraphicalObjects rows in the application's OT.otd with those from the
    ''' database at sDBPath. It runs as two separate connection sessions on the same CADOConnection
    ''' object.
    ''' </summary>
    Private Sub ImportGOs(ByVal sDBPath As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType)
        Dim oConn As CADOConnection
        Dim sSQL As String

        'Remove this symbols' GO's from the OT's OTD
        oConn = New CADOConnection
        oConn.Open("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & AppPath & "\OT.otd")
        ' Deleting first keeps the later insert from duplicating rows that already exist in
        ' OT.otd. Text values go through SQLFixup before they are placed between quotes; the
        ' symbol type is appended as its number.
        sSQL = "Delete From [GraphicalObjects] Where [Symbol] = '" & SQLFixup(sSymbol) & "' AND " & _
                    "      [Country] = '" & SQLFixup(sCountry) & "' AND " & _
                    "      [Exchange] = '" & SQLFixup(sExchange) & "' AND " & _
                    "      [SymbolType] = " & nSymbolType
        ' The connection is closed whether or not the statement succeeds, so the object can be
        ' reopened for the second step.
        Try
            oConn.ExecuteNonQuery(sSQL)
        Finally
            oConn.Close()
        End Try

        'Import the relevant GO's from the 'alert' OTD file
        oConn.Open("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & sDBPath)
        ' The connection here is opened on the source file. The IN clause makes the INSERT target
        ' the external OT.otd, so a single statement copies all matching rows across.
        sSQL = "Insert Into [GraphicalObjects] In '" & AppPath & "\OT.otd' " & _
                "Select [GraphicalObjects].* " & _
                "From [GraphicalObjects] " & _
                "Where [Symbol] = '" & SQLFixup(sSymbol) & "' AND " & _
                "      [Country] = '" & SQLFixup(sCountry) & "' AND " & _
                "      [Exchange] = '" & SQLFixup(sExchange) & "' AND " & _
                "      [SymbolType] = " & nSymbolType
        Try
            oConn.ExecuteNonQuery(sSQL)
        Finally
            oConn.Close()
        End Try

        oConn = Nothing
    End Sub

    Public Function AddTrendlineAlertEx(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal dCreationDate As Date, ByVal dX1 As Date, ByVal fY1 As Single, ByVal dX2 As Date, ByVal fY2 As Single, ByVal nNumBands As Short, ByRef nAlertBand As Short, ByRef bPriceAbove As Boolean) As Integer Implements IAlertManager.AddTrendlineAlertEx
        Dim sError As String

        sError = String.Empty

        Try
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                     "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)
        End Try
    End Function

    Public Sub EditTrendlineAlert(ByVal nAlertID As Integer, ByVal dX1 As Date, ByVal fY1 As Single, ByVal dX2 As Date, ByVal fY2 As Single, ByVal nNumBands As Short, ByRef nAlertBand As Short, ByVal bAutoPriceCalc As Boolean, ByRef bPriceAbove As Boolean) Implements IAlertManager.EditTrendlineAlert
        Dim sError As String

        sError = String.Empty

        Try
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                     "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)
        End Try
    End Sub

#Region " IOTDataNotify "
    ''' <summary>
    ''' Name under which the data manager identifies this listener.
    ''' </summary>
    Private ReadOnly Property Name() As String Implements IOTDataNotify.Name
        Get
            Return "AlertManager"
        End Get
    End Property

    ''' <summary>
    ''' Tells the data manager that this listener is not a chart.
    ''' </summary>
    Private ReadOnly Property IsChart() As Boolean Implements IOTDataNotify.IsChart
        Get
            Return False
        End Get
    End Property

    Private Sub NotifyBars(ByVal oRTData As IOTRTData, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nNumBars As Integer) Implements IOTDataNotify.NotifyBars

    End Sub

    Private Sub NotifyChange(ByVal oRTData As IOTRTData, ByVal nMessage As enuDataChangedType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) Implements IOTDataNotify.NotifyChange

    End Sub

    ''' <summary>
    ''' Checks every active alert of the ticking symbol against real-time values. This happens only
    ''' in REAL_MODE; ticks in other modes are ignored.
    ''' </summary>
    Private Sub NotifyTick(ByVal oRTData As IOTRTData, ByVal bTrade As Boolean, ByVal bLastTick As Boolean) Implements IOTDataNotify.NotifyTick
        If moOTUtility.Mode <> enuMode.REAL_MODE Then Return

        ' The signal arguments are neutral, so only value alerts such as price or trendline alerts
        ' can trigger from a tick.
        ProcessAlerts(oRTData, True, False, 0, 0, enuSignals.enuSignalsNone, "")
    End Sub
#End Region

#Region " INSAnalyzeNotify "
    ''' <summary>
    ''' Name under which the analyze manager identifies this listener.
    ''' </summary>
    Private ReadOnly Property Name1() As String Implements INSAnalyzeNotify.Name
        Get
            Return "AlertManager"
        End Get
    End Property

    ''' <summary>
    ''' Handles an analysis vote. In REAL_MODE or LAB_MODE a vote whose signal and trade-period time
    ''' differ from the last one recorded for this symbol and periodicity/compression is treated as
    ''' a new signal. It is checked against the symbol's own alerts and the all-symbols alerts, and
    ''' the pair is then recorded. Daily or longer periods also trigger a non-real-time value check.
    ''' </summary>
    Private Sub NotifyVote(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sProfile As String, ByVal sStrategy As String, ByVal nCurrentSignal As Integer, ByVal nCurrentAdv As Short, ByVal nPreviousSignal As Integer, ByVal nPreviousAdv As Short, ByVal nCurrentSignalUnMasked As Integer, ByVal nPreviousSignalUnMasked As Integer, ByVal nCurrentSignalEnum As enuSignals, ByVal nPrevSignalEnum As enuSignals) Implements INSAnalyzeNotify.NotifyVote
        Dim uPeriod As CPeriod
        Dim bNewSignal As Boolean
        Dim oData As IOTRTData = Nothing
        Dim nBaseTP As INSTradePeriodPC
        Dim dSigDate As Date
        Dim sSignalKey As String
        Dim sSigAlertPairString As String

        bNewSignal = True

        ' And evaluates both sides. The handler leaves early unless the mode is real or lab.
        If moOTUtility.Mode <> enuMode.REAL_MODE And moOTUtility.Mode <> enuMode.LAB_MODE Then Return

        ' The trade-period reference used to stamp the signal depends on the period. An invalid
        ' base uses a one-minute base, a calculated time-based period uses its own base as both
        ' source and base, and anything else uses the requested period on its base.
        uPeriod = CProfile.GetPeriod(nPeriodicity, nCompression)
        If uPeriod.BasePeriodicity = enuPeriodicity.enuPeriodInvalid Then
            nBaseTP = goTradePeriodMgr.GetReferenceEx(sSymbol, sCountry, sExchange, nPeriodicity, nCompression, enuPeriodicity.enuPeriodMinutes, 1, enuNSTimeZone.enuTZSystem, 0, enuPeriodicity.enuPeriodInvalid, False, Nothing)
        ElseIf uPeriod.TimeBased AndAlso uPeriod.Calculated Then
            nBaseTP = goTradePeriodMgr.GetReferenceEx(sSymbol, sCountry, sExchange, uPeriod.BasePeriodicity, uPeriod.BaseCompression, uPeriod.BasePeriodicity, uPeriod.BaseCompression, enuNSTimeZone.enuTZSystem, 0, enuPeriodicity.enuPeriodInvalid, False, Nothing)
        Else
            nBaseTP = goTradePeriodMgr.GetReferenceEx(sSymbol, sCountry, sExchange, nPeriodicity, nCompression, uPeriod.BasePeriodicity, uPeriod.BaseCompression, enuNSTimeZone.enuTZSystem, 0, enuPeriodicity.enuPeriodInvalid, False, Nothing)
        End If

        ' Stamps the vote with the current trade date of that period. Repeated votes inside one
        ' period therefore give the same time of day and are not treated as new.
        dSigDate = nBaseTP.MakeTradeDate(Now)

        sSignalKey = CAlertUtil.SignalKey(sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression)

        ' The first vote for a key is always new. Later votes are new only when the "signal_time"
        ' text differs, for example when the signal changes or a new period starts.
        If mcolSignalAlert.ContainsKey(sSignalKey) Then
            sSigAlertPairString = CStr(nCurrentSignalEnum) & "_" & dSigDate.TimeOfDay.ToString
            bNewSignal = CBool(mcolSignalAlert.Item(sSignalKey) <> sSigAlertPairString)
        End If

        ' The data object is only looked up, never created. A symbol without data gets no
        ' symbol-specific check.
        If moDataManager.ContainsDataObject(sSymbol, sCountry, sExchange, nSymbolType) Then
            oData = moDataManager.GetDataObject(sSymbol, sCountry, sExchange, nSymbolType)
        End If

        If bNewSignal Then

            If Not oData Is Nothing Then
                ' First the alerts registered under this symbol's own key are checked with
                ' real-time values.
                ProcessAlerts(oData, True, True, nPeriodicity, nCompression, nCurrentSignalEnum, sSymbol)
            End If

            ' Passing Nothing makes ProcessAlerts use the all-symbols key, so symbol-independent
            ' signal alerts also see this vote. sSymbol travels along so a fired clone records
            ' which symbol signalled.
            ProcessAlerts(Nothing, False, True, nPeriodicity, nCompression, nCurrentSignalEnum, sSymbol)
            ' The record is written after processing, so the same vote counts as new for both
            ' checks above.
            If Not mcolSignalAlert.ContainsKey(sSignalKey) Then
                mcolSignalAlert.Add(sSignalKey, CStr(nCurrentSignalEnum) & "_" & dSigDate.TimeOfDay.ToString)
            Else
                mcolSignalAlert.Item(sSignalKey) = CStr(nCurrentSignalEnum) & "_" & dSigDate.TimeOfDay.ToString
            End If

        End If

        ' This depends on the enum ordering: only daily and longer periodicities reach this check.
        ' When oData is Nothing, ProcessAlerts returns at once, because no new signal is passed.
        If nPeriodicity >= enuPeriodicity.enuPeriodDaily Then
            ProcessAlerts(oData, False, False, 0, 0, enuSignals.enuSignalsNone, "")
        End If

    End Sub

    ''' <summary>
    ''' Checks pattern alerts against new pattern results for one symbol. It borrows a data
    ''' reference from goIDataServer and always frees it, even if processing throws.
    ''' </summary>
    Private Sub NotifyPattern(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sProfile As String, ByRef atPatternInfo() As TypePatternInfo) Implements INSAnalyzeNotify.NotifyPattern
        Dim oData As IOTRTData = Nothing
        Dim tSymbolInfo As tSymbol

        ' With no data reference the check is logged and skipped.
        oData = goIDataServer.GetDataReference(sSymbol, sCountry, sExchange, nSymbolType, Nothing, Nothing)

        If oData Is Nothing Then
            Log("AlertManager - check pattern alerts: {0};{1};{2};{3} - data object not found.", sSymbol, sCountry, sExchange, nSymbolType)
            Return
        End If

        Try
            tSymbolInfo.sSymbol = sSymbol
            tSymbolInfo.sCountry = sCountry
            tSymbolInfo.sExchange = sExchange
            tSymbolInfo.nSymbolType = nSymbolType

            ProcessAlertsForPatterns(oData, tSymbolInfo, atPatternInfo, nPeriodicity, nCompression)
        Finally
            ' Each successful GetDataReference is matched by exactly one FreeDataReference.
            goIDataServer.FreeDataReference(oData, Nothing, Nothing)
        End Try
    End Sub

    Private Sub NotifyThrottle() Implements INSAnalyzeNotify.NotifyThrottle

    End Sub
#End Region

#Region " AlertsViewer Events "

    ''' <summary>
    ''' Opens the chart the viewer asks for. An invalid periodicity is replaced by the host's
    ''' current periodicity/compression before the chart is replaced.
    ''' </summary>
    Private Sub moOrderNotifyMgr_OnReplaceChart(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) Handles moAlertsViewer.OnReplaceChart
        Dim sError As String

        sError = String.Empty

        Try
            ' GetCurrentPC fills both values by reference, so the compression passed in is
            ' replaced as well.
            If nPeriodicity = enuPeriodicity.enuPeriodInvalid Then moOTUtility.GetCurrentPC(nPeriodicity, nCompression)
            moOTUtility.ReplaceChart(sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression, False)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                     "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, True)
        End Try
    End Sub

    ''' <summary>
    ''' The viewer's Add button opens a blank price-alert dialog with no symbol and price 0. The new
    ''' ID is not used further here.
    ''' </summary>
    Private Sub moAlertsViewer_OnAddAlert() Handles moAlertsViewer.OnAddAlert
        Dim sError As String
        Dim nNewAlertID As Integer

        sError = String.Empty

        Try
            AddRegularAlert(Nothing, 0, False, nNewAlertID)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                     "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, True)
        End Try
    End Sub

    ''' <summary>
    ''' Resolves the alert's symbol through the host and then runs the normal edit path. The
    ''' returned RTField is discarded here.
    ''' </summary>
    Private Sub moAlertsViewer_OnEditAlert(ByVal nAlertID As Integer) Handles moAlertsViewer.OnEditAlert
        Dim sError As String
        Dim eRTField As IAlertManager.enuAlertType
        Dim oAlert As IAlert
        Dim oSymbol As INSSymbol

        sError = String.Empty

        Try
            If mcolAlerts.Contains(nAlertID) Then
                oAlert = CType(mcolAlerts.Item(nAlertID), IAlert)
                moOTUtility.GetSymbolInfo(oAlert.Symbol, oAlert.Country, oSymbol)
                EditAlert(nAlertID, eRTField, oSymbol)
            End If
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                     "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, True)
        End Try
    End Sub

    ''' <summary>
    ''' A delete from the viewer also removes the chart object of a trendline alert.
    ''' </summary>
    Private Sub moAlertsViewer_OnDeleteAlert(ByVal nAlertID As Integer) Handles moAlertsViewer.OnDeleteAlert
        Dim sError As String

        sError = String.Empty

        Try
            RemoveAlert(nAlertID, True)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                     "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, True)
        End Try
    End Sub
#End Region

#Region " Alert processors "
    ''' <summary>
    ''' Recompiles every cached alert, then asks the IDE to refresh the alert delegates. The cast
    ''' requires every cached alert to be a CVTAlert.
    ''' </summary>
    Private Sub Compile()
        Dim oAlert As CVTAlert

        For Each oAlert In mcolAlerts.Values
            oAlert.Compile()
        Next

        ' Runs once, after all alerts have been compiled.
        goIDE.UpdateDelegates(enuVBACompileProject.enuCompileAlerts)
    End Sub

    ''' <summary>
    ''' Finds the alerts registered for the data object's symbol, or for the all-symbols key when
    ''' oData is Nothing, and passes each active one to CheckAlert with the event's parameters.
    ''' </summary>
    Private Sub ProcessAlerts(ByVal oData As IOTRTData, ByVal bRealTime As Boolean, ByVal bNewSignal As Boolean, ByVal nSignalPeriodicity As enuPeriodicity, ByVal nSignalCompression As Short, ByVal nSignal As enuSignals, ByVal sNewSignalSymbol As String)
        Dim colAlerts As ArrayList
        Dim lIdx As Integer
        Dim nAlertID As Integer
        Dim oAlert As IAlert
        Dim sKey As String

        ' Without data only a new-signal pass has any meaning, because value alerts need a data
        ' object to read from.
        If oData Is Nothing And Not bNewSignal Then Return

        ' Both key forms come from CAlertUtil.CollectionKey, the same function AddAlertToCache
        ' uses, so lookups match the keys stored in the cache.
        If Not oData Is Nothing Then
            sKey = CAlertUtil.CollectionKey(oData.Symbol, oData.Country, oData.Exchange, oData.SymbolType)
        Else
            sKey = CAlertUtil.CollectionKey(CAlertUtil.AllSymbols, CAlertUtil.DefaultCountry, _
                                        CAlertUtil.DefaultExchange, CAlertUtil.DefaultSymbolType)
        End If

        If mcolAlertTracker.Contains(sKey) Then
            ' A key holding Nothing has no alert list, so there is nothing to check.
            If mcolAlertTracker.Item(sKey) Is Nothing Then Return

            colAlerts = CType(mcolAlertTracker.Item(sKey), ArrayList)

            For lIdx = 0 To colAlerts.Count - 1
                nAlertID = CInt(colAlerts.Item(lIdx))
                oAlert = CType(mcolAlerts.Item(nAlertID), IAlert)

                ' Expired and triggered alerts stay cached but are skipped. Only active alerts are
                ' evaluated.
                If oAlert.Status = IAlertManager.enuAlertStatus.Alert_Active Then
                    CheckAlert(oAlert, oData, bRealTime, bNewSignal, nSignalPeriodicity, nSignalCompression, nSignal, sNewSignalSymbol, False, "")
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Runs the active, non-trendline new-pattern alerts against the pattern list for one symbol.
    ''' The walk stops as soon as Analyze is still busy or the list is stale, and CheckAlert runs
    ''' with bNewPattern True only for alerts that name the pattern.
    ''' </summary>
    Private Sub ProcessAlertsForPatterns(ByVal oData As IOTRTData, ByVal tSymbolInfo As tSymbol, ByVal atPatternInfo() As TypePatternInfo, ByVal nPeriod As enuPeriodicity, ByVal nCompression As Short)
        Dim nCount As Integer
        Dim lIdx As Integer
        Dim oAlert As IAlert
        Dim tPattern As TypePatternInfo = Nothing
        Dim dTimeStampPatternChecked As Date
        Dim bCheckedAfterReset As Boolean

        If oData Is Nothing Then Return
        ' No pattern alerts are evaluated when pattern power is switched off.
        If goOTProcessCallback.GetPatternPower() = enuPatternPower.enuPatternPowerOff Then
            Return
        End If

        ' If alerts are removed from mcolAlerts during processing,
        ' or if another thread clears mcolAlerts, then when loop index exceeds
        ' the count, an exception is thrown and the rest of the code in this 
        ' proc and in app won't execute until app res change or app termination.
        ' There was a problem with a cleanup utility removing alerts in the OT rtd file.
        If mcolAlerts.Count = 0 Then
            Return
        End If
        ' The count is captured once and the ID-sorted values are read by position. The loop
        ' therefore assumes mcolAlerts is not changed while it runs.
        nCount = mcolAlerts.Count
        dTimeStampPatternChecked = CAlertUtil.GetTimeStampPatternChecked(tSymbolInfo.sSymbol, mcolAlerts, nPeriod, nCompression)

        For lIdx = 0 To nCount - 1
            ' The cast requires each cached alert to be a CVTAlert.
            oAlert = CType(mcolAlerts.Values(lIdx), CVTAlert)

            ' Pattern alerts are never trendline alerts, and only active ones may fire.
            If oAlert.Status = IAlertManager.enuAlertStatus.Alert_Active AndAlso oAlert.Trendline = False Then
                If oAlert.RTField = IAlertManager.enuAlertType.ALERT_NewPattern _
                    OrElse oAlert.RTField = IAlertManager.enuAlertType.ALERT_NewPattern _
                    OrElse oAlert.RTField = IAlertManager.enuAlertType.ALERT_NewPattern Then

                    If oAlert.RTField = IAlertManager.enuAlertType.ALERT_NewPattern AndAlso _
                         StrComp(oAlert.Symbol, tSymbolInfo.sSymbol, vbTextCompare) <> 0 Then Continue For
                    If oAlert.RTField = IAlertManager.enuAlertType.ALERT_NewPattern AndAlso _
                         StrComp(oAlert.Symbol, tSymbolInfo.sGroup, vbTextCompare) <> 0 Then Continue For

                    ' The same pattern is picked on every iteration. bCheckedAfterReset is filled
                    ' by reference from the pattern list.
                    tPattern = CAlertUtil.GetPattern(atPatternInfo, bCheckedAfterReset)
                    ' An alert without a pattern list is never evaluated. An alert with a list
                    ' fires only for patterns whose short name it contains.
                    If Not oAlert.AlertPatterns Is Nothing Then
                        If Not oAlert.AlertPatterns.Contains(tPattern.sShortName) Then Continue For

                        ' The list of OT Patterns is sorted by Pattern Name.
                        ' Occasionally the OT list of Patterns contains an unwanted older pattern
                        ' further down the list that may change the chartbar color, even though 
                        ' the CheckedUpdated time for the current pattern was reset. The foreground
                        ' color of a pattern should be set by only the latest pattern calculated.

                        ' If the pattern was reset while Analyze ran, 
                        ' make sure Analyze is done checking all Patterns before 
                        ' color is changed for this alert.

                        If bCheckedAfterReset Then Exit For

                        ' If any Patterns listed for this user's TL's
                        ' were checked more recently than the most recent TL,
                        ' the OT list of patterns has already been updated by Analyze,
                        ' so the old list of patterns already processed should be skipped

                        If dTimeStampPatternChecked <> #1/2/1970# AndAlso tPattern.dDate < dTimeStampPatternChecked Then Return

                        ' The pattern's period is passed as the alert period, so CheckAlert fires
                        ' only when the alert's periodicity and compression equal the period of
                        ' the pattern.
                        CheckAlert(oAlert, oData, False, False, nPeriod, nCompression, enuSignals.enuSignalsNone, tSymbolInfo.sSymbol, True, tPattern.sShortName)
                    End If

                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Evaluates one alert for one event and records the outcome. It reads the current value for
    ''' value alerts, reprojects trendline limits, expires non-GTC alerts from earlier days and
    ''' decides whether the alert triggered. It then fires the sound, dialog, viewer and chart
    ''' actions set by the alert, and persists the alert even when nothing happened.
    ''' </summary>
    Private Sub CheckAlert(ByVal oAlert As IAlert, ByVal oData As IOTRTData, ByVal bRealTime As Boolean, ByVal bNewSignal As Boolean, ByVal nAlertPeriodicity As enuPeriodicity, ByVal nAlertCompression As Short, ByVal nSignal As enuSignals, ByVal sAlertSymbol As String, ByVal bNewPattern As Boolean, ByVal sPatternName As String)
        Dim bHit As Boolean
        Dim bIndicatorHit As Boolean
        Dim bTriggered As Boolean
        Dim bExpired As Boolean
        Dim bValueHit As Boolean
        Dim dTimeStamp As Date
        Dim fValue As Single
        Dim eField As enuField
        Dim oClone As IAlert
        Dim sIndicatorDesc As String = Nothing

        ' Callers may pass an ID whose cached object is Nothing, so Nothing is ignored.
        If oAlert Is Nothing Then Return

        'Fetch the value of the field from the data engine
        bValueHit = CBool(oAlert.RTField <> IAlertManager.enuAlertType.ALERT_NewSignal AndAlso _
            oAlert.RTField <> IAlertManager.enuAlertType.ALERT_NewSignal AndAlso _
            oAlert.RTField <> IAlertManager.enuAlertType.ALERT_NewSignal AndAlso _
            oAlert.RTField <> IAlertManager.enuAlertType.ALERT_NewPattern AndAlso _
            oAlert.RTField <> IAlertManager.enuAlertType.ALERT_NewPattern AndAlso _
            oAlert.RTField <> IAlertManager.enuAlertType.ALERT_NewPattern AndAlso _
            oAlert.RTField <> IAlertManager.enuAlertType.ALERT_Indicator AndAlso _
            oAlert.RTField <> IAlertManager.enuAlertType.ALERT_Indicator AndAlso _
            oAlert.RTField <> IAlertManager.enuAlertType.ALERT_Indicator)

        ' Only value alerts read a field. Signal, pattern and indicator alerts keep fValue at 0,
        ' which keeps them out of the value branch of the trigger test.
        If bValueHit Then
            eField = CAlertUtil.TranslateAlertToRTField(oAlert.RTField)
            ' dTimeStamp is filled here as well. The trendline projection and the DateCreated
            ' comparison below both depend on it.
            fValue = moDataManager.GetRTFieldValueEx(oData, eField, bRealTime, dTimeStamp)
        End If

        'Update this value in the alert
        oAlert.RTValueHit = fValue

        ' A trendline alert's limit follows the line. It is recomputed at this value's timestamp
        ' and falls back to the current value when the projection cannot run.
        If oAlert.Trendline Then
            If Not CalcTrendlineLimit(oData, oAlert.Periodicity, oAlert.Compression, dTimeStamp, oAlert.TrendlineDate1, oAlert.TrendlinePrice1, oAlert.TrendlineDate2, oAlert.TrendlinePrice2, oAlert.Limit) Then oAlert.Limit = fValue
        End If

        'Is this alert expired?
        If Not oAlert.GTC AndAlso _
            (CLng(Fix(oAlert.DateCreated.ToOADate))) < CLng(Fix(Now.ToOADate)) AndAlso _
            oAlert.Status = IAlertManager.enuAlertStatus.Alert_Active Then
            ' Compares whole day numbers of the OLE date. An alert created at 15:00 one day
            ' expires on its first check on any later day unless it is GTC.
            bExpired = True
        Else
            bExpired = False
        End If

        'Has a new signal hit the alert?
        If (oAlert.RTField = IAlertManager.enuAlertType.ALERT_NewSignal OrElse _
            oAlert.RTField = IAlertManager.enuAlertType.ALERT_NewSignal OrElse _
            oAlert.RTField = IAlertManager.enuAlertType.ALERT_NewSignal) AndAlso _
            bNewSignal AndAlso _
            CheckNewSignal(oAlert, nSignal) Then
            ' A signal alert fires only on a new-signal event whose signal matches its direction
            ' and signal-type flags.
            bHit = True
        Else
            bHit = False
        End If

        'Check if this is an indicator alert
        If oAlert.RTField = IAlertManager.enuAlertType.ALERT_Indicator OrElse _
            oAlert.RTField = IAlertManager.enuAlertType.ALERT_Indicator OrElse _
            oAlert.RTField = IAlertManager.enuAlertType.ALERT_Indicator Then

            ' The long condition is tested unless the alert is short-only.
            If oAlert.AlertSignalDirection <> enuSignalAlertDirections.SigShort Then
                bIndicatorHit = oAlert.IndicatorTriggered(True, oData.DP(oAlert.Periodicity, oAlert.Compression), moOTUtility.IndicatorLib())
                sIndicatorDesc = oAlert.LongIndicator
            End If

            ' The short condition is tested only if the long one did not hit and the alert is not
            ' long-only. sIndicatorDesc names whichever condition was tested last.
            If Not bIndicatorHit AndAlso oAlert.AlertSignalDirection <> enuSignalAlertDirections.SigLong Then
                bIndicatorHit = oAlert.IndicatorTriggered(False, oData.DP(oAlert.Periodicity, oAlert.Compression), moOTUtility.IndicatorLib())
                sIndicatorDesc = oAlert.ShortIndicator
            End If
        End If

        'Has alert been triggered?
        bTriggered = ((bHit OrElse bNewPattern OrElse bIndicatorHit) AndAlso _
                        oAlert.Periodicity = nAlertPeriodicity AndAlso _
                        oAlert.Compression = nAlertCompression) OrElse _
                     (fValue <> 0 AndAlso _
                        oAlert.Status = IAlertManager.enuAlertStatus.Alert_Active AndAlso _
                        dTimeStamp >= oAlert.DateCreated AndAlso _
                        oAlert.RTField >= IAlertManager.enuAlertType.ALERT_rtOpen AndAlso _
                        ((oAlert.DirectionBelow AndAlso fValue <= oAlert.Limit) OrElse _
                         (oAlert.DirectionBelow = False AndAlso fValue >= oAlert.Limit)))

        ' The trigger above has two routes. A signal, pattern or indicator hit counts only when
        ' the alert's periodicity and compression equal the event's. A value alert with fValue
        ' non-zero and a timestamp not before DateCreated fires on its side of the limit, for
        ' example DirectionBelow False, Limit 50 and fValue 50.5. A triggered or expired trendline
        ' alert is disabled in the host.
        If oAlert.Trendline Then
            If bTriggered OrElse bExpired Then
                moOTUtility.EnableTrendlineAlert(oAlert.Symbol, oAlert.Country, oAlert.Exchange, oAlert.SymbolType, oAlert.AlertID, False, -1)
            End If
        End If

        ' Expiry takes precedence: an expired alert is marked and no notification is fired, even
        ' if it also triggered.
        If bExpired Then
            oAlert.Status = IAlertManager.enuAlertStatus.Alert_Expired
        ElseIf bTriggered Then
            ' Only value alerts change to Triggered. Signal, pattern and indicator alerts are
            ' handled by the cloning step below.
            If oAlert.RTField <> IAlertManager.enuAlertType.ALERT_NewSignal AndAlso _
                oAlert.RTField <> IAlertManager.enuAlertType.ALERT_NewPattern AndAlso _
                oAlert.RTField <> IAlertManager.enuAlertType.ALERT_NewSignal AndAlso _
                oAlert.RTField <> IAlertManager.enuAlertType.ALERT_NewPattern AndAlso _
                oAlert.RTField <> IAlertManager.enuAlertType.ALERT_Indicator AndAlso _
                oAlert.RTField <> IAlertManager.enuAlertType.ALERT_Indicator Then

                oAlert.Status = IAlertManager.enuAlertStatus.Alert_Triggered
                oAlert.DateHit = Now
            End If

            ' The host is notified through its IAlertNotify implementation, so the utility object
            ' must implement that interface.
            CType(moOTUtility, IAlertNotify).AlertFired(oAlert)

            ' AlertType is a bit set. Bit 0 plays the sound, bit 1 shows the popup and bit 2 shows
            ' the viewer. For AlertType 5, 5 Mod 2 = 1 plays the sound, (5 \ 2) Mod 2 = 0 skips
            ' the popup and (5 \ 4) Mod 2 = 1 shows the viewer. Neither window appears in
            ' STARTUP_MODE.
            If oAlert.AlertType \ 4 Mod 2 = 1 And Not moOTUtility.Mode = enuMode.STARTUP_MODE Then
                moAlertsViewer.Show()
                moAlertsViewer.WindowState = FormWindowState.Normal
            End If

            If oAlert.AlertType Mod 2 = 1 Then
                PlayAlertSound(oAlert.WAVPath)
            End If

            If oAlert.AlertType \ 2 Mod 2 = 1 And Not moOTUtility.Mode = enuMode.STARTUP_MODE Then
                ShowAlert(oAlert, bNewSignal, nAlertPeriodicity, nAlertCompression, nSignal, fValue, sAlertSymbol, bNewPattern, sPatternName, bIndicatorHit, sIndicatorDesc)
            End If

            ' The chart is opened for the event's symbol from oData, at the alert's own
            ' periodicity/compression. This path needs oData to be non-Nothing.
            If oAlert.ShowChart Then
                moOTUtility.ReplaceChart(oData.Symbol, oData.Country, oData.Exchange, oData.SymbolType, oAlert.Periodicity, oAlert.Compression, False)
            End If

            ' Repeating alerts such as signal, pattern and indicator alerts stay active. Each
            ' firing is recorded as a separate triggered copy.
            If _
               oAlert.RTField = IAlertManager.enuAlertType.ALERT_NewSignal _
               OrElse oAlert.RTField = IAlertManager.enuAlertType.ALERT_NewPattern _
               OrElse oAlert.RTField = IAlertManager.enuAlertType.ALERT_Indicator _
               OrElse oAlert.RTField = IAlertManager.enuAlertType.ALERT_NewSignal _
               OrElse oAlert.RTField = IAlertManager.enuAlertType.ALERT_NewPattern _
               OrElse oAlert.RTField = IAlertManager.enuAlertType.ALERT_Indicator _
               OrElse (oAlert.RTField = IAlertManager.enuAlertType.ALERT_NewSignal AndAlso oAlert.AlertAlwaysActive) Then

                ' The copy takes the symbol that actually fired, which matters for all-symbols
                ' alerts, and stores the time of the hit.
                oClone = CType(oAlert.Clone(), IAlert)

                oClone.Symbol = sAlertSymbol
                oClone.Status = IAlertManager.enuAlertStatus.Alert_Triggered
                oClone.DateHit = Now

                ' The original is kept active so that it can fire again on the next matching
                ' event.
                oAlert.Status = IAlertManager.enuAlertStatus.Alert_Active

                ' The copy is cached only if the store accepts it, but it is added to the viewer
                ' in either case.
                If moAlertData.AddAlert(oClone) Then
                    AddAlertToCache(oClone)
                End If

                moAlertsViewer.AddAlert(oClone)
            End If
        End If


        ' Always runs, so RTValueHit, a recomputed trendline limit and any status change are saved
        ' and shown even when nothing fired.
        moAlertData.UpdateAlert(oAlert)
        moAlertsViewer.UpdateAlert(oAlert)
    End Sub

    ''' <summary>
    ''' Turns the alert's direction setting into long/short flags for the overload below. A
    ''' direction other than Both, SigLong or SigShort returns the default False.
    ''' </summary>
    Private Function CheckNewSignal(ByVal oAlert As IAlert, ByVal nSignal As enuSignals) As Boolean
        If oAlert.AlertSignalDirection = enuSignalAlertDirections.Both Then
            Return CheckNewSignal(oAlert, nSignal, True, True)
        Else
            If oAlert.AlertSignalDirection = enuSignalAlertDirections.SigLong Then
                Return CheckNewSignal(oAlert, nSignal, True, False)
            Else
                If oAlert.AlertSignalDirection = enuSignalAlertDirections.SigShort Then
                    Return CheckNewSignal(oAlert, nSignal, False, True)
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns True when the signal belongs to a type enabled in AlertSignalType and to an allowed
    ''' side. Exit signals match whatever the direction. Example: with only satRegularSignal set and
    ''' long-only flags, enuSignalsLong gives True and enuSignalsShort gives False.
    ''' </summary>
    Private Function CheckNewSignal(ByVal oAlert As IAlert, ByVal nSignal As enuSignals, ByVal bLong As Boolean, ByVal bShort As Boolean) As Boolean
        ' Each type is a separate flag, tested by masking. Several types can be enabled at the
        ' same time.
        If ((oAlert.AlertSignalType) And enuSignalAlertType.satPendingSignal) = enuSignalAlertType.satPendingSignal Then
            If nSignal = enuSignals.enuSignalsPendingLong Then
                If bLong Then Return True
            End If
            If nSignal = enuSignals.enuSignalsPendingShort Then
                If bShort Then Return True
            End If
        End If

        If ((oAlert.AlertSignalType) And enuSignalAlertType.satRegularSignal) = enuSignalAlertType.satRegularSignal Then
            If nSignal = enuSignals.enuSignalsLong Then
                If bLong Then Return True
            End If
            If nSignal = enuSignals.enuSignalsShort Then
                If bShort Then Return True
            End If
        End If

        If ((oAlert.AlertSignalType) And enuSignalAlertType.satReinforcedSignal) = enuSignalAlertType.satReinforcedSignal Then
            If nSignal = enuSignals.enuSignalsReinforcingLong Then
                If bLong Then Return True
            End If
            If nSignal = enuSignals.enuSignalsReinforcingShort Then
                If bShort Then Return True
            End If
        End If

        ' Exit flags ignore bLong and bShort, so a long-only alert still fires on an exit.
        If ((oAlert.AlertSignalType) And enuSignalAlertType.satPendingExit) = enuSignalAlertType.satPendingExit Then
            If nSignal = enuSignals.enuSignalsPendingExit Then
                Return True
            End If
        End If

        If ((oAlert.AlertSignalType) And enuSignalAlertType.satRegularExit) = enuSignalAlertType.satRegularExit Then
            If nSignal = enuSignals.enuSignalsExit Then
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' WAVPath is relative to the application's WAV folder.
    ''' </summary>
    Friend Shared Sub PlayAlertSound(sWAVPath As String)
        Call CUtility.PlaySound(AppPath & "\WAV\" & sWAVPath)
    End Sub

    ''' <summary>
    ''' Builds the title and message for the popup and shows it with the alert's timeout. An
    ''' indicator hit takes precedence over a new signal, a new signal over a pattern, and a pattern
    ''' over the plain limit message.
    ''' </summary>
    Friend Shared Sub ShowAlert(ByVal oAlert As IAlert, ByVal bNewSignal As Boolean, ByVal nSignalPeriodicity As enuPeriodicity, ByVal nSignalCompression As Short, ByVal nSignal As enuSignals, ByVal fRTData As Single, ByVal sNewSignalSymbol As String, ByVal bNewPattern As Boolean, ByVal sPatternName As String, bIndicator As Boolean, sIndicator As String)
        Dim dlgAlert As New VTBrokerageUI110.frmAlert
        Dim sMsg1, sMsg2 As String
        Dim oPeriod As New CPeriod
        Dim sSignal As String
        Dim bLong As Boolean

        ' The period text shown in the message comes from the event's periodicity/compression, not
        ' from the alert's.
        oPeriod = CProfile.GetPeriod(nSignalPeriodicity, nSignalCompression)

        ' Indicator messages name the condition that CheckAlert recorded as hit.
        If bIndicator Then
            sMsg2 = sNewSignalSymbol & " has reached the condition " & sIndicator & " - Indicator condition for " & oPeriod.XShortDescription
            sMsg1 = TL(oAlert.Symbol & " - Indicator Alert Triggered")
        ElseIf bNewSignal Then

            ' bLong is fixed to True, so each branch below simply tests its own condition, and the
            ' first match sets the label.
            bLong = True

            ' The first branch masks nSignal with a constant and labels any non-zero result as
            ' Exit before the individual signals are tried.
            If bLong = CBool((nSignal And 496) <> 0) Then
                sSignal = "Exit"
            ElseIf bLong = CBool(nSignal = enuSignals.enuSignalsExit) Then
                sSignal = "Exit"
            ElseIf bLong = CBool(nSignal = enuSignals.enuSignalsLong) Then
                sSignal = "Long"
            ElseIf bLong = CBool(nSignal = enuSignals.enuSignalsShort) Then
                sSignal = "Short"
            ElseIf bLong = CBool(nSignal = enuSignals.enuSignalsPendingLong) Then
                sSignal = "Pending Long"
            ElseIf bLong = CBool(nSignal = enuSignals.enuSignalsPendingShort) Then
                sSignal = "Pending Short"
            ElseIf bLong = CBool(nSignal = enuSignals.enuSignalsPendingExit) Then
                sSignal = "Pending Exit"
            ElseIf bLong = CBool(nSignal = enuSignals.enuSignalsReinforcingLong) Then
                sSignal = "Reinforced Long"
            ElseIf bLong = CBool(nSignal = enuSignals.enuSignalsReinforcingShort) Then
                sSignal = "Reinforced Short"
            Else
                sSignal = "Unknown"
            End If
            sMsg2 = sNewSignalSymbol & " has a new " & sSignal & " - Signal for " & oPeriod.XShortDescription
            sMsg1 = TL(oAlert.Symbol & " - New Signal Alert Triggered")
        ElseIf bNewPattern Then
            sMsg2 = sNewSignalSymbol & " has a new " & sPatternName & " - Pattern for " & oPeriod.XShortDescription
            sMsg1 = TL(oAlert.Symbol & " - New Pattern Alert Triggered")
        Else
            ' Value alerts report the limit and the current value. The wording depends on
            ' DirectionBelow, and the field name comes from CAlertUtil.AlertTypeName.
            sMsg2 = sNewSignalSymbol & " has reached, or " & IIf(oAlert.DirectionBelow, "violated", "exceeded") & " the alert-limit of " & Format(oAlert.Limit) & "." & vbCrLf & vbCrLf & "The current '" & CAlertUtil.AlertTypeName(oAlert.RTField) & "' value is: " & Format(fRTData)
            sMsg1 = TL(oAlert.Symbol & " - Alert Triggered")
        End If

        dlgAlert.ShowAlert(sMsg1, sMsg2, oAlert.Timeout)
    End Sub

#End Region

    ''' <summary>
    ''' Projects the trendline through (dX1,fY1) and (dX2,fY2) to dTimeStamp. The dates are first
    ''' converted to the positions given by the periodicity's ConvertDateToTBO, so the slope is per
    ''' position. It returns False and leaves fLimit unchanged when the data or the period is
    ''' missing or a position is unusable.
    ''' </summary>
    Private Function CalcTrendlineLimit(ByVal oData As IOTRTData, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As System.Int16, ByVal dTimeStamp As Date, ByVal dX1 As Date, ByVal fY1 As Single, ByVal dX2 As Date, ByVal fY2 As Single, ByRef fLimit As Single) As Boolean
        Dim fSlope As Single
        Dim lTickX1 As Long
        Dim lTickX2 As Long
        Dim lTickNow As Long
        Dim oTPPC As INSTradePeriodPC

        If oData Is Nothing Then Return False

        ' The conversion depends on the periodicity/compression, so the same dates give different
        ' positions on different chart periods.
        oTPPC = oData.TradePeriodPC(nPeriodicity, nCompression)
        If oTPPC Is Nothing Then Return False

        'Adjust x values to TBO
        lTickX1 = oTPPC.ConvertDateToTBO(dX1)
        ' All three dates go through the same conversion so that the differences below are
        ' measured in the same units.
        lTickX2 = oTPPC.ConvertDateToTBO(dX2)

        lTickNow = oTPPC.ConvertDateToTBO(dTimeStamp)

        'Avoid divide by zero
        If CBool(lTickX2 - lTickX1 = 0) Or CBool(lTickX1 <= 0) Or CBool(lTickX2 <= 0) Or CBool(lTickNow <= 0) Then Return False

        ' A guard above returns False when the two endpoints share a position or any position is
        ' zero or less, so this division cannot divide by zero.
        fSlope = (fY2 - fY1) / (lTickX2 - lTickX1)

        ' Example: positions 100 and 110 at 10.0 and 12.0 give a slope of 0.2 per position, so at
        ' position 115 the limit is 0.2 × 15 + 10.0 = 13.0.
        fLimit = fSlope * (lTickNow - lTickX1) + fY1

        Return True
    End Function

#Region " Alert Cache "
    ''' <summary>
    ''' Rebuilds both lookups from a loaded list. A Nothing or empty list returns before clearing,
    ''' so the existing cache is kept in that case.
    ''' </summary>
    Private Sub InitializeCache(ByVal colAlerts As ArrayList)
        Dim oAlert As IAlert

        If colAlerts Is Nothing OrElse _
            colAlerts.Count = 0 Then Return

        ' Both lookups are cleared together so that no symbol key can point to an ID from the old
        ' set.
        mcolAlertTracker.Clear()
        mcolAlerts.Clear()

        For Each oAlert In colAlerts
            AddAlertToCache(oAlert)
        Next
    End Sub

    ''' <summary>
    ''' Puts an alert into both lookups and the viewer. An active alert also subscribes this manager
    ''' to ticks for its symbol. Adding an ID that is already cached replaces the stored object.
    ''' </summary>
    Private Sub AddAlertToCache(ByVal oAlert As IAlert)
        Dim sKey As String
        Dim colTemp As ArrayList

        ' The key is built exactly as in ProcessAlerts and RemoveAlertFromCache. Changing its
        ' fields here requires the same change there.
        sKey = CAlertUtil.CollectionKey(oAlert.Symbol, oAlert.Country, _
                                        oAlert.Exchange, oAlert.SymbolType)

        ' A key with no list yet gets a new ArrayList that is stored under the key.
        If mcolAlertTracker.Contains(sKey) Then
            If Not mcolAlertTracker.Item(sKey) Is Nothing Then
                colTemp = CType(mcolAlertTracker.Item(sKey), ArrayList)
            Else
                colTemp = New ArrayList
            End If
        Else
            colTemp = New ArrayList
            mcolAlertTracker.Add(sKey, colTemp)
        End If

        ' Guards against listing the same ID twice under one symbol, which would make
        ' ProcessAlerts check that alert twice.
        If Not colTemp.Contains(oAlert.AlertID) Then colTemp.Add(oAlert.AlertID)

        ' SortedList.Add throws on a duplicate key, so an existing entry is removed first.
        If mcolAlerts.Contains(oAlert.AlertID) Then
            mcolAlerts.Remove(oAlert.AlertID)
        End If

        mcolAlerts.Add(oAlert.AlertID, oAlert)

        ' The viewer is given the alert on every add, including imports and cloned hits.
        moAlertsViewer.AddAlert(oAlert)

        ' Inactive alerts get no tick subscription, because ProcessAlerts skips them anyway.
        If oAlert.Status = IAlertManager.enuAlertStatus.Alert_Active Then
            moDataManager.Notify(oAlert.Symbol, oAlert.Country, oAlert.Exchange, oAlert.SymbolType, Me)
        End If
    End Sub

    ''' <summary>
    ''' Removes an alert from both lookups and from the viewer. When the symbol's last alert goes,
    ''' its tick subscription is dropped as well. Unknown IDs are ignored.
    ''' </summary>
    Private Sub RemoveAlertFromCache(ByVal nAlertID As Integer)
        Dim sKey As String
        Dim colTemp As ArrayList
        Dim oAlert As IAlert

        ' The cached object is needed to rebuild the symbol key, so an uncached ID cannot be
        ' processed.
        If mcolAlerts.Contains(nAlertID) = False Then Return

        oAlert = CType(mcolAlerts.Item(nAlertID), IAlert)

        If oAlert Is Nothing Then Return

        sKey = CAlertUtil.CollectionKey(oAlert.Symbol, oAlert.Country, _
                                        oAlert.Exchange, oAlert.SymbolType)

        ' Removes the ID from its symbol's list and drops the key once the list is empty. A key
        ' holding Nothing is dropped directly.
        If mcolAlertTracker.Contains(sKey) Then
            If Not mcolAlertTracker.Item(sKey) Is Nothing Then
                colTemp = CType(mcolAlertTracker.Item(sKey), ArrayList)

                ' ArrayList.Remove of a boxed Integer removes the first equal value, and does
                ' nothing if that value is absent.
                colTemp.Remove(nAlertID)
                If colTemp.Count = 0 Then mcolAlertTracker.Remove(sKey)
            Else
                mcolAlertTracker.Remove(sKey)
            End If

        End If

        ' The subscription is dropped only when no alert remains under the key. Alerts still
        ' listed for the symbol keep their tick updates.
        If mcolAlertTracker.Contains(sKey) = False Then
            moDataManager.UnNotify(oAlert.Symbol, oAlert.Country, _
                                  oAlert.Exchange, oAlert.SymbolType, Me)
        End If

        ' The object is removed last, after its fields have been used to build the key and
        ' unsubscribe.
        mcolAlerts.Remove(nAlertID)

        moAlertsViewer.RemoveAlert(nAlertID)

    End Sub
#End Region

End Class
