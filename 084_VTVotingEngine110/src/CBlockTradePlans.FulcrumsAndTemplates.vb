' Plots a trade plan's step markers, stops and fulcrum lines on a price chart, builds per-fill
' order records, and stores a strategy's trade plan template as one binary row in a "<unique
' ID>_Data" table. Loading runs CreateTradePlanTable, then ValidateTradePlanTables,
' LoadTradePlanData and TemplateFromBinary. If that yields no template, the default template named
' in Brokerage.otd is used. Saving runs ClearPlans and TemplateToBinary, then inserts one row, so
' the table holds at most one template. PlotFulcrums gathers every fulcrum line into parallel
' point and style arrays, kept in step by AddFulcrumDiplayLine, and then draws them all in one
' PlotPriceMultiLine call.
Imports ZenveLor
Imports VelnoMex
Imports VTVBA110
Imports VTReportingEngine110

Imports System.IO
Imports System.Drawing
Imports System.Runtime.Serialization

Imports VTIndicators110
Imports VTLanguage110
Imports VTVotingEngineResource110

Imports OleDb
Imports VTConsensusMatrixSolver110
Imports VTDataStoreAPI110
Imports VTEditor110
Imports VTGeneticAlgorithmSolver110


Partial Public Class CBlockTradePlans
    Inherits CStrategyBlockBase
    Implements ISerializable


#Region "Constant Values"

#End Region

#Region "Member Variables"

#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Draws the end marker for the plan's current step and then each exit-type condition's stop.
    ''' It reads record positions from oData and builds the stop's entry and exit signals in a
    ''' CSignals buffer that is reused for every condition.
    ''' </summary>
    Private Sub PlotTradeStep(ByVal oData As CTradePlanData, ByVal oSystemPlot As CSystemPlotBase, ByVal oDisplaySettings As INSDisplaySettings)

        Dim oCondition As ITradeCondition
        Dim nOrderColor As Integer
        Dim eSignal As enuSignals
        Dim oSignals As New CSignals
        Dim nEnd As Integer
        Dim nSignalRec As Integer

        With oData
            ' Nothing can be plotted without a data provider holding at least one record.
            If .oDP Is Nothing Then Exit Sub
            If .oDP.NumRec <= 0 Then Exit Sub

            'skip trade plan if not run
            If .oCurrentStep.Started = False Then Exit Sub

            'get ending record
            nEnd = .nStartRec
            ' The end record moves one bar past the start when the start is not after the signal
            ' bar. For example, nStartRec=10 and nSigRec=10 give nEnd=11, while nSigRec=9 leaves
            ' nEnd=10.
            If nEnd <= .nSigRec Then nEnd += 1

            'Now do entry stops
            nOrderColor = oDisplaySettings.LineColor("ChartOptions", "ColorTPMarkersStrategies", Color.White.ToArgb())
            eSignal = If(.oTradePlan.LongSide, enuSignals.enuSignalsPendingLong, enuSignals.enuSignalsPendingShort)
            ' Picks the marker bar. Take nRec=5 and nEnd=11: nPlotEndRec=8 lies in [5,11], so 8 is
            ' used, and nPlotEndRec=20 falls through to nEnd=11. With nRec=15 and nEnd=11, nRec=15
            ' is used.
            If .nPlotEndRec >= .nRec And .nPlotEndRec <= nEnd Then
                'Plot at nplotendrec
                nSignalRec = .nPlotEndRec
            ElseIf .nRec > nEnd Then
                'Plot at nend
                nSignalRec = .nRec
            Else
                nSignalRec = nEnd
            End If

            'no ending marker if the last bar on the chart matches
            If nSignalRec <> oData.oDP.NumRec - 1 OrElse nSignalRec = oData.nRec Then
                ' The vertical marker spans the bar's low to high; the ARGB setting is converted
                ' to an OLE color for the plot call.
                oSystemPlot.PlotPriceVerticalMarker(nSignalRec, oData.oDP.High(nSignalRec), oData.oDP.Low(nSignalRec), ColorTranslator.ToOle(Color.FromArgb(nOrderColor)), enuLineStyle.enuLineStyleSolid, 1)
            End If

            ' Only condition types 1 and 3 carry stops drawn here; other conditions, and those
            ' with no Stop, are passed over.
            For Each oCondition In .oCurrentStep.Conditions
                If oCondition.ConditionType = 1 OrElse oCondition.ConditionType = 3 Then
                    If oCondition.Stop Is Nothing Then Continue For
                    ' A stop is drawn only when the plot end lies at or after the entry bar, so
                    ' the entry-to-exit span it covers is never reversed.
                    If ((nEnd >= 0) And (oData.nPlotEndRec >= nEnd)) Then

                        ' A position-based stop gets the entry value and the positions array with
                        ' its entry signal, so it can work from the positions, not from a single
                        ' price.
                        If oCondition.Stop.PositionBased = True Then
                            'position based stop
                            oSignals.AddSignal(eSignal, oData.fEntryValue, nEnd, oData.aoPositions)
                            oSignals.AddSignal(enuSignals.enuSignalsExit, oData.nPlotEndRec)
                        Else
                            'price based stop
                            Dim fEntryPrice As Single

                            'Use the entry price or pos. estimate what it would have been based on pos. data
                            If .colPositions.ContainsKey(oData.nUnderlyerLegID) Then
                                ' When the start and end records match, the latest order price on
                                ' the underlying leg is the entry; otherwise the order before it
                                ' is used. If the leg has no position, no price is assigned here.
                                If oData.nStartRec = oData.nEndRec Then
                                    fEntryPrice = .colPositions(oData.nUnderlyerLegID).fLastOrderPrice
                                Else
                                    fEntryPrice = .colPositions(oData.nUnderlyerLegID).fPrevOrderPrice
                                End If

                            End If

                            oSignals.AddSignal(eSignal, fEntryPrice, nEnd)
                            oSignals.AddSignal(enuSignals.enuSignalsExit, oData.nPlotEndRec)
                        End If

                        'plot
                        oCondition.Plot(oData.oDP, oSignals, goIndiLib, oSystemPlot, oDisplaySettings, oData.anLongScore, oData.anShortScore)
                        ' Clears the buffer so the next condition's plot does not include this
                        ' condition's signals.
                        oSignals.Reset()
                    End If
                End If


            Next
        End With
    End Sub

    ''' <summary>
    ''' Stores the color, width and style for line number nNumLines (1-based) at index nNumLines-1,
    ''' so it expects the count to already include the new line. The arrays are ByRef and may be
    ''' replaced by larger ones. A count of 0 stores nothing.
    ''' </summary>
    Private Sub AddFulcrumDiplayLine( _
    ByVal nNumLines As Integer, _
    ByVal atFulcrumInfo As CPlottableBase.TypeFulcrumPlotInfo, _
    ByRef anLineColor() As Integer, _
    ByRef anLineWidth() As Short, _
    ByRef anLineStyle() As enuLineStyle)

        Dim nMax As Integer

        If nNumLines = 0 Then Exit Sub
        If Not anLineColor Is Nothing Then nMax = anLineColor.Length
        ' Grows capacity by 16 when the next count would not fit, so one slot is always spare. On
        ' the first call nNumLines=1 with no arrays gives 2>0, which sizes them 0..15. At
        ' nNumLines=16, 17>16 grows them to 0..31.
        If nNumLines + 1 > nMax Then
            'Add some new info slots
            nMax = nMax + 16
            ReDim Preserve anLineColor(nMax - 1)
            ReDim Preserve anLineWidth(nMax - 1)
            ReDim Preserve anLineStyle(nMax - 1)
        End If

        anLineColor(nNumLines - 1) = atFulcrumInfo.nColor
        anLineWidth(nNumLines - 1) = atFulcrumInfo.nWidth
        anLineStyle(nNumLines - 1) = atFulcrumInfo.nStyle

    End Sub


    ''' <summary>
    ''' Draws the fulcrum position, trade cushion and fulcrum zone lines for each order that exits
    ''' inside the visible window [nStartRec, nStartRec+nNumRec-1]. Every line is collected first
    ''' and then drawn in a single multi-line plot over the whole record range.
    ''' </summary>
    Private Sub PlotFulcrums( _
    ByVal sUniqueID As String, _
    ByVal sStrategyName As String, _
    ByVal oDP As CNSDPBase, _
    ByVal nStartRec As Integer, _
    ByVal nNumRec As Integer, _
    ByVal oPlot As CSystemPlotExBase, _
    ByVal bFulcrum As Boolean, _
    ByVal oFulcrum As IFulcrum, _
    ByVal oFulcrumMgr As IFulcrumManager, _
    ByVal nEntryType As ITradePlan.enuEntryType, _
    ByVal aoOrders() As COrderStrategy, _
    ByVal oDisplaySettings As INSDisplaySettings)

        Dim fHighs() As Single
        Dim fLows() As Single
        Dim foHighPoints()() As Single
        Dim foLowPoints()() As Single
        Dim anLineColor() As Integer
        Dim atLineStyle() As enuLineStyle
        Dim anLineWidth() As Short
        Dim anPointCounts() As Integer
        Dim anPointColors() As Short
        Dim atFulcrumInfo() As CPlottableBase.TypeFulcrumPlotInfo
        Dim bHasLongFulcrumEntry As Boolean
        Dim bHasShortFulcrumEntry As Boolean
        Dim oOrder As COrderStrategy
        Dim nNumLines As Integer
        Dim bUseHigh As Boolean
        Dim bUseLow As Boolean

        'Set up the display emphasis of the fulcrum
        'display against the underlying prices

        If bFulcrum = True Then
            ' The calculation's result replaces bFulcrum, so a failed calculation ends the method
            ' at the next check. The call also fills the high and low arrays and the long and
            ' short entry flags.
            bFulcrum = CalculateFulcrumPosition(sStrategyName, sUniqueID, oDP, fHighs, fLows, bHasLongFulcrumEntry, bHasShortFulcrumEntry)
        End If

        If bFulcrum = False Then Exit Sub

        ' The four entries give the display-settings section names ("Fulcrum_" plus the name) and
        ' the style slots used below. Index 2 serves both cushion lines and index 3 serves both
        ' zone lines.
        Const nNumLineDefs As Integer = 4

        ReDim atFulcrumInfo(nNumLineDefs - 1)
        With atFulcrumInfo(0)
            .sName = "Long Position"
        End With
        With atFulcrumInfo(1)
            .sName = "Short Position"
        End With
        With atFulcrumInfo(2)
            .sName = "Trade Cushion"
        End With
        With atFulcrumInfo(3)
            .sName = "Fulcrum Zone"
        End With

        Dim nIndex As Integer
        Dim nCurrentStyle As enuLineStyle
        'Set the color/width/style info
        For nIndex = 0 To atFulcrumInfo.Length - 1

            atFulcrumInfo(nIndex).nColor = oDisplaySettings.LineColor("Fulcrum_" & atFulcrumInfo(nIndex).sName, "Color", ColorTranslator.ToWin32(Color.Black))
            atFulcrumInfo(nIndex).nWidth = oDisplaySettings.LineWidth("Fulcrum_" & atFulcrumInfo(nIndex).sName, "Width", 1)

            ' The two position lines default to solid and the cushion and zone lines default to
            ' dashed; a stored setting overrides either default.
            If nIndex <= 1 Then
                nCurrentStyle = (enuLineStyle.enuLineStyleSolid)
            Else
                nCurrentStyle = (enuLineStyle.enuLineStyleDash)
            End If
            atFulcrumInfo(nIndex).nStyle = oDisplaySettings.LineStyle("Fulcrum_" & atFulcrumInfo(nIndex).sName, "Style", nCurrentStyle)
        Next

        Dim fFulcrumLongPrice As Single
        Dim fFulcrumShortPrice As Single
        Dim nPosition As Integer
        Dim nCurLine As Integer = 0

        For Each oOrder In aoOrders
            With oOrder
                ' For example, nStartRec=100 and nNumRec=50 keep only orders whose exit record is
                ' between 100 and 149.
                If .nExitRec < nStartRec Then Continue For
                If .nExitRec > nStartRec + nNumRec - 1 Then Continue For

                nPosition = .nFulcrumRec

                ' A fulcrum record of 0 or below means no fulcrum was set for this order, so
                ' nothing is drawn.
                If bFulcrum = True And nPosition > 0 Then

                    'The order was filled, so deal with the it
                    'COrderStrategy is considered filled when it is
                    'no longer "pending".
                    If bHasLongFulcrumEntry = True Then
                        fFulcrumLongPrice = fHighs(nPosition)
                    End If
                    If bHasShortFulcrumEntry = True Then
                        fFulcrumShortPrice = fLows(nPosition)
                    End If
                    'FindPriceRange easily, then plot
                    oFulcrumMgr.EstablishFulcrumLevels(oDP, nPosition, fFulcrumLongPrice, fFulcrumShortPrice, oFulcrum)

                    ' The high side is dropped when there is no long fulcrum entry, when the plan
                    ' takes shorts only, or when the fulcrum respects signal direction and the
                    ' order is short. IIf evaluates both branches, which is harmless here because
                    ' both are plain comparisons.
                    If bHasLongFulcrumEntry = False OrElse nEntryType = ITradePlan.enuEntryType.enuShorts OrElse CBool(IIf(oFulcrum.RespectSignalDirection = True, .bLong = True, True)) = False Then
                        bUseHigh = False
                    Else
                        bUseHigh = True
                    End If

                    ' Mirror of the high-side rule: the low side needs a short fulcrum entry, must
                    ' not be limited to longs, and must be short when direction is respected.
                    If bHasShortFulcrumEntry = False OrElse nEntryType = ITradePlan.enuEntryType.enuLongs OrElse CBool(IIf(oFulcrum.RespectSignalDirection = True, .bLong = False, True)) = False Then
                        bUseLow = False
                    Else
                        bUseLow = True
                    End If

                    If bUseHigh = True Then
                        ' Each line is horizontal, running from the fulcrum bar to the order's
                        ' fulcrum end record at one price. The current line count serves as its
                        ' index and its point color.
                        PlotLine(nPosition, fFulcrumLongPrice, .nFulcrumEndRec, fFulcrumLongPrice, CShort(nCurLine), foHighPoints, foLowPoints, anPointCounts, anPointColors, nCurLine)
                        AddFulcrumDiplayLine(nCurLine, atFulcrumInfo(0), anLineColor, anLineWidth, atLineStyle)
                    End If

                    If bUseLow = True Then
                        PlotLine(nPosition, fFulcrumShortPrice, .nFulcrumEndRec, fFulcrumShortPrice, CShort(nCurLine), foHighPoints, foLowPoints, anPointCounts, anPointColors, nCurLine)
                        AddFulcrumDiplayLine(nCurLine, atFulcrumInfo(1), anLineColor, anLineWidth, atLineStyle)
                    End If
                    'Plot trading cushion
                    If oFulcrum.TradingCushionActive = True Then
                        If bUseHigh = True Then
                            PlotLine(nPosition, oFulcrum.TradingUpperCushionLevel, .nFulcrumEndRec, oFulcrum.TradingUpperCushionLevel, CShort(nCurLine), foHighPoints, foLowPoints, anPointCounts, anPointColors, nCurLine)
                            AddFulcrumDiplayLine(nCurLine, atFulcrumInfo(2), anLineColor, anLineWidth, atLineStyle)
                        End If
                        If bUseLow = True Then
                            PlotLine(nPosition, oFulcrum.TradingLowerCushionLevel, .nFulcrumEndRec, oFulcrum.TradingLowerCushionLevel, CShort(nCurLine), foHighPoints, foLowPoints, anPointCounts, anPointColors, nCurLine)
                            AddFulcrumDiplayLine(nCurLine, atFulcrumInfo(2), anLineColor, anLineWidth, atLineStyle)
                        End If
                    End If
                    'Plot entry zone
                    If oFulcrum.FulcrumCushionActive = True Then
                        If bUseHigh = True Then
                            PlotLine(nPosition, oFulcrum.FulcrumUpperCushionLevel, .nFulcrumEndRec, oFulcrum.FulcrumUpperCushionLevel, CShort(nCurLine), foHighPoints, foLowPoints, anPointCounts, anPointColors, nCurLine)
                            AddFulcrumDiplayLine(nCurLine, atFulcrumInfo(3), anLineColor, anLineWidth, atLineStyle)
                        End If
                        If bUseLow = True Then
                            PlotLine(nPosition, oFulcrum.FulcrumLowerCushionLevel, .nFulcrumEndRec, oFulcrum.FulcrumLowerCushionLevel, CShort(nCurLine), foHighPoints, foLowPoints, anPointCounts, anPointColors, nCurLine)
                            AddFulcrumDiplayLine(nCurLine, atFulcrumInfo(3), anLineColor, anLineWidth, atLineStyle)
                        End If
                    End If

                End If
            End With
        Next

        ' nCurLine is the total number of lines collected across all orders, and the style arrays
        ' hold one entry per line in the same order.
        PlotPriceMultiLine(oPlot, 0, oDP.NumRec - 1, foHighPoints, foLowPoints, anPointCounts, anPointColors, nCurLine, anLineColor, atLineStyle, anLineWidth)

    End Sub

    '''''''''''''''''''''''''''''''''''''''''''''''
    '   CreateOptionContractInOrder
    '
    '   Purpose:  Create the option contract needed
    '             for the given order at the given record
    '
    '''''''''''''''''''''''''''''''''''''''''''''''
    Public Shared Function CreateOptionContractInOrder( _
      ByVal oOrder As ITradePlanOrder, _
      ByVal oDp As CNSDPBase, _
      ByVal nRec As Integer _
      ) As IOptionContract
        ' Receives the native exception details from the filter so they can be added to the logged
        ' stack trace.
        Dim sERNumber As String = String.Empty

        Try

            With oOrder
                ' Only call and spread orders get a contract; for any other order class the
                ' function returns Nothing.
                If .OrderClass = IOrder.enuOrderClass.enuCall OrElse .OrderClass = IOrder.enuOrderClass.enuSpread Then
                    'Create an option contract if needed
                    CreateOptionContractInOrder = oDp.OptionData.GetContractsByInTheMoney(.OptionOffsetAmount, .OptionITM, .OptionOffset, .OptionRoll, .OptionExpiration, _
                                                                                        CBool(IIf(.OrderClass = IOrder.enuOrderClass.enuSpread, True, False)), _
                                                                                        oDp.Close(nRec), oDp.Date(nRec), oDp.Symbol, False, False)
                End If
            End With

        Catch oError As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sERNumber)
            'Log error
            LogError(oError, Err.Number, Err.Description, oError.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERNumber, False)
        End Try


    End Function


    ''' <summary>
    ''' Allows an entry only when the order's side fits the plan's entry type, and only when the
    ''' signal does not have an exit-prep bit set without the exit bit.
    ''' </summary>
    Private Function IsValidEntry(ByVal bLong As Boolean, ByVal nCurrentSig As Integer, ByVal nEntryType As ITradePlan.enuEntryType) As Boolean
        Const EXIT_PREP_SIGNALS As Integer = &H30000
        Const EXIT_SIGNAL As Integer = &H100000

        IsValidEntry = (bLong = True AndAlso (nEntryType = ITradePlan.enuEntryType.enuBoth _
                            Or nEntryType = ITradePlan.enuEntryType.enuLongs)) _
                        Or (bLong = False AndAlso (nEntryType = ITradePlan.enuEntryType.enuBoth _
                            Or nEntryType = ITradePlan.enuEntryType.enuShorts))
        ' For example, a signal of &H10000 has a prep bit and no exit bit, so the entry is
        ' rejected. &H110000 also has the exit bit, so the side check alone decides.
        If (nCurrentSig And EXIT_PREP_SIGNALS) <> 0 AndAlso (nCurrentSig And EXIT_SIGNAL) = 0 Then
            IsValidEntry = False
        End If

    End Function

    ''' <summary>
    ''' Returns the largest single entry order quantity across all steps, or 1 for stock and futures
    ''' templates. It returns 0 when the plan has no entry orders.
    ''' </summary>
    Private Function LargestExposure(ByVal oPlan As ITradePlan) As Single
        Dim fExposure As Single
        Dim fMaxExposure As Single
        Dim oCondition As ITradeCondition
        Dim oStep As ITradeStep
        Dim oOrder As ITradePlanOrder


        If oPlan.TemplateTarget = ITradePlanTemplate.enuTemplateTarget.enuStocksFutures Then
            Return 1
        End If

        'find the maximum order quantity
        For Each oStep In oPlan.Steps
            For Each oCondition In oStep.Conditions
                If oCondition.ConditionType = 2 Or oCondition.ConditionType = 3 Then
                    'entry
                    For Each oOrder In oCondition.Orders
                        ' For example, InitialQuantity=10 with order percents of 50 and 120 gives
                        ' 5 and 12, so 12 is returned.
                        fExposure = oPlan.InitialQuantity * (oOrder.QuantityPercent / 100.0!)

                        If fExposure > fMaxExposure Then fMaxExposure = fExposure
                    Next
                End If
            Next
        Next

        Return fMaxExposure

    End Function

    ''''''''''''''''''''''''''''''''''''''''''''''''
    '   Purpose:  Create a Trade Plan Order object
    '             and append it to the list of orders
    '             for the current strategy order
    '
    '   Inputs:   oOrder - the current order strategy
    '             oPosition - the current position
    '             oCurrentCondition - the current condition
    '             fQuantity - the quantity of the trade
    '             dStopPrice - the stop price of the order
    '             dLimitPrice - the limit price of the order
    '             fFillPrice - the actual fill price
    '             nRecord - the record of the trade
    '             dDate - the date of the trade
    '             nTBO - True by open flag
    '             nCurrentStep - the index number of the
    '                            current step
    '             nLegID - the ID of the leg on which the
    '                      order is being placed
    '             sCondition - the condition being used
    '             tCommissions - commissions on the trade
    '             bEntry - True if the order is an entry
    '             fUnderlyerPrice - the underlying price
    '             nNumPlanOrders - the number of plan orders
    '
    '   Returns:  Nothing
    '
    '''''''''''''''''''''''''''''''''''''''''''''''''
    Private Sub AppendOrder( _
      ByVal oOrder As COrderStrategy, _
      ByVal oPosition As CTradePlanPosition, _
      ByVal oCurrentCondition As ITradeCondition, _
      ByVal fQuantity As Single, _
      ByVal dStopPrice As Double, _
      ByVal dLimitPrice As Double, _
      ByVal fFillPrice As Single, _
      ByVal nRecord As Integer, _
      ByVal dDate As Date, _
      ByVal nTBO As Integer, _
      ByVal nCurrentStep As Integer, _
      ByVal nLegID As Integer, _
      ByVal sCondition As String, _
      ByVal tCommissions As TypeTradeCommissions, _
      ByVal bEntry As Boolean, _
      ByVal fUnderlyerPrice As Single, _
      ByRef nNumPlanOrders As Integer)

        'Redim Preserve if necessary
        If oOrder.aoOrderTradePlan.Length >= nNumPlanOrders Then
            ' When resized, the upper bound becomes twice the count, e.g. a count of 3 gives slots
            ' 0..6, so slot nNumPlanOrders exists for the write below.
            ReDim Preserve oOrder.aoOrderTradePlan(nNumPlanOrders * 2)
        End If

        'Update the profit object's exchange rate.
        oPosition.oProfitData.SetExchangeRate(nRecord, fFillPrice)

        'Log the order
        oOrder.aoOrderTradePlan(nNumPlanOrders) = New COrderTradePlan()

        With oOrder.aoOrderTradePlan(nNumPlanOrders)
            .sSymbol = oPosition.sSymbol
            .sCountry = oPosition.sCountry
            .sExchange = oPosition.sExchange
            .nSymbolType = oPosition.nSymbolType
            .fQuantity = fQuantity
            .dDate = dDate

            ' A missing condition, or a leg ID past the condition's orders, records order type and
            ' event 0 instead of indexing out of range.
            If oCurrentCondition Is Nothing OrElse nLegID >= oCurrentCondition.Orders().Count Then
                .nOrderType = 0
                .nOrderEvent = 0
            Else
                .nOrderType = oCurrentCondition.Orders()(nLegID).OrderType()
                .nOrderEvent = oCurrentCondition.Orders()(nLegID).OrderEvent
            End If

            .nTBO = nTBO
            .fPrice = fFillPrice
            .dStopPrice = dStopPrice
            .dLimitPrice = dLimitPrice
            .fUnderlyerPrice = fUnderlyerPrice
            .sCondition = sCondition
            .fCommissions = CalcTradePlanCommissions(tCommissions, oPosition.oProfitData, fFillPrice, fQuantity, bEntry)
            .fExchangeRate = CSng(oPosition.oProfitData.ExchangeRate)
            .dMargin = oPosition.oProfitData.Margin
            .dPriceFactor = oPosition.oProfitData.PriceFactor
            .nStep = CShort(nCurrentStep)
            .nLegID = CShort(nLegID)
            ' The record is marked as the main symbol only when the position has no secondary
            ' symbol; otherwise it keeps a clone of that symbol.
            .bMainSymbol = (oPosition.oSymbolX Is Nothing)
            If Not oPosition.oSymbolX Is Nothing Then .oTradeOnSymbolX = oPosition.oSymbolX.Clone()
        End With
        ' The caller's counter advances by one, so the next call writes to the following slot.
        nNumPlanOrders = nNumPlanOrders + 1

    End Sub


    ''' <summary>
    ''' Returns the first order whose entry record matches, so when several orders share one entry
    ''' record the earliest in the array wins. It returns Nothing for a missing array or no match.
    ''' </summary>
    Private Function FindOrder(ByVal aoOrders() As COrderStrategy, ByVal nEntryRec As Integer) As COrderStrategy
        Dim oOrder As COrderStrategy

        If aoOrders Is Nothing Then Return Nothing

        For Each oOrder In aoOrders
            If oOrder.nEntryRec = nEntryRec Then
                Return oOrder
            End If
        Next

        Return Nothing


    End Function


    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '''
    '''   PURPOSE: Run through all the stops in the CPS and switch
    '''            any that are VBA to a VBA stop
    '''
    '''            Because vba script can change between different
    '''            strategy versions, the parameter list could be
    '''            different between versions for the same named
    '''            script stop.
    '''
    '''            This method goes through and "fixes up" all the
    '''            potential saved/changed VBA stops since we no
    '''            longer directly save thier parameters in the CPS.
    '''            Past versions may have had parameters with
    '''            different names than what currently is in the
    '''            .vbs file (due to alterations over time)
    '''            This routine, copies old values to new names
    '''            since they (hopefully) serve the same purpose
    '''
    Friend Sub PrepareVBAStops(ByVal oTradePlan As ITradePlan)
        Dim oCondition As ITradeCondition
        Dim oStep As ITradeStep
        Dim nCurrentParam As Integer

        'go thru all the conditions on all the steps and
        'check for vba stops in the .stop member and then
        'fix up the param values in the stop
        If oTradePlan IsNot Nothing Then
            For Each oStep In oTradePlan.Steps
                For Each oCondition In oStep.Conditions
                    If oCondition.ConditionType = ITradeCondition.enuConditionType.enuVirtual OrElse oCondition.ConditionType = ITradeCondition.enuConditionType.enuBoth Then
                        'exit condition
                        If oCondition.Stop IsNot Nothing AndAlso TypeOf oCondition.Stop Is CVBAStop AndAlso oCondition.Stop.Compiled Then
                            Dim oVBA As CVBAStop

                            oVBA = CType(oCondition.Stop, CVBAStop)

                            'Are we interrogating the right parameters (the names should be the same)?
                            If oVBA.NumParameters = oCondition.StopInfo.nNumParams Then

                                'go through all parameters of the condition
                                For nCurrentParam = 0 To oCondition.StopInfo.nNumParams - 1
                                    'find the matching param in the stop and assign it the value from the condition
                                    If StrComp(oCondition.StopInfo.asParamNames(nCurrentParam), oVBA.ParameterName(nCurrentParam), vbTextCompare) = 0 Then
                                        oVBA.ParameterValue(nCurrentParam) = oCondition.StopInfo.afParamValues(nCurrentParam)
                                    End If
                                Next

                            End If

                            'update general entry 'constant' variables from the stop info
                            oCondition.Stop.EntryCalcOption = oCondition.StopInfo.nEntryCalcOption
                            oCondition.Stop.UseClosePrice = oCondition.StopInfo.bUseClosePrice
                            oCondition.Stop.Unit = oCondition.StopInfo.nUnit

                        End If
                    End If
                Next
            Next
        End If
    End Sub

    ' Creates the trade plan table in the data store
    ' if it doesn't already exist
    Friend Function CreateTradePlanTable(ByVal sUniqueID As String, ByVal oConn As CADOConnection) As Boolean

        If oConn.TableExists(sUniqueID & "_Data") = False Then
            Dim sSQL As String

            If oConn.TableExists(sUniqueID & "_Data") Then
                sSQL = "Drop Table [" & sUniqueID & "_Data]"
                oConn.ExecuteNonQuery(sSQL)
            End If

            sSQL = "CREATE TABLE [" & sUniqueID & "_Data] " & _
                    "([TemplateBase]  TEXT(255) NOT NULL, " & _
                    " [TradePlanData] IMAGE, " & _
                    "Primary Key ([TemplateBase]))"
            oConn.ExecuteNonQuery(sSQL)

            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Replaces whatever template the table holds with this one: all rows are deleted before the
    ''' insert. If serialization gives no bytes or the template has no name, the table is left empty
    ''' and the next load falls back to the default template.
    ''' </summary>
    Friend Sub SaveTemplateData(ByVal oConn As CADOConnection, ByVal oTemplate As ITradePlanTemplate, ByVal sUniqueID As String)
        Dim sSQL As String
        Dim oCmd As OleDbCommand
        Dim anTradePlanData() As Byte

        ClearPlans(oConn, sUniqueID)

        TemplateToBinary(oTemplate, anTradePlanData)

        If Not anTradePlanData Is Nothing AndAlso Not oTemplate.TemplateName Is Nothing Then

            sSQL = "Insert Into [" & sUniqueID & "_Data] ([TemplateBase], [TradePlanData]) " & _
                                                   "Values(@TemplateBase, @TradePlanData)"

            oCmd = New OleDbCommand(sSQL, oConn.Connection)

            ' The parameters are added in the same order as their placeholders in the SQL, which
            ' OleDb commands rely on because they bind parameters by position.
            oCmd.Parameters.Add("@TemplateBase", OleDb.OleDbType.WChar, 255, "TemplateBase")
            oCmd.Parameters.Add("@TradePlanData", OleDb.OleDbType.Binary, anTradePlanData.Length, "TradePlanData")

            oCmd.Parameters("@TemplateBase").Value = oTemplate.TemplateName

            oCmd.Parameters("@TradePlanData").Value = anTradePlanData

            ' The insert runs in its own transaction on the connection and is committed right
            ' after it executes.
            oCmd.Transaction = oConn.Connection.BeginTransaction()
            oCmd.ExecuteNonQuery()

            oCmd.Transaction.Commit()


            oCmd.Dispose()
        End If
    End Sub

    ''''''''''''''''''''''''''''''''''''''''''''''''
    '   TemplateValid
    '       Handle the referenced template article
    '       becoming valid - need to make a copy of it.
    '''''''''''''''''''''''''''''''''''''''''''''''
    Friend Sub TemplateValid(ByVal oBaseTemplate As ITradePlanTemplate)
        Dim sErrorText As String
        Dim eErrorCode As ITradePlan.enuValidationError

        moTemplate = moTradePlanMgr.CloneTemplate(oBaseTemplate)
        mbTemplateValid = oBaseTemplate IsNot Nothing AndAlso oBaseTemplate.ValidateForStrategies(eErrorCode, sErrorText)
    End Sub


#Region "Saving/Opening"

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '   Name:    LoadTemplateData
    '
    '   Inputs:  oTradePlanMgr - the trade plan mgr used
    '                            to load up the template
    '            sStrategyDisplayName - the strategy display name
    '            sUniqueID - the strategy GUID
    '            oConn - the strategy ADO connection
    '
    '   Returns: An ITradePlanTemplate
    '
    '   Purpose: Builds the trade plan template from
    '            the given connection
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Friend Function LoadTemplateData(ByVal oTradePlanMgr As ITradePlanManager, ByVal sStrategyDisplayName As String, ByVal sUniqueID As String, ByVal oConn As CADOConnection) As ITradePlanTemplate
        Dim bCreateTable As Boolean
        Dim anTradePlanData() As Byte
        Dim sTemplateName As String
        Dim sCompilerError As String

        bCreateTable = CreateTradePlanTable(sUniqueID, oConn)

        ValidateTradePlanTables(sUniqueID, oConn)

        'load from the new table first
        LoadTradePlanData(sUniqueID, oConn, Nothing, anTradePlanData)

        'build the template from the data
        Dim oTradePlanTemplate As ITradePlanTemplate = TemplateFromBinary(sUniqueID, oTradePlanMgr, sStrategyDisplayName, anTradePlanData)

        If oTradePlanTemplate Is Nothing Then
            'no plan template table in db, read the default from brokerage.otd

            Dim oIni As New CIni(AppPath & "\Brokerage\Brokerage.otd", "INI")

            ' The manager's DefaultTemplate is the fallback name when the file has no DefaultPlan
            ' entry.
            sTemplateName = oIni.LoadData(BLOCK_NAME, "DefaultPlan", goTradePlanManager.DefaultTemplate)
            oIni.Dispose()

            oTradePlanTemplate = oTradePlanMgr.TradePlanTemplate(sTemplateName)

            If oTradePlanTemplate Is Nothing Then
                MsgBox(TL("Default trade plan template - %1 - not found.", sTemplateName), MsgBoxStyle.Exclamation, TL("Missing Default Trade Plan Template"))
            ElseIf CompileTemplate(sStrategyDisplayName, sUniqueID, oTradePlanTemplate, sCompilerError) = False Then
                MsgBox(TL("A compiler error was encountered with your VBA Script: '%1'", sCompilerError), MsgBoxStyle.Exclamation, TL("VBA Compiler Error"))
            End If
        End If

        Return oTradePlanTemplate
    End Function

    ''''''''''''''''''''''''''''''''''''''''''''''''''
    '   Name:    TemplateFromBinary
    '
    '   Inputs:  sUniqueID - the strategy GUID
    '            oTradePlanMgr - the trade plan mgr
    '            sStrategyDisplayName - the strategy name
    '            anTradePlanData - a byte array to load
    '                              the template from
    '
    '   Returns: An ITradePlanTemplate
    '
    '   Purpose: Loads the template from the given byte
    '            array
    ''''''''''''''''''''''''''''''''''''''''''''''''''''
    Friend Function TemplateFromBinary(ByVal sUniqueID As String, ByVal oTradePlanMgr As ITradePlanManager, ByVal sStrategyDisplayName As String, ByVal anTradePlanData() As Byte) As ITradePlanTemplate
        Dim oReader As BinaryReader
        Dim oStream As MemoryStream
        Dim oTradePlanTemplate As ITradePlanTemplate = Nothing
        Dim sCompilerError As String

        If Not anTradePlanData Is Nothing AndAlso anTradePlanData.Length > 0 Then
            oStream = New MemoryStream(anTradePlanData)
            oReader = New BinaryReader(oStream)

            oTradePlanTemplate = oTradePlanMgr.TemplateFromBinary(oReader)

            oReader.Close()

            If CompileTemplate(sStrategyDisplayName, sUniqueID, oTradePlanTemplate, sCompilerError) = False Then
                MsgBox(TL("A compiler error was encountered with your VBA Script: '%1'", sCompilerError), MsgBoxStyle.Information, TL("VBA Compiler Error"))
            End If
        End If

        Return oTradePlanTemplate
    End Function

    Friend Sub TemplateToBinary(ByVal oTemplate As ITradePlanTemplate, ByRef anTradePlanData() As Byte)
        Dim oStream As MemoryStream
        Dim oWriter As BinaryWriter

        If oTemplate Is Nothing Then
            anTradePlanData = Nothing
        Else
            oStream = New MemoryStream

            oWriter = New BinaryWriter(oStream)

            oTemplate.ToBinary(oWriter)

            ' The array is one byte longer than the data written: 100 bytes written gives 101
            ' slots, with index 100 left as zero. GetBuffer can be larger than the data, so only
            ' Length bytes are copied.
            ReDim anTradePlanData(CInt(oStream.Length))
            Array.Copy(oStream.GetBuffer(), anTradePlanData, oStream.Length)

            ' The copy has to happen before this Close, since closing the writer also closes the
            ' stream it wraps.
            oWriter.Close()
        End If

    End Sub

#End Region

#End Region

#Region "Private"

    ''' <summary>
    ''' Reads only the first row and gathers its blob in 1024-byte chunks. anTradePlanData stays
    ''' Nothing when the table is empty or the blob is null, which makes TemplateFromBinary return
    ''' Nothing. sTemplateBase is set only when blob data is present.
    ''' </summary>
    Private Sub LoadTradePlanData(ByVal sUniqueID As String, ByVal oConn As CADOConnection, ByRef sTemplateBase As String, ByRef anTradePlanData() As Byte)
        Dim oDatareader As OleDbDataReader
        Dim abOneRec() As Byte
        Dim nRet As Integer
        Dim nIndex As Integer
        Dim nTotal As Integer
        Dim sSQL As String

        anTradePlanData = Nothing

        sSQL = "Select [TradePlanData], [TemplateBase] " & _
                "From [" & sUniqueID & "_Data]"

        oDatareader = oConn.GetDataReaderEx(sSQL)
        If oDatareader.HasRows = True Then
            'Set allocated varibles for BLOBs
            oDatareader.Read()
            If Convert.IsDBNull(oDatareader.Item("TradePlanData")) = False Then
                'Get the data
                ReDim abOneRec(1024)
                ' Ordinal 0 is TradePlanData because it is listed first in the SELECT. nTotal is
                ' the offset in the source field, and nIndex stays 0.
                nRet = CInt(oDatareader.GetBytes(0, CLng(nTotal), abOneRec, nIndex, 1024))
                nTotal += nRet
                While nRet > 0
                    'Redim pad
                    ReDim Preserve anTradePlanData(nTotal)
                    Array.Copy(abOneRec, 0, anTradePlanData, nTotal - nRet, nRet)
                    ReDim abOneRec(1024)
                    nRet = CInt(oDatareader.GetBytes(0, CLng(nTotal), abOneRec, 0, 1024))
                    nTotal += nRet
                End While
                sTemplateBase = CStr(oDatareader.Item("TemplateBase"))
            End If
        End If

        oDatareader.Close()

    End Sub

    ''' <summary>
    ''' Raises an error unless the table has both expected columns, TemplateBase as the primary key
    ''' and exactly two fields. And rather than AndAlso means every check runs even after one fails.
    ''' </summary>
    Private Sub ValidateTradePlanTables(ByVal sUniqueID As String, ByVal oConn As CADOConnection)
        Dim bIsOK As Boolean

        bIsOK = oConn.FieldTypeCheck(sUniqueID & "_Data", "TemplateBase", OleDb.OleDbType.WChar, 255, True, False, Nothing) And _
                oConn.FieldTypeCheck(sUniqueID & "_Data", "TradePlanData", OleDb.OleDbType.Binary, 0, False, False, Nothing)

        bIsOK = bIsOK And oConn.PrimaryKeyCheck(sUniqueID & "_Data", New String() {"TemplateBase"})

        bIsOK = bIsOK And oConn.NumFieldCheck(sUniqueID & "_Data", 2)

        If bIsOK = False Then
            Err.Raise(-1, "CBlockTradePlans.ValidateTables", "The strategy database has an incorrect schema, and cannot be loaded!")
        End If
    End Sub

    ''' <summary>
    ''' Removes every row, so a following insert leaves exactly one template in the table.
    ''' </summary>
    Private Sub ClearPlans(ByVal oConn As CADOConnection, ByVal sUniqueID As String)
        Dim sSQL As String

        sSQL = "Delete FROM [" & sUniqueID & "_Data]"
        oConn.ExecuteNonQuery(sSQL)
    End Sub

#End Region


End Class
