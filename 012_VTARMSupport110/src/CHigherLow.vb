Imports ZenveLor

''' <summary>
''' The Higher Low Indicator (052's HLLH_Long and HLLH_Short) over CPivots' pivots of the closes,
''' a reversal confirmed once the close moves Sensitivity ATRs past the developing pivot. Where a
''' new low pivot is above the one before it (with Anchor, that one also below the one before it),
''' which lies within Lookback bars, and the last high pivot stands more than Minimum Hump ATRs
''' over it, the long line holds the rise of the low; the short line holds the fall of a lower high
''' found the same way.
''' </summary>
Public Class CHigherLow
    Inherits CIndicatorBase

    ' The pivots kept in each direction.
    Private Const PIVOT_COUNT As Integer = 3

    Public Sub New()
        InitializeDescription("Higher Low Indicator", "HLLH", "The rise of a higher low pivot (long) and the fall of a lower high pivot (short) within the lookback, in price.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeZeroBased)
        InitializeParameters(5, New String() {"Sensitivity", "ATR Periods", "Anchor", "Lookback", "Minimum Hump"}, New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeBoolean, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeFloat}, New Single() {1, 10, 1, 40, 0})
        InitializeDisplaySettings(2, New String() {"Higher Low", "Lower High"})
    End Sub

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)
        Dim sNSErrorDescription As String = String.Empty
        Try
            Dim afLong() As Single = Nothing, afShort() As Single = Nothing, bSeperateArrays As Boolean
            If Not GetEntryFilterData(oDP, oIndicators, afLong, afShort, bSeperateArrays) Then Exit Sub
            oPlot.PlotFullIndicator(0, oDP.NumRec - 1, afLong, Me.ArrLineColor(0), Me.ArrLineStyle(0), Me.ArrLineWidth(0), afShort, afLong)
            oPlot.PlotFullIndicator(0, oDP.NumRec - 1, afShort, Me.ArrLineColor(1), Me.ArrLineStyle(1), Me.ArrLineWidth(1), afShort, afLong)
            oPlot.PlotFullScaleAuto(afShort, afLong)
        Catch oEx As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNSErrorDescription) = True
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNSErrorDescription, False)
        End Try
    End Sub

    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
        Dim sNSErrorDescription As String = String.Empty
        Try
            Dim nPivotType As Integer, fNewPivot As Single, nNewPivotBar As Integer, bSignal As Boolean
            Dim anLowBar(PIVOT_COUNT) As Integer, afLowPivot(PIVOT_COUNT) As Single
            Dim anHighBar(PIVOT_COUNT) As Integer, afHighPivot(PIVOT_COUNT) As Single
            Dim afHigh() As Single = oDP.ArrHigh, afLow() As Single = oDP.ArrLow, afClose() As Single = oDP.ArrClose
            Dim afATR() As Single = Nothing
            Dim nStart As Integer = Math.Max(1, CInt(ParameterValue(1)))
            Dim bAnchor As Boolean = ParameterValue(2) <> 0
            Dim nLookback As Integer = CInt(ParameterValue(3))

            bSeperateArrays = True
            ReDim afLongIndicator(oDP.NumRec - 1)
            ReDim afShortIndicator(oDP.NumRec - 1)
            If oDP.NumRec <= nStart Then Return False
            If Not oIndicators.indWildersVolatility(0, oDP.NumRec, afHigh, afLow, afClose, CInt(ParameterValue(1)), afATR) Then Return False

            CPivots.bInitializePivots(afHigh, afLow, afClose, nPivotType, fNewPivot, nNewPivotBar, anLowBar, afLowPivot, anHighBar, afHighPivot, bSignal, PIVOT_COUNT, nStart)
            For nBar As Integer = nStart To oDP.NumRec - 1
                CPivots.bCalculatePivots(afHigh(nBar), afLow(nBar), afClose(nBar), afClose, nBar, nPivotType, fNewPivot, nNewPivotBar, anLowBar, afLowPivot, anHighBar, afHighPivot, ParameterValue(0), bSignal, afATR)
                If bSignal Then
                    ' A confirmed reversal marks one bar: the signal is then spent until the next.
                    If nPivotType = 1 AndAlso afLowPivot(0) > afLowPivot(1) AndAlso (Not bAnchor OrElse afLowPivot(1) < afLowPivot(2)) AndAlso anLowBar(1) > nBar - nLookback AndAlso afHighPivot(0) - afLowPivot(0) > ParameterValue(4) * afATR(nBar) Then
                        afLongIndicator(nBar) = afLowPivot(0) - afLowPivot(1)
                        bSignal = False
                    ElseIf nPivotType = -1 AndAlso afHighPivot(0) < afHighPivot(1) AndAlso (Not bAnchor OrElse afHighPivot(1) > afHighPivot(2)) AndAlso anHighBar(1) > nBar - nLookback AndAlso afHighPivot(0) - afLowPivot(0) > ParameterValue(4) * afATR(nBar) Then
                        afShortIndicator(nBar) = afHighPivot(0) - afHighPivot(1)
                        bSignal = False
                    End If
                End If
            Next nBar
            Return True
        Catch oEx As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNSErrorDescription) = True
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNSErrorDescription, False)
        End Try
    End Function
End Class
