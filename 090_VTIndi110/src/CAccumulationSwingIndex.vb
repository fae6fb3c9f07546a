' Calculate feeds open, high, low and close to the library's swing index routine. Periods is
' rounded by CInt, and Limit Move is passed through as a Single. Calculate returns False without
' calling the library when there are no bars, so neither Plot nor GetEntryFilterData produces
' output for an empty data set. Plot scales the single line against itself, and entry filters
' share one array between the long and short sides. If FilterNativeException accepts an exception,
' it is logged and the method returns with no result.
Imports System.Runtime.InteropServices
Imports ZenveLor

''' <summary>
''' Wilder's accumulation swing index, the swing index summed over the periods, in the indicator's
''' own pane; the script language's ASWING names it. Entry filters get the one series for both
''' sides.
''' </summary>
Public NotInheritable Class CAccumulationSwingIndex
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("Accumulation Swing Index", "ASWING", "Wilder's swing index of open, high, low and close, limited by the limit move and summed over the periods.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeAccumulation)
        InitializeParameters(2, New String() {"Periods", "Limit Move"}, New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeFloat}, New Single() {10, 3})
        InitializeDisplaySettings(1, New String() {"ASI"})
    End Sub

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        ' Because of the ElseIf, only the first failing check is reported. With Periods 0 and
        ' Limit Move 0, only the Periods message comes back.
        If mafParamValue(0) < 1 Then
            sErrorDescription = "Periods cannot be less than one (1)."
            Return False
        ElseIf mafParamValue(1) <= 0 Then
            sErrorDescription = "Limit Move must be greater than zero (0)."
            Return False
        End If
        Return True
    End Function

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)
        Dim sSource As String = String.Empty
        Try
            Dim afASI() As Single = Nothing
            If Calculate(oDP, oIndicators, afASI) Then
                oPlot.PlotFullIndicator(0, oDP.NumRec - 1, afASI, manLineColor(0), manLineStyle(0), manLineWidth(0), afASI, afASI)
                oPlot.PlotFullScaleAuto(afASI, afASI)
            End If
        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub

    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
        Dim sSource As String = String.Empty
        Try
            GetEntryFilterData = Calculate(oDP, oIndicators, afLongIndicator)
            ' Both sides reference the same array, which bSeperateArrays = False reports.
            afShortIndicator = afLongIndicator
            bSeperateArrays = False
        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Function

    Private Function Calculate(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afASI() As Single) As Boolean
        If oDP.NumRec <= 0 Then Return False
        ' A Periods value of 1.4 passes ValidParameters, and CInt rounds it to 1. A value of 0.5
        ' is rejected there, although CInt would give 0.
        Return oIndicators.indAccumulationSwingIndex(0, oDP.NumRec, oDP.ArrOpen, oDP.ArrHigh, oDP.ArrLow, oDP.ArrClose, CInt(mafParamValue(0)), mafParamValue(1), afASI)
    End Function

End Class
