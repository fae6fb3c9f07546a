' Exposes the library's R2V ratio, computed over Periods bars, as a single-line zero-based
' indicator. GetEntryFilterData asks the indicator library for the series and returns it as both
' long and short filter data, and Plot calls that method and draws the result.
Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CR2VRatio
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("R2V Ratio", "R2V", "The R2V ratio of the bars over the periods.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeZeroBased)
        ' Periods (default 14) is the only parameter, and it is passed to the library call as an
        ' integer.
        InitializeParameters(1, New String() {"Periods"}, New enuParamType() {enuParamType.enuParamTypePeriod}, New Single() {14})
        InitializeDisplaySettings(1, New String() {"R2V Ratio"})
    End Sub

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean

        Const sSOURCE_FILE As String = "CR2VRatio.vb"
        Dim sMethodName As String = String.Empty


        Try

            ' Any value below two, including zero or a negative number, is rejected. An exception
            ' also yields False, because the function then ends without a Return.
            If ParameterValue(0) >= 2 Then
                Return True
            Else
                sErrorDescription = "Periods cannot be less than two."
                Return False
            End If


        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMethodName)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sMethodName, False)

        End Try

    End Function

    Public Overrides Sub Plot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotExBase, ByVal oSignals As ZenveLor.CVoteLineBase)
        Const sSOURCE_FILE As String = "CR2VRatio.vb"
        Dim sMethodName As String = String.Empty


        Try

            ' These arrays are passed ByRef, so the library call may replace them. After
            ' GetEntryFilterData returns, both names refer to the same array.
            Dim UpperArray(oDP.NumRec - 1) As Single
            Dim LowerArray(oDP.NumRec - 1) As Single
            ' Nothing assigned to a Boolean gives False. The value is overwritten by the call and
            ' is not read afterwards.
            Dim bSeperatePlots As Boolean = Nothing

            If Not Me.GetEntryFilterData(oDP, oIndicators, UpperArray, LowerArray, bSeperatePlots) Then
                Exit Sub
            End If

            ' Drawing starts at bar 0, and the single series is used both as the value and as both
            ' scale bounds.
            oPlot.PlotFullIndicator(0, oDP.NumRec - 1, UpperArray, Me.ArrLineColor(0), Me.ArrLineStyle(0), Me.ArrLineWidth(0), LowerArray, UpperArray)
            oPlot.PlotFullScaleAuto(LowerArray, UpperArray)


            Exit Sub


        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMethodName)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sMethodName, False)

            Exit Sub

        End Try

    End Sub

    Public Overrides Function GetEntryFilterData(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
        Const sSOURCE_FILE As String = "CR2VRatio.vb"

        Dim sMethodName As String = String.Empty
        Try

            If Not oIndicators.indR2VRatio(oDP, CInt(Me.ParameterValue(0)), afLongIndicator) Then
                Return False
            End If
            ' Unlike the clone used for the crossover count, this shares one array between long
            ' and short, so a change made through either name is visible through the other.
            afShortIndicator = afLongIndicator
            bSeperateArrays = False


            Return True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMethodName)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sMethodName, False)

        End Try

    End Function

End Class
