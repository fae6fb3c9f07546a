' Both public methods call the library's accumulation/distribution routine directly, passing high,
' low, close and volume over all NumRec bars. There is no parameter to validate and no check for
' an empty data set before the call. Plot scales the line by its own values, and
' GetEntryFilterData gives the same array to both sides. If FilterNativeException accepts an
' exception, it is logged and the method returns with no result.
Imports System.Runtime.InteropServices
Imports ZenveLor

''' <summary>
''' The accumulation/distribution line in the indicator's own pane; the script language's AD names
''' it. It takes no parameters, and entry filters get the one series for both sides.
''' </summary>
Public NotInheritable Class CAccumDist
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("Accumulation/Distribution", "AD", "The running sum of volume weighted by where the close lies in each bar's range.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeAccumulation)
        InitializeDisplaySettings(1, New String() {"A/D"})
    End Sub

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)
        Dim sSource As String = String.Empty
        Try
            Dim afAD() As Single = Nothing
            If oIndicators.indAccumDist(0, oDP.NumRec, oDP.ArrHigh, oDP.ArrLow, oDP.ArrClose, oDP.ArrVolume, afAD) Then
                ' afAD is passed as both bound arrays, so the line is scaled only against itself.
                oPlot.PlotFullIndicator(0, oDP.NumRec - 1, afAD, manLineColor(0), manLineStyle(0), manLineWidth(0), afAD, afAD)
                oPlot.PlotFullScaleAuto(afAD, afAD)
            End If
        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub

    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
        Dim sSource As String = String.Empty
        Try
            GetEntryFilterData = oIndicators.indAccumDist(0, oDP.NumRec, oDP.ArrHigh, oDP.ArrLow, oDP.ArrClose, oDP.ArrVolume, afLongIndicator)
            ' Both sides now reference one array, so bSeperateArrays is False.
            afShortIndicator = afLongIndicator
            bSeperateArrays = False
        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            ' If the exception comes from the library call, the function result stays False and
            ' bSeperateArrays is left unset.
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Function

End Class
