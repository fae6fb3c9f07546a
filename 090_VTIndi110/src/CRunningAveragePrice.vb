' Computes the running average of the closing prices and sends the same series to the chart or to
' the entry filter. No parameters are set up, and ValidParameters returns True. Plot and
' GetEntryFilterData both go through the private PlotIndicator, which calls the library and draws
' only when asked. GetEntryFilterData passes Nothing for the plot object and turns drawing off.
Imports ZenveLor

Public NotInheritable Class CRunningAveragePrice
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("Running Average Price", "RAP", "The running average of the closes.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeLevel)
        InitializeDisplaySettings(1, New String() {"Running Average"})
    End Sub

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean

        Dim sTrace As String = String.Empty

        Try
            ValidParameters = True

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
        End Try
    End Function

#Region "IndicatorPlot:  Running Average Price"

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)

        Dim sTrace As String = String.Empty
        Dim afRunAvgPrice() As Single

        Try
            ' The computed array is local and dropped afterwards; only the drawing matters here.
            Call PlotIndicator(oDP, afRunAvgPrice, oIndicators, oPlot, True)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
        End Try
    End Sub

#End Region

    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean

        Dim sTrace As String = String.Empty

        Try
            ' This is set before the computation, so it is False even when the function returns
            ' early.
            bSeperateArrays = False
            ' Passing Nothing as the plot is harmless only because bShouldPlot is False, so
            ' PlotIndicator never touches oPlot.
            If Not PlotIndicator(oDP, afLongIndicator, oIndicators, Nothing, False) Then Return False
            ' Both directions share one array reference.
            afShortIndicator = afLongIndicator
            Return True

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
        End Try
    End Function

    ''' <summary>
    ''' Fills afIndicator with the library's running average over all closes from index 0 and
    ''' returns its success flag. It has no Try of its own, so exceptions reach the caller's Catch.
    ''' </summary>
    Private Function PlotIndicator(ByVal oDP As CNSDPBase, ByRef afIndicator() As Single, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal bShouldPlot As Boolean) As Boolean
        Dim bRetVal As Boolean

        bRetVal = oIndicators.indRunningAveragePrice(0, oDP.NumRec, oDP.ArrClose, afIndicator)

        ' Drawing happens only when the computation succeeded and the caller asked for it.
        If bRetVal And bShouldPlot Then
            ' The series itself is passed as both range arrays, so the range follows the data
            ' rather than a fixed band.
            oPlot.PlotFullIndicator(0, oDP.NumRec - 1, afIndicator, manLineColor(0), manLineStyle(0), manLineWidth(0), afIndicator, afIndicator)
            oPlot.PlotFullScaleAuto(afIndicator, afIndicator)
        End If
        Return bRetVal
    End Function

End Class
