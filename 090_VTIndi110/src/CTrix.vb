Option Strict On
Option Explicit On

Imports ZenveLor

''' <summary>
''' Basic price indicator calculation class
''' </summary>
Public NotInheritable Class CTrix
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("TRIX", "TRIX", "The one-bar percent change of the triple exponential average of the close.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeZeroBased)
        InitializeParameters(1, New String() {"Periods"}, _
                             New enuParamType() {enuParamType.enuParamTypePeriod}, _
                             New Single() {15})
        InitializeDisplaySettings(1, New String() {"TRIX"})
    End Sub

    Private mnChartZone As enuPCDChartZone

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
            ' Plot the indicator
            With oDP
                ' The single setting is the period, rounded by CInt. Nothing is drawn when the
                ' library returns False.
                If oIndicators.indTrix(0, .NumRec, .ArrClose, CInt(mafParamValue(0)), afIndicator) Then
                    ' The indicator doubles as its own lower and upper series, so the scale tracks
                    ' the data range.
                    oPlot.PlotFullIndicator(0, .NumRec - 1, afIndicator, manLineColor(0), manLineStyle(0), manLineWidth(0), afIndicator, afIndicator)
                    oPlot.PlotFullScaleAuto(afIndicator, afIndicator)
                End If
            End With
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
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
                ' The period must be at least 2 before rounding, so 1.9 fails and 2.4 passes as 2.
                If mafParamValue(0) < 2 Then
                    sErrorDescription = "Periods cannot be less than two (2)."
                    ' Exiting here keeps the default False return, with the message set for the
                    ' caller.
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
                GetEntryFilterData = oIndicators.indTrix(0, .NumRec, .ArrClose, CInt(mafParamValue(0)), afLongIndicator)
                ' The short array is assigned only on success and shares the long array's
                ' instance.
                If GetEntryFilterData Then afShortIndicator = afLongIndicator
            End With
            ' False tells the caller that long and short are the same series.
            bSeperateArrays = False
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

End Class
