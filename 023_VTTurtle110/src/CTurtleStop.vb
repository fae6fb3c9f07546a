' Implements a channel-breakout trailing stop: a long exits when its price reaches the lowest low
' of the lookback, and a short exits when its price reaches the highest high. CalculateExit and
' Plot each build the same highest-high and lowest-low arrays over the Lookback parameter. In
' both, the level used on a bar is the previous bar's channel value rounded to the tick size.
' CalculateExit walks one trade and writes the levels and exit bar into the caller's TypeExitInfo,
' while Plot walks every trade from the signals object and draws that level across it.
Option Strict On
Option Explicit On
Imports ZenveLor

Public Class CTurtleStop
    Inherits ZenveLor.CStopBase

    Public Sub New()
        InitializeDescription("Turtle Stop", "TurtleStop", "Exits longs through the lowest low and shorts through the highest high of the lookback.")
        ' Lookback is parameter 0 with a default of 10, and every method reads it through
        ' CInt(ParameterValue(0)).
        InitializeParameters(0, "Lookback", enuParamType.enuParamTypePeriod, 10)
        InitializeDisplaySettings(1, New String() {"Turtle Stop"})
        InitializeStop(False, True, enuPriceUnit.enuPriceUnitNone, False, True, False, INSStops.enuEntryCalcOptions.enuHighLow, False)
    End Sub
    ''' <summary>
    ''' Scans bar indexes from lEntryRec to the incoming nExitBar. The first bar whose test price
    ''' reaches the stop becomes nExitBar, with nSigExit set to enuStopProfitTrail; if no bar does,
    ''' nExitBar is left as given.
    ''' </summary>
    Public Overrides Sub CalculateExit(ByVal bLong As Boolean, ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal fEntryPrice As Single, ByVal bCloseThruStop As Boolean, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short, ByRef tExitInfo As ZenveLor.INSStops.TypeExitInfo)

        'Parameters:		0 - LookBackOpen	Type:Integer

        Dim afLast() As Single
        Dim lEntryBar As Integer
        Dim lBar As Integer
        Dim fHigh() As Single
        Dim afLow2() As Single
        Dim lExitBar As Integer
        Dim sMsg As String = String.Empty

        Try

            ReDim fHigh(oDP.NumRec - 1)
            ReDim afLow2(oDP.NumRec - 1)
            ' The incoming exit bar bounds the scan, and it is overwritten only when the stop is
            ' hit.
            lExitBar = tExitInfo.nExitBar

            ' With no more records than the lookback the channel cannot be filled, so tExitInfo is
            ' returned untouched.
            If oDP.NumRec <= CInt(ParameterValue(0)) Then GoTo ExitProc
            lEntryBar = lExitBar - lEntryRec
            ' A positive lEntryRec is required because the starting level is read from index
            ' lEntryRec - 1.
            If lEntryRec <= 0 Then GoTo ExitProc

            ' A failed indicator call also leaves tExitInfo unchanged.
            If Not oIndicators.indHighestHigh(0, oDP.NumRec, oDP.ArrHigh(), CInt(ParameterValue(0)), fHigh) Then GoTo ExitProc
            If Not oIndicators.indLowestLow(0, oDP.NumRec, oDP.ArrLow(), CInt(ParameterValue(0)), afLow2) Then GoTo ExitProc

            If bLong Then
                ' With bCloseThruStop only a close at or below the stop exits; otherwise the bar's
                ' low touching it is enough.
                If bCloseThruStop Then
                    afLast = oDP.ArrClose()
                Else : afLast = oDP.ArrLow()
                End If

                ' Seeds both levels with the channel of the bar before entry, so the first bar is
                ' tested against it.
                tExitInfo.fCurrentLossLevel = afLow2(lEntryRec - 1)
                tExitInfo.fNextLossLevel = afLow2(lEntryRec - 1)

                ' Each pass rolls the level forward, so bar lBar is tested against the rounded
                ' channel of bar lBar - 1. For example, with an entry at record 50, bar 50 is
                ' tested against afLow2(49) and bar 51 against afLow2(50).
                For lBar = lEntryRec To lExitBar
                    tExitInfo.fCurrentLossLevel = RoundLevel(tExitInfo.fNextLossLevel, oDP.TickSize)
                    tExitInfo.fNextLossLevel = RoundLevel(afLow2(lBar), oDP.TickSize)
                    ' Equality counts, so a price exactly at the level exits.
                    If afLast(lBar) <= tExitInfo.fCurrentLossLevel Then
                        tExitInfo.nExitBar = lBar
                        tExitInfo.nSigExit = enuStops.enuStopProfitTrail
                        GoTo ExitProc
                    End If
                Next lBar
            Else
                If bCloseThruStop Then
                    afLast = oDP.ArrClose()
                Else : afLast = oDP.ArrHigh()
                End If

                ' The short side mirrors the long side, using highs or closes against the highest
                ' high.
                tExitInfo.fCurrentLossLevel = fHigh(lEntryRec - 1)
                tExitInfo.fNextLossLevel = fHigh(lEntryRec - 1)

                For lBar = lEntryRec To lExitBar
                    tExitInfo.fCurrentLossLevel = RoundLevel(tExitInfo.fNextLossLevel, oDP.TickSize)
                    tExitInfo.fNextLossLevel = RoundLevel(fHigh(lBar), oDP.TickSize)
                    If afLast(lBar) >= tExitInfo.fCurrentLossLevel Then
                        tExitInfo.nExitBar = lBar
                        tExitInfo.nSigExit = enuStops.enuStopProfitTrail
                        GoTo ExitProc
                    End If
                Next lBar
            End If

ExitProc:
            Exit Sub

        Catch exc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, False)
        End Try
    End Sub

    ''' <summary>
    ''' Draws, for each trade the signals object returns, the same rolled stop level that
    ''' CalculateExit tests, from the trade's entry bar to its exit bar.
    ''' </summary>
    Public Overrides Sub Plot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotBase, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short)

        'Parameters:		0 - LookBackOpen	Type:Integer


        Dim fHigh() As Single
        Dim lEntryBar As Integer
        Dim lExitBar As Integer
        Dim fLevel As Single
        Dim bLong As Boolean
        Dim lEntryRec As Integer
        Dim nSignal As Integer
        Dim bTrade As Boolean
        Dim fLow() As Single
        Dim lBarLoop As Integer
        Dim lLow() As Single
        Dim lHigh() As Single
        Dim sMsg As String = String.Empty

        Try

            ReDim fHigh(oDP.NumRec - 1)
            ReDim lLow(oDP.NumRec - 1)
            ReDim fLow(oDP.NumRec - 1)
            ReDim lHigh(oDP.NumRec - 1)


            If oDP.NumRec <= CInt(ParameterValue(0)) Then GoTo ExitProc
            bTrade = oSignals.GetNextTrade(0, lEntryBar, lExitBar, nSignal, lEntryRec, fLevel, bLong)
            ' Only the first trade can enter at record 0 (entries only move forward). It is skipped
            ' rather than ending the plot, as CalculateExit gives it no stop.
            If bTrade And lEntryBar = 0 Then bTrade = oSignals.GetNextTrade(lExitBar, lEntryBar, lExitBar, nSignal, lEntryRec, fLevel, bLong)
            ' Ends the plot when there is no trade, or when the entry is still at record 0.
            If lEntryBar <= 0 Then GoTo ExitProc

            If Not oIndicators.indHighestHigh(0, oDP.NumRec, oDP.ArrHigh, CInt(ParameterValue(0)), fHigh) Then GoTo ExitProc
            If Not oIndicators.indLowestLow(0, oDP.NumRec, oDP.ArrLow(), CInt(ParameterValue(0)), lLow) Then GoTo ExitProc

            ' Shifts both channels forward one bar so each plotted value matches the level tested
            ' on that bar; index 0 keeps its default and is not drawn.
            For lBarLoop = 1 To oDP.NumRec - 1
                fLow(lBarLoop) = RoundLevel(lLow(lBarLoop - 1), oDP.TickSize)
                lHigh(lBarLoop) = RoundLevel(fHigh(lBarLoop - 1), oDP.TickSize)

            Next lBarLoop

            Do While bTrade
                If bLong = True Then
                    oPlot.PlotPriceIndicator(lEntryBar, lExitBar, fLow, manLineColor(0), LineStyle(0), LineWidth(0))
                Else
                    oPlot.PlotPriceIndicator(lEntryBar, lExitBar, lHigh, manLineColor(0), manLineStyle(0), manLineWidth(0))
                End If
                ' Passing the previous exit bar moves the search forward to the next trade.
                bTrade = oSignals.GetNextTrade(lExitBar, lEntryBar, lExitBar, nSignal, lEntryRec, fLevel, bLong)
            Loop

ExitProc:
            Exit Sub

        Catch exc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, False)
        End Try
    End Sub


    ''' <summary>
    ''' If an exception is caught and logged, Exit Property returns Nothing instead of the text.
    ''' </summary>
    Public Overrides ReadOnly Property Summary() As String
        Get
            Dim sMsg As String = String.Empty
            Try
                Dim fATRTimes As Single

                fATRTimes = ParameterValue(0)
                Return "Turtle stop with a Lookback of " & Format$(fATRTimes) & " points."
            Catch exc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
                modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, False)
                Exit Property
            End Try
        End Get
    End Property


End Class
