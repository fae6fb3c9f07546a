' Computes a money flow series from the data provider's closes and volume over one period setting,
' then either draws it on the chart or returns it for entry filtering. The constructor registers a
' single period parameter at index 0, and every other method reads it through ParameterValue(0).
' Plot and GetEntryFilterData make the same library call over records 0 to NumRec and differ only
' in where the result goes. Each method logs exceptions the native filter accepts and then returns
' quietly.
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports ZenveLor

''' <summary>
''' Money flow indicator, computed by the indicator library from closes and volume over one period
''' setting.
''' </summary>
Public Class CIndMoneyFlow
    Inherits CIndicatorBase

    ''' <summary>
    ''' The name, type and default arrays are parallel and each holds one entry, so the default of
    ''' 14 is the value later read at index 0.
    ''' </summary>
    Public Sub New()
        InitializeDescription("Money Flow", "MF", "Money flow of the closes and volume over the periods.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeZeroBased)
        InitializeParameters(1, New String() {"Periods"}, _
                             New enuParamType() {enuParamType.enuParamTypePeriod}, _
                             New Single() {14})
        InitializeDisplaySettings(1, New String() {"Money Flow"})
    End Sub

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Const sPROC As String = "CIndMoneyFlow.ValidParameters"
        Dim sERROR_DESC As String = String.Empty

        ' If FilterNativeException accepts an exception, it is logged and the function returns
        ' False, the Boolean default, because ValidParameters was never assigned.
        Try
            ' The period count must be positive. Zero and negative values are rejected with a
            ' message.
            If ParameterValue(0) > 0 Then
                ValidParameters = True
            Else
                sErrorDescription = "Periods must be greater than 0."
                Return False
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sERROR_DESC)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sERROR_DESC, False)
            Exit Function
        End Try

    End Function

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)
        Const sPROC As String = "CIndMoneyFlow.Plot"
        Dim sERROR_DESC As String = String.Empty

        Try
            Dim afValues() As Single = Nothing
            Dim iPeriods As Integer
            iPeriods = ParameterValue(0)

            ' Draws only when the library reports success. Otherwise the chart is left unchanged.
            If oIndicators.indCalculateMoneyFlow(0, oDP.NumRec, oDP.ArrClose, oDP.ArrVolume, iPeriods, afValues) = True Then
                ' The single result array is given as every data argument. The drawn range runs
                ' from 0 to NumRec - 1, so 100 records draw indices 0 to 99.
                oPlot.PlotFullScaleAuto(afValues, afValues)
                oPlot.PlotFullIndicator(0, oDP.NumRec - 1, afValues, ColorTranslator.ToWin32(LineColor(0)), LineStyle(0), LineWidth(0), afValues, afValues)
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sERROR_DESC)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sERROR_DESC, False)
            Exit Sub
        End Try
    End Sub

    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
        Const sPROC As String = "CIndMoneyFlow.GetEntryFilterData"
        Dim sERROR_DESC As String = String.Empty

        Try
            Dim afValues() As Single = Nothing
            Dim bVal As Boolean
            Dim iPeriods As Integer
            iPeriods = ParameterValue(0)

            ' The library result is passed straight back. Long and short filters share one array,
            ' and bSeperateArrays is not set.
            bVal = oIndicators.indCalculateMoneyFlow(0, oDP.NumRec, oDP.ArrClose, oDP.ArrVolume, iPeriods, afLongIndicator)
            afShortIndicator = afLongIndicator

            Return bVal

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sERROR_DESC)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sERROR_DESC, False)
            ' Leaving here returns False, and the arrays keep whatever was assigned before the
            ' exception.
            Exit Function
        End Try
    End Function
End Class
