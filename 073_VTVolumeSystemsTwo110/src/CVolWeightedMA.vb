' Computes a volume-weighted moving average of closing prices and hands it to the host either as a
' price-overlay plot or as entry-filter data. Plot and GetEntryFilterData each size an output
' array to the record count. Each then passes the close and volume arrays, with the Periods
' parameter, to the shared indVWMA routine, which fills the array in one pass using running sums.
' WarmupPeriod and ValidParameters only defer to the inherited versions. Each overridden and
' shared method wraps its body in the same filtered catch, which logs native exception details and
' lets unfiltered exceptions propagate.
Imports ZenveLor

Public Class CVolWeightedMA
    Inherits ZenveLor.CIndicatorBase

    Public Sub New()
        MyBase.New()
        InitializeDescription("Volume Weighted Moving Average", "VWMA", "Moving average of the close weighted by volume.")
        InitializeIndicator(ZenveLor.enuIndicatorType.enuIndicatorTypePriceBased)
        ' Periods defaults to 20 and is read back as ParameterValue(0), which Plot and
        ' GetEntryFilterData pass to indVWMA as its window length.
        InitializeParameters(1, New String() {"Periods"}, New ZenveLor.enuParamType() {ZenveLor.enuParamType.enuParamTypePeriod}, New Single() {20})
        InitializeDisplaySettings(1, New String() {"VWMA"})
    End Sub

    ' Calculate maximum warmup required
    Public Overrides Function WarmupPeriod(ByRef afMaxParam() As Single) As Integer

        Dim sNativeStack As String : sNativeStack = String.Empty

        Try
            ' Returns the inherited warmup; if a filtered exception is caught, the function falls
            ' through and returns 0.
            WarmupPeriod = MyBase.WarmupPeriod(afMaxParam)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack) = True
            'Filter for native stack exceptions; handle (suppress) or escalate to fail-fast
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                        "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ' Check the validity of parameters 
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean

        Dim sNativeStack As String : sNativeStack = String.Empty

        Try
            ' Returns the inherited validation; if a filtered exception is caught, the result
            ' stays False, so the parameters count as invalid.
            ValidParameters = MyBase.ValidParameters(sErrorDescription)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack) = True
            'Filter for native stack exceptions; handle (suppress) or escalate to fail-fast
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                        "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    Public Overrides Sub Plot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotExBase, ByVal oSignals As ZenveLor.CVoteLineBase)

        Dim sNativeStack As String : sNativeStack = String.Empty

        Try
            Dim outIndicator() As Single
            ' One slot per record; indVWMA writes into this array's elements, so the values are
            ' visible here even though the array is passed ByVal.
            ReDim outIndicator(0 To oDP.NumRec - 1)

            ' A failed check in indVWMA, such as Periods above the record count, leaves the chart
            ' without this line.
            If indVWMA(0, oDP.NumRec, oDP.ArrClose, oDP.ArrVolume, ParameterValue(0), outIndicator) = False Then Exit Sub

            oPlot.PlotPriceIndicator(0, oDP.NumRec - 1, outIndicator, ArrLineColor(0), ArrLineStyle(0), ArrLineWidth(0))
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack) = True
            'Filter for native stack exceptions; handle (suppress) or escalate to fail-fast
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                        "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    Public Overrides Function GetEntryFilterData(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean

        Dim sNativeStack As String : sNativeStack = String.Empty

        Try
            ' Sized before the call so that indVWMA can fill it in place.
            ReDim afLongIndicator(0 To oDP.NumRec - 1)

            If indVWMA(0, oDP.NumRec, oDP.ArrClose, oDP.ArrVolume, ParameterValue(0), afLongIndicator) = False Then
                GetEntryFilterData = False : Exit Function
            End If

            afLongIndicator = afLongIndicator
            ' Both outputs refer to one array, which is why bSeperateArrays is set to False.
            afShortIndicator = afLongIndicator
            bSeperateArrays = False
            GetEntryFilterData = True
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack) = True
            'Filter for native stack exceptions; handle (suppress) or escalate to fail-fast
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                        "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' For each index from nStartRec to nStartRec + nNumRec - 1, writes
    ''' sum(value*weight)/sum(weight) over the last nPeriods entries, or over all entries so far
    ''' while fewer than nPeriods exist. Returns False without writing when either input is missing
    ''' or shorter than nStartRec + nNumRec, or when nPeriods is outside 1..nNumRec. The caller must
    ''' size afVWMA to at least nStartRec + nNumRec.
    ''' </summary>
    Public Shared Function indVWMA(ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByVal afValues() As Single, ByVal afWeights() As Single, ByVal nPeriods As Integer, ByVal afVWMA() As Single) As Boolean

        Dim sNativeStack As String = String.Empty
        ' Running numerator and denominator shared by both loops; they start at 0 and are never
        ' reset.
        Dim fTotalWeight As Single, fTotalValues As Single

        Try
            Dim iLoop As Integer

            If afValues Is Nothing OrElse afValues.Length < nStartRec + nNumRec Then Return False
            If afWeights Is Nothing OrElse afWeights.Length < nStartRec + nNumRec Then Return False
            If nPeriods > nNumRec Then Return False
            If nPeriods <= 0 Then Return False

            'Calculate first volume weighted MA
            For iLoop = nStartRec To nStartRec + nPeriods - 1
                ' Warmup entries get an expanding-window average: values 10 and 20 with volumes 1
                ' and 3 give 10/1 = 10, then (10 + 60)/4 = 17.5.
                fTotalValues = fTotalValues + afValues(iLoop) * afWeights(iLoop)
                fTotalWeight = fTotalWeight + afWeights(iLoop)
                ' A zero total volume yields 0 instead of a division by zero.
                If Not fTotalWeight = 0 Then afVWMA(iLoop) = fTotalValues / fTotalWeight Else afVWMA(iLoop) = 0
            Next iLoop

            ' From here the window slides: add the newest bar and drop the one nPeriods back, so
            ' each output costs constant work.
            For iLoop = nStartRec + nPeriods To nStartRec + nNumRec - 1
                fTotalValues = fTotalValues + afValues(iLoop) * afWeights(iLoop)
                ' With nPeriods = 2 and values 10, 20, 30 weighted 1, 3, 2, index 2 becomes (70 +
                ' 60 - 10)/(4 + 2 - 1) = 120/5 = 24, matching the direct (60 + 60)/5.
                fTotalValues = fTotalValues - afValues(iLoop - nPeriods) * afWeights(iLoop - nPeriods)
                fTotalWeight = fTotalWeight + afWeights(iLoop)
                fTotalWeight = fTotalWeight - afWeights(iLoop - nPeriods)
                ' Same zero-volume rule as in the warmup loop.
                If Not fTotalWeight = 0 Then afVWMA(iLoop) = fTotalValues / fTotalWeight Else afVWMA(iLoop) = 0
            Next iLoop

            Return True
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack) = True
            'Filter for native stack exceptions; handle (suppress) or escalate to fail-fast
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                        "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

End Class
