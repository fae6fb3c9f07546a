' Exposes the library's minus directional index as a one-parameter oscillator. Plot and
' GetEntryFilterData follow the same path. Each takes the Periods value and the provider's high,
' low and close arrays, then calls indDirectionalIndexMinus over indexes 0 to NumRec - 1. Plot
' draws the result and scales the chart to it. GetEntryFilterData returns the result as two
' independent copies for long and short. ValidParameters requires at least two periods.
Imports System.Runtime.InteropServices
Imports ZenveLor, VelnoMex

Public Class CDirectionalIndexMinus
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("Directional Index Minus", "DI_MINUS", "Wilder's minus directional indicator, the smoothed downward movement as a percentage of the true range.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeOscillator)
        InitializeParameters(1, New String() {"Periods"}, _
                             New enuParamType() {enuParamType.enuParamTypePeriod}, _
                             New Single() {14})
        InitializeDisplaySettings(1, New String() {"-DI"})
    End Sub

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Const sPROCEDURE As String = "CDirectionalIndexMinus.ValidParameters"
        Dim sNativeStackInfo As String = [String].Empty

        Try
            ' The default of 14 passes; a value of 1 sets the message and returns False.
            If ParameterValue(0) < 2 Then
                sErrorDescription = "Periods cannot be less than two."
                Return False
            End If

            Return True

        Catch exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStackInfo, False)
        End Try

    End Function

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)
        Const sPROCEDURE As String = "CDirectionalIndexMinus.Plot"
        Dim sNativeStackInfo As String = [String].Empty

        Try
            Dim nPeriods As Integer
            Dim afHigh() As Single, afLow() As Single, afClose() As Single, afInd() As Single

            ' The same Periods value controls both the calculation and the first plotted index.
            nPeriods = ParameterValue(0)

            afHigh = oDP.ArrHigh
            afLow = oDP.ArrLow
            afClose = oDP.ArrClose()

            With oDP
                ' The end argument is the last index, NumRec - 1, not the record count. Drawing
                ' starts at index nPeriods, so with 14 periods indexes 0 to 13 are not plotted.
                If oIndicators.indDirectionalIndexMinus(0, .NumRec - 1, nPeriods, afHigh, afLow, afClose, afInd) Then
                    'Plot results in passed chart
                    oPlot.PlotFullIndicator(nPeriods, .NumRec - 1, afInd, manLineColor(0), LineStyle(0), LineWidth(0), afInd, afInd)
                    ' The chart is scaled from the indicator alone, passing it as both the min and
                    ' the max array.
                    oPlot.PlotFullScaleAuto(afInd, afInd)
                End If
            End With

        Catch exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStackInfo, False)
        End Try

    End Sub

    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
        Const sPROCEDURE As String = "CDirectionalIndexMinus.GetEntryFilterData"
        Dim sNativeStackInfo As String = [String].Empty

        Try
            Dim bRetVal As Boolean
            Dim nPeriods As Integer
            Dim afHigh() As Single, afLow() As Single, afClose() As Single, afInd() As Single

            nPeriods = ParameterValue(0)

            afHigh = oDP.ArrHigh
            afLow = oDP.ArrLow
            afClose = oDP.ArrClose()

            With oDP
                ' The result is kept in bRetVal rather than tested, so the copying below runs
                ' whatever the calculation returned.
                bRetVal = oIndicators.indDirectionalIndexMinus(0, .NumRec - 1, nPeriods, afHigh, afLow, afClose, afInd)

                'Results are only calculated once, so give the afLongIndicator and
                'afShortIndicator arrays their own copies of the same values...
                afLongIndicator = CType(afInd.Clone(), Single())
                afShortIndicator = CType(afInd.Clone(), Single())

                'BCS does not support Seperate Arrays for Long and Short Side of Indicator
                bSeperateArrays = False
            End With

            ' The caller gets the library's success flag, not a check of the copied arrays.
            Return bRetVal

        Catch exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackInfo)
            ' After logging, the function returns its default, False.
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStackInfo, False)
        End Try

    End Function

End Class
