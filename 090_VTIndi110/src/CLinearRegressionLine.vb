' Computes the least-squares line over the chosen periods from closing prices and draws it on its
' own scale. Plot goes through the private PlotIndicator, which checks the bar count, calls the
' library routine and plots only when asked. GetEntryFilterData computes nothing and returns False
' on every path, so this indicator supplies no entry filter data.
Option Strict Off
Option Explicit On
Imports ZenveLor


Public NotInheritable Class CLinearRegressionLine
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("Linear Regression Line", "LNREG_LINE", "The least-squares line over the periods.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeLevel)
        InitializeParameters(1, New String() {"Periods"}, _
                             New enuParamType() {enuParamType.enuParamTypePeriod}, _
                             New Single() {14})
        InitializeDisplaySettings(1, New String() {"Linear Regression Line"})
    End Sub


#Region "OVERRIDES"
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        '*****
        ' verify that periods is not less than 2
        ' Periods is parameter 0
        '///
        Const sBLANK_STRING As String = ""
        Dim sNative As String = sBLANK_STRING

        Try
            ' The comparison is against the Single value, so 1.5 is rejected and 2.4 is accepted.
            If ParameterValue(0) < 2 Then
                sErrorDescription = "Periods cannot be less than two."
                ValidParameters = False
                Exit Function
            Else
                ValidParameters = True
                Exit Function
            End If

        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNative)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
        End Try
    End Function


    Public Overrides Sub Plot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotExBase, ByVal oSignals As ZenveLor.CVoteLineBase)
        '*****
        ' used to plot the indicator on the chart
        '///
        Const sBLANK_STRING As String = ""
        Dim sNative As String = sBLANK_STRING

        Try

            ' Nothing is passed as the output array because the values are only drawn.
            PlotIndicator(oDP, Nothing, oIndicators, oPlot, True)

        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNative)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
        End Try
    End Sub


    Public Overrides Function GetEntryFilterData(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
        '*****
        ' returns data for use by entry filters
        '///
        Const sBLANK_STRING As String = ""
        Dim sNative As String = sBLANK_STRING

        Try
            ' Returns False without touching the output arrays or bSeperateArrays, so callers get
            ' no filter data from this indicator.
            GetEntryFilterData = False

        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNative)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
        End Try

    End Function
#End Region

#Region "PRIVATE"
    Private Function PlotIndicator(ByVal oDP As ZenveLor.CNSDPBase, ByRef afIndicator() As Single, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotBase, ByVal bShouldPlot As Boolean) As Boolean

        Dim nPeriods As Integer

        '*****
        ' validate
        '///
        If oDP.NumRec <= 2 Then Exit Function

        ' The implicit Single-to-Integer conversion rounds, so a Periods value of 14.6 becomes 15.
        nPeriods = ParameterValue(0)

        PlotIndicator = oIndicators.indLinearRegressionLine(0, oDP.NumRec, oDP.ArrClose, nPeriods, afIndicator)

        If PlotIndicator And bShouldPlot Then
            ' The line array is passed as both the lower and upper range, so the line's own values
            ' set the scale; the same pair then goes to PlotFullScaleAuto.
            oPlot.PlotFullIndicator(0, oDP.NumRec - 1, afIndicator, manLineColor(0), manLineStyle(0), manLineWidth(0), afIndicator, afIndicator)
            oPlot.PlotFullScaleAuto(afIndicator, afIndicator)
        End If

    End Function
#End Region

End Class
