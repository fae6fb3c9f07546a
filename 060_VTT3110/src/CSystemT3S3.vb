Option Strict On
Option Explicit On

Public Class CSystemT3S3
    Inherits ZenveLor.CSystemBase

    'Amount of periods required to obtain the Cumulative RSI value
    Private mnPeriodsCumRSI As Integer

    'Amount of periods required to obtain the average of the Cumulative RSI value
    Private mnPeriodsCumRSIAvg As Integer

    'Amount of periods required to obtain the Exp Moving Avg of the price bar
    Private mnPeriodsEMA As Integer

    Public Sub New()
        MyBase.New()
        InitializeDescription("T3S3", "T3S3", "Long when the cumulative RSI is under 15 and the close is below its exponential moving average.")
        InitializeSystem(ZenveLor.enuSystemClass.enuSystemClassOscillator)
        InitializeParameters(3, New String() {"RSI Periods", "Cumulative Periods", "EMA Periods"}, _
            New ZenveLor.enuParamType() {ZenveLor.enuParamType.enuParamTypePeriod, ZenveLor.enuParamType.enuParamTypePeriod, ZenveLor.enuParamType.enuParamTypePeriod}, _
            New Single() {2, 3, 20})
    End Sub

    Private Sub ReadParameters(ByVal afParam() As Single)
        mnPeriodsCumRSI = CInt(afParam(0))
        mnPeriodsCumRSIAvg = CInt(afParam(1))
        mnPeriodsEMA = CInt(afParam(2))
    End Sub

    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim lRet As Integer
        Dim sErrorDescription As String

        sErrorDescription = String.Empty

        Try

            ReadParameters(afMaxParm)
            '//The warm up will be equal to the greatest val of both indicators
            '//used in this system
            If mnPeriodsEMA > (mnPeriodsCumRSI + mnPeriodsCumRSIAvg) Then
                ' The warm-up is the larger of the EMA period and the RSI period plus its
                ' averaging period. For example, EMA 20, RSI 2 and average 3 give 20.
                lRet = mnPeriodsEMA
            Else
                lRet = mnPeriodsCumRSI + mnPeriodsCumRSIAvg
            End If

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sErrorDescription)

            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorDescription, False)

        End Try

        Return lRet
    End Function


    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, _
                    ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, _
                    ByVal oIndicators As ZenveLor.CIndicatorLibBase)

        Dim sErrorDescription As String

        sErrorDescription = String.Empty

        Try

            Call RunSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators, Nothing, False)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sErrorDescription)

            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorDescription, False)

        End Try
    End Sub

    Public Overrides Sub CreatePlot(ByVal oDP As ZenveLor.CNSDPBase, _
                    ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
                    ByVal oPlot As ZenveLor.CSystemPlotBase)

        Dim sErrorDescription As String

        sErrorDescription = String.Empty

        Try

            ' Covers every record. With no records the end is -1, and RunSignals exits.
            Call RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sErrorDescription)

            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorDescription, False)

        End Try
    End Sub

    Private Sub RunSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, _
                           ByVal oDP As ZenveLor.CNSDPBase, _
                           ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
                           ByVal oPlot As ZenveLor.CSystemPlotBase, ByVal bPlot As Boolean)

        Dim nNumRec As Integer
        Dim afClose() As Single
        Dim nCumulativeRSI() As Single
        Dim nEMAClose() As Single
        Dim i As Integer

        nNumRec = lEndRec - lStartRec + 1
        ReadParameters(ArrParameterValue)

        ' Any period below one ends the run without signals.
        If nNumRec <= 0 Or mnPeriodsCumRSI < 1 Or _
            mnPeriodsCumRSIAvg < 1 Or mnPeriodsEMA < 1 Then Exit Sub
        If lEndRec < 0 Then Exit Sub
        If lStartRec < 0 Then Exit Sub
        If lStartRec > lEndRec Then Exit Sub

        'Make whatever we need to make
        afClose = oDP.ArrClose
        ' Both indicators are computed from record 0, so their smoothing history does not depend
        ' on lStartRec.
        If oIndicators.indExpMovAvg(0, lStartRec + nNumRec, afClose, _
             mnPeriodsEMA, nEMAClose) = False Then Exit Sub
        If indCumRSI(oIndicators, 0, lStartRec + nNumRec, afClose, _
             mnPeriodsCumRSI, mnPeriodsCumRSIAvg, nCumulativeRSI) = False Then Exit Sub

        'Compute the system to find those bars which would cause it's signals
        'and deposit it's markers into the indicator library

        For i = (lStartRec + WarmupPeriod(ArrParameterValue) - 1) To lEndRec
            ' The loop starts at lStartRec plus WarmupPeriod minus one, so changing the warm-up
            ' moves the first bar tested. A signal needs cumulative RSI under 15 and a close below
            ' its EMA.
            If nCumulativeRSI(i) < 15 _
               AndAlso afClose(i) < nEMAClose(i) Then
                oSignals.AddSignalToPlot(ZenveLor.enuSignals.enuSignalsLong, i, afClose(i), ZenveLor.enuPCDChartZone.enuChartZonePricePlot)
            End If
        Next i

    End Sub

    Private Shared Function indCumRSI(ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByVal afClose() As Single, _
                 ByVal nPeriods As Integer, ByVal nPeriodsCum As Integer, ByRef afCumRSI() As Single) As Boolean
        Dim lRec As Integer
        Dim afStdRSI() As Single
        Dim fDiffClose As Single
        Dim fCU As Single
        Dim fCD As Single
        Dim fSU As Single
        Dim fSD As Single
        Dim fRS As Single
        Dim i As Integer

        'PURPOSE: Computes a Cumulative RSI (Relative Strength Index)
        ' array called afStdRSI() for the stock.
        ' CRSI is a momentum oscillator useful for recognizing potential overbought
        ' (market is going to drop) and oversold (market is going to rise) turning points.
        ' http://www.traderslibrary.com/Store/Trading/rsi.aspx

        If nNumRec <= 0 Then Return False
        If (nStartRec + nNumRec - 1) < 0 Then Return False
        If (nStartRec + nNumRec) > afClose.Length Then Return False
        ' Here nPeriods is the RSI period, not the averaging period.
        If nPeriods > (nStartRec + nNumRec - 1) Or nPeriods <= 0 Then Return False

        'Make it so
        ReDim afStdRSI(nStartRec + nNumRec - 1), _
              afCumRSI(nStartRec + nNumRec - 1)

        ' Record 0 keeps an RSI of 0 and is included in the average that follows.
        For lRec = 1 To (nStartRec + nNumRec - 1)

            'Compute U/D
            fDiffClose = afClose(lRec) - afClose(lRec - 1)
            fCU = CSng(IIf(fDiffClose > 0, fDiffClose, 0))
            fCD = CSng(IIf(fDiffClose < 0, -fDiffClose, 0))

            'Compute RSI and average for each bar
            fSU = (fSU * (nPeriods - 1) + fCU) / nPeriods
            fSD = (fSD * (nPeriods - 1) + fCD) / nPeriods
            ' When the average loss is zero and there are gains, the RSI is 100. With neither,
            ' the previous ratio is kept.
            If fSD <> 0 Then
                fRS = fSU / fSD
            End If
            afStdRSI(lRec) = CSng(IIf(fSD = 0 AndAlso fSU <> 0, 100, 100 - 100 / (1 + fRS)))

        Next lRec

        'Mat the simple moving average of the afStdRS array which was generated
        'above and stuff that into the afCumRSI array.
        If oIndicators.indSimpleMovAvg(0, (nStartRec + nNumRec), _
             afStdRSI, nPeriodsCum, afCumRSI) = False Then Return False

        'Don't forget to mulitply the Cumulative RSI arr by the cumulative RSI periods multiplier
        For i = 0 To (nStartRec + nNumRec - 1)
            ' For a simple average, multiplying by the period gives the sum of the last
            ' nPeriodsCum RSI values. For example, 4, 5 and 6 average 5, and 5 * 3 = 15. The
            ' result can exceed 100.
            afCumRSI(i) = afCumRSI(i) * nPeriodsCum
        Next i

        'Return True on success
        Return True

    End Function

End Class
