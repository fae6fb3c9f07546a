' Builds a trend-class trading system that reads long and short entry levels from a money zone
' indicator and turns them into signals. CreateSignals and CreatePlot both go through RunSignals
' and differ only in the record range they pass and in whether anything is drawn. RunSignals
' creates a fresh CMoneyZone on each call and copies the first five parameters and the line
' settings onto it. It then takes the indicator's long and short arrays from GetEntryFilterData
' and calls RunSystemSignal once per side, long first.
Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CSystemMZBreakout2
    Inherits ZenveLor.CSystemBase

    Public Sub New()
        MyBase.New()
        InitializeDescription("Money Zone Breakout 2", "MZBreakout2", "Long when the price crosses the ARM above the money zone high and closes past the trigger before touching the cushion; short the same way below the zone low.")
        InitializeSystem(enuSystemClass.enuSystemClassTrend)
        ' Parameters are later read by position. Positions 0 to 4 (Size, Unit, the two lookbacks,
        ' Boundary) are the zone settings copied onto the indicator, and 5 to 11 go to
        ' RunSystemSignal. The Unit and Boundary defaults are enumeration values stored as Single.
        InitializeParameters(12, New String() {"Size", "Unit", "Lookback EOD", "Lookback RT", "Boundary", "Anchor Size (ATRs)", "Anchor Lookback", "ARM Level (ATRs)", "Cushion Size (ATRs)", "Trigger Distance (ATRs)", "Trigger Time", "ATR Periods"}, _
                             New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypePeriod}, _
                             New Single() {1, enuMoneyZoneUnit.enuMoneyZoneUnitTicksPerIncrement, 20, 2, enuMoneyZoneBoundaries.enuDefault, 1, 5, 0.5, 1, 0.5, 5, 14})
        ' Two display slots: color 0 goes with the long pass, color 1 with the short pass, and
        ' each slot's width, style and color are copied onto the indicator.
        InitializeDisplaySettings(2, New String() {"Zone High", "Zone Low"})
    End Sub

    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Const sPROC_NAME As String = "WarmupPeriod"

        Dim sNATIVE_STACK As String = String.Empty

        Try

            Return 0

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNATIVE_STACK)

            ' The When filter runs before the stack unwinds, while Marshal.GetExceptionPointers
            ' still describes the exception. An exception the filter rejects propagates to the
            ' caller; one it accepts is logged with the native stack text appended, and the
            ' function then returns the default 0.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNATIVE_STACK, False)

        End Try

    End Function
    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, _
                                       ByVal lEndRec As Integer, _
                                       ByVal oDP As CNSDPBase, _
                                       ByVal oSignals As CSignalsBase, _
                                       ByVal oIndicators As CIndicatorLibBase)
        Const sPROC_NAME As String = "CreateSignals"

        Dim sNATIVE_STACK As String = String.Empty

        Try

            ' Signals only: no plot object is passed and bPlot is False, so neither the zone nor
            ' the signals are drawn.
            RunSignals(oDP, oIndicators, lStartRec, lEndRec, oSignals, Nothing, False)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNATIVE_STACK)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNATIVE_STACK, False)

        End Try

    End Sub
	Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, _
									ByVal oSignals As CSignalsBase, _
									ByVal oIndicators As CIndicatorLibBase, _
									ByVal oPlot As CSystemPlotBase)
        Const sPROC_NAME As String = "CreatePlot"

        Dim sNATIVE_STACK As String = String.Empty

        Try
            ' Plotting always spans every record, 0 to NumRec - 1, whatever range was used for
            ' signals.
            RunSignals(oDP, oIndicators, 0, oDP.NumRec - 1, oSignals, oPlot, True)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNATIVE_STACK)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNATIVE_STACK, False)

        End Try

    End Sub
    Private Sub RunSignals(ByVal oDP As CNSDPBase, _
						   ByVal oIndicators As CIndicatorLibBase, _
						   ByVal nStartRec As Integer, _
						   ByVal nEndRec As Integer, _
						   ByVal oSignals As CSignalsBase, _
						   ByVal oPlot As IOTSystemPlot, _
						   ByVal bPlot As Boolean)

        Const sPROC_NAME As String = "RunSignals"

        ' The record range is used only for this check: an end before the start returns before the
        ' indicator is built, so nothing is signalled or plotted.
        If nEndRec < nStartRec Then Exit Sub

        Dim oMoneyZone As CIndicatorBase
        Dim afEntryLongIndicator() As Single
        Dim afEntryShortIndicator() As Single
        Dim bSeperateArrays As Boolean
        Dim i As Integer
        Dim bRes As Boolean

        oMoneyZone = New CMoneyZone
        ' The indicator's last parameter is fixed at 100 right after construction, before the line
        ' settings and zone parameters are copied over.
        oMoneyZone.ParameterValue(oMoneyZone.NumParameters - 1) = 100

        With oMoneyZone
            ' An empty slot array skips the copy and leaves the indicator's own settings.
            ' Otherwise the indicator needs at least as many slots as this system's two.
            If Me.ArrLineStyle.Length <> 0 Then
                For i = 0 To Me.ArrLineStyle.Length - 1
                    .ArrLineWidth(i) = Me.ArrLineWidth(i)
                    .ArrLineStyle(i) = Me.ArrLineStyle(i)
                    .ArrLineColor(i) = Me.ArrLineColor(i)
                Next i
            End If
        End With

        ' Zone settings 0 to 4 are copied position for position, so the indicator builds its zone
        ' from the same Size, Unit, lookbacks and Boundary set on this system.
        oMoneyZone.ParameterValue(0) = Me.ParameterValue(0)
        oMoneyZone.ParameterValue(1) = Me.ParameterValue(1)
        oMoneyZone.ParameterValue(2) = Me.ParameterValue(2)
        oMoneyZone.ParameterValue(3) = Me.ParameterValue(3)
        oMoneyZone.ParameterValue(4) = mafParamValue(4)

        bRes = oMoneyZone.GetEntryFilterData(oDP, _
                                            oIndicators, _
                                            afEntryLongIndicator, _
                                            afEntryShortIndicator, _
                                            bSeperateArrays)
        ' A False result ends the run before any plotting or signalling.
        If Not bRes Then Exit Sub

        If bPlot Then
            ' Only in plot mode; the indicator draws onto oPlot with no signals object.
            Call oMoneyZone.Plot(oDP, oIndicators, oPlot, Nothing)
        End If

        oMoneyZone = Nothing

        ' Long pass. The settings go in the order Cushion Size (8), Trigger Distance (9), Anchor
        ' Size (5), Anchor Lookback (6), Trigger Time (10), ATR Periods (11), then color slot 0, a
        ' True flag, ARM Level (7) and a False flag. Keep this order if parameters are renumbered.
        Call RunSystemSignal(True, _
                           afEntryLongIndicator, _
                           oDP, _
                           oSignals, _
                           oPlot, _
                           bPlot, _
                           mafParamValue(8), _
                           mafParamValue(9), _
                           mafParamValue(5), _
                           mafParamValue(6), _
                           mafParamValue(10), _
                           mafParamValue(11), _
                           ArrLineColor(0), _
                           True, _
                           mafParamValue(7), _
                           False)

        ' The short pass takes the same settings and flags; only the leading False, the short
        ' array and color slot 1 differ.
        Call RunSystemSignal(False, _
                  afEntryShortIndicator, _
                  oDP, _
                  oSignals, _
                  oPlot, _
                  bPlot, _
                  mafParamValue(8), _
                  mafParamValue(9), _
                  mafParamValue(5), _
                  mafParamValue(6), _
                  mafParamValue(10), _
                  mafParamValue(11), _
                  ArrLineColor(1), _
                  True, _
                  mafParamValue(7), _
                  False)

    End Sub


End Class
