' Produces long and short signals when price breaks through the two level arrays of a money zone
' indicator, which is built fresh on each run from this system's own parameters and line settings.
' CreateSignals runs over the requested record range without drawing, while CreatePlot covers
' every record and also draws the zone on the system plot. Both go through RunSignals, so the
' signal rules live in one place. A bar goes long when the previous low sat below the long level
' and the close ends above it, and goes short by the mirror test on the short level.
Imports ZenveLor

Public Class CSystemMZBreakout
    Inherits ZenveLor.CSystemBase

    Public Sub New()
        MyBase.New()
        InitializeDescription("Money Zone Breakout", "MZBreakout", "Long when the close breaks up through the money zone high, short when it breaks down through the zone low.")
        InitializeSystem(enuSystemClass.enuSystemClassTrend)
        ' RunSignals copies parameter positions 0 to 3 onto the money zone indicator by index and
        ' reads Use Developing through enuSYSTEM_PARAMETERS, so reordering this list changes what
        ' the indicator receives. The defaults are Size 1, Lookback EOD 20, Lookback RT 2 and Use
        ' Developing off.
        InitializeParameters(5, New String() {"Size", "Unit", "Lookback EOD", "Lookback RT", "Use Developing"}, _
                             New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeBoolean}, _
                             New Single() {1, enuMoneyZoneUnit.enuMoneyZoneUnitTicksPerIncrement, 20, 2, 0})
        ' There are two display lines, and RunSignals copies each line's width, style and colour
        ' onto the indicator at the same index, so the indicator must have at least as many lines.
        InitializeDisplaySettings(2, New String() {"Zone High", "Zone Low"})
    End Sub


    ' *********************************************************************************
    '  Public Method:  WarmupPeriod()
    ' *********************************************************************************
    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer

        Const sPROC_NAME As String = "WarmupPeriod()"
        Dim sNativeStack As String = String.Empty

        Try

            ' No warm-up bars are requested; RunSignals skips bar 0 on its own because its tests
            ' read the previous bar.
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

            ' No plot object is passed and drawing is off, so this call only adds signals for
            ' lStartRec to lEndRec.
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

            ' This covers records 0 to NumRec - 1 and draws the zone. With no records the end is
            ' -1, and RunSignals returns at once.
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

        ' An empty or reversed range produces nothing, and it returns before any indicator is
        ' built.
        If nEndRec < nStartRec Then Exit Sub

        Dim afClose() As Single = oDP.ArrClose
        Dim afHigh() As Single = oDP.ArrHigh
        Dim afLow() As Single = oDP.ArrLow

        Dim afLongIndicator() As Single
        Dim afShortIndicator() As Single
        Dim bSeperateArrays As Boolean

        ' Create a Money Zone Indicator to get the up/down entry filter data... 
        Dim oMoneyZone As ZenveLor.CIndicatorBase
        ' Any nonzero Use Developing value selects the developing zone. Otherwise the plain zone
        ' is used with its percentage parameter forced to 100; the developing zone is never given
        ' that setting.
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

        ' Only the first four parameters are copied, by position, so they must line up with the
        ' indicator's own order. Use Developing stays here as the class selector.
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
        ' The indicator is released once its arrays are filled and drawn, because the loop below
        ' reads only the local arrays. If GetEntryFilterData returns False above, the method exits
        ' before any plot or signal, and bSeperateArrays is never consulted.
        oMoneyZone = Nothing

        ' Find MQs...
        For i As Integer = Math.Max(1, nStartRec) To nEndRec

            ' Look for money zone buy signal...
            If afLow(i - 1) < afLongIndicator(i) And _
               afClose(i) > afLongIndicator(i) Then
                ' Long example: with a long level of 100 at bar i, a prior low of 99.5 and a close
                ' of 100.25, the bar goes long at 100.25. Because of the ElseIf a bar gets at most
                ' one signal, and long wins if both tests pass. And evaluates both comparisons
                ' every time.
                Call oSignals.AddSignalToPlot(enuSignals.enuSignalsLong, i, afClose(i), enuPCDChartZone.enuChartZonePricePlot)

                ' Or look for money zone sell signal...
            ElseIf afHigh(i - 1) > afShortIndicator(i) And _
                   afClose(i) < afShortIndicator(i) Then
                ' The short test mirrors the long one on afShortIndicator. With a level of 95, a
                ' prior high of 95.5 and a close of 94.75, the bar goes short at 94.75. Both tests
                ' read the level at bar i, not i-1, and the loop starts no earlier than bar 1
                ' because of the i-1 reads.
                Call oSignals.AddSignalToPlot(enuSignals.enuSignalsShort, i, afClose(i), enuPCDChartZone.enuChartZonePricePlot)

            End If

        Next


    End Sub

End Class
