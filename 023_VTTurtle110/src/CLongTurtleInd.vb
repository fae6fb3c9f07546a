' Runs a simplified turtle breakout trade simulation and turns it into an indicator series. The
' value at each bar is the price-unit profit of the most recently closed trade. Plot and
' GetEntryFilterData both call the shared indLastTrade over every record with the long side
' selected. Plot draws the series with flat bands at its extremes. GetEntryFilterData returns the
' same series as both its long and short data. indLastTrade holds at most one open trade and
' carries the last closed profit forward until the next exit.
Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CLongTurtleInd
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("Turtle Trade Long Indicator", "TTLong", "Profit of the last closed long turtle trade: entry on a close above the entry channel high, exit on a close below the exit channel low or the ATR stop.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeZeroBased)
        InitializeParameters(0, "Entry Periods", enuParamType.enuParamTypePeriod, 55)
        InitializeParameters(1, "Exit Periods", enuParamType.enuParamTypePeriod, 20)
        InitializeParameters(2, "Exit Size", enuParamType.enuParamTypeFloat, 2)
        InitializeParameters(3, "ATR Periods", enuParamType.enuParamTypePeriod, 20)
        InitializeDisplaySettings(1, New String() {"Last Trade"})
    End Sub

    Public Overrides Sub Plot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotExBase, ByVal oSignals As ZenveLor.CVoteLineBase)

        Const csPROCEDURE As String = "CLongTurtleInd::PlotIndicator"
        Dim sETrace As String = String.Empty

        Try

            Dim adwIndicator() As Single
            Dim adwHistogramUp(), adwHistogramDn() As Single
            Dim fHighMax, fLowMin As Single


            ReDim adwIndicator(oDP.NumRec - 1)
            ReDim adwHistogramUp(oDP.NumRec - 1)
            ReDim adwHistogramDn(oDP.NumRec - 1)
            ' Both extremes start at 0, so the upper band is never below zero and the lower band
            ' is never above it. For example, values -3, 0 and 5 give bands at 5 and -3, and a
            ' series with no negative values gives a lower band of 0.
            fHighMax = 0
            fLowMin = 0

            If indLastTrade(oIndicators, 0, oDP.NumRec, CInt(ParameterValue(0)), CInt(ParameterValue(1)), _
                            ParameterValue(2), CInt(ParameterValue(3)), oDP, adwIndicator, True) Then

                Dim nIndex As Integer

                For nIndex = 0 To oDP.NumRec - 1
                    fHighMax = System.Math.Max(adwIndicator(nIndex), fHighMax)
                    fLowMin = System.Math.Min(adwIndicator(nIndex), fLowMin)
                Next nIndex

                ' Every bar gets the same pair of values, so the histogram arrays draw constant
                ' lines at the series' overall extremes.
                For nIndex = 0 To oDP.NumRec - 1
                    adwHistogramUp(nIndex) = fHighMax
                    adwHistogramDn(nIndex) = fLowMin
                Next nIndex

                Call oPlot.PlotFullIndicator(0, oDP.NumRec - 1, adwIndicator, ArrLineColor(0), ArrLineStyle(0), _
                                                            ArrLineWidth(0), adwHistogramUp, adwHistogramDn)

            End If

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sETrace)

            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine _
                                            & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sETrace, False)

        End Try

    End Sub
    
    Public Overrides Function GetEntryFilterData(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean

        Const csPROCEDURE As String = "CLongTurtleInd::GetEntryFilterData"
        Dim sETrace As String = String.Empty
        Try

            ReDim afLongIndicator(oDP.NumRec - 1)

            If indLastTrade(oIndicators, 0, oDP.NumRec, CInt(ParameterValue(0)), _
                            CInt(ParameterValue(1)), ParameterValue(2), CInt(ParameterValue(3)), oDP, _
                            afLongIndicator, True) Then

                ' Arrays are reference types, so the short argument now refers to the very array
                ' filled for the long side. bSeperateArrays is set False to match.
                afShortIndicator = afLongIndicator
                bSeperateArrays = False

                ' This stays at the default False when indLastTrade fails before its loop, and
                ' afLongIndicator is then left all zeros from the ReDim.
                GetEntryFilterData = True

            End If


        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sETrace)

            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine _
                                                        & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sETrace, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns True only after the whole range has been simulated. A failed range check or a failed
    ''' indicator call returns False before afIndicator is written.
    ''' </summary>
    Friend Shared Function indLastTrade(ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal nEntryPeriods As Integer, ByVal nExitPeriods As Integer, ByVal fExitSize As Single, ByVal nATRPeriods As Integer, ByRef oDP As ZenveLor.CNSDPBase, ByRef afIndicator() As Single, ByVal bLong As Boolean) As Boolean

        Const csPROCEDURE As String = "modIndicatorFunctions::indLastTrade"

        Dim adwATR(), adwHighMaxIn(), adwLowMinIn(), adwHighMaxOut() As Single
        Dim adwLowMinOut(), adwClose() As Single

        Dim nIndex, nLoop As Integer
        Dim dwPositionPrice, dwExitDollars As Single
        Dim dwExitPrice, dwProfit, dwLastTrade As Single
        Dim bInTrade As Boolean

        ReDim adwHighMaxIn(oDP.NumRec - 1)
        ReDim adwHighMaxOut(oDP.NumRec - 1)
        ReDim adwLowMinIn(oDP.NumRec - 1)
        ReDim adwLowMinOut(oDP.NumRec - 1)
        ReDim adwClose(oDP.NumRec - 1)
        ReDim adwATR(oDP.NumRec - 1)

        ' The first bar simulated is offset by the longest of the three look-backs, so every
        ' channel and ATR value read is past its warm-up. Bars before it are never written.
        nIndex = System.Math.Max(System.Math.Max(nATRPeriods, nEntryPeriods), nExitPeriods)

        If lStartRec < 0 Or lNumRec <= 0 Then Exit Function
        If (lStartRec + lNumRec - 1) < 0 Then Exit Function
        If (lStartRec + lNumRec - 1) > oDP.NumRec Then Exit Function


        If Not oIndicators.indHighestHigh(lStartRec, lNumRec, oDP.ArrHigh, nEntryPeriods, adwHighMaxIn) Then Exit Function
        If Not oIndicators.indHighestHigh(lStartRec, lNumRec, oDP.ArrHigh, nExitPeriods, adwHighMaxOut) Then Exit Function
        If Not oIndicators.indLowestLow(lStartRec, lNumRec, oDP.ArrLow, nEntryPeriods, adwLowMinIn) Then Exit Function
        If Not oIndicators.indLowestLow(lStartRec, lNumRec, oDP.ArrLow, nExitPeriods, adwLowMinOut) Then Exit Function

        adwClose = oDP.ArrClose
        If Not oIndicators.indWildersVolatility(lStartRec, lNumRec, oDP.ArrHigh, oDP.ArrLow, adwClose, nATRPeriods, adwATR) Then Exit Function

        If bLong = True Then

            For nLoop = lStartRec + nIndex To (lStartRec + lNumRec - 1)

                ' Entry compares the close with the entry channel ending at the previous bar, so
                ' the current bar's own high cannot block the breakout. Because this is an ElseIf
                ' chain, no exit is tested on the entry bar.
                If (bInTrade = False) And (adwClose(nLoop) > adwHighMaxIn(nLoop - 1)) Then
                    bInTrade = True

                    dwPositionPrice = adwClose(nLoop)
                    dwExitDollars = fExitSize * adwATR(nLoop)
                    ' The stop sits fExitSize ATRs below the entry close. For example, entry 100,
                    ' ATR 1.5 and size 2 give a stop of 97.
                    dwExitPrice = dwPositionPrice - dwExitDollars

                ElseIf bInTrade Then

                    dwProfit = adwClose(nLoop) - dwPositionPrice
                    ' Either a close below the prior bar's exit-channel low or a close at or under
                    ' the stop ends the trade. In the example, a close of 96.8 exits with a
                    ' recorded profit of -3.2.
                    If (adwClose(nLoop) < adwLowMinOut(nLoop - 1)) Or (adwClose(nLoop) <= dwExitPrice) Then
                        bInTrade = False
                        dwLastTrade = dwProfit
                    End If

                End If

                ' Each simulated bar receives the last closed profit, whether or not a trade is
                ' open. The series therefore changes only on exit bars and stays 0 until the first
                ' exit.
                afIndicator(nLoop) = dwLastTrade

            Next nLoop

        Else

            For nLoop = lStartRec + nIndex To (lStartRec + lNumRec - 1)

                ' Mirrors the long rules: entry on a close below the prior bar's entry-channel
                ' low, a stop fExitSize ATRs above the entry close, and profit counted as entry
                ' minus close.
                If (bInTrade = False) And (adwClose(nLoop) < adwLowMinIn(nLoop - 1)) Then
                    bInTrade = True

                    dwPositionPrice = adwClose(nLoop)
                    dwExitDollars = fExitSize * adwATR(nLoop)
                    dwExitPrice = dwPositionPrice + dwExitDollars

                ElseIf bInTrade Then

                    dwProfit = dwPositionPrice - adwClose(nLoop)
                    ' Exits on a close above the prior bar's exit-channel high or on a close at or
                    ' above the stop.
                    If (adwClose(nLoop) > adwHighMaxOut(nLoop - 1)) Or (adwClose(nLoop) >= dwExitPrice) Then
                        bInTrade = False
                        dwLastTrade = dwProfit
                    End If

                End If

                afIndicator(nLoop) = dwLastTrade

            Next nLoop

        End If

        indLastTrade = True

    End Function

End Class
