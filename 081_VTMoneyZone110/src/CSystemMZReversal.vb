' Produces reversal signals when the close recrosses one of the two money zone level arrays, using
' a money zone indicator built on each run from this system's parameters and line settings.
' CreateSignals works over the requested records without drawing, and CreatePlot covers every
' record and draws the zone first; both share RunSignals. A close that drops from above the long
' level to below it gives a short, and a close that rises from below the short level to above it
' gives a long. That is the reverse of how the breakout system reads the same arrays.
Imports ZenveLor

Public Class CSystemMZReversal
    Inherits ZenveLor.CSystemBase

    Public Sub New()
        MyBase.New()
        InitializeDescription("Money Zone Reversal", "MZReversal", "Short when the close falls back under the money zone high, long when it rises back over the zone low.")
        InitializeSystem(enuSystemClass.enuSystemClassOscillator)
        ' Positions 0 to 3 are copied by index onto the money zone indicator in RunSignals, so
        ' this order must match the indicator's. Use Developing defaults to 0, which selects the
        ' plain zone.
        InitializeParameters(5, New String() {"Size", "Unit", "Lookback EOD", "Lookback RT", "Use Developing"}, _
                             New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeBoolean}, _
                             New Single() {1, enuMoneyZoneUnit.enuMoneyZoneUnitTicksPerIncrement, 20, 2, 0})
        ' Each of the two lines' width, style and colour is copied by index onto the indicator, so
        ' the indicator needs at least two lines.
        InitializeDisplaySettings(2, New String() {"Zone High", "Zone Low"})
    End Sub


    ' *********************************************************************************
    '  Public Method:  WarmupPeriod()
    ' *********************************************************************************
    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer

        Const sPROC_NAME As String = "WarmupPeriod()"
        Dim sNativeStack As String = String.Empty

        Try

            ' No warm-up bars are requested; the signal loop never evaluates bar 0.
            Return 0

        Catch oExcept As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            Call modOTError.LogError(oExcept, Err.Number, Err.Description, _
                                          oExcept.StackTrace & vbNewLine & vbNewLine & _
                                           "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
        End Try

    End Function

    ' *********************************************************************************
    '  Public Method:  CreateSignals()
    ' *********************************************************************************
    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, _
                                       ByVal lEndRec As Integer, _
                                       ByVal oDP As ZenveLor.CNSDPBase, _
                                       ByVal oSignals As ZenveLor.CSignalsBase, _
                                       ByVal oIndicators As ZenveLor.CIndicatorLibBase)

        Const sPROC_NAME As String = "CreateSignals()"
        Dim sNativeStack As String = String.Empty

        Try

            ' With no plot and drawing off, only signals for lStartRec to lEndRec are added.
            Call RunSignals(oDP, oIndicators, lStartRec, lEndRec, oSignals, Nothing, False)

        Catch oExcept As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            Call modOTError.LogError(oExcept, Err.Number, Err.Description, _
                                          oExcept.StackTrace & vbNewLine & vbNewLine & _
                                           "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
        End Try

    End Sub

    ' *********************************************************************************
    '  Public Method:  CreatePlot()
    ' *********************************************************************************
    Public Overrides Sub CreatePlot(ByVal oDP As ZenveLor.CNSDPBase, _
                                    ByVal oSignals As ZenveLor.CSignalsBase, _
                                    ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
                                    ByVal oPlot As ZenveLor.CSystemPlotBase)

        Const sPROC_NAME As String = "CreatePlot()"
        Dim sNativeStack As String = String.Empty

        Try

            ' This covers every record and draws the zone. When NumRec is 0 the end is -1, so
            ' RunSignals returns at once.
            Call RunSignals(oDP, oIndicators, 0, oDP.NumRec - 1, oSignals, oPlot, True)

        Catch oExcept As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            Call modOTError.LogError(oExcept, Err.Number, Err.Description, _
                                          oExcept.StackTrace & vbNewLine & vbNewLine & _
                                           "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
        End Try


    End Sub


    ' *********************************************************************************
    '  Private Method:  RunSignals()
    ' *********************************************************************************
    Private Sub RunSignals(ByVal oDP As ZenveLor.CNSDPBase, _
                           ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
                           ByVal nStartRec As Integer, ByVal nEndRec As Integer, _
                           ByVal oSignals As ZenveLor.CSignalsBase, _
                           ByVal oPlot As ZenveLor.IOTSystemPlot, _
                           ByVal bPlot As Boolean)

        ' A reversed or empty range exits before any indicator is created.
        If nEndRec < nStartRec Then Exit Sub

        Dim afClose() As Single = oDP.ArrClose

        Dim afLongIndicator() As Single
        Dim afShortIndicator() As Single
        Dim bSeperateArrays As Boolean

        ' Create a Money Zone Indicator to get the up/down entry filter data... 
        Dim oMoneyZone As ZenveLor.CIndicatorBase
        ' A nonzero value picks the developing zone. The plain zone gets its percentage parameter
        ' set to 100, and the developing zone does not.
        If Me.ParameterValue(enuSYSTEM_PARAMETERS.USE_DEVELOPING) <> 0 Then
            oMoneyZone = New CDevelopingMoneyZone
        Else
            oMoneyZone = New CMoneyZone
            oMoneyZone.ParameterValue(enuMONEYZONE_PARAMETERS.PERCENTAGE) = 100
        End If

        For i As Integer = 0 To Me.ArrLineStyle.Length - 1
            oMoneyZone.ArrLineWidth(i) = Me.ArrLineWidth(i)
            oMoneyZone.ArrLineStyle(i) = Me.ArrLineStyle(i)
            oMoneyZone.ArrLineColor(i) = Me.ArrLineColor(i)
        Next

        ' Use Developing is not copied; it only decides which indicator class is built.
        oMoneyZone.ParameterValue(0) = Me.ParameterValue(0)
        oMoneyZone.ParameterValue(1) = Me.ParameterValue(1)
        oMoneyZone.ParameterValue(2) = Me.ParameterValue(2)
        oMoneyZone.ParameterValue(3) = Me.ParameterValue(3)

        ' If there are no valid entry filter arrays, then exit...
        If oMoneyZone.GetEntryFilterData(oDP, oIndicators, _
                                         afLongIndicator, _
                                         afShortIndicator, _
                                         bSeperateArrays) = False Then Exit Sub

        ' Plot the money zone in the system plot...
        If bPlot Then Call oMoneyZone.Plot(oDP, oIndicators, oPlot, Nothing)
        ' The local arrays outlive the indicator, so it is released here. A False from
        ' GetEntryFilterData above already returned with no plot and no signals.
        oMoneyZone = Nothing

        ' Find MQs...
        For i As Integer = Math.Max(1, nStartRec) To nEndRec

            ' New in ver 9.9.0 - look for reversals INSIDE the up/down money zone...
            If afClose(i - 1) > afLongIndicator(i - 1) And _
               afClose(i) < afLongIndicator(i) Then

                ' Each close is compared with the level on its own bar. With a long level of 100
                ' at i-1 and 101 at i, closes of 100.5 then 100.8 give a short, because 100.8 is
                ' below 101 even though the close rose. A moving level alone can therefore trigger
                ' the signal.
                Call oSignals.AddSignalToPlot(enuSignals.enuSignalsShort, i, afClose(i), enuPCDChartZone.enuChartZonePricePlot)

                ' Or look for money zone buy signal...
            ElseIf afClose(i - 1) < afShortIndicator(i - 1) And _
                   afClose(i) > afShortIndicator(i) Then

                ' The long test mirrors the short one on afShortIndicator. With the level at 95 on
                ' both bars, closes of 94.5 then 95.25 give a long at 95.25. The ElseIf keeps each
                ' bar to one signal with the short test checked first, and bar 0 never signals
                ' because both tests read i-1.
                Call oSignals.AddSignalToPlot(enuSignals.enuSignalsLong, i, afClose(i), enuPCDChartZone.enuChartZonePricePlot)

            End If

        Next


    End Sub

End Class
