' Builds an oscillator-class system that turns money zone levels into reversal signals rather than
' breakouts. CreateSignals covers a given record range without drawing, CreatePlot covers every
' record and draws, and both go through RunSignals. RunSignals builds a new CMoneyZone per call,
' mirrors the zone parameters and line settings onto it, reads its long and short arrays, then
' calls RunSystemSignal twice. Parameters, defaults and indicator set-up match CSystemMZBreakout2.
' What changes is which array, color and flags each RunSystemSignal call receives.
Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CSystemMZReversal2
    Inherits ZenveLor.CSystemBase

    Public Sub New()
        MyBase.New()
        InitializeDescription("Money Zone Reversal 2", "MZReversal2", "Long when the price turns up from the money zone low through the ARM and closes past the trigger; short when it turns down from the zone high.")
        ' Classed as an oscillator rather than a trend system, although the twelve parameters
        ' below and their defaults are identical to the breakout system's.
        InitializeSystem(enuSystemClass.enuSystemClassOscillator)
        InitializeParameters(12, New String() {"Size", "Unit", "Lookback EOD", "Lookback RT", "Boundary", "Anchor Size (ATRs)", "Anchor Lookback", "ARM Level (ATRs)", "Cushion Size (ATRs)", "Trigger Distance (ATRs)", "Trigger Time", "ATR Periods"}, _
                             New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypePeriod}, _
                             New Single() {1, enuMoneyZoneUnit.enuMoneyZoneUnitTicksPerIncrement, 20, 2, enuMoneyZoneBoundaries.enuDefault, 1, 5, 0.5, 1, 0.5, 5, 14})
        InitializeDisplaySettings(2, New String() {"Zone High", "Zone Low"})
    End Sub

    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Const sPROC_NAME As String = "WarmupPeriod"

        Dim sNATIVE_STACK As String = String.Empty

        Try

            Return 0

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNATIVE_STACK)

            ' Accepted exceptions are logged with the native stack text gathered by the When
            ' filter, which runs before unwinding; the function then returns 0. Rejected
            ' exceptions propagate.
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

            ' No plot object and bPlot False, so this produces signals only.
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
            ' Drawing always spans all records, 0 to NumRec - 1.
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

        ' The range is used only for this check: an end before the start means no indicator, no
        ' plot and no signals.
        If nEndRec < nStartRec Then Exit Sub

        Dim oMoneyZone As CIndicatorBase
        Dim afEntryLongIndicator() As Single
        Dim afEntryShortIndicator() As Single
        Dim bSeperateArrays As Boolean
        Dim i As Integer
        Dim bRes As Boolean

        oMoneyZone = New CMoneyZone
        ' The indicator's last parameter is fixed at 100 on every run, before the copies below.
        oMoneyZone.ParameterValue(oMoneyZone.NumParameters - 1) = 100

        With oMoneyZone
            ' An empty slot array skips the copy; otherwise the indicator must have at least as
            ' many slots as this system's two.
            If Me.ArrLineStyle.Length <> 0 Then
                For i = 0 To Me.ArrLineStyle.Length - 1
                    .ArrLineWidth(i) = Me.ArrLineWidth(i)
                    .ArrLineStyle(i) = Me.ArrLineStyle(i)
                    .ArrLineColor(i) = Me.ArrLineColor(i)
                Next i
            End If
        End With

        ' Parameters 0 to 3 are read through ParameterValue and parameter 4 from mafParamValue;
        ' all five land in the indicator's matching positions.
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
        ' Stops before plotting or signalling if the indicator returns False.
        If Not bRes Then Exit Sub

        If bPlot Then
            Call oMoneyZone.Plot(oDP, oIndicators, oPlot, Nothing)
        End If

        oMoneyZone = Nothing

        ' This call keeps the leading True flag but receives the short array and color slot 1,
        ' with False after the color and True after ARM Level. At these positions the breakout
        ' system passes the long array, color 0, True and False. The settings order (8, 9, 5, 6,
        ' 10, 11, then 7) is unchanged.
        Call RunSystemSignal(True, _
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
                           False, _
                           mafParamValue(7), _
                           True)

        ' The leading False is paired with the long array and color slot 0, with the same flags as
        ' the first call.
        Call RunSystemSignal(False, _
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
          False, _
          mafParamValue(7), _
          True)

    End Sub


End Class
