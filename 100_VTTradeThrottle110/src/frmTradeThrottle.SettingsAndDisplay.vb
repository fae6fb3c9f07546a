Imports System.Math
Imports ZenveLor
Imports VelnoMex
Imports VB = Microsoft.VisualBasic

Partial Public Class frmTradeThrottle
    Inherits VelnoMex.frmThrottleBase

#Region " Initialize "

    ' Perform special updates based on if this is the EQ (Equalizer) or the TT (Trade Throttle)
    Public Sub Initialize(ByVal bEqualizer As Boolean, ByVal oOTUtility As ZenveLor.IOTUtility, ByVal oDataManager As ZenveLor.IDataManager)
        Const sPROCEDURE As String = "Class frmTradeThrottle : Sub Initialize()"
        Dim sNativeStackInfo As String = String.Empty

        Try

            ' Save whether or not this is the TradeEqualizer (EQ) of the TradeThrottle (TT)
            mbTradeEqualizer = bEqualizer

            ' Save the over time based trade strategy utilitiy
            moOTUtility = oOTUtility

            ' The Equalizer hides the trade plan and per-trade allocation controls. It moves the
            ' max percent of equity label and box into their place so no gap is left.
            If bEqualizer Then
                Me.Text = "Trade Equalizer"
                Me.lblTradePlan.Visible = False
                Me.cmbTradeplan.Visible = False
                Me.lblPerTradeAllocation.Visible = False
                Me.nudBPperTrade.Visible = False
                Me.cmdUseAvailableBP.Visible = False
                Me.lblMaxPercOfEquity.Top = Me.lblTradePlan.Top
                Me.lblMaxPercOfEquity.Left = Me.lblTradePlan.Left
                Me.txtMaxPercEquity.Top = Me.cmbTradeplan.Top
                Me.txtMaxPercEquity.Left = Me.cmbTradeplan.Left
            Else

                ' Make the PrivoTra control disappear (used by the equalizer)...
                Me.ctlPrivoTraMarketStates1.Width = 0
                ' With the PrivoTra control at zero width, the trade controls panel is moved left
                ' to the separator to take its space.
                Me.pnlTradeControls.Left = Me.lineSeparator.Left

                ' Hide the TLH related buttonns
                Me.lblOVSwitchingInterval.Visible = False
                Me.pnlTimeframe.Visible = False
                Me.lblOVName.Visible = False
                Me.cmbName.Visible = False
                Me.cmdDebug.Visible = False
                Me.cmdSave.Visible = False
                Me.cmdSaveAs.Visible = False
                Me.cmdClose.Visible = False
                Me.ctlThrottleSettings1.Visible = False
                Me.ctlPrivoTraMarketStates1.Visible = False
                ' The form gets a fixed width, and its height is cut to just below the trade frame
                ' once the other controls are hidden.
                Me.Width = 347
                Me.Height = Me.fraTradeThrottle.Bottom + 100

            End If

            ' Save a reference to the shared data manager
            moDataManager = oDataManager

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStackInfo)
            ' The When filter runs before this body and fills sNativeStackInfo, which is why it
            ' can be logged here. Exceptions the filter rejects are not handled here.
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNativeStackInfo, False)
        End Try
    End Sub

#End Region

#Region " ValidateCustomData/Load/Save Custom Settings "

    ' Validate the inputs to make sure they are valid
    Public Overrides Function ValidateCustomData(ByRef sErrorMsg As String) As Boolean
        Const sPROCEDURE As String = "Class frmTradeThrottle : Function ValidateCustomData() As Boolean"
        Dim sNativeStackInfo As String = String.Empty

        Try

            ' If an exception is handled below, the function returns its default value, False.
            ValidateCustomData = ValidateUI(sErrorMsg)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStackInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNativeStackInfo, False)
        End Try

    End Function

    ' Load the custom parameters from the OVReport .ini file
    Public Overrides Sub LoadCustomSettings(ByVal oIni As VelnoMex.CIni, ByVal sSection As String)
        Const sPROCEDURE As String = "Class frmTradeThrottle : Function LoadCustomSettings() As Boolean"
        Dim sNativeStackInfo As String = String.Empty

        Try
            Dim nTradeplan As Integer
            Dim sTradeplans() As String
            Dim sErrorMsg As String = ""

            ' Mark we are no longer mbInitialized...
            mbInitialized = False
            lblctlThrottleOrders.Visible = False

            ' Load the setups (tradeplans and such)
            cmbTradeplan.Items.Clear()

            ' If we are not the Equalizer then load all the trading strategies...
            If Not mbTradeEqualizer Then

                ' Add the trade plans in the form of cTemplateName<TAB>cSystemName<TAB>cName
                sTradeplans = goBrokerManager.TradePlanManager.TemplateNames.ToArray
                ' Template names are added in the order given. "(Strategy)" and "(None)" are added
                ' only when no template already uses that text, so neither appears twice.
                For nTradeplan = 0 To sTradeplans.Length - 1
                    cmbTradeplan.Items.Add(sTradeplans(nTradeplan))
                Next

                ' Add the strategy trading option...
                If Not cmbTradeplan.Items.Contains("(Strategy)") Then
                    cmbTradeplan.Items.Add("(Strategy)")
                End If

                ' Add the don't trade option...
                If Not cmbTradeplan.Items.Contains("(None)") Then
                    cmbTradeplan.Items.Add("(None)")
                End If

                ' Put the last tradeplan recored into the controls
                cmbTradeplan.SelectedItem = oIni.LoadData(sSection, "Tradeplan", "(Strategy)")
                ' The stored allocation is shown to two decimals, and 5 is used when none is
                ' stored.
                nudBPperTrade.Text = Math.Round(oIni.LoadData(sSection, "Allocation", 5#), 2)

            End If

            ' Put all the default values into the controls
            chkAny.Checked = oIni.LoadData(sSection, "Any", False)
            ' TrackBar.Value rejects values outside the bar's Minimum..Maximum. A stored ratio out
            ' of range therefore throws and abandons the rest of this load.
            Me.trkLSRatio.Value = oIni.LoadData(sSection, "Long Short Ratio", 3)

            Me.lblMaxMargin.Text = Math.Round(oIni.LoadData(sSection, "Max Margin", 100#), 2)

            ' Load the user settings for maximum allocation for both trading strategies and for max cash
            Me.txtTotalAllocation.Text = Math.Round(oIni.LoadData(sSection, "Total Allocation", 50.0), 2)
            ' This must come after Max Margin and Total Allocation are loaded, because it reads
            ' both controls. It also runs ValidateUI. In the Trade Throttle that needs the trade
            ' plan and allocation loaded above, or the track bar is left unpositioned.
            SetTotalAllocation()

            ' Load the user settings for the minchoke and maximum choke settible by the sliders and set the values
            Me.lblMinChoke.Text = Math.Round(oIni.LoadData(sSection, "Min Choke", 0.1), 2)
            Me.lblMaxChoke.Text = Math.Round(oIni.LoadData(sSection, "Max Choke", 3.0), 2)
            Me.cmdChoke.Text = Math.Round(oIni.LoadData(sSection, "Choke", 3.0), 2)
            ' Min Choke, Max Choke and Choke must all be loaded before this call, because SetChoke
            ' reads all three controls.
            SetChoke()

            Me.chkFormingSignal.Checked = oIni.LoadData(sSection, "Allow Forming", True)
            Me.chkNewSignal.Checked = oIni.LoadData(sSection, "Allow New", True)
            Me.chkReinforcingSignal.Checked = oIni.LoadData(sSection, "Allow Reinforcing", False)
            Me.chkInSignal.Checked = oIni.LoadData(sSection, "Allow In Signal", False)
            Me.txtInBars.Text = oIni.LoadData(sSection, "Bars In Trade", 2)
            Me.chkPattern.Checked = oIni.LoadData(sSection, "Allow Pattern", False)
            Me.chkRequireSignal.Checked = oIni.LoadData(sSection, "Require Signal", False)
            Me.chkRequirePattern.Checked = oIni.LoadData(sSection, "Require Pattern", False)
            Me.chkGroupConf.Checked = oIni.LoadData(sSection, "Group Confirmation", False)
            Me.txtGroupSignals.Text = oIni.LoadData(sSection, "Group Signals", 2)
            msPriority = oIni.LoadData(sSection, "Signal Priority", "NFRIC")
            ' OrderSignalPriority walks this string one letter at a time, so an empty stored value
            ' falls back to the default order.
            If msPriority.Length = 0 Then msPriority = "NFRIC"
            Me.chkUsePriority.Checked = oIni.LoadData(sSection, "Use Priority", False)

            ' Load the new advanced settings...
            mbUpdateSeconds = oIni.LoadData(sSection, "UpdateSeconds", True)
            mnUpdateSeconds = oIni.LoadData(sSection, "UpdateInterval", 5)
            mbMinShortPrice = oIni.LoadData(sSection, "MinShortPriceEnabled", True)
            mfMinShortPrice = oIni.LoadData(sSection, "MinShortPriceValue", 5.0)
            mbMaxBidAskSpread = oIni.LoadData(sSection, "MaxBidAskSpreadEnabled", True)
            mfMaxBidAskSpread = oIni.LoadData(sSection, "MaxBidAskSpreadValue", 0.05)
            mbMaxBidAskPercent = oIni.LoadData(sSection, "MaxBidAskSpreadPercent", False)
            mbMaxSharesPerTrade = oIni.LoadData(sSection, "MaxSharesPerTradeEnabled", False)
            mnMaxSharesPerTrade = oIni.LoadData(sSection, "MaxSharesPerTradeValue", 100)
            mbTradeInIncrements = oIni.LoadData(sSection, "TradeInIncrementsEnabled", False)
            mnTradeInIncrements = oIni.LoadData(sSection, "TradeInIncrementsValue", 100)
            mbAllowOddLots = oIni.LoadData(sSection, "AllowOddLotsEnabled", False)
            mbTrailingChoke = oIni.LoadData(sSection, "TrailingChoke", False)
            mbTickChoke = oIni.LoadData(sSection, "ChokeOnTicks", True)
            mbChokeInPnts = oIni.LoadData(sSection, "ChokeInPnts", False)
            mbShowConfirmation = oIni.LoadData(sSection, "ShowConfirmation", True)

            ' We are done initializing...
            mbInitialized = True

            ' This is a hack - value should be instantiated in advanced settings form but we need to ensure
            ' we grab the values for determining the choke type...
            lblChokeType.Text = ZenveLor.modLocalize.TL(IIf(mbChokeInPnts, "pts", "%"))
            lblPercent4.Text = ZenveLor.modLocalize.TL(IIf(mbChokeInPnts, "pts", "%"))
            lblPercent5.Text = ZenveLor.modLocalize.TL(IIf(mbChokeInPnts, "pts", "%"))
            ' This replaces the unit text assigned to lblChokeType just above. lblChokeType ends
            ' up showing TP or FL, while lblPercent4 and lblPercent5 keep pts or %.
            lblChokeType.Text = ZenveLor.modLocalize.TL(IIf(mbTrailingChoke, "TP", "FL"))

            ' Next check to make sure the strategy is valid
            If Not ValidateUI(sErrorMsg) Then Exit Sub

            ' Notify the trade strategy utility that we are going to need to display trade data and update the trade status
            RaiseEvent OnUpdateTradeThrottlePotential(False)
            ' These events, the priority reorder and the timer run only when ValidateUI passes. A
            ' load with invalid settings returns before any of them.
            RaiseEvent OnUpdateThrottleStatus()

            ' This must run after msPriority is loaded above, since it reorders the panels from
            ' it.
            OrderSignalPriority()

            ' Start the trade throttle timer
            If moTradeThrottleTimer IsNot Nothing Then moTradeThrottleTimer.Dispose()
            moTradeThrottleTimer = New System.Windows.Forms.Timer
            With moTradeThrottleTimer
                ' The timer fires every 500 ms, and each successful load creates a new one.
                .Interval = 500
                .Enabled = True
            End With

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStackInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNativeStackInfo, False)
        End Try

    End Sub

    ' Save the custom parameters into the OVReport .ini file
    Public Overrides Sub SaveCustomSettings(ByVal oIni As VelnoMex.CIni, ByVal sSection As String)
        Const sPROCEDURE As String = "Class frmTradeThrottle : Function SaveCustomSettings() As Boolean"
        Dim sNativeStackInfo As String = String.Empty

        Try

            ' Save the controls data into the cini ini storage
            oIni.SaveData(sSection, "Any", chkAny.Checked)
            oIni.SaveData(sSection, "Long Short Ratio", Me.trkLSRatio.Value)
            ' A value is written only when its control holds a number in range. Otherwise the key
            ' keeps whatever was stored before. Max Choke must be strictly positive, unlike the
            ' others.
            If IsNumeric(Me.lblMaxMargin.Text) AndAlso CSng(Me.lblMaxMargin.Text) >= 0 Then oIni.SaveData(sSection, "Max Margin", CSng(Me.lblMaxMargin.Text))
            If IsNumeric(Me.txtTotalAllocation.Text) AndAlso CSng(Me.txtTotalAllocation.Text) >= 0 Then oIni.SaveData(sSection, "Total Allocation", CSng(Me.txtTotalAllocation.Text))
            If IsNumeric(Me.lblMinChoke.Text) AndAlso CSng(Me.lblMinChoke.Text) >= 0 Then oIni.SaveData(sSection, "Min Choke", CSng(Me.lblMinChoke.Text))
            If IsNumeric(Me.lblMaxChoke.Text) AndAlso CSng(Me.lblMaxChoke.Text) > 0 Then oIni.SaveData(sSection, "Max Choke", CSng(Me.lblMaxChoke.Text))
            If IsNumeric(Me.cmdChoke.Text) AndAlso CSng(Me.cmdChoke.Text) >= 0 Then oIni.SaveData(sSection, "Choke", CSng(Me.cmdChoke.Text))

            ' If this is not the equalizer, then store the trade plan parameters...
            If Not mbTradeEqualizer Then

                ' Save the allocation and/or the tradeplan
                If IsNumeric(Me.nudBPperTrade.Text) AndAlso CSng(Me.nudBPperTrade.Text) > 0 Then oIni.SaveData(sSection, "Allocation", CSng(Me.nudBPperTrade.Text))
                ' An item must be selected here, because SelectedItem.ToString needs a non-Nothing
                ' item. ValidateCustomData is what checks for a selection.
                oIni.SaveData(sSection, "Tradeplan", Me.cmbTradeplan.SelectedItem.ToString)

            End If

            oIni.SaveData(sSection, "Allow Forming", chkFormingSignal.Checked)
            oIni.SaveData(sSection, "Allow New", chkNewSignal.Checked)
            oIni.SaveData(sSection, "Allow Reinforcing", chkReinforcingSignal.Checked)
            oIni.SaveData(sSection, "Allow In Signal", chkInSignal.Checked)
            If IsNumeric(Me.txtInBars.Text) AndAlso CSng(Me.txtInBars.Text) >= 0 Then oIni.SaveData(sSection, "Bars In Trade", CSng(Me.txtInBars.Text))
            oIni.SaveData(sSection, "Allow Pattern", chkPattern.Checked)
            oIni.SaveData(sSection, "Require Signal", chkRequireSignal.Checked)
            oIni.SaveData(sSection, "Require Pattern", chkRequirePattern.Checked)
            oIni.SaveData(sSection, "Group Confirmation", chkGroupConf.Checked)
            If IsNumeric(Me.txtGroupSignals.Text) AndAlso CSng(Me.txtGroupSignals.Text) >= 0 Then oIni.SaveData(sSection, "Group Signals", CSng(Me.txtGroupSignals.Text))
            oIni.SaveData(sSection, "Signal Priority", msPriority)
            oIni.SaveData(sSection, "Use Priority", chkUsePriority.Checked)

            ' Save the new advanced settings...
            oIni.SaveData(sSection, "UpdateSeconds", mbUpdateSeconds)
            ' The key names do not match the field names (UpdateInterval holds mnUpdateSeconds).
            ' They must match LoadCustomSettings exactly, or saved values fall back to their
            ' defaults on the next load.
            oIni.SaveData(sSection, "UpdateInterval", mnUpdateSeconds)
            oIni.SaveData(sSection, "MinShortPriceEnabled", mbMinShortPrice)
            oIni.SaveData(sSection, "MinShortPriceValue", mfMinShortPrice)
            oIni.SaveData(sSection, "MaxBidAskSpreadEnabled", mbMaxBidAskSpread)
            oIni.SaveData(sSection, "MaxBidAskSpreadValue", mfMaxBidAskSpread)
            oIni.SaveData(sSection, "MaxBidAskSpreadPercent", mbMaxBidAskPercent)
            oIni.SaveData(sSection, "MaxSharesPerTradeEnabled", mbMaxSharesPerTrade)
            oIni.SaveData(sSection, "MaxSharesPerTradeValue", mnMaxSharesPerTrade)
            oIni.SaveData(sSection, "TradeInIncrementsEnabled", mbTradeInIncrements)
            oIni.SaveData(sSection, "TradeInIncrementsValue", mnTradeInIncrements)
            oIni.SaveData(sSection, "AllowOddLotsEnabled", mbAllowOddLots)
            oIni.SaveData(sSection, "TrailingChoke", mbTrailingChoke)
            oIni.SaveData(sSection, "ChokeOnTicks", mbTickChoke)
            oIni.SaveData(sSection, "ChokeInPnts", mbChokeInPnts)
            oIni.SaveData(sSection, "ShowConfirmation", mbShowConfirmation)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStackInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNativeStackInfo, False)
        End Try

    End Sub

#End Region

#Region " OrderSignalPriority "

    ' Re-arrange the panels by order of signal throttle priority...
    Private Sub OrderSignalPriority()
        Dim nPanelTops() As Integer
        Dim nPanel As Integer
        Dim nPanelIndex As Integer

        ' Put all the panel tops into an array
        ReDim nPanelTops(4)
        ' These five tops are taken before any panel moves and then sorted. That turns them into
        ' fixed slots from top to bottom, whatever order the panels are in now. Slot i then goes
        ' to the i-th letter of msPriority. For example, "FNRIC" puts Forming in the top slot and
        ' New in the second.
        nPanelTops(0) = Me.pnlNew.Top
        nPanelTops(1) = Me.pnlForming.Top
        nPanelTops(2) = Me.pnlReinforcing.Top
        nPanelTops(3) = Me.pnlInSignal.Top
        nPanelTops(4) = Me.pnlPattern.Top

        ' Now sort the array of panel tops so they are in ascending order
        Array.Sort(nPanelTops)

        ' NFRIC
        For nPanelIndex = 0 To msPriority.Length - 1
            Select Case msPriority.Substring(nPanelIndex, 1)
                Case "N"
                    Me.pnlNew.Top = nPanelTops(nPanelIndex)
                Case "F"
                    Me.pnlForming.Top = nPanelTops(nPanelIndex)
                Case "R"
                    Me.pnlReinforcing.Top = nPanelTops(nPanelIndex)
                Case "I"
                    Me.pnlInSignal.Top = nPanelTops(nPanelIndex)
                Case "C"
                    Me.pnlPattern.Top = nPanelTops(nPanelIndex)
            End Select
        Next

    End Sub

#End Region

#Region " DisplayPotentialTrades/SetTotalAllocation/Choke/Validate "

    ' Invoke the display of the potential trades when a OnUpdateTradeThrottlePotential Event is raised
    Friend Sub DisplayPotentialTrades( _
                        ByVal colExitTrades As SortedList(Of String, ZenveLor.TypeThrottleTrade), _
                        ByVal colEnterTrades As SortedList(Of String, ZenveLor.TypeThrottleTrade))
        Dim fThrottleOrders As frmThrottleOrders

        ' Display the order throttle
        fThrottleOrders = New frmThrottleOrders
        ' ShowDialog is modal, so this call returns only after the order window is closed.
        fThrottleOrders.Initialize(moDataManager, colExitTrades, colEnterTrades, Not mbTradeEqualizer, moOTUtility)
        fThrottleOrders.ShowDialog()
        fThrottleOrders.Dispose()

    End Sub

    ' Display the values in the current FLValues 
    Friend Sub DisplayFLValues( _
                       ByVal atSymbols() As ZenveLor.tSymbol, _
                       ByVal anSignals() As ZenveLor.enuSignals, _
                       ByVal anPatterns() As ZenveLor.enuPatternDirection, _
                       ByVal abGroupConfirm() As Boolean, _
                       ByVal abEquityFilter() As Boolean, _
                       ByVal sAccountName As String, _
                       ByVal colPositions As ZenveLor.IPositionCollection, _
                       ByVal colOrders As ZenveLor.IOrderCollection, _
                       ByVal colLongTrades As SortedList(Of Integer, ZenveLor.tSymbol), _
                       ByVal colShortTrades As SortedList(Of Integer, ZenveLor.tSymbol), _
                       ByVal bUpdateTradeList As Boolean)

        ' anSignals, anPatterns, abGroupConfirm and abEquityFilter are read with the same index as
        ' atSymbols, so each must be at least as long.
        Dim nSignalIndex As Integer
        Dim nForming As Integer
        Dim nNew As Integer
        Dim nPattern As Integer
        Dim nReinforcing As Integer
        Dim nIn As Integer
        Dim bAddToList As Boolean
        Dim bMatchFound As Boolean
        Dim tSymbol As ZenveLor.tSymbol
        Dim nTotalForming As Integer
        Dim nTotalNew As Integer
        Dim nTotalPattern As Integer
        Dim nTotalReinforcing As Integer
        Dim nTotalIn As Integer

        ' Only count the signals if there is a symbol list
        If atSymbols IsNot Nothing AndAlso atSymbols.Length > 0 Then

            ' Update the counts for each predefined signal type
            For nSignalIndex = 0 To atSymbols.Length - 1

                ' Only chart symbols should filter trades...
                If (atSymbols(nSignalIndex).nSymbolType = ZenveLor.enuSymbolType.enuSymbolTypeStock Or _
                        atSymbols(nSignalIndex).nSymbolType = ZenveLor.enuSymbolType.enuSymbolTypeForex Or _
                        atSymbols(nSignalIndex).nSymbolType = ZenveLor.enuSymbolType.enuSymbolTypeFuture) Then

                    ' Assume we are going to add this element into consideration by 
                    bAddToList = True

                    ' If we have a position open for the company with the given signal and we are not reinforcing, then do not add the element to the list
                    If bAddToList Then
                        ' Any open position or open order for the symbol in this account excludes
                        ' it. It is still counted in the totals below.
                        bAddToList = Not colPositions.ContainsPosition _
                                                    (sAccountName, atSymbols(nSignalIndex).sSymbol, _
                                                     atSymbols(nSignalIndex).sCountry, _
                                                     atSymbols(nSignalIndex).sExchange, _
                                                     atSymbols(nSignalIndex).nSymbolType)
                    End If

                    ' If we have open orders for the company, then do not add the element to the list
                    If bAddToList Then
                        bAddToList = Not colOrders.ContainsOrdersByUnderlyer _
                                                   (sAccountName, atSymbols(nSignalIndex).sSymbol, _
                                                    atSymbols(nSignalIndex).sCountry, _
                                                    atSymbols(nSignalIndex).sExchange, _
                                                    atSymbols(nSignalIndex).nSymbolType)
                    End If

                    ' If we are requiring the matching of the current position within the interval and there is no match, do not add
                    If bAddToList AndAlso chkRequireSignal.Checked Then
                        ' The symbol must be in the long list with a long signal, or in the short
                        ' list with a short signal. If it appears in both lists, the short-list
                        ' result replaces the long one. If it appears in neither, it is excluded.
                        bMatchFound = False

                        ' Loop through all the potential long trades for the current value
                        For Each tSymbol In colLongTrades.Values
                            If Equals(tSymbol, atSymbols(nSignalIndex)) Then
                                bMatchFound = anSignals(nSignalIndex) = ZenveLor.enuSignals.enuSignalsPendingLong Or _
                                              anSignals(nSignalIndex) = ZenveLor.enuSignals.enuSignalsLong Or _
                                              anSignals(nSignalIndex) = ZenveLor.enuSignals.enuSignalsReinforcingLong Or _
                                              anSignals(nSignalIndex) = ZenveLor.enuSignals.enuSignalsTradingLong
                                Exit For
                            End If
                        Next

                        ' Loop through all the potential short trades for the current value
                        For Each tSymbol In colShortTrades.Values
                            If Equals(tSymbol, atSymbols(nSignalIndex)) Then
                                bMatchFound = anSignals(nSignalIndex) = ZenveLor.enuSignals.enuSignalsPendingShort Or _
                                              anSignals(nSignalIndex) = ZenveLor.enuSignals.enuSignalsShort Or _
                                              anSignals(nSignalIndex) = ZenveLor.enuSignals.enuSignalsReinforcingShort Or _
                                              anSignals(nSignalIndex) = ZenveLor.enuSignals.enuSignalsTradingShort
                                Exit For
                            End If
                        Next

                        ' Set the add to list accordingly
                        bAddToList = bMatchFound
                    End If

                    ' If we are requiring the chart pattern to be matched, then do not add if the chart pattern is not matched
                    If bAddToList AndAlso chkRequirePattern.Checked Then
                        ' Same lookup as for signals, but a long match needs a Bullish pattern and
                        ' a short match needs a Bearish one.
                        bMatchFound = False

                        ' Loop through all the potential long trades for the current value
                        For Each tSymbol In colLongTrades.Values
                            If Equals(tSymbol, atSymbols(nSignalIndex)) Then
                                bMatchFound = anPatterns(nSignalIndex) = ZenveLor.enuPatternDirection.enuLongCurrent
                                Exit For
                            End If
                        Next

                        ' Loop through all the potential short trades for the current value
                        For Each tSymbol In colShortTrades.Values
                            If Equals(tSymbol, atSymbols(nSignalIndex)) Then
                                bMatchFound = anPatterns(nSignalIndex) = ZenveLor.enuPatternDirection.enuShortCurrent
                                Exit For
                            End If
                        Next

                        ' Set the add to list accordingly
                        bAddToList = bMatchFound
                    End If

                    ' Now check out the group confirmation
                    If bAddToList AndAlso Me.chkGroupConf.Checked Then bAddToList = abGroupConfirm(nSignalIndex)

                    ' Do not add to the list if the symbol cannot be traded in the account because of equity filters...
                    If bAddToList Then bAddToList = Not abEquityFilter(nSignalIndex)

                    ' Now add to the total and filtered values for the current signal index
                    Select Case anSignals(nSignalIndex)
                        ' Every chart symbol adds to the total for its signal type, and only those
                        ' passing all filters add to the filtered count. For example, 10 New
                        ' signals with 3 passing shows "New (3/10)". Signal values outside these
                        ' four cases are counted nowhere. The Allow check boxes do not change
                        ' these counts.
                        Case ZenveLor.enuSignals.enuSignalsLong, ZenveLor.enuSignals.enuSignalsShort
                            nTotalNew += 1
                            If bAddToList Then nNew += 1
                        Case ZenveLor.enuSignals.enuSignalsPendingLong, ZenveLor.enuSignals.enuSignalsPendingShort
                            nTotalForming += 1
                            If bAddToList Then nForming += 1
                        Case ZenveLor.enuSignals.enuSignalsReinforcingLong, ZenveLor.enuSignals.enuSignalsReinforcingShort
                            nTotalReinforcing += 1
                            If bAddToList Then nReinforcing += 1
                        Case ZenveLor.enuSignals.enuSignalsTradingLong, ZenveLor.enuSignals.enuSignalsTradingShort
                            nTotalIn += 1
                            If bAddToList Then nIn += 1
                    End Select

                    ' Patterns are counted separately from signals, so one symbol can count under
                    ' its signal type and under Chart Pattern. NoPattern and Continuing are never
                    ' counted.
                    If anPatterns(nSignalIndex) <> ZenveLor.enuPatternDirection.enuNone AndAlso _
                        anPatterns(nSignalIndex) <> ZenveLor.enuPatternDirection.enuBoth Then
                        nTotalPattern += 1
                        If bAddToList Then nPattern += 1
                    End If

                End If

            Next nSignalIndex

        End If

        ' Update the count for each type of signal
        lblNew.Text = ZenveLor.modLocalize.TL("New (" & CStr(nNew) & "/" & CStr(nTotalNew) & ")")
        lblForming.Text = ZenveLor.modLocalize.TL("Forming (" & CStr(nForming) & "/" & CStr(nTotalForming) & ")")
        lblReinforcing.Text = ZenveLor.modLocalize.TL("Reinforcing (" & CStr(nReinforcing) & "/" & CStr(nTotalReinforcing) & ")")
        ' The In counts are shown on lblBars.
        lblBars.Text = ZenveLor.modLocalize.TL("bars (" & CStr(nIn) & "/" & CStr(nTotalIn) & ")")
        lblPatterns.Text = ZenveLor.modLocalize.TL("Chart Pattern (" & CStr(nPattern) & "/" & CStr(nTotalPattern) & ")")

    End Sub

    ' Calculate the proper high low scroll for the total allocation controls
    Friend Sub SetTotalAllocation()
        ' This maps Total Allocation onto the track bar as a fraction of Max Margin, clamped to
        ' the bar's range and rounded to a whole tick. For example, margin 100, allocation 50 and
        ' a bar of 0..100 give 50.
        Dim nMaxAllocation As Single
        Dim sErrorMsg As String = ""

        ' Make sure the UI is valid before setting the values
        If Not ValidateUI(sErrorMsg) Then Exit Sub

        ' Compute the maximum allocation for Trade Throttle from the max margin
        nMaxAllocation = CSng(lblMaxMargin.Text)

        ' Using the total allocation user setting compute the proper scroll bar value
        Me.trkTotalAllocation.Value = Max(Min(Me.trkTotalAllocation.Minimum + _
                                        ((CSng(Me.txtTotalAllocation.Text) / nMaxAllocation) _
                                                    * (Me.trkTotalAllocation.Maximum - Me.trkTotalAllocation.Minimum)), _
                                                Me.trkTotalAllocation.Maximum), Me.trkTotalAllocation.Minimum)

    End Sub

    ' Calculate the proper high low scroll for the Trade Throttle choke control
    Friend Sub SetChoke()
        ' This maps the choke linearly from Min Choke..Max Choke onto the bar and clamps it. For
        ' example, min 0.1, max 3.0 and a bar of 0..100 give 100 for a choke of 3.0 and 50 for
        ' 1.55.
        Dim nMinChoke As Single
        Dim nMaxChoke As Single
        Dim sErrorMsg As String = ""

        ' Make sure the UI is valid before setting the values
        If Not ValidateUI(sErrorMsg) Then Exit Sub

        ' Get the minimum and maximum choke from the GUI
        nMinChoke = CSng(lblMinChoke.Text)
        ' The scaling divides by (max - min), so equal chokes leave the bar where it is.
        nMaxChoke = CSng(lblMaxChoke.Text)
        If nMaxChoke = nMinChoke Then Exit Sub

        ' Using the choke user setting, compute the proper scroll bar value
        Me.trkChoke.Value = Max(Min(Me.trkChoke.Minimum + ((CSng(Me.cmdChoke.Text) - nMinChoke) / (nMaxChoke - nMinChoke) _
                                    * (Me.trkChoke.Maximum - Me.trkChoke.Minimum)), Me.trkChoke.Maximum), Me.trkChoke.Minimum)

    End Sub

    ' Validate the inputs to make sure they are valid
    Private Function ValidateUI(ByRef sError As String) As Boolean

        ' Make sure we have the complete Custom pane filled in
        If Not mbTradeEqualizer Then
            ' The Equalizer hides the trade plan and allocation controls, so those checks apply
            ' only to the Trade Throttle. Only the first failure is reported.
            If cmbTradeplan.SelectedIndex < 0 Then
                sError = "Select a trade plan."
                Return False
            ElseIf (Not IsNumeric(nudBPperTrade.Text)) OrElse _
                    (CType(nudBPperTrade.Text, Integer) < 0) OrElse (CType(Me.nudBPperTrade.Text, Integer) > 100) Then
                ' The bounds are inclusive, so both 0 and 100 are accepted.
                sError = "Allocation per trade must be a number between 0 and 100."
                Return False
            End If
        End If

        ' Now make sure the "In" is significant...
        If (chkInSignal.Checked) Then
            ' OrElse stops the Integer conversion from running on non-numeric text. Text such as
            ' "2.5" passes and is rounded by the conversion. Bar and group counts are checked only
            ' while their check box is ticked.
            If (Not IsNumeric(txtInBars.Text)) OrElse (CType(txtInBars.Text, Integer) < 0) Then
                sError = "Number of bars in trade must be a non-negative."
                Return False
            End If
        End If

        ' Now make sure the "Group Confirmation In" is significant...
        If (chkGroupConf.Checked) Then
            If (Not IsNumeric(txtGroupSignals.Text)) OrElse (CType(txtGroupSignals.Text, Integer) < 0) Then
                sError = "Group signal confimation signals must be a non-negative."
                Return False
            End If
        End If

        Return True
    End Function

#End Region

    ' Auto trade throttle
    Friend Sub AutoTrade(ByVal bAutoPlay As Boolean)
        Call Trade(bAutoPlay)
    End Sub

End Class
