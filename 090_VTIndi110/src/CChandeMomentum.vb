' Computes the Chande Momentum Oscillator from closing prices over a configurable period, either
' for drawing on an automatic scale or as an entry-filter series. Plot and GetEntryFilterData both
' read the period through ParameterValue(0), take the close array from the data provider and call
' indChandeMomentumOscillator with the same arguments. Plot draws only when that call succeeds.
' GetEntryFilterData clones the result into separate long and short arrays and returns the call's
' outcome. ValidParameters rejects periods below two, and the class is not sealed, unlike the
' other indicators here.
Option Explicit On
Imports System
Imports System.Windows.Forms
Imports ZenveLor
Imports VelnoMex

'--------------------
' Chande Momentum Oscillator
'--------------------
Public Class CChandeMomentum
    Inherits CIndicatorBase

    ''' <summary>
    ''' The default period is 14, with one display line.
    ''' </summary>
    Public Sub New()
        InitializeDescription("Chande Momentum Oscillator", "CMO", "Sum of up moves less sum of down moves over their total, over the periods.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeOscillator)
        InitializeParameters(1, New String() {"Periods"}, _
                             New enuParamType() {enuParamType.enuParamTypePeriod}, _
                             New Single() {14})
        InitializeDisplaySettings(1, New String() {"Chande Momentum"})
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
            ' The comparison uses the raw value, so 1.6 is rejected even though it would round to
            ' 2. Values of 2 and above pass.
            If Me.ParameterValue(0) < 2 Then
                sErrorDescription = "Periods cannot be less than two."
                ' After a caught exception the function instead ends with its default result,
                ' False.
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
            Dim afPriceOpen() As Single = oDP.ArrOpen
            Dim afIndicatorArray() As Single
            With oDP
                ' Only closing prices feed the oscillator, and the period comes before the price
                ' array. The library's Boolean decides whether anything is drawn.
                If oIndicators.indChandeMomentumOscillator(0, .NumRec - 1, iPeriods, afPriceClose, afIndicatorArray) Then
                    ' The first argument is iPeriods rather than 0, so drawing begins at that bar.
                    ' With the default of 14, bars 0 to 13 are not drawn.
                    oPlot.PlotFullIndicator(iPeriods, .NumRec - 1, afIndicatorArray, manLineColor(0), Me.LineStyle(0), Me.LineWidth(0), afIndicatorArray, afIndicatorArray)
                    ' The scale comes from the indicator values alone; no guide levels are set.
                    oPlot.PlotFullScaleAuto(afIndicatorArray, afIndicatorArray)
                End If
            End With
        Catch excep As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sInnerStackTrace)
            ZenveLor.modOTError.LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sInnerStackTrace, False)
        End Try
    End Sub

    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
        Dim sInnerStackTrace As String = String.Empty
        Try
            Dim iPeriods As Integer = CInt(Me.ParameterValue(0))
            Dim afPriceHigh() As Single = oDP.ArrHigh
            Dim afPriceLow() As Single = oDP.ArrLow
            Dim afPriceClose() As Single = oDP.ArrClose
            Dim afPriceOpen() As Single = oDP.ArrOpen
            Dim bRetValue As Boolean
            Dim afIndicatorArray() As Single
            With oDP
                ' The outcome is kept in bRetValue and returned unchanged. Nothing below branches
                ' on it.
                bRetValue = oIndicators.indChandeMomentumOscillator(0, .NumRec - 1, iPeriods, afPriceClose, afIndicatorArray)
            End With
            ' Clone gives independent copies for long and short, so changing one does not alter
            ' the other.
            afLongIndicator = afIndicatorArray.Clone()
            afShortIndicator = afIndicatorArray.Clone()
            ' Both copies hold identical values, so the host is told to treat them as one series.
            bSeperateArrays = False
            Return bRetValue

        Catch excep As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sInnerStackTrace)
            ' After logging, the function ends without a Return and yields False.
            ZenveLor.modOTError.LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sInnerStackTrace, False)
        End Try

    End Function
End Class
