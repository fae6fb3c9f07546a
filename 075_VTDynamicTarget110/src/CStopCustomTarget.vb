Imports System.Runtime.InteropServices
Imports ZenveLor
''' <summary>
''' Profit-target exit. The target is the pivot level at the entry bar when it lies beyond the entry
''' price; otherwise the contingency level is used. The exit then moves to the first bar that
''' reaches the target.
''' </summary>
Public Class CStopCustomTarget
    Inherits ZenveLor.CStopBase

    Public Sub New()
        MyBase.New()
        InitializeDescription("Custom Target", "CustomTarget", "Profit target at a percentage of the pivot target; the contingency level when no pivot target lies beyond the entry.")
        InitializeParameters(6, New String() {"Pivot Sensitivity", "ATR Periods", "Pivot Count", "All Cycles", "Target Percentage", "Contingency Level"}, _
                             New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeBoolean, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat}, _
                             New Single() {2, 14, 3, 1, 100, 2})
        InitializeStop(False, True, enuPriceUnit.enuPriceUnitATR, True, True, False, INSStops.enuEntryCalcOptions.enuEntry, False)
        InitializeDisplaySettings(1, New String() {"Target"})
    End Sub

    ''' <summary>
    ''' Only ever narrows tExitInfo.nExitBar: the shown code assigns it only when a hit is found at
    ''' or before the value passed in.
    ''' </summary>
    Public Overrides Sub CalculateExit(ByVal bLong As Boolean, _
          ByVal oDP As ZenveLor.CNSDPBase, _
          ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
          ByVal lEntryRec As Integer, _
          ByVal fEntryValue As Single, _
          ByVal bCloseThruStop As Boolean, _
          ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short, _
          ByRef tExitInfo As ZenveLor.INSStops.TypeExitInfo)

        ' Common code used in all CalculateExit and Plot routines is set the 
        ' entry price input determined by mnEntryCalcOption which should ALWAYS
        ' be used to get entry price level.
        Dim sNativeInfo As String = String.Empty
        Try
            Dim afTargetArray() As Single 'long or short target

            ' If we have an invalid entry bar then exit
            If lEntryRec <= 0 Then
                Exit Sub
            ElseIf lEntryRec >= oDP.NumRec Then
                Exit Sub
            End If
   
            ' exit if invalid percentage
            If ParameterValue(1) <= 0 Then Exit Sub

            ' Set entry price  based on mnEntryCalcOption:
            Select Case mnEntryCalcOption
                Case INSStops.enuEntryCalcOptions.enuEntry
                    ' Do nothing because entry price was passed into this routine'
                Case INSStops.enuEntryCalcOptions.enuOpen
                    ' Entry trade price is Open of 1st Out Trd Bar'
                    ' Open higher/lower - buy/sell'
                    fEntryValue = oDP.Open(lEntryRec)
                Case INSStops.enuEntryCalcOptions.enuClose
                    ' Entry trade price is Close of  In Trd Sig Bar'
                    ' Setup date on Close and trade on Open'
                    fEntryValue = oDP.Close(lEntryRec - 1)
                Case INSStops.enuEntryCalcOptions.enuHighLow
                    ' Entry trade price is Hi/Lo on Sig Bar (Bar Before 1st Out Bar)'
                    ' breaking above/below In Trd Sig bar'
                    ' Use Sig based breakout'
                    If bLong Then
                        fEntryValue = oDP.High(lEntryRec - 1)
                    Else
                        fEntryValue = oDP.Low(lEntryRec - 1)
                    End If
            End Select

            tExitInfo.bActive = True

            ' Calculate levels:
            ' ---------------- 
            If CalculatePivotTarget(ParameterValue(0), ParameterValue(1), ParameterValue(2), ParameterValue(3) <> 0, _
                                    ParameterValue(4), oDP, Not bLong, _
                                    afTargetArray, Nothing) = False Then
                ' Returns when no target array could be built. The False/True argument above
                ' selects the long or short side, matching the two calls in Plot.
                Return
            End If


            Dim fProfitLevel As Single
            Dim bIsProfit As Boolean
            Dim lBar As Integer

            ' The target is read once at the entry bar and held for the whole trade; later values
            ' in the array are not consulted.
            fProfitLevel = afTargetArray(lEntryRec)
            ' A level of zero or less means there is no pivot target at that bar. The level must
            ' also lie on the profit side. For a long entry at 100, a level of 105 qualifies,
            ' while 98 falls back to the contingency level.
            bIsProfit = (fProfitLevel > 0) AndAlso ((bLong AndAlso fProfitLevel > fEntryValue) OrElse _
                                                    (Not bLong AndAlso fProfitLevel < fEntryValue))
            ' Set Current Profit Level'
            If bIsProfit Then
                ' Rounded to the instrument tick size so the hit test below compares against a
                ' tradable price.
                tExitInfo.fCurrentProfitLevel = CStopBase.RoundLevel(fProfitLevel, oDP.TickSize)
            Else
                ' * Take current contingency level *
                tExitInfo.fCurrentProfitLevel = GetContingencyLevel(lEntryRec, bLong, _
                       mnUnit, ParameterValue(5), fEntryValue, ParameterValue(1), False, oDP)
            End If

            ' Set NextProfit Level for Next Bar Open in DynGrp
            tExitInfo.fNextProfitLevel = tExitInfo.fCurrentProfitLevel

            ' Find Hit Bar
            If bLong Then
                ' See if provile level hit'
                If mbUseClosePrice Then
                    ' afTargetArray is reused for the hit prices; the target itself is already
                    ' saved in fCurrentProfitLevel.
                    afTargetArray = oDP.ArrClose()
                Else
                    afTargetArray = oDP.ArrHigh()
                End If
                ' Scans from the entry bar through the current exit bar inclusive. With no hit,
                ' the For loop leaves lBar at nExitBar + 1.
                For lBar = lEntryRec To tExitInfo.nExitBar
                    ' If bar range touches level then target has been hit'
                    If afTargetArray(lBar) >= tExitInfo.fCurrentProfitLevel Then
                        Exit For
                    End If
                Next lBar
                ' Only an earlier bar replaces the exit. With exit bar 40 and a high at or above
                ' the target on bar 32, the exit becomes bar 32 with a Target signal.
                If lBar <= tExitInfo.nExitBar Then
                    tExitInfo.nExitBar = lBar
                    tExitInfo.nSigExit = enuStops.enuStopProfitPivot
                End If
            Else
                If Me.UseClosePrice Then
                    afTargetArray = oDP.ArrClose()
                Else
                    ' On the short side a hit is a low, or close, at or below the target.
                    afTargetArray = oDP.ArrLow()
                End If
                For lBar = lEntryRec To tExitInfo.nExitBar
                    If afTargetArray(lBar) <= tExitInfo.fCurrentProfitLevel Then
                        Exit For
                    End If
                Next lBar
                If lBar <= tExitInfo.nExitBar Then
                    tExitInfo.nExitBar = lBar
                    tExitInfo.nSigExit = enuStops.enuStopProfitPivot
                End If
            End If

    Catch oExcept As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ' Only exceptions accepted by FilterNativeException are caught here; any other
            ' propagates to the caller.
            LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
    End Sub


    ''' <summary>
    ''' Draws one flat line per trade, from entry bar to exit bar, at the level CalculateExit would
    ''' use. Both side arrays are built once for all trades.
    ''' </summary>
    Public Overrides Sub Plot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, _
                                ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
                                ByVal oPlot As CSystemPlotBase, _
                                ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short)

        Dim sNativeInfo As String = String.Empty
        Try
            Dim afTargetArray() As Single, afTargetArrayShort() As Single
            Dim afHitArray() As Single, afHitArrayShort() As Single
            ' ** Don't change tese variables declare them as their data types and let routine default the value **
            ' used to call GetNextTrade():
            Dim lEntryRec As Integer, lExitRec As Integer, _
                    nSigEntry As Integer, _
                    nSigExit As Integer
            Dim fEntryValue As Single

            Dim bTradeFound As Boolean
            Dim bIsLong As Boolean
            Dim bIsProfit As Boolean
            Dim fProfitLevel As Single
            Dim fNextProfitLevel As Single

            ' Make sure we have some data to plot.
            If oDP.NumRec <= 0 Then Exit Sub

            'exit if invalid percentage
            If ParameterValue(1) <= 0 Then Exit Sub

            ' Calculate levels:
            ' ----------------'
            If CalculatePivotTarget(ParameterValue(0), ParameterValue(1), ParameterValue(2), ParameterValue(3) <> 0, _
                               ParameterValue(4), oDP, False, _
                                afTargetArray, Nothing) = False Then Return

            ' Short option
            If CalculatePivotTarget(ParameterValue(0), ParameterValue(1), ParameterValue(2), ParameterValue(3) <> 0, _
                                  ParameterValue(4), oDP, True, _
                                  afTargetArrayShort, Nothing) = False Then Return
            '
            ' Arrays that should be used to detect if intersection occured:
            If mbUseClosePrice Then
                afHitArray = oDP.ArrClose()
                afHitArrayShort = oDP.ArrClose()
            Else
                afHitArray = oDP.ArrHigh()
                afHitArrayShort = oDP.ArrLow()
            End If

            ' Loop over trades processing'
            ' For previously opened trade find next closed trade'
            ' lExitRec remains set to the last bar that trade was active in the market.'
            bTradeFound = oSignals.GetNextTrade(0, lEntryRec, lExitRec, nSigEntry, nSigExit, fEntryValue, bIsLong)
            ' A first trade at bar 0 is skipped. A zero entry bar after that means no trade was
            ' found. It also keeps lEntryRec - 1 from indexing bar -1.
            If bTradeFound And lEntryRec = 0 Then bTradeFound = oSignals.GetNextTrade(lExitRec, lEntryRec, lExitRec, nSigEntry, nSigExit, fEntryValue, bIsLong)
            If lEntryRec = 0 Then Exit Sub

            Do While bTradeFound
                ' Set entry price  based on mnEntryCalcOption:
                Select Case mnEntryCalcOption
                    Case INSStops.enuEntryCalcOptions.enuEntry
                        ' Do nothing because entry price was passed into this routine'
                    Case INSStops.enuEntryCalcOptions.enuOpen
                        ' Entry trade price is Open of 1st Out Trd Bar'
                        ' Open higher/lower - buy/sell'
                        fEntryValue = oDP.Open(lEntryRec)
                    Case INSStops.enuEntryCalcOptions.enuClose
                        ' Entry trade price is Close of  In Trd Sig Bar'
                        ' Setup date on Close and trade on Open'
                        fEntryValue = oDP.Close(lEntryRec - 1)
                    Case INSStops.enuEntryCalcOptions.enuHighLow
                        ' Entry trade price is Hi/Lo on Sig Bar (Bar Before 1st Out Bar)'
                        ' breaking above/below In Trd Sig bar'
                        ' Use Sig based breakout'
                        If bIsLong Then
                            fEntryValue = oDP.High(lEntryRec - 1)
                        Else
                            fEntryValue = oDP.Low(lEntryRec - 1)
                        End If
                End Select


                ' Check if we are in a "targeted spot"
                If bIsLong Then
                    ' Each trade reads the array for its own side. Unlike in CalculateExit, both
                    ' arrays are built up front because trades of either side can occur.
                    fProfitLevel = afTargetArray(lEntryRec)
                    ' Make sure level is valid and greater than entry value'
                    bIsProfit = (fProfitLevel > 0) AndAlso (fProfitLevel > fEntryValue)
                Else
                    fProfitLevel = afTargetArrayShort(lEntryRec)
                    ' Make sure level is valid... and less than entry value'
                    bIsProfit = (fProfitLevel > 0) AndAlso (fProfitLevel < fEntryValue)
                End If

                ' Set Current Profit Level'
                If bIsProfit Then
                    fNextProfitLevel = CStopBase.RoundLevel(fProfitLevel, oDP.TickSize)
                Else
                    ' * Take current contingency level *
                    fNextProfitLevel = GetContingencyLevel(lEntryRec, bIsLong, _
                           mnUnit, ParameterValue(5), fEntryValue, ParameterValue(1), False, oDP)
                End If

                ' The same level is used at both ends, so the target shows as constant over the
                ' trade.
                oPlot.PlotPriceLine(lEntryRec, fNextProfitLevel, lExitRec, _
                    fNextProfitLevel, Me.manLineColor(0), _
                     MyBase.LineStyle(0), MyBase.LineWidth(0))

                ' keep getting next trade out the door until no further trade is found
                bTradeFound = oSignals.GetNextTrade(lExitRec, lEntryRec, lExitRec, nSigEntry, nSigExit, fEntryValue, bIsLong)
            Loop
        Catch oExcept As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Overrides ReadOnly Property Summary() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Dim fProfitLevel As Single
                Dim strSummary As String = ""

                fProfitLevel = ParameterValue(4)
                strSummary = "Target stop with a profit level of " & _
                             Format(fProfitLevel, "") & _
                             " percent."

                Return strSummary
            Catch oExcept As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                ' If an exception is caught, the getter returns Nothing because no value is
                ' assigned on that path.
                LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property
End Class
