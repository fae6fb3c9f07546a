' Supplies two ZenveLor indicators built on a named, trained TradeScope from VTVotingEngine110: a
' bias histogram and a pair of bin-probability lines. In each class, ValidParameters rejects a
' name whose Trained(True) check fails, and Plot gets its data only through GetEntryFilterData.
' That method builds a CTradeScope, checks Trained, calls InitializeIndicator, then takes one
' CTradeScopeResult per bar from GetResultsHistorical and reduces its Probabilities to a per-bar
' value.
Imports System.Runtime.InteropServices

Public Class CTradeScopeBias
    Inherits ZenveLor.CIndicatorBase

    ''' <summary>
    ''' Parameter 0 is the Symbol flag read as mafParamValue(0) and parameter 1 the TradeScope name
    ''' read with ParameterValueString(1); the indices used below must stay in step with these
    ''' positions.
    ''' </summary>
    Public Sub New()
        InitializeDescription("TradeScope Bias", "TSB", "Mean probability of the TradeScope bins above the anchor price less the mean of those below it.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeZeroBased)
        InitializeParameters(0, "Symbol", enuParamType.enuParamTypeBoolean, 0)
        InitializeParameters(1, "TradeScope", enuParamType.enuParamTypeString, 0)
        InitializeParametersString(1, New Integer() {1}, New String() {""})
        InitializeDisplaySettings(1, New String() {"Bias"})
    End Sub

    ''' <summary>
    ''' Builds a CTradeScope only to ask Trained(True); if the check throws and the filter catches
    ''' it, the function falls through and returns False, the Boolean default.
    ''' </summary>
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Const sPROC As String = "CTradeScopeBias.ValidParameters"
        Dim sNativeInfo As String = ""

        Try
            Dim sTradeScopeToUse As String = ParameterValueString(1)
            Dim oTS As New VTVotingEngine110.CTradeScope(sTradeScopeToUse, "", False)
            If Not oTS.Trained(True) Then
                sErrorDescription = String.Format("TradeScope {0} not available.", sTradeScopeToUse)
                Return False
            End If

            Return True
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Overrides Sub Plot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotExBase, _
                              ByVal oSignals As ZenveLor.CVoteLineBase)
        Const sPROC As String = "CTradeScopeBias.Plot"
        Dim sNativeInfo As String = ""

        Try
            Dim afBias() As Single = New Single(oDP.NumRec - 1) {}, afBL() As Single = New Single(oDP.NumRec - 1) {}
            Dim bPlotAsIndicator As Boolean

            ' GetEntryFilterData replaces afBias through ByRef with its own array and points afBL
            ' at that same array, so the arrays allocated above are not the ones drawn; on False
            ' nothing is plotted.
            If Not GetEntryFilterData(oDP, oIndicators, afBias, afBL, bPlotAsIndicator) Then Exit Sub

            Call oPlot.PlotFullHistogram(0, oDP.NumRec - 1, 0, afBias, ArrLineColor(0), ArrLineColor(0), ArrLineWidth(0), afBias, afBias)
            Call oPlot.PlotFullScaleAuto(afBias, afBias)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns False without touching the outputs when the TradeScope is untrained or
    ''' GetResultsHistorical fails; mafParamValue(0) &lt;&gt; 0 turns the Symbol parameter into the
    ''' Boolean passed to that call.
    ''' </summary>
    Public Overrides Function GetEntryFilterData(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
                                                 ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
        Const sPROC As String = "CTradeScopeBias.GetEntryFilterData"
        Dim aoTS() As VTVotingEngine110.CTradeScopeResult = Nothing
        Dim sNativeInfo As String = ""

        Try
            Dim sTradeScopeToUse As String = ParameterValueString(1)
            Dim oTS As New VTVotingEngine110.CTradeScope(sTradeScopeToUse, "", False)
            If Not oTS.Trained(True) Then Return False

            Call oTS.InitializeIndicator() 'prep for ease of access to indicator-format results

            Dim afBias() As Single = New Single(oDP.NumRec - 1) {}

            If Not oTS.GetResultsHistorical(oDP, mafParamValue(0) <> 0, aoTS) Then Return False

            ' Starts at bar 2, so bars 0 and 1 stay 0, as does any bar whose result is Nothing;
            ' aoTS is indexed up to NumRec - 1.
            For i As Integer = 2 To oDP.NumRec - 1
                Dim oTS1 As VTVotingEngine110.CTradeScopeResult = aoTS(i)
                If oTS1 Is Nothing Then Continue For

                Dim iNum As Integer = oTS1.Probabilities.Length

                Dim fLHS As Single = 0, fRHS As Single = 0, iRHS As Integer = 0, iLHS As Integer = 0
                ' Each bin is either skipped as the anchor bin, summed into fLHS (counted by iRHS)
                ' when it is the last bin or its boundary PriceBoundaries(k) is at or above the
                ' anchor, or otherwise summed into fRHS (counted by iLHS); PriceBoundaries is read
                ' only up to iNum - 2 because the last bin short-circuits the test.
                For k As Integer = 0 To iNum - 1
                    Dim bAnchorPrice As Boolean = False
                    ' Only interior bins can be the anchor bin, and both ends are inclusive, so an
                    ' anchor on a boundary skips two bins: with boundaries 10, 20, 30 and anchor
                    ' 20, bins 1 and 2 are both skipped.
                    If k > 0 AndAlso k < iNum - 1 Then bAnchorPrice = (oTS1.Anchor >= oTS1.PriceBoundaries(k - 1) AndAlso oTS1.Anchor <= oTS1.PriceBoundaries(k))
                    If Not bAnchorPrice AndAlso (k = iNum - 1 OrElse oTS1.Anchor <= oTS1.PriceBoundaries(k)) Then
                        'left hand side of the equaiton in the paper
                        fLHS += oTS1.Probabilities(k) : iRHS += 1
                    ElseIf Not bAnchorPrice Then
                        'right hand side of the equaiton in the paper
                        fRHS += oTS1.Probabilities(k) : iLHS += 1
                    End If
                Next
                ' Mean of the fLHS side minus mean of the fRHS side; an empty side leaves 0.
                ' Example: probabilities 5, 10, 40, 25, 20, boundaries 10, 20, 30, 40, anchor 25:
                ' bin 2 is skipped, bins 3 and 4 average 22.5, bins 0 and 1 average 7.5, bias 15.
                If iLHS * iRHS <> 0 Then afBias(i) = fLHS / iRHS - fRHS / iLHS
            Next

            ' Long and short outputs are the same array object, matching bSeperateArrays set to
            ' False.
            afLongIndicator = afBias
            afShortIndicator = afLongIndicator
            bSeperateArrays = False
            Return True
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

End Class

Public Class CTradeScopeProbability
    Inherits ZenveLor.CIndicatorBase

    Public Sub New()
        InitializeDescription("TradeScope Probability", "TSP", "Probabilities of the TradeScope bins a number of segments above and below the middle bin.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeOscillator)
        ' Here TradeScope sits at index 2 and Segment at index 1, so ParameterValueString(2) and
        ' mafParamValue(1) below depend on this order.
        InitializeParameters(0, "Symbol", enuParamType.enuParamTypeBoolean, 0)
        InitializeParameters(1, "Segment", enuParamType.enuParamTypeInteger, 0)
        InitializeParameters(2, "TradeScope", enuParamType.enuParamTypeString, 0)
        InitializeParametersString(1, New Integer() {2}, New String() {""})
        InitializeDisplaySettings(2, New String() {"Upper", "Lower"})
    End Sub

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Const sPROC As String = "CTradeScopeProbability.ValidParameters"
        Dim sNativeInfo As String = ""

        Try
            Dim sTradeScopeToUse As String = ParameterValueString(2)
            Dim oTS As New VTVotingEngine110.CTradeScope(sTradeScopeToUse, "", False)
            If Not oTS.Trained(True) Then
                sErrorDescription = String.Format("TradeScope {0} not available.", sTradeScopeToUse)
                Return False
            End If

            Return True
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Overrides Sub Plot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotExBase, _
                              ByVal oSignals As ZenveLor.CVoteLineBase)
        Const sPROC As String = "CTradeScopeProbability.Plot"
        Dim sNativeInfo As String = ""

        Try
            Dim afLP() As Single = New Single(oDP.NumRec - 1) {}, afSP() As Single = New Single(oDP.NumRec - 1) {}
            Dim afLoc() As Single = New Single(oDP.NumRec - 1) {}, afMax() As Single = New Single(oDP.NumRec - 1) {}
            Dim bPlotAsIndicator As Boolean

            If Not GetEntryFilterData(oDP, oIndicators, afLP, afSP, bPlotAsIndicator) Then Exit Sub

            ' Constant bounds of 0 and 100 for every bar go to both lines and to the scale,
            ' instead of the data used by the Bias plot.
            For i As Integer = 0 To oDP.NumRec - 1
                afLoc(i) = 0
                afMax(i) = 100
            Next
            Call oPlot.PlotFullIndicator(0, oDP.NumRec - 1, afLP, ArrLineColor(0), ArrLineColor(0), ArrLineWidth(0), afLoc, afMax)

            Call oPlot.PlotFullIndicator(0, oDP.NumRec - 1, afSP, ArrLineColor(1), ArrLineColor(1), ArrLineWidth(1), afLoc, afMax)
            Call oPlot.PlotFullScaleAuto(afLoc, afMax)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Overrides Function GetEntryFilterData(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
                                                 ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
        Const sPROC As String = "CTradeScopeProbability.GetEntryFilterData"
        Dim aoTS() As VTVotingEngine110.CTradeScopeResult = Nothing
        Dim sNativeInfo As String = ""

        Try
            Dim sTradeScopeToUse As String = ParameterValueString(2)
            Dim oTS As New VTVotingEngine110.CTradeScope(sTradeScopeToUse, "", False)
            If Not oTS.Trained(True) Then Return False

            Call oTS.InitializeIndicator() 'prep for ease of access to indicator-format results

            ' Fresh zeroed arrays are assigned before results are fetched, so a False from
            ' GetResultsHistorical still leaves the caller's ByRef arrays replaced.
            afLongIndicator = New Single(oDP.NumRec - 1) {}
            afShortIndicator = New Single(oDP.NumRec - 1) {}

            If Not oTS.GetResultsHistorical(oDP, mafParamValue(0) <> 0, aoTS) Then Return False

            For i As Integer = 2 To oDP.NumRec - 1
                Dim oTS1 As VTVotingEngine110.CTradeScopeResult = aoTS(i)
                If oTS1 Is Nothing Then Continue For
                Dim iNum As Integer = oTS1.Probabilities.Length

                ' The upper line reads bin floor((iNum - 1) / 2) + Segment and the lower reads
                ' ceiling((iNum - 1) / 2) - Segment; bins outside 0 to iNum - 1 leave 0. With nine
                ' bins and Segment 2 this gives bins 6 and 2; with ten bins and Segment 0, bins 4
                ' and 5.
                Dim iBin As Integer = CInt(Math.Floor((iNum - 1) / 2.0) + mafParamValue(1))
                If iBin >= 0 AndAlso iBin < iNum Then afLongIndicator(i) = oTS1.Probabilities(iBin)
                iBin = CInt(Math.Ceiling((iNum - 1) / 2.0) - mafParamValue(1))
                If iBin >= 0 AndAlso iBin < iNum Then afShortIndicator(i) = oTS1.Probabilities(iBin)
            Next
            bSeperateArrays = True
            Return True
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function
End Class
