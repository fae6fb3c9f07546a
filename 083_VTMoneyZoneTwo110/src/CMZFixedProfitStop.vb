Imports System.Math
Imports System.Runtime.InteropServices
Imports ZenveLor

''' <summary>
''' Profit stop for Money Zone trades. A long's target is an ATR cushion below the zone high of the
''' entry bar, and a short's is the cushion above the zone low, so the target is met just before the
''' far zone level is reached.
''' </summary>
Public Class CMZFixedProfitStop
    Inherits CStopBase

    Public Sub New()
        MyBase.New()
        InitializeDescription("Money Zone Fixed Profit", "MZFixedProfit", "Profit target a cushion of ATRs short of the far side of the money zone of the entry bar.")
        InitializeParameters(7, New String() {"Size", "Unit", "Lookback EOD", "Lookback RT", "Cushion (ATRs)", "ATR Periods", "Boundary"}, _
                             New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeInteger}, _
                             New Single() {1, enuMoneyZoneUnit.enuMoneyZoneUnitTicksPerIncrement, 20, 2, 1, 14, enuMoneyZoneBoundaries.enuDefault})
        InitializeStop(False, True, enuPriceUnit.enuPriceUnitATR, False, True, False, INSStops.enuEntryCalcOptions.enuEntry, False)
        InitializeDisplaySettings(1, New String() {"Target"})
    End Sub

    ''' <summary>
    ''' If any guard below returns early, tExitInfo is left as passed in. Otherwise the stop is
    ''' marked active, the profit level is set, and on a hit nExitBar is moved to the first bar that
    ''' reaches the level.
    ''' </summary>
    Public Overrides Sub CalculateExit(ByVal bLong As Boolean, ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal fEntryValue As Single, ByVal bCloseThruStop As Boolean, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short, ByRef tExitInfo As INSStops.TypeExitInfo)

        ' Calculate when and where the Stop will exit and also determine what the loss
        '    and profit levels will be on each bar during the span of the trade.

        Dim sCurrentMethodName As String = String.Empty
        Dim afPriceLowArray() As Single
        Dim afPriceHighArray() As Single

        Dim afMoneyZoneHigh() As Single = Nothing
        Dim afMoneyZoneLow() As Single = Nothing
        Dim i As Integer
        Dim nLastRec As Integer

        Try

            ' Exit if an invalid entry record was passed.
            If ((lEntryRec <= 0)) Then
                ' Entry bar 0 is refused because the cushion reads ATR from the bar before entry,
                ' which would be index -1.
                Exit Sub
            End If

            ' Exit if the user enters a ZERO (0) for the stop 
            '   and uses ATR as the unit of measure.
            If mafParamValue(1) <= 0 AndAlso mnUnit = enuPriceUnit.enuPriceUnitATR Then
                Exit Sub
            End If

            ' If any error occurred while accessing CLEngine then leave.
            If GetMZLevels(oDP, oIndicators, False, Nothing, lEntryRec, mafParamValue, afMoneyZoneHigh, afMoneyZoneLow) = False Then
                Exit Sub
            End If

            ' We need to get a Fixed Dollar Profit level relative to 
            '   the Money Zone to calculate each time the Stop is tested.
            tExitInfo.bActive = True
            If GetStop(oDP, bLong, lEntryRec, afMoneyZoneHigh, afMoneyZoneLow, mafParamValue, tExitInfo.fCurrentProfitLevel) = False Then
                Exit Sub
            End If

            ' Set the initial profit level.
            tExitInfo.fNextProfitLevel = tExitInfo.fCurrentProfitLevel
            ' Set last record.
            nLastRec = oDP.NumRec - 1
            ' The scan never runs past the exit bar already in tExitInfo, so this stop can only
            ' bring the exit earlier. When the target is never reached, the incoming exit stands.
            If nLastRec > tExitInfo.nExitBar Then nLastRec = tExitInfo.nExitBar

            ' With bCloseThruStop only the close can reach the target, so both arrays point at
            ' closes.
            If bCloseThruStop Then
                afPriceLowArray = oDP.ArrClose
                afPriceHighArray = oDP.ArrClose
            Else
                ' Otherwise the arrays are crossed: the "low" array holds highs and the "high"
                ' array holds lows. Longs are therefore tested against highs and shorts against
                ' lows.
                afPriceLowArray = oDP.ArrHigh
                afPriceHighArray = oDP.ArrLow
            End If

            If bLong Then
                ' Test for and longs liquidated on today's close.
                For i = lEntryRec To nLastRec
                    ' A long exits on the first bar, the entry bar included, whose high (or close)
                    ' is at or above the target.
                    If afPriceLowArray(i) >= tExitInfo.fCurrentProfitLevel Then
                        ' LONGS liquidated on the close of this bar.
                        tExitInfo.nExitBar = i
                        tExitInfo.nSigExit = enuStops.enuStopFixedProfit
                        Exit For
                    End If
                Next
            Else
                ' SHORTS liquidated on today's close.
                For i = lEntryRec To nLastRec
                    ' A short exits on the first bar, the entry bar included, whose low (or close)
                    ' is at or below the target.
                    If afPriceHighArray(i) <= tExitInfo.fCurrentProfitLevel Then
                        tExitInfo.nExitBar = i
                        tExitInfo.nSigExit = enuStops.enuStopFixedProfit
                        Exit For
                    End If
                Next
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentMethodName)

            Call LogError(ex, Err.Number, Err.Description, (ex.StackTrace & (ControlChars.CrLf & (ControlChars.CrLf & ("NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sCurrentMethodName)))), False)

        End Try

    End Sub

    ''' <summary>
    ''' Draws one flat segment per trade, from entry bar to exit bar, at the entry-bar target. All
    ''' segments are drawn together after the loop.
    ''' </summary>
    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short)

        ' This is called when the PLOT button is pressed to draw the stop in 
        '   PriceData beneath each bar using CWPlot, CEPlot.

        Dim sCurrentMethodName As String = String.Empty
        Dim afMoneyZoneHigh() As Single
        Dim afMoneyZoneLow() As Single
        Dim afPts(,) As Single
        Dim afCpts(,) As Single
        Dim anCounts() As Integer
        Dim anPenStyle() As Integer
        Dim aenLineStyle() As enuLineStyle
        Dim anPattern() As Short
        Dim anOverlap() As Integer
        Dim anSysPatt() As Short

        Dim bLong As Boolean
        Dim bDataFound As Boolean
        Dim fStopLevel As Single
        Dim fEntryLevel As Single
        Dim lEntryRec As Integer
        Dim lExitRec As Integer
        Dim nTradeVectors As Integer
        Dim lLastNewRec As Integer
        Dim nTotalVectors As Integer

        ' GetNextTrade resumes from lLastNewRec on each pass. A first trade with an entry bar of 0
        ' is skipped.
        Try

            ' Exit if there is no PriceData.
            If oDP.NumRec <= 0 Then Exit Sub

            ' Exit if the user enters a ZERO (0) for the stop 
            '   and uses ATR as the unit of measure.
            If mafParamValue(1) <= 0 AndAlso mnUnit = enuPriceUnit.enuPriceUnitATR Then
                Exit Sub
            End If

            ' Get first valid trade.
            bDataFound = oSignals.GetNextTrade(0, lEntryRec, lExitRec, lLastNewRec, nTradeVectors, fEntryLevel, bLong)
            If bDataFound And lEntryRec = 0 Then bDataFound = oSignals.GetNextTrade(lLastNewRec, lEntryRec, lExitRec, lLastNewRec, nTradeVectors, fEntryLevel, bLong)

            ' While we have trades to plot..
            While bDataFound And lEntryRec > 0

                ' If any error occurred while accessing CLEngine then leave.
                If GetMZLevels(oDP, oIndicators, True, oPlot, lEntryRec, mafParamValue, afMoneyZoneHigh, afMoneyZoneLow) = False Then
                    ' An early exit here also skips the final draw, so nothing collected so far is
                    ' plotted.
                    Exit Sub
                End If

                ' We need to get a Fixed Dollar Profit level relative to 
                '   the Money Zone to plot on each bar.
                If GetStop(oDP, bLong, lEntryRec, afMoneyZoneHigh, afMoneyZoneLow, mafParamValue, fStopLevel) = False Then
                    Exit Sub
                End If

                ' Add a segment to the plot for each trade.
                modCommon.AddPlotLine(lEntryRec, lExitRec, fStopLevel, afPts, afCpts, Nothing, anCounts, anPattern, anPenStyle, aenLineStyle, anSysPatt, nTotalVectors, manLineColor(0), manLineStyle(0), manLineWidth(0), 1000)

                ' Retrieve the next trade to plot.
                bDataFound = oSignals.GetNextTrade(lLastNewRec, lEntryRec, lExitRec, lLastNewRec, nTradeVectors, fEntryLevel, bLong)

            End While

            ' AddPlotLine grows the arrays and nTotalVectors once per trade. With no trades this
            ' makes a zero-length array.
            ReDim anOverlap(nTotalVectors - 1)
            oPlot.PlotPriceMultiPolyLine(afPts, afCpts, anOverlap, anCounts, anPattern, nTotalVectors, anPenStyle, aenLineStyle, anSysPatt)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentMethodName)

            Call LogError(ex, Err.Number, Err.Description, (ex.StackTrace & (ControlChars.CrLf & (ControlChars.CrLf & ("NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sCurrentMethodName)))), False)

        End Try

    End Sub

    Public Overrides ReadOnly Property Summary() As String
        Get

            Dim sCurrentMethodName As String = String.Empty
            Dim sReturn As String

            Try

                ' Reports parameter 0 with a unit word; an unlisted unit gets none.
                Select Case mnUnit

                    Case Is = enuPriceUnit.enuPriceUnitPoints
                        sReturn = "Fixed Profit Stop with a stop of " & mafParamValue(0).ToString & " points."

                    Case Is = enuPriceUnit.enuPriceUnitPercent
                        sReturn = "Fixed Profit Stop with a stop of " & mafParamValue(0).ToString & " percent."

                    Case Is = enuPriceUnit.enuPriceUnitATR
                        sReturn = "Fixed Profit Stop with a stop of " & mafParamValue(0).ToString & " ATR."

                    Case Is = enuPriceUnit.enuPriceUnitPip
                        sReturn = "Fixed Profit Stop with a stop of " & mafParamValue(0).ToString & " PIP."

                    Case Else
                        sReturn = "Fixed Profit Stop with a stop of " & mafParamValue(0).ToString & "."

                End Select

                Return sReturn

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentMethodName)

                Call LogError(ex, Err.Number, Err.Description, (ex.StackTrace & (ControlChars.CrLf & (ControlChars.CrLf & ("NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sCurrentMethodName)))), False)

            End Try

            ' Reached only after an exception has been caught and logged.
            Return Nothing

        End Get
    End Property

    ''' <summary>
    ''' Parameter 5 is the ATR period, rounded by CInt, and parameter 4 the cushion multiplier. The
    ''' zone levels are read at the entry bar.
    ''' </summary>
    Private Function GetStop(ByVal oDp As CNSDPBase, ByVal bLong As Boolean, ByVal nEntryRec As Integer, ByVal afMoneyZoneHigh() As Single, ByRef afMoneyZoneLow() As Single, ByVal afParams() As Single, ByRef fStopLevel As Single) As Boolean

        ' Calculate the initial profit Stop level -- afParams assumed 
        '   to be the ZenveLor.CStops params for in-range testing.
        ' Note: oIndicators is NOT required for this function.
        Dim fRefLevel As Single       ' The level relative to which the stop should be set.

        ' Set the ref level to the money zone level we will set the stop relative to.
        If bLong Then
            ' A long's target is measured from the zone high, a short's from the zone low.
            fRefLevel = afMoneyZoneHigh(nEntryRec)
        Else
            fRefLevel = afMoneyZoneLow(nEntryRec)
        End If

        ' Call the routine that calculates initial Stop levels.
        '   Pass: oDp, bLong, fRefLevel, nATRPeriod, fCushionSize, nEntryRec, fStopLevel
        Return CalcStop(oDp, bLong, fRefLevel, CInt(afParams(5)), afParams(4), nEntryRec, fStopLevel)

    End Function

    ''' <summary>
    ''' Always returns True. The cushion is always subtracted for longs and added for shorts, then
    ''' the level is rounded to the tick size.
    ''' </summary>
    Private Function CalcStop(ByVal oDp As CNSDPBase, ByVal bLong As Boolean, ByVal fMoneyZoneLevel As Single, ByVal nATRPeriod As Integer, ByVal fCushionSize As Single, ByVal nEntryRec As Integer, ByRef fStopLevel As Single) As Boolean

        ' Calculate the initial Stop level relative to the Money Zone level.

        Dim fATR As Single
        ' ATR is read at the bar before entry. Values at or beyond plus or minus 1E38, and values
        ' not above zero, count as missing, and the cushion then becomes 1% of the zone level
        ' regardless of the multiplier.
        Dim fCushion As Single

        ' The amount for the cushion is the Average True Range amount multiplied by
        '   the cushion size. We default it to 1 bar from the current rec so if you 
        '   have one stop in a set of Stops that needs a cushion amount based on 
        '   a longer ATR you might want to offset that value by 1 bar.

        ' Get the average true range bar value (can use .ATR or .ATREx).
        fATR = oDp.ATREx(nEntryRec - 1, nATRPeriod)

        ' Now get the cushion amount = ATR times our cushion.
        If fATR > -1.0E+38 And fATR < 1.0E+38 And fATR > 0.0 Then
            ' Example: an ATR of 0.80 with multiplier 1.5 gives 1.20. A zone high of 52.00 puts a
            ' long target at 50.80, and a zone low of 50.00 puts a short target at 51.20, before
            ' rounding.
            fCushion = fATR * fCushionSize
        Else
            ' If an invalid ATR was returned then set the cushion amount to 1%.
            fCushion = fMoneyZoneLevel * 0.01F
        End If

        ' The initial Stop level is  ATR Cushion added or subtracted from the
        '   Money Zone level.
        fStopLevel = RoundLevel(fMoneyZoneLevel + CSng(IIf(bLong, -fCushion, fCushion)), _
                                oDp.TickSize)

        Return True

    End Function

End Class
