' Holds only the settings of the Value Line confluence. Plot and GetEntryFilterData both pass the
' ten parameter values and the base class's line colours, styles and widths to the shared
' RunValueLineConfluence. Plot passes the plot object with True and ignores the arrays the routine
' fills. GetEntryFilterData passes Nothing with False and returns the routine's result. Each
' method catches and logs only the exceptions that FilterNativeException accepts.
Imports System.Runtime.InteropServices
Imports ZenveLor

''' <summary>
''' Value Line Confluence: the value line, the mid value of each period's money zone, is monitored
''' over the next periods; where enough of these levels fall within a cushion of each other they make
''' a confluence level. The long output is the nearest confluence level above the close, the short
''' output the nearest below. Plotting and entry filter data share one routine, RunValueLineConfluence in
''' the Money Zone module (083's modCommon).
''' </summary>
Public Class CValueLineConfluence
    Inherits ZenveLor.CIndicatorBase

    Public Sub New()
        InitializeDescription(235, "Value Line Confluence", "VL_Conf", "Confluence of the Value Line levels of recent periods: the nearest confirmed level above and below the close.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypePriceBased)
        ' The order of these ten names fixes the indexes ValidParameters reads: 0 is Size, 2 and 3
        ' are the lookbacks, 5 is ATR Periods and 8 is Min Confluence.
        InitializeParameters(10, New String() {"Size", "Unit", "Lookback EOD", "Lookback RT", "Boundary", "ATR Periods", "Confluence Lookback", "Confluence Buffer (ATRs)", "Min Confluence", "Level Duration"}, _
                             New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, _
                                                 enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger}, _
                             New Single() {1, enuMoneyZoneUnit.enuMoneyZoneUnitTicksPerIncrement, 1, 1, enuMoneyZoneBoundaries.enuDefault, 14, 10, 0.5, 2, 10})
        InitializeDisplaySettings(4, New String() {"Confluence Forming", "Confluence Confirmed", "Monitored Level", "Value Line"})
    End Sub

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        ' Size is a float and only zero or below is refused, so 0.25 passes.
        If ParameterValue(0) <= 0 Then
            sErrorDescription = "Size must be positive."
            Return False
        End If
        ' Both lookbacks are checked together, so either one at 0 fails the whole check.
        If ParameterValue(2) <= 0 OrElse ParameterValue(3) <= 0 Then
            sErrorDescription = "Lookback must be positive."
            Return False
        End If
        ' A Min Confluence of 1 passes. Unit, Boundary, Confluence Lookback, Confluence Buffer and
        ' Level Duration are not checked here.
        If ParameterValue(5) < 1 OrElse ParameterValue(8) < 1 Then
            sErrorDescription = "ATR Periods and Min Confluence must be at least one."
            Return False
        End If
        Return True
    End Function

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)
        Dim sNATIVE_STACK As String = String.Empty
        Try
            Dim afLongIndicator() As Single = Nothing
            Dim afShortIndicator() As Single = Nothing
            Dim bSeperateArrays As Boolean

            ' The routine's Boolean result, the three arrays it fills and bSeperateArrays are not
            ' read after this call.
            RunValueLineConfluence(oDP, oIndicators, oPlot, True, afLongIndicator, afShortIndicator, _
                                  bSeperateArrays, mafParamValue, manLineColor, manLineStyle, manLineWidth, True)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNATIVE_STACK)
            ' Logging ends the Sub. Exceptions that FilterNativeException rejects are not caught
            ' here and go on to the caller.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNATIVE_STACK, False)
        End Try
    End Sub

    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
        Dim sNATIVE_STACK As String = String.Empty
        Try
            ' This is the same call as in Plot, with Nothing and False in place of the plot object
            ' and True. The arrays and bSeperateArrays come back through this function's ByRef
            ' parameters.
            Return RunValueLineConfluence(oDP, oIndicators, Nothing, False, afLongIndicator, afShortIndicator, _
                                         bSeperateArrays, mafParamValue, manLineColor, manLineStyle, manLineWidth, True)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNATIVE_STACK)
            ' After logging, the Function reaches its end without a Return, so the caller gets
            ' False.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNATIVE_STACK, False)
        End Try
    End Function

End Class
