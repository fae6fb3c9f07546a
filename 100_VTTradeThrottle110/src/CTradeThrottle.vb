' Drives the Trade Throttle window: it picks long and short candidate symbols from the current
' signals and patterns, groups them into long/short packs, sizes each trade as a percent of
' account equity, and then lists, submits or only previews those trades. CreateUI builds the
' frmTradeThrottle that the other members read their settings from, so it has to run before any
' member that dereferences the form. RefreshTradeThrottle is reached from RefreshUI and several
' form events. It first redraws the direction, margin and choke meters in UpdateThrottleStatus and
' then calls ObtainCurrentThrottlePositions, which uses AllowedThrottleSignals,
' CalculatePackTrades, CalculateThrottleQuantity and SubmitThrottleTrade in that order. Trades
' already under throttle control live in the trade plan manager's ThrottleTrades list, keyed by
' broker, account and symbol. The meters, the candidate filter and the exit check all share that
' list.
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Imports ZenveLor
Imports VTProcess110
Imports VelnoMex
Imports VTTradePlanEngine110
Imports SyvaNo.modCalculations


''' <summary>
''' Members wrap their bodies in Try with a Catch ... When FilterNativeException(...) filter. The
''' filter runs before the stack unwinds, which is when Marshal.GetExceptionPointers can still
''' describe the exception, and it fills sNativeInfo for LogError. An exception the filter rejects
''' is not caught here and goes on to the caller.
''' </summary>
Public Class CTradeThrottle
    Inherits VelnoMex.CPrivoTraMethodBase

#Region " Class Data "

    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below bind to this form, and CreateUI assigning a
    ''' new form moves those handlers to it. Nothing in this class sets it back to Nothing, so after
    ''' a close it still refers to the disposed form, which Active detects through IsDisposed.
    ''' </summary>
    Private WithEvents moTradeThrottle As frmTradeThrottle
    Private moTradePlanManager As ZenveLor.ITradePlanManager

    ''' <summary>
    ''' Marker for the last full (expensive) recalculation in RefreshTradeThrottle. It holds a
    ''' wall-clock time when the form's update-seconds option is on and the date of the last
    ''' main-periodicity bar otherwise. It starts at Date's default value, so it does not hold back
    ''' the first check after the form opens.
    ''' </summary>
    Private mdLastExpensiveCalculation As Date

#End Region

#Region " Properties "

    Public Overrides ReadOnly Property Name() As String
        Get
            ' The constant properties carry the same filtered Try block as the rest of the class;
            ' if the filter does catch, the getter returns the type's default value.
            Dim sNativeInfo As String = String.Empty
            Try

                Name = "Throttle"

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property ShortName() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try

                ShortName = "TT"

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property PathName() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try

                PathName = "Throttle"

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property
    Public Overrides ReadOnly Property LibraryID() As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Try

                LibraryID = 0

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property
    'pass back if using signals or patterns
    Public Overrides ReadOnly Property UsesSignalsOrPatterns() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try

                UsesSignalsOrPatterns = True

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Builds a fresh form on every call instead of reusing an earlier one, and passes the base
    ''' class's moOTUtility and moDataManager into Initialize before returning it. If an exception
    ''' is caught, the function falls through and returns Nothing.
    ''' </summary>
    Public Overrides Function CreateUI() As VelnoMex.frmThrottleBase

        Dim sNativeInfo As String = String.Empty
        Try

            moTradeThrottle = New frmTradeThrottle
            moTradeThrottle.Initialize(False, moOTUtility, moDataManager)
            Return moTradeThrottle

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' True only while a form exists and has not been disposed. Hiding the form, as OnExitThrottle
    ''' does, leaves it active.
    ''' </summary>
    Public Overrides ReadOnly Property Active() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try

                Active = Not moTradeThrottle Is Nothing AndAlso Not moTradeThrottle.IsDisposed

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Parsed from the choke button's caption on every read, so it follows whatever the form last
    ''' displayed. CSng fails on empty or non-numeric text; if the filter catches that, the getter
    ''' returns 0.
    ''' </summary>
    Public Overrides ReadOnly Property ChokeValue() As Single
        Get
            Dim sNativeInfo As String = String.Empty
            Try

                Return CSng(moTradeThrottle.cmdChoke.Text)

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' TickChoke, TrailingChoke and ChokeInPoints read form fields directly, so the form must
    ''' already exist from CreateUI.
    ''' </summary>
    Public Overrides ReadOnly Property TickChoke() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try

                Return moTradeThrottle.mbTickChoke

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property TrailingChoke() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try

                Return moTradeThrottle.mbTrailingChoke

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The same field chooses how UpdateThrottleStatus measures each position's distance to its
    ''' choke stop: price points when True, percent of last price when False.
    ''' </summary>
    Public Overrides ReadOnly Property ChokeInPoints() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try

                Return moTradeThrottle.mbChokeInPnts

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Every refresh request goes through RefreshTradeThrottle, which decides for itself whether
    ''' the costly data loading runs this time.
    ''' </summary>
    Public Overrides Sub RefreshUI(ByVal bUpdateMarketState As Boolean)

        Dim sNativeInfo As String = String.Empty
        Try

            RefreshTradeThrottle()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    Public Overrides Sub BringToFront()

        Dim sNativeInfo As String = String.Empty
        Try

            If moTradeThrottle Is Nothing Then Exit Sub

            moTradeThrottle.BringToFront()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    Public Overrides Sub AutoTrade(ByVal bAutoPlay As Boolean)

        Dim sNativeInfo As String = String.Empty
        Try

            If moTradeThrottle Is Nothing Then Exit Sub
            If mfrmUI Is Nothing Then Exit Sub

            ' Gate for automatic play. When bAutoPlay is True the call reaches the form only if
            ' the base UI's auto checkbox for the current mode is ticked: the SIM box in
            ' simulation mode, the trade box otherwise. A False value skips both checks and is
            ' always forwarded.
            If bAutoPlay Then
                If goGlobals.Mode = enuMode.SIMULATION_MODE Then
                    If Not mfrmUI.chkEnableAutoSIM.Checked Then Exit Sub
                Else
                    If Not mfrmUI.chkEnableAutoTrade.Checked Then Exit Sub
                End If
            End If

            moTradeThrottle.AutoTrade(bAutoPlay)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub


    ''' <summary>
    ''' Closes the form only while it is still open and visible. A hidden form, such as the one
    ''' OnExitThrottle leaves behind, is not closed here.
    ''' </summary>
    Public Overrides Sub Shutdown()

        Dim sNativeInfo As String = String.Empty
        Try

            If moTradeThrottle Is Nothing Then Exit Sub
            If moTradeThrottle.IsDisposed Then Exit Sub
            If Not moTradeThrottle.Visible Then Exit Sub

            ' Set before Close so the form's closing logic sees it during this close.
            moTradeThrottle.DontWarnOnClose = True
            moTradeThrottle.Close()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub


    Public Overrides Function GetSymbolsToTrade(ByVal nTabID As Integer, ByRef colSymbols As List(Of TypeThrottleTrade), ByRef sDebugText As String, ByRef sErrorMsg As String) As Boolean

        Dim sNativeInfo As String = String.Empty
        Try

            Return False

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Redraws the three meters and two labels from the current account and the throttle trades.
    ''' Positions held under the throttle feed the direction meter (long versus short value) and the
    ''' choke meter (distance from last price to each choke stop). Throttle trades with no position
    ''' but a live order count as committed funds on the margin meter. Without a default broker and
    ''' account every total stays 0, so the meters collapse to empty and the used-BP label keeps its
    ''' old text.
    ''' </summary>
    Private Sub UpdateThrottleStatus()

        Dim dTotalChokePcnt As Double
        Dim dChokeValue As Single
        Dim dTradePerfect As Double

        Dim dBuyingPower As Double
        Dim dTotalMargin As Double

        Dim nLong As Integer
        Dim nShort As Integer
        Dim nPricedPositions As Integer

        Dim colPositions As SortedList(Of String, TypeThrottleTrade)
        Dim oTrade As TypeThrottleTrade

        Dim sSafeBroker As String
        Dim sSafeAccount As String

        Dim oPositionMgr As IPositionManager
        Dim oOrder As IOrder
        Dim colOrders As List(Of IOrder)
        Dim enumOrders As List(Of IOrder).Enumerator

        Dim dPosValue As Double
        Dim dShortPosValue As Double
        Dim dLongPosValue As Double

        Dim dMaxChoke As Single
        Dim dMinChoke As Single
        Dim dActiveMaxChoke As Double
        Dim dActiveMinChoke As Double

        Dim dOptionChoke As Double

        Dim dRatio As Double
        Dim nLongMeterHeight As Integer
        Dim nShortMeterHeight As Integer
        Dim nTop As Integer

        Dim enumTrades As IEnumerator(Of TypeThrottleTrade) = Nothing

        sSafeBroker = ""
        sSafeAccount = ""
        colPositions = Nothing

        ' Nothing is drawn unless the form exists and is showing.
        If moTradeThrottle Is Nothing Then Exit Sub
        If Not moTradeThrottle.Visible Then Exit Sub

        If Not VelnoMex.modUtilityMain.goBrokerManager.DefaultBroker Is Nothing Then
            If Not VelnoMex.modUtilityMain.goBrokerManager.DefaultBroker.DefaultAccount Is Nothing Then

                sSafeBroker = VelnoMex.modUtilityMain.goBrokerManager.DefaultBroker.Broker
                sSafeAccount = VelnoMex.modUtilityMain.goBrokerManager.DefaultBroker.DefaultAccount.AccountName

                ' Account-wide exposure is the absolute long value plus the absolute short value,
                ' so a short book adds to it instead of cancelling longs. Current equity is the
                ' buying power that every ratio below is scaled against.
                dTotalMargin = Math.Abs(VelnoMex.modUtilityMain.goBrokerManager.DefaultBroker.DefaultAccount.LongPositionsValue) + _
                               Math.Abs(VelnoMex.modUtilityMain.goBrokerManager.DefaultBroker.DefaultAccount.ShortPositionsValue)

                dBuyingPower = VelnoMex.modUtilityMain.goBrokerManager.DefaultBroker.DefaultAccount.CurrentEquity

                ' The choke meter's scale runs from lblMinChoke at the bottom to lblMaxChoke at
                ' the top. Both labels are parsed here and must hold numbers.
                dMaxChoke = CSng(moTradeThrottle.lblMaxChoke.Text)
                dMinChoke = CSng(moTradeThrottle.lblMinChoke.Text)

                If moTradeThrottle.cmdChoke.Text.Length > 0 Then
                    dChokeValue = CSng(moTradeThrottle.cmdChoke.Text)
                End If

                ' Both trackers start at the configured choke value. The loop pushes
                ' dActiveMinChoke up to the largest position distance and dActiveMaxChoke down to
                ' the smallest, so the choke bars drawn later span from the choke mark out to the
                ' actual spread of distances.
                dActiveMaxChoke = dChokeValue
                dActiveMinChoke = dChokeValue

                colPositions = VelnoMex.modUtilityMain.goBrokerManager.TradePlanManager.ThrottleTrades
            End If
        End If

        If Not colPositions Is Nothing Then

            Try
                enumTrades = colPositions.Values.GetEnumerator()

                Do While enumTrades.MoveNext

                    oTrade = enumTrades.Current

                    ' Only trades of the default broker and account count, matching the account
                    ' the totals above came from.
                    If oTrade.sBroker = sSafeBroker AndAlso oTrade.sAccount = sSafeAccount Then

                        With oTrade

                            oPositionMgr = VelnoMex.modUtilityMain.goBrokerManager.DefaultBroker.OpenPositionCollection.Position(.sAccount, .oSymbol.sSymbol, .oSymbol.sCountry, .oSymbol.sExchange, .oSymbol.nSymbolType)

                            ' No position yet means the trade is still pending. If at least one of
                            ' its open orders is live, its stored dFundsNeeded is added once,
                            ' because Exit Do stops at the first live order. That total is the
                            ' committed but unfilled amount shown as Value3 on the margin meter.
                            If oPositionMgr Is Nothing Then

                                colOrders = VelnoMex.modUtilityMain.goBrokerManager.DefaultBroker.OpenOrderCollection.OrdersBySymbol(.sAccount, .oSymbol.sSymbol, .oSymbol.sCountry, .oSymbol.sExchange, .oSymbol.nSymbolType)

                                If Not colOrders Is Nothing Then

                                    Try
                                        enumOrders = colOrders.GetEnumerator

                                        Do While enumOrders.MoveNext

                                            oOrder = enumOrders.Current

                                            If VelnoMex.COrderUtils.IsOrderLive(oOrder.OrderEvent) Then

                                                dTradePerfect += Math.Abs(.dFundsNeeded)

                                                Exit Do

                                            End If

                                        Loop

                                    Finally

                                        enumOrders.Dispose()

                                    End Try

                                End If

                            Else

                                ' A held position adds its full value to the long or short total
                                ' for the direction meter and is counted for the L/S label.
                                If .bLong Then

                                    dLongPosValue += Math.Abs(oPositionMgr.AllPositionsValue(moOTUtility, moDataManager))

                                    nLong += 1

                                    ' Distance to the choke stop for a long: points = last - stop,
                                    ' percent = (last - stop) * 100 / last. Example: last 50 and
                                    ' stop 48 give 2 points or 4%.
                                    If .dLastPrice > 0.0R Then
                                        If moTradeThrottle.mbChokeInPnts Then
                                            dOptionChoke = .dLastPrice - .dChokeStop
                                        Else
                                            dOptionChoke = ((.dLastPrice - .dChokeStop) * 100.0R) / .dLastPrice
                                        End If
                                    End If

                                Else

                                    dShortPosValue += Math.Abs(oPositionMgr.AllPositionsValue(moOTUtility, moDataManager))

                                    nShort += 1

                                    ' For a short the sign is flipped so a stop above the price is
                                    ' a positive distance. Example: last 50 and stop 52 give 2
                                    ' points, or (50 - 52) * -100 / 50 = 4%.
                                    If .dLastPrice > 0.0R Then
                                        If moTradeThrottle.mbChokeInPnts Then
                                            dOptionChoke = .dChokeStop - .dLastPrice
                                        Else
                                            dOptionChoke = ((.dLastPrice - .dChokeStop) * -100.0R) / .dLastPrice
                                        End If
                                    End If

                                End If

                                ' Positions without a last price are left out of both the average
                                ' and the active range, and dOptionChoke is only used inside this
                                ' same guard.
                                If .dLastPrice > 0.0R Then
                                    dTotalChokePcnt += dOptionChoke
                                    nPricedPositions += 1

                                    dActiveMinChoke = Math.Max(dActiveMinChoke, dOptionChoke)
                                    dActiveMaxChoke = Math.Min(dActiveMaxChoke, dOptionChoke)
                                End If

                            End If

                        End With

                    End If

                Loop

            Finally

                ' Disposing in Finally keeps the enumerator from staying open when a position or
                ' order lookup throws.
                If Not enumTrades Is Nothing Then enumTrades.Dispose()

            End Try

            ' dPosValue covers only throttle positions, unlike dTotalMargin, which is
            ' account-wide.
            dPosValue = dLongPosValue + dShortPosValue

        End If

        ' The choke meter's expected mark is the average distance over the positions held that
        ' have a last price.
        If nPricedPositions > 0 Then dTotalChokePcnt /= nPricedPositions

        ' Direction meter: Value1 (the long share) is drawn from the top and Value2 (the short
        ' share) fills the rest. Example: long 30,000, short 10,000 and a 200-pixel meter give
        ' Value1 at 0-150 and Value2 at 150-200. With no positions or zero value both bars
        ' collapse to the bottom.
        nLongMeterHeight = moTradeThrottle.ctlDirection.MeterHeight

        If nLong + nShort > 0 AndAlso dPosValue > 0.0R Then

            moTradeThrottle.ctlDirection.Value1Top = 0
            moTradeThrottle.ctlDirection.Value1Height = CInt(dLongPosValue / dPosValue * nLongMeterHeight)
            moTradeThrottle.ctlDirection.Value2Top = moTradeThrottle.ctlDirection.Value1Height
            moTradeThrottle.ctlDirection.Value2Height = nLongMeterHeight - moTradeThrottle.ctlDirection.Value1Height

        Else

            moTradeThrottle.ctlDirection.Value1Top = nLongMeterHeight
            moTradeThrottle.ctlDirection.Value1Height = 0

            moTradeThrottle.ctlDirection.Value2Top = nLongMeterHeight
            moTradeThrottle.ctlDirection.Value2Height = 0

        End If

        ' nShortMeterHeight holds the margin meter's height here; later in the method it is reused
        ' for choke-bar heights.
        nShortMeterHeight = moTradeThrottle.ctlMargin.MeterHeight

        ' The margin meter's full scale is lblMaxMargin percent of buying power, and a bar's top
        ' is H * (1 - ratio / max% * 100). Value3 stacks pending funds on top of current exposure.
        ' Example: pending 10,000, exposure 40,000 and equity 100,000 give a ratio of 0.5; with
        ' max 200% and H 200 the top is 200 * (1 - 0.25) = 150, a 50-pixel bar. This top is
        ' clamped at 0.
        If dTradePerfect > 0.0R Then

            ' dRatio stays 0 when equity is not positive, and the margin bars then come out empty.
            If dBuyingPower > 0.0R Then dRatio = (dTradePerfect + dTotalMargin) / dBuyingPower

            nTop = CInt(Math.Max(0.0R, nShortMeterHeight * (1.0R - dRatio / CSng(moTradeThrottle.lblMaxMargin.Text) * 100.0R)))

            moTradeThrottle.ctlMargin.Value3Top = nTop
            moTradeThrottle.ctlMargin.Value3Height = nShortMeterHeight - nTop

        Else

            moTradeThrottle.ctlMargin.Value3Top = nShortMeterHeight
            moTradeThrottle.ctlMargin.Value3Height = 0

        End If

        ' Value1 is current account-wide exposure as a share of equity, on the same scale. The
        ' parse of lblMaxMargin below runs on every call, so the label must hold a number;
        ' ObtainCurrentThrottlePositions checks its length before calling this method.
        If dBuyingPower > 0.0R Then dRatio = dTotalMargin / dBuyingPower

        nTop = CInt(nShortMeterHeight * (1.0R - dRatio / CSng(moTradeThrottle.lblMaxMargin.Text) * 100.0R))

        moTradeThrottle.ctlMargin.Value1Top = nTop
        moTradeThrottle.ctlMargin.Value1Height = nShortMeterHeight - nTop

        ' Value2 is the exposure outside the throttle positions (account total minus dPosValue),
        ' so the gap between the tops of Value2 and Value1 is the throttle's own share.
        If dBuyingPower > 0.0R Then dRatio = (dTotalMargin - dPosValue) / dBuyingPower

        nTop = CInt(Math.Max(0.0R, nShortMeterHeight * (1.0R - dRatio / CSng(moTradeThrottle.lblMaxMargin.Text) * 100.0R)))

        moTradeThrottle.ctlMargin.Value2Top = nTop
        moTradeThrottle.ctlMargin.Value2Height = nShortMeterHeight - nTop

        ' Choke meter expected mark: the average distance is placed on the min-max scale and
        ' clamped to [0, 1]. Example: min 0, max 10, average 4 and H 200 give a top of 200 * (1 -
        ' 0.4) = 120. Equal min and max would divide by zero, so the mark is parked at the bottom
        ' instead.
        If dMaxChoke <> dMinChoke Then

            nTop = CInt(moTradeThrottle.ctlChoke.MeterHeight * (1.0R - Math.Max(0.0R, Math.Min(1.0R, (dTotalChokePcnt - dMinChoke) / (dMaxChoke - dMinChoke)))))

        Else
            nTop = moTradeThrottle.ctlChoke.MeterHeight
        End If

        moTradeThrottle.ctlChoke.ExpectedValue = nTop

        ' Clamping the active range to the scale keeps the bar heights from running past the
        ' meter's ends.
        dActiveMinChoke = Math.Min(dActiveMinChoke, dMaxChoke)
        dActiveMaxChoke = Math.Max(dActiveMaxChoke, dMinChoke)

        ' Value1 of the choke meter runs upward from the choke-setting mark to the largest
        ' position distance: height = H * (activeMin - choke) / (max - min), and its top is the
        ' mark's top minus that height, not below 0. Example: min 0, max 10, choke 3, largest
        ' distance 6, H 200 put the mark at 140 and give height 60, so the bar spans 80-140.
        If nLong + nShort > 0 AndAlso dMaxChoke <> dMinChoke Then

            nShortMeterHeight = CInt(moTradeThrottle.ctlChoke.MeterHeight * (dActiveMinChoke - dChokeValue) / (dMaxChoke - dMinChoke))

            nTop = Math.Max(0, CInt(moTradeThrottle.ctlChoke.MeterHeight * (1.0F - Math.Max(0.0F, Math.Min(1.0F, (dChokeValue - dMinChoke) / (dMaxChoke - dMinChoke))))) - nShortMeterHeight)

        Else
            nTop = moTradeThrottle.ctlChoke.MeterHeight
            nShortMeterHeight = 0
        End If

        moTradeThrottle.ctlChoke.Value1Top = nTop
        moTradeThrottle.ctlChoke.Value1Height = nShortMeterHeight

        ' Value2 hangs below the choke mark down to the smallest position distance. Example: on
        ' the same scale, a smallest distance of 1 gives height 200 * (3 - 1) / 10 = 40, so the
        ' bar spans 140-180. Both bars are hidden when nothing is held or the scale is empty.
        If nLong + nShort > 0 AndAlso dMaxChoke <> dMinChoke Then

            nTop = CInt(moTradeThrottle.ctlChoke.MeterHeight * (1.0F - Math.Max(0.0F, Math.Min(1.0F, (dChokeValue - dMinChoke) / (dMaxChoke - dMinChoke)))))
            nShortMeterHeight = CInt(moTradeThrottle.ctlChoke.MeterHeight * (dChokeValue - dActiveMaxChoke) / (dMaxChoke - dMinChoke))

        Else

            nTop = moTradeThrottle.ctlChoke.MeterHeight
            nShortMeterHeight = 0

        End If

        moTradeThrottle.ctlChoke.Value2Top = nTop
        moTradeThrottle.ctlChoke.Value2Height = nShortMeterHeight
        moTradeThrottle.lblLSStatus.Text = TL("L: " & nLong & "; S: " & nShort)
        ' Without positive equity the used-BP percent cannot be formed, so the label keeps its
        ' previous text.
        If dBuyingPower <= 0 Then Exit Sub

        ' Used BP counts only throttle positions: 25,000 held against 100,000 equity shows 25 %.
        ' The label is then right-aligned to the frame's right edge, because its width changes
        ' with the text.
        moTradeThrottle.lblMargin.Text = TL("Used BP: " & Math.Round((dPosValue / dBuyingPower) * 100, 2) & " %.")
        moTradeThrottle.lblMargin.Left = moTradeThrottle.fraTradeThrottle.Right - moTradeThrottle.lblMargin.Width
    End Sub


    ''' <summary>
    ''' The parameters steer one pass. bTrade turns the chosen trades into a result (a confirmation
    ''' list, an auto submission or colSymbols) instead of only a preview. bUseAllBP repeats the
    ''' pass with a growing per-trade percent. bSkipExpensiveCalculations keeps symbol selection but
    ''' loads no prices and sizes nothing. Returns True when the pass finishes, and False with
    ''' sErrorMsg set on setup failure, non-positive equity, an abort or an exceeded allocation.
    ''' With enuObtainTrades, colSymbols must be an existing list.
    ''' </summary>
    Private Function ObtainCurrentThrottlePositions(ByVal bTrade As Boolean, _
                                                    ByVal bUseAllBP As Boolean, _
                                                    ByVal nAction As enuCalculationAction, _
                                                    ByVal bSkipExpensiveCalculations As Boolean, _
                                                    ByRef sErrorMsg As String, _
                                                    ByRef colSymbols As List(Of tSymbol)) As Boolean

        'goes through all the symbols in the PrivoTra list and separates them into long trades and short trades
        'it calculates the price and quantity for each trade and puts them together

        Dim tPackSymbol As tSymbol
        Dim bAnalysisComplete As Boolean

        Dim tLongSymbols() As tSymbol
        Dim tShortSymbols() As tSymbol

        Dim bAllowUnconfirmed() As Boolean
        Dim bAllowUnconfirmed2() As Boolean
        Dim bCriteriaMet() As Boolean
        Dim bCriteriaMet2() As Boolean

        Dim nLPriority() As Integer
        Dim qLSignals() As enuSignals
        Dim qLPatterns() As enuPatternDirection
        Dim nSPriority() As Integer
        Dim qSSignals() As enuSignals
        Dim qSPatterns() As enuPatternDirection

        Dim nLongTradesLeft As Integer
        Dim nShortTradesLeft As Integer

        Dim sAllowedPatterns() As String
        Dim sAllowedPatterns2() As String

        Dim dLastClose As Double
        Dim dtEndDate As Date
        Dim nEndRec As Integer

        Dim sBrokerName As String
        Dim sAcctName As String
        Dim sKey As String
        Dim sProfile As String

        Dim dMargin As Double

        Dim nQuantity As Integer
        Dim nNumPackTrades As Integer
        Dim nTradesInPack As Integer
        Dim nLongsInPack As Integer

        Dim nLPtr As Integer
        Dim nSPtr As Integer

        Dim nPriorityLevel As Integer

        Dim dInitialBP As Double

        ' bUseBP and bTotAlloc are percents of equity per trade, bAllocation is the total percent
        ' allowed, and fUsedMarginPcnt is the percent already in use.
        Dim bUseBP As Single
        Dim bTotAlloc As Single
        Dim bAllocation As Single
        Dim fUsedMarginPcnt As Single

        Dim bTradeList As Boolean
        Dim bPackTrade As Boolean
        Dim bFullPack As Boolean
        Dim bHasPosition As Boolean

        Dim nLong As Integer
        Dim nShort As Integer

        Dim nLongAdded As Integer
        Dim nShortAdded As Integer

        Dim nLongTrades As Integer
        Dim nShortTrades As Integer

        Dim colLongs As SortedList(Of Integer, tSymbol)
        Dim colShorts As SortedList(Of Integer, tSymbol)

        Dim dTotalNeeded As Double
        Dim dTotalFundsNeeded As Double
        Dim dFundsNeeded As Double

        Dim colAllSymbols As SortedList(Of String, CNSDPBase)
        Dim colTSymbols As SortedList(Of String, TypeThrottleTrade)
        Dim colThrottleSymbols As SortedList(Of String, TypeThrottleTrade)

        Dim oDP As CNSDPBase
        Dim oPosAccount As IPositionManager
        Dim eOrderAction As IOrder.enuOrderAction

        Dim nItem As Integer
        Dim nExpectedTop As Integer

        'get current position in working period
        Dim nCurCompression As Short
        Dim nCurPeriodicity As enuPeriodicity

        tLongSymbols = Nothing
        qLSignals = Nothing
        qLPatterns = Nothing
        sAllowedPatterns = Nothing
        tShortSymbols = Nothing
        qSSignals = Nothing
        qSPatterns = Nothing
        sAllowedPatterns2 = Nothing

        bAllowUnconfirmed = Nothing
        bAllowUnconfirmed2 = Nothing
        bCriteriaMet = Nothing
        bCriteriaMet2 = Nothing

        ' Preset so that every early Exit Function returns False with this message; later failures
        ' overwrite it.
        sErrorMsg = "Not initialized."

        If moOTUtility Is Nothing Then Exit Function
        If moTradeThrottle Is Nothing Then Exit Function

        ' Outside simulation a hidden form stops the pass, but in simulation the pass runs even
        ' when the form is not shown.
        If goGlobals.Mode <> enuMode.SIMULATION_MODE AndAlso Not moTradeThrottle.Visible Then Exit Function

        sProfile = moOTUtility.ProfileName
        ' Fills separate long and short symbol arrays together with their signals and patterns.
        ' AllowedThrottleSignals may later change these signal arrays in place when a signal is
        ' too old.
        moOTUtility.GetCurrentSignalsAndPatterns(tLongSymbols, qLSignals, qLPatterns, sAllowedPatterns, tShortSymbols, qSSignals, qSPatterns, sAllowedPatterns2, bAnalysisComplete)

        moOTUtility.GetCurrentPC(nCurPeriodicity, nCurCompression)

        If tLongSymbols Is Nothing OrElse tShortSymbols Is Nothing Then Exit Function

        ' Empty boxes leave these percents at 0.
        If moTradeThrottle.nudBPperTrade.Text.Length <> 0 Then bTotAlloc = CSng(moTradeThrottle.nudBPperTrade.Text)
        If moTradeThrottle.txtTotalAllocation.Text.Length <> 0 Then bAllocation = CSng(moTradeThrottle.txtTotalAllocation.Text)
        If moTradeThrottle.ctlMargin Is Nothing Then Exit Function

        ' The used-margin percent is read back from the margin meter drawn by the last status
        ' update, scaled by the max-margin percent to a percent of buying power. It lags until
        ' UpdateThrottleStatus runs again.
        fUsedMarginPcnt = CSng(moTradeThrottle.ctlMargin.Value1Height / moTradeThrottle.ctlMargin.MeterHeight) * 100.0F
        If moTradeThrottle.lblMaxMargin.Text.Length <> 0 Then fUsedMarginPcnt = fUsedMarginPcnt * CSng(moTradeThrottle.lblMaxMargin.Text) / 100.0F

        colLongs = New SortedList(Of Integer, tSymbol)
        colShorts = New SortedList(Of Integer, tSymbol)

        ' Priority arrays start with a single 0 entry. AllowedThrottleSignals grows them with
        ' ReDim Preserve, so index i holds the priority index of the i-th symbol in colLongs or
        ' colShorts.
        ReDim nLPriority(0)
        ReDim nSPriority(0)

        ' bTradeList is True when no signal, pattern, requirement or group option is ticked. Every
        ' symbol then passes AllowedThrottleSignals without the signal tests.
        bTradeList = Not (moTradeThrottle.chkNewSignal.Checked OrElse moTradeThrottle.chkFormingSignal.Checked OrElse moTradeThrottle.chkReinforcingSignal.Checked OrElse moTradeThrottle.chkInSignal.Checked OrElse moTradeThrottle.chkPattern.Checked _
                         OrElse moTradeThrottle.chkRequireSignal.Checked OrElse moTradeThrottle.chkRequirePattern.Checked OrElse moTradeThrottle.chkGroupConf.Checked)

        ' One call per side: the first adds long candidates from the long array and the second
        ' adds short candidates from the short array. Each call also runs the group and equity
        ' filters over both collections, so the longs go through those filters a second time
        ' during the short call.
        AllowedThrottleSignals( _
            True, _
            bTradeList, _
            tLongSymbols, _
            qLSignals, qLPatterns, bAllowUnconfirmed, bCriteriaMet, _
            nCurPeriodicity, nCurCompression, _
            colLongs, nLPriority, nLongTrades, _
            colShorts, nSPriority, nShortTrades)

        AllowedThrottleSignals( _
            False, _
            bTradeList, _
            tShortSymbols, _
            qSSignals, qSPatterns, bAllowUnconfirmed2, bCriteriaMet2, _
            nCurPeriodicity, nCurCompression, _
            colLongs, nLPriority, nLongTrades, _
            colShorts, nSPriority, nShortTrades)

        ' A default broker and account must exist here; both names go into every key built below.
        sBrokerName = VelnoMex.modUtilityMain.goBrokerManager.DefaultBroker.Broker
        sAcctName = VelnoMex.modUtilityMain.goBrokerManager.DefaultBroker.DefaultAccount.AccountName

        ' In all-BP mode the per-trade percent starts at 2 and rises by 1 each pass, with the busy
        ' cursor shown until the search ends. Otherwise the percent is read from the form inside
        ' the loop.
        If bUseAllBP Then bUseBP = 2.0F

        If bUseAllBP Then goMouse.Busy()

        ' The counts are saved before the loop because nLongTrades and nShortTrades are reused
        ' there as read cursors into colLongs and colShorts. The saved values feed the "Avail."
        ' label.
        nLongTradesLeft = nLongTrades
        nShortTradesLeft = nShortTrades

        colThrottleSymbols = New SortedList(Of String, TypeThrottleTrade)
        colAllSymbols = New SortedList(Of String, CNSDPBase)

        colTSymbols = goBrokerManager.TradePlanManager.ThrottleTrades

        ' CalculatePackTrades returns False when not even one pack can be formed, and then nothing
        ' is selected or sized.
        If CalculatePackTrades(nLongTrades, nShortTrades, bTradeList, nNumPackTrades, nTradesInPack, nLongsInPack) Then

            Do 'loop for all available Buying power.

                ' Each pass restarts from the account. dTotalNeeded, the running figure
                ' SubmitThrottleTrade checks against the cap, and dTotalFundsNeeded, the preview
                ' total, both begin at the current long-plus-short exposure.
                dTotalNeeded = Math.Abs(goBrokerManager.DefaultBroker.DefaultAccount.LongPositionsValue) + Math.Abs(goBrokerManager.DefaultBroker.DefaultAccount.ShortPositionsValue)
                dInitialBP = goBrokerManager.DefaultBroker.DefaultAccount.CurrentEquity
                dTotalFundsNeeded = dTotalNeeded

                If dInitialBP <= 0 Then
                    goMouse.Done()
                    sErrorMsg = "Invalid Buying Power."
                    Return False
                End If

                'get max fraction of bp that can be used 
                If Not bUseAllBP Then bUseBP = bTotAlloc

                nLongTrades = 0
                nShortTrades = 0

                For nLPtr = 0 To nNumPackTrades - 1

                    ' Pack budget check, used only when trading without chkAny: pack n+1 may start
                    ' while (n+1) * trades per pack * percent per trade stays within the
                    ' allocation minus the used percent. Example: 2 trades per pack at 5%,
                    ' allocation 50 and used 20 leave 30, so packs 1-3 (10, 20, 30) run and pack 4
                    ' (40) ends the loop.
                    If bTrade AndAlso Not moTradeThrottle.chkAny.Checked AndAlso (nLPtr + 1) * nTradesInPack * bUseBP > bAllocation - fUsedMarginPcnt Then Exit For

                    nPriorityLevel = 0
                    nShort = 0
                    nLong = 0
                    bFullPack = False

                    ' The pack is filled slot by slot. Once it holds its share of shorts (trades
                    ' per pack minus longs per pack), bFullPack forces the remaining slots to
                    ' longs.
                    For nSPtr = 0 To nTradesInPack - 1

                        If nShort >= nTradesInPack - nLongsInPack Then
                            bFullPack = True
                        End If

                        bPackTrade = False

                        ' Priority search for this slot tries levels 0 to 4 in order. It takes the
                        ' next long if longs are still needed and that long's priority is at or
                        ' below the level, or if the pack is full. Otherwise it takes the next
                        ' short under the same priority test. Symbols with a priority index of 5
                        ' or more are never taken here. On a trade list before analysis completes,
                        ' longs are taken regardless.
                        Do

                            tPackSymbol = Nothing

                            If (bTradeList AndAlso Not bAnalysisComplete) OrElse _
                               (nLongsInPack > 0 AndAlso nLong < nLongsInPack AndAlso (bFullPack OrElse (nLPriority.Length > nLongTrades AndAlso nLPriority(nLongTrades) <= nPriorityLevel))) Then

                                ' A needed long or short that is not in its list ends this pack,
                                ' because Exit For here leaves the nSPtr loop rather than the Do.
                                If Not colLongs.ContainsKey(nLongTrades) Then Exit For

                                tPackSymbol = colLongs(nLongTrades)
                                eOrderAction = IOrder.enuOrderAction.enuBuy
                                nLongTrades += 1
                                nLong += 1
                                bPackTrade = True
                                Exit Do

                            End If

                            If nSPriority.Length > nShortTrades AndAlso nSPriority(nShortTrades) <= nPriorityLevel Then

                                If Not colShorts.ContainsKey(nShortTrades) Then Exit For

                                tPackSymbol = colShorts(nShortTrades)
                                eOrderAction = IOrder.enuOrderAction.enuSellShort
                                nShortTrades += 1
                                nShort += 1
                                bPackTrade = True
                                Exit Do

                            End If

                            nPriorityLevel += 1

                        Loop While nPriorityLevel < 5

                        ' When no symbol is found at any level, the pack is left short and the
                        ' next pack starts.
                        If Not bPackTrade Then Exit For

                        sKey = CTradePlanUtils.CreateKey(sBrokerName, sAcctName, tPackSymbol.sSymbol, tPackSymbol.sCountry, tPackSymbol.sExchange, tPackSymbol.nSymbolType)
                        oPosAccount = goBrokerManager.DefaultBroker.OpenPositionCollection.Position(sAcctName, tPackSymbol.sSymbol, tPackSymbol.sCountry, tPackSymbol.sExchange, tPackSymbol.nSymbolType)
                        bHasPosition = Not oPosAccount Is Nothing

                        ' A symbol already under throttle control adds its stored funds only while
                        ' it has no position, because a held position is already part of the
                        ' account exposure dTotalNeeded started from.
                        If colTSymbols.ContainsKey(sKey) Then
                            If Not bHasPosition Then
                                dTotalNeeded += colTSymbols(sKey).dFundsNeeded
                            End If
                        ElseIf bHasPosition OrElse colThrottleSymbols.ContainsKey(sKey) Then
                            ' A symbol that is held outside the throttle, or was already chosen
                            ' earlier in this pass, is skipped. After analysis completes and
                            ' without chkAny, nSPtr is stepped back so the slot is retried with
                            ' the next symbol. A held position's value is added to dTotalNeeded.
                            If bAnalysisComplete AndAlso Not moTradeThrottle.chkAny.Checked Then
                                nSPtr -= 1
                            End If
                            If bHasPosition Then
                                dTotalNeeded += Math.Abs(oPosAccount.AllPositionsValue(moOTUtility, moDataManager))
                            End If
                        ElseIf Not bSkipExpensiveCalculations Then

                            ' Only new symbols reach this branch, and with
                            ' bSkipExpensiveCalculations set they are chosen but neither priced
                            ' nor sized. Data objects are cached per key for the whole call, so
                            ' repeated passes in all-BP mode load each symbol once.
                            If colAllSymbols.ContainsKey(sKey) Then
                                oDP = colAllSymbols(sKey)
                            Else
                                oDP = moDataManager.GetDP(tPackSymbol.sSymbol, tPackSymbol.sCountry, tPackSymbol.sExchange, tPackSymbol.nSymbolType, nCurPeriodicity, nCurCompression)
                                colAllSymbols.Add(sKey, oDP)
                            End If

                            If Not oDP Is Nothing AndAlso oDP.NumRec > 0 Then

                                moDataManager.GetLastBarInfo(oDP, True, nEndRec, dtEndDate, dLastClose)

                                ' Sizing needs a positive last close. Without one the symbol is
                                ' passed over and its slot still counts as used.
                                If dLastClose > 0.0R Then

                                    dFundsNeeded = 0.0R
                                    nQuantity = CalculateThrottleQuantity(eOrderAction = IOrder.enuOrderAction.enuBuy, dLastClose, dInitialBP, bUseBP, oDP, sProfile, nEndRec, dtEndDate, dMargin, dFundsNeeded)

                                    ' When trading, SubmitThrottleTrade adds the trade to
                                    ' colThrottleSymbols and grows dTotalNeeded. A False return
                                    ' (cap reached or exceeded) ends only the current pack; later
                                    ' packs still run, and each submit checks the cap again. In
                                    ' preview mode the funds are only summed.
                                    If bTrade Then

                                        If Not SubmitThrottleTrade(tPackSymbol, _
                                                                   sKey, _
                                                                   eOrderAction, _
                                                                   oDP, _
                                                                   nEndRec, _
                                                                   dtEndDate, _
                                                                   dLastClose, _
                                                                   nQuantity, _
                                                                   dInitialBP, _
                                                                   bAllocation, _
                                                                   dMargin, _
                                                                   dFundsNeeded, _
                                                                   dTotalNeeded, _
                                                                   colThrottleSymbols, _
                                                                   nLongAdded, _
                                                                   nShortAdded) Then Exit For

                                    Else

                                        dTotalFundsNeeded += dFundsNeeded

                                    End If

                                End If

                            End If

                        End If

                        ' Checked after every slot so an abort from the trade plan manager stops
                        ' the pass at once and releases the busy cursor.
                        If goBrokerManager.TradePlanManager.PrivoTraAborted Then
                            If bUseAllBP Then goMouse.Done()
                            Return False
                        End If

                    Next nSPtr

                Next nLPtr

                ' Without all-BP mode, or with the expensive work skipped, only one pass runs.
                If Not bUseAllBP Then Exit Do

                If bSkipExpensiveCalculations Then Exit Do

                ' All-BP search: once the sized trades need more than the allocation percent of
                ' equity, the last percent that fit (bUseBP - 1) is written back to nudBPperTrade
                ' and the method returns False with a message. Example: six trades at roughly
                ' bUseBP% each, against an allocation of 50, fit at 8% (about 48%) and overflow at
                ' 9% (about 54%), leaving 8 in the box.
                If dTotalFundsNeeded > dInitialBP / 100.0R * bAllocation Then
                    moTradeThrottle.nudBPperTrade.Value = CInt(bUseBP - 1.0F)
                    goMouse.Done()
                    sErrorMsg = "Exceeded specified allocation."
                    Return False
                End If

                bUseBP += 1

                ' If even 100% per trade fits, the box is set to 0 and the search stops.
                If bUseBP > 100.0F Then
                    moTradeThrottle.nudBPperTrade.Value = 0D
                    Exit Do
                End If

            Loop

        End If

        If bUseAllBP Then goMouse.Done()

        ' The trading outcome depends on the action. Confirmation shows the chosen trades, or a
        ' notice when there are none. Auto play submits them with the selected trade plan.
        ' Obtain-trades appends each chosen symbol to colSymbols.
        If bTrade Then
            Select Case nAction
                Case enuCalculationAction.enuConfirmation
                    If colThrottleSymbols Is Nothing OrElse colThrottleSymbols.Count = 0 Then
                        MsgBox(TL("No available trades."), MsgBoxStyle.OkOnly, TL("Enter Trades"))
                    Else

                        moTradeThrottle.DisplayPotentialTrades(Nothing, colThrottleSymbols)

                    End If
                Case enuCalculationAction.enuAutoPlay

                    goBrokerManager.TradePlanManager.SubmitPrivoTraTrades(colThrottleSymbols, False, moTradeThrottle.cmbTradeplan.SelectedItem.ToString, False)

                Case enuCalculationAction.enuObtainTrades

                    If Not (colThrottleSymbols Is Nothing OrElse colThrottleSymbols.Count = 0) Then

                        For nItem = 0 To colThrottleSymbols.Count - 1
                            colSymbols.Add(colThrottleSymbols.Values(nItem).oSymbol)
                        Next nItem

                    End If

            End Select

        Else

            ' The preview outcome needs a max-margin percent: it redraws the meters and then
            ' places the margin meter's expected mark for the previewed funds.
            If moTradeThrottle.lblMaxMargin.Text.Length <> 0 Then

                UpdateThrottleStatus()

                If Not bSkipExpensiveCalculations Then

                    ' Expected top = H * (1 - min(1, funds / equity / max% * 100)). Example: funds
                    ' 60,000, equity 100,000 and max 100% give 0.6, so the top is 0.4 * H. Taking
                    ' the minimum with Value1Top keeps the mark at or above the current-usage bar,
                    ' since a smaller top sits higher.
                    If dInitialBP > 0.0R Then
                        nExpectedTop = CInt(moTradeThrottle.ctlMargin.MeterHeight * _
                                        (1.0R - Math.Min(1.0R, dTotalFundsNeeded / dInitialBP / CSng(moTradeThrottle.lblMaxMargin.Text) * 100.0R)))
                    Else
                        nExpectedTop = moTradeThrottle.ctlMargin.Value1Bottom()
                    End If

                    nExpectedTop = Math.Min(nExpectedTop, moTradeThrottle.ctlMargin.Value1Top)

                    moTradeThrottle.ctlMargin.ExpectedValue = nExpectedTop

                End If

                ' After analysis completes the short arrays are passed for display, and before
                ' that the long arrays. Both candidate collections are passed in either case.
                If bAnalysisComplete Then
                    moTradeThrottle.DisplayFLValues(tShortSymbols, qSSignals, qSPatterns, bAllowUnconfirmed2, bCriteriaMet2, sAcctName, goBrokerManager.DefaultBroker.OpenPositionCollection, goBrokerManager.DefaultBroker.OpenOrderCollection, colLongs, colShorts, bTrade)
                Else
                    moTradeThrottle.DisplayFLValues(tLongSymbols, qLSignals, qLPatterns, bAllowUnconfirmed, bCriteriaMet, sAcctName, goBrokerManager.DefaultBroker.OpenPositionCollection, goBrokerManager.DefaultBroker.OpenOrderCollection, colLongs, colShorts, bTrade)
                End If

                moTradeThrottle.lblExpLS.Text = TL("Avail. Longs: " & nLongTradesLeft.ToString & "; Avail. Shorts: " & nShortTradesLeft.ToString & ".")

            End If

        End If

        ' Reaching this line means the pass completed, even if no trade was chosen.
        Return True

    End Function

    ''' <summary>
    ''' Adds one side's symbols, chosen by bLong, to colLongTrades or colShortTrades with a priority
    ''' index, then narrows both collections with the group and equity filters. Keys in each
    ''' collection are the running count, 0 to n-1 with no gaps, which the pack loop relies on when
    ''' it reads them by index. abGroupConfirm and abEquityFilter are rebuilt on each call, sized to
    ''' atSymbols, and mark which of those symbols the filters kept or rejected.
    ''' </summary>
    Private Sub AllowedThrottleSignals(ByVal bLong As Boolean, _
                                       ByVal bTradeList As Boolean, _
                                       ByVal atSymbols() As tSymbol, _
                                       ByRef anSignals() As enuSignals, _
                                       ByRef anPatterns() As enuPatternDirection, _
                                       ByRef abGroupConfirm() As Boolean, _
                                       ByRef abEquityFilter() As Boolean, _
                                       ByVal nPeriodicity As enuPeriodicity, _
                                       ByVal nCompression As Short, _
                                       ByRef colLongTrades As SortedList(Of Integer, tSymbol), _
                                       ByRef anLongPriority() As Integer, _
                                       ByRef nLongTrades As Integer, _
                                       ByRef colShortTrades As SortedList(Of Integer, tSymbol), _
                                       ByRef anShortPriority() As Integer, _
                                       ByRef nShortTrades As Integer)

        Dim nPtr As Integer
        Dim nPriorityCount As Integer

        Dim nSignal As enuSignals
        Dim nPattern As enuPatternDirection

        Dim nInBars As Integer

        Dim oAnalyze As VTProcess110.CAnalyze
        Dim bSignalOnly As Boolean

        Dim nNotUsed1 As Integer
        Dim nNotUsed2 As Integer
        Dim nNotUsed3 As Integer
        Dim nNotUsed4 As Integer
        Dim nNotUsedShort1 As Short
        Dim nNotUsedShort2 As Short

        Dim sPriority As String

        Dim tSymbol As tSymbol

        Dim nSignalAge As Integer

        Dim nSignal2 As enuSignals
        Dim nSignal3 As enuSignals
        Dim sAgeType As String = ""

        ' The age check runs only when signals matter. A symbol in a trading signal older than the
        ' txtInBars limit has its signal cleared in the caller's array, so neither the selection
        ' below nor the later display sees it. An empty box means a limit of 0 bars.
        If Not bTradeList Then

            If moTradeThrottle.txtInBars.Text.Length <> 0 Then nInBars = CInt(moTradeThrottle.txtInBars.Text)

            'check if signal age is too old 
            For nPtr = 0 To atSymbols.Length - 1

                If anSignals(nPtr) = enuSignals.enuSignalsTradingLong _
                   OrElse anSignals(nPtr) = enuSignals.enuSignalsTradingShort Then
                    oAnalyze = goAnalyzeServer.GetReference(atSymbols(nPtr).sSymbol, atSymbols(nPtr).sCountry, atSymbols(nPtr).sExchange, atSymbols(nPtr).nSymbolType, Nothing)
                    oAnalyze.GetSignalInfo(nPeriodicity, nCompression, bSignalOnly, goGlobals.Mode = enuMode.SIMULATION_MODE, goGlobals.OT_Now, nNotUsed1, nNotUsedShort1, nSignalAge, nNotUsed2, nNotUsedShort2, nNotUsed3, nNotUsed4, sAgeType, nSignal2, nSignal3)

                    If nSignalAge > nInBars Then
                        anSignals(nPtr) = enuSignals.enuSignalsNone
                    End If

                End If
            Next nPtr

        End If

        For nPriorityCount = 0 To moTradeThrottle.Priority.Length - 1

            sPriority = moTradeThrottle.Priority.Substring(nPriorityCount, 1)

            For nPtr = 0 To atSymbols.Length - 1

                nSignal = anSignals(nPtr)
                nPattern = anPatterns(nPtr)

                tSymbol = atSymbols(nPtr)

                ' Only stocks, futures and options can become candidates; other symbol types never
                ' do.
                If (tSymbol.nSymbolType = enuSymbolType.enuSymbolTypeStock) _
                   OrElse (tSymbol.nSymbolType = enuSymbolType.enuSymbolTypeFuture) _
                   OrElse (tSymbol.nSymbolType = enuSymbolType.enuSymbolTypeOption) _
                   Then

                    If bLong Then

                        If bTradeList OrElse ThrottleTradeSymbol(True, tSymbol, nSignal, nPattern, sPriority, nPeriodicity, nCompression) Then
                            ' ContainsValue scans the collection, so each duplicate test costs one
                            ' pass over the symbols added so far.
                            If Not colLongTrades.ContainsValue(tSymbol) Then
                                colLongTrades.Add(nLongTrades, tSymbol)
                                ReDim Preserve anLongPriority(nLongTrades)
                                anLongPriority(nLongTrades) = nPriorityCount
                                nLongTrades += 1
                            End If
                        End If

                    Else

                        If bTradeList OrElse ThrottleTradeSymbol(False, tSymbol, nSignal, nPattern, sPriority, nPeriodicity, nCompression) Then
                            If Not colShortTrades.ContainsValue(tSymbol) Then
                                colShortTrades.Add(nShortTrades, tSymbol)
                                ReDim Preserve anShortPriority(nShortTrades)
                                anShortPriority(nShortTrades) = nPriorityCount
                                nShortTrades += 1
                            End If
                        End If

                    End If

                End If

            Next nPtr

            ' Without chkUsePriority one pass is enough, because ThrottleTradeSymbol then ignores
            ' the character and tests every ticked category. With a trade list, one pass has
            ' already admitted every symbol at index 0.
            If moTradeThrottle.chkUsePriority.Checked Then
                If bTradeList Then Exit For
            Else
                Exit For
            End If

        Next nPriorityCount

        ' The flags are reset to False on every call.
        ReDim abGroupConfirm(atSymbols.Length - 1)
        ReDim abEquityFilter(atSymbols.Length - 1)

        ' Group filtering is skipped for trade lists, while the equity filter runs in either case.
        If Not bTradeList Then FilterThrottleGroupTrades(nLongTrades, colLongTrades, anLongPriority, nLongTrades, colLongTrades, anLongPriority, True, atSymbols, abGroupConfirm)

        FilterThrottleEquityTrades(nLongTrades, colLongTrades, anLongPriority, nLongTrades, colLongTrades, anLongPriority, True, atSymbols, abEquityFilter, nPeriodicity, nCompression)

        If Not bTradeList Then FilterThrottleGroupTrades(nShortTrades, colShortTrades, anShortPriority, nShortTrades, colShortTrades, anShortPriority, False, atSymbols, abGroupConfirm)

        FilterThrottleEquityTrades(nShortTrades, colShortTrades, anShortPriority, nShortTrades, colShortTrades, anShortPriority, False, atSymbols, abEquityFilter, nPeriodicity, nCompression)

    End Sub

    ''' <summary>
    ''' Decides whether one symbol qualifies on the given side. It rejects any symbol already in
    ''' ThrottleTrades for the default broker and account. It then looks for a ticked category that
    ''' matches, checking only the sAllowSignal category when priority is on. Last it applies the
    ''' require-signal and require-pattern options. Example: a long with a forming signal and no
    ''' current pattern passes with Forming ticked, but fails once Require Pattern is also ticked.
    ''' </summary>
    Private Function ThrottleTradeSymbol(ByVal bLong As Boolean, _
                                         ByVal tSymbol As tSymbol, _
                                         ByVal nSignal As enuSignals, _
                                         ByVal nPattern As enuPatternDirection, _
                                         ByVal sAllowSignal As String, _
                                         ByVal nPeriodicity As enuPeriodicity, _
                                         ByVal nCompression As Short) As Boolean

        Dim bThrottle As Boolean

        Dim sPos As String

        Dim colPositions As SortedList(Of String, TypeThrottleTrade)

        sPos = CTradePlanUtils.CreateKey(goBrokerManager.DefaultBroker.Broker, goBrokerManager.DefaultBroker.DefaultAccount.AccountName, tSymbol.sSymbol, tSymbol.sCountry, tSymbol.sExchange, tSymbol.nSymbolType)

        ' check to make sure we don't add a symbol that is already used 
        colPositions = goBrokerManager.TradePlanManager.ThrottleTrades

        If Not colPositions Is Nothing Then
            If colPositions.ContainsKey(sPos) Then Return False
        End If

        If moTradeThrottle.chkUsePriority.Checked Then

            Select Case sAllowSignal
                Case "F"
                    If moTradeThrottle.chkFormingSignal.Checked Then
                        bThrottle = IIf(bLong, nSignal = enuSignals.enuSignalsPendingLong, nSignal = enuSignals.enuSignalsPendingShort)
                    End If

                Case "N"
                    If moTradeThrottle.chkNewSignal.Checked Then
                        bThrottle = IIf(bLong, nSignal = enuSignals.enuSignalsLong, nSignal = enuSignals.enuSignalsShort)
                    End If

                Case "R"
                    If moTradeThrottle.chkReinforcingSignal.Checked Then
                        bThrottle = IIf(bLong, nSignal = enuSignals.enuSignalsReinforcingLong, nSignal = enuSignals.enuSignalsReinforcingShort)
                    End If

                Case "I"
                    If moTradeThrottle.chkInSignal.Checked Then
                        bThrottle = IIf(bLong, nSignal = enuSignals.enuSignalsTradingLong, nSignal = enuSignals.enuSignalsTradingShort)
                    End If

                Case "C"
                    If moTradeThrottle.chkPattern.Checked Then
                        bThrottle = IIf(bLong, nPattern = enuPatternDirection.enuLongCurrent, nPattern = enuPatternDirection.enuShortCurrent)
                    End If
            End Select
        Else
            ' No Priority Signal Checking
            If moTradeThrottle.chkFormingSignal.Checked Then
                bThrottle = IIf(bLong, nSignal = enuSignals.enuSignalsPendingLong, nSignal = enuSignals.enuSignalsPendingShort)
            End If

            ' Each further category is tried only while nothing has matched, so a later ticked
            ' category cannot undo an earlier match.
            If Not bThrottle Then
                If moTradeThrottle.chkNewSignal.Checked Then
                    bThrottle = IIf(bLong, nSignal = enuSignals.enuSignalsLong, nSignal = enuSignals.enuSignalsShort)
                End If
            End If

            If Not bThrottle Then
                If moTradeThrottle.chkReinforcingSignal.Checked Then
                    bThrottle = IIf(bLong, nSignal = enuSignals.enuSignalsReinforcingLong, nSignal = enuSignals.enuSignalsReinforcingShort)
                End If
            End If

            If Not bThrottle Then
                If moTradeThrottle.chkInSignal.Checked Then
                    bThrottle = IIf(bLong, nSignal = enuSignals.enuSignalsTradingLong, nSignal = enuSignals.enuSignalsTradingShort)
                End If
            End If

            If Not bThrottle Then
                If moTradeThrottle.chkPattern.Checked Then
                    bThrottle = IIf(bLong, nPattern = enuPatternDirection.enuLongCurrent, nPattern = enuPatternDirection.enuShortCurrent)
                End If
            End If
        End If

        If Not bThrottle Then Return False

        ' Matching Signal and Pattern check
        If moTradeThrottle.chkRequireSignal.Checked Then
            ' Require Signal accepts any of the four signal kinds on the chosen side, so a symbol
            ' that qualified only through its pattern is dropped here.
            If bLong Then
                bThrottle = (nSignal = enuSignals.enuSignalsPendingLong OrElse nSignal = enuSignals.enuSignalsLong OrElse nSignal = enuSignals.enuSignalsReinforcingLong OrElse nSignal = enuSignals.enuSignalsTradingLong)
            Else
                bThrottle = (nSignal = enuSignals.enuSignalsPendingShort OrElse nSignal = enuSignals.enuSignalsShort OrElse nSignal = enuSignals.enuSignalsReinforcingShort OrElse nSignal = enuSignals.enuSignalsTradingShort)
            End If
        End If

        If Not bThrottle Then Return False

        ' Require Pattern then demands a current pattern in the same direction, however the symbol
        ' qualified.
        If moTradeThrottle.chkRequirePattern.Checked Then
            bThrottle = IIf(bLong, nPattern = enuPatternDirection.enuLongCurrent, nPattern = enuPatternDirection.enuShortCurrent)
        End If

        Return bThrottle

    End Function

    ''' <summary>
    ''' Keeps only candidates whose group has more than txtGroupSignals candidates on this side.
    ''' Example: with a limit of 2, a group with three candidates keeps all three and a group with
    ''' two loses both. The caller passes the same variables as input and output. The ByVal inputs
    ''' keep the old list and array while colTradesOut is replaced by a new list and ReDim Preserve
    ''' allocates a new anPriorityOut, so the old entries stay readable throughout.
    ''' </summary>
    Private Sub FilterThrottleGroupTrades(ByVal nTradesIn As Integer, _
                                          ByVal colTradesIn As SortedList(Of Integer, tSymbol), _
                                          ByVal anPriorityIn() As Integer, _
                                          ByRef nTradesOut As Integer, _
                                          ByRef colTradesOut As SortedList(Of Integer, tSymbol), _
                                          ByRef anPriorityOut() As Integer, _
                                          ByVal bLong As Boolean, _
                                          ByVal atSymbols() As tSymbol, _
                                          ByRef abGroupConfirm() As Boolean)

        Dim nGroupSignals As Integer

        Dim nPtr As Integer

        Dim nPtr2 As Integer
        Dim sGroup As String
        Dim colGroups As SortedList(Of String, Integer)

        ' When the option is off, the method returns before touching the outputs, so they still
        ' refer to the inputs.
        If Not moTradeThrottle.chkGroupConf.Checked Then Exit Sub

        'get the number of Group Signals To match
        If moTradeThrottle.txtGroupSignals.Text.Length <> 0 Then nGroupSignals = CInt(moTradeThrottle.txtGroupSignals.Text)

        colGroups = New SortedList(Of String, Integer)

        ' The first pass counts candidates per group name; the second pass keeps or drops each
        ' candidate by its group's count.
        For nPtr = 0 To nTradesIn - 1

            sGroup = colTradesIn(nPtr).sGroup

            If colGroups.ContainsKey(sGroup) Then
                colGroups(sGroup) += 1
            Else
                colGroups.Add(sGroup, 1)
            End If

        Next nPtr

        nTradesOut = 0
        colTradesOut = New SortedList(Of Integer, tSymbol)

        For nPtr = 0 To nTradesIn - 1

            sGroup = colTradesIn(nPtr).sGroup

            If colGroups(sGroup) > nGroupSignals Then

                colTradesOut.Add(nTradesOut, colTradesIn(nPtr))
                ReDim Preserve anPriorityOut(nTradesOut)
                anPriorityOut(nTradesOut) = anPriorityIn(nPtr)
                nTradesOut += 1

                ' Marks the kept symbol's position in atSymbols. Symbols from the other side are
                ' not found there and leave no mark.
                For nPtr2 = 0 To atSymbols.Length - 1
                    If Equals(colTradesIn(nPtr), atSymbols(nPtr2)) Then
                        abGroupConfirm(nPtr2) = True
                        Exit For
                    End If
                Next nPtr2

            End If

        Next nPtr

    End Sub

    ''' <summary>
    ''' Drops stock candidates that fail the minimum short price or the maximum bid/ask spread.
    ''' Other symbol types are kept, and so are stocks with no data or no positive close. Rejected
    ''' symbols are flagged in abEquityFilter. Inputs and outputs share the caller's variables in
    ''' the same way as in FilterThrottleGroupTrades.
    ''' </summary>
    Private Sub FilterThrottleEquityTrades(ByVal nTradesIn As Integer, _
                                          ByVal colTradesIn As SortedList(Of Integer, tSymbol), _
                                          ByVal anPriorityIn() As Integer, _
                                          ByRef nTradesOut As Integer, _
                                          ByRef colTradesOut As SortedList(Of Integer, tSymbol), _
                                          ByRef anPriorityOut() As Integer, _
                                          ByVal bLong As Boolean, _
                                          ByVal atSymbols() As tSymbol, _
                                          ByRef abEquityFilter() As Boolean, _
                                          ByVal nPeriodicity As enuPeriodicity, _
                                          ByVal nCompression As Short)

        Dim nPtr As Integer
        Dim bTrade As Boolean
        Dim dBidAskSpread As Double
        Dim dtLastBar As Date
        Dim dLastClose As Double
        Dim nEndRec As Integer
        Dim nPtr2 As Integer
        Dim oDP As CNSDPBase
        Dim oRT As IOTRTData


        If Not moTradeThrottle.mbMinShortPrice AndAlso Not moTradeThrottle.mbMaxBidAskSpread Then Exit Sub

        nTradesOut = 0
        colTradesOut = New SortedList(Of Integer, tSymbol)

        For nPtr = 0 To nTradesIn - 1

            With colTradesIn(nPtr)

                bTrade = True

                If .nSymbolType = enuSymbolType.enuSymbolTypeStock Then

                    oDP = moDataManager.GetDP(.sSymbol, .sCountry, .sExchange, .nSymbolType, nPeriodicity, nCompression)
                    If Not oDP Is Nothing AndAlso oDP.NumRec > 0 Then
                        moDataManager.GetLastBarInfo(oDP, True, nEndRec, dtLastBar, dLastClose)
                        If dLastClose > 0.0R Then

                            ' The minimum price applies to shorts only: with a 5.00 minimum, a
                            ' short at 4.80 is dropped while a long at that price stays.
                            If Not bLong AndAlso moTradeThrottle.mbMinShortPrice AndAlso dLastClose < moTradeThrottle.mfMinShortPrice Then bTrade = False

                            ' The spread test uses live bid and ask and is skipped in simulation.
                            ' Example: bid 9.95, ask 10.05 and close 10 give a 0.10 spread, which
                            ' is 1%; a 0.5% percent limit or a 0.05 absolute limit rejects it.
                            If Not moOTUtility.SimMode AndAlso moTradeThrottle.mbMaxBidAskSpread Then
                                oRT = moDataManager.GetDataObject(oDP.Symbol, oDP.Country, oDP.Exchange, oDP.SymbolType)
                                If Not oRT Is Nothing Then

                                    dBidAskSpread = Math.Abs(oRT.GetRTFieldDouble(enuField.enuFieldAsk) - oRT.GetRTFieldDouble(enuField.enuFieldBid))

                                    If moTradeThrottle.mbMaxBidAskPercent Then
                                        If (dBidAskSpread / dLastClose) * 100.0R > moTradeThrottle.mfMaxBidAskSpread Then bTrade = False
                                    ElseIf dBidAskSpread > moTradeThrottle.mfMaxBidAskSpread Then
                                        bTrade = False
                                    End If

                                End If
                            End If

                        End If
                    End If

                End If

                If bTrade Then
                    colTradesOut.Add(nTradesOut, colTradesIn(nPtr))
                    ReDim Preserve anPriorityOut(nTradesOut)
                    anPriorityOut(nTradesOut) = anPriorityIn(nPtr)
                    nTradesOut += 1
                Else
                    For nPtr2 = 0 To atSymbols.Length - 1
                        If Equals(colTradesIn(nPtr), atSymbols(nPtr2)) Then
                            abEquityFilter(nPtr2) = True
                            Exit For
                        End If
                    Next nPtr2
                End If

            End With

        Next nPtr

    End Sub

    ''' <summary>
    ''' Sets the pack shape: how many packs, how many trades per pack and how many longs per pack.
    ''' Returns True when at least one pack can be formed. A slider value outside 0-6 leaves the
    ''' outputs as passed in.
    ''' </summary>
    Private Function CalculatePackTrades(ByVal nLongTrades As Integer, _
                                         ByVal nShortTrades As Integer, _
                                         ByVal bTradeList As Boolean, _
                                         ByRef nNumPackTrades As Integer, _
                                         ByRef nTradesInPack As Integer, _
                                         ByRef nLongsInPack As Integer) As Boolean

        ' With chkAny the slider is moved to show the actual ratio and everything goes into one
        ' pack. Example: 7 longs and 3 shorts give 2.33, which lands on 4 (2:1).
        If moTradeThrottle.chkAny.Checked Then

            If nShortTrades = 0 Then
                moTradeThrottle.trkLSRatio.Value = 6
            ElseIf nLongTrades = 0 Then
                moTradeThrottle.trkLSRatio.Value = 0
            Else
                Select Case CSng(nLongTrades / nShortTrades)
                    Case Is >= 3 : moTradeThrottle.trkLSRatio.Value = 5
                    Case Is >= 2 : moTradeThrottle.trkLSRatio.Value = 4
                    Case Is <= 1 / 3 : moTradeThrottle.trkLSRatio.Value = 1
                    Case Is <= 1 / 2 : moTradeThrottle.trkLSRatio.Value = 2
                    Case Else : moTradeThrottle.trkLSRatio.Value = 3
                End Select
            End If

            If bTradeList Then

                ' CInt rounds halves to even, so 5 longs give 2 longs per pack in a pack of 10
                ' trades.
                nLongsInPack = CInt(nLongTrades / 2.0R)
                nTradesInPack = nLongTrades * 2
                nNumPackTrades = 1

            Else

                nLongsInPack = nLongTrades
                nTradesInPack = nLongTrades + nShortTrades
                nNumPackTrades = 1

            End If

        Else

            ' Slider positions map to ratios: 6 longs only, 5 three longs to one short, 4 two to
            ' one, 3 one to one, 2 one long to two shorts, 1 one to three, 0 shorts only. The pack
            ' count is limited by whichever side runs out first. Example: 10 longs and 2 shorts at
            ' 3:1 give min(floor(10 / 3), 2) = 2 packs of four.
            Select Case moTradeThrottle.trkLSRatio.Value

                Case 6 'longs only
                    nNumPackTrades = nLongTrades
                    nTradesInPack = 1
                    nLongsInPack = 1

                Case 5 '3 longs to 1 short
                    nNumPackTrades = CInt(Math.Min(Math.Floor(nLongTrades / 3.0), nShortTrades))
                    nTradesInPack = 4
                    nLongsInPack = 3

                Case 4 '2 longs to 1 short
                    nNumPackTrades = CInt(Math.Min(Math.Floor(nLongTrades / 2.0), nShortTrades))
                    nTradesInPack = 3
                    nLongsInPack = 2

                Case 3 '1 long to 1 short
                    nNumPackTrades = Math.Min(nLongTrades, nShortTrades)
                    nTradesInPack = 2
                    nLongsInPack = 1

                Case 2
                    nNumPackTrades = CInt(Math.Min(nLongTrades, Math.Floor(nShortTrades / 2.0)))
                    nTradesInPack = 3
                    nLongsInPack = 1

                Case 1
                    nNumPackTrades = CInt(Math.Min(nLongTrades, Math.Floor(nShortTrades / 3.0)))
                    nTradesInPack = 4
                    nLongsInPack = 1

                Case 0 'shorts only
                    nNumPackTrades = nShortTrades
                    nTradesInPack = 1
                    nLongsInPack = 0

            End Select

        End If

        Return nNumPackTrades > 0

    End Function


    ''' <summary>
    ''' Returns the order quantity for fAllocation percent of equity, and sets dMargin (per-unit
    ''' margin, 1 for stocks) and dFundsNeeded for the caller. A result of 0 means the trade is
    ''' skipped. When the selected trade plan targets options, sizing uses the plan's margin instead
    ''' of the price.
    ''' </summary>
    Private Function CalculateThrottleQuantity(ByVal bLong As Boolean, _
                                               ByVal dLastClose As Double, _
                                               ByVal dInitialBP As Double, _
                                               ByVal fAllocation As Single, _
                                               ByVal oDP As CNSDPBase, _
                                               ByVal sProfile As String, _
                                               ByVal nEndRec As Integer, _
                                               ByVal dEndDate As Date, _
                                               ByRef dMargin As Double, _
                                               ByRef dFundsNeeded As Double) As Integer

        Dim nQuantity As Integer
        Dim nRoundedQuantity As Integer

        Dim oTradeSize As VTTradePlanEngine110.CTradeSize

        Dim oRT As IOTRTData
        Dim dSpread As Double

        Dim oSymbol As INSSymbol = Nothing

        Dim oStrategy As ITradePlanTemplate

        Dim dOptionMargin As Double

        If dLastClose <= 0.0R Then Return 0

        dMargin = 1.0R

        ' "(None)" uses plain price sizing. "(Strategy)" loads the symbol's own template and falls
        ' back to the default template. Any other entry is taken as a template name.
        If Not (moTradeThrottle.cmbTradeplan.SelectedItem.ToString = "(None)") Then
            If (moTradeThrottle.cmbTradeplan.SelectedItem.ToString = "(Strategy)") Then

                oStrategy = goBrokerManager.TradePlanManager.LoadSignalTemplate(oDP.Symbol)

                If oStrategy Is Nothing Then
                    'default routine
                    oStrategy = goBrokerManager.TradePlanManager.TradePlanTemplate(goBrokerManager.TradePlanManager.DefaultTemplate)
                End If

            Else
                oStrategy = goBrokerManager.TradePlanManager.TradePlanTemplate(moTradeThrottle.cmbTradeplan.SelectedItem.ToString)
            End If

            ' Option-target sizing: units = floor(equity * percent / 100 / margin), floored to a
            ' multiple of 100 with a minimum of 100. Example: equity 100,000 at 5% is 5,000; a
            ' margin of 2.40 gives 2,083 and then 2,000. A margin of 80 gives 62, then 0, then the
            ' minimum of 100.
            If oStrategy.Target = ITradePlanTemplate.enuTemplateTarget.enuOptions Then

                If Not oDP.SupportsOptions Then Return 0

                If Not moOTUtility.GetSymbolInfo(oDP.Symbol, oDP.Country, oSymbol) Then
                    Return 0
                End If

                oTradeSize = New VTTradePlanEngine110.CTradeSize(oSymbol, dEndDate, dLastClose, 0, goBrokerManager.DefaultBroker.OrderSupport, sProfile, False)

                dOptionMargin = COrderUtils.RoundPrice(oTradeSize.Margin(oDP, nEndRec, CType(IIf(bLong, oStrategy.LongPlan, oStrategy.ShortPlan), ITradePlan)), oDP.TickSize)

                If Not dOptionMargin > 0 Then Return 0

                nQuantity = CInt(Math.Floor(dInitialBP / 100.0R * fAllocation / dOptionMargin))

                nQuantity = CInt(Math.Floor(nQuantity / 100.0R) * 100.0R)
                If nQuantity < 100 Then nQuantity = 100

                dMargin = dOptionMargin
                dFundsNeeded = Math.Abs(nQuantity * dOptionMargin)

                Return nQuantity

            End If
        End If


        If oDP.SymbolType = enuSymbolType.enuSymbolTypeStock Then

            ' With chkAny the equity filter's price and spread checks are applied here as well,
            ' returning 0 for a stock that fails them.
            If moTradeThrottle.chkAny.Checked Then

                If Not bLong AndAlso moTradeThrottle.mbMinShortPrice AndAlso dLastClose < moTradeThrottle.mfMinShortPrice Then Return 0

                If Not moOTUtility.SimMode AndAlso moTradeThrottle.mbMaxBidAskSpread Then

                    oRT = moDataManager.GetDataObject(oDP.Symbol, oDP.Country, oDP.Exchange, oDP.SymbolType)

                    If Not oRT Is Nothing Then

                        dSpread = Math.Abs(oRT.GetRTFieldDouble(enuField.enuFieldAsk) - oRT.GetRTFieldDouble(enuField.enuFieldBid))

                        If moTradeThrottle.mbMaxBidAskPercent Then
                            If (dSpread / dLastClose) * 100.0R > moTradeThrottle.mfMaxBidAskSpread Then Return 0
                        ElseIf dSpread > moTradeThrottle.mfMaxBidAskSpread Then
                            Return 0
                        End If

                    End If

                End If

            End If

            ' Shares = floor(equity * percent / 100 / close). Example: 100,000 at 5% with a close
            ' of 37 gives floor(135.1) = 135.
            nQuantity = CInt(Math.Floor(dInitialBP / 100.0R * fAllocation / dLastClose))

            If moTradeThrottle.mbMaxSharesPerTrade Then nQuantity = Math.Min(nQuantity, moTradeThrottle.mnMaxSharesPerTrade)

            ' Increment rounding uses CInt, which goes to the nearest multiple with halves to
            ' even: with an increment of 100, 135 becomes 100, 150 becomes 200 and 250 becomes
            ' 200. With odd lots allowed, a result that rounds to 0 keeps the raw quantity (at
            ' least 1), so 40 stays 40. Otherwise it becomes 0 and the trade is skipped.
            If moTradeThrottle.mbTradeInIncrements AndAlso moTradeThrottle.mnTradeInIncrements > 0 Then

                nRoundedQuantity = CInt(nQuantity / moTradeThrottle.mnTradeInIncrements) * moTradeThrottle.mnTradeInIncrements

                If moTradeThrottle.mbAllowOddLots Then

                    If nRoundedQuantity = 0 Then
                        If nQuantity = 0 Then nQuantity = 1
                    Else
                        nQuantity = nRoundedQuantity
                    End If

                Else
                    nQuantity = nRoundedQuantity
                End If

            End If

            dFundsNeeded = Math.Abs(nQuantity * dLastClose)

        ElseIf oDP.SymbolType = enuSymbolType.enuSymbolTypeFuture OrElse oDP.SymbolType = enuSymbolType.enuSymbolTypeOption Then

            ' Futures and options are sized on the ProfitData margin. Missing data or a
            ' non-positive margin returns 0.
            If oDP.ProfitData Is Nothing Then Exit Function

            dMargin = oDP.ProfitData.Margin
            If dMargin <= 0.0R Then Exit Function

            nQuantity = CInt(Math.Floor(dInitialBP / 100.0R * fAllocation / dMargin))

            ' Options are floored to whole lots: 37 units with a lot size of 10 become 30.
            If oDP.SymbolType = enuSymbolType.enuSymbolTypeOption Then
                If Not oDP.ProfitData Is Nothing AndAlso oDP.ProfitData.LotSize > 0.0R Then
                    nQuantity = CInt(Math.Floor(nQuantity / oDP.ProfitData.LotSize) * oDP.ProfitData.LotSize)
                End If
            End If

            dFundsNeeded = CalcMarginBasedInvestment(CSng(Math.Abs(nQuantity)), dMargin)

        End If

        Return nQuantity

    End Function

    ''' <summary>
    ''' Adds one sized trade while the running total stays within fTotalAlloc percent of equity,
    ''' returning True to keep filling and False to stop. Example: equity 100,000 and allocation 50
    ''' give a 50,000 cap. At 45,000 used, a 4,000 trade is added (49,000, True). A later 3,000
    ''' trade is refused (52,000 is over the cap, False). A 5,000 trade would be added and then
    ''' return False because the cap is reached.
    ''' </summary>
    Private Function SubmitThrottleTrade(ByVal tSymbol As tSymbol, _
                                         ByVal sKey As String, _
                                         ByVal oOrder As IOrder.enuOrderAction, _
                                         ByVal oDP As CNSDPBase, _
                                         ByVal nEndRec As Integer, _
                                         ByVal dEndDate As Date, _
                                         ByVal dLastClose As Double, _
                                         ByVal nQuantity As Integer, _
                                         ByVal dInitialBP As Double, _
                                         ByVal fTotalAlloc As Single, _
                                         ByVal dMargin As Double, _
                                         ByVal dFundsNeeded As Double, _
                                         ByRef dUsedBP As Double, _
                                         ByRef colTrades As SortedList(Of String, TypeThrottleTrade), _
                                         ByRef nLong As Integer, _
                                         ByRef nShort As Integer) As Boolean

        ' A zero quantity adds nothing but lets the caller go on.
        If nQuantity <= 0 Then Return True
        If dUsedBP + dFundsNeeded > (dInitialBP / 100.0R * fTotalAlloc) Then Return False

        Call AddThrottleTrade(goBrokerManager.DefaultBroker.Broker, goBrokerManager.DefaultBroker.DefaultAccount.AccountName, tSymbol, oDP, oDP.Periodicity, oDP.Compression, "", nQuantity, dLastClose, oOrder, dFundsNeeded, dMargin, sKey, True, colTrades, nLong, nShort)

        dUsedBP = dUsedBP + dFundsNeeded
        If dUsedBP >= (dInitialBP / 100.0R * fTotalAlloc) Then Return False

        Return True

    End Function

    ''' <summary>
    ''' Builds a TypeThrottleTrade record with the selected trade plan name and stores it under
    ''' sKey. The counters change only for non-potential trades; the throttle passes bPotential
    ''' True, so nLong and nShort stay as they were. An existing key keeps its first record.
    ''' </summary>
    Private Sub AddThrottleTrade(ByVal sBroker As String, _
                                ByVal sAccountName As String, _
                                ByVal tSymbol As tSymbol, _
                                ByVal oDP As CNSDPBase, _
                                ByVal nPeriodicity As enuPeriodicity, _
                                ByVal nCompression As Short, _
                                ByVal sThrottleID As String, _
                                ByVal nQuantity As Integer, _
                                ByVal dLastClose As Double, _
                                ByVal oOrder As IOrder.enuOrderAction, _
                                ByVal dFundsNeeded As Double, _
                                ByVal dMargin As Double, _
                                ByVal sKey As String, _
                                ByVal bPotential As Boolean, _
                                ByRef colTrades As SortedList(Of String, TypeThrottleTrade), _
                                ByRef nLong As Integer, _
                                ByRef nShort As Integer)

        Dim tTrade As TypeThrottleTrade

        tTrade = Nothing

        tTrade.sBroker = sBroker
        tTrade.sAccount = sAccountName

        tTrade.oSymbol = tSymbol

        tTrade.nPeriodicity = nPeriodicity
        tTrade.nCompression = nCompression

        tTrade.sThrottleID = sThrottleID

        tTrade.nQuantity = nQuantity
        tTrade.dLastPrice = dLastClose

        tTrade.dFundsNeeded = dFundsNeeded
        tTrade.dMargin = dMargin

        tTrade.sTradePlan = moTradeThrottle.cmbTradeplan.SelectedItem.ToString

        If oOrder = IOrder.enuOrderAction.enuBuy Then
            tTrade.bLong = True
            If Not bPotential Then nLong += 1
        Else
            tTrade.bLong = False
            If Not bPotential Then nShort += 1
        End If

        If Not colTrades.ContainsKey(sKey) Then colTrades.Add(sKey, tTrade)

    End Sub

    ''' <summary>
    ''' Sets the trade's choke stop to dNewValue and returns whether it did. A stop of 0 counts as
    ''' unset and is always replaced. With trailing chokes a long stop only moves up and a short
    ''' stop only moves down, so a long at 48 takes 49 but refuses 47. Without trailing any value is
    ''' applied.
    ''' </summary>
    Private Function ApplyChokeStop(ByRef tTrade As TypeThrottleTrade, ByVal dNewValue As Double) As Boolean

        If tTrade.dChokeStop = 0.0 Then
            ApplyChokeStop = True
        ElseIf moTradeThrottle.mbTrailingChoke Then
            If tTrade.bLong Then
                ApplyChokeStop = tTrade.dChokeStop < dNewValue
            Else
                ApplyChokeStop = tTrade.dChokeStop > dNewValue
            End If
        Else
            ApplyChokeStop = True
        End If

        If ApplyChokeStop Then tTrade.dChokeStop = dNewValue

    End Function

    ''' <summary>
    ''' Enter-trades request from the form. Runs a trading pass, which gives a confirmation list or
    ''' a direct submission when bAutoPlay is True, then refreshes. Any error text from the pass is
    ''' written into sProfile.
    ''' </summary>
    Private Sub moTradeThrottle_OnTradeThrottle(ByVal bAutoPlay As Boolean) Handles moTradeThrottle.OnTradeThrottle

        Dim sProfile As String
        Dim nLine As Integer

        Dim sNativeInfo As String = String.Empty
        Try

            sProfile = ""
            ' The action is carried as an Integer and cast back to enuCalculationAction in the
            ' call.
            nLine = CInt(IIf(bAutoPlay, enuCalculationAction.enuAutoPlay, enuCalculationAction.enuConfirmation))

            ObtainCurrentThrottlePositions(True, False, CType(nLine, enuCalculationAction), False, sProfile, Nothing)
            RefreshTradeThrottle()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try

    End Sub

    ''' <summary>
    ''' Choke request: the trade plan manager applies the choke to the throttle trades, and the
    ''' meters are then redrawn to show the new stops.
    ''' </summary>
    Private Sub moTradeThrottle_OnChokeThrottle() Handles moTradeThrottle.OnChokeThrottle

        Dim sNativeInfo As String = String.Empty
        Try

            goBrokerManager.TradePlanManager.SetChokeToPrivoTraTrades()

            UpdateThrottleStatus()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try

    End Sub

    ''' <summary>
    ''' Close-trades request. Gathers the default account's throttle trades, comparing account names
    ''' case-insensitively, keys them with the default broker, and passes them as the first argument
    ''' of DisplayPotentialTrades, the slot the enter-trades path leaves Nothing. With no throttle
    ''' list an empty collection is shown.
    ''' </summary>
    Private Sub moTradeThrottle_OnCloseThrottle() Handles moTradeThrottle.OnCloseThrottle

        Dim colTrades As SortedList(Of String, TypeThrottleTrade)
        Dim colPotentialTrades As SortedList(Of String, TypeThrottleTrade)
        Dim oTrade As TypeThrottleTrade

        Dim enumTrades As IEnumerator(Of TypeThrottleTrade) = Nothing

        Dim sKey As String

        Dim sNativeInfo As String = String.Empty
        Try

            colTrades = goBrokerManager.TradePlanManager.ThrottleTrades

            If Not colTrades Is Nothing Then

                colPotentialTrades = New SortedList(Of String, TypeThrottleTrade)

                Try

                    enumTrades = colTrades.Values.GetEnumerator

                    Do While enumTrades.MoveNext

                        oTrade = enumTrades.Current

                        If String.Compare(oTrade.sAccount, goBrokerManager.DefaultBroker.DefaultAccount.AccountName, True) = 0 Then
                            sKey = CTradePlanUtils.CreateKey(goBrokerManager.DefaultBroker.Broker, oTrade.sAccount, oTrade.oSymbol.sSymbol, oTrade.oSymbol.sCountry, oTrade.oSymbol.sExchange, oTrade.oSymbol.nSymbolType)
                            colPotentialTrades.Add(sKey, oTrade)
                        End If

                    Loop

                Finally

                    If Not enumTrades Is Nothing Then enumTrades.Dispose()

                End Try

            Else
                colPotentialTrades = New SortedList(Of String, TypeThrottleTrade)
            End If

            moTradeThrottle.DisplayPotentialTrades(colPotentialTrades, Nothing)

            RefreshTradeThrottle()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try

    End Sub


    ''' <summary>
    ''' Redraws the meters on every call, then runs a preview pass that does the costly data loading
    ''' only when it is due. With update-seconds on, it is due once that many seconds have passed
    ''' since the last full pass; with 30 seconds, a call 20 s later skips and one 31 s later runs.
    ''' Otherwise it is due when analysis is complete and the main periodicity has a bar newer than
    ''' the stored one. Outside REAL_MODE it is never due.
    ''' </summary>
    Private Sub RefreshTradeThrottle()

        Dim bSkipExpensive As Boolean
        Dim dtLastExpensiveCalcBar As Date

        Dim sProfile As String

        sProfile = ""

        If moTradeThrottle Is Nothing Then Exit Sub
        If Not moTradeThrottle.Visible Then Exit Sub

        UpdateThrottleStatus()

        If goBrokerManager.DefaultBroker Is Nothing Then Exit Sub
        If goBrokerManager.DefaultBroker.DefaultAccount Is Nothing Then Exit Sub

        If moTradeThrottle.mbUpdateSeconds Then
            bSkipExpensive = Now.Subtract(mdLastExpensiveCalculation) < New TimeSpan(0, 0, moTradeThrottle.mnUpdateSeconds)
        Else
            dtLastExpensiveCalcBar = goWorld.DataLastBar(goGlobals.MainPeriodicity, goGlobals.MainCompression)
            bSkipExpensive = Not goWorld.AnalysisComplete OrElse dtLastExpensiveCalcBar <= mdLastExpensiveCalculation
        End If

        If goGlobals.Mode <> enuMode.REAL_MODE Then bSkipExpensive = True

        ObtainCurrentThrottlePositions(False, False, enuCalculationAction.enuConfirmation, bSkipExpensive, sProfile, Nothing)

        ' The marker advances only after a full pass, so skipped passes do not push the next one
        ' back.
        If Not bSkipExpensive Then
            If moTradeThrottle.mbUpdateSeconds Then
                mdLastExpensiveCalculation = Now
            Else
                mdLastExpensiveCalculation = dtLastExpensiveCalcBar
            End If
        End If

    End Sub

    ''' <summary>
    ''' Potential-trade request: a full preview pass. With bUseAllBP it also searches for the
    ''' largest per-trade percent that fits the allocation.
    ''' </summary>
    Private Sub moTradeThrottle_OnUpdateTradeThrottlePotential(ByVal bUseAllBP As Boolean) Handles moTradeThrottle.OnUpdateTradeThrottlePotential

        Dim sProfile As String

        Dim sNativeInfo As String = String.Empty
        Try

            sProfile = ""
            ObtainCurrentThrottlePositions(False, bUseAllBP, enuCalculationAction.enuConfirmation, False, sProfile, Nothing)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try

    End Sub

    Private Sub moTradeThrottle_OnUpdateThrottleStatus() Handles moTradeThrottle.OnUpdateThrottleStatus

        Dim sNativeInfo As String = String.Empty
        Try

            UpdateThrottleStatus()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try

    End Sub

    ''' <summary>
    ''' Submits the trades the form passes in with the currently selected trade plan; bCloseTrades
    ''' goes to the manager unchanged.
    ''' </summary>
    Private Sub moTradeThrottle_OnSubmitOrders(ByVal colTrades As SortedList(Of String, TypeThrottleTrade), ByVal bCloseTrades As Boolean) Handles moTradeThrottle.OnSubmitOrders

        Dim sNativeInfo As String = String.Empty
        Try

            goBrokerManager.TradePlanManager.SubmitPrivoTraTrades(colTrades, bCloseTrades, moTradeThrottle.cmbTradeplan.SelectedItem.ToString, False)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try

    End Sub

    ''' <summary>
    ''' Before hiding, asks for confirmation if any throttle trade still has an open position,
    ''' because the choke levels keep managing those positions after exit. Cancel sets bCancel and
    ''' leaves the form as it is. The form is hidden, not closed, so Active stays True and Shutdown,
    ''' which closes only visible forms, leaves it alone. Nothing is asked while the application is
    ''' exiting.
    ''' </summary>
    Private Sub moTradeThrottle_OnExitThrottle(ByRef bCancel As Boolean) Handles moTradeThrottle.OnExitThrottle

        Dim oTrade As TypeThrottleTrade
        Dim bHasAPosition As Boolean

        Dim enumTrades As IEnumerator(Of TypeThrottleTrade) = Nothing

        Dim colThrottleTrades As SortedList(Of String, TypeThrottleTrade)

        Dim sNativeInfo As String = String.Empty
        Try

            If goGlobals.gbExit Then Exit Sub

            If Not moTradeThrottle Is Nothing Then
                If moTradeThrottle.Visible Then

                    colThrottleTrades = goBrokerManager.TradePlanManager.ThrottleTrades

                    If Not colThrottleTrades Is Nothing AndAlso colThrottleTrades.Count > 0 Then

                        Try
                            enumTrades = colThrottleTrades.Values.GetEnumerator()

                            Do While enumTrades.MoveNext

                                oTrade = enumTrades.Current
                                ' The lookup uses each trade's own account, so trades from any
                                ' account count, and the first hit ends the scan.
                                If goBrokerManager.DefaultBroker.OpenPositionCollection.ContainsPosition(oTrade.sAccount, oTrade.oSymbol.sSymbol, oTrade.oSymbol.sCountry, oTrade.oSymbol.sExchange, oTrade.oSymbol.nSymbolType) Then
                                    bHasAPosition = True
                                    Exit Do
                                End If

                            Loop

                        Finally

                            If Not enumTrades Is Nothing Then enumTrades.Dispose()

                        End Try
                    End If
                End If
            End If


            If bHasAPosition Then

                If MessageBox.Show(moTradeThrottle, TL("The current Choke levels will continue to manage all existing Trade Throttle positions.\nAre you sure you want to exit?"), TL("Exit Trade Throttle"), MessageBoxButtons.OKCancel) = DialogResult.Cancel Then
                    bCancel = True
                    Exit Sub
                End If

            End If

            If Not moTradeThrottle Is Nothing Then
                moTradeThrottle.Hide()
                goBrokerManager.TradePlanManager.CloseTradeThrottle(False)
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try

    End Sub

#Region " Enums "

    ''' <summary>
    ''' Tells a trading pass in ObtainCurrentThrottlePositions what to do with its chosen trades.
    ''' Preview passes also pass enuConfirmation but never reach that Select.
    ''' </summary>
    Private Enum enuCalculationAction

        enuConfirmation
        enuAutoPlay
        enuObtainTrades

    End Enum

#End Region

End Class
