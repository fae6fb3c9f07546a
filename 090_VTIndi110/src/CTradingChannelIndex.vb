Option Strict On
Option Explicit On

Imports ZenveLor

''' <summary>
''' Basic price indicator calculation class
''' </summary>
Public NotInheritable Class CTradingChannelIndex
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("Trading Channel Index", "TRCI", "The trading channel index of the short and long periods.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeOscillator)
        InitializeParameters(2, New String() {"Short Periods", "Long Periods"}, _
                             New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod}, _
                             New Single() {9, 20})
        InitializeDisplaySettings(1, New String() {"Trading Channel Index"})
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
        Dim afCCI() As Single

        Try
            ' Plot the indicator
            With oDP
                ' This uses the high, low and close series. Setting 0 is the short periods and
                ' setting 1 is the long periods.
                If oIndicators.indTradingChannelIndex(0, .NumRec, .ArrHigh, .ArrLow, .ArrClose, CInt(mafParamValue(0)), CInt(mafParamValue(1)), afCCI) Then
                    ' The indicator itself is passed as both the lower and upper series, so the
                    ' scale follows the data's own range rather than fixed bounds.
                    oPlot.PlotFullIndicator(0, .NumRec - 1, afCCI, manLineColor(0), manLineStyle(0), manLineWidth(0), afCCI, afCCI)
                    ' The automatic scale is taken from the same array used for the limits above,
                    ' keeping the axis consistent with the line.
                    oPlot.PlotFullScaleAuto(afCCI, afCCI)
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
                ' Each period must be at least 1 after the Single check. A value such as 0.6 fails
                ' here.
                If mafParamValue(0) < 1 Then
                    sErrorDescription = "Short Periods cannot be less than one (1)."
                    Exit Function
                End If
                ' No rule links the two periods, so the short setting may exceed the long one.
                If mafParamValue(1) < 1 Then
                    sErrorDescription = "Long Periods cannot be less than one (1)."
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
                GetEntryFilterData = oIndicators.indTradingChannelIndex(0, .NumRec, .ArrHigh, .ArrLow, .ArrClose, CInt(mafParamValue(0)), CInt(mafParamValue(1)), afLongIndicator)
                ' Long and short share one array instance. The short array is assigned only when
                ' the call succeeds.
                If GetEntryFilterData Then afShortIndicator = afLongIndicator
            End With
            bSeperateArrays = False
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

End Class
