' Computes a moving average of the linear regression curve of closing prices and either draws it
' or returns it for entry filters. It takes two periods: the regression length (default 14, at
' least 2) and the averaging length (default 5, at least 1). Plot and GetEntryFilterData both go
' through the private PlotIndicator, which makes one library call and draws only when asked. Both
' parameter values are passed on as raw Single values, not rounded to integers.
Option Strict Off
Option Explicit On
Imports ZenveLor


Public NotInheritable Class CLinearRegressionMA
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("Linear Regression Moving Average", "LNREG_MA", "A moving average of the linear regression curve.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypePriceBased)
        InitializeParameters(2, New String() {"Linear Regression Periods", "Moving Average Periods"}, _
                             New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod}, _
                             New Single() {14, 5})
        InitializeDisplaySettings(1, New String() {"Linear Regression MA"})
    End Sub

    Private Const mnPARAM_LR_PERIODS As Integer = 0
    Private Const mnPARAM_MOVING_AVERAGE_PERIODS As Integer = 1


#Region "OVERIDES"
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean

        Const sBLANK_STRING As String = ""
        Dim sNative As String = sBLANK_STRING

        Try
            ' The ElseIf chain reports only the first parameter that fails; either exit leaves the
            ' default False result.
            If mafParamValue(0) < 2.0# Then
                sErrorDescription = "Linear Regression Periods must be greater than 1."
                Exit Function
            ElseIf mafParamValue(1) < 1.0# Then
                sErrorDescription = "Moving Average Periods must be greater than 0."
                Exit Function
            End If

            Return True

        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNative)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
        End Try

    End Function
    Public Overrides Sub Plot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotExBase, ByVal oSignals As ZenveLor.CVoteLineBase)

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

        Const sBLANK_STRING As String = ""
        Dim sNative As String = sBLANK_STRING

        Try

            ' Set first so it holds even when the calculation fails.
            bSeperateArrays = False
            If Not PlotIndicator(oDP, afLongIndicator, oIndicators, Nothing, False) Then
                Exit Function
            End If
            ' Both outputs refer to the same array, so a filter that changes one also changes the
            ' other.
            afShortIndicator = afLongIndicator

            Return True

        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNative)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
        End Try

    End Function

#End Region

#Region "PRIVATE"
    Private Function PlotIndicator(ByVal oDP As ZenveLor.CNSDPBase, ByRef afIndicator() As Single, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotBase, ByVal bShouldPlot As Boolean) As Boolean

        With oIndicators
            ' afIndicator is filled by reference; the result is the library's success flag.
            PlotIndicator = .indLinearRegressionMovingAverage(0, oDP.NumRec, oDP.ArrClose(), mafParamValue(0), mafParamValue(1), afIndicator)

            ' The drawing call runs only when both operands are True, so the Nothing oPlot passed
            ' from GetEntryFilterData is never used.
            If PlotIndicator And bShouldPlot Then
                oPlot.PlotPriceIndicator(0, oDP.NumRec - 1, afIndicator, manLineColor(0), manLineStyle(0), manLineWidth(0))
            End If
        End With

    End Function
#End Region

End Class
