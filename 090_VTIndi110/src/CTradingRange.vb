Option Strict On
Option Explicit On

Imports ZenveLor

''' <summary>
''' Basic price indicator calculation class
''' </summary>
Public NotInheritable Class CTradingRange
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("Trading Range", "TRA", "The high-low range of each bar.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeLevel)
        InitializeDisplaySettings(1, New String() {"Trading Range"})
    End Sub

    ''' <summary>
    ''' Test for valid parameters
    ''' </summary>
    ''' <param name="sErrorDescription">[out] Error description (if any), or empty string</param>
    ''' <returns>True if the parameters are valid else False</returns>
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sNativeStack As String = String.Empty

        Try
            With Me
                ' This indicator takes no period settings, so it always reports valid unless an
                ' exception is logged.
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
            ' The result is ignored here. On False nothing is plotted, and an exception from the
            ' helper is logged below.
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
            ' The plot object is Nothing here, which is allowed only because bShouldPlot is False.
            ' On False, the function returns before the short array is set.
            If Not PlotIndicator(oDP, afLongIndicator, oIndicators, Nothing, False) Then Return False
            ' Both outputs now name the same array, matching bSeperateArrays = False.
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
        ' This helper has no Try of its own, so its exceptions reach the handler of whichever
        ' public method called it.
        Dim bIndicator As Boolean

        ' Set the data
        With oDP
            ' Empty price history returns False without calling the library.
            If .NumRec < 1 Then Return False
            ' Only the high and low series feed this indicator, and the calculation always covers
            ' every record.
            bIndicator = oIndicators.indTradingRange(0, .NumRec, .ArrHigh, .ArrLow, afIndicator)
            ' The plot object is used only when both flags are True. Passing Nothing with
            ' bShouldPlot True would fail on a successful calculation.
            If bIndicator And bShouldPlot Then
                ' The indicator serves as its own lower and upper series, so the scale follows the
                ' data range.
                oPlot.PlotFullIndicator(0, .NumRec - 1, afIndicator, manLineColor(0), manLineStyle(0), manLineWidth(0), afIndicator, afIndicator)
                oPlot.PlotFullScaleAuto(afIndicator, afIndicator)
            End If
        End With
        Return bIndicator
    End Function

End Class
