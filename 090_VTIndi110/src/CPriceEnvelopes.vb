' Computes the price envelope indicator by passing the highs, lows, period and percent to the
' indicator library's indPriceEnvelopes. It then either draws the two resulting lines on the price
' pane or returns them as separate long and short arrays for entry filtering. Plot and
' GetEntryFilterData both go through PlotIndicator, which differs only in the plot target and the
' bShouldPlot flag. Parameter slot 0 holds the period count and slot 1 the percent;
' ValidParameters checks only the period count.
Imports ZenveLor
Public NotInheritable Class CPriceEnvelopes
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("Price Envelopes", "TB", "Moving averages of the highs and lows shifted up and down by a percentage.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypePriceEnvelope)
        ' Defaults are 20 periods and a 2 percent shift, in that slot order.
        InitializeParameters(2, New String() {"Periods", "Percent"}, _
                             New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeFloat}, _
                             New Single() {20, 2})
        InitializeDisplaySettings(2, New String() {"Upper Envelope", "Lower Envelope"})
    End Sub

    ' ** --------------------------------------------------------------------------------------
    ' ** Param defs.
    ' ** --------------------------------------------------------------------------------------
    Private Const mnPARAM_PERIODS As Integer = 0
    ''' <summary>
    ''' These constants index mafParamValue, so they must match the order given to
    ''' InitializeParameters.
    ''' </summary>
    Private Const mnPARAM_PERCENT As Integer = 1
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sTrace As String = String.Empty
        Try
            ' A period count below 2 is rejected. The function exits without assigning its result,
            ' so it returns False by the Visual Basic default; for example, a period count of 1
            ' fails here.
            If mafParamValue(0) < 2 Then
                sErrorDescription = "Periods Must be greater than one (1)"
                Exit Function
            End If
            ValidParameters = True
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sTrace)

            modOTError.LogError(ex, Err.Number, Err.Description, _
                    ex.StackTrace & vbCrLf & vbCrLf & _
                    "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)

        End Try
    End Function
    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)
        Dim sTrace As String = String.Empty
        Dim afLong(), afShort() As Single
        Try
            ' The long and short arrays are local and only drawn, and the Boolean result of
            ' PlotIndicator is ignored here.
            PlotIndicator(oDP, afLong, afShort, oIndicators, oPlot, True) '261
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sTrace)
            modOTError.LogError(ex, Err.Number, Err.Description, _
                    ex.StackTrace & vbCrLf & vbCrLf & _
                    "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
        End Try
    End Sub
    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
        ' ** --------------------------------------------------------------------------------------
        ' ** Method: GetEntryFilterData
        ' ** What:   Returns the indicator data for entry filtering.
        ' ** --------------------------------------------------------------------------------------
        ' ** Parameters:
        ' **     oDP - (In) Data provider
        ' **     oIndicators - (In) Indicator library
        ' **     afLongIndicator - (Out) Array of long indicators
        ' **     afShortIndicator - (Out) Array of short indicators
        ' **     bSeperateArrays - (Out) Signal that the long and short are populated
        ' ** --------------------------------------------------------------------------------------
        Dim sTrace As String = String.Empty
        Try
            ' This flag is set before the calculation runs, so it stays True even when
            ' PlotIndicator fails and returns False.
            bSeperateArrays = True
            ' Passing Nothing as the plot with bShouldPlot False fills the caller's arrays without
            ' drawing anything.
            GetEntryFilterData = PlotIndicator(oDP, afLongIndicator, afShortIndicator, oIndicators, Nothing, False) '261
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sTrace)

            modOTError.LogError(ex, Err.Number, Err.Description, _
                    ex.StackTrace & vbCrLf & vbCrLf & _
                    "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
        End Try
    End Function

    ''' <summary>
    ''' Any early exit returns the default False. The guard that follows also refuses data shorter
    ''' than the period, so 15 records with 20 periods returns False before the library is called.
    ''' </summary>
    Private Function PlotIndicator(ByVal oDP As CNSDPBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, _
        ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal bShouldPlot As Boolean) As Boolean '261
        Dim bOK As Boolean
        ' ** Don't allow if num rec <=0 or less then ma period
        If oDP.NumRec <= 0 Or oDP.NumRec < mafParamValue(mnPARAM_PERIODS) Or mafParamValue(mnPARAM_PERIODS) < 1 Then Exit Function
        ' ** Do the price envelopes calculation
        With oDP
            ' The calculation covers records 0 through NumRec-1 of the highs and lows. The library
            ' fills both output arrays, and its Boolean result decides whether the method goes on.
            bOK = oIndicators.indPriceEnvelopes(0, .NumRec, .ArrHigh, .ArrLow, _
                        mafParamValue(mnPARAM_PERIODS), mafParamValue(mnPARAM_PERCENT), _
                        afLongIndicator, afShortIndicator)
            ' ** If bOK then plot
            If Not bOK Then Exit Function
        End With
        'PLOT SECTION
        If bShouldPlot Then  '261
            ' The long array is drawn with display slot 0 (Upper Envelope) and the short array
            ' with slot 1 (Lower Envelope), both across every bar.
            oPlot.PlotPriceIndicator(0, oDP.NumRec - 1, afLongIndicator, manLineColor(0), manLineStyle(0), manLineWidth(0))
            oPlot.PlotPriceIndicator(0, oDP.NumRec - 1, afShortIndicator, manLineColor(1), manLineStyle(1), manLineWidth(1))
        End If
        ' This line is reached only after a successful calculation, whether or not plotting was
        ' requested.
        PlotIndicator = True
    End Function
End Class
