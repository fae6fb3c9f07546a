' Computes the Choppiness Index over a configurable period for the chart and for entry filters,
' and both paths go through the private PlotIndicator. Plot calls it with drawing turned on and
' ignores its result. GetEntryFilterData calls it with no plot object and drawing turned off, then
' returns the filled array as both the long and the short series. PlotIndicator checks the period
' and bar count, calls indChoppiness with high, low and close, and draws with an automatic scale
' only when asked.
Option Explicit On
Imports System
Imports System.Windows.Forms
Imports ZenveLor
Imports VelnoMex

'--------------------
' Choppiness
'--------------------
Public NotInheritable Class CChoppiness
    Inherits CIndicatorBase

    ''' <summary>
    ''' The default period is 14.
    ''' </summary>
    Public Sub New()
        InitializeDescription("Choppiness Index", "CHP", "Sum of the true ranges over the periods against the period's high-low range, on a log scale from trending (low) to choppy (high).")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeOscillator)
        InitializeParameters(1, New String() {"Periods"}, _
                             New enuParamType() {enuParamType.enuParamTypePeriod}, _
                             New Single() {14})
        InitializeDisplaySettings(1, New String() {"Choppiness"})
    End Sub

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        'PURPOSE: Validate indicator input parameters
        'PARAMETERS: sErrorDescription - explaination of error
        'RETURNS: True/Valid False/Invalid
        '-----------------------------------------------
        Dim sInnerStackTrace As String = String.Empty

        Try


            ' The comparison happens before rounding: 0.5 fails, while 1.4 passes and
            ' PlotIndicator later rounds it to 1.
            If mafParamValue(0) < 1.0F Then
                sErrorDescription = "Period must be greater than zero."
                ' Exit Function returns the default False.
                Exit Function
            End If

            Return True
        Catch excep As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sInnerStackTrace)
            ZenveLor.modOTError.LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sInnerStackTrace, False)
        End Try

    End Function

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)
        Dim sInnerStackTrace As String = String.Empty
        Dim afIndicatorArray() As Single


        Try

            ' The Boolean result is discarded. When PlotIndicator's checks fail, nothing is drawn
            ' and nothing is logged.
            Call Me.PlotIndicator(oDP, afIndicatorArray, oIndicators, oPlot, True)

        Catch excep As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sInnerStackTrace)
            ZenveLor.modOTError.LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sInnerStackTrace, False)
        End Try
    End Sub

    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
        Dim sInnerStackTrace As String = String.Empty
        Try

            ' This is set first, so it is False even when the computation fails.
            bSeperateArrays = False
            ' Passing Nothing for the plot object works because oPlot is only used inside the
            ' bShouldPlot branch.
            If Not Me.PlotIndicator(oDP, afLongIndicator, oIndicators, Nothing, False) Then Return False
            ' This copies the reference, so long and short are one array object.
            afShortIndicator = afLongIndicator
            Return True

        Catch excep As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sInnerStackTrace)
            ZenveLor.modOTError.LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sInnerStackTrace, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns False without calling the library when the period is below one or the data is too
    ''' short. On success, afIndicator holds the library's output. oPlot may be Nothing when
    ''' bShouldPlot is False.
    ''' </summary>
    Private Function PlotIndicator(ByVal oDP As CNSDPBase, ByRef afIndicator() As Single, ByVal oIndicators As CIndicatorLibBase, _
                                   ByVal oPlot As CSystemPlotBase, ByVal bShouldPlot As Boolean) As Boolean

        ' CInt rounds with ties to even, so a stored 14.5 gives 14.
        Dim iPeriod As Integer = CInt(mafParamValue(0))
        If iPeriod < 1 Then
            Return False
        End If
        If oDP.NumRec < 1 Then
            Return False
        End If
        ' There must be at least one more bar than the period. With period 14, NumRec must be 15
        ' or more, so 14 bars return False.
        If iPeriod + 1 > oDP.NumRec Then
            Return False
        End If

        ' afIndicator is this method's ByRef parameter, so whatever indChoppiness leaves in it
        ' reaches the caller's array variable.
        If Not oIndicators.indChoppiness(0, oDP.NumRec, oDP.ArrHigh, oDP.ArrLow, oDP.ArrClose, iPeriod, afIndicator) Then
            Return False
        End If
        If bShouldPlot Then
            Call oPlot.PlotFullIndicator(0, oDP.NumRec - 1, afIndicator, manLineColor(0), manLineStyle(0), manLineWidth(0), afIndicator, afIndicator)
            Call oPlot.PlotFullScaleAuto(afIndicator, afIndicator)
        End If
        Return True
    End Function
End Class
