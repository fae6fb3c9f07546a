' Drives a tab-based trading method: a settings form, a market-state display, and a pass that
' decides which positions to close and which to open. Derived classes supply the names, the form
' through CreateUI and the candidate trades through GetSymbolsToTrade. Initialize must run first,
' since it sets the utility, data manager and start date that the pass relies on.
' DoDefaultAutoTrade refreshes the market state, tests the switching interval, applies each tab's
' market filter, symbol filter, ranking and count, then sizes candidates with GetQuantity against
' equity limits; it either submits the trades or returns them for the orders dialog. Indicator
' values come from GetVBAFloat, which in simulation mode caches each computed series and its data
' object per expression, symbol and timeframe, and the form's events feed back into AutoTrade, the
' debug dump and the exit and market-state handlers.
Imports System.Text.RegularExpressions
Imports ZenveLor.modOTError
Imports VelnoMex.ctlThrottleSettings
Imports ZenveLor
Imports ZenveLor.modLocalize
Imports ZenveLor.modMain
Imports Microsoft.VisualBasic.MsgBoxStyle

''' <summary>
''' Derived classes must supply the MustOverride members; the remaining members have working
''' defaults for a single-tab method whose one settings control lives on the form.
''' </summary>
Public MustInherit Class CPrivoTraMethodBase
    Implements IDisposable

#Region "Members"
    ''' <summary>
    ''' Both references are assigned in Initialize and cleared in Shutdown. GetVBAFloat, GetQuantity
    ''' and SwitchingTime_Bars call through them without a Nothing check, so they must run between
    ''' those two calls.
    ''' </summary>
    Protected moOTUtility As ZenveLor.IOTUtility
    Protected moDataManager As ZenveLor.IDataManager
    ''' <summary>
    ''' Defaults to the moment the instance is built and is replaced by Initialize. It anchors the
    ''' bar count in SwitchingTime_Bars, so changing it moves every bar-based switching point.
    ''' </summary>
    Protected mdStartDate As Date = Now

    ''' <summary>
    ''' Only 8, 16 and 32 are tested, with bitwise And in SwitchingTime, so they can be combined: a
    ''' unit of 40 (8 + 32) switches on the bar interval or on a market-state change. The values 0,
    ''' 1 and 2 share no bits with those flags and so never trigger a switch there.
    ''' </summary>
    Enum enuSwitching
        enuBars_obsolete = 0
        enuDayOfWeek_obsolete = 1
        enuMarketState_obsolete = 2
        enuSwitchBars = 8
        enuSwitchDayOfWeek = 16
        enuSwitchMarketState = 32
    End Enum

    ''' <summary>
    ''' Declared WithEvents so the Handles clauses near the end receive the form's events; assigning
    ''' Nothing, as FormClosing and Shutdown do, also detaches those handlers.
    ''' </summary>
    Protected WithEvents mfrmUI As frmThrottleBase
    ''' <summary>
    ''' Stored only to be handed to frmThrottleOrders when an orders dialog is opened.
    ''' </summary>
    Protected mbBaseThrottle As Boolean

    ''' <summary>
    ''' Cache of computed indicator series, used only in simulation mode and keyed by sUniqueKey in
    ''' GetVBAFloat; mlistDPs holds the matching data object under the same key. Entries are only
    ''' ever added in this class, so both lists grow for the life of the instance.
    ''' </summary>
    Private mlistMeasurements As New SortedList(Of String, Single())
    Private mlistDPs As New SortedList(Of String, ZenveLor.CNSDPBase)
#End Region

#Region "MustOverride"
    Public MustOverride ReadOnly Property Name() As String
    Public MustOverride ReadOnly Property ShortName() As String
    Public MustOverride ReadOnly Property PathName() As String
    Public MustOverride ReadOnly Property UsesSignalsOrPatterns() As Boolean

    Public MustOverride Function CreateUI() As frmThrottleBase

    Public MustOverride Function GetSymbolsToTrade(ByVal nTabID As Integer, ByRef colSymbols As List(Of ZenveLor.TypeThrottleTrade), ByRef sDebugMsg As String, ByRef sErrorMsg As String) As Boolean
#End Region
#Region "Property Overrides"
    Public Overridable ReadOnly Property LibraryID() As Integer
        Get
            Const sPROCEDURE As String = "LibraryID"
            Dim sPrototype As String = ""
            Dim nRetVal As Integer
            Try

                nRetVal = 0

            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sPrototype)
                ' The When filter runs before the handler: only exceptions for which
                ' FilterNativeException returns True are logged here, and others propagate to the
                ' caller. On a logged exception the getter returns nRetVal's default. The same
                ' filter guards every other Catch in this class.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPrototype, False)
            End Try
            Return nRetVal
        End Get
    End Property

    ''' <summary>
    ''' The tab count drives both loops in DoDefaultAutoTrade and decides whether tab names appear
    ''' in throttle IDs and debug text; the base method has a single tab.
    ''' </summary>
    Public Overridable ReadOnly Property NumTabs() As Integer
        Get
            Const sPROCEDURE As String = "NumTabs"
            Dim sPrototype As String = ""
            Dim nRetVal As Integer
            Try

                nRetVal = 1

            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sPrototype)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPrototype, False)
            End Try
            Return nRetVal
        End Get
    End Property

    ''' <summary>
    ''' With one tab the name is empty, so GetThrottleID yields just Name. With several tabs it is
    ''' the zero-based index as text, so tab 2 gives "2". Being the Default property, it can also be
    ''' read as obj(nTabID).
    ''' </summary>
    Default Public Overridable ReadOnly Property TabName(ByVal nTabID As Integer) As String
        Get
            Const sPROCEDURE As String = "TabName"
            Dim sPrototype As String = ""
            Dim sRetVal As String
            Try

                sRetVal = If(NumTabs() = 1, "", nTabID.ToString)

            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sPrototype)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPrototype, False)
            End Try
            Return sRetVal
        End Get
    End Property

    ''' <summary>
    ''' Reads the form's percent field and turns it into a fraction, for example "25" gives 0.25.
    ''' nTabID is ignored here, so every tab shares that one field unless a derived class overrides
    ''' this.
    ''' </summary>
    Public Overridable Function MaxPercentToInvest(ByVal nTabID As Integer) As Single
        Const sPROCEDURE As String = "MaxPercentToInvest"
        Dim sPrototype As String = ""
        Dim nRetVal As Single
        Try
            nRetVal = CSng(mfrmUI.txtMaxPercEquity.Text.Trim) / 100
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sPrototype)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPrototype, False)
        End Try
        Return nRetVal
    End Function

    ''' <summary>
    ''' Every tab gets the same settings control here; DoDefaultAutoTrade reads filters, counts,
    ''' allocation and trade plan from whatever this returns for each tab.
    ''' </summary>
    Public Overridable Function GetThrottleSettings(ByVal nTabID As Integer) As ctlThrottleSettings
        Const sPROCEDURE As String = "GetThrottleSettings"
        Dim sPrototype As String = ""
        Dim oRetVal As ctlThrottleSettings
        Try

            oRetVal = mfrmUI.ctlThrottleSettings1

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sPrototype)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPrototype, False)
        End Try
        Return oRetVal
    End Function

    ''' <summary>
    ''' True only while a form exists and is not disposed; FormClosing and Shutdown set mfrmUI to
    ''' Nothing, which turns this False.
    ''' </summary>
    Public Overridable ReadOnly Property Active() As Boolean
        Get
            Const sPROCEDURE As String = "Active"
            Dim sPrototype As String = ""
            Dim bRetVal As Boolean
            Try

                bRetVal = (mfrmUI IsNot Nothing AndAlso (Not mfrmUI.IsDisposed))

            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sPrototype)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPrototype, False)
            End Try
            Return bRetVal
        End Get
    End Property

    Public Overridable ReadOnly Property TickChoke() As Boolean
        Get
            Const sPROCEDURE As String = "TickChoke"
            Dim sPrototype As String = ""
            Dim bRetVal As Boolean
            Try

                'Not yet Implemented
                bRetVal = False

            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sPrototype)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPrototype, False)
            End Try
            Return bRetVal
        End Get
    End Property

    Public Overridable ReadOnly Property TrailingChoke() As Boolean
        Get
            Const sPROCEDURE As String = "TrailingChoke"
            Dim sPrototype As String = ""
            Dim bRetVal As Boolean
            Try

                'Not yet Implemented
                bRetVal = False

            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sPrototype)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPrototype, False)
            End Try
            Return bRetVal
        End Get
    End Property

    Public Overridable ReadOnly Property ChokeValue() As Single
        Get
            Const sPROCEDURE As String = "ChokeValue"
            Dim sPrototype As String = ""
            Dim nRetVal As Single
            Try

                nRetVal = 100 '  Percent number for ChokeInPoints, Points value for not ChokeInPoints

            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sPrototype)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPrototype, False)
            End Try
            Return nRetVal
        End Get
    End Property

    Public Overridable ReadOnly Property ChokeInPoints() As Boolean
        Get
            Const sPROCEDURE As String = "ChokeInPoints"
            Dim sPrototype As String = ""
            Dim bRetVal As Boolean
            Try

                bRetVal = False '  If False then ChokeValue = Percent, If True then ChokeValue = Points

            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sPrototype)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPrototype, False)
            End Try
            Return bRetVal
        End Get
    End Property

    ''' <summary>
    ''' When False, the default, DoDefaultAutoTrade applies PerformSymbolFilteringAndRanking to the
    ''' list GetSymbolsToTrade returns. A method that filters and ranks on its own returns True to
    ''' skip that step.
    ''' </summary>
    Public Overridable ReadOnly Property SymbolFilterAndRankBeforeMethod() As Boolean
        Get
            Const sPROCEDURE As String = "SymbolFilterAndRankBeforeMethod"
            Dim sPrototype As String = ""
            Dim bRetVal As Boolean
            Try

                bRetVal = False

            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sPrototype)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPrototype, False)
            End Try
            Return bRetVal
        End Get
    End Property
#End Region
#Region "MarkCodeIDIgnoreStart"

    Public Overridable Sub RefreshUI(ByVal bUpdateMarketState As Boolean)
        Const sPROCEDURE As String = "RefreshUI"
        Dim sPrototype As String = ""
        Try

            ' Apart from the market state there is nothing to refresh in the base class.
            If bUpdateMarketState = False Then Exit Sub
            UpdateAndDisplayMarketState()

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sPrototype)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPrototype, False)
        End Try
    End Sub

    Public Overridable Sub BringToFront()
        Const sPROCEDURE As String = "BringToFront"
        Dim sPrototype As String = ""
        Try

            If mfrmUI Is Nothing Then Exit Sub
            mfrmUI.BringToFront()

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sPrototype)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPrototype, False)
        End Try
    End Sub

    ''' <summary>
    ''' Always replaces the utility, data manager, start date and base flag, even when the form
    ''' already exists and is only brought to the front. Because mdStartDate is replaced, calling
    ''' this again restarts the bar counting used by SwitchingTime_Bars.
    ''' </summary>
    Public Overridable Sub Initialize(ByVal oOTUtility As ZenveLor.IOTUtility, ByVal oDataManager As ZenveLor.IDataManager, ByVal dStartingDate As Date, ByVal bBaseThrottle As Boolean)
        Const sPROCEDURE As String = "Initialize"
        Dim sPrototype As String = ""
        Try

            moOTUtility = oOTUtility
            moDataManager = oDataManager
            mdStartDate = dStartingDate
            mbBaseThrottle = bBaseThrottle

            If mfrmUI Is Nothing Then
                mfrmUI = Me.CreateUI
                ' GetAllSymbols calls through moOTUtility, so the assignments above must come
                ' first. Only the first active non-group symbol is used to fetch a data object for
                ' InitUI.
                Dim oSymbols As List(Of ZenveLor.tSymbol) = GetAllSymbols()
                Dim oDP As ZenveLor.CNSDPBase = Nothing
                ' With no active symbols oDP stays Nothing and InitUI receives Nothing.
                If oSymbols.Count > 0 Then
                    With oSymbols(0)
                        oDP = moDataManager.GetDP(.sSymbol, .sCountry, .sExchange, .nSymbolType, goGlobals.MainPeriodicity, goGlobals.MainCompression)
                    End With
                End If

                mfrmUI.InitUI(Me.Name, Me.PathName, Me.ShortName, oOTUtility, oDataManager, oDP)

                ' The market state is computed after InitUI, because UpdateAndDisplayMarketState
                ' works through the form's labels and settings, and before Show so the form opens
                ' with it already displayed.
                UpdateAndDisplayMarketState()

                mfrmUI.Show()
            Else
                mfrmUI.BringToFront()
            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sPrototype)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPrototype, False)
        End Try
    End Sub
    Public Sub SelectName(ByVal sName As String)
        Const sPROCEDURE As String = "SelectName"
        Dim sPrototype As String = ""
        Try
            If mfrmUI Is Nothing Then Return
            ' Only items already in the combo box are selected, so an unknown name leaves the
            ' current selection unchanged.
            If mfrmUI.cmbName.Items.Contains(sName) = False Then Return
            mfrmUI.cmbName.SelectedItem = sName
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sPrototype)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPrototype, False)
        End Try
    End Sub

    ''' <summary>
    ''' With bAutoPlay True the pass submits its trades directly and stays silent apart from the
    ''' warning label. With False nothing from the switching step is submitted, and the user gets a
    ''' message box or the orders dialog to confirm.
    ''' </summary>
    Public Overridable Sub AutoTrade(ByVal bAutoPlay As Boolean)
        Const sPROCEDURE As String = "AutoTrade"
        Dim sPrototype As String = ""
        Try

            Dim sDebugMsg As String = ""
            Dim sErrorMsg As String = ""

            If mfrmUI Is Nothing Then Exit Sub
            If bAutoPlay = True Then
                ' In simulation the simulation checkbox gates auto play; otherwise the live
                ' auto-trade checkbox does. Manual calls skip both checks.
                If goGlobals.Mode = enuMode.SIMULATION_MODE Then
                    '  Auto play only trades when auto trading in simulation is enabled
                    If mfrmUI.chkEnableAutoSIM.Checked = False Then Exit Sub
                Else
                    '  Auto play only trades when auto trading is enabled
                    If mfrmUI.chkEnableAutoTrade.Checked = False Then Exit Sub
                End If
            End If

            Dim bReturn As Boolean
            Dim colAvailableTradesToOpen As SortedList(Of String, TypeThrottleTrade)
            Dim colAvailableTradesToClose As SortedList(Of String, TypeThrottleTrade)
            ' bAutoPlay doubles as bSubmitTrades. colAvailableTradesToOpen receives the trades to open and
            ' colAvailableTradesToClose those to close; both stay Nothing when it is not switching time.
            bReturn = DoDefaultAutoTrade(goGlobals.OT_Now(), bAutoPlay, colAvailableTradesToOpen, colAvailableTradesToClose, sDebugMsg, sErrorMsg)

            ' mfrmUI is checked again before the warning label is written, since the FormClosing
            ' handler can set it to Nothing.
            If mfrmUI Is Nothing Then Return
            If bReturn = False Then
                mfrmUI.lblWarnings.Text = sErrorMsg
            Else
                mfrmUI.lblWarnings.Text = ""
            End If

            ' Auto play ends here: its trades were already submitted inside DoDefaultAutoTrade and
            ' no dialog is shown.
            If bAutoPlay = True Then Exit Sub

            If bReturn = False Then
                'Failure
                MsgBox(TL("Error: '%1'.", sErrorMsg), OKOnly, TL("Enter Trades"))
            Else
                'Success
                If colAvailableTradesToOpen Is Nothing OrElse colAvailableTradesToOpen.Count = 0 Then
                    ' The message appears only when both lists are empty or Nothing. Both stay
                    ' Nothing when it is not switching time, so a manual call outside a switch
                    ' always lands here.
                    If colAvailableTradesToClose Is Nothing OrElse colAvailableTradesToClose.Count = 0 Then
                        MsgBox(TL("No available trades."), OKOnly, TL("Enter Trades"))
                        Exit Sub
                    End If
                End If

                ' The modal dialog gets the close list first and the open list second, matching
                ' Initialize's parameter order.
                Dim frmOrders As New frmThrottleOrders
                frmOrders.Initialize(moDataManager, colAvailableTradesToClose, colAvailableTradesToOpen, mbBaseThrottle, moOTUtility)
                frmOrders.ShowDialog()
            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sPrototype)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPrototype, False)
        End Try
    End Sub

    Public Overridable Sub Shutdown()
        Const sPROCEDURE As String = "Shutdown"
        Dim sPrototype As String = ""
        Try

            ' For a shown form, Close raises FormClosing, whose handler also saves settings and
            ' clears mfrmUI before the fields are reset below.
            If mfrmUI Is Nothing = False Then
                mfrmUI.SaveSettings()
                mfrmUI.Close()
            End If

            moOTUtility = Nothing
            moDataManager = Nothing
            mfrmUI = Nothing

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sPrototype)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPrototype, False)
        End Try
    End Sub

    Public Overridable ReadOnly Property ProgID() As String
        Get
            Const sPROCEDURE As String = "ProgID"
            Dim sPrototype As String = ""
            Dim sRetVal As String

            Try

                ' Drops everything up to the first dot. InStr is 1-based, so Substring(InStr) also
                ' skips the dot. "VelnoMex.MyMethod" gives "MyMethod", and "A.B.C" gives
                ' "B.C".
                Dim sTypeName As String = Me.GetType.ToString()
                If InStr(sTypeName, ".", CompareMethod.Text) > 0 Then
                    sTypeName = sTypeName.Substring(InStr(sTypeName, ".", CompareMethod.Text))
                End If
                sRetVal = sTypeName

            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sPrototype)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPrototype, False)
            End Try
            Return sRetVal
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Runs in two phases. The first loop validates settings and applies the market filter for each
    ''' tab, and at switching time it gathers, filters, ranks and trims candidates into
    ''' colTradesToOpen. The second phase runs only at switching time: it marks tab trades that are
    ''' no longer candidates for closing, measures the equity each tab already uses, sizes each
    ''' candidate and keeps those within the limits. Returns False on non-positive equity or any
    ''' settings, filter, symbol or sizing error, and True otherwise, even when nothing was traded.
    ''' </summary>
    Protected Function DoDefaultAutoTrade(ByVal dOTNow As Date, ByVal bSubmitTrades As Boolean, ByRef colAvailableTradesToOpen As SortedList(Of String, ZenveLor.TypeThrottleTrade), ByRef colAvailableTradesToClose As SortedList(Of String, ZenveLor.TypeThrottleTrade), ByRef sDebugText As String, ByRef sErrorMsg As String) As Boolean
        Dim colTradesPerTab As New List(Of ZenveLor.TypeThrottleTrade)
        Dim colTradesToConsider As New SortedList(Of String, TypeThrottleTrade)
        ' colTradesToOpen and colTradesToEnter are keyed by tab index, each holding a list keyed
        ' by bare symbol; colTradesToClose spans all tabs and is keyed by symbol as well.
        Dim colTradesToOpen As New SortedList(Of Integer, SortedList(Of String, TypeThrottleTrade))
        Dim colAllExistingTrades As SortedList(Of String, TypeThrottleTrade)
        Dim colTradesToClose As New SortedList(Of String, TypeThrottleTrade)
        Dim colTradesToEnter As New SortedList(Of Integer, SortedList(Of String, TypeThrottleTrade))
        Dim nNumBarsUntilNextSwitch As Integer, bSwitchingTime As Boolean
        Dim bStateChanged As Boolean
        Dim bPassMarketFilter As Boolean
        Dim nSwitchingPeriodicity As enuPeriodicity, nSwitchingCompression As Short

        sErrorMsg = ""
        sDebugText = ""
        Log("=================================" & vbCrLf & "DoDefaultAutoTrade: " & dOTNow)

        '  Update and Display Market State on UI
        bStateChanged = UpdateAndDisplayMarketState()
        ' msMarketState is read after the update, so the debug text shows the state the form holds
        ' now.
        sDebugText &= "Market State: " & mfrmUI.msMarketState & vbCrLf

        '  Get Existing Trades in TradePlanManager (TradePlanManager.ThrottleTrades)
        colAllExistingTrades = goBrokerManager.TradePlanManager.ThrottleTrades

        '  If Equity <= 0, no need to auto trade!
        If goBrokerManager.DefaultBroker.DefaultAccount.CurrentEquity <= 0 Then Return False

        '  Determine if the switching interval has been reached
        bSwitchingTime = SwitchingTime(dOTNow, bStateChanged, nNumBarsUntilNextSwitch)
        ' UpdateAndDisplayMarketState has already written this label; it is overwritten with the
        ' countdown from this second SwitchingTime call.
        mfrmUI.lblOVBars.Text = "bars (" & nNumBarsUntilNextSwitch & ")."

        '  For each Tab:
        '  Verify Market Filter - if Market filter Failed, close trades
        '  Get, filter and rank the symbols to trade
        '  Fill colTradesToOpen with the positions to consider
        For nCurTabID As Integer = 0 To NumTabs() - 1
            ' Tab prefixes in the debug text appear only when there is more than one tab.
            sDebugText &= If(NumTabs() > 1, TabName(nCurTabID) & ": " & vbCrLf, "")
            Dim oThrottleSettings As ctlThrottleSettings = GetThrottleSettings(nCurTabID)

            '  Clear last iteration symbol screen
            colTradesToOpen.Add(nCurTabID, New SortedList(Of String, TypeThrottleTrade))
            ' colTradesPerTab is reused across tabs, so the previous tab's results are cleared.
            ' The new entry in colTradesToOpen stays empty unless this tab reaches the candidate
            ' step below.
            colTradesPerTab.Clear()

            ' ValidateData checks the whole form rather than this tab. A failure returns before
            ' the submission at the end of the pass, but closes already sent by the market filter
            ' step for earlier tabs stay submitted.
            If mfrmUI.ValidateData(sErrorMsg) = False Then
                sErrorMsg = If(NumTabs() > 1, TabName(nCurTabID) & ": ", "") & sErrorMsg
                Log("DoDefaultAutoTrade: Invalid Settings: " & sErrorMsg)
                Return False
            End If

            '  Verify Market Filter
            Dim sVBAMarketFilter As String = oThrottleSettings.txtVBAMarketFilter.Text.Trim
            ' An empty filter passes; otherwise the expression is evaluated on the current bar of
            ' the market symbol named in the settings.
            bPassMarketFilter = (sVBAMarketFilter.Length = 0 OrElse GetVBABool(sVBAMarketFilter, oThrottleSettings.txtMarketSymbol.Text, dOTNow, False, sErrorMsg))

            ' Errors are detected through the message rather than the return value, because
            ' GetVBABool returns False both for a failing filter and for an evaluation error.
            If sErrorMsg.Length > 0 Then
                sErrorMsg = If(NumTabs() > 1, TabName(nCurTabID) & ": ", "") & sErrorMsg
                Log("DoDefaultAutoTrade: MarketFilter GetVBABool Error: " & sErrorMsg)
                Return False
            End If
            If bPassMarketFilter = False Then
                Log("DoDefaultAutoTrade: MarketFilter Returns false")
                sDebugText &= "Market Filter returned False. Closing all open positions for Tab: " & nCurTabID + 1 & vbCrLf
                ' Closing on a failed filter happens immediately, whether or not it is switching
                ' time, and ignores bSubmitTrades, so even a pass run only for debug text submits
                ' these closes. The debug line above uses nCurTabID + 1, so tab 0 is reported as
                ' Tab 1.
                If GetThrottleSettings(nCurTabID).chkMarketFilterCloseExisting.Checked = True Then
                    goBrokerManager.TradePlanManager.SubmitPrivoTraTrades(FilterByTabID(colAllExistingTrades, nCurTabID), True, "", False)
                End If
            End If

            ' Candidates are gathered only at switching time and when the filter passes. Otherwise
            ' this tab's entry in colTradesToOpen stays empty, and in the second phase every
            ' existing tab trade then counts as unwanted when chkCloseTradesWhenSwitching is
            ' checked.
            If bSwitchingTime = True Then
                If bPassMarketFilter = True Then
                    '  Can calculate Max Total % to invest later (after getting amount of existing trades so we can close less trades)

                    '  Get Symbols to trade from Method
                    If Not MaxPercentToInvest(nCurTabID) > 0 Then
                        ' A zero or negative maximum skips symbol gathering and leaves this tab
                        ' with no candidates.
                        Continue For
                    Else
                        Dim sDebugMsg As String = ""
                        If GetSymbolsToTrade(nCurTabID, colTradesPerTab, sDebugMsg, sErrorMsg) = False Then
                            ' A Nothing message is treated as empty so the trim below cannot fail;
                            ' either way the whole pass stops here.
                            If sErrorMsg Is Nothing Then sErrorMsg = ""
                            If sErrorMsg.Trim.Length > 0 Then
                                sDebugText &= IIf(sDebugText.Trim.Length > 0, vbCrLf & vbCrLf, "") & "Failure: " & sErrorMsg
                            End If
                            Return False
                        End If
                        If sDebugMsg IsNot Nothing AndAlso sDebugMsg.Trim.Length > 0 Then
                            sDebugText &= IIf(sDebugText.Trim.Length > 0, vbCrLf & vbCrLf, "") & sDebugMsg
                        End If
                    End If

                    '  Perform any pre-method filtering on symbols to trade
                    If Me.SymbolFilterAndRankBeforeMethod = False Then
                        '  Filter based on VBASymbolFilter
                        '  if VBASymbolRanking available then Rank symbols in colSymbol 
                        Me.PerformSymbolFilteringAndRanking(oThrottleSettings, dOTNow, sDebugText, colTradesPerTab, sErrorMsg)
                    End If

                    '  Keep up to the requested number of symbols, in rank order
                    If Not (IsNumeric(oThrottleSettings.txtNumStocks.Text.Trim)) Then
                        ' A non-numeric count stops the whole pass without adding a message of its
                        ' own.
                        Return False
                    Else
                        ' The trimmed text converts implicitly, so a value such as "3.6" passes
                        ' IsNumeric and becomes 4.
                        Dim nNumStocks As Integer = oThrottleSettings.txtNumStocks.Text.Trim
                        '  Clear last iteration filtered symbols collection
                        colTradesToConsider.Clear()
                        ' colTradesPerTab is in rank order, so the first occurrence of each symbol
                        ' wins and the loop stops after nNumStocks distinct symbols: ranked A, B,
                        ' A, C with a count of 2 keeps A and B. The sorted list then orders the
                        ' survivors by symbol, so rank order does not carry past this cut.
                        For Each oTrade As TypeThrottleTrade In colTradesPerTab
                            Dim oSymbol As ZenveLor.tSymbol = oTrade.oSymbol
                            If Not colTradesToConsider.ContainsKey(oSymbol.sSymbol) Then colTradesToConsider.Add(oSymbol.sSymbol, oTrade)
                            If colTradesToConsider.Count >= nNumStocks Then Exit For
                        Next
                        For Each sSymbol As String In colTradesToConsider.Keys()
                            colTradesToOpen(nCurTabID).Add(sSymbol, colTradesToConsider(sSymbol))
                            sDebugText &= "Position to consider: " & colTradesToConsider(sSymbol).oSymbol.sSymbol & vbCrLf
                        Next
                    End If
                End If
            End If
        Next

        ' Outside a switching time the pass ends here with True and leaves both ByRef lists
        ' untouched, so AutoTrade and the debug handler see Nothing.
        If bSwitchingTime = True Then
            '  Get the current periodicity/compression
            moOTUtility.GetCurrentPC(nSwitchingPeriodicity, nSwitchingCompression)

            ' Accumulates each tab's starting usage as a fraction of equity, after the division
            ' below. Trades added later in the pass raise only their own tab's dTotalPercentSpent,
            ' not this total.
            Dim dPercentOfPortfoliotoInvest As Single  ' Total across all tabs
            For nCurTabID As Integer = 0 To NumTabs() - 1
                ' VB keeps a local declared inside a loop body across iterations, which is why
                ' dTotalPercentSpent is reset explicitly below rather than relying on its
                ' declaration.
                Dim nNumTradesToInvest As Integer        ' Per tab
                Dim dTotalPercentSpent As Single         ' Per tab
                ' Creating the entry up front lets the earlier-tab check further down index
                ' colTradesToEnter for every tab before the current one.
                If colTradesToEnter.ContainsKey(nCurTabID) = False Then colTradesToEnter.Add(nCurTabID, New SortedList(Of String, TypeThrottleTrade))
                dTotalPercentSpent = 0
                ' Each tab trade whose symbol is not a candidate is marked for closing. Its value
                ' at the last close is subtracted so freed money offsets the positions counted
                ' next: closing 100 shares last at 50 subtracts 5000. The amount stays in currency
                ' until the division by equity.
                If GetThrottleSettings(nCurTabID).chkCloseTradesWhenSwitching.Checked = True Then
                    '  Close Tab trades that are not among the positions to open
                    For Each oTrade As TypeThrottleTrade In FilterByTabID(colAllExistingTrades, nCurTabID).Values
                        If colTradesToOpen(nCurTabID).ContainsKey(oTrade.oSymbol.sSymbol) = False Then
                            colTradesToClose.Add(oTrade.oSymbol.sSymbol, oTrade)
                            sDebugText &= If(NumTabs() > 1, TabName(nCurTabID) & ": ", "") & "Closing Position: " & oTrade.oSymbol.sSymbol & vbCrLf
                            ' GetLastClose returns 0 when there is no data, so such a close frees
                            ' nothing in this tally.
                            Dim dLastPrice As Single = GetLastClose(oTrade.oSymbol, nSwitchingPeriodicity, nSwitchingCompression)
                            dTotalPercentSpent -= Math.Abs(dLastPrice * oTrade.nQuantity)
                        End If
                    Next
                End If

                '  Add up the funds already in the Tab's open positions
                For Each oTrade As TypeThrottleTrade In FilterByTabID(colAllExistingTrades, nCurTabID).Values
                    Dim oPos As ZenveLor.IPosition
                    ' Positions are looked up in the default account by symbol, country, exchange
                    ' and type. Stocks count at last price times closeable quantity, and other
                    ' types at margin times closeable quantity. Trades marked for closing above
                    ' are still counted here, which the earlier subtraction offsets.
                    Dim oPositionManager As ZenveLor.IPositionManager = goBrokerManager.DefaultBroker.OpenPositionCollection.Position(goBrokerManager.DefaultBroker.DefaultAccount.AccountName, oTrade.oSymbol.sSymbol, oTrade.oSymbol.sCountry, oTrade.oSymbol.sExchange, oTrade.oSymbol.nSymbolType)
                    If Not oPositionManager Is Nothing Then
                        If Not oPositionManager.Positions Is Nothing Then

                            '  Positions already open through current throttle
                            For Each oPos In oPositionManager.Positions
                                If oPos.SymbolType = enuSymbolType.enuSymbolTypeStock Then
                                    dTotalPercentSpent += CSng(Math.Abs(oPos.LastPrice * oPos.CloseableQuantity))
                                Else
                                    dTotalPercentSpent += CSng(Math.Abs(oPos.Margin * oPos.CloseableQuantity))
                                End If
                            Next

                        End If
                    End If
                Next

                '  Convert to percentage Based on Equity
                dTotalPercentSpent = dTotalPercentSpent / goBrokerManager.DefaultBroker.DefaultAccount.CurrentEquity
                ' Equity is known to be positive because of the early return, so the division
                ' turns the currency total into a fraction: 20000 used against 100000 equity gives
                ' 0.2.
                dPercentOfPortfoliotoInvest += dTotalPercentSpent

                ' Candidates are visited in symbol order, because colTradesToOpen holds sorted
                ' lists.
                For Each oTrade As TypeThrottleTrade In colTradesToOpen(nCurTabID).Values
                    Dim oSymbol As ZenveLor.tSymbol = oTrade.oSymbol

                    nNumTradesToInvest = GetThrottleSettings(nCurTabID).txtNumStocks.Text.Trim

                    '  Skip if number of existing Tab positions already open >= requested
                    If FilterByTabID(colAllExistingTrades, nCurTabID).Count - FilterByTabID(colTradesToClose, nCurTabID).Count + colTradesToEnter(nCurTabID).Count >= nNumTradesToInvest Then
                        ' The open count for the tab is existing tab trades, minus those being
                        ' closed, plus those already added in this pass. With 5 existing, 2
                        ' closing and 1 added against a limit of 4, the count is 4 and the
                        ' candidate is skipped.
                        sDebugText &= If(NumTabs() > 1, TabName(nCurTabID) & ": ", "") & "Reached max open positions." & vbCrLf
                        Continue For
                    End If

                    '  Skip if same symbol open in another throttle
                    Dim sVBAAllocation As String = GetThrottleSettings(nCurTabID).txtVBAAllocation.Text.Trim
                    ' The existence check below depends on ThrottleTrades being keyed in this
                    ' CreateKey format, and it looks across every throttle, not just this tab.
                    Dim sKey As String = CreateKey(goBrokerManager.DefaultBroker.Broker, goBrokerManager.DefaultBroker.DefaultAccount.AccountName, oSymbol.sSymbol, oSymbol.sCountry, oSymbol.sExchange, oSymbol.nSymbolType)

                    Dim bAlreadyOpen As Boolean = False
                    ' Only earlier tabs are checked, since later tabs have not added trades yet,
                    ' so the first tab in order that takes a symbol keeps it.
                    For nTempTabID As Integer = 0 To nCurTabID - 1
                        If colTradesToEnter(nTempTabID).ContainsKey(oSymbol.sSymbol) Then bAlreadyOpen = True
                    Next

                    If colAllExistingTrades.ContainsKey(sKey) = False AndAlso bAlreadyOpen = False Then
                        Dim sTradePlan As String
                        Dim bOptions As Boolean
                        Dim dQty As Integer, dQtyPercent As Single, dLastClose As Single, dMaxPercentToInvest As Single, dLastMargin As Single
                        dLastClose = GetLastClose(oSymbol, nSwitchingPeriodicity, nSwitchingCompression)
                        dMaxPercentToInvest = Me.MaxPercentToInvest(nCurTabID)
                        sTradePlan = GetThrottleSettings(nCurTabID).cmbTradeplan.SelectedItem.ToString

                        '  Get Quantity
                        '  Add Ticket to Trade Plan Manager for each that need to be created
                        Dim oNewPlanTemplate As ZenveLor.ITradePlanTemplate = Nothing
                        bOptions = False ' False = any other  True = OptionTypes
                        ' "(None)" uses no template. "(Strategy)" loads a signal template for the
                        ' symbol, falling back to the default template. Any other name is looked
                        ' up as a template.
                        If sTradePlan <> "(None)" Then
                            If sTradePlan = "(Strategy)" Then
                                oNewPlanTemplate = goBrokerManager.TradePlanManager.LoadSignalTemplate(oSymbol.sSymbol)
                                If oNewPlanTemplate Is Nothing Then oNewPlanTemplate = goBrokerManager.TradePlanManager.TradePlanTemplate(goBrokerManager.TradePlanManager.DefaultTemplate)
                            Else
                                oNewPlanTemplate = goBrokerManager.TradePlanManager.TradePlanTemplate(sTradePlan)
                            End If
                            If oNewPlanTemplate Is Nothing = False Then bOptions = oNewPlanTemplate.Target = ZenveLor.ITradePlanTemplate.enuTemplateTarget.enuStocksFutures
                        End If

                        ' When bOptions is set, the trade's own dMargin replaces the last close as
                        ' this trade's price.
                        If bOptions Then
                            dLastClose = oTrade.dMargin
                        End If

                        ' dQtyPercent is the per-unit amount GetQuantity divides equity by: the
                        ' trade's margin for bOptions or futures, and the last close otherwise.
                        ' dLastMargin receives the fraction of equity GetQuantity assigns to the
                        ' trade.
                        dLastMargin = 0
                        If bOptions OrElse oSymbol.nSymbolType = enuSymbolType.enuSymbolTypeFuture Then
                            dQtyPercent = oTrade.dMargin
                        Else
                            dQtyPercent = dLastClose
                        End If

                        ' Example with an empty allocation: equity 100000, four trades wanted and
                        ' a price of 50 give a fraction of 0.25 and a quantity of 500. Any failure
                        ' stops the pass, and trades accepted earlier in it are not submitted.
                        If GetQuantity(goBrokerManager.DefaultBroker.DefaultAccount.CurrentEquity, sVBAAllocation, oSymbol, dOTNow, nNumTradesToInvest, dQtyPercent, bOptions, dQty, dLastMargin, sErrorMsg) = False Then
                            sDebugText &= "Failed to get Quantity"
                            Return False
                        End If

                        ' Two limits apply in order: the portfolio-wide fraction must not pass 1,
                        ' then the tab's fraction must stay within its maximum. With 0.5 already
                        ' used in the tab, a new 0.25 and a maximum of 0.8, the total is 0.75,
                        ' which fits, so the trade is taken.
                        If dPercentOfPortfoliotoInvest + dLastMargin > 1 Then
                            sDebugText &= If(NumTabs() > 1, TabName(nCurTabID) & ": ", "") & "Trade on: " & oSymbol.sSymbol & " Not submitted.  Would result in total investment of over 100% of Equity." & vbCrLf
                        ElseIf dTotalPercentSpent + dLastMargin <= dMaxPercentToInvest Then
                            '  Add to the trades to open
                            If dQty <> 0 AndAlso oSymbol.nSymbolType <> enuSymbolType.enuSymbolTypeFuture Then
                                ' Only trades with a non-zero quantity that are not futures reach
                                ' here; the others pass the limit checks without being added or
                                ' charged against the tab budget.
                                dTotalPercentSpent += dLastMargin
                                sDebugText &= If(NumTabs() > 1, TabName(nCurTabID) & ": ", "") & "Opening Position: " & oSymbol.sSymbol & " (" & dQty & ")" & vbCrLf
                                ' The throttle ID tags the trade with its tab so FilterByTabID
                                ' finds it on later passes; the last close becomes its last price
                                ' and dQtyPercent its margin.
                                AddThrottleTrade(goBrokerManager.DefaultBroker.Broker, goBrokerManager.DefaultBroker.DefaultAccount.AccountName, colTradesToEnter(nCurTabID), oSymbol, oTrade.bLong, dQty, dLastClose, dQtyPercent, nSwitchingPeriodicity, nSwitchingCompression, GetThrottleID(nCurTabID))
                            End If
                        Else
                            sDebugText &= If(NumTabs() > 1, TabName(nCurTabID) & ": ", "") & "Trade on: " & oSymbol.sSymbol & " Not submitted.  Reached max percent to invest." & vbCrLf
                        End If
                    Else
                        sDebugText &= If(NumTabs() > 1, TabName(nCurTabID) & ": ", "") & "Opening Position: " & oSymbol.sSymbol & " Already Open" & vbCrLf
                    End If
                Next
            Next

            ' Closes are submitted first, as one batch across all tabs, then each tab's opens with
            ' that tab's trade plan.
            If bSubmitTrades = True Then
                '  If bSubmitTrades = True then submit all trades to be closed and opened
                goBrokerManager.TradePlanManager.SubmitPrivoTraTrades(colTradesToClose, True, "", False)
                For Each nTabID As Integer In colTradesToEnter.Keys()
                    Dim sTradePlan As String = GetThrottleSettings(nTabID).cmbTradeplan.SelectedItem.ToString
                    goBrokerManager.TradePlanManager.SubmitPrivoTraTrades(colTradesToEnter(nTabID), False, sTradePlan, True)
                Next
            Else
                '  If bSubmitTrades = False then assign passed by reference colAvailableTradesToOpen and colAvailableTradesToClose
                colAvailableTradesToClose = colTradesToClose
                ' Opens from every tab are merged and re-keyed with CreateKey. The earlier-tab
                ' check keeps one symbol from entering two tabs, so these keys do not collide.
                colAvailableTradesToOpen = New SortedList(Of String, TypeThrottleTrade)
                For Each nTabID As Integer In colTradesToEnter.Keys()
                    For Each oTrade As TypeThrottleTrade In colTradesToEnter(nTabID).Values()
                        oTrade.sTradePlan = GetThrottleSettings(nTabID).cmbTradeplan.SelectedItem.ToString
                        colAvailableTradesToOpen.Add(CreateKey(goBrokerManager.DefaultBroker.Broker, goBrokerManager.DefaultBroker.DefaultAccount.AccountName, oTrade.oSymbol.sSymbol, oTrade.oSymbol.sCountry, oTrade.oSymbol.sExchange, oTrade.oSymbol.nSymbolType), oTrade)
                    Next
                Next
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Rebuilds colRanked from the incoming list. Each trade must pass the symbol filter, and an
    ''' empty filter passes all. With no ranking expression the survivors keep their input order;
    ''' otherwise they are grouped by rank value and emitted by ascending or descending rank.
    ''' sErrorMsg ends up with only the last evaluation's message, since each GetVBABool and
    ''' GetVBAFloat call resets it.
    ''' </summary>
    Protected Sub PerformSymbolFilteringAndRanking(ByVal oThrottleSettings As ctlThrottleSettings, ByVal dOTNow As Date, ByRef sDebugText As String, ByRef colRanked As List(Of TypeThrottleTrade), ByRef sErrorMsg As String)
        Dim bVal As Boolean
        Dim pUnranked As New List(Of TypeThrottleTrade)
        Dim pChoppedTrinity As New List(Of TypeThrottleTrade)
        Dim sortRANKED As New SortedList(Of Single, List(Of TypeThrottleTrade))
        pUnranked.AddRange(colRanked)
        ' A fresh list is assigned rather than cleared, so the caller's ByRef variable receives
        ' the new result while pUnranked keeps the original items.
        colRanked = New List(Of TypeThrottleTrade)

        Dim fRank As Single
        Dim oStockTrade As TypeThrottleTrade
        Dim sSymbolFilterIndicator As String = oThrottleSettings.txtVBASymbolFilter.Text.Trim
        Dim sRankIndicator As String = oThrottleSettings.txtVBASymbolRanking.Text.Trim
        For Each oStockTrade In pUnranked
            Dim oSymbol As ZenveLor.tSymbol = oStockTrade.oSymbol
            bVal = GetVBABool(sSymbolFilterIndicator, oSymbol, dOTNow, False, sErrorMsg)
            If bVal = True Then
                If sRankIndicator.Length = 0 Then
                    colRanked.Add(oStockTrade)
                    sDebugText &= oSymbol.sSymbol & ": Passed Symbol Filter. Rank: VT FL" & vbCrLf
                Else
                    '  Group the trades by their rank value
                    If GetVBAFloat(sRankIndicator, oSymbol, dOTNow, False, fRank, sErrorMsg) = True Then
                        ' Ties share one list in input order: ranks A=2, B=5, C=2 come out as A,
                        ' C, B ascending and B, A, C descending. A trade whose rank cannot be
                        ' evaluated is left out.
                        If sortRANKED.ContainsKey(fRank) Then
                            pChoppedTrinity = sortRANKED(fRank)
                            pChoppedTrinity.Add(oStockTrade)
                            sortRANKED(fRank) = pChoppedTrinity
                        Else
                            pChoppedTrinity = New List(Of TypeThrottleTrade)
                            pChoppedTrinity.Add(oStockTrade)
                            sortRANKED.Add(fRank, pChoppedTrinity)
                        End If
                    End If
                    ' When the rank evaluation fails, GetVBAFloat has already reset fRank to 0, so
                    ' the log shows 0 for a trade that was dropped.
                    sDebugText &= oSymbol.sSymbol & ": Passed Symbol Filter. Rank: " & fRank & vbCrLf
                End If
            Else
                sDebugText &= oSymbol.sSymbol & ": Failed Symbol Filter" & vbCrLf
            End If
        Next

        If sRankIndicator.Length > 0 Then
            If oThrottleSettings.optRankDESC.Checked = True Then
                '  Rank = DESC order
                For Each pChoppedTrinity In sortRANKED.Values().Reverse
                    colRanked.AddRange(pChoppedTrinity)
                Next
            Else
                '  Rank = ASC order
                For Each pChoppedTrinity In sortRANKED.Values
                    colRanked.AddRange(pChoppedTrinity)
                Next
            End If
        End If
    End Sub

#Region "Date and Time"

    ''' <summary>
    ''' Reads the configured unit flags and their settings from the form, then tests bars, day of
    ''' week and market-state change in that order, returning True on the first match. Only the bar
    ''' check fills nNumBarsUntilNextSwitch, so it reads 0 when that flag is unset or when the bar
    ''' check leaves early.
    ''' </summary>
    Protected Function SwitchingTime(ByVal dOTNow As Date, ByVal bStateChanged As Boolean, ByRef nNumBarsUntilNextSwitch As Integer) As Boolean
        nNumBarsUntilNextSwitch = 0

        Dim nSwitchIntervalNum As Integer
        Dim nSwitchIntervalPeriodicity As enuPeriodicity, nSwitchIntervalCompression As Short
        Dim nSwitchIntervalDayOfWeek As DayOfWeek
        Dim nSwitchIntervalUnit As enuSwitching
        mfrmUI.GetInterval(nSwitchIntervalUnit, nSwitchIntervalNum, nSwitchIntervalDayOfWeek, nSwitchIntervalPeriodicity, nSwitchIntervalCompression)

        If nSwitchIntervalUnit And enuSwitching.enuSwitchBars Then
            If SwitchingTime_Bars(dOTNow, nNumBarsUntilNextSwitch, nSwitchIntervalNum) Then Return True
        End If

        If nSwitchIntervalUnit And enuSwitching.enuSwitchDayOfWeek Then
            If SwitchingTime_DayOfWeek(dOTNow, nSwitchIntervalPeriodicity, nSwitchIntervalCompression, nSwitchIntervalDayOfWeek) Then Return True
        End If

        If nSwitchIntervalUnit And enuSwitching.enuSwitchMarketState Then
            If bStateChanged = True Then Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Counts trade bars from mdStartDate to dOTNow, shifts the count by nNumSwitchingbars - 1 and
    ''' takes the remainder. With 5 bars per switch, counts of 0, 5 and 10 give a remainder of 4, so
    ''' one bar is left until the switch and the result is True; a count of 1 gives 5 bars to go. A
    ''' bar setting of zero makes Mod throw.
    ''' </summary>
    Private Function SwitchingTime_Bars(ByVal dOTNow As Date, ByRef nNumBarsUntilNextSwitch As Integer, ByVal nNumSwitchingbars As Integer) As Boolean
        Dim dtTradeDate As Date
        Dim nPeriodicity As enuPeriodicity, nCompression As Short
        moOTUtility.GetCurrentPC(nPeriodicity, nCompression)
        Dim nNumBars As Integer
        Dim sPrototype As String = "Throttle-SwitchingTime(" & dOTNow & ", " & nNumSwitchingbars & ", " & nPeriodicity.ToString & ", " & nCompression & ")"
        Dim oPeriodPC As INSTradePeriodPC = goTradePeriodMgr(nPeriodicity, nCompression)
        dtTradeDate = oPeriodPC.MakeTradeDate(dOTNow)
        ' In simulation, only a time that falls exactly on a trade date of the chart's periodicity
        ' is evaluated; other times return False with the countdown still 0.
        If goGlobals.Mode = enuMode.SIMULATION_MODE AndAlso dtTradeDate <> dOTNow Then
            Log(sPrototype & "; " & dtTradeDate & ": dDate <> dOTNow")
            Return False
        End If
        nNumBars = oPeriodPC.NumTradeBarsBetween(Me.mdStartDate, dOTNow)
        nNumBars = nNumBars + (nNumSwitchingbars - 1)

        nNumBarsUntilNextSwitch = nNumSwitchingbars - (nNumBars Mod nNumSwitchingbars)

        If nNumBarsUntilNextSwitch = 1 Then
            Log(sPrototype & "; Reached Switching Interval: " & nNumSwitchingbars & "x " & CPeriod.GetDescription(nPeriodicity, nCompression, nPeriodicity, nCompression, "", CPeriod.enuCPeriodDescription.enuNiceCase))
            Return True
        End If

        Log(sPrototype & "; NumBars: " & nNumBars)
        Return False
    End Function

    ''' <summary>
    ''' Weekly switching fires on the chosen weekday, or on the next day when the chosen weekday was
    ''' a holiday: with Monday chosen, a Tuesday after a Monday holiday switches. Monthly switching,
    ''' for compression 1 only, fires on the first chosen weekday of the month (days 1 to 7), or on
    ''' the day after it when that day was a holiday. Any other periodicity or compression throws
    ''' ArgumentException.
    ''' </summary>
    Private Function SwitchingTime_DayOfWeek(ByVal dOTNow As Date, ByVal nSwitchingPeriodicity As enuPeriodicity, ByVal nSwitchingCompression As Short, ByVal nSwitchingDayOfWeek As DayOfWeek) As Boolean
        Dim sPrototype As String = "Throttle-SwitchingTime(" & dOTNow & ", " & nSwitchingPeriodicity.ToString & ", " & nSwitchingCompression & ", " & nSwitchingDayOfWeek.ToString & ")"
        ' If Weekly or Monthly Switching, Is This the First Day of the Month/Week? If so, switch.
        If nSwitchingPeriodicity = enuPeriodicity.enuPeriodWeekly Then
            ' Exit Function returns the default False.
            If dOTNow.DayOfWeek <> nSwitchingDayOfWeek AndAlso (dOTNow.AddDays(-1).DayOfWeek <> nSwitchingDayOfWeek OrElse goTradePeriodMgr(enuPeriodicity.enuPeriodDaily, 1).IsHoliday(dOTNow.AddDays(-1)) = False) Then Exit Function

            If nSwitchingCompression > 1 Then
                Dim dSomeMondayUsedToCalcSwitchingWeeks As Date = mdStartDate
                Dim nDifDays As Integer = mdStartDate.DayOfWeek - nSwitchingDayOfWeek
                If nDifDays < 0 Then nDifDays += 7
                dSomeMondayUsedToCalcSwitchingWeeks = dSomeMondayUsedToCalcSwitchingWeeks.AddDays(nDifDays)
                Dim dtSwitchingWeeks As TimeSpan = dOTNow.Date.Subtract(dSomeMondayUsedToCalcSwitchingWeeks.Date)
                Dim nNumSwitchingWeeks As Double = dtSwitchingWeeks.TotalDays / 7
            End If
            Log(sPrototype & "; Reached " & nSwitchingCompression & "-Week Switching Interval (" & nSwitchingDayOfWeek.ToString & ")")
            Return True
        ElseIf nSwitchingPeriodicity = enuPeriodicity.enuPeriodMonthly And nSwitchingCompression = 1 Then
            'Monthly or Mid-Monthly
            If (dOTNow.Day > 7 OrElse dOTNow.DayOfWeek <> nSwitchingDayOfWeek) AndAlso (dOTNow.AddDays(-1).Day > 7 OrElse dOTNow.AddDays(-1).DayOfWeek <> nSwitchingDayOfWeek OrElse goTradePeriodMgr(enuPeriodicity.enuPeriodDaily, 1).IsHoliday(dOTNow.AddDays(-1)) = False) Then Exit Function
            Log(sPrototype & "; Reached Monthly Switching Interval (" & nSwitchingDayOfWeek.ToString & ")")
            Return True
        Else
            Throw New ArgumentException("Switching timeframe not implemented yet")
        End If
    End Function

#End Region

    ''' <summary>
    ''' Loads the configured market states, evaluates them on the previous and the current bar, and
    ''' for each bar picks the true state with the lowest StateIndex. Returns whether that pick
    ''' changed between the two bars, feeds the change into SwitchingTime, and changes the form's
    ''' displayed state only when a switch is due. Missing form parts or an empty evaluation return
    ''' False without touching the display.
    ''' </summary>
    Protected Friend Function UpdateAndDisplayMarketState() As Boolean
        If mfrmUI Is Nothing Then Return False
        If mfrmUI.lblOVBars Is Nothing Then Return False
        If mfrmUI.ctlPrivoTraMarketStates1 Is Nothing Then Return False

        Dim sErrorMsg As String = ""
        ' -1 marks that no true state has been found yet; after that only a lower StateIndex
        ' replaces the pick, so with X at index 2 and Y at index 0 both true, Y wins.
        Dim nSwitchingIntervalNum As Integer = -1
        Dim oIni As CIni = GetIni(mfrmUI.msType, mfrmUI.msSettings)
        Dim oMarketConditions As SortedList(Of String, CPrivoTraMarketState) = CPrivoTraMarketStates.GetMarketStateConditions(oIni)
        ' The ini is needed only to read the conditions and is disposed right away.
        oIni.Dispose()

        Dim dicInputSignals As SortedList(Of String, Boolean)
        ' If no state is true on the previous bar this stays Nothing. VB string comparison treats
        ' Nothing as empty, so having no true state on either bar counts as unchanged.
        Dim sPrevMarketState As String
        Dim sCurMarketState As String = ""

        dicInputSignals = CalculateMarketStates(oMarketConditions, goGlobals.OT_Now, True, sErrorMsg)
        If dicInputSignals Is Nothing OrElse dicInputSignals.Count = 0 Then Return False
        For Each sState As String In dicInputSignals.Keys
            If dicInputSignals(sState) = True Then
                If nSwitchingIntervalNum = -1 OrElse oMarketConditions(sState).StateIndex < nSwitchingIntervalNum Then
                    nSwitchingIntervalNum = oMarketConditions(sState).StateIndex
                    sPrevMarketState = sState
                End If
            End If
        Next

        dicInputSignals = CalculateMarketStates(oMarketConditions, goGlobals.OT_Now, False, sErrorMsg)
        If dicInputSignals Is Nothing OrElse dicInputSignals.Count = 0 Then Return False
        nSwitchingIntervalNum = -1
        sCurMarketState = ""
        For Each sState As String In dicInputSignals.Keys
            If dicInputSignals(sState) = True Then
                If nSwitchingIntervalNum = -1 OrElse oMarketConditions(sState).StateIndex < nSwitchingIntervalNum Then
                    nSwitchingIntervalNum = oMarketConditions(sState).StateIndex
                    sCurMarketState = sState
                End If
            End If
        Next

        Dim bResult As Boolean = sCurMarketState <> sPrevMarketState

        Dim bInterval As Boolean
        Dim nNumBarsUntilNextSwitch As Integer
        ' SwitchingTime is evaluated here and again by DoDefaultAutoTrade in the same pass, each
        ' time with the change flag computed above.
        bInterval = SwitchingTime(goGlobals.OT_Now, bResult, nNumBarsUntilNextSwitch)

        mfrmUI.lblOVBars.Text = "bars (" & nNumBarsUntilNextSwitch & ")."

        ' Settings are saved, the new state displayed and settings reloaded only when the current
        ' state differs from the form's and a switch is due. Otherwise the display keeps the
        ' form's existing state while showing the fresh signals.
        If sCurMarketState <> mfrmUI.msMarketState AndAlso bInterval <> False Then
            mfrmUI.SaveSettings()
            mfrmUI.ctlPrivoTraMarketStates1.DisplayActiveMarketStates(dicInputSignals, sCurMarketState)
            mfrmUI.LoadSettings()
        Else
            mfrmUI.ctlPrivoTraMarketStates1.DisplayActiveMarketStates(dicInputSignals, mfrmUI.msMarketState)
        End If

        Return bResult

    End Function

    ''' <summary>
    ''' Returns one flag per condition, keyed by its MarketStateName and so in name order. A
    ''' condition without an indicator is always True; one with an indicator but no market symbol is
    ''' False and adds an error line. Errors are appended rather than fatal, so every row still gets
    ''' a flag.
    ''' </summary>
    Protected Function CalculateMarketStates(ByVal colMarketConditions As SortedList(Of String, CPrivoTraMarketState), ByVal dOTNow As Date, ByVal bPreviousBar As Boolean, ByRef sErrorMsg As String) As SortedList(Of String, Boolean)
        Dim bResult As Boolean
        Dim sortCalculatedSignals As New SortedList(Of String, Boolean)
        sErrorMsg = String.Empty

        For Each oRow As CPrivoTraMarketState In colMarketConditions.Values

            '  Market States without an indicator are always True
            If oRow.VBAIndicator.Length = 0 Then
                bResult = True
            ElseIf oRow.MarketSymbol.Length > 0 Then
                '  Use OmniTrader Indicator Structure
                Dim sErrorMsgInvVBA As String = String.Empty
                bResult = GetVBABool(oRow.VBAIndicator, oRow.MarketSymbol, dOTNow, bPreviousBar, sErrorMsgInvVBA)
                If sErrorMsgInvVBA <> String.Empty Then sErrorMsg &= oRow.MarketStateName & ": " & sErrorMsgInvVBA & vbCrLf
            Else
                sErrorMsg &= oRow.MarketStateName & ": market symbol not defined!" & vbCrLf
                bResult = False
            End If

            sortCalculatedSignals.Add(oRow.MarketStateName, bResult)

        Next

        Return sortCalculatedSignals
    End Function

    ''' <summary>
    ''' Resolves the fraction of equity for one trade: an empty allocation spreads equity evenly
    ''' over nNumTrades, a numeric one is a percent, and anything else is an indicator whose value
    ''' is used directly as the fraction. The quantity is equity times fraction over price, rounded
    ''' by CInt: 100000 times 0.25 over 33 gives 757.58, so 758.
    ''' </summary>
    Protected Function GetQuantity(ByVal dTotalEquity As Double, ByVal sVBAAllocation As String, ByVal tSymbol As ZenveLor.tSymbol, ByVal dOTNow As Date, ByVal nNumTrades As Integer, ByVal dLastClose As Single, ByVal bOptions As Boolean, ByRef nQuantity As Integer, ByRef fPercentToInvest As Single, ByRef sErrorMsg As String) As Boolean
        nQuantity = 0
        fPercentToInvest = 0
        sErrorMsg = ""

        ' A zero price returns success with quantity and fraction both 0, and the caller then
        ' skips the trade because its quantity is 0.
        If dLastClose = 0 Then Return True
        If nNumTrades = 0 Then
            sErrorMsg = "NumTrades should not be zero."
            Return False
        End If

        If sVBAAllocation.Length = 0 Then
            ' 1.0F keeps the division in floating point, so four trades give 0.25 each.
            fPercentToInvest = 1.0F / nNumTrades
        ElseIf IsNumeric(sVBAAllocation) Then
            fPercentToInvest = CSng(sVBAAllocation) / 100
        Else
            If GetVBAFloat(sVBAAllocation, tSymbol, dOTNow, False, fPercentToInvest, sErrorMsg) = False Then Return False
        End If

        nQuantity = CInt(dTotalEquity * fPercentToInvest / dLastClose)

        ' With bOptions set, at least 100 units are taken. Futures are floored to whole lots when
        ' the data object has a positive lot size, so 758 with a lot of 100 becomes 700.
        If bOptions = True Then
            If nQuantity < 100 Then nQuantity = 100
        ElseIf tSymbol.nSymbolType = enuSymbolType.enuSymbolTypeFuture Then
            Dim dp As ZenveLor.CNSDPBase = moDataManager.GetDP(tSymbol.sSymbol, tSymbol.sCountry, tSymbol.sExchange, tSymbol.nSymbolType, goGlobals.MainPeriodicity, goGlobals.MainCompression)
            If dp Is Nothing = False AndAlso dp.ProfitData Is Nothing = False AndAlso dp.ProfitData.LotSize > 0 Then
                nQuantity = CInt(Math.Floor(nQuantity / dp.ProfitData.LotSize) * dp.ProfitData.LotSize)
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Keeps the original keys and selects the trades whose throttle ID matches this tab's,
    ''' ignoring case.
    ''' </summary>
    Private Function FilterByTabID(ByVal colTrades As SortedList(Of String, TypeThrottleTrade), ByVal nTabID As Integer) As SortedList(Of String, TypeThrottleTrade)
        Dim colFilteredTrades As New SortedList(Of String, TypeThrottleTrade)
        Dim sThrottleID As String = GetThrottleID(nTabID)

        For Each sSymbol As String In colTrades.Keys
            If StrComp(colTrades(sSymbol).sThrottleID, sThrottleID, vbTextCompare) = 0 Then
                colFilteredTrades.Add(sSymbol, colTrades(sSymbol))
            End If
        Next

        Return colFilteredTrades
    End Function

    ''' <summary>
    ''' With one tab the ID is just Name; with several it is Name followed by ": " and the tab name,
    ''' for example Name &amp; ": 1" for tab 1.
    ''' </summary>
    Private Function GetThrottleID(ByVal nTabID As Integer) As String
        Return Me.Name & IIf(NumTabs() > 1, ": " & TabName(nTabID), "")
    End Function

    ''' <summary>
    ''' A blank symbol is an error. Otherwise the name is resolved through ResolveSymbolEx, and the
    ''' second symbol it fills is the one evaluated.
    ''' </summary>
    Protected Function GetVBABool(ByVal sVBAIndicator As String, ByVal sSymbol As String, ByVal dOTNow As Date, ByVal bPreviousBar As Boolean, ByRef sErrorMsg As String) As Boolean
        Dim tActualSymbol As New ZenveLor.tSymbol
        Dim tSuppliedSymbol As New ZenveLor.tSymbol
        If sSymbol.Trim.Length = 0 Then
            sErrorMsg = "Market Symbol needs to be defined"
            Return False
        End If
        goOTProcessCallback.ResolveSymbolEx(sSymbol, "", "", -1, tActualSymbol, tSuppliedSymbol)
        Return GetVBABool(sVBAIndicator, tSuppliedSymbol, dOTNow, bPreviousBar, sErrorMsg)
    End Function

    Protected Function GetVBABool(ByVal sVBAIndicator As String, ByVal tSymbol As ZenveLor.tSymbol, ByVal dOTNow As Date, ByVal bPreviousBar As Boolean, ByRef sErrorMsg As String) As Boolean
        sErrorMsg = ""
        ' An empty expression counts as passing; otherwise any non-zero value is True, so 0.5
        ' passes and 0 fails.
        If sVBAIndicator.Trim.Length = 0 Then Return True

        Dim fValue As Single
        If Not GetVBAFloat(sVBAIndicator, tSymbol, dOTNow, bPreviousBar, fValue, sErrorMsg) Then Return False

        Return fValue <> 0
    End Function

    ''' <summary>
    ''' Computes the indicator series for the symbol on the chart's current timeframe and returns
    ''' the value at dOTNow or at the bar before it. In simulation the series and its data object
    ''' are cached under sUniqueKey, so later calls with the same expression, symbol and timeframe
    ''' only look up the record.
    ''' </summary>
    Protected Function GetVBAFloat(ByVal sVBAIndicator As String, ByVal tSymbol As ZenveLor.tSymbol, ByVal dOTNow As Date, ByVal bPreviousBar As Boolean, ByRef fValue As Single, ByRef sErrorMsg As String) As Boolean
        Dim bResult As Boolean
        Dim oInd As ZenveLor.CIndicatorBase
        Dim pmr() As Single = Nothing, eFilter() As Single
        Dim nCurRec As Integer
        Dim nParams As List(Of Single)
        Dim sIndicator As String
        Dim p As Integer
        Dim nPeriodicity As enuPeriodicity
        Dim nCompression As Short
        Dim oDPBase As ZenveLor.CNSDPBase
        Dim bMeasurementFound As Boolean
        Dim sUniqueKey As String

        fValue = 0
        sErrorMsg = ""

        If sVBAIndicator.Trim.Length = 0 Then
            sErrorMsg = "No VBA Indicator defined."
            Return False
        End If

        moOTUtility.GetCurrentPC(nPeriodicity, nCompression)
        ' The key names the chart's current timeframe, so each timeframe keeps its own series.
        sUniqueKey = sVBAIndicator & ";" & tSymbol.sSymbol & ";" & tSymbol.sCountry & ";" & tSymbol.sExchange & ";" & tSymbol.nSymbolType & ";" & nPeriodicity.ToString & ";" & nCompression.ToString

        If goGlobals.Mode = enuMode.SIMULATION_MODE Then
            If mlistMeasurements.ContainsKey(sUniqueKey) Then
                pmr = mlistMeasurements(sUniqueKey)
                oDPBase = mlistDPs(sUniqueKey)
                bMeasurementFound = True
            End If
        End If

        If Not bMeasurementFound Then
            ' A data object with fewer than two records is treated as having no data.
            oDPBase = moDataManager.GetDP(tSymbol.sSymbol, tSymbol.sCountry, tSymbol.sExchange, tSymbol.nSymbolType, nPeriodicity, nCompression)
            If oDPBase.NumRec <= 1 Then
                sErrorMsg = "No Data For Symbol (" & tSymbol.sSymbol & ")"
                Return False
            End If

            ' The expression is split into a name and numeric parameters. The name is tried first
            ' with the engine library; failing that, the full expression is passed with a
            ' "VBAIndicator." prefix.
            If ParseIndicatorFormula(sVBAIndicator, sIndicator, nParams, sErrorMsg) = False Then Return False

            oInd = ZenveLor.modMain.goIVotingEngineLib.CreateIndicatorObjectByName(sIndicator)
            If oInd Is Nothing Then
                oInd = moOTUtility.CreateIndicator("VBAIndicator." & sVBAIndicator)
            End If
            If oInd Is Nothing Then
                sErrorMsg = "Failed to create Indicator: '" & sVBAIndicator & "'."
                Return False
            End If

            '  Force Parameters on Indicator
            '  Use OmniTrader Indicator Structure
            Try
                ' The parameter count must match exactly, so "X(14)" fails against an indicator
                ' that takes two parameters.
                If oInd.NumParameters <> nParams.Count Then
                    sErrorMsg = String.Format("Error: Number of parameters entered ({0}) doesn't match the number of indicator required parameters ({1})", nParams.Count, oInd.NumParameters)
                    Return False
                End If
                For p = 0 To oInd.NumParameters - 1
                    oInd.ParameterValue(p) = nParams(p)
                Next

                ' Both arrays are sized to the record count so every record index has a value;
                ' only pmr is read afterwards.
                ReDim pmr(oDPBase.NumRec - 1), eFilter(oDPBase.NumRec - 1)
                Dim bSeperateArrays As Boolean
                If oInd.GetEntryFilterData(oDPBase, moOTUtility.IndicatorLib, pmr, eFilter, bSeperateArrays) = False Then
                    sErrorMsg = "Indicator calculation failed (" & sVBAIndicator & ")"
                    Return False
                End If
            Finally
                ' Finally also runs for the Return statements inside Try, so once the indicator is
                ' created it is disposed on every path.
                oInd.Dispose()
            End Try

            ' Only successful results are cached, and only in simulation; outside it the series is
            ' recomputed on every call.
            If goGlobals.Mode = enuMode.SIMULATION_MODE Then
                mlistDPs.Add(sUniqueKey, oDPBase)
                mlistMeasurements.Add(sUniqueKey, pmr)
            End If
        End If

        nCurRec = oDPBase.FindRecordByDate(dOTNow)
        ' The record must be at index 1 or above and inside the series, which also guarantees that
        ' pmr(nCurRec - 1) exists for the previous bar. A cached series shorter than the data
        ' object's current records fails here instead of indexing past its end.
        If nCurRec <= 0 OrElse nCurRec >= pmr.Length Then
            sErrorMsg = "Failed to find record by date"
            Return False
        End If

        If bPreviousBar = True AndAlso nCurRec > 0 Then
            fValue = pmr(nCurRec - 1)
        Else
            fValue = pmr(nCurRec)
        End If

        Return True
    End Function

    ''' <summary>
    ''' Splits "Name(p1, p2, ...)" into the name and numeric parameters: "X(14, 2.5)" gives X with
    ''' 14 and 2.5, while "X" and "X()" give X with none. A leading "(", a missing or misplaced ")"
    ''' or a non-numeric parameter returns False with a message. Because the method is Shared, it
    ''' needs no instance.
    ''' </summary>
    Public Shared Function ParseIndicatorFormula(ByVal sIndicatorFormula As String, ByRef sIndicatorName As String, ByRef oIndicatorParams As List(Of Single), ByRef sErrorMsg As String) As Boolean
        Const sPROCEDURE As String = "ParseIndicatorFormula"
        Dim sPrototype As String = ""
        Try
            sIndicatorFormula = sIndicatorFormula.Trim
            oIndicatorParams = New List(Of Single)
            sIndicatorName = sIndicatorFormula

            Dim aParams() As String
            Dim fValue As Single
            Dim nParamCount As Integer

            Dim nOpenParanthesisPos As Integer = sIndicatorFormula.IndexOf("(")
            If nOpenParanthesisPos < 0 Then
                'no paranthesis
                Return True
            ElseIf nOpenParanthesisPos = 0 Then
                'invalid: starts with open paranthesis
                sErrorMsg = "Sintax error: indicator can't start with paranthesis."
                Return False
            End If

            Dim nClosedParanthesisPos As Integer = sIndicatorFormula.IndexOf(")")
            ' IndexOf returns -1 when ")" is absent, and because "(" sits at index 1 or later, a
            ' ")" at 0 or 1 cannot close it either.
            If nClosedParanthesisPos <= 1 Then
                'invalid: no closed paranthesis
                sErrorMsg = "Sintax error: closing paranthesis not found/invalid."
                Return False
            End If

            If nOpenParanthesisPos > nClosedParanthesisPos Then
                sErrorMsg = "Sintax error: closing paranthesis before closing paranthesis."
                Return False
            End If

            ' The first ")" must be the last character, so "X(1))" and "X(1)+2" both fail.
            If nClosedParanthesisPos <> sIndicatorFormula.Length - 1 Then
                sErrorMsg = "Sintax error: closing paranthesis must be the last in the indicator formula."
                Return False
            End If

            sIndicatorName = sIndicatorFormula.Substring(0, nOpenParanthesisPos)


            Dim sParams As String = sIndicatorFormula.Substring(nOpenParanthesisPos + 1, nClosedParanthesisPos - nOpenParanthesisPos - 1)
            If sParams.Trim = String.Empty Then Return True

            ' Parameters are split on commas and parsed with Single.TryParse, which follows the
            ' current culture's number format.
            aParams = sParams.Split(","c)
            For nParamCount = 0 To aParams.Length - 1
                If Not Single.TryParse(aParams(nParamCount).Trim, fValue) Then
                    sErrorMsg = "Sintax error: invalid numeric parameter - " & aParams(nParamCount)
                    Return False
                End If

                oIndicatorParams.Add(fValue)
            Next

            Return True
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sPrototype)
            ' After a caught exception the function ends without a Return and so yields False.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPrototype, False)
        End Try
    End Function

    ''' <summary>
    ''' Asks the utility for the current signal and pattern lists and keeps only the active entries
    ''' that are not groups; the inactive lists and pattern arrays are filled but not used. The
    ''' arrays start empty rather than Nothing before they are passed.
    ''' </summary>
    Protected Function GetAllSymbols() As List(Of ZenveLor.tSymbol)
        Dim oRetVal As New List(Of ZenveLor.tSymbol)
        Dim oActiveSymbols As ZenveLor.tSymbol() = New ZenveLor.tSymbol() {}
        Dim oInactiveSymbols As ZenveLor.tSymbol() = New ZenveLor.tSymbol() {}
        Dim aActivePatternsUp As ZenveLor.enuSignals() = New ZenveLor.enuSignals() {}
        Dim aInactivePatternsUp As ZenveLor.enuSignals() = New ZenveLor.enuSignals() {}
        Dim aActivePatternsDn As ZenveLor.enuPatternDirection() = New ZenveLor.enuPatternDirection() {}
        Dim aInactivePatternsDn As ZenveLor.enuPatternDirection() = New ZenveLor.enuPatternDirection() {}
        Dim aActivePatternsColr As String() = New String() {}
        Dim aInactivePatternsColr As String() = New String() {}
        Dim bUsed As Boolean
        moOTUtility.GetCurrentSignalsAndPatterns(oActiveSymbols, aActivePatternsUp, aActivePatternsDn, aActivePatternsColr, oInactiveSymbols, aInactivePatternsUp, aInactivePatternsDn, aInactivePatternsColr, bUsed)

        Dim oSymbol As ZenveLor.tSymbol
        If Not oActiveSymbols Is Nothing Then
            For Each oSymbol In oActiveSymbols
                If oSymbol.nSymbolType <> ZenveLor.enuSymbolType.enuSymbolTypeGroup Then _
                    oRetVal.Add(oSymbol)
            Next
        End If

        Return oRetVal
    End Function

    ''' <summary>
    ''' Makes the same query as GetAllSymbols but keeps only the active group entries.
    ''' </summary>
    Protected Function GetAllGroups() As List(Of ZenveLor.tSymbol)
        Dim oRetVal As New List(Of ZenveLor.tSymbol)
        Dim oActiveSymbols As ZenveLor.tSymbol() = New ZenveLor.tSymbol() {}
        Dim oInactiveSymbols As ZenveLor.tSymbol() = New ZenveLor.tSymbol() {}
        Dim aActivePatternsUp As ZenveLor.enuSignals() = New ZenveLor.enuSignals() {}
        Dim aInactivePatternsUp As ZenveLor.enuSignals() = New ZenveLor.enuSignals() {}
        Dim aActivePatternsDn As ZenveLor.enuPatternDirection() = New ZenveLor.enuPatternDirection() {}
        Dim aInactivePatternsDn As ZenveLor.enuPatternDirection() = New ZenveLor.enuPatternDirection() {}
        Dim aActivePatternsColr As String() = New String() {}
        Dim aInactivePatternsColr As String() = New String() {}
        Dim bUsed As Boolean
        moOTUtility.GetCurrentSignalsAndPatterns(oActiveSymbols, aActivePatternsUp, aActivePatternsDn, aActivePatternsColr, oInactiveSymbols, aInactivePatternsUp, aInactivePatternsDn, aInactivePatternsColr, bUsed)

        Dim oSymbol As ZenveLor.tSymbol
        If Not oActiveSymbols Is Nothing Then
            For Each oSymbol In oActiveSymbols
                If oSymbol.nSymbolType = ZenveLor.enuSymbolType.enuSymbolTypeGroup Then _
                    oRetVal.Add(oSymbol)
            Next
        End If

        Return oRetVal
    End Function

    ''' <summary>
    ''' Keeps active non-group symbols whose group equals sGroup, ignoring case, or starts with
    ''' sGroup followed by a space: "Tech" matches "Tech" and "Tech Large" but not "Technology".
    ''' </summary>
    Protected Function GetGroupSymbols(ByVal sGroup As String) As List(Of ZenveLor.tSymbol)
        Dim oRetVal As New List(Of ZenveLor.tSymbol)
        Dim oActiveSymbols As ZenveLor.tSymbol() = New ZenveLor.tSymbol() {}
        Dim oInactiveSymbols As ZenveLor.tSymbol() = New ZenveLor.tSymbol() {}
        Dim aActivePatternsUp As ZenveLor.enuSignals() = New ZenveLor.enuSignals() {}
        Dim aInactivePatternsUp As ZenveLor.enuSignals() = New ZenveLor.enuSignals() {}
        Dim aActivePatternsDn As ZenveLor.enuPatternDirection() = New ZenveLor.enuPatternDirection() {}
        Dim aInactivePatternsDn As ZenveLor.enuPatternDirection() = New ZenveLor.enuPatternDirection() {}
        Dim aActivePatternsColr As String() = New String() {}
        Dim aInactivePatternsColr As String() = New String() {}
        Dim bUsed As Boolean
        moOTUtility.GetCurrentSignalsAndPatterns(oActiveSymbols, aActivePatternsUp, aActivePatternsDn, aActivePatternsColr, oInactiveSymbols, aInactivePatternsUp, aInactivePatternsDn, aInactivePatternsColr, bUsed)

        Dim oSymbol As ZenveLor.tSymbol
        If Not oActiveSymbols Is Nothing Then
            For Each oSymbol In oActiveSymbols
                If StrComp(oSymbol.sGroup, sGroup, CompareMethod.Text) = 0 OrElse oSymbol.sGroup.StartsWith(sGroup & " ") Then _
                    If oSymbol.nSymbolType <> ZenveLor.enuSymbolType.enuSymbolTypeGroup Then _
                        oRetVal.Add(oSymbol)
            Next
        End If

        Return oRetVal
    End Function

    ''' <summary>
    ''' Returns 0 when there is no data object or it has fewer than two records; otherwise returns
    ''' the last close from GetLastBarInfo, narrowed from Double to Single.
    ''' </summary>
    Protected Function GetLastClose(ByVal tSymbol As ZenveLor.tSymbol, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Single
        Dim dLastDate As Date
        Dim dLastClose As Double
        Dim nLastRec As Integer
        Dim oDP As ZenveLor.CNSDPBase = moDataManager.GetDP(tSymbol.sSymbol, tSymbol.sCountry, tSymbol.sExchange, tSymbol.nSymbolType, nPeriodicity, nCompression)
        If oDP Is Nothing OrElse oDP.NumRec <= 1 Then Return 0
        moDataManager.GetLastBarInfo(oDP, True, nLastRec, dLastDate, dLastClose)

        Return dLastClose
    End Function

    ''' <summary>
    ''' Builds one trade record, sets dFundsNeeded to the absolute value of margin times quantity,
    ''' and adds it keyed by bare symbol, so adding the same symbol twice to one list makes Add
    ''' throw.
    ''' </summary>
    Protected Sub AddThrottleTrade(ByVal sBroker As String, ByVal sAccountName As String, ByVal colTrades As SortedList(Of String, ZenveLor.TypeThrottleTrade), ByVal oSymbol As ZenveLor.tSymbol, ByVal bLong As Boolean, ByVal nQuantity As Integer, ByVal dLastClose As Decimal, ByVal dMargin As Decimal, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sThrottleID As String)
        Dim oDMEOrder As New ZenveLor.TypeThrottleTrade
        oDMEOrder.sBroker = sBroker
        oDMEOrder.sAccount = sAccountName
        oDMEOrder.oSymbol = oSymbol
        oDMEOrder.nPeriodicity = nPeriodicity
        oDMEOrder.nCompression = nCompression
        oDMEOrder.sThrottleID = sThrottleID
        oDMEOrder.bLong = bLong
        oDMEOrder.nQuantity = nQuantity
        oDMEOrder.dLastPrice = dLastClose
        oDMEOrder.dMargin = dMargin
        oDMEOrder.dFundsNeeded = Math.Abs(oDMEOrder.dMargin * nQuantity)

        colTrades.Add(oDMEOrder.oSymbol.sSymbol, oDMEOrder)
    End Sub

    ''' <summary>
    ''' Joins the six parts with semicolons, and the enum is concatenated as its number. The same
    ''' format serves the existing-trade lookup, the merged open list and the exit list.
    ''' </summary>
    Friend Shared Function CreateKey(ByVal sBroker As String, ByVal sAccount As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As String
        Return sBroker & ";" & sAccount & ";" & sSymbol & ";" & sCountry & ";" & sExchange & ";" & nSymbolType
    End Function

    ''' <summary>
    ''' Opens the ".otd" file named after sType in the folder AppPath\PrivoTra\sType\sSettings,
    ''' creating the folder first if needed. The caller owns the returned object and disposes it.
    ''' </summary>
    Public Shared Function GetIni(ByVal sType As String, ByVal sSettings As String) As CIni
        Const sPROCEDURE As String = "GetIni"
        Dim sPrototype As String = ""
        Dim oRetVal As CIni
        Try
            If Not IO.Directory.Exists(AppPath() & "\PrivoTra\" & sType & "\" & sSettings & "\") Then
                IO.Directory.CreateDirectory(AppPath() & "\PrivoTra\" & sType & "\" & sSettings & "\")
            End If
            oRetVal = New CIni(AppPath() & "\PrivoTra\" & sType & "\" & sSettings & "\" & sType & ".otd", "Ini")
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sPrototype)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPrototype, False)
        End Try

        Return oRetVal
    End Function


#Region "MenuSub Events"
    ''' <summary>
    ''' Saves settings and drops the form reference, which detaches the event handlers and makes
    ''' Active False; the next Initialize then builds a new form.
    ''' </summary>
    Private Sub mfrmUI_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles mfrmUI.FormClosing
        Const sPROCEDURE As String = "mfrmThrottleUI_FormClosing"
        Dim sPrototype As String = ""
        Try

            If mfrmUI Is Nothing Then Return
            mfrmUI.SaveSettings()
            mfrmUI = Nothing

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sPrototype)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPrototype, True)
        End Try
    End Sub

    ''' <summary>
    ''' Produces debug text by running a full pass with bSubmitTrades False and discarding its trade
    ''' lists. Closes triggered by a failing market filter with chkMarketFilterCloseExisting checked
    ''' are still submitted during this pass.
    ''' </summary>
    Private Sub mfrmUI_GetDebugInfo(ByRef sDebugText As String) Handles mfrmUI.GetDebugInfo
        Const sPROCEDURE As String = "mfrmThrottleUI_GetDebugInfo"
        Dim sPrototype As String = ""
        Try

            sDebugText = ""
            If mfrmUI Is Nothing Then Exit Sub

            Dim colAvailableTradesToOpen As SortedList(Of String, TypeThrottleTrade)
            Dim colAvailableTradesToClose As SortedList(Of String, TypeThrottleTrade)
            Dim sErrorMsg As String
            DoDefaultAutoTrade(goGlobals.OT_Now(), False, colAvailableTradesToOpen, colAvailableTradesToClose, sDebugText, sErrorMsg)

            If sDebugText.Trim.Length = 0 Then sDebugText = "Debug information is not available for this method."

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sPrototype)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPrototype, True)
        End Try
    End Sub

    ''' <summary>
    ''' Asking for the state already shown does nothing. Otherwise the outgoing state's settings are
    ''' saved before the new state is set and its settings loaded.
    ''' </summary>
    Private Sub mfrmUI_ThrottleDisplayMarketState(ByVal sMarketState As String) Handles mfrmUI.ThrottleDisplayMarketState
        Const sPROCEDURE As String = "mfrmThrottleUI_ThrottleDisplayMarketState"
        Dim sPrototype As String = ""
        Try

            If mfrmUI.msMarketState = sMarketState Then Exit Sub

            mfrmUI.SaveSettings()
            mfrmUI.msMarketState = sMarketState
            mfrmUI.LoadSettings()

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sPrototype)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPrototype, True)
        End Try
    End Sub

    Private Sub mfrmUI_ThrottleEnterTrades(ByVal bAutoTrade As Boolean) Handles mfrmUI.ThrottleEnterTrades
        Const sPROCEDURE As String = "mfrmThrottleUI_ThrottleEnterTrades"
        Dim sPrototype As String = ""
        Try

            ' The form's flag is passed on as bAutoPlay.
            AutoTrade(bAutoTrade)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sPrototype)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPrototype, True)
        End Try
    End Sub

    ''' <summary>
    ''' Gathers every throttle trade in the default account, matching the account name without
    ''' regard to case and without filtering by throttle ID, and re-keys each with CreateKey and the
    ''' default broker. Auto mode submits them all for closing at once; manual mode shows the orders
    ''' dialog with this close list and no opens.
    ''' </summary>
    Private Sub mfrmUI_ThrottleExitTrades(ByVal bAutoTrade As Boolean) Handles mfrmUI.ThrottleExitTrades
        Const sPROCEDURE As String = "mfrmThrottleUI_ThrottleExitTrades"
        Dim sPrototype As String = ""
        Try
            If mfrmUI Is Nothing Then Return

            Dim sortAllExistingTrades As SortedList(Of String, TypeThrottleTrade) '  Get ThrottleTrades
            sortAllExistingTrades = goBrokerManager.TradePlanManager.ThrottleTrades

            Dim sortExistingTrades As SortedList(Of String, TypeThrottleTrade)
            Dim sKey As String
            If sortAllExistingTrades Is Nothing = False Then
                '  Filter by the default account
                sortExistingTrades = New SortedList(Of String, TypeThrottleTrade)
                For Each oTrade As TypeThrottleTrade In sortAllExistingTrades.Values
                    If String.Compare(oTrade.sAccount, goBrokerManager.DefaultBroker.DefaultAccount.AccountName, True) = 0 Then
                        sKey = CreateKey(goBrokerManager.DefaultBroker.Broker, oTrade.sAccount, oTrade.oSymbol.sSymbol, oTrade.oSymbol.sCountry, oTrade.oSymbol.sExchange, oTrade.oSymbol.nSymbolType)
                        sortExistingTrades.Add(sKey, oTrade)
                    End If
                Next
            Else
                sortExistingTrades = New SortedList(Of String, TypeThrottleTrade)
            End If

            If bAutoTrade = True Then
                goBrokerManager.TradePlanManager.SubmitPrivoTraTrades(sortExistingTrades, True, "", True)
            Else
                If sortExistingTrades.Count = 0 Then
                    MsgBox(TL("No available trades."), OKOnly, TL("Enter Trades"))
                    Exit Sub
                End If
                '  Bring up Form for exiting trades showing what will exit
                Dim frmOrders As New frmThrottleOrders
                frmOrders.Initialize(moDataManager, sortExistingTrades, Nothing, mbBaseThrottle, moOTUtility)
                frmOrders.ShowDialog()
            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sPrototype)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPrototype, True)
        End Try
    End Sub

#End Region
#Region "IDisposable Support"
    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        Const sPROCEDURE As String = "Dispose"
        Dim sPrototype As String = ""
        Try

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sPrototype)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPrototype, False)
        End Try
    End Sub

#End Region

End Class
