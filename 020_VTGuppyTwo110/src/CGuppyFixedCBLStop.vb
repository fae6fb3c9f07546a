' Provides a protective stop that is set once, at the countback line of the entry bar, and then
' never moves. CalculateExit computes that level, rounds it to the tick size and scans forward for
' the first bar whose price touches it. It reports the exit through tExitInfo. Plot recomputes
' countback lines over the whole series and draws the level from entry to exit for each trade the
' signal set returns. Both paths pass Count to the countback calculation.
Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CGuppyFixedCBLStop
    Inherits CStopBase

    Public Sub New()
        InitializeDescription("Guppy Fixed CBL Stop", "GuppyFixedCBL", "Stop fixed at entry at the countback line of the entry bar.")
        InitializeParameters(0, "Count", enuParamType.enuParamTypeInteger, 3)
        InitializeDisplaySettings(1, New String() {"Fixed CBL Stop"})
        InitializeStop(False, True, enuPriceUnit.enuPriceUnitNone, True, True, False, INSStops.enuEntryCalcOptions.enuHighLow, False)
    End Sub

    Public Overrides Sub CalculateExit(ByVal bLong As Boolean, ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal fEntryPrice As Single, ByVal bCloseThruStop As Boolean, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short, ByRef tExitInfo As INSStops.TypeExitInfo)
        Dim sNativeInfo As String = String.Empty

        Try
            Dim afCBL() As Single
            Dim afCloseHi() As Single, afCloseLo() As Single
            ReDim afCBL(0 To oDP.NumRec - 1)
            Dim afHigh() As Single, afLow() As Single
            Dim lRec As Integer, lExitBar As Integer, lLastRec As Integer
            'Setup the data arrays
            If bCloseThruStop Then
                afHigh = oDP.ArrClose
                afLow = oDP.ArrClose
            Else
                afHigh = oDP.ArrHigh
                afLow = oDP.ArrLow
            End If

            ' mbUseClosePrice separately chooses the series the countback line is built from, so
            ' the level and the touch test may use different prices.
            If mbUseClosePrice Then
                afCloseHi = oDP.ArrClose
                afCloseLo = oDP.ArrClose
            Else
                afCloseHi = oDP.ArrHigh
                afCloseLo = oDP.ArrLow
            End If

            If bLong Then
                ' CBL for longs
                CGuppyCBL.CalculateCountback(lEntryRec, 1, afCloseLo, CInt(ParameterValue(0)), False, afCBL)
                ' No countback level at the entry bar: the stop stays inactive.
                If afCBL(lEntryRec) = 0 Then
                    tExitInfo.bActive = False
                    Exit Sub
                End If
                ' The current and next loss levels are equal because the level stays fixed for the
                ' life of the trade.
                tExitInfo.fCurrentLossLevel = RoundLevel(afCBL(lEntryRec), oDP.TickSize)
                tExitInfo.fNextLossLevel = tExitInfo.fCurrentLossLevel
                tExitInfo.bActive = True

                ' The incoming nExitBar bounds the scan, and it stays unchanged if no bar touches
                ' the level. With a level of 49.50 and later lows of 50.10, 49.80 and 49.50, the
                ' third bar exits because equality counts.
                For lRec = lEntryRec + 1 To tExitInfo.nExitBar
                    If afLow(lRec) <= tExitInfo.fCurrentLossLevel Then
                        ' Exit found
                        tExitInfo.nExitBar = lRec
                        tExitInfo.nSigExit = enuStops.enuStopFixedLoss
                        Exit Sub
                    End If
                Next lRec
            Else
                ' CBL for shorts
                CGuppyCBL.CalculateCountback(lEntryRec, 1, afCloseHi, CInt(ParameterValue(0)), True, afCBL)
                ' No countback level at the entry bar: the stop stays inactive.
                If afCBL(lEntryRec) = 0 Then
                    tExitInfo.bActive = False
                    Exit Sub
                End If
                tExitInfo.fCurrentLossLevel = RoundLevel(afCBL(lEntryRec), oDP.TickSize)
                tExitInfo.fNextLossLevel = tExitInfo.fCurrentLossLevel
                tExitInfo.bActive = True

                For lRec = lEntryRec + 1 To tExitInfo.nExitBar
                    If afHigh(lRec) >= tExitInfo.fCurrentLossLevel Then
                        ' Exit found
                        tExitInfo.nExitBar = lRec
                        tExitInfo.nSigExit = enuStops.enuStopFixedLoss
                        Exit Sub
                    End If
                Next lRec

            End If
        Catch oExc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(oExc, Err.Number, Err.Description, oExc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Sub

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short)
        Dim sNativeInfo As String = String.Empty

        Try
            Dim afCBLhi() As Single, afCBLlo() As Single
            Dim afHigh() As Single, afLow() As Single
            Dim lEntryRec As Integer, lExitRec As Integer, lLineStyle As Integer, lNextRec As Integer
            Dim fLevel As Single, bLong As Boolean
            Dim bNextTrade As Boolean
            Dim fStopLevel As Single

            'Setup the data arrays
            ReDim afCBLhi(0 To oDP.NumRec - 1)
            ReDim afCBLlo(0 To oDP.NumRec - 1)

            If oDP.NumRec <= 0 Then Exit Sub

            If mbUseClosePrice Then
                afHigh = oDP.ArrClose
                afLow = oDP.ArrClose
            Else
                afHigh = oDP.ArrHigh
                afLow = oDP.ArrLow
            End If

            ' Whole-series lines are built because Plot serves every trade, and each trade reads
            ' only its own entry bar's value.
            CGuppyCBL.CalculateCountback(0, oDP.NumRec, afHigh, CInt(ParameterValue(0)), True, afCBLhi)
            CGuppyCBL.CalculateCountback(0, oDP.NumRec, afLow, CInt(ParameterValue(0)), False, afCBLlo)

            ' The first call asks for trades from record 0, and later calls resume from the
            ' lNextRec returned, until GetNextTrade returns False.
            bNextTrade = oSignals.GetNextTrade(0, lEntryRec, lExitRec, lNextRec, lLineStyle, fLevel, bLong)

            Do While bNextTrade
                If bLong Then
                    fStopLevel = RoundLevel(afCBLlo(lEntryRec), oDP.TickSize)
                Else
                    fStopLevel = RoundLevel(afCBLhi(lEntryRec), oDP.TickSize)
                End If

                ' Draws a flat line at the rounded entry-bar level from entry to exit, using
                ' display slot 0.
                oPlot.PlotPriceLine(lEntryRec, fStopLevel, lExitRec, fStopLevel, manLineColor(0), manLineStyle(0), manLineWidth(0))

                bNextTrade = oSignals.GetNextTrade(lNextRec, lEntryRec, lExitRec, lNextRec, lLineStyle, fLevel, bLong)
            Loop

        Catch oExc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(oExc, Err.Number, Err.Description, oExc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Sub

    Public Overrides ReadOnly Property Summary() As String
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                Return "Guppy Fixed CBL Stop"

            Catch oExc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(oExc, Err.Number, Err.Description, oExc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

            End Try
            Return Nothing
        End Get
    End Property


#If Not ccLambda Then
    Private Sub InitCBL(ByVal oDP As CNSDPBase, ByVal nEntryRec As Integer, ByVal bLong As Boolean, ByRef afCBLevel() As Single)
        Dim lCountBack As Integer
        lCountBack = CInt(ParameterValue(0))
    End Sub
#End If
End Class
