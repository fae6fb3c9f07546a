' Sizes and places a set of long and short trades for the default broker account, reading every
' setting from the throttle form. Form events and RefreshUI pass through RefreshTradeThrottle,
' which redraws the direction, margin and choke meters in UpdateThrottleStatus and then calls
' ObtainCurrentThrottlePositions. That routine ranks and filters the current candidates, groups
' them into packs by the long/short ratio, sizes each trade against equity, and then collects,
' shows or submits the trades, or only draws their expected usage. The form, the last
' full-calculation time and the shared ThrottleTrades list tie the methods together. The meters
' must be drawn first, because the used-margin percent is read back from the margin meter.
Imports System.Runtime.InteropServices
Imports System.Threading
Imports ZenveLor
Imports VTProcess110
Imports VelnoMex
Imports VTTradePlanEngine110
Imports SyvaNo

''' <summary>
''' The overrides report fixed identity values and forward UI requests to the form held in
''' moTradeThrottle. The remaining members read their settings from that form's controls each time
''' they run, rather than keeping copies.
''' </summary>
Public Class CTradeEqualizer
    Inherits CPrivoTraMethodBase

    ''' <summary>
    ''' Declared WithEvents, so the handlers below are attached to whichever form instance is
    ''' currently assigned. CreateUI replaces the instance, and after that a replaced form no longer
    ''' raises events into this class.
    ''' </summary>
    Private WithEvents moTradeThrottle As frmTradeThrottle
    ''' <summary>
    ''' Time of the last full (expensive) recalculation. In timed-update mode it is a wall-clock
    ''' time; otherwise it is the date of the last data bar that run covered. It starts at
    ''' Date.MinValue, so the first comparison treats any time or bar as newer.
    ''' </summary>
    Private mdLastExpensiveCalculation As Date

    ''' <summary>
    ''' Tells ObtainCurrentThrottlePositions what to do with the trades it collects when bTrade is
    ''' set: show them for confirmation, submit them at once, or only return them to the caller.
    ''' </summary>
    Private Enum enuCalculationAction
        enuConfirmation = 0
        enuAutoPlay = 1
        enuObtainTrades = 2
    End Enum

    ''' <summary>
    ''' Every member uses the same guard. The catch runs only for exceptions for which
    ''' FilterNativeException returns True, after it has filled sNativeInfo with native details. A
    ''' getter that fails before its assignment returns the default value of its type.
    ''' </summary>
    Public Overrides ReadOnly Property Name As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Name = "Trade Equalizer"
            Catch oEX As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(oEX, Err.Number, Err.Description, oEX.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property ShortName As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ShortName = "TE"
            Catch oEX As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(oEX, Err.Number, Err.Description, oEX.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property PathName As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                PathName = "Trade Equalizer"
            Catch oEX As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(oEX, Err.Number, Err.Description, oEX.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property LibraryID As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                LibraryID = 262
            Catch oEX As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(oEX, Err.Number, Err.Description, oEX.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property UsesSignalsOrPatterns As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                UsesSignalsOrPatterns = True
            Catch oEX As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(oEX, Err.Number, Err.Description, oEX.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Builds a new form on every call and stores it in the WithEvents field so that its events
    ''' reach the handlers here. The form is initialized with the shared utility and data manager
    ''' before it is returned.
    ''' </summary>
    Public Overrides Function CreateUI() As frmThrottleBase
        Dim sNativeInfo As String = String.Empty
        Try
            moTradeThrottle = New frmTradeThrottle()
            moTradeThrottle.Initialize(True, moOTUtility, moDataManager)

            CreateUI = moTradeThrottle
        Catch oEX As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(oEX, Err.Number, Err.Description, oEX.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' True only while a form exists and has not been disposed. Hiding the form does not change the
    ''' result.
    ''' </summary>
    Public Overrides ReadOnly Property Active As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Active = Not moTradeThrottle Is Nothing AndAlso Not moTradeThrottle.IsDisposed
            Catch oEX As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(oEX, Err.Number, Err.Description, oEX.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Parses the choke button's caption as a Single. UpdateThrottleStatus reads the same caption
    ''' as the choke level, where it positions the choke bars.
    ''' </summary>
    Public Overrides ReadOnly Property ChokeValue As Single
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ChokeValue = CSng(moTradeThrottle.cmdChoke.Text)
            Catch oEX As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(oEX, Err.Number, Err.Description, oEX.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property TickChoke As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                TickChoke = moTradeThrottle.mbTickChoke
            Catch oEX As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(oEX, Err.Number, Err.Description, oEX.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property TrailingChoke As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                TrailingChoke = moTradeThrottle.mbTrailingChoke
            Catch oEX As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(oEX, Err.Number, Err.Description, oEX.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns whether Choke is in Points.
    ''' If false, it is in Percent.
    ''' </summary>
    Public Overrides ReadOnly Property ChokeInPoints As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ChokeInPoints = moTradeThrottle.mbChokeInPnts
            Catch oEX As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(oEX, Err.Number, Err.Description, oEX.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property SymbolFilterAndRankBeforeMethod() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                SymbolFilterAndRankBeforeMethod = True
            Catch oEX As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(oEX, Err.Number, Err.Description, oEX.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Host entry point. It redraws the meters and reruns the position calculation, and
    ''' RefreshTradeThrottle decides whether the expensive part may run this time.
    ''' </summary>
    Public Overrides Sub RefreshUI(ByVal bUpdateMarketState As Boolean)
        Dim sNativeInfo As String = String.Empty
        Try
            RefreshTradeThrottle(bUpdateMarketState)
        Catch oEX As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(oEX, Err.Number, Err.Description, oEX.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Overrides Sub BringToFront()
        Dim sNativeInfo As String = String.Empty
        Try
            If moTradeThrottle Is Nothing Then Exit Sub
            moTradeThrottle.BringToFront()
        Catch oEX As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(oEX, Err.Number, Err.Description, oEX.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Closes the form only if it still exists, is not disposed and is visible. DontWarnOnClose is
    ''' set before Close so the form's own closing logic can see it.
    ''' </summary>
    Public Overrides Sub Shutdown()
        Dim sNativeInfo As String = String.Empty
        Try
            If moTradeThrottle Is Nothing Then Exit Sub
            If moTradeThrottle.IsDisposed Then Exit Sub
            If Not moTradeThrottle.Visible Then Exit Sub

            moTradeThrottle.DontWarnOnClose = True
            moTradeThrottle.Close()
        Catch oEX As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(oEX, Err.Number, Err.Description, oEX.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the full calculation in trade mode with the enuObtainTrades action, which fills
    ''' colSymbols but neither shows nor submits anything. The result is False when the calculation
    ''' stops early, for example with no form or with invalid equity.
    ''' </summary>
    Public Overrides Function GetSymbolsToTrade(ByVal nTabID As Integer, ByRef colSymbols As List(Of TypeThrottleTrade), ByRef sDebugText As String, ByRef sErrorMsg As String) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            'Tab not used, so ignore value.
            GetSymbolsToTrade = ObtainCurrentThrottlePositions(True, False, enuCalculationAction.enuObtainTrades, False, sDebugText, sErrorMsg, colSymbols)
        Catch oEX As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(oEX, Err.Number, Err.Description, oEX.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Redraws the three meters and the status labels from the ThrottleTrades entries that belong
    ''' to the default broker and account. Trades without an open position only add pending margin
    ''' from their live orders. Trades with a position add to long or short funds and to the
    ''' choke-distance statistics. The method returns without drawing when the form is missing or
    ''' hidden, and with no default account all sums stay 0.
    ''' </summary>
    Private Sub UpdateThrottleStatus()
        Dim aoOrders As List(Of IOrder)
        Dim anMargins As SortedList(Of String, TypeThrottleTrade)
        Dim oPosition As IPositionManager
        Dim lTarget As Integer
        Dim nChokeTop As Integer
        Dim nLongTrades As Integer
        Dim nShortTrades As Integer
        Dim nPricedTrades As Integer
        Dim dEquity As Double
        Dim dAvgPLPercent As Double
        Dim dWithPLPercent As Double
        Dim dUsedMargin As Double
        Dim dLongFunds As Double
        Dim dShortPLPercent As Double
        Dim dMinPLPercent As Double
        Dim dPendingMargin As Double
        Dim dInitMargin As Double
        Dim dShortFunds As Double
        Dim dTotalFunds As Double
        ' Choke level taken from the choke button caption; it stays 0 when the caption is empty.
        ' It also seeds the largest and smallest distance trackers, so both always include the
        ' choke level itself.
        Dim nValue As Single
        Dim dMinChokePct As Single
        Dim dMaxChokePct As Single
        Dim sBroker As String = ""
        Dim sAccount As String

        sAccount = ""
        anMargins = Nothing

        If moTradeThrottle Is Nothing Then Exit Sub
        If moTradeThrottle.Visible = False Then Exit Sub

        If Not goBrokerManager.DefaultBroker Is Nothing Then
            If Not goBrokerManager.DefaultBroker.DefaultAccount Is Nothing Then
                sBroker = goBrokerManager.DefaultBroker.Broker
                sAccount = goBrokerManager.DefaultBroker.DefaultAccount.AccountName
                dInitMargin = Math.Abs(goBrokerManager.DefaultBroker.DefaultAccount.LongPositionsValue) + Math.Abs(goBrokerManager.DefaultBroker.DefaultAccount.ShortPositionsValue)
                dEquity = goBrokerManager.DefaultBroker.DefaultAccount.CurrentEquity

                ' The min and max choke labels give the range the choke meter spans. All choke
                ' bars are placed as a fraction of this range.
                dMaxChokePct = CSng(moTradeThrottle.lblMaxChoke.Text)
                dMinChokePct = CSng(moTradeThrottle.lblMinChoke.Text)
                If moTradeThrottle.cmdChoke.Text.Length > 0 Then nValue = CSng(moTradeThrottle.cmdChoke.Text)

                dMinPLPercent = nValue
                dShortPLPercent = nValue
                ' The shared list can hold trades of other brokers and accounts, which is why the
                ' loop compares broker and account before using a trade.
                anMargins = goBrokerManager.TradePlanManager.ThrottleTrades
            End If
        End If

        If Not anMargins Is Nothing Then
            For Each oTrade As TypeThrottleTrade In anMargins.Values
                If oTrade.sBroker = sBroker AndAlso oTrade.sAccount = sAccount Then
                    oPosition = goBrokerManager.DefaultBroker.OpenPositionCollection.Position(oTrade.sAccount, oTrade.oSymbol.sSymbol, oTrade.oSymbol.sCountry, oTrade.oSymbol.sExchange, oTrade.oSymbol.nSymbolType)
                    ' No open position yet. The trade's funds count as pending margin once if any
                    ' of its orders is live, however many live orders it has.
                    If oPosition Is Nothing Then
                        'Calculate margin pending on limit orders.
                        aoOrders = goBrokerManager.DefaultBroker.OpenOrderCollection.OrdersBySymbol(oTrade.sAccount, oTrade.oSymbol.sSymbol, oTrade.oSymbol.sCountry, oTrade.oSymbol.sExchange, oTrade.oSymbol.nSymbolType)
                        If Not aoOrders Is Nothing Then
                            For Each oOrder As IOrder In aoOrders
                                If COrderUtils.IsOrderLive(oOrder.OrderEvent) Then
                                    dPendingMargin += Math.Abs(oTrade.dFundsNeeded)
                                    Exit For
                                End If
                            Next
                        End If
                        ' Skips the direction and distance statistics, because they need an open
                        ' position.
                        Continue For
                    End If

                    ' Distance from the last price to the choke stop, positive when the price is
                    ' on the favourable side. In percent mode, a long at 50 with a stop at 47
                    ' gives (50-47)*100/50 = 6. A short at 50 with a stop at 53 gives
                    ' -(50-53)*100/50 = 6. In points mode both give 3.
                    If oTrade.bLong Then
                        dLongFunds += Math.Abs(oPosition.AllPositionsValue(moOTUtility, moDataManager))
                        nLongTrades += 1
                        If oTrade.dLastPrice > 0 Then
                            If moTradeThrottle.mbChokeInPnts Then
                                dWithPLPercent = oTrade.dLastPrice - oTrade.dChokeStop
                            Else
                                dWithPLPercent = (oTrade.dLastPrice - oTrade.dChokeStop) * 100 / oTrade.dLastPrice
                            End If
                        End If
                    Else
                        dShortFunds += Math.Abs(oPosition.AllPositionsValue(moOTUtility, moDataManager))
                        nShortTrades += 1
                        If oTrade.dLastPrice > 0 Then
                            If moTradeThrottle.mbChokeInPnts Then
                                dWithPLPercent = oTrade.dChokeStop - oTrade.dLastPrice
                            Else
                                dWithPLPercent = -(oTrade.dLastPrice - oTrade.dChokeStop) * 100 / oTrade.dLastPrice
                            End If
                        End If
                    End If
                    ' Trades without a last price add funds and a count but stay out of the
                    ' average, the largest and the smallest distance. dWithPLPercent is only set
                    ' for priced trades.
                    If oTrade.dLastPrice > 0 Then
                        dAvgPLPercent += dWithPLPercent
                        nPricedTrades += 1
                        dShortPLPercent = Math.Max(dShortPLPercent, dWithPLPercent)
                        dMinPLPercent = Math.Min(dMinPLPercent, dWithPLPercent)
                    End If
                End If
            Next
            dTotalFunds = dLongFunds + dShortFunds
        End If

        ' Averaged over the open positions that have a last price; with none it stays 0.
        If nPricedTrades > 0 Then dAvgPLPercent /= nPricedTrades

        'DIRECTION METER
        lTarget = moTradeThrottle.ctlDirection.MeterHeight
        ' The direction meter splits its height by the long share of position funds. With 30000
        ' long and 10000 short on a 200-high meter, the long bar is 150 high from the top and the
        ' short bar fills the remaining 50. With no positions, both bars collapse to zero height
        ' at the bottom.
        If nLongTrades + nShortTrades > 0 AndAlso dTotalFunds > 0 Then
            moTradeThrottle.ctlDirection.Value1Top = 0
            moTradeThrottle.ctlDirection.Value1Height = CInt((dLongFunds / dTotalFunds) * lTarget)
            moTradeThrottle.ctlDirection.Value2Top = moTradeThrottle.ctlDirection.Value1Height
            moTradeThrottle.ctlDirection.Value2Height = lTarget - moTradeThrottle.ctlDirection.Value1Height
        Else
            moTradeThrottle.ctlDirection.Value1Top = lTarget
            moTradeThrottle.ctlDirection.Value1Height = 0
            moTradeThrottle.ctlDirection.Value2Top = lTarget
            moTradeThrottle.ctlDirection.Value2Height = 0
        End If

        'MARGIN METER
        lTarget = moTradeThrottle.ctlMargin.MeterHeight

        ' Margin bars measure usage against the max-margin label, a percent of equity. With 50000
        ' of positions on 100000 equity and a 200 % limit, 0.5/200*100 = 0.25, so the top sits at
        ' 75 % of the meter height. Value3 adds the pending order margin to the positions.
        If dPendingMargin > 0 Then
            If dEquity > 0 Then dUsedMargin = (dPendingMargin + dInitMargin) / dEquity
            nChokeTop = CInt(Math.Max(0, lTarget * (1 - (dUsedMargin / CSng(moTradeThrottle.lblMaxMargin.Text) * 100))))
            moTradeThrottle.ctlMargin.Value3Top = nChokeTop
            moTradeThrottle.ctlMargin.Value3Height = lTarget - nChokeTop
        Else
            moTradeThrottle.ctlMargin.Value3Top = lTarget
            moTradeThrottle.ctlMargin.Value3Height = 0
        End If

        ' Value1 uses the value of all open positions. ObtainCurrentThrottlePositions later reads
        ' this bar's height back as the used-margin percent, so its sizing depends on this step.
        If dEquity > 0 Then dUsedMargin = dInitMargin / dEquity
        nChokeTop = CInt(lTarget * (1 - (dUsedMargin / CSng(moTradeThrottle.lblMaxMargin.Text) * 100)))
        moTradeThrottle.ctlMargin.Value1Top = nChokeTop
        moTradeThrottle.ctlMargin.Value1Height = lTarget - nChokeTop

        ' Value2 covers only positions outside the throttle list, because the funds of throttle
        ' positions are subtracted first.
        If dEquity > 0 Then dUsedMargin = (dInitMargin - dTotalFunds) / dEquity
        nChokeTop = CInt(Math.Max(0, lTarget * (1 - (dUsedMargin / CSng(moTradeThrottle.lblMaxMargin.Text) * 100))))
        moTradeThrottle.ctlMargin.Value2Top = nChokeTop
        moTradeThrottle.ctlMargin.Value2Height = lTarget - nChokeTop

        'CHOKE METER
        If dMaxChokePct <> dMinChokePct Then nChokeTop = CInt(moTradeThrottle.ctlChoke.MeterHeight * (1 - Math.Max(0, Math.Min(1, ((dAvgPLPercent - dMinChokePct) / (dMaxChokePct - dMinChokePct)))))) Else nChokeTop = moTradeThrottle.ctlChoke.MeterHeight
        moTradeThrottle.ctlChoke.ExpectedValue = nChokeTop

        ' Clamps the largest distance to the top of the range and the smallest to the bottom, so
        ' the bars stay on the meter scale.
        dShortPLPercent = Math.Min(dShortPLPercent, dMaxChokePct)
        dMinPLPercent = Math.Max(dMinPLPercent, dMinChokePct)
        ' Bar 1 rises from the choke level's position by the amount the largest distance exceeds
        ' the choke level, scaled to the range. With range 0..10, choke 2, largest distance 6 and
        ' a 200-high meter, it is 80 high with its top at 80, so it ends at the choke position
        ' 160.
        If nLongTrades + nShortTrades > 0 AndAlso dMaxChokePct <> dMinChokePct Then
            'Line 1 - Short
            lTarget = CInt(moTradeThrottle.ctlChoke.MeterHeight * (dShortPLPercent - nValue) / (dMaxChokePct - dMinChokePct))
            nChokeTop = Math.Max(0, CInt(moTradeThrottle.ctlChoke.MeterHeight * (1 - Math.Max(0, Math.Min(1, ((nValue - dMinChokePct) / (dMaxChokePct - dMinChokePct)))))) - lTarget)
        Else
            nChokeTop = moTradeThrottle.ctlChoke.MeterHeight
            lTarget = 0
        End If
        moTradeThrottle.ctlChoke.Value1Top = nChokeTop
        moTradeThrottle.ctlChoke.Value1Height = lTarget

        ' Bar 2 starts at the choke level's position and extends downward by how far the smallest
        ' distance lies below the choke level. With the same numbers and a smallest distance of 1,
        ' it is 20 high from 160.
        If nLongTrades + nShortTrades > 0 AndAlso dMaxChokePct <> dMinChokePct Then
            'Line 2 - With PL %
            nChokeTop = CInt(moTradeThrottle.ctlChoke.MeterHeight * (1 - Math.Max(0, Math.Min(1, ((nValue - dMinChokePct) / (dMaxChokePct - dMinChokePct))))))
            lTarget = CInt(moTradeThrottle.ctlChoke.MeterHeight * (nValue - dMinPLPercent) / (dMaxChokePct - dMinChokePct))
        Else
            nChokeTop = moTradeThrottle.ctlChoke.MeterHeight
            lTarget = 0
        End If
        moTradeThrottle.ctlChoke.Value2Top = nChokeTop
        moTradeThrottle.ctlChoke.Value2Height = lTarget

        moTradeThrottle.lblLSStatus.Text = TL("L: " & CStr(nLongTrades) & "; S: " & CStr(nShortTrades))
        ' The used-BP label shows throttle position funds as a percent of equity and is
        ' right-aligned to the frame. It is not updated when equity is 0.
        If dEquity > 0 Then
            moTradeThrottle.lblMargin.Text = TL("Used BP: " & CStr(Math.Round(dTotalFunds / dEquity * 100, 2)) & " %.")
            moTradeThrottle.lblMargin.Left = moTradeThrottle.fraTradeThrottle.Right - moTradeThrottle.lblMargin.Width
        End If
    End Sub

    ''' <summary>
    ''' Core calculation shared by every caller. It fetches the current long and short candidates,
    ''' ranks them, keeps those the signal settings allow, splits them into packs and walks pack by
    ''' pack, sizing each new trade from equity and the per-trade percent. With bTrade set, sized
    ''' trades are collected until the total allocation is spent and are then handled per nAction.
    ''' Otherwise their funds are summed into an expected usage drawn on the margin meter. Returns
    ''' True only when it runs to the end.
    ''' </summary>
    Private Function ObtainCurrentThrottlePositions(ByVal bTrade As Boolean, ByVal bUseAllBP As Boolean, ByVal nAction As enuCalculationAction, ByVal bSkipExpensiveCalculations As Boolean, ByRef sDebugMsg As String, ByRef sErrorMsg As String, ByRef colSymbols As List(Of TypeThrottleTrade)) As Boolean
        Dim aoLongSignals() As enuSignals = Nothing
        Dim aoLongPatterns() As enuPatternDirection = Nothing
        Dim asLongStrategies() As String = Nothing
        Dim aoShortSignals() As enuSignals = Nothing
        Dim aoShortPatterns() As enuPatternDirection = Nothing
        Dim asShortStrategies() As String = Nothing
        Dim abLongGroupConfirm() As Boolean = Nothing
        Dim abShortGroupConfirm() As Boolean = Nothing
        Dim abLongEquityFilter() As Boolean = Nothing
        Dim abShortEquityFilter() As Boolean = Nothing
        Dim atThrottleLongStocks() As tSymbol = Nothing
        Dim atThrottleShortStocks() As tSymbol = Nothing
        Dim bTradeList As Boolean
        Dim bUseLongStatsForShort As Boolean
        Dim bThrottledOpen As Boolean
        Dim bNoSignals As Boolean
        Dim bThrottleByFL As Boolean
        Dim bFound As Boolean
        Dim atSymbols As SortedList(Of String, CNSDPBase)
        Dim htThrottleLong As SortedList(Of Integer, tSymbol)
        Dim htThrottleShort As SortedList(Of Integer, tSymbol)
        Dim anThrottleTrades As SortedList(Of String, TypeThrottleTrade)
        Dim anThrottleOrderSubmitted As SortedList(Of String, TypeThrottleTrade)
        Dim anLongPriority As Integer()
        Dim anShortPriority As Integer()
        Dim dEndDate As Date
        Dim dExpectedBP As Double
        Dim dFundsNeeded As Double
        Dim dEquity As Double
        Dim dLastClose As Double
        Dim dMargin As Double
        Dim dUsedBP As Double
        Dim dMinAllocationPercent As Single
        Dim dBPPerTradePercent As Single
        Dim dTotalAllocationPercent As Single
        Dim dUsedMarginPercent As Single
        Dim nTargetPeriodicity As enuPeriodicity
        Dim nTargetCompression As Short
        Dim nEndRec As Integer
        Dim nLongCnt As Integer
        Dim nShortCnt As Integer
        Dim nLongsInPack As Integer
        Dim nTradesInPack As Integer
        Dim nNumPackTrades As Integer
        Dim nAvailLongs As Integer
        Dim nAvailShorts As Integer
        Dim nLongTradesAvail As Integer
        Dim nShortTradesAvail As Integer
        Dim nSymbol As Integer
        Dim nPack As Integer
        Dim nExpMargin As Integer
        Dim nLongsAdded As Integer
        Dim nShortsAdded As Integer
        Dim nPriority As Integer
        Dim nQuantity As Integer
        Dim oOrder As IOrder.enuOrderAction
        Dim oDP As CNSDPBase
        Dim oPosition As IPositionManager
        Dim oStrategy As ITradePlanTemplate
        Dim sAccount As String
        Dim sBroker As String
        Dim sKey As String
        Dim sProfile As String
        Dim tCurrent As tSymbol

        ' Preset so that any early exit below leaves a reason. Such an exit returns False.
        sErrorMsg = "Not initialized."

        If moOTUtility Is Nothing Then Exit Function
        If moTradeThrottle Is Nothing Then Exit Function
        ' Outside simulation, a hidden form means there is nothing to do. In simulation the
        ' calculation runs without a visible form.
        If Not goGlobals.Mode = enuMode.SIMULATION_MODE Then
            If moTradeThrottle.Visible = False Then Exit Function
        End If

        sProfile = moOTUtility.ProfileName
        ' Fills parallel long and short arrays, with symbols, signals, patterns and strategies
        ' matched by index. It also sets whether the source is a trade list, which changes how
        ' packs are built and what is displayed below.
        moOTUtility.GetCurrentSignalsAndPatterns(atThrottleLongStocks, aoLongSignals, aoLongPatterns, asLongStrategies, atThrottleShortStocks, aoShortSignals, aoShortPatterns, asShortStrategies, bTradeList)
        moOTUtility.GetCurrentPC(nTargetPeriodicity, nTargetCompression)

        If atThrottleLongStocks Is Nothing OrElse atThrottleShortStocks Is Nothing Then Exit Function

        ' Ranking may change the order and number of candidates. The parallel arrays are rebuilt
        ' in the ranked order, which is also the order in which trades are taken later.
        ThrottleFilteringandRanking(atThrottleLongStocks, aoLongSignals, aoLongPatterns, asLongStrategies, sDebugMsg, sErrorMsg)
        ThrottleFilteringandRanking(atThrottleShortStocks, aoShortSignals, aoShortPatterns, asShortStrategies, sDebugMsg, sErrorMsg)

        ' An empty or non-numeric per-trade allocation switches to the search mode, which looks
        ' for the largest per-trade percent that fits the total allocation.
        If moTradeThrottle.ctlThrottleSettings1.txtVBAAllocation.Text.Length = 0 OrElse Not IsNumeric(moTradeThrottle.ctlThrottleSettings1.txtVBAAllocation.Text) Then
            bUseAllBP = True
        Else
            dBPPerTradePercent = CSng(moTradeThrottle.ctlThrottleSettings1.txtVBAAllocation.Text)
        End If

        ' Length is used as a Boolean here, so any text counts. An empty box leaves the total
        ' allocation at 0.
        If moTradeThrottle.txtTotalAllocation.Text.Length Then
            dTotalAllocationPercent = CSng(moTradeThrottle.txtTotalAllocation.Text)
        End If

        If moTradeThrottle.ctlMargin Is Nothing Then Exit Function
        ' The used-margin percent is read back from the margin meter's Value1 bar, so
        ' UpdateThrottleStatus must have sized that bar first. Its share of the meter height is
        ' scaled by the max-margin label to a share of equity.
        dUsedMarginPercent = CSng(moTradeThrottle.ctlMargin.Value1Height / moTradeThrottle.ctlMargin.MeterHeight) * 100
        ' Example: a Value1 bar 50 high on a 200-high meter is 25 %. With a 200 % limit label,
        ' that is 50 % of equity in use.
        If moTradeThrottle.lblMaxMargin.Text.Length <> 0 Then dUsedMarginPercent = dUsedMarginPercent * CSng(moTradeThrottle.lblMaxMargin.Text) / 100

        ' Ranked candidates are keyed 0, 1, 2 … in the order they are accepted. A parallel
        ' priority array holds the level each one was accepted at. The pack loop relies on the
        ' keys being contiguous from 0.
        htThrottleLong = New SortedList(Of Integer, tSymbol)
        htThrottleShort = New SortedList(Of Integer, tSymbol)
        ReDim anLongPriority(0)
        ReDim anShortPriority(0)
        ' When no signal option is checked, there is no signal filtering. The flag is passed in
        ' the trade-list position, so every supported symbol is accepted, and it also selects the
        ' trade-list pack shape.
        bNoSignals = Not (moTradeThrottle.chkNewSignal.Checked OrElse moTradeThrottle.chkFormingSignal.Checked OrElse moTradeThrottle.chkReinforcingSignal.Checked OrElse moTradeThrottle.chkInSignal.Checked OrElse moTradeThrottle.chkPattern.Checked OrElse moTradeThrottle.chkRequireSignal.Checked OrElse moTradeThrottle.chkRequirePattern.Checked OrElse moTradeThrottle.chkGroupConf.Checked)
        ' Both calls share the long and short collections, priority arrays and counters. The first
        ' call adds only longs and the second only shorts, and each call reruns the group and
        ' equity filters over both collections.
        AllowedThrottleSignals(True, bNoSignals, atThrottleLongStocks, aoLongSignals, aoLongPatterns, abLongGroupConfirm, abLongEquityFilter, nTargetPeriodicity, nTargetCompression, htThrottleLong, anLongPriority, nAvailLongs, htThrottleShort, anShortPriority, nAvailShorts)
        AllowedThrottleSignals(False, bNoSignals, atThrottleShortStocks, aoShortSignals, aoShortPatterns, abShortGroupConfirm, abShortEquityFilter, nTargetPeriodicity, nTargetCompression, htThrottleLong, anLongPriority, nAvailLongs, htThrottleShort, anShortPriority, nAvailShorts)

        sBroker = goBrokerManager.DefaultBroker.Broker
        sAccount = goBrokerManager.DefaultBroker.DefaultAccount.AccountName
        ' In search mode the per-trade percent starts at 2, and each pass of the loop below adds
        ' 1.
        If bUseAllBP Then dMinAllocationPercent = 2
        ' Paired with goMouse.Done at the end and on the invalid-equity and abort exits.
        If bUseAllBP Then goMouse.Busy()

        'Initialize throttle list.
        nLongTradesAvail = nAvailLongs
        ' The candidate counts are saved here for the status label, because nAvailLongs and
        ' nAvailShorts are reused as read cursors in the pack loop.
        nShortTradesAvail = nAvailShorts
        anThrottleOrderSubmitted = New SortedList(Of String, TypeThrottleTrade)
        colSymbols = New List(Of TypeThrottleTrade)
        atSymbols = New SortedList(Of String, CNSDPBase)
        ' Live reference to the shared list. It is only read here, to recognise symbols that
        ' already have a throttle trade.
        anThrottleTrades = goBrokerManager.TradePlanManager.ThrottleTrades

        'Calculate if any option chains, that do not exist yet, could exist after updating data.
        If goGlobals.Mode = enuMode.TRADES_MODE AndAlso Not bSkipExpensiveCalculations Then
            ' Option chains are refreshed only in trades mode, outside skip passes, and only when
            ' the selected trade plan is "(Strategy)" or a template that targets options.
            If Not moTradeThrottle.ctlThrottleSettings1.cmbTradeplan.SelectedItem.ToString = "(None)" Then
                bThrottleByFL = (moTradeThrottle.ctlThrottleSettings1.cmbTradeplan.SelectedItem.ToString = "(Strategy)")
                If Not bThrottleByFL Then
                    oStrategy = goBrokerManager.TradePlanManager.TradePlanTemplate(moTradeThrottle.ctlThrottleSettings1.cmbTradeplan.SelectedItem.ToString)
                    If Not oStrategy Is Nothing Then
                        bThrottleByFL = (oStrategy.Target = ITradePlanTemplate.enuTemplateTarget.enuOptions)
                    End If
                End If

                If bThrottleByFL Then
                    ' Waits, while pumping UI messages, until every chain reports back or 30
                    ' seconds pass. The form may be closed meanwhile, hence the checks right
                    ' after.
                    UpdateOptionChains(htThrottleLong.Values.ToArray, htThrottleShort.Values.ToArray)
                End If
            End If
        End If

        If goGlobals.gbExit Then Exit Function

        If moTradeThrottle Is Nothing OrElse moTradeThrottle.IsDisposed Then Exit Function

        ' False when the ratio setting yields no pack. Then nothing is sized, but the display
        ' branch below still runs.
        If CalculatePackTrades(nAvailLongs, nAvailShorts, bNoSignals, nNumPackTrades, nTradesInPack, nLongsInPack) Then
            Do
                'Get initial BP.
                If moTradeThrottle.ctlThrottleSettings1.chkCloseTradesWhenSwitching.Checked Then
                    dUsedBP = 0
                Else
                    dUsedBP = (Math.Abs(goBrokerManager.DefaultBroker.DefaultAccount.LongPositionsValue) + Math.Abs(goBrokerManager.DefaultBroker.DefaultAccount.ShortPositionsValue))
                End If

                'Get current equity.
                dEquity = goBrokerManager.DefaultBroker.DefaultAccount.CurrentEquity
                dExpectedBP = dUsedBP
                ' With zero or negative equity every percent is meaningless, so the run stops with
                ' an error message after releasing the busy cursor.
                If dEquity <= 0 Then
                    goMouse.Done()
                    sErrorMsg = "Invalid Buying Power."
                    Exit Function
                End If

                If Not bUseAllBP Then dMinAllocationPercent = dBPPerTradePercent

                'Now go through all the available long and short trades and (submit) / display them.
                nAvailLongs = 0
                nAvailShorts = 0
                For nPack = 0 To nNumPackTrades - 1
                    ' In trade mode, the loop stops before a pack whose cumulative planned percent
                    ' exceeds what used margin leaves of the total. With 2 trades per pack at 5 %,
                    ' a 50 % total and 20 % used, packs needing 10, 20 and 30 run, and the fourth,
                    ' needing 40, stops. chkAny bypasses this test.
                    If bTrade AndAlso Not moTradeThrottle.chkAny.Checked AndAlso ((nPack + 1) * nTradesInPack) * dMinAllocationPercent > dTotalAllocationPercent - dUsedMarginPercent Then Exit For

                    ' nPriority only rises within a pack, so later slots never go back to a lower
                    ' level than an earlier slot reached.
                    nPriority = 0
                    nShortsAdded = 0
                    nLongsAdded = 0
                    bUseLongStatsForShort = False
                    For nSymbol = 0 To nTradesInPack - 1
                        ' Once the pack's short quota is filled, this flag lets the remaining
                        ' slots take longs without the priority test, until the pack ends.
                        If nShortsAdded >= nTradesInPack - nLongsInPack Then bUseLongStatsForShort = True

                        'Get next ranked symbol.
                        bFound = False
                        ' Scans priority levels up to 4, starting from the pack's current level. A
                        ' long is taken while the pack still needs longs and the next long's level
                        ' is at or below the current one; the level test is waived once the short
                        ' quota is full. Without signal filtering and without a trade list, a long
                        ' is taken outright. Otherwise a short at or below the level is taken;
                        ' failing that, the level rises. Both Exit For statements leave the slot
                        ' loop and end the pack.
                        Do
                            tCurrent = Nothing
                            If (bNoSignals AndAlso Not bTradeList) OrElse (nLongsInPack > 0 AndAlso nLongsAdded < nLongsInPack AndAlso (bUseLongStatsForShort OrElse (anLongPriority.Length > nAvailLongs AndAlso anLongPriority(nAvailLongs) <= nPriority))) Then
                                If Not htThrottleLong.ContainsKey(nAvailLongs) Then Exit For
                                'Stock Long
                                tCurrent = htThrottleLong(nAvailLongs)
                                oOrder = IOrder.enuOrderAction.enuBuy
                                nAvailLongs += 1
                                nLongsAdded += 1
                                bFound = True
                                Exit Do
                            End If

                            If anShortPriority.Length > nAvailShorts AndAlso anShortPriority(nAvailShorts) <= nPriority Then
                                If Not htThrottleShort.ContainsKey(nAvailShorts) Then Exit For
                                'Stock Short.
                                tCurrent = htThrottleShort(nAvailShorts)
                                oOrder = IOrder.enuOrderAction.enuSellShort
                                nAvailShorts += 1
                                nShortsAdded += 1
                                bFound = True
                                Exit Do
                            End If

                            nPriority += 1
                        Loop While nPriority < 5
                        ' If no candidate is found within the five levels, this pack ends and the
                        ' outer loop moves on to the next one.
                        If Not bFound Then Exit For

                        ' Key built from broker, account and symbol identity. It is used to match
                        ' the shared throttle list, the trades collected in this call and the
                        ' cached data objects.
                        sKey = CTradePlanUtils.CreateKey(sBroker, sAccount, tCurrent.sSymbol, tCurrent.sCountry, tCurrent.sExchange, tCurrent.nSymbolType)
                        oPosition = goBrokerManager.DefaultBroker.OpenPositionCollection.Position(sAccount, tCurrent.sSymbol, tCurrent.sCountry, tCurrent.sExchange, tCurrent.nSymbolType)
                        bThrottledOpen = Not oPosition Is Nothing

                        ' There are three cases. A symbol already in the throttle list adds its
                        ' recorded funds to usage unless its position is open. A symbol already
                        ' open or already collected in this call is skipped, and an open one adds
                        ' its position value to usage. Any other symbol is sized as a new trade.
                        If anThrottleTrades.ContainsKey(sKey) Then
                            If Not bThrottledOpen Then
                                dUsedBP += anThrottleTrades(sKey).dFundsNeeded
                            End If
                        ElseIf bThrottledOpen OrElse anThrottleOrderSubmitted.ContainsKey(sKey) Then
                            ' Stepping nSymbol back makes the For loop revisit this slot with the
                            ' next candidate. As a result, skipped symbols do not use up a pack
                            ' slot when a trade list is used and chkAny is off.
                            If bTradeList AndAlso Not moTradeThrottle.chkAny.Checked Then nSymbol -= 1
                            If bThrottledOpen Then dUsedBP += Math.Abs(oPosition.AllPositionsValue(moOTUtility, moDataManager))
                        ElseIf Not bSkipExpensiveCalculations Then
                            If atSymbols.ContainsKey(sKey) Then
                                oDP = atSymbols(sKey)
                            Else
                                oDP = moDataManager.GetDP(tCurrent.sSymbol, tCurrent.sCountry, tCurrent.sExchange, tCurrent.nSymbolType, nTargetPeriodicity, nTargetCompression)
                                atSymbols.Add(sKey, oDP)
                            End If
                            If Not oDP Is Nothing AndAlso oDP.NumRec > 0 Then
                                ' Reads the last bar's record, date and close. Sizing only
                                ' proceeds with a positive close.
                                moDataManager.GetLastBarInfo(oDP, True, nEndRec, dEndDate, dLastClose)
                                If dLastClose > 0 Then
                                    dFundsNeeded = 0
                                    ' dFundsNeeded is reset first because
                                    ' CalculateThrottleQuantity returns early on several paths
                                    ' without setting it. The order direction is passed as the
                                    ' long flag.
                                    nQuantity = CalculateThrottleQuantity(oOrder = IOrder.enuOrderAction.enuBuy, dLastClose, dEquity, dMinAllocationPercent, oDP, sProfile, nEndRec, dEndDate, False, dMargin, dFundsNeeded)
                                    ' SubmitThrottleTrade returns False once the total allocation
                                    ' would be exceeded or is reached. That ends only the current
                                    ' pack's slot loop.
                                    If bTrade Then
                                        'Submit or display to the user.
                                        If Not SubmitThrottleTrade(tCurrent, sKey, oOrder, oDP, nEndRec, dEndDate, dLastClose, nQuantity, dEquity, dTotalAllocationPercent, dMargin, dFundsNeeded, dUsedBP, anThrottleOrderSubmitted, colSymbols, nLongCnt, nShortCnt) Then Exit For
                                    Else
                                        ' Display-only pass: the funds the trade would need are
                                        ' summed, for the expected-usage bar and for the search
                                        ' stop test.
                                        dExpectedBP += dFundsNeeded
                                    End If
                                End If
                            End If
                        End If

                        ' Checked after each slot so that an abort in the trade plan manager stops
                        ' the run promptly. The exit returns False.
                        If goBrokerManager.TradePlanManager.PrivoTraAborted Then
                            If bUseAllBP Then goMouse.Done()
                            Exit Function
                        End If
                    Next
                Next

                ' Without the search there is a single pass. A skip pass also stops after one
                ' pass, because it sized nothing.
                If Not bUseAllBP Then Exit Do

                If bSkipExpensiveCalculations Then Exit Do

                'If BP is < 100% than increment by 1 percent each time.
                If dExpectedBP > dEquity / 100 * dTotalAllocationPercent Then
                    moTradeThrottle.nudBPperTrade.Value = CInt(dMinAllocationPercent - 1)
                    Exit Do
                End If

                dMinAllocationPercent += 1
                ' No percent up to 100 went over the total, so the box is set to 0.
                If dMinAllocationPercent > 100 Then
                    moTradeThrottle.nudBPperTrade.Value = 0
                    Exit Do
                End If
            Loop
        End If

        If bUseAllBP Then goMouse.Done()
        ' In trade mode, confirmation shows the collected trades, or a message when there are
        ' none. Autoplay submits the trades, and obtain-trades leaves them in colSymbols for the
        ' caller.
        If bTrade Then
            Select Case nAction
                Case enuCalculationAction.enuConfirmation
                    If anThrottleOrderSubmitted Is Nothing OrElse anThrottleOrderSubmitted.Count = 0 Then
                        MsgBox(TL("No available trades."), MsgBoxStyle.OkOnly, TL("Enter Trades"))
                    Else
                        moTradeThrottle.DisplayPotentialTrades(Nothing, anThrottleOrderSubmitted)
                    End If

                Case enuCalculationAction.enuAutoPlay
                    goBrokerManager.TradePlanManager.SubmitPrivoTraTrades(anThrottleOrderSubmitted, False, moTradeThrottle.ctlThrottleSettings1.cmbTradeplan.SelectedItem.ToString, False)

                Case enuCalculationAction.enuObtainTrades

            End Select
        Else
            ' Display mode needs the max-margin label to scale the meters. The meters are redrawn
            ' first, so the expected bar is placed against fresh values.
            If moTradeThrottle.lblMaxMargin.Text.Length Then
                UpdateThrottleStatus()

                If Not bSkipExpensiveCalculations Then
                    ' Top of the expected-usage bar, clamped so that usage beyond the limit sits
                    ' at the top. With 60000 expected on 100000 equity and a 200 % limit, the top
                    ' is 200*(1-0.3) = 140 on a 200-high meter.
                    If dEquity > 0 Then
                        nExpMargin = CInt(moTradeThrottle.ctlMargin.MeterHeight * (1 - Math.Min(1, dExpectedBP / dEquity / CSng(moTradeThrottle.lblMaxMargin.Text) * 100)))
                    Else
                        nExpMargin = moTradeThrottle.ctlMargin.Value1Bottom()
                    End If
                    moTradeThrottle.ctlMargin.ExpectedValue = nExpMargin
                End If

                ' With a trade list, the short-side arrays are shown; otherwise the long-side
                ' arrays are shown. Both ranked collections are passed either way.
                If bTradeList Then
                    moTradeThrottle.DisplayFLValues(atThrottleShortStocks, aoShortSignals, aoShortPatterns, abShortGroupConfirm, abShortEquityFilter, sAccount, goBrokerManager.DefaultBroker.OpenPositionCollection, goBrokerManager.DefaultBroker.OpenOrderCollection, htThrottleLong, htThrottleShort, bTrade)
                Else
                    moTradeThrottle.DisplayFLValues(atThrottleLongStocks, aoLongSignals, aoLongPatterns, abLongGroupConfirm, abLongEquityFilter, sAccount, goBrokerManager.DefaultBroker.OpenPositionCollection, goBrokerManager.DefaultBroker.OpenOrderCollection, htThrottleLong, htThrottleShort, bTrade)
                End If

                ' Uses the counts saved before the pack loop reused the counters as cursors.
                moTradeThrottle.lblExpLS.Text = TL("Avail. Longs: " & nLongTradesAvail.ToString & "; Avail. Shorts: " & nShortTradesAvail.ToString & ".")
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Requests a chain update for every candidate at once and waits for all of them. Each request
    ''' carries its own ManualResetEventSlim as async state, which UpdateOptionChainComplete sets.
    ''' The wait polls every 10 ms while pumping UI messages and gives up after 30 seconds, on
    ''' application exit, or when the form is gone. The events are disposed in every case.
    ''' </summary>
    Private Sub UpdateOptionChains(ByVal atSymbolsLong() As tSymbol, ByVal atSymbolsShort() As tSymbol)
        ' A Static local is kept per instance. Message pumping in the wait loop can let another
        ' refresh reach this method; such a nested call is logged and returns at once.
        Static bUpdating As Boolean
        Dim aoEvents() As ManualResetEventSlim
        Dim aoHandles() As WaitHandle
        Dim nIndex As Integer = 0

        If bUpdating Then
            Log("Trade Equalizer: Re-entrance in Update Option Chains.")
            Exit Sub
        End If

        bUpdating = True
        Try
            Dim oEvent As ManualResetEventSlim
            Dim nLong As Integer
            Dim nShort As Integer
            Dim bDone As Boolean
            Dim oWatch As Stopwatch
            Dim nEvent As Integer

            Try
                goProcess.ProcessMajor = TL("Updating options data....")
                ' One slot per symbol across both lists, longs first. With two empty lists the
                ' arrays are empty, and the wait ends on its first check.
                ReDim aoEvents(atSymbolsLong.Length + atSymbolsShort.Length - 1)
                ReDim aoHandles(atSymbolsLong.Length + atSymbolsShort.Length - 1)

                For nLong = 0 To atSymbolsLong.Length - 1
                    oEvent = New ManualResetEventSlim(False)
                    goOptionsDataManager.BeginUpdateOptionable(atSymbolsLong(nLong).sSymbol, atSymbolsLong(nLong).sCountry, atSymbolsLong(nLong).sExchange, enuSymbolType.enuSymbolTypeOption, True, False, oEvent, AddressOf UpdateOptionChainComplete)
                    aoEvents(nIndex) = oEvent
                    aoHandles(nIndex) = oEvent.WaitHandle
                    nIndex += 1
                Next

                For nShort = 0 To atSymbolsShort.Length - 1
                    oEvent = New ManualResetEventSlim(False)
                    goOptionsDataManager.BeginUpdateOptionable(atSymbolsShort(nShort).sSymbol, atSymbolsShort(nShort).sCountry, atSymbolsShort(nShort).sExchange, enuSymbolType.enuSymbolTypeOption, True, False, oEvent, AddressOf UpdateOptionChainComplete)
                    aoEvents(nIndex) = oEvent
                    aoHandles(nIndex) = oEvent.WaitHandle
                    nIndex += 1
                Next

                Try
                    bDone = False
                    oWatch = Stopwatch.StartNew()
                    ' And, not AndAlso, so both sides are always evaluated. That does no harm for
                    ' two Boolean reads.
                    Do While Not goGlobals.gbExit And Not bDone
                        If moTradeThrottle Is Nothing Then Exit Do
                        If moTradeThrottle.IsDisposed Then Exit Do

                        bDone = True
                        For nEvent = 0 To aoEvents.Length - 1
                            If Not aoEvents(nEvent).IsSet Then
                                bDone = False
                                Exit For
                            End If
                        Next

                        ' The timeout counts from when the wait starts, after all requests are
                        ' issued. Requests still running at that point are abandoned, and the
                        ' timeout is logged.
                        If oWatch.Elapsed.TotalSeconds > 30 Then
                            Log("Update Option Chains for {0} symbols timeout.", atSymbolsLong.Length + atSymbolsShort.Length)
                            Exit Do
                        End If

                        Thread.Sleep(10)
                        Application.DoEvents()
                    Loop
                    oWatch.Stop()

                    Log("Update Option Chains for {0} symbols took {1} ms.", atSymbolsLong.Length + atSymbolsShort.Length, oWatch.Elapsed.TotalMilliseconds)
                    goProcess.ProcessMajor = TL("Update options data completed.")
                Finally
                    ' Because the events are disposed here, a callback that arrives after a
                    ' timeout can touch a disposed event. That is why UpdateOptionChainComplete
                    ' catches ObjectDisposedException.
                    For Each oDoneEvent As ManualResetEventSlim In aoEvents
                        oDoneEvent.Dispose()
                    Next
                End Try
            Catch oEX As Exception
                goProcess.ProcessMajor = TL("Update options data failed: " & oEX.Message)
                LogException(oEX, False)
            End Try
        Finally
            bUpdating = False
        End Try
    End Sub

    ''' <summary>
    ''' Callback for each chain update. It sets the request's event so the wait loop counts it as
    ''' done. Nothing is set once the form is gone, since the wait loop stops on its own in that
    ''' case.
    ''' </summary>
    Private Sub UpdateOptionChainComplete(ByVal oResult As CUpdateOptionableAsyncResult)
        Try
            If moTradeThrottle Is Nothing OrElse moTradeThrottle.IsDisposed Then Exit Sub
            CType(oResult.AsyncState, ManualResetEventSlim).Set()
        Catch oEX As ObjectDisposedException
            Log("frmTrademanager.UpdateChainComplete 'Object Disposed' error: " & oEX.Message)
        Catch oEX As Exception
            LogException(oEX, False)
        End Try
    End Sub

    ''' <summary>
    ''' Wraps the candidates as TypeThrottleTrade records, passes them to
    ''' PerformSymbolFilteringAndRanking, and rebuilds the four parallel ByRef arrays in the order
    ''' and count the container has afterwards. Each entry is matched back to its original signal,
    ''' pattern and strategy by ticker text alone, using the first original with that ticker.
    ''' </summary>
    Private Sub ThrottleFilteringandRanking(ByRef atSymbols() As tSymbol, ByRef anSignals() As enuSignals, ByRef anPatterns() As enuPatternDirection, ByRef asStrategies() As String, ByRef sDebugMsg As String, ByRef sErrorMsg As String)
        Dim colDataContainer As New List(Of TypeThrottleTrade)
        Dim atLocalSymbols() As tSymbol
        Dim anLocalSignals() As enuSignals
        Dim anLocalPatterns() As enuPatternDirection
        Dim anLocalStrategies() As String

        'Add the Current Trade Throttle symbols
        atLocalSymbols = atSymbols
        anLocalSignals = anSignals
        anLocalPatterns = anPatterns
        anLocalStrategies = asStrategies

        Dim nCnt As Integer
        Dim nNewSet As Integer
        Dim oTrade As TypeThrottleTrade
        Dim oSymbol As tSymbol
        For Each oSymbol In atSymbols
            oTrade = New TypeThrottleTrade
            oTrade.oSymbol = oSymbol
            colDataContainer.Add(oTrade)
        Next

        'DO FILTERING AND RANKING
        PerformSymbolFilteringAndRanking(moTradeThrottle.ctlThrottleSettings1, goGlobals.OT_Now, sDebugMsg, colDataContainer, sErrorMsg)

        'Now update the Trade Throttle symbol list.
        ReDim atSymbols(colDataContainer.Count - 1)
        ReDim anSignals(colDataContainer.Count - 1)
        ReDim anPatterns(colDataContainer.Count - 1)
        ReDim asStrategies(colDataContainer.Count - 1)
        For Each oTrade In colDataContainer
            For nCnt = 0 To atLocalSymbols.Length - 1
                If oTrade.oSymbol.sSymbol = atLocalSymbols(nCnt).sSymbol Then
                    atSymbols(nNewSet) = atLocalSymbols(nCnt)
                    anSignals(nNewSet) = anLocalSignals(nCnt)
                    anPatterns(nNewSet) = anLocalPatterns(nCnt)
                    asStrategies(nNewSet) = anLocalStrategies(nCnt)
                    nNewSet += 1
                    Exit For
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Moves the candidates that pass the signal settings into one side's ranked collection, keyed
    ''' by a running count and paired with the priority level each was accepted at, then applies the
    ''' group and equity filters. bTradeList, which the caller fills with its no-signal flag,
    ''' accepts every symbol of a supported type and skips both the in-signal age test and the group
    ''' filter. abGroupConfirm marks symbols the group filter kept; abEquityFilter marks those the
    ''' equity filter removed.
    ''' </summary>
    Private Sub AllowedThrottleSignals(ByVal bLong As Boolean, ByVal bTradeList As Boolean, ByVal atSymbols() As tSymbol, ByRef anSignals() As enuSignals, ByRef anPatterns() As enuPatternDirection, ByRef abGroupConfirm() As Boolean, ByRef abEquityFilter() As Boolean, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef colLongTrades As SortedList(Of Integer, tSymbol), ByRef anLongPriority As Integer(), ByRef nLongTrades As Integer, ByRef colShortTrades As SortedList(Of Integer, tSymbol), ByRef anShortPriority As Integer(), ByRef nShortTrades As Integer)
        Dim bHaveSignals As Boolean
        Dim nSigBars As Integer
        Dim nProbability As Integer
        Dim nOriginalBars As Integer
        Dim nSigStrength As Short
        Dim nNSD As Short
        Dim nIDSig As enuSignals
        Dim nInBars As Integer
        Dim oPatterns As enuPatternDirection
        Dim nLevelID As enuSignals
        Dim nLevel As Integer
        Dim nOriginalSigBars As Integer
        Dim oSignals As enuSignals
        Dim nOrigTotalPipe As Integer
        Dim nSymbol As Integer
        Dim oAnalyze As CAnalyze
        Dim sSignalGrade As String
        Dim sTempAnalysis As String = ""
        Dim oSymbol As tSymbol

        If Not bTradeList Then
            'Get min in bars pipeline
            If moTradeThrottle.txtInBars.Text.Length Then
                nInBars = CInt(moTradeThrottle.txtInBars.Text)
            End If

            'Get all symbols with signal in pipeline meeting criteria
            For nSymbol = 0 To atSymbols.Length - 1
                If anSignals(nSymbol) = enuSignals.enuSignalsTradingLong OrElse anSignals(nSymbol) = enuSignals.enuSignalsTradingShort Then
                    oAnalyze = goAnalyzeServer.GetReference(atSymbols(nSymbol).sSymbol, atSymbols(nSymbol).sCountry, atSymbols(nSymbol).sExchange, atSymbols(nSymbol).nSymbolType, Nothing)
                    oAnalyze.GetSignalInfo(nPeriodicity, nCompression, bHaveSignals, (goGlobals.Mode = enuMode.SIMULATION_MODE), goGlobals.OT_Now, nProbability, nSigStrength, nSigBars, nOriginalBars, nNSD, nOriginalSigBars, nOrigTotalPipe, sTempAnalysis, nIDSig, nLevelID)

                    If nSigBars > nInBars Then
                        anSignals(nSymbol) = enuSignals.enuSignalsNone
                    End If
                End If
            Next
        End If

        'GET all symbols matching priority setting filtering
        For nLevel = 0 To moTradeThrottle.Priority.Length - 1
            sSignalGrade = moTradeThrottle.Priority.Substring(nLevel, 1)

            For nSymbol = 0 To atSymbols.Length - 1
                oSignals = anSignals(nSymbol)
                oPatterns = anPatterns(nSymbol)
                oSymbol = atSymbols(nSymbol)

                ' Only stocks, futures and forex can be candidates. ContainsValue keeps a symbol
                ' that passes at several levels at its first, lowest level.
                If oSymbol.nSymbolType = enuSymbolType.enuSymbolTypeStock OrElse oSymbol.nSymbolType = enuSymbolType.enuSymbolTypeFuture OrElse oSymbol.nSymbolType = enuSymbolType.enuSymbolTypeForex Then
                    If bLong Then
                        If bTradeList OrElse ThrottleTradeSymbol(True, oSymbol, oSignals, oPatterns, sSignalGrade, nPeriodicity, nCompression) Then
                            If Not colLongTrades.ContainsValue(oSymbol) Then
                                ' Keys continue from the shared counter. This keeps them
                                ' contiguous from 0 and aligned with the indexes of the priority
                                ' array.
                                colLongTrades.Add(nLongTrades, oSymbol)
                                ReDim Preserve anLongPriority(nLongTrades)
                                anLongPriority(nLongTrades) = nLevel
                                nLongTrades += 1
                            End If
                        End If
                    Else
                        If bTradeList OrElse ThrottleTradeSymbol(False, oSymbol, oSignals, oPatterns, sSignalGrade, nPeriodicity, nCompression) Then
                            If Not colShortTrades.ContainsValue(oSymbol) Then
                                colShortTrades.Add(nShortTrades, oSymbol)
                                ReDim Preserve anShortPriority(nShortTrades)
                                anShortPriority(nShortTrades) = nLevel
                                nShortTrades += 1
                            End If
                        End If
                    End If
                End If
            Next

            If Not moTradeThrottle.chkUsePriority.Checked Then Exit For
            If bTradeList Then Exit For
        Next

        'CHECK IF IN GROUP SIGNALS
        ReDim abGroupConfirm(atSymbols.Length - 1)
        ReDim abEquityFilter(atSymbols.Length - 1)
        ' The ByVal inputs keep referring to the old collection and array, while the ByRef
        ' outputs, passed the same variables, receive new ones. This lets each filter read the old
        ' list while building its replacement.
        If Not bTradeList Then FilterThrottleGroupTrades(nLongTrades, colLongTrades, anLongPriority, nLongTrades, colLongTrades, anLongPriority, True, atSymbols, abGroupConfirm)
        FilterThrottleEquityTrades(nLongTrades, colLongTrades, anLongPriority, nLongTrades, colLongTrades, anLongPriority, True, atSymbols, abEquityFilter, nPeriodicity, nCompression)

        If Not bTradeList Then FilterThrottleGroupTrades(nShortTrades, colShortTrades, anShortPriority, nShortTrades, colShortTrades, anShortPriority, False, atSymbols, abGroupConfirm)
        FilterThrottleEquityTrades(nShortTrades, colShortTrades, anShortPriority, nShortTrades, colShortTrades, anShortPriority, False, atSymbols, abEquityFilter, nPeriodicity, nCompression)
    End Sub

    ''' <summary>
    ''' Decides whether one symbol's current signal and pattern qualify it for the given direction.
    ''' A symbol that already has a throttle-list entry for the default account is refused. With
    ''' priority on, only the signal kind named by the grade letter counts, and only if its box is
    ''' checked. Without priority, any checked kind counts. The require-signal and require-pattern
    ''' boxes then narrow the result.
    ''' </summary>
    Private Function ThrottleTradeSymbol(ByVal bLong As Boolean, ByVal tSymbol As tSymbol, ByVal nSignal As enuSignals, ByVal nPattern As enuPatternDirection, ByVal sAllowSignal As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Boolean
        Dim bSuccess As Boolean
        Dim oTrades As SortedList(Of String, TypeThrottleTrade)
        Dim sKey As String

        sKey = CTradePlanUtils.CreateKey(goBrokerManager.DefaultBroker.Broker, goBrokerManager.DefaultBroker.DefaultAccount.AccountName, tSymbol.sSymbol, tSymbol.sCountry, tSymbol.sExchange, tSymbol.nSymbolType)
        oTrades = goBrokerManager.TradePlanManager.ThrottleTrades

        'Do not submit trade if trade has been submitted already
        If Not oTrades Is Nothing Then
            ' Exit Function returns False, the default value.
            If oTrades.ContainsKey(sKey) Then Exit Function
        End If

        'Return True if it meets the throttle trade criteria
        If moTradeThrottle.chkUsePriority.Checked Then
            Select Case sAllowSignal
                Case "F"
                    'FORMING
                    If moTradeThrottle.chkFormingSignal.Checked Then bSuccess = CBool(IIf(bLong, nSignal = enuSignals.enuSignalsPendingLong, nSignal = enuSignals.enuSignalsPendingShort))
                Case "N"
                    'NEW
                    If moTradeThrottle.chkNewSignal.Checked Then bSuccess = CBool(IIf(bLong, nSignal = enuSignals.enuSignalsLong, nSignal = enuSignals.enuSignalsShort))
                Case "R"
                    'REINFORCING
                    If moTradeThrottle.chkReinforcingSignal.Checked Then bSuccess = CBool(IIf(bLong, nSignal = enuSignals.enuSignalsReinforcingLong, nSignal = enuSignals.enuSignalsReinforcingShort))
                Case "I"
                    'CONFIRMING
                    If moTradeThrottle.chkInSignal.Checked Then bSuccess = CBool(IIf(bLong, nSignal = enuSignals.enuSignalsTradingLong, nSignal = enuSignals.enuSignalsTradingShort))
                Case "C"
                    'CONTINUING
                    If moTradeThrottle.chkPattern.Checked Then bSuccess = CBool(IIf(bLong, nPattern = enuPatternDirection.enuLongCurrent, nPattern = enuPatternDirection.enuShortCurrent))
            End Select
        Else
            If moTradeThrottle.chkFormingSignal.Checked Then bSuccess = CBool(IIf(bLong, nSignal = enuSignals.enuSignalsPendingLong, nSignal = enuSignals.enuSignalsPendingShort))
            If Not bSuccess AndAlso moTradeThrottle.chkNewSignal.Checked Then bSuccess = CBool(IIf(bLong, nSignal = enuSignals.enuSignalsLong, nSignal = enuSignals.enuSignalsShort))
            If Not bSuccess AndAlso moTradeThrottle.chkReinforcingSignal.Checked Then bSuccess = CBool(IIf(bLong, nSignal = enuSignals.enuSignalsReinforcingLong, nSignal = enuSignals.enuSignalsReinforcingShort))
            If Not bSuccess AndAlso moTradeThrottle.chkInSignal.Checked Then bSuccess = CBool(IIf(bLong, nSignal = enuSignals.enuSignalsTradingLong, nSignal = enuSignals.enuSignalsTradingShort))
            If Not bSuccess AndAlso moTradeThrottle.chkPattern.Checked Then bSuccess = CBool(IIf(bLong, nPattern = enuPatternDirection.enuLongCurrent, nPattern = enuPatternDirection.enuShortCurrent))
        End If

        'If not meeting the single signal then get out.
        If Not bSuccess Then Exit Function

        'If required then the current signal must be a signal in the trade direction.
        If moTradeThrottle.chkRequireSignal.Checked Then
            ' Any of the four signal kinds in the trade direction meets the requirement, so a
            ' match on a pattern alone fails here.
            If bLong Then
                bSuccess = (nSignal = enuSignals.enuSignalsPendingLong) OrElse (nSignal = enuSignals.enuSignalsLong) OrElse (nSignal = enuSignals.enuSignalsReinforcingLong) OrElse (nSignal = enuSignals.enuSignalsTradingLong)
            Else
                bSuccess = (nSignal = enuSignals.enuSignalsPendingShort) OrElse (nSignal = enuSignals.enuSignalsShort) OrElse (nSignal = enuSignals.enuSignalsReinforcingShort) OrElse (nSignal = enuSignals.enuSignalsTradingShort)
            End If
        End If
        If Not bSuccess Then Exit Function

        'If required then symbol must have a chart pattern
        If moTradeThrottle.chkRequirePattern.Checked Then bSuccess = CBool(IIf(bLong, nPattern = enuPatternDirection.enuLongCurrent, nPattern = enuPatternDirection.enuShortCurrent))

        ' When the pattern box is checked, the result is the pattern test alone, because the
        ' earlier tests must already have passed to reach this point.
        ThrottleTradeSymbol = bSuccess
    End Function

    ''' <summary>
    ''' Keeps only the candidates whose group holds more candidates on this side than the
    ''' group-signals box requires. Example: with a required count of 1, two candidates in one group
    ''' both stay, and a lone candidate in another group is dropped. Kept candidates are renumbered
    ''' from 0 together with their priorities, and their entries in atSymbols receive a
    ''' group-confirm flag. The method does nothing when group confirmation is off.
    ''' </summary>
    Private Sub FilterThrottleGroupTrades(ByVal nTradesIn As Integer, ByVal colTradesIn As SortedList(Of Integer, tSymbol), ByVal anPriorityIn As Integer(), ByRef nTradesOut As Integer, ByRef colTradesOut As SortedList(Of Integer, tSymbol), ByRef anPriorityOut As Integer(), ByVal bLong As Boolean, ByVal atSymbols() As tSymbol, ByRef abGroupConfirm() As Boolean)
        If Not moTradeThrottle.chkGroupConf.Checked Then Exit Sub

        Dim asGroup As SortedList(Of String, Integer)
        Dim nGroupConf As Integer
        ' An empty box leaves the requirement at 0, so every group that has a candidate passes.
        If moTradeThrottle.txtGroupSignals.Text.Length Then nGroupConf = CInt(moTradeThrottle.txtGroupSignals.Text)

        'Load all groups.
        asGroup = New SortedList(Of String, Integer)
        Dim nGroup As Integer
        Dim nSymbol As Integer
        Dim sGroup As String
        For nSymbol = 0 To nTradesIn - 1
            ' Item on an integer-keyed SortedList looks up by key, which relies on the keys
            ' running from 0 to nTradesIn-1.
            sGroup = colTradesIn.Item(nSymbol).sGroup
            If asGroup.ContainsKey(sGroup) Then
                asGroup(sGroup) += 1
            Else
                asGroup.Add(sGroup, 1)
            End If
        Next

        'Keep only symbols whose group has more signals than required.
        nTradesOut = 0
        colTradesOut = New SortedList(Of Integer, tSymbol)
        For nSymbol = 0 To nTradesIn - 1
            sGroup = colTradesIn.Item(nSymbol).sGroup
            If asGroup(sGroup) > nGroupConf Then
                colTradesOut.Add(nTradesOut, colTradesIn(nSymbol))
                ReDim Preserve anPriorityOut(nTradesOut)
                anPriorityOut(nTradesOut) = anPriorityIn(nSymbol)
                nTradesOut += 1

                For nGroup = 0 To atSymbols.Length - 1
                    ' Flags the first matching entry in this call's symbol array. Candidates with
                    ' no match there leave every flag unchanged.
                    If Object.Equals(colTradesIn(nSymbol), atSymbols(nGroup)) Then
                        abGroupConfirm(nGroup) = True
                        Exit For
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Drops stock candidates that fail the minimum short price or the maximum bid/ask spread
    ''' setting. Survivors are renumbered from 0 with their priorities, and removed candidates are
    ''' flagged in abEquityFilter. Futures, forex, and stocks without bar data or a positive close
    ''' pass unchecked. The spread test runs only outside simulation and only when real-time data
    ''' exists. The method returns untouched when neither setting is on.
    ''' </summary>
    Private Sub FilterThrottleEquityTrades(ByVal nTradesIn As Integer, ByVal colTradesIn As SortedList(Of Integer, tSymbol), ByVal anPriorityIn As Integer(), ByRef nTradesOut As Integer, ByRef colTradesOut As SortedList(Of Integer, tSymbol), ByRef anPriorityOut As Integer(), ByVal bLong As Boolean, ByVal atSymbols() As tSymbol, ByRef abEquityFilter() As Boolean, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
        If Not moTradeThrottle.mbMinShortPrice AndAlso Not moTradeThrottle.mbMaxBidAskSpread Then Exit Sub

        nTradesOut = 0
        colTradesOut = New SortedList(Of Integer, tSymbol)

        Dim bValid As Boolean
        Dim dBidAskSpread As Double
        Dim dEndDate As Date
        Dim dLastClose As Double
        Dim nEndRec As Integer
        Dim nLong As Integer
        Dim nSymbol As Integer
        Dim oDP As CNSDPBase
        Dim oRT As IOTRTData
        Dim oTrade As tSymbol
        For nSymbol = 0 To nTradesIn - 1
            oTrade = colTradesIn.Item(nSymbol)
            bValid = True
            If oTrade.nSymbolType = enuSymbolType.enuSymbolTypeStock Then
                'Min Short Price Check.
                'NOTE: Only check this if data is available. If not, let the trade through.
                oDP = moDataManager.GetDP(oTrade.sSymbol, oTrade.sCountry, oTrade.sExchange, oTrade.nSymbolType, nPeriodicity, nCompression)
                If Not oDP Is Nothing AndAlso oDP.NumRec > 0 Then
                    moDataManager.GetLastBarInfo(oDP, True, nEndRec, dEndDate, dLastClose)

                    If dLastClose > 0 Then
                        ' The minimum price applies only to shorts. For example, a short at 4.50
                        ' with a 5.00 minimum is removed.
                        If Not bLong AndAlso moTradeThrottle.mbMinShortPrice AndAlso dLastClose < moTradeThrottle.mfMinShortPrice Then
                            bValid = False
                        End If

                        'Max Bid/Ask check. Validate Percent or Dollar.
                        If Not moOTUtility.SimMode AndAlso moTradeThrottle.mbMaxBidAskSpread Then
                            oRT = moDataManager.GetDataObject(oDP.Symbol, oDP.Country, oDP.Exchange, oDP.SymbolType)

                            If Not oRT Is Nothing Then
                                ' The spread is the absolute bid/ask difference, compared either
                                ' as a percent of the close or as a price. Bid 9.90 and ask 10.10
                                ' on a close of 10 give 0.20, or 2 %. That is removed under a 1 %
                                ' limit but kept under a 0.25 price limit.
                                dBidAskSpread = Math.Abs(oRT.GetRTFieldDouble(enuField.enuFieldBid) - oRT.GetRTFieldDouble(enuField.enuFieldAsk))
                                If moTradeThrottle.mbMaxBidAskPercent Then
                                    If dBidAskSpread / dLastClose * 100 > moTradeThrottle.mfMaxBidAskSpread Then
                                        bValid = False
                                    End If
                                Else
                                    If dBidAskSpread > moTradeThrottle.mfMaxBidAskSpread Then
                                        bValid = False
                                    End If
                                End If
                            End If
                        End If

                    End If
                End If
            End If

            If bValid Then
                colTradesOut.Add(nTradesOut, colTradesIn(nSymbol))
                ReDim Preserve anPriorityOut(nTradesOut)
                anPriorityOut(nTradesOut) = anPriorityIn(nSymbol)
                nTradesOut += 1
            Else
                For nLong = 0 To atSymbols.Length - 1
                    If Object.Equals(colTradesIn(nSymbol), atSymbols(nLong)) Then
                        abEquityFilter(nLong) = True
                        Exit For
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Turns the long and short candidate counts into packs: how many packs, how many trades per
    ''' pack, and how many of those are longs, with the rest shorts. Without chkAny, the ratio
    ''' trackbar picks a fixed shape from 6 (longs only) down to 0 (shorts only), and the side that
    ''' runs out first limits the pack count. Example: value 4 means 2 longs and 1 short, so 7 longs
    ''' and 5 shorts give min(floor(7/2), 5) = 3 packs of 3. Returns True when at least one pack
    ''' results.
    ''' </summary>
    Private Function CalculatePackTrades(ByVal nLongTrades As Integer, ByVal nShortTrades As Integer, ByVal bTradeList As Boolean, ByRef nNumPackTrades As Integer, ByRef nTradesInPack As Integer, ByRef nLongsInPack As Integer) As Boolean
        Dim dLSPack As Single

        'Figure out how many pack trades there are if confirm all is on.
        If moTradeThrottle.chkAny.Checked Then
            'Need to allow for Unbalanced LS during Confirm all.
            If nShortTrades = 0 Then
                moTradeThrottle.trkLSRatio.Value = 6
            Else
                If nLongTrades = 0 Then
                    moTradeThrottle.trkLSRatio.Value = 0
                Else
                    dLSPack = CSng(nLongTrades / nShortTrades)
                    Select Case True
                        Case dLSPack >= 3
                            moTradeThrottle.trkLSRatio.Value = 5
                        Case dLSPack >= 2
                            moTradeThrottle.trkLSRatio.Value = 4
                        Case dLSPack <= 1 / 3
                            moTradeThrottle.trkLSRatio.Value = 1
                        Case dLSPack <= 1 / 2
                            moTradeThrottle.trkLSRatio.Value = 2
                        Case Else
                            moTradeThrottle.trkLSRatio.Value = 3
                    End Select
                End If
            End If

            ' In the trade-list shape, CInt rounds halves to even, so 5 longs give 2 longs per
            ' pack and 7 give 4. The pack size is twice the long count.
            If bTradeList Then
                nLongsInPack = CInt(nLongTrades / 2)
                nTradesInPack = nLongTrades * 2
                nNumPackTrades = 1
            Else
                nLongsInPack = nLongTrades
                nTradesInPack = nLongTrades + nShortTrades
                nNumPackTrades = 1
            End If
        Else
            'Determine based on trkLSRatio.
            Select Case moTradeThrottle.trkLSRatio.Value
                Case 6
                    nNumPackTrades = nLongTrades
                    nTradesInPack = 1
                    nLongsInPack = 1
                Case 5
                    nNumPackTrades = CInt(Math.Min(Math.Floor(nLongTrades / 3), nShortTrades))
                    nTradesInPack = 4
                    nLongsInPack = 3
                Case 4
                    nNumPackTrades = CInt(Math.Min(Math.Floor(nLongTrades / 2), nShortTrades))
                    nTradesInPack = 3
                    nLongsInPack = 2
                Case 3
                    nNumPackTrades = Math.Min(nLongTrades, nShortTrades)
                    nTradesInPack = 2
                    nLongsInPack = 1
                Case 2
                    nNumPackTrades = CInt(Math.Min(nLongTrades, Math.Floor(nShortTrades / 2)))
                    nTradesInPack = 3
                    nLongsInPack = 1
                Case 1
                    nNumPackTrades = CInt(Math.Min(nLongTrades, Math.Floor(nShortTrades / 3)))
                    nTradesInPack = 4
                    nLongsInPack = 1
                Case 0
                    nNumPackTrades = nShortTrades
                    nTradesInPack = 1
                    nLongsInPack = 0
            End Select
        End If

        CalculatePackTrades = (nNumPackTrades > 0)
    End Function

    ''' <summary>
    ''' Sizes one trade from equity (dInitialBP) and the per-trade percent fAllocation, and reports
    ''' the per-unit margin and the total funds through the ByRef outputs. A trade plan that targets
    ''' options is sized by the plan's margin in blocks of 100. Otherwise stocks are sized by the
    ''' last close, with optional caps and increments, and futures and forex by their margin.
    ''' Returns 0 whenever a check fails or data is missing. dMargin stays 1 unless a margin is
    ''' found.
    ''' </summary>
    Private Function CalculateThrottleQuantity(ByVal bLong As Boolean, ByVal dLastClose As Double, ByVal dInitialBP As Double, ByVal fAllocation As Single, ByVal oDP As CNSDPBase, ByVal sProfile As String, ByVal nEndRec As Integer, ByVal dEndDate As Date, bUpdateOptionsData As Boolean, ByRef dMargin As Double, ByRef dFundsNeeded As Double) As Integer
        Dim dBidAskSpread As Double
        Dim dActualMargin As Double
        Dim nRemainder As Integer
        Dim nQuantity As Integer
        Dim oRT As IOTRTData
        Dim oSymbol As INSSymbol = Nothing

        If dLastClose <= 0 Then Exit Function

        dMargin = 1

        ' The trade plan setting picks the template. "(Strategy)" loads the symbol's signal
        ' template and falls back to the default template; any other name is looked up directly.
        If Not moTradeThrottle.ctlThrottleSettings1.cmbTradeplan.SelectedItem.ToString = "(None)" Then
            Dim oTemplate As ITradePlanTemplate
            Dim oStrategy As ITradePlan
            Dim oTradeSize As CTradeSize
            Dim oOptionPlan As ITradePlan
            If moTradeThrottle.ctlThrottleSettings1.cmbTradeplan.SelectedItem.ToString = "(Strategy)" Then
                With oDP
                    oTemplate = goBrokerManager.TradePlanManager.LoadSignalTemplate(.Symbol)
                End With
                If oTemplate Is Nothing Then oTemplate = goBrokerManager.TradePlanManager.TradePlanTemplate(goBrokerManager.TradePlanManager.DefaultTemplate)
            Else
                oTemplate = goBrokerManager.TradePlanManager.TradePlanTemplate(moTradeThrottle.ctlThrottleSettings1.cmbTradeplan.SelectedItem.ToString)
            End If

            'NEED MARGIN FOR THE MAX LOSS OF AN OPTION SPACE.
            If oTemplate.Target = ITradePlanTemplate.enuTemplateTarget.enuOptions Then
                If Not oDP.SupportsOptions Then Exit Function
                If Not moOTUtility.GetSymbolInfo(oDP.Symbol, oDP.Country, oSymbol) Then Exit Function

                oStrategy = CType(IIf(bLong, oTemplate.LongPlan, oTemplate.ShortPlan), ITradePlan)
                oTradeSize = New CTradeSize(oSymbol, dEndDate, dLastClose, 0, goBrokerManager.DefaultBroker.OrderSupport(), sProfile, False)

                ' The per-unit margin comes from a searched option plan when the strategy searches
                ' the option space, and from the strategy itself otherwise. It is rounded to the
                ' tick size. A margin that is not positive, including NaN, stops sizing.
                If oStrategy.OptionSearchSettings.SearchOptionSpace Then
                    oOptionPlan = goBrokerManager.TradePlanManager.FindOptionPlan(oTemplate, oDP, nEndRec, bLong, 100, (goGlobals.Mode = enuMode.TRADES_MODE), bUpdateOptionsData)
                    If oOptionPlan Is Nothing Then Exit Function
                    dActualMargin = COrderUtils.RoundPrice(oTradeSize.Margin(oDP, nEndRec, oOptionPlan), oDP.TickSize)
                Else
                    dActualMargin = COrderUtils.RoundPrice(oTradeSize.Margin(oDP, nEndRec, oStrategy), oDP.TickSize)
                End If

                If Not (dActualMargin > 0) Then Exit Function

                ' Options quantity is the floor of the allocated funds over the margin, rounded
                ' down to whole hundreds with a floor of 100. With 100000 equity at 5 %, 5000/2.5
                ' = 2000 stays 2000; 5000/40 = 125 becomes 100; and 5000/80 = 62 drops to 0 and is
                ' raised to 100.
                nQuantity = CInt(Math.Floor(dInitialBP / 100 * fAllocation / dActualMargin))
                nQuantity = CInt(Math.Floor(nQuantity / 100) * 100)
                If nQuantity < 100 Then nQuantity = 100

                dMargin = dActualMargin
                dFundsNeeded = Math.Abs(nQuantity * dActualMargin)

                CalculateThrottleQuantity = nQuantity
                Exit Function
            End If
        End If

        If oDP.SymbolType = enuSymbolType.enuSymbolTypeStock Then

            ' With chkAny, the minimum short price and spread tests are applied again at sizing
            ' time. A stock that fails either test gets quantity 0.
            If moTradeThrottle.chkAny.Checked Then

                'Min Short Price Check.
                If Not bLong AndAlso moTradeThrottle.mbMinShortPrice AndAlso dLastClose < moTradeThrottle.mfMinShortPrice Then Exit Function

                'Max Bid/Ask check. Validate Percent or Dollar.
                If Not moOTUtility.SimMode AndAlso moTradeThrottle.mbMaxBidAskSpread Then
                    oRT = moDataManager.GetDataObject(oDP.Symbol, oDP.Country, oDP.Exchange, oDP.SymbolType)

                    If Not oRT Is Nothing Then
                        dBidAskSpread = Math.Abs(oRT.GetRTFieldDouble(enuField.enuFieldBid) - oRT.GetRTFieldDouble(enuField.enuFieldAsk))
                        If moTradeThrottle.mbMaxBidAskPercent Then
                            If dBidAskSpread / dLastClose * 100 > moTradeThrottle.mfMaxBidAskSpread Then Exit Function
                        Else
                            If dBidAskSpread > moTradeThrottle.mfMaxBidAskSpread Then Exit Function
                        End If
                    End If
                End If
            End If

            'STOCK - First apply max shares.
            nQuantity = CInt(Math.Floor(dInitialBP / 100 * fAllocation / dLastClose))
            If moTradeThrottle.mbMaxSharesPerTrade Then nQuantity = Math.Min(nQuantity, moTradeThrottle.mnMaxSharesPerTrade)

            'STOCK - If increment is specified, adjust target for odd lots.
            If moTradeThrottle.mbTradeInIncrements AndAlso moTradeThrottle.mnTradeInIncrements > 0 Then
                ' nRemainder holds the quantity rounded to the nearest multiple of the increment,
                ' with CInt rounding halves to even, so 135 with an increment of 100 gives 100 and
                ' 160 gives 200. Without odd lots, that rounded value is used even when it is 0.
                ' With odd lots, a rounding to 0 keeps the original quantity, and a quantity of 0
                ' becomes 1.
                nRemainder = CInt(nQuantity / moTradeThrottle.mnTradeInIncrements) * moTradeThrottle.mnTradeInIncrements
                If Not moTradeThrottle.mbAllowOddLots Then
                    nQuantity = nRemainder
                Else
                    Select Case nRemainder
                        Case 0
                            If nQuantity = 0 Then
                                'The allocated funds were not enough for 1 increment.
                                nQuantity = 1
                            End If
                        Case Else
                            nQuantity = nRemainder
                    End Select
                End If
            End If

            ' Stock funds come from CalcStocksOpenPL, applied to the absolute quantity and the
            ' close. dMargin stays 1 for stocks.
            dFundsNeeded = CalcStocksOpenPL(Math.Abs(nQuantity), dLastClose)
        ElseIf oDP.SymbolType = enuSymbolType.enuSymbolTypeFuture OrElse oDP.SymbolType = enuSymbolType.enuSymbolTypeForex Then
            ' Futures and forex use the margin from the data object's profit data. Forex is then
            ' rounded down to whole lots; for example, 23500 with a lot size of 1000 gives 23000.
            ' Missing profit data or a margin that is not positive leaves the quantity at 0.
            If Not oDP.ProfitData Is Nothing Then
                dMargin = oDP.ProfitData.Margin
                If dMargin > 0 Then
                    nQuantity = CInt(Math.Floor((dInitialBP) / 100 * fAllocation / dMargin))

                    If oDP.SymbolType = enuSymbolType.enuSymbolTypeForex AndAlso Not oDP.ProfitData Is Nothing AndAlso oDP.ProfitData.LotSize > 0 Then nQuantity = CInt(Math.Floor(nQuantity / oDP.ProfitData.LotSize) * oDP.ProfitData.LotSize)
                    dFundsNeeded = CalcMarginBasedInvestment(Math.Abs(nQuantity), dMargin)
                End If
            End If
        End If
        CalculateThrottleQuantity = nQuantity
    End Function

    ''' <summary>
    ''' Adds one sized trade to the collected set while the total allocation allows it, and tells
    ''' the pack loop whether to continue. A zero quantity is skipped and returns True. The cap is
    ''' fTotalAlloc percent of equity. With 100000 and 50 %, usage of 46000 plus 5000 would exceed
    ''' 50000, so nothing is added and the result is False. Usage of 45000 plus 5000 is added, and
    ''' the result is then False because the cap is reached.
    ''' </summary>
    Private Function SubmitThrottleTrade(ByVal tSymbol As tSymbol, ByVal sKey As String, ByVal oOrder As IOrder.enuOrderAction, ByVal oDP As CNSDPBase, ByVal nEndRec As Integer, ByVal dEndDate As Date, ByVal dLastClose As Double, ByVal nQuantity As Integer, ByVal dInitialBP As Double, ByVal fTotalAlloc As Single, ByVal dMargin As Double, ByVal dFundsNeeded As Double, ByRef dUsedBP As Double, ByRef colTrades As SortedList(Of String, TypeThrottleTrade), ByRef colSymbols As List(Of TypeThrottleTrade), ByRef nLong As Integer, ByRef nShort As Integer) As Boolean
        If nQuantity <= 0 Then
            SubmitThrottleTrade = True
            Exit Function
        End If

        'STOP AND QUIT LOOP IF ALLOCATION IS FULLY USED UP.
        If dUsedBP + dFundsNeeded > dInitialBP / 100 * fTotalAlloc Then Exit Function

        ' The trade is added as potential (the last flag), so the long and short counters do not
        ' change. Its funds count as used only after it is added.
        AddThrottleTrade(goBrokerManager.DefaultBroker.Broker, goBrokerManager.DefaultBroker.DefaultAccount.AccountName, tSymbol, oDP, oDP.Periodicity, oDP.Compression, "", nQuantity, dLastClose, oOrder, dFundsNeeded, dMargin, sKey, True, colTrades, colSymbols, nLong, nShort)
        dUsedBP += dFundsNeeded

        If dUsedBP >= dInitialBP / 100 * fTotalAlloc Then Exit Function

        SubmitThrottleTrade = True
    End Function

    ''' <summary>
    ''' Builds a throttle trade record from the sizing results and the current trade plan selection,
    ''' and adds it to both the keyed collection and the caller's list. A key that is already
    ''' present is ignored in both, so the first record for a symbol wins. The long and short
    ''' counters rise only for trades not flagged as potential.
    ''' </summary>
    Private Sub AddThrottleTrade(ByVal sBroker As String, ByVal sAccountName As String, ByVal tSymbol As tSymbol, ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sThrottleID As String, ByVal nQuantity As Integer, ByVal dLastClose As Double, ByVal oOrder As IOrder.enuOrderAction, ByVal dFundsNeeded As Double, ByVal dMargin As Double, ByVal sKey As String, ByVal bPotential As Boolean, ByRef colTrades As SortedList(Of String, TypeThrottleTrade), ByRef colSymbols As List(Of TypeThrottleTrade), ByRef nLong As Integer, ByRef nShort As Integer)
        Dim oTrade As TypeThrottleTrade

        oTrade = New TypeThrottleTrade
        oTrade.sBroker = sBroker
        oTrade.sAccount = sAccountName
        oTrade.oSymbol = tSymbol
        oTrade.nPeriodicity = nPeriodicity
        oTrade.nCompression = nCompression
        oTrade.sThrottleID = sThrottleID
        oTrade.nQuantity = nQuantity
        oTrade.dLastPrice = dLastClose
        oTrade.dFundsNeeded = dFundsNeeded
        oTrade.dMargin = dMargin
        oTrade.sTradePlan = moTradeThrottle.ctlThrottleSettings1.cmbTradeplan.SelectedItem.ToString
        If oOrder = IOrder.enuOrderAction.enuBuy Then
            oTrade.bLong = True
            If Not bPotential Then nLong += 1
        Else
            oTrade.bLong = False
            If Not bPotential Then nShort += 1
        End If

        If Not colTrades.ContainsKey(sKey) Then
            colTrades.Add(sKey, oTrade)
            colSymbols.Add(oTrade)
        End If
    End Sub

    ''' <summary>
    ''' Stores a new choke stop on the trade and reports whether it was accepted. The first value is
    ''' always taken. With trailing on, a long stop only moves up and a short stop only moves down;
    ''' for example, a long stop at 47 accepts 48 but rejects 46. The trade is passed ByRef, so the
    ''' change reaches the caller's copy.
    ''' </summary>
    Private Function ApplyChokeStop(ByRef tTrade As TypeThrottleTrade, ByVal dNewValue As Double) As Boolean
        'If we don't have a Chokeplay price yet then take whatever they send us.
        If tTrade.dChokeStop = 0 Then
            ApplyChokeStop = True

            'If trailing is on then only allow movement in the direction favored.
        ElseIf moTradeThrottle.mbTrailingChoke Then
            If tTrade.bLong Then
                ApplyChokeStop = (tTrade.dChokeStop < dNewValue)
            Else
                ApplyChokeStop = (tTrade.dChokeStop > dNewValue)
            End If

            'Trailing Chokeplay is off
        Else
            ApplyChokeStop = True
        End If

        If ApplyChokeStop Then tTrade.dChokeStop = dNewValue
    End Function

    ''' <summary>
    ''' Refreshes the meters and market state on current prices, runs the calculation in trade mode
    ''' so the trades are either submitted (autoplay) or shown for confirmation, and then refreshes
    ''' again to show the outcome.
    ''' </summary>
    Private Sub moTradeThrottle_OnTradeThrottle(bAutoPlay As Boolean) Handles moTradeThrottle.OnTradeThrottle
        Dim sNativeInfo As String = String.Empty
        Try
            Dim sDummy1 As String
            Dim sDummy2 As String = ""

            sDummy1 = ""

            'NOTE: Throttle trades are based on current prices and not the ones calculated when it was loaded.
            RefreshTradeThrottle(True)
            ' colSymbols is passed Nothing. The calculation assigns a new list to that ByRef
            ' argument, and the list is discarded.
            ObtainCurrentThrottlePositions(True, False, IIf(bAutoPlay, enuCalculationAction.enuAutoPlay, enuCalculationAction.enuConfirmation), False, sDummy1, sDummy2, Nothing)
            RefreshTradeThrottle(True)
        Catch oEX As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(oEX, Err.Number, Err.Description, oEX.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Lets the trade plan manager set choke levels on the throttle trades, then redraws the
    ''' meters.
    ''' </summary>
    Private Sub moTradeThrottle_OnChokeThrottle() Handles moTradeThrottle.OnChokeThrottle
        Dim sNativeInfo As String = String.Empty
        Try
            Call goBrokerManager.TradePlanManager.SetChokeToPrivoTraTrades()

            UpdateThrottleStatus()
        Catch oEX As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(oEX, Err.Number, Err.Description, oEX.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Collects the default account's throttle trades, matching account names case-insensitively
    ''' and re-keying them with the default broker. They go to the form as the first argument of
    ''' DisplayPotentialTrades, while the confirmation path passes its trades as the second. When
    ''' the shared list is missing, an empty list is shown.
    ''' </summary>
    Private Sub moTradeThrottle_OnCloseThrottle() Handles moTradeThrottle.OnCloseThrottle
        Dim sNativeInfo As String = String.Empty
        Try
            RefreshTradeThrottle(True)

            Dim oTrades As SortedList(Of String, TypeThrottleTrade) = goBrokerManager.TradePlanManager.ThrottleTrades
            Dim oAvailableTrades As SortedList(Of String, TypeThrottleTrade)

            'Populate the list of available trades.
            If Not oTrades Is Nothing Then
                oAvailableTrades = New SortedList(Of String, TypeThrottleTrade)
                For Each oTrade As TypeThrottleTrade In oTrades.Values
                    Dim sKey As String
                    If String.Compare(oTrade.sAccount, goBrokerManager.DefaultBroker.DefaultAccount.AccountName, True) = 0 Then
                        sKey = CTradePlanUtils.CreateKey(goBrokerManager.DefaultBroker.Broker, oTrade.sAccount, oTrade.oSymbol.sSymbol, oTrade.oSymbol.sCountry, oTrade.oSymbol.sExchange, oTrade.oSymbol.nSymbolType)
                        oAvailableTrades.Add(sKey, oTrade)
                    End If
                Next
            Else
                oAvailableTrades = New SortedList(Of String, TypeThrottleTrade)
            End If

            moTradeThrottle.DisplayPotentialTrades(oAvailableTrades, Nothing)

            RefreshTradeThrottle(True)
        Catch oEX As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(oEX, Err.Number, Err.Description, oEX.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Redraws the meters, optionally after updating the market state, then runs the calculation in
    ''' display mode and decides whether its expensive part may run. Timed mode allows a full run
    ''' once per mnUpdateSeconds; with 60 seconds, a run at 10:00:00 blocks full runs until
    ''' 10:01:00. Bar mode allows one once analysis is complete and the main series has a bar newer
    ''' than the last one processed. Outside trades mode a full run never happens.
    ''' </summary>
    Private Sub RefreshTradeThrottle(bUpdateMarketState As Boolean)
        Dim bSkipCalculations As Boolean
        Dim dLastBarDate As Date
        Dim sDummy1 As String
        Dim sDummy2 As String = ""

        sDummy1 = ""

        If moTradeThrottle Is Nothing Then Exit Sub
        If moTradeThrottle.Visible = False Then Exit Sub

        If bUpdateMarketState Then Call MyBase.UpdateAndDisplayMarketState()

        ' The meters are drawn first because the calculation reads the used-margin percent back
        ' from the margin meter.
        Call UpdateThrottleStatus()
        If Not goBrokerManager.DefaultBroker Is Nothing Then
            If goBrokerManager.DefaultBroker.DefaultAccount Is Nothing Then Exit Sub

            If moTradeThrottle.mbUpdateSeconds Then
                bSkipCalculations = Now.Subtract(mdLastExpensiveCalculation) < New TimeSpan(0, 0, moTradeThrottle.mnUpdateSeconds)
            Else
                dLastBarDate = goWorld.DataLastBar(goGlobals.MainPeriodicity, goGlobals.MainCompression)
                bSkipCalculations = Not (goWorld.AnalysisComplete AndAlso dLastBarDate > mdLastExpensiveCalculation)
            End If
            If goGlobals.Mode <> enuMode.TRADES_MODE Then bSkipCalculations = True

            Call ObtainCurrentThrottlePositions(False, False, enuCalculationAction.enuConfirmation, bSkipCalculations, sDummy1, sDummy2, Nothing)
            ' The timestamp moves only after a full run, so skipped refreshes do not push back the
            ' next full run.
            If Not bSkipCalculations Then
                If moTradeThrottle.mbUpdateSeconds Then
                    mdLastExpensiveCalculation = Now
                Else
                    mdLastExpensiveCalculation = dLastBarDate
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Recalculates potential trades in display mode with no skipping. With bUseAllBP, the
    ''' per-trade percent search runs and writes its result to the per-trade box.
    ''' </summary>
    Private Sub moTradeThrottle_OnUpdateTradeThrottlePotential(bUseAllBP As Boolean) Handles moTradeThrottle.OnUpdateTradeThrottlePotential
        Dim sNativeInfo As String = String.Empty
        Try
            Dim sDummy1 As String
            Dim sDummy2 As String = ""

            sDummy1 = ""

            'NOTE: Throttle trades are based on current prices and not the ones calculated when it was loaded.
            ObtainCurrentThrottlePositions(False, bUseAllBP, enuCalculationAction.enuConfirmation, False, sDummy1, sDummy2, Nothing)
        Catch oEX As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(oEX, Err.Number, Err.Description, oEX.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    Private Sub moTradeThrottle_OnUpdateThrottleStatus() Handles moTradeThrottle.OnUpdateThrottleStatus
        Dim sNativeInfo As String = String.Empty
        Try
            UpdateThrottleStatus()
        Catch oEX As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(oEX, Err.Number, Err.Description, oEX.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Passes the trades chosen on the form, along with the close flag, to the trade plan manager
    ''' under the selected trade plan.
    ''' </summary>
    Private Sub moTradeThrottle_OnSubmitOrders(colTrades As SortedList(Of String, TypeThrottleTrade), bCloseTrades As Boolean) Handles moTradeThrottle.OnSubmitOrders
        Dim sNativeInfo As String = String.Empty
        Try
            goBrokerManager.TradePlanManager.SubmitPrivoTraTrades(colTrades, bCloseTrades, moTradeThrottle.ctlThrottleSettings1.cmbTradeplan.SelectedItem.ToString, False)
        Catch oEX As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(oEX, Err.Number, Err.Description, oEX.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Asks for confirmation when any throttle trade still has an open position, and cancels the
    ''' exit through the ByRef flag if the answer is Cancel. Otherwise, unless the application is
    ''' exiting, the form is hidden rather than disposed, and the manager is told to close the
    ''' throttle.
    ''' </summary>
    Private Sub moTradeThrottle_OnExitThrottle(ByRef bCancel As Boolean) Handles moTradeThrottle.OnExitThrottle
        Dim bExistingTrades As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            If goGlobals.gbExit Then Exit Sub
            If Not moTradeThrottle Is Nothing AndAlso moTradeThrottle.Visible Then
                Dim oTrades As SortedList(Of String, TypeThrottleTrade) = goBrokerManager.TradePlanManager.ThrottleTrades
                If Not oTrades Is Nothing AndAlso oTrades.Count > 0 Then
                    For Each oTrade As TypeThrottleTrade In oTrades.Values
                        ' ContainsPosition is checked against each trade's own account, so trades
                        ' of other accounts also count.
                        If goBrokerManager.DefaultBroker.OpenPositionCollection.ContainsPosition(oTrade.sAccount, oTrade.oSymbol.sSymbol, oTrade.oSymbol.sCountry, oTrade.oSymbol.sExchange, oTrade.oSymbol.nSymbolType) Then
                            bExistingTrades = True
                            Exit For
                        End If
                    Next
                End If
            End If

            If bExistingTrades Then
                If MessageBox.Show(moTradeThrottle, TL("The current Choke levels will continue to manage all existing Trade Equalizer positions.\nAre you sure you want to exit?"), TL("Exit Trade Equalizer"), MessageBoxButtons.OKCancel) = DialogResult.Cancel Then
                    bCancel = True
                    Exit Sub
                End If
            End If

            If moTradeThrottle IsNot Nothing Then
                moTradeThrottle.Hide()
                goBrokerManager.TradePlanManager.CloseTradeThrottle(False)
            End If
        Catch oEX As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(oEX, Err.Number, Err.Description, oEX.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub
End Class
