' Computes the money zone through RunMZIndicator, which is reached from two entry points. Plot
' draws the zone on a chart using the instance's parameter values, line colors, styles and widths.
' GetEntryFilterData hands the zone's two arrays back to the caller. Both pass the same settings,
' so a chart and a filter built from one instance see the same zone. The constructor sets up the
' five parameters and two lines that these calls read, and every method logs its errors through
' modOTError instead of letting them leave the method.
Imports ZenveLor

''' <summary>
''' Indicator that draws the money zone: at each period boundary the zone high goes to the long line
''' and the zone low to the short line. This library keeps the default boundaries (a day for intraday
''' data, a month otherwise); the Money Zone 2 library adds a boundary parameter. The systems of this
''' library read the zone through GetEntryFilterData.
''' </summary>
Public Class CMoneyZone
    Inherits ZenveLor.CIndicatorBase

    Public Sub New()
        MyBase.New()
        InitializeDescription("Money Zone", "MZ", "The money zone of each period: the high and low of the price range that traded the most volume.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypePriceEnvelope)
        ' Parameter order fixes the indexes ValidParameters reads: 0 Size (default 1), 1 Unit
        ' (ticks per increment), 2 and 3 the end-of-day and real-time lookbacks (20 and 2), and 4
        ' the number of lines (10). The defaults are Single like every parameter value, so the
        ' Unit enum is stored as a number.
        InitializeParameters(5, New String() {"Size", "Unit", "Lookback EOD", "Lookback RT", "Number of Lines"}, _
                             New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger}, _
                             New Single() {1, enuMoneyZoneUnit.enuMoneyZoneUnitTicksPerIncrement, 20, 2, 10})
        ' Two lines, Zone High and Zone Low; their colors, styles and widths go to RunMZIndicator
        ' through manLineColor, manLineStyle and manLineWidth.
        InitializeDisplaySettings(2, New String() {"Zone High", "Zone Low"})
    End Sub

    ''' <summary>
    ''' Only Size and the two lookbacks are checked; Unit and Number of Lines pass as they are.
    ''' </summary>
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sNativeStack As String = String.Empty
        Try
            ' Example: Size 0 fails with the Size message; Size 1 with lookbacks 20 and 2 passes;
            ' a real-time lookback of 0 fails with the Lookback message.
            If Me.ParameterValue(0) <= 0 Then
                sErrorDescription = "Size must be positive."
                Return False
            ElseIf Me.ParameterValue(2) <= 0 OrElse Me.ParameterValue(3) <= 0 Then
                sErrorDescription = "Lookback must be positive."
                Return False
            End If
            Return True
        Catch oExcept As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            Call modOTError.LogError(oExcept, Err.Number, Err.Description, _
                                     oExcept.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
        End Try
    End Function

    Public Overrides Sub Plot(ByVal oDP As ZenveLor.CNSDPBase, _
                              ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
                              ByVal oPlot As ZenveLor.CSystemPlotExBase, _
                              ByVal oSignals As ZenveLor.CVoteLineBase)
        Dim sNativeStack As String = String.Empty
        Try
            Dim afZoneHigh() As Single = Nothing
            Dim afZoneLow() As Single = Nothing
            Dim bSeperateArrays As Boolean

            ' True together with the plot object makes the call draw; the arrays come back filled
            ' but Plot does not use them.
            Call RunMZIndicator(oDP, oIndicators, oPlot, True, 0, False, afZoneHigh, afZoneLow, bSeperateArrays, _
                                mafParamValue, manLineColor, manLineStyle, manLineWidth, False)
        Catch oExcept As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            Call modOTError.LogError(oExcept, Err.Number, Err.Description, _
                                     oExcept.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
        End Try
    End Sub

    Public Overrides Function GetEntryFilterData(ByVal oDP As ZenveLor.CNSDPBase, _
                                                 ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
                                                 ByRef afLongIndicator() As Single, _
                                                 ByRef afShortIndicator() As Single, _
                                                 ByRef bSeperateArrays As Boolean) As Boolean
        Dim sNativeStack As String = String.Empty
        Try
            ' The same call as Plot, except that it passes Nothing for the plot and False in place
            ' of True, so the zone is only computed and returned through the ByRef arrays. The
            ' result is RunMZIndicator's own.
            Return RunMZIndicator(oDP, oIndicators, Nothing, False, 0, False, afLongIndicator, afShortIndicator, bSeperateArrays, _
                                  mafParamValue, manLineColor, manLineStyle, manLineWidth, False)
        Catch oExcept As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            Call modOTError.LogError(oExcept, Err.Number, Err.Description, _
                                     oExcept.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
        End Try
    End Function

End Class
