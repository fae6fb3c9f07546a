Imports ZenveLor
Imports VelnoMex

''' <summary>
''' Profit stop for a group of positions. The exit level is the underlying price at which the
''' group's value reaches its value at entry plus an offset. mafParamValue(0) is the amount in the
''' chosen unit, mafParamValue(1) is the ATR period, and mafParamValue(2), when above zero, caps how
''' many bars after entry are scanned.
''' </summary>
Public Class CStops_PositionFixedProfit
    Inherits ZenveLor.CStopBase

    Public Sub New()
        InitializeDescription("Position Fixed Profit Stop", "PosFixedProfit", "Takes profit when the value of the whole position has risen a fixed amount above its value at entry; the level is the underlying price at which that happens.")
        InitializeParameters(3, New String() {"Target", "ATR Period", "Maximum Bars"}, New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod}, New Single() {100, 14, 0})
        InitializeDisplaySettings(1, New String() {"Target"})
        InitializeStop(False, True, enuPriceUnit.enuPriceUnitPercent, True, True, False, INSStops.enuEntryCalcOptions.enuEntry, False)
    End Sub
#Region "IStop Interface Implementation"
    '******************************************************************************
    'Property:      Summary
    'Parameters:    None
    'Returns:       String that describes the stop
    '******************************************************************************
    Public Overrides ReadOnly Property Summary() As String
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                ' The unit text follows mnUnit. Units not listed get no unit word.
                Select Case (mnUnit)
                    Case enuPriceUnit.enuPriceUnitPoints  'Points
                        Summary = "Position Fixed Profit Stop with a stop of " & mafParamValue(0).ToString & " points."

                    Case enuPriceUnit.enuPriceUnitPercent  'Percent
                        Summary = "Position Fixed Profit Stop with a stop of " & mafParamValue(0).ToString & " percent."

                    Case enuPriceUnit.enuPriceUnitATR  'ATR
                        Summary = "Position Fixed Profit Stop with a stop of " & mafParamValue(0).ToString & " ATR."

                    Case enuPriceUnit.enuPriceUnitPip  'PIPS
                        Summary = "Position Fixed Profit Stop with a stop of " & mafParamValue(0).ToString & " PIPs."

                    Case Else
                        Summary = "Position Fixed Profit Stop with a stop of " & mafParamValue(0).ToString & "."
                End Select

            Catch e As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)
            End Try

        End Get
    End Property

    '******************************************************************************
    'Property:      ParamAdjustable
    'Parameters:    nParamIndex - Index of the parameter for which we are interested
    'Returns:       Flag to indicate whether that parameter is adjustable
    '******************************************************************************
    Public Overrides ReadOnly Property ParamAdjustable(ByVal nParamIndex As Integer) As Boolean
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                ' Only the profit amount can be adjusted. The ATR period and bar limit cannot.
                ParamAdjustable = (nParamIndex = 0)
            Catch e As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property PositionBased() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                PositionBased = True
            Catch e As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)
            End Try
        End Get
    End Property

#End Region

#Region "Class Specific Methods"
    '******************************************************************************
    'Method:        CalculateExit
    'Parameters:    bLong - Direction of the position
    '               oDP - Data object containing prices for the commodity for which the exit 
    '                   is to be calculated
    '               oIndicators - Any indicators needed to calculate stop
    '               lEntryRec - Record at which the position was entered
    '               fEntryValue - Entry price
    '               bCloseThruStop - Use closing prices instead of high and low prices
    '               anLongAdvisor - Long advisor data
    '               anShortAdvisor - Short advisor data
    '               aoPositions - Positions held in the strategy
    '               tExitInfo - UDT containing output data
    'Returns:       N/A
    '******************************************************************************
    Public Overrides Sub CalculateExit(ByVal bLong As Boolean, ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal fEntryValue As Single, _
            ByVal bCloseThruStop As Boolean, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short, ByVal aoPositions() As CPositionInfo, _
            ByRef tExitInfo As INSStops.TypeExitInfo)
        Dim sNativeInfo As String = String.Empty
        Dim afStopLevels() As Single
        Dim colPositions As List(Of CPositionInfo)
        Dim oPosition As CPositionInfo

        Try
            ' The per-bar levels are only scratch space here. Only tExitInfo is returned.
            ReDim afStopLevels(oDP.NumRec - 1)

            'Set up local collection object
            If aoPositions IsNot Nothing Then
                colPositions = New List(Of CPositionInfo)

                'Convert the array to a collection
                For Each oPosition In aoPositions
                    colPositions.Add(oPosition)
                Next
            End If

            CalculateExitEx(bLong, oDP, oIndicators, lEntryRec, fEntryValue, bCloseThruStop, anLongAdvisor, anShortAdvisor, colPositions, tExitInfo, afStopLevels)

        Catch e As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)
        End Try

    End Sub

    '******************************************************************************
    'Method:        CalculateExitEx
    'Parameters:    bLong - Direction of the position
    '               oDP - Data object containing prices for the commodity for which the exit 
    '                   is to be calculated
    '               lEntryRec - Record at which the position was entered
    '               fEntryValue - Entry price
    '               bCloseThruStop - True if we will cover shorts if the next day's high
    '                   price is strictly LESS than (not equal to) the stop price or 
    '                   we will liquidate longs if the next day's low price is strictly 
    '                   GREATER than (not equal to) the stop price
    '               anLongAdvisor - Long advisor data
    '               anShortAdvisor - Short advisor data
    '               colPositions - Positions held in the strategy
    '               tExitInfo - UDT containing output data
    '               afStopLevels - Array that stores a stop level to display for each bar
    'Returns:       N/A
    '******************************************************************************
    Private Sub CalculateExitEx(ByVal bLong As Boolean, ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal fEntryValue As Single, _
            ByVal bCloseThruStop As Boolean, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short, ByVal colPositions As List(Of CPositionInfo), _
            ByRef tExitInfo As INSStops.TypeExitInfo, ByRef afStopLevels() As Single)

        Dim fHigh() As Single 'Numeric array of high prices
        Dim fLow() As Single 'Numeric array of low prices
        Dim bPosDirection As Boolean
        Dim bHasFutures As Boolean = False
        Dim dtExpiration As DateTime
        Dim fPositionValue As Double
        Dim fPriceAtProfitLevel As Single
        Dim fOffset As Single

        Dim lFinalRec As Integer
        Dim lBar As Integer
        Dim lCtr As Integer

        ' This is set before the guards below, so every early return still reports the stop as
        ' active but leaves nExitBar unchanged.
        tExitInfo.bActive = True

        If colPositions Is Nothing Then
            Exit Sub
        End If

        If colPositions.Count <= 0 Then
            Exit Sub
        End If

        If lEntryRec <= 0 Then
            Exit Sub
        End If

        If oDP Is Nothing Then
            Exit Sub
        End If

        ' A negative close on the bar before entry leaves no level to compute from.
        If oDP.Close(lEntryRec - 1) < 0 Then
            Exit Sub
        End If

        ' ATR units need a positive period in mafParamValue(1). Otherwise no level is set.
        If mnUnit = enuPriceUnit.enuPriceUnitATR AndAlso CInt(mafParamValue(1)) <= 0 Then
            Exit Sub
        End If

        ' The scan never goes past nExitBar. For example, entry 100, mafParamValue(2) = 5 and
        ' nExitBar 120 give lFinalRec 105. With nExitBar 103 it stays 103.
        If (mafParamValue(2) > 0) Then
            If (lEntryRec + mafParamValue(2) < tExitInfo.nExitBar) Then
                lFinalRec = lEntryRec + CInt(mafParamValue(2))
            Else
                lFinalRec = tExitInfo.nExitBar
            End If
        Else
            lFinalRec = tExitInfo.nExitBar
        End If

        ' With bCloseThruStop, the close stands in for both high and low, so only closes can
        ' trigger the exit.
        If (bCloseThruStop) Then
            fHigh = oDP.ArrClose
            fLow = oDP.ArrClose
        Else
            fHigh = oDP.ArrHigh
            fLow = oDP.ArrLow
        End If

        'Determine when the first future expires and do not roll past it
        dtExpiration = oDP.Date(oDP.NumRec - 1).AddDays(1)
        ' dtExpiration starts one day after the last bar, so when no futures are held the expiry
        ' check in the bar loop never fires.
        For lCtr = 0 To colPositions.Count - 1
            If colPositions(lCtr).SymbolType = enuSymbolType.enuSymbolTypeFuture AndAlso colPositions(lCtr).Contract.ExpirationDate < dtExpiration Then
                dtExpiration = colPositions(lCtr).Contract.ExpirationDate
            End If
        Next


        fPositionValue = CTradeStats.PositionValueAtEntry(colPositions)


        ' This is the target position value, not the bare offset. A target within 0.001 of zero is
        ' pushed to 0.001 with its sign kept. For example, an entry value of -500 plus an offset
        ' of 500 gives 0, which becomes 0.001.
        fOffset = CSng(fPositionValue + CalculateOffset(colPositions, oDP, lEntryRec))
        If Math.Abs(fOffset) <= 0.001F Then
            fOffset = 0.001F * TIIf(fOffset < 0, -1.0F, 1.0F)
        End If

        ' This ends True if any position is a future. Once True it stays True, because the first
        ' branch only runs while it is still False.
        For lCtr = 0 To colPositions.Count - 1
            If bHasFutures = False AndAlso colPositions(lCtr).SymbolType <> enuSymbolType.enuSymbolTypeFuture Then
                bHasFutures = False
            Else
                bHasFutures = True
            End If
        Next


        'Calculations already take place on the day after the entry.  Therefore,
        'the lEntryPrice and lEntryRec have to be adjusted.
        'Determine initial profit level
        If lEntryRec = oDP.NumRec - 1 Then
            ' An entry on the last bar has no later close to use, so its own close is taken.
            ' Otherwise the close before entry is used, since the scan starts on the entry bar
            ' itself.
            If Not PositionValueToPrice(fOffset, colPositions, oDP, lEntryRec, oDP.Close(lEntryRec), True, fPriceAtProfitLevel, bPosDirection) Then Exit Sub
        Else
            If Not PositionValueToPrice(fOffset, colPositions, oDP, lEntryRec - 1, oDP.Close(lEntryRec - 1), True, fPriceAtProfitLevel, bPosDirection) Then Exit Sub
        End If

        ' The level is rounded to the instrument's tick size before it is used or shown.
        fPriceAtProfitLevel = RoundLevel(fPriceAtProfitLevel, oDP.TickSize)

        tExitInfo.fNextProfitLevel = fPriceAtProfitLevel
        tExitInfo.fCurrentProfitLevel = tExitInfo.fNextProfitLevel

        ' The loop is inclusive of both ends, so afStopLevels must hold at least lFinalRec + 1
        ' entries. Callers size it to NumRec.
        For lBar = lEntryRec To lFinalRec
            ' The scan stops on the first bar dated on or after the earliest future expiry, and
            ' nExitBar keeps its incoming value.
            If oDP.Date(lBar) >= dtExpiration Then Exit Sub
            tExitInfo.fCurrentProfitLevel = tExitInfo.fNextProfitLevel
            ' The level stored for display is the one set before this bar, since a level only acts
            ' as a stop from the next bar.
            afStopLevels(lBar) = tExitInfo.fCurrentProfitLevel
            'Exit out and display the profit margin that was set on that day.  
            'It only takes effect as a stop on the next day.
            If bPosDirection Then
                ' Touching the level counts as a hit. bPosDirection comes from
                ' PositionValueToPrice: True means price must rise to the level, False means it
                ' must fall.
                If fHigh(lBar) >= tExitInfo.fCurrentProfitLevel Then
                    tExitInfo.nExitBar = lBar
                    tExitInfo.bDirection = bPosDirection
                    tExitInfo.nSigExit = enuStops.enuStopPositionFixedProfit
                    Exit Sub
                End If
            Else
                If fLow(lBar) <= tExitInfo.fCurrentProfitLevel Then
                    tExitInfo.nExitBar = lBar
                    tExitInfo.bDirection = bPosDirection
                    tExitInfo.nSigExit = enuStops.enuStopPositionFixedProfit
                    Exit Sub
                End If
            End If

            ' With futures, the level is re-derived from this bar's data, passing the previous
            ' level where the first call passed a close. Without futures, the level found at entry
            ' holds for the whole trade.
            If bHasFutures Then
                'Calculate new profit level based on new position value.
                If Not PositionValueToPrice(fOffset, colPositions, oDP, lBar, tExitInfo.fNextProfitLevel, True, fPriceAtProfitLevel, bPosDirection) Then Exit Sub
                fPriceAtProfitLevel = RoundLevel(fPriceAtProfitLevel, oDP.TickSize)
                tExitInfo.fCurrentProfitLevel = fPriceAtProfitLevel
            End If

            tExitInfo.fNextProfitLevel = fPriceAtProfitLevel
            tExitInfo.bDirection = bPosDirection
        Next

    End Sub

    '******************************************************************************
    'Method:        CalculateParam
    'Parameters:    fEntryValue - Entry price
    '               fStopLevel - Stop level for the day
    '               oDP - Data object containing prices for the commodity for which the 
    '                   level is to be calculated
    '               oIndicators - Any indicators needed to calculate stop
    '               lEntryRec - Record at which the position was entered
    '               lEndRec - Current date
    '               bLong - Direction of trade
    '               aoPositions - Positions held in the strategy
    'Returns:       N/A
    '******************************************************************************
    Public Overrides Sub CalculateParam(ByVal fEntryValue As Single, ByRef fStopLevel As Single, ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal lEndRec As Integer, ByVal bLong As Boolean, ByVal aoPositions() As CPositionInfo)
        Dim sNativeInfo As String = String.Empty
        Dim colPositions As List(Of CPositionInfo)
        Dim oPosition As CPositionInfo

        Dim dPositionValue As Double
        Dim fOffset As Single

        Try
            'Set up local collection object
            If aoPositions IsNot Nothing Then
                colPositions = New List(Of CPositionInfo)

                'Convert the array to a collection
                For Each oPosition In aoPositions
                    colPositions.Add(oPosition)
                Next
            End If

            ' This values the positions at lEndRec as if the underlying stood at fStopLevel. The
            ' gain over the entry value becomes the new amount in the current unit.
            dPositionValue = CTradeStats.PositionValue(colPositions, oDP, oDP.Date(lEndRec), oDP.Date(lEndRec), fStopLevel)
            fOffset = CType(dPositionValue - CTradeStats.PositionValueAtEntry(colPositions), Single)

            mafParamValue(0) = CalculateParamFromOffset(colPositions, oDP, lEntryRec, fOffset)

        Catch e As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)
        End Try

    End Sub

#End Region

#Region "Overridables"
    '******************************************************************************
    'Method:        Plot
    'Parameters:    oDP - Data object containing prices for the commodity for which 
    '                   the plot is to be calculated
    '               oSignals - Signal object for this stop instance
    '               oIndicators - indicators needed to calculate stop
    '               oPlot - Reference to collection of points that makes up the 
    '                   indicator line
    'Returns:       N/A
    '******************************************************************************
    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short)
        Dim sNativeInfo As String = String.Empty
        Dim afStopLevels() As Single
        Dim lSignalRec, lExitRec, lNextEntryRec, lExitSignal As Integer
        Dim bRetVal, bIsLong As Boolean
        Dim fEntryPrice As Single
        Dim lNumPoints As Integer
        Dim afXArray()() As Single
        Dim afYArray()() As Single
        Dim alNumPointsInSeries() As Integer
        Dim asConnectSeries() As Short
        Dim aoPosition() As CPositionInfo
        Dim colPositions As List(Of CPositionInfo)
        Dim oPosition As CPositionInfo

        Try
            ' One array serves every trade. Each trade fills only its own bars before its span is
            ' added to the polyline.
            ReDim afStopLevels(oDP.NumRec - 1)


            bRetVal = oSignals.GetNextTrade(0, lSignalRec, lExitRec, lNextEntryRec, lExitSignal, fEntryPrice, bIsLong, aoPosition)
            ' Only the first trade can enter at record 0 (entries only move forward). It is skipped
            ' rather than ending the walk, since the stop reads the bar before entry.
            If bRetVal And lSignalRec = 0 Then bRetVal = oSignals.GetNextTrade(lNextEntryRec, lSignalRec, lExitRec, lNextEntryRec, lExitSignal, fEntryPrice, bIsLong, aoPosition)

            ' Trades are walked in order until none is left.
            While (bRetVal And (lSignalRec > 0))
                Dim tExitInfo As New INSStops.TypeExitInfo
                tExitInfo.nExitBar = lExitRec

                'Set up local collection object (Nothing for a trade without positions)
                colPositions = Nothing
                If aoPosition IsNot Nothing Then
                    colPositions = New List(Of CPositionInfo)

                    'Convert the array to a collection
                    For Each oPosition In aoPosition
                        colPositions.Add(oPosition)
                    Next
                End If

                ' High and low are always used here, and nExitBar is preset to the trade's own
                ' exit so the plotted line ends there.
                CalculateExitEx(bIsLong, oDP, oIndicators, lSignalRec, fEntryPrice, False, anLongAdvisor, anShortAdvisor, colPositions, tExitInfo, afStopLevels)

                PlotPolyLine(lSignalRec, lExitRec, afStopLevels, 0, afXArray, afYArray, alNumPointsInSeries, asConnectSeries, lNumPoints)
                bRetVal = oSignals.GetNextTrade(lNextEntryRec, lSignalRec, lExitRec, lNextEntryRec, lExitSignal, fEntryPrice, bIsLong, aoPosition)
            End While

            'Plot the stops on the specified plot object
            PlotPriceMultiPolyLine(oPlot, 0, oDP.NumRec - 1, afXArray, afYArray, alNumPointsInSeries, asConnectSeries, lNumPoints, manLineColor, manLineStyle, manLineWidth)

        Catch e As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)
        End Try

    End Sub

#End Region

#Region "Support Functions"
    ''' <summary>
    ''' This turns mafParamValue(0) into a value offset. For example, percent with margin 4000 and a
    ''' setting of 5 gives 200. ATR with an ATR of 2.5 and a setting of 3 gives 7.5. Units not
    ''' listed give 0.
    ''' </summary>
    Private Function CalculateOffset(ByVal colPositions As List(Of CPositionInfo), ByVal oDP As CNSDPBase, ByVal lEntryRec As Integer) As Single
        Dim fATR As Single
        Dim fOffset As Single

        Select Case mnUnit
            Case enuPriceUnit.enuPriceUnitPercent 'percent
                fOffset = CType(CTradeStats.Margin(colPositions, 1) * mafParamValue(0) * (1 / 100), Single)
            Case enuPriceUnit.enuPriceUnitPoints 'units
                fOffset = mafParamValue(0)
            Case enuPriceUnit.enuPriceUnitATR 'ATR
                ' The ATR is taken on the bar before entry, matching the close used for the first
                ' level.
                fATR = CType(oDP.ATREx(lEntryRec - 1, CInt(mafParamValue(1))), Single)
                fOffset = CType(fATR * mafParamValue(0), Single)
            ' Only forex spot scales by pip size. Other symbols use the setting as a raw value.
            Case enuPriceUnit.enuPriceUnitPip
                If oDP.SymbolType = enuSymbolType.enuSymbolTypeForex Then
                    fOffset = CType(oDP.ProfitData.Pip * mafParamValue(0), Single)
                Else
                    fOffset = mafParamValue(0)
                End If
            Case enuPriceUnit.enuPriceUnitNone 'None, Options
                fOffset = 0
        End Select

        Return fOffset

    End Function

    ''' <summary>
    ''' This inverts CalculateOffset. For example, an offset of 300 with margin 2000 gives 15
    ''' percent.
    ''' </summary>
    Private Function CalculateParamFromOffset(ByVal colPositions As List(Of CPositionInfo), ByVal oDP As CNSDPBase, ByVal lEntryRec As Integer, ByVal fOffset As Single) As Single
        Dim fATR As Single
        Dim dMargin As Double

        Select Case mnUnit
            Case enuPriceUnit.enuPriceUnitPercent 'percent
                dMargin = CTradeStats.Margin(colPositions, 1)
                ' With zero margin the current setting is kept rather than dividing by zero.
                If dMargin <> 0 Then
                    CalculateParamFromOffset = CType(((fOffset * 100.0F) / dMargin), Single)
                Else
                    CalculateParamFromOffset = mafParamValue(0)
                End If
            Case enuPriceUnit.enuPriceUnitPoints 'units
                CalculateParamFromOffset = fOffset
            Case enuPriceUnit.enuPriceUnitATR 'ATR
                fATR = CType(oDP.ATREx(lEntryRec - 1, CInt(mafParamValue(1))), Single)
                ' An ATR that is not a finite positive value keeps the current setting.
                If (fATR > -1.0E+38 And fATR < 1.0E+38 And fATR > 0) Then
                    CalculateParamFromOffset = fOffset / fATR
                Else
                    CalculateParamFromOffset = mafParamValue(0)
                End If
            Case enuPriceUnit.enuPriceUnitPip
                If oDP.SymbolType = enuSymbolType.enuSymbolTypeForex Then
                    CalculateParamFromOffset = fOffset / CSng(oDP.ProfitData.Pip)
                Else
                    CalculateParamFromOffset = fOffset
                End If
            Case enuPriceUnit.enuPriceUnitNone 'None, Options
                CalculateParamFromOffset = 0
        End Select

    End Function

#End Region

End Class
