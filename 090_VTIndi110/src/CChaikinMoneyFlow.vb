' Computes Chaikin Money Flow from high, low, close and volume over a configurable period. It
' either draws the series on an automatically scaled chart or returns it for entry filters. Plot
' and GetEntryFilterData both take the four arrays from the data provider, read the period through
' ParameterValue(0) and call indChaikinMoneyFlow on the supplied library with the same arguments.
' ValidParameters rejects periods below two.
Option Explicit On
Imports System
Imports System.Windows.Forms
Imports ZenveLor
Imports VelnoMex

'--------------------
' Chaikin Money Flow
'--------------------
Public NotInheritable Class CChaikinMoneyFlow
    Inherits CIndicatorBase

    ''' <summary>
    ''' The default period is 21. One parameter slot and one display line are registered.
    ''' </summary>
    Public Sub New()
        InitializeDescription("Chaikin Money Flow", "CHMF", "Volume weighted by where the close lies in each bar, summed over the periods as a share of the volume.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeOscillator)
        InitializeParameters(1, New String() {"Periods"}, _
                             New enuParamType() {enuParamType.enuParamTypePeriod}, _
                             New Single() {21})
        InitializeDisplaySettings(1, New String() {"Chaikin Money Flow"})
    End Sub

    ''' <summary>
    ''' This equals Single.MinValue, the most negative finite Single.
    ''' </summary>
    Public Const FLT_FLOOR As Single = -3.4028235E+38F

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        'PURPOSE: Validate indicator input parameters
        'PARAMETERS: sErrorDescription - explaination of error
        'RETURNS: True/Valid False/Invalid
        '-----------------------------------------------
        Dim sInnerStackTrace As String = String.Empty
        Try
            ' The value is compared before any rounding, so 1.5 fails here even though CInt would
            ' turn it into 2.
            If Me.ParameterValue(0) < 2 Then
                sErrorDescription = "Periods cannot be less than two."
                ' After a caught exception the function also ends with its default result, False.
                Return False
            End If
            Return True
        Catch excep As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sInnerStackTrace)
            ZenveLor.modOTError.LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sInnerStackTrace, False)
        End Try

    End Function

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)
        Dim sInnerStackTrace As String = String.Empty
        Try
            'PROCESS:	Plot a GDI+ Line

            Dim iPeriods As Integer = CInt(Me.ParameterValue(0))
            Dim afPriceHigh() As Single = oDP.ArrHigh
            Dim afPriceLow() As Single = oDP.ArrLow
            Dim afPriceClose() As Single = oDP.ArrClose
            Dim afVolume() As Single = oDP.ArrVolume
            Dim afIndicatorArray() As Single
            With oDP
                ' Here the period comes before the price arrays in the call, unlike indCCI. The
                ' library's Boolean decides whether anything is plotted.
                If oIndicators.indChaikinMoneyFlow(0, .NumRec, iPeriods, afPriceHigh, afPriceLow, afPriceClose, afVolume, afIndicatorArray) Then
                    ' The first argument is iPeriods where the CCI plot passes 0, so drawing
                    ' begins at bar iPeriods. With the default of 21, bars 0 to 20 are not drawn.
                    oPlot.PlotFullIndicator(iPeriods, .NumRec - 1, afIndicatorArray, manLineColor(0), Me.LineStyle(0), Me.LineWidth(0), afIndicatorArray, afIndicatorArray)
                    ' The scale is derived from the indicator values alone, with no fixed guide
                    ' lines.
                    oPlot.PlotFullScaleAuto(afIndicatorArray, afIndicatorArray)
                End If
            End With
        Catch excep As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sInnerStackTrace)
            ZenveLor.modOTError.LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sInnerStackTrace, False)
        End Try
    End Sub

    ''' <summary>
    ''' This returns whatever indChaikinMoneyFlow reports. The period is not tested here, so
    ''' ValidParameters is the only check on it.
    ''' </summary>
    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
        Dim sInnerStackTrace As String = String.Empty
        Try
            Dim afPriceHigh() As Single = oDP.ArrHigh
            Dim afPriceLow() As Single = oDP.ArrLow
            Dim afPriceClose() As Single = oDP.ArrClose
            Dim afVolume() As Single = oDP.ArrVolume
            Dim iPeriods As Integer = CInt(Me.ParameterValue(0))
            Dim bRetValue As Boolean
            Dim afIndicatorArray() As Single
            With oDP
                bRetValue = oIndicators.indChaikinMoneyFlow(0, .NumRec, iPeriods, afPriceHigh, afPriceLow, afPriceClose, afVolume, afIndicatorArray)
            End With
            ' Clone gives the long and short outputs separate arrays, so the caller can change one
            ' without affecting the other.
            afLongIndicator = afIndicatorArray.Clone()
            afShortIndicator = afIndicatorArray.Clone()
            ' Long and short hold identical values, so the host is told to treat them as one
            ' series.
            bSeperateArrays = False
            Return bRetValue

        Catch excep As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sInnerStackTrace)
            ' After logging, the function ends without a Return and so yields False.
            ZenveLor.modOTError.LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sInnerStackTrace, False)
        End Try

    End Function
End Class
