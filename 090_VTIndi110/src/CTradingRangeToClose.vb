Option Strict On
Option Explicit On

Imports ZenveLor

''' <summary>
''' Basic price indicator calculation class
''' </summary>
Public NotInheritable Class CTradingRangeToClose
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("Trading Range to Close", "TRC", "The bar's range as a share of the close.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeLevel)
        InitializeDisplaySettings(1, New String() {"Range to Close"})
    End Sub

    ''' <summary>
    ''' Test for valid parameters
    ''' </summary>
    ''' <param name="sErrorDescription">[out] Error description (if any), or empty string</param>
    ''' <returns>True if the parameters are valid else False</returns>
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        ' There are no period settings to check, so this always reports valid unless an exception
        ' is logged.
        Dim sNativeStack As String = String.Empty

        Try
            With Me
                ValidParameters = True
            End With
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Plot the indicator
    ''' </summary>
    ''' <param name="oDP">[in] Data Present to plot</param>
    ''' <param name="oIndicators">[in] Indicator library to use</param>
    ''' <param name="oPlot">[in] Plot object to 'plot' to</param>
    ''' <param name="oSignals">[in] Command signals to plot</param>
    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)
        Dim sNativeStack As String = String.Empty
        Dim afIndicator() As Single

        Try
            ' The return value is ignored. When the calculation fails or there are no records,
            ' nothing is drawn.
            PlotIndicator(oDP, afIndicator, oIndicators, oPlot, True)
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Get the value of this indicator for the symbol entry filter
    ''' </summary>
    ''' <param name="oDP">[in-out] Data present to get filter value from</param>
    ''' <param name="oIndicators">[in-out] Indicator library to use</param>
    ''' <param name="afLongIndicator">[out] The current numeric value of this indicator for a long position (if any)</param>
    ''' <param name="afShortIndicator">[out] The current numeric value of this indicator for a short position (if any)</param>
    ''' <param name="bSeperateArrays">[out] True = the Long and Short values are in different arrays</param>
    ''' <returns>True = Values returned, False = No Values to return</returns>
    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
        Dim sNativeStack As String = String.Empty

        Try
            ' Set the data
            bSeperateArrays = False
            ' Nothing is passed as the plot object, which is acceptable only with bShouldPlot
            ' False. An early False leaves the short array untouched.
            If Not PlotIndicator(oDP, afLongIndicator, oIndicators, Nothing, False) Then Return False
            ' Long and short refer to one array, matching bSeperateArrays = False.
            afShortIndicator = afLongIndicator

            GetEntryFilterData = True
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Calculates the indicator and plots if desired
    ''' </summary>
    ''' <param name="oDP">[in-out] The NSDP that is to be examined</param>
    ''' <param name="afIndicator">[out] The indicator values</param>
    ''' <param name="oIndicators">[in-out] The indicator library to use</param>
    ''' <param name="oPlot">[in-out] The plotting object</param>
    ''' <param name="bShouldPlot">[in] True if we should plot</param>
    ''' <returns>True = values returned, False = no values to return</returns>
    Private Function PlotIndicator(ByVal oDP As CNSDPBase, ByRef afIndicator() As Single, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal bShouldPlot As Boolean) As Boolean
        ' Exceptions here are not caught locally. They go to the caller's Try and native-exception
        ' filter.
        Dim bIndicator As Boolean

        ' Set the data
        With oDP
            ' Empty price history returns False before the library is called.
            If .NumRec <= 0 Then Return False
            ' This uses high, low and close across all records from index 0.
            bIndicator = oIndicators.indTradingRangeToClose(0, .NumRec, .ArrHigh, .ArrLow, .ArrClose, afIndicator)
            ' The plot object is dereferenced only when both flags are True, so Nothing must
            ' always be paired with False.
            If bIndicator And bShouldPlot Then
                ' Passing the indicator as its own lower and upper series makes the scale follow
                ' the values.
                oPlot.PlotFullIndicator(0, .NumRec - 1, afIndicator, manLineColor(0), manLineStyle(0), manLineWidth(0), afIndicator, afIndicator)
                oPlot.PlotFullScaleAuto(afIndicator, afIndicator)
            End If
        End With
        Return bIndicator
    End Function

End Class
