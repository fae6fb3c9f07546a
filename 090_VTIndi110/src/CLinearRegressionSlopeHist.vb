' Builds a histogram from the linear regression slope of closing prices, which the description
' string calls the difference of two moving averages of that slope, and either draws it around
' zero or returns it for entry filters. Three periods feed the library call: the regression length
' and two averaging lengths, with defaults 14, 5 and 13. Plot and GetEntryFilterData both go
' through the private PlotIndicator. It computes the values once per call and draws only when
' bShouldPlot is set.
Option Strict Off
Option Explicit On
Imports ZenveLor

Public NotInheritable Class CLinearRegressionSlopeHist
    Inherits ZenveLor.CIndicatorBase

    Public Sub New()
        InitializeDescription("Linear Regression Slope Histogram", "LNREG_HIST", "Histogram of the difference of two moving averages of the linear regression slope.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeZeroBased)
        InitializeParameters(3, New String() {"Linear Regression Periods", "Moving Average Periods 1", "Moving Average Periods 2"}, _
                             New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod}, _
                             New Single() {14, 5, 13})
        InitializeDisplaySettings(1, New String() {"Slope Histogram"})
    End Sub

    Private Const mnPARAM_LR_PERIODS As Integer = 0
    Private Const mnPARAM_MA_PERIODS1 As Integer = 1
    Private Const mnPARAM_MA_PERIODS2 As Integer = 2


#Region "OVERIDES"
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean

        Const sBLANK_STRING As String = ""
        Dim sNative As String = sBLANK_STRING

        Try
            ' Checks run in order and stop at the first failure, leaving the default False:
            ' regression periods must be at least 2, the first average at least 1, and the second
            ' average at least 2.
            If mafParamValue(0) < 2.0# Then
                sErrorDescription = "Linear Regression Periods must be greater than one."
                Exit Function
            ElseIf mafParamValue(1) < 1.0# Then
                sErrorDescription = "Moving Average Periods 1 must be greater than 0."
                Exit Function
            ElseIf mafParamValue(2) < 2.0# Then
                sErrorDescription = "Moving Average Periods 2 must be greater than 1."
                Exit Function
            End If

            Return True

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

        Const sBLANK_STRING As String = ""
        Dim sNative As String = sBLANK_STRING

        Try

            ' Set before the calculation so it holds on either path.
            bSeperateArrays = False
            If Not PlotIndicator(oDP, afLongIndicator, oIndicators, Nothing, False) Then
                GetEntryFilterData = False
                Exit Function
            End If
            ' The short output is the same array object as the long one, so a change through
            ' either reference shows in both.
            afShortIndicator = afLongIndicator
            GetEntryFilterData = True

        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNative)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
        End Try

    End Function


#End Region

#Region "PRIVATE"
    Private Function PlotIndicator(ByVal oDP As ZenveLor.CNSDPBase, ByRef afIndicator() As Single, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotBase, ByVal bShouldPlot As Boolean) As Boolean

        Dim bRes As Boolean
        With oIndicators
            ' All three parameters go to the library as raw Single values; afIndicator is filled
            ' by reference.
            bRes = .indLinearRegressionSlopeHistogram(0, oDP.NumRec, oDP.ArrClose(), _
                mafParamValue(0), mafParamValue(1), mafParamValue(2), afIndicator)

            If bRes And bShouldPlot Then
                ' VB array bounds are inclusive, so this creates NumRec elements, all zero; with
                ' 100 bars, indices 0 to 99 all hold 0.
                Dim afCenter(oDP.NumRec - 1) As Single

                ' Bars are drawn from a base of 0.0, with the zero array and the histogram values
                ' passed as the two range arrays.
                oPlot.PlotFullHistogram(0, oDP.NumRec - 1, 0.0#, afIndicator, _
                    manLineColor(0), manLineStyle(0), manLineWidth(0), afCenter, afIndicator)

                ' Scaling from the zero array together with the histogram keeps zero among the
                ' values given for scaling.
                oPlot.PlotFullScaleAuto(afCenter, afIndicator)
            End If

            ' Assigned after any drawing, so the caller gets the library's flag whether or not
            ' anything was drawn.
            PlotIndicator = bRes
        End With

    End Function
#End Region

End Class
