' Provides a value-line indicator whose calculation and drawing are both delegated to
' RunValueLineIndicator. Plot allocates long and short arrays and asks for drawing.
' GetEntryFilterData passes the caller's arrays through without a plot. Both pass the same
' parameter and line-setting arrays, so drawn and filter output come from one set of settings.
' ValidParameters checks only Size and the two lookbacks.
Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CValueLine
    Inherits ZenveLor.CIndicatorBase

    Public Sub New()
        MyBase.New()
        InitializeDescription("Value Line", "VL", "The value line of each period between the chosen boundaries: the middle of its money zone.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypePriceBased)
        ' Six parameters: the same five zone settings as the money zone systems, plus Number of
        ' Lines (default 10). ValidParameters leaves Number of Lines unchecked, along with Unit
        ' and Boundary.
        InitializeParameters(6, New String() {"Size", "Unit", "Lookback EOD", "Lookback RT", "Boundary", "Number of Lines"}, _
                             New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger}, _
                             New Single() {1, enuMoneyZoneUnit.enuMoneyZoneUnitTicksPerIncrement, 20, 2, enuMoneyZoneBoundaries.enuDefault, 10})
        InitializeDisplaySettings(1, New String() {"Value Line"})
    End Sub

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean

        Const sPROC_NAME As String = "ValidParameters"

        Dim sNATIVE_STACK As String = String.Empty

        Try

            ' Size is tested first, so Size 0 together with Lookback RT 0 reports only the size
            ' message.
            If ParameterValue(0) <= 0 Then
                sErrorDescription = "Size must be positive."
                Return False
            End If

            ' Either lookback alone can fail: Lookback EOD 20 with Lookback RT 0 is rejected.
            If ParameterValue(2) <= 0 OrElse ParameterValue(3) <= 0 Then
                sErrorDescription = "Lookback must be positive."
                Return False
            End If

            Return True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNATIVE_STACK)

            ' After a caught exception, sErrorDescription is left as passed in and the function
            ' returns False, the Boolean default.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNATIVE_STACK, False)

        End Try

    End Function
    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, _
                               ByVal oIndicators As CIndicatorLibBase, _
                               ByVal oPlot As CSystemPlotExBase, _
                               ByVal oSignals As CVoteLineBase)


        Const sPROC_NAME As String = "Plot"

        Dim sNATIVE_STACK As String = String.Empty


        Try
            Dim afLongIndicator() As Single
            Dim afShortIndicator() As Single
            Dim bSeperateArrays As Boolean

            ' Arrays of NumRec elements, indexed 0 to NumRec - 1, and empty when there are no
            ' records. They exist only for this call and are discarded after drawing.
            ReDim afLongIndicator(0 To oDP.NumRec - 1)
            ReDim afShortIndicator(0 To oDP.NumRec - 1)

            ' Plot mode: oPlot is passed with the first flag True; the last flag is True here as
            ' in GetEntryFilterData.
            RunValueLineIndicator(oDP, oIndicators, oPlot, True, afLongIndicator, afShortIndicator, _
                                               bSeperateArrays, mafParamValue, manLineColor, manLineStyle, manLineWidth, True)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNATIVE_STACK)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNATIVE_STACK, False)

        End Try
    End Sub
    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, _
                                                  ByVal oIndicators As CIndicatorLibBase, _
                                                  ByRef afLongIndicator() As Single, _
                                                 ByRef afShortIndicator() As Single, _
                                                ByRef bSeperateArrays As Boolean) As Boolean


        Const sPROC_NAME As String = "GetEntryFilterData"

        Dim sNATIVE_STACK As String = String.Empty

        Try

            ' No plot and a False flag. The arrays are ByRef, so whatever RunValueLineIndicator
            ' assigns reaches the caller. If it throws, this assignment never happens and the
            ' result stays False.
            GetEntryFilterData = RunValueLineIndicator(oDP, oIndicators, Nothing, False, _
                                                       afLongIndicator, afShortIndicator, _
                                                       bSeperateArrays, mafParamValue, manLineColor, manLineStyle, manLineWidth, True)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNATIVE_STACK)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNATIVE_STACK, False)

        End Try

    End Function

End Class
