' Builds long and short trade signals from a money zone indicator. RunSignals creates a
' CMoneyZone, copies this system's first five parameters and its line settings into it, and reads
' buy and sell filter arrays from it. It then passes each array, with the remaining parameters, to
' RunSystemSignal: once for longs and once for shorts. CreateSignals runs this over a requested
' bar range without plotting. CreatePlot runs it over every bar with plotting on, which also calls
' the indicator's Plot.
Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CSystemMZBounce
    Inherits CSystemBase

    Public Sub New()
        MyBase.New()
        InitializeDescription("Money Zone Bounce", "MZBounce", "Long when the price pulls back to the money zone high and bounces past the trigger; short when it rallies to the zone low and turns down.")
        InitializeSystem(enuSystemClass.enuSystemClassTrend)
        ' RunSignals reads these values by position: indices 0 to 4 go to the indicator, and
        ' indices 5 to 11 go to RunSystemSignal. Reordering or inserting a name here must be
        ' matched there.
        InitializeParameters(12, New String() {"Size", "Unit", "Lookback EOD", "Lookback RT", "Boundary", "Anchor Size (ATRs)", "Anchor Lookback", "ARM Level (ATRs)", "Cushion Size (ATRs)", "Trigger Distance (ATRs)", "Trigger Time", "ATR Periods"}, _
                             New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypePeriod}, _
                             New Single() {1, enuMoneyZoneUnit.enuMoneyZoneUnitTicksPerIncrement, 20, 2, enuMoneyZoneBoundaries.enuDefault, 1, 5, 0.5, 1, 0.5, 5, 14})
        ' RunSignals colours long trades with slot 0 and short trades with slot 1, and copies
        ' every slot's style into the indicator.
        InitializeDisplaySettings(2, New String() {"Zone High", "Zone Low"})
    End Sub

    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer

        Dim sCurrentMethodName As String = String.Empty
        Dim nMinBars As Integer

        Try

            ' Use the following code to set it when using a UserIndicator.
            nMinBars = 0

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentMethodName)

            Call LogError(ex, Err.Number, Err.Description, (ex.StackTrace & (ControlChars.CrLf & (ControlChars.CrLf & ("NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sCurrentMethodName)))), False)

        End Try

        ' Always 0, whatever afMaxParm holds, because the Try block only assigns the constant.
        Return nMinBars

    End Function

    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase)

        Dim sCurrentMethodName As String = String.Empty

        Try

            ' No plot object is passed and bPlot is False, so only signals for the given range are
            ' produced.
            RunSignals(oDP, oIndicators, lStartRec, lEndRec, oSignals, Nothing, False)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentMethodName)

            Call LogError(ex, Err.Number, Err.Description, (ex.StackTrace & (ControlChars.CrLf & (ControlChars.CrLf & ("NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sCurrentMethodName)))), False)

        End Try

    End Sub

    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)

        Dim sCurrentMethodName As String = String.Empty

        Try

            ' Covers the whole series. With no records the end is -1, so RunSignals leaves at its
            ' range guard.
            RunSignals(oDP, oIndicators, 0, oDP.NumRec - 1, oSignals, oPlot, True)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentMethodName)

            Call LogError(ex, Err.Number, Err.Description, (ex.StackTrace & (ControlChars.CrLf & (ControlChars.CrLf & ("NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sCurrentMethodName)))), False)

        End Try

    End Sub

    Private Sub RunSignals(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oSignals As CSignalsBase, ByVal oPlot As IOTSystemPlot, ByVal bPlot As Boolean)

        ' The bPlot parameter allows us to plot something in addition to making
        '   the signals if we wish, but we must do this only when told to (when bPlot = True)
        '   and otherwise not plot anything but just make our signals.

        Dim afBuyArray() As Single
        ' Filled by GetEntryFilterData. The buy array drives the long pass and the sell array the
        ' short pass.
        Dim afSellArray() As Single
        Dim nLoop As Integer
        Dim oSystemMZ As CIndicatorBase
        Dim bOK As Boolean

        ' An empty or inverted range makes no signals and no plot.
        If nEndRec < nStartRec Then
            Exit Sub
        End If

        ' A fresh indicator is built on every call, so no zone state carries over between runs.
        oSystemMZ = New CMoneyZone

        ' Turn off lEngine because we will be plotting from here.
        oSystemMZ.ParameterValue(oSystemMZ.NumParameters - 1) = 100

        ' Line Plot method settings that needs to be copied
        ' if you use the CMoneyZone.Plot method.
        For nLoop = 0 To Me.ArrLineStyle.Length - 1
            ' The loop is bounded by this system's style array. The indicator's width, style and
            ' colour arrays must hold at least as many entries.
            oSystemMZ.ArrLineWidth(nLoop) = Me.ArrLineWidth(nLoop)
            oSystemMZ.ArrLineStyle(nLoop) = Me.ArrLineStyle(nLoop)
            oSystemMZ.ArrLineColor(nLoop) = Me.ArrLineColor(nLoop)
        Next nLoop

        ' Setting non-optimized Parameter value that determined the Signal Indexes.
        oSystemMZ.ParameterValue(0) = Me.ParameterValue(0)
        ' Indices 0 to 4 (Size, Unit, Lookback EOD, Lookback RT, Boundary) map one to one onto the
        ' indicator's first five parameters.
        oSystemMZ.ParameterValue(1) = Me.ParameterValue(1)
        oSystemMZ.ParameterValue(2) = Me.ParameterValue(2)
        oSystemMZ.ParameterValue(3) = Me.ParameterValue(3)
        oSystemMZ.ParameterValue(4) = mafParamValue(4)

        ' On failure nothing is plotted and no signals are made. The bOK flag is not examined
        ' here.
        If oSystemMZ.GetEntryFilterData(oDP, oIndicators, afBuyArray, afSellArray, bOK) = False Then
            Exit Sub
        End If

        ' If we wanted to plot the MZ data on the main 
        '   chart as we make the signals..
        If bPlot Then
            ' The zone is drawn from the same indicator instance that produced the filter arrays,
            ' so the plotted lines match the signals.
            oSystemMZ.Plot(oDP, oIndicators, oPlot, Nothing)
        End If

        ' The indicator is released once its arrays are in hand. In both calls below,
        ' RunSystemSignal receives the parameters in this order: cushion (8), trigger distance
        ' (9), anchor size (5), anchor lookback (6), trigger time (10), ATR periods (11) and ARM
        ' level (7). The integer ones are rounded by CInt.
        oSystemMZ = Nothing

        ' Make Long Trades:
        RunSystemSignal(True, _
                 afBuyArray, _
                 oDP, oSignals, oPlot, _
                 bPlot, _
                 mafParamValue(8), _
                 mafParamValue(9), _
                 mafParamValue(5), _
                 CInt(mafParamValue(6)), _
                 CInt(mafParamValue(10)), _
                 CInt(mafParamValue(11)), _
                 Me.ArrLineColor(0), _
                 False, _
                 mafParamValue(7), _
                 False)

        ' Make Short Trades:
        RunSystemSignal(False, _
                 afSellArray, _
                 oDP, oSignals, oPlot, _
                 bPlot, _
                 mafParamValue(8), _
                 mafParamValue(9), _
                 mafParamValue(5), _
                 CInt(mafParamValue(6)), _
                 CInt(mafParamValue(10)), _
                 CInt(mafParamValue(11)), _
                 Me.ArrLineColor(1), _
                 False, _
                 mafParamValue(7), _
                 False)

    End Sub

End Class
