' Computes Chaikin Volatility from the high and low arrays over a configurable period and supplies
' it to the chart or to entry filters. Plot and GetEntryFilterData both call indChaikinVolatility
' with the bar count, the two price arrays and the rounded first parameter. Plot draws the result
' on an automatic scale when the call succeeds. GetEntryFilterData returns it as one shared long
' and short series. ValidParameters accepts any period of one or more.
Option Explicit On
Imports System
Imports System.Windows.Forms
Imports ZenveLor
Imports VelnoMex

'--------------------
' Chaikin Volatility
'--------------------
Public NotInheritable Class CChaikinVolatility
    Inherits CIndicatorBase

    ''' <summary>
    ''' The default period is 10. Only highs and lows feed this indicator; close and volume are
    ''' never passed.
    ''' </summary>
    Public Sub New()
        InitializeDescription("Chaikin Volatility", "CHVTY", "Rate of change of the averaged high-low range over the periods.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeZeroBased)
        InitializeParameters(1, New String() {"Periods"}, _
                             New enuParamType() {enuParamType.enuParamTypePeriod}, _
                             New Single() {10})
        InitializeDisplaySettings(1, New String() {"Chaikin Volatility"})
    End Sub

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)
        Dim sInnerStackTrace As String = String.Empty
        Dim afIndicatorArray() As Single

        Try


            'PROCESS:	Plot a GDI+ Line

            With oDP
                ' CInt rounds the stored Single with ties to even, so 1.5 becomes 2 and 2.5 also
                ' becomes 2. On a False return nothing is drawn.
                If oIndicators.indChaikinVolatility(0, .NumRec, .ArrHigh, .ArrLow, CInt(mafParamValue(0)), afIndicatorArray) Then
                    oPlot.PlotFullIndicator(0, .NumRec - 1, afIndicatorArray, manLineColor(0), manLineStyle(0), manLineWidth(0), afIndicatorArray, afIndicatorArray)
                    oPlot.PlotFullScaleAuto(afIndicatorArray, afIndicatorArray)
                End If
            End With

        Catch excep As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sInnerStackTrace)
            ZenveLor.modOTError.LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sInnerStackTrace, False)
        End Try

    End Sub

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        'PURPOSE: Validate indicator input parameters
        'PARAMETERS: sErrorDescription - explaination of error
        'RETURNS: True/Valid False/Invalid
        '-----------------------------------------------
        Dim sInnerStackTrace As String = String.Empty

        Try

            ' The comparison happens before rounding: 0.9 is rejected, while 1.0 passes and
            ' becomes period 1.
            If mafParamValue(0) < 1.0F Then
                sErrorDescription = "Periods cannot be less than one (1)."
                ' Exit Function returns the default False, which signals the error together with
                ' sErrorDescription.
                Exit Function
            End If

            Return True
        Catch excep As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sInnerStackTrace)
            ZenveLor.modOTError.LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sInnerStackTrace, False)
        End Try

    End Function

    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
        Dim sInnerStackTrace As String = String.Empty
        Try
            Dim bOK As Boolean
            With oDP
                ' Unlike the CCI version, no positivity test comes before this call. The stored
                ' period goes to the library after rounding only.
                bOK = oIndicators.indChaikinVolatility(0, .NumRec, .ArrHigh, .ArrLow, CInt(mafParamValue(0)), afLongIndicator)
                If bOK Then
                    ' This copies the reference, so long and short are the same array.
                    afShortIndicator = afLongIndicator
                End If
                bSeperateArrays = False
            End With
            ' The result is False whenever the library call fails. After a caught exception the
            ' function also yields False.
            Return bOK
        Catch excep As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sInnerStackTrace)
            ZenveLor.modOTError.LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sInnerStackTrace, False)
        End Try

    End Function
End Class
