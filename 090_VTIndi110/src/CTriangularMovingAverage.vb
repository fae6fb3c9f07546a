Option Strict On
Option Explicit On

Imports ZenveLor

''' <summary>
''' Basic price indicator calculation class
''' </summary>
Public NotInheritable Class CTriangularMovingAverage
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("Triangular Moving Average", "TMA", "A simple moving average of a simple moving average of the close.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypePriceBased)
        InitializeParameters(1, New String() {"Periods"}, _
                             New enuParamType() {enuParamType.enuParamTypePeriod}, _
                             New Single() {20})
        InitializeDisplaySettings(1, New String() {"TMA"})
    End Sub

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

        ' Any exception in this Try is caught only when FilterNativeException accepts it. That
        ' call also fills sNativeStack, which is added to the log text. Exceptions the filter
        ' rejects pass on to the caller.
        Try
            ' Plot the indicator
            With oDP
                ' Nothing is drawn when the library returns False. The period is the Single
                ' setting converted by CInt, which rounds to nearest even, so 2.5 becomes 2.
                If oIndicators.indTriangularMovingAverage(0, .NumRec, .ArrClose, CInt(mafParamValue(0)), afIndicator) Then oPlot.PlotPriceIndicator(0, .NumRec - 1, afIndicator, manLineColor(0), manLineStyle(0), manLineWidth(0))
            End With
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            ' After logging, the sub just returns, so a failed plot leaves the chart without this
            ' line and raises nothing.
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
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
                ' The check runs on the raw Single before rounding, so 1.4 passes and is used as
                ' 1.
                If mafParamValue(0) < 1 Then
                    sErrorDescription = "Periods cannot be less than one (1)."
                    ' Leaving here keeps the function's default False, so the caller sees invalid
                    ' with the message set.
                    Exit Function
                End If

                ValidParameters = True
            End With
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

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
            With oDP
                GetEntryFilterData = oIndicators.indTriangularMovingAverage(0, .NumRec, .ArrClose, CInt(mafParamValue(0)), afLongIndicator)
                ' Arrays are reference types, so long and short name the same array. This happens
                ' even when the call returned False, so callers must go by the return value.
                afShortIndicator = afLongIndicator
            End With
            ' False tells the caller that the long and short values are one series.
            bSeperateArrays = False
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

End Class
