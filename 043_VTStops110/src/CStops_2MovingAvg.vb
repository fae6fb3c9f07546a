' Implements a trailing exit stop driven by two simple moving averages of the close. CalculateExit
' scans forward from entry. The stop waits until price reaches the short average, arms once the
' long average stops moving with the trade, and then trails a cushion beyond the short average,
' exiting on the first bar whose price crosses the level computed on the bar before.
' CalculateParam works backwards from a given stop level to the cushion that would produce it and
' writes that into the cushion parameter, and Plot draws each trade's averages and stop levels.
' All paths share GetMovingAvg for the averages and GetStop for turning the cushion into a price,
' and they read mafParamValue by position.
Option Explicit On

Imports ZenveLor
Public Class CStops_2MovingAvg

    Inherits ZenveLor.CStopBase
    ''' <summary>
    ''' Registers the five parameters in the order mafParamValue indexes them: 0 long period, 1
    ''' short period, 2 maximum bars (0 leaves the scan uncapped, since only positive values limit
    ''' it in CalculateExit and Plot), 3 cushion, 4 ATR period (read only for the ATR unit). Percent
    ''' is passed as the price unit and the caller's entry value as the entry option.
    ''' </summary>
    Public Sub New()
        InitializeDescription(CStopsLib.gnLibraryID, "Two Moving Average Stop", "2 Moving Avg", "Trails a cushion beyond the short moving average once the long moving average turns against the trade.")
        InitializeParameters(5, New String() {"Long Period", "Short Period", "Maximum Bars", "Cushion", "ATR Period"}, New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypePeriod}, New Single() {20, 5, 0, 1, 14})
        InitializeDisplaySettings(3, New String() {"Stop", "Inactive Stop", "Long Moving Average"})
        InitializeStop(False, True, enuPriceUnit.enuPriceUnitPercent, True, True, True, INSStops.enuEntryCalcOptions.enuEntry, False)
    End Sub



    ''' <summary>
    ''' Reports the long and short periods and the cushion, naming the cushion's unit from mnUnit.
    ''' The bar limit and ATR period are left out, and any unit outside the four listed gets no unit
    ''' word.
    ''' </summary>
    Public Overrides ReadOnly Property Summary() As String

        Get

            Dim sProcName As String = "Summary"

            Dim sSummary As String = String.Empty

            Try

                Dim sTemp As String

                Select Case mnUnit

                    Case enuPriceUnit.enuPriceUnitPoints

                        sTemp = "Two Moving Average Stop using " & mafParamValue(0).ToString & " and " & _
                                mafParamValue(1).ToString & " period moving averages, and a cushion of " & _
                            mafParamValue(3).ToString & " points."

                    Case enuPriceUnit.enuPriceUnitPercent

                        sTemp = "Two Moving Average Stop using " & mafParamValue(0).ToString & " and " & _
                                mafParamValue(1).ToString & " period moving averages, and a cushion of " & _
                            mafParamValue(3).ToString & " percent."

                    Case enuPriceUnit.enuPriceUnitATR

                        sTemp = "Two Moving Average Stop using " & mafParamValue(0).ToString & " and " & _
                                mafParamValue(1).ToString & " period moving averages, and a cushion of " & _
                            mafParamValue(3).ToString & " ATR."

                    Case enuPriceUnit.enuPriceUnitPip

                        sTemp = "Two Moving Average Stop using " & mafParamValue(0).ToString & " and " & _
                                mafParamValue(1).ToString & " period moving averages, and a cushion of " & _
                            mafParamValue(3).ToString & " PIPs."

                    Case Else

                        sTemp = "Two Moving Average Stop using " & mafParamValue(0).ToString & " and " & _
                                mafParamValue(1).ToString & " period moving averages, and a cushion of " & _
                            mafParamValue(3).ToString & "."

                End Select

                Summary = sTemp

            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSummary)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & _
                    vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSummary, False)

            End Try

        End Get

    End Property


    ''' <summary>
    ''' Finds the bar where the stop is hit between entry and the exit bar already in tExitInfo,
    ''' which serves both as the scan limit and as the output. Results go back through tExitInfo:
    ''' loss levels, the last armed bar, and on a hit the exit bar and signal. When nothing is hit,
    ''' nExitBar keeps its incoming value.
    ''' </summary>
    Public Overrides Sub CalculateExit(ByVal bLong As Boolean, ByVal oDP As ZenveLor.CNSDPBase, _
    ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
    ByVal lEntryRec As Integer, ByVal fEntryValue As Single, ByVal bCloseThruStop As Boolean, _
    ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short, ByRef tExitInfo As INSStops.TypeExitInfo)


        Dim sProcName As String = "CalculateExit"

        Dim sStack As String = String.Empty

        Try

            Dim afHigh() As Single

            Dim afLow() As Single

            Dim afMovShort() As Single

            Dim afMovLong() As Single

            Dim lExitRec As Integer

            Dim lLastRec As Integer

            ' Entry must be at record 1 or later because the starting stop and the long-average
            ' slope read the bar before entry.
            If lEntryRec <= 0 Then Exit Sub

            ' An ATR cushion needs a positive ATR period; without one no exit is calculated.
            If mafParamValue(4) <= 0 AndAlso mnUnit = enuPriceUnit.enuPriceUnitATR Then Exit Sub

            ' Local copy of the base class's active flag. When set, the stop trails from the first
            ' scanned bar; when clear, trailing waits until price reaches the short average.
            Dim bActive As Boolean = mbActive

            ' afHigh/afLow decide whether the stop is hit: closes only when bCloseThruStop is set,
            ' otherwise the bar's extremes.
            If bCloseThruStop Then

                afHigh = oDP.ArrClose

                afLow = oDP.ArrClose

            Else

                afHigh = oDP.ArrHigh

                afLow = oDP.ArrLow

            End If

            Dim afPriceHigh() As Single

            Dim afPriceLow() As Single

            ' afPriceHigh/afPriceLow are used separately, for activation and as the base of the
            ' percent cushion while trailing.
            If mbUseClosePrice Then

                afPriceHigh = oDP.ArrClose

                afPriceLow = oDP.ArrClose

            Else

                afPriceHigh = oDP.ArrHigh

                afPriceLow = oDP.ArrLow

            End If

            ' enuEntry keeps the caller's fEntryValue; the other options replace it from
            ' the entry bar or the bar before it.
            Select Case mnEntryCalcOption

                Case INSStops.enuEntryCalcOptions.enuEntry

                Case INSStops.enuEntryCalcOptions.enuOpen

                    fEntryValue = oDP.Open(lEntryRec)

                Case INSStops.enuEntryCalcOptions.enuClose

                    fEntryValue = oDP.Close(lEntryRec - 1)

                Case INSStops.enuEntryCalcOptions.enuHighLow

                    If bLong Then

                        fEntryValue = oDP.Low(lEntryRec - 1)

                    Else

                        fEntryValue = oDP.High(lEntryRec - 1)

                    End If

            End Select

            ' Long then short simple averages of the close, one value per record.
            GetMovingAvg(oDP, afMovLong, afMovShort)

            If afMovLong Is Nothing Or afMovShort Is Nothing Then Exit Sub

            ' Caps the scan at Maximum Bars after entry when that comes before the given exit bar.
            ' For example, entry 100 with limit 10 and exit bar 150 scans to 110, but exit bar 105
            ' keeps 105.
            If mafParamValue(2) > 0 Then

                If lEntryRec + mafParamValue(2) < tExitInfo.nExitBar Then

                    lLastRec = lEntryRec + CInt(mafParamValue(2))

                Else

                    lLastRec = tExitInfo.nExitBar

                End If

            Else

                lLastRec = tExitInfo.nExitBar

            End If

            lExitRec = lEntryRec

            ' Values at or beyond ±1.0E+38 are treated as missing. Leading missing short-average
            ' values from entry onward are replaced by the close, and lExitRec ends on the last
            ' replaced bar, or stays at entry if the entry bar is valid. For example, bars 100–102
            ' missing and 103 valid gives lExitRec 102, where the scan below starts.
            For i As Integer = lEntryRec To lLastRec

                If afMovShort(i) > -1.0E+38 And afMovShort(i) < 1.0E+38 Then Exit For

                lExitRec = i

                afMovShort(i) = oDP.Close(i)

            Next

            If lExitRec <= 0 Then Exit Sub


            ' When nothing was replaced, the bar before entry also gets the close if missing, so
            ' the starting stop is built on a close rather than a missing value.
            If lExitRec = lEntryRec AndAlso (afMovShort(lExitRec - 1) <= -1.0E+38 Or _
            afMovShort(lExitRec - 1) >= 1.0E+38) Then afMovShort(lExitRec - 1) = oDP.Close(lExitRec - 1)


            ' Starting stop: the cushion applied to the short average of the bar before the scan
            ' start, sized from the entry value for percent units or as the ATR fallback. Both
            ' levels start equal, so the first active bar tests this value.
            tExitInfo.fCurrentLossLevel = GetStop(oDP, lEntryRec, fEntryValue, afMovShort(lExitRec - 1), bLong)

            tExitInfo.fNextLossLevel = tExitInfo.fCurrentLossLevel

            If bLong Then


                ' Long side. Each active bar first promotes the level computed on the previous bar
                ' and tests it, so the stop tested on bar i comes from bar i-1's short average and
                ' low. A new level is computed only after the test.
                For i As Integer = lExitRec To lLastRec

                    If bActive Then

                        tExitInfo.fCurrentLossLevel = tExitInfo.fNextLossLevel

                        ' tExitInfo.bActive is the armed state and is not reset here, so an armed
                        ' state passed in by the caller is kept.
                        If tExitInfo.bActive Then

                            ' Hit when the low (or close) touches the level; for example, level
                            ' 49.50 and low 49.40 exits on this bar.
                            If afLow(i) <= tExitInfo.fCurrentLossLevel Then

                                tExitInfo.nExitBar = i

                                tExitInfo.nSigExit = enuStops.enuStop2MovAvgXOver

                                Exit For

                            End If

                        Else

                            ' Arms when the long average is flat or falling, no longer rising with
                            ' the long trade. Arming takes effect for hit tests from the next bar.
                            tExitInfo.bActive = afMovLong(i) <= afMovLong(i - 1)

                        End If


                        If tExitInfo.bActive Then

                            ' Updated on every armed bar that is not hit, so it ends as the last
                            ' armed bar scanned before the exit or the scan end.
                            tExitInfo.nActiveBar = i

                        End If

                        ' Next level is this bar's short average minus the cushion, and for
                        ' percent units the cushion is a percent of this bar's low (or close). The
                        ' level follows the average down as well as up.
                        tExitInfo.fNextLossLevel = GetStop(oDP, i, afPriceLow(i), afMovShort(i), True)

                    Else

                        ' Trailing starts once the high (or close) reaches the short average, and
                        ' the first level tested afterwards is still the starting stop.
                        If Not bActive Then bActive = afPriceHigh(i) >= afMovShort(i)

                    End If

                Next i

            Else

                ' Short side mirrors the long side. It hits on a high at or above the level, arms
                ' when the long average is flat or rising, adds the cushion above the short
                ' average, and activates when the low reaches the short average.
                For i As Integer = lExitRec To lLastRec

                    If bActive Then

                        tExitInfo.fCurrentLossLevel = tExitInfo.fNextLossLevel

                        If tExitInfo.bActive Then

                            If afHigh(i) >= tExitInfo.fCurrentLossLevel Then

                                tExitInfo.nExitBar = i

                                tExitInfo.nSigExit = enuStops.enuStop2MovAvgXOver

                                Exit For

                            End If

                        Else

                            tExitInfo.bActive = afMovLong(i) >= afMovLong(i - 1)

                        End If


                        If tExitInfo.bActive Then

                            tExitInfo.nActiveBar = i

                        End If

                        tExitInfo.fNextLossLevel = GetStop(oDP, i, afPriceHigh(i), afMovShort(i), False)

                    Else

                        If Not bActive Then bActive = afPriceLow(i) <= afMovShort(i)

                    End If

                Next i

            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & _
                vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)

        End Try

    End Sub

    ''' <summary>
    ''' Fetches simple moving averages of the close from the data provider: the parameter 0 period
    ''' into afMovAvgLong, then the parameter 1 period into afMovAvgShort, reusing one parameter
    ''' array for both requests. oDP is assigned to a COTDPBase variable to reach GetDPCalculation.
    ''' </summary>
    Private Sub GetMovingAvg(ByVal oDP As ZenveLor.CNSDPBase, ByRef afMovAvgLong() As Single, ByRef afMovAvgShort() As Single)

        Dim afParam(1) As Single

        Dim oData As CCalculationsBase

        Dim oDPCJ As COTDPBase

        oDPCJ = oDP

        afParam(0) = mafParamValue(0) 'long avg

        afParam(1) = enuPrice.enuClose

        oData = oDPCJ.GetDPCalculation(enuDPCalculationType.enuDPCalculationTypeSimpleMovAvg, enuTerm.enuTermNone, afParam)

        afMovAvgLong = oData.ArraySingleData(0)

        afParam(0) = mafParamValue(1) 'short avg

        afParam(1) = enuPrice.enuClose

        oData = oDPCJ.GetDPCalculation(enuDPCalculationType.enuDPCalculationTypeSimpleMovAvg, enuTerm.enuTermNone, afParam)

        afMovAvgShort = oData.ArraySingleData(0)


    End Sub

    ''' <summary>
    ''' Reverse calculation: given the stop level fStopLevel that ended a trade between lEntryRec
    ''' and lEndRec, finds the cushion that would put the trailing stop there and stores it in
    ''' parameter 3 in the current unit. fStopLevel is only read.
    ''' </summary>
    Public Overrides Sub CalculateParam(ByVal fEntryValue As Single, ByRef fStopLevel As Single, _
        ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
        ByVal lEntryRec As Integer, ByVal lEndRec As Integer, ByVal bLong As Boolean)

        Dim sProcName As String = "CalculateParam"

        Dim sStack As String = String.Empty

        Try

            Dim afHigh() As Single

            Dim afLow() As Single

            Dim afMovAvgShort() As Single

            Dim afMovAvgLong() As Single

            If lEntryRec <= 0 Then Exit Sub

            If mafParamValue(4) <= 0 AndAlso mnUnit = enuPriceUnit.enuPriceUnitATR Then Exit Sub

            If mbUseClosePrice Then

                afHigh = oDP.ArrClose

                afLow = oDP.ArrClose

            Else

                afHigh = oDP.ArrHigh

                afLow = oDP.ArrLow

            End If

            Select Case mnEntryCalcOption

                Case INSStops.enuEntryCalcOptions.enuEntry

                Case INSStops.enuEntryCalcOptions.enuOpen

                    fEntryValue = oDP.Open(lEntryRec)

                Case INSStops.enuEntryCalcOptions.enuClose

                    fEntryValue = oDP.Close(lEntryRec - 1)

                Case INSStops.enuEntryCalcOptions.enuHighLow

                    If bLong Then

                        fEntryValue = oDP.Low(lEntryRec - 1)

                    Else

                        fEntryValue = oDP.High(lEntryRec - 1)

                    End If

            End Select

            GetMovingAvg(oDP, afMovAvgLong, afMovAvgShort)

            If afMovAvgShort Is Nothing Then Exit Sub

            Dim fCushion As Single

            Dim fATR As Single

            Dim bTmpActive As Boolean

            If lEntryRec <= 0 Then Exit Sub

            ' Every missing short-average value from the bar before entry to lEndRec is replaced
            ' by the close, not just the leading run.
            For i As Integer = lEntryRec - 1 To lEndRec

                If afMovAvgShort(i) <= -1.0E+38 Or afMovAvgShort(i) >= 1.0E+38 Then _
                        afMovAvgShort(i) = oDP.Close(i)

            Next

            ' Price distance between the stop level and the short average that the stop was
            ' trailing when the trade ended.
            fCushion = GetCushion(lEntryRec, lEndRec, afMovAvgShort, afMovAvgLong, fStopLevel, oDP, bLong, bTmpActive)

            ' Converts the price distance into the parameter's unit, the inverse of GetStop. A
            ' cushion of 2.0 with ATR 1.6 gives 1.25, and with entry value 40 in percent gives 5.
            ' An invalid or non-positive ATR leaves the parameter unchanged.
            If mnUnit = enuPriceUnit.enuPriceUnitATR Then

                fATR = oDP.ATREx(lEntryRec - 1, mafParamValue(4))

                If fATR > -1.0E+38 And fATR < 1.0E+38 And fATR > 0 Then

                    mafParamValue(3) = fCushion / fATR

                End If

            ElseIf mnUnit = enuPriceUnit.enuPriceUnitPercent Then

                mafParamValue(3) = 100 * fCushion / fEntryValue

            ElseIf mnUnit = enuPriceUnit.enuPriceUnitPip AndAlso oDP.SymbolType = enuSymbolType.enuSymbolTypeForex Then

                ' Pips apply only to forex symbols; on other symbols a pip unit falls to the plain
                ' point branch below.
                mafParamValue(3) = fCushion / CSng(oDP.ProfitData.Pip)

            Else

                mafParamValue(3) = fCushion

            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & _
                vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)

        End Try

    End Sub

    ''' <summary>
    ''' Replays the activation and long-average rules to find the short average the stop was
    ''' trailing when fStopLevel was touched, and returns the distance from it to fStopLevel,
    ''' positive when the level lies on the protective side. bActive is reset to False and returned
    ''' as whether trailing had started.
    ''' </summary>
    Private Function GetCushion(ByVal lEntry As Integer, ByVal lEnd As Integer, ByVal afMovShort() As Single, _
            ByVal afMovLong() As Single, ByVal fStopLevel As Single, ByVal oDP As ZenveLor.CNSDPBase, _
            ByVal bLong As Boolean, ByRef bActive As Boolean) As Single


        Dim afHigh() As Single

        Dim afLow() As Single

        If mbUseClosePrice Then

            afHigh = oDP.ArrClose

            afLow = oDP.ArrClose

        Else

            afHigh = oDP.ArrHigh

            afLow = oDP.ArrLow

        End If


        bActive = False

        Dim fStop As Single

        ' Until trailing starts, the reference stays at the short average of the bar before entry.
        fStop = afMovShort(lEntry - 1)

        For i As Integer = lEntry To lEnd

            If bLong Then

                ' Once active, the reference follows the previous bar's short average. The walk
                ' stops on the first bar where the long average is flat or falling and the bar's
                ' low reaches fStopLevel.
                If bActive Then

                    fStop = afMovShort(i - 1)

                    If afMovLong(i) <= afMovLong(i - 1) And oDP.Low(i) <= fStopLevel Then Exit For

                ElseIf afHigh(i - 1) >= afMovShort(i) Then

                    ' Activation compares the previous bar's high (or close) with this bar's short
                    ' average and takes effect from the next bar.
                    bActive = True

                End If

            Else

                ' Short mirror: the high reaching the level with the long average flat or rising,
                ' and activation when the previous low reaches the short average.
                If bActive Then

                    fStop = afMovShort(i - 1)

                    If afMovLong(i) >= afMovLong(i - 1) And oDP.High(i) >= fStopLevel Then Exit For

                ElseIf afLow(i - 1) <= afMovShort(i) Then

                    bActive = True

                End If

            End If

        Next

        Dim fCushion As Single

        ' For a long, reference minus level: reference 50.0 and level 48.5 give 1.5. Shorts
        ' reverse the subtraction. IIf evaluates both expressions and returns Object, converted
        ' back to Single.
        fCushion = IIf(bLong, fStop - fStopLevel, fStopLevel - fStop)

        GetCushion = fCushion

    End Function


    ''' <summary>
    ''' Turns the cushion parameter into a price offset, places it below fValue for longs or above
    ''' it for shorts, and rounds by RoundLevel using oDP.TickSize. lEntryRec only selects the bar
    ''' before it for the ATR, and fEntryValue is the base for percent units and the ATR fallback.
    ''' </summary>
    Private Function GetStop(ByVal oDP As ZenveLor.CNSDPBase, ByVal lEntryRec As Integer, ByVal fEntryValue As Single, ByVal fValue As Single, ByVal bLong As Boolean) As Single


        Dim fMove As Single

        If mnUnit = enuPriceUnit.enuPriceUnitATR Then

            ' ATR over the parameter 4 period ending on the bar before lEntryRec; ATR 2.0 with
            ' cushion 1.5 moves the stop 3.0. A missing or non-positive ATR falls back to 1% of
            ' fEntryValue.
            Dim fATR As Single = oDP.ATREx(lEntryRec - 1, mafParamValue(4))

            If fATR > -1.0E+38 And fATR < 1.0E+38 And fATR > 0 Then

                fMove = mafParamValue(3) * fATR

            Else

                fMove = fEntryValue * 0.01F

            End If


        ElseIf mnUnit = enuPriceUnit.enuPriceUnitPercent Then

            ' fEntryValue 80 with cushion 1 gives 0.8, so a long stop under a short average of 82
            ' lands at 81.2 before rounding.
            fMove = fEntryValue * mafParamValue(3) / 100

        ElseIf mnUnit = enuPriceUnit.enuPriceUnitPip AndAlso oDP.SymbolType = enuSymbolType.enuSymbolTypeForex Then

            fMove = mafParamValue(3) * CSng(oDP.ProfitData.Pip)

        Else


            ' Points, also used for pip units on non-forex symbols.
            fMove = mafParamValue(3)

        End If


        Dim fStopLevel As Single = RoundLevel(fValue + IIf(bLong, -fMove, fMove), oDP.TickSize)

        GetStop = fStopLevel

    End Function
    ''' <summary>
    ''' For each trade from oSignals, draws the long average, the short average and the stop level,
    ''' split at the bar where the stop becomes active. All collected polylines then go to the plot
    ''' in one call.
    ''' </summary>
    Public Overrides Sub Plot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, _
        ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
        ByVal oPlot As ZenveLor.CSystemPlotBase, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short)

        Dim sProcName As String = "Plot"

        Dim sStack As String = String.Empty

        Try

            Dim afHigh() As Single

            Dim afLow() As Single

            Dim afMovShort() As Single

            Dim afMovLong() As Single

            Dim lEstEntryRec As Integer

            Dim lEstExitRec As Integer

            Dim bLong As Boolean

            Dim bValidHit As Boolean

            Dim fEntryValue As Single

            Dim lExitRec As Integer

            Dim lEntryRec As Integer

            Dim fValue As Single

            Dim i As Integer

            Dim afLineX()() As Single

            Dim afLineY()() As Single

            Dim anLinePoints() As Integer

            Dim anLineType() As Short

            Dim nLineCount As Integer

            Dim afValue(0) As Single

            Dim afPriceHigh() As Single

            Dim afPriceLow() As Single

            If oDP.NumRec <= 0 Then Exit Sub

            If mafParamValue(4) <= 0 AndAlso mnUnit = enuPriceUnit.enuPriceUnitATR Then Exit Sub

            If mbUseClosePrice Then

                afPriceHigh = oDP.ArrClose

                afPriceLow = oDP.ArrClose

            Else

                afPriceHigh = oDP.ArrHigh

                afPriceLow = oDP.ArrLow

            End If

            GetMovingAvg(oDP, afMovLong, afMovShort)

            If afMovShort Is Nothing Or afMovLong Is Nothing Then Exit Sub

            Dim bInTrade As Boolean = oSignals.GetNextTrade(0, lEstEntryRec, lEstExitRec, lExitRec, lEntryRec, fEntryValue, bLong)
            ' Only the first trade can enter at record 0 (entries only move forward). It is skipped
            ' rather than ending the walk, since the stop reads the bar before entry.
            If bInTrade And lEstEntryRec = 0 Then bInTrade = oSignals.GetNextTrade(lExitRec, lEstEntryRec, lEstExitRec, lExitRec, lEntryRec, fEntryValue, bLong)

            ' The walk also stops at any trade whose estimated entry is record 0.
            While bInTrade And lEstEntryRec > 0

                ' A fresh, zeroed stop array per trade, so bars outside this trade hold zero.
                ReDim afValue(oDP.NumRec - 1)

                Dim lFirstActive As Integer = 0

                lFirstActive = -1


                If mafParamValue(2) > 0 AndAlso lEstExitRec > lEstEntryRec + mafParamValue(2) Then

                    ' A trade longer than the bar limit is drawn only up to that many bars after
                    ' entry, matching the scan cap in CalculateExit.
                    lEstExitRec = lEstEntryRec + CInt(mafParamValue(2))

                End If

                    ' Only trades ending after both moving-average periods are drawn; earlier ones
                    ' are skipped, but the walk continues.
                    If lEstExitRec > mafParamValue(1) And lEstExitRec > mafParamValue(0) Then

                        Select Case mnEntryCalcOption

                            Case INSStops.enuEntryCalcOptions.enuEntry

                            Case INSStops.enuEntryCalcOptions.enuOpen

                                fEntryValue = oDP.Open(lEstEntryRec)

                            Case INSStops.enuEntryCalcOptions.enuClose

                                fEntryValue = oDP.Close(lEstEntryRec - 1)

                            Case INSStops.enuEntryCalcOptions.enuHighLow

                                If bLong Then

                                    fEntryValue = oDP.Low(lEstEntryRec - 1)

                                Else

                                    fEntryValue = oDP.High(lEstEntryRec - 1)

                                End If

                        End Select

                        ' The bar before entry gets the close if its short average is missing, so
                        ' the starting stop has a base.
                        If afMovShort(lEstEntryRec - 1) <= -1.0E+38 Or _
                        afMovShort(lEstEntryRec - 1) >= 1.0E+38 Then afMovShort(lEstEntryRec - 1) = _
                            oDP.Close(lEstEntryRec - 1)

                        ' Leading missing short-average values are replaced by closes, and drawing
                        ' starts at the first valid bar; with bars 100–102 missing it starts at
                        ' 103.
                        For i = lEstEntryRec To lEstExitRec

                            If afMovShort(i) > -1.0E+38 And afMovShort(i) < 1.0E+38 Then Exit For

                            afMovShort(i) = oDP.Close(i)

                        Next

                        lEstEntryRec = i

                        ' Starting stop from the entry value and the short average of the bar
                        ' before the drawing start.
                        afValue(lEstEntryRec) = GetStop(oDP, lEstEntryRec, fEntryValue, afMovShort(lEstEntryRec - 1), bLong)

                        For i = lEstEntryRec To lEstExitRec


                            ' Before activation each bar repeats the starting stop. Afterwards the
                            ' stop trails the previous bar's short average, with the cushion sized
                            ' from this bar's low (long) or high (short).
                            fValue = IIf(bLong, afPriceLow(i), afPriceHigh(i))

                            If lFirstActive >= 0 Then

                                afValue(i) = GetStop(oDP, i, fValue, afMovShort(i - 1), bLong)

                            Else

                                afValue(i) = GetStop(oDP, lEstEntryRec, fEntryValue, afMovShort(lEstEntryRec - 1), bLong)

                            End If


                            ' The first bar where the long average stops moving with the trade, or
                            ' the first bar when mbActive is set, becomes lFirstActive. It is
                            ' recorded after this bar's value, so trailing values begin on the
                            ' next bar. And binds tighter than Or, so each direction pairs with
                            ' its own slope test.
                            If ((bLong And afMovLong(i) <= afMovLong(i - 1) Or _
                            Not bLong And afMovLong(i) >= afMovLong(i - 1)) Or mbActive) And lFirstActive < 0 Then _
                            lFirstActive = i

                        Next


                        ' If the stop never activates, the whole trade is drawn in the inactive
                        ' style.
                        If lFirstActive < 0 Then lFirstActive = lEstExitRec

                        'Plot long term moving average as an indicator
                        PlotPolyLine(lEstEntryRec, lEstExitRec, afMovLong, 2, afLineX, afLineY, anLinePoints, anLineType, nLineCount)

                        ' Style numbers follow the display settings order from the constructor: 0
                        ' stop, 1 inactive stop, 2 long moving average. The short average is drawn
                        ' as the stop's path, inactive up to lFirstActive and active after it.
                        PlotPolyLine(lEstEntryRec, lFirstActive, afMovShort, 1, afLineX, afLineY, anLinePoints, anLineType, nLineCount)

                        PlotPolyLine(lFirstActive, lEstExitRec, afMovShort, 0, afLineX, afLineY, anLinePoints, anLineType, nLineCount)

                        'Plot loss level as stop

                        PlotPolyLine(lEstEntryRec, lFirstActive, afValue, 1, afLineX, afLineY, anLinePoints, anLineType, nLineCount)

                        PlotPolyLine(lFirstActive, lEstExitRec, afValue, 0, afLineX, afLineY, anLinePoints, anLineType, nLineCount)

                    End If

                ' The next search starts from the previous trade's exit record.
                bInTrade = oSignals.GetNextTrade(lExitRec, lEstEntryRec, lEstExitRec, lExitRec, lEntryRec, fEntryValue, bLong)

            End While


            ' Polylines accumulated by PlotPolyLine in the shared arrays for every trade are drawn
            ' once across all records, with the configured colours, styles and widths.
            PlotPriceMultiPolyLine(oPlot, 0, oDP.NumRec - 1, afLineX, afLineY, anLinePoints, anLineType, nLineCount, _
                manLineColor, manLineStyle, manLineWidth)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & _
                vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)

        End Try


    End Sub

    ''' <summary>
    ''' Only parameter 3, the cushion, is adjustable, and it is the one parameter CalculateParam
    ''' rewrites.
    ''' </summary>
    Public Overrides ReadOnly Property ParamAdjustable(ByVal nParamIndex As Integer) As Boolean
        Get

            Dim sProcName As String = "ParamAdjustable"

            Dim sStack As String = String.Empty

            Dim bParamAdjustable As Boolean

            Try

                bParamAdjustable = nParamIndex = 3

            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & _
                    vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)

            End Try

            ParamAdjustable = bParamAdjustable

        End Get
    End Property


End Class
