' Computes the Inertia oscillator from high and low prices through the indicator library, and
' either draws it or returns it as an entry filter. ValidParameters enforces the period limits.
' Plot and GetEntryFilterData both go through PlotIndicator, which reads the three periods, calls
' indInertia and draws only when asked. The filter path passes no plot object and uses one array
' for both long and short.
Imports System.Runtime.InteropServices
Imports ZenveLor

Public NotInheritable Class CInertia
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("Inertia", "INERTIA", "Dorsey's inertia: the relative volatility index smoothed by a moving average.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeOscillator)
        InitializeParameters(3, New String() {"RVI Periods", "Standard Deviation Periods", "Moving Average Periods"}, _
                             New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod}, _
                             New Single() {14, 10, 20})
        InitializeDisplaySettings(1, New String() {"Inertia"})
    End Sub

    ''' <summary>
    ''' Each failed check sets the message and leaves through Exit Function, so the function returns
    ''' its default of False; True is set only after every check passes. Example: RVI 14 with a
    ''' standard deviation period of 20 fails because 20 is greater than 14.
    ''' </summary>
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Const sPROC As String = "CInertia.ValidParameters"
        Dim sERROR_DESC As String = String.Empty

        Try

            If mafParamValue(0) < 2 Then
                sErrorDescription = "RVI Periods must be greater than one."
                Exit Function
            End If

            If mafParamValue(1) < 2 Then
                sErrorDescription = "Standard Deviation Periods must be greater than one."
                Exit Function
            End If

            If mafParamValue(2) < 1 Then
                sErrorDescription = "MovingAverage Periods must be greater than zero."
                Exit Function
            End If

            If mafParamValue(1) > mafParamValue(0) Then
                sErrorDescription = "Standard Deviation Periods must be less than RVI periods."
                Exit Function
            End If

            ValidParameters = True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sERROR_DESC)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sERROR_DESC, False)
            Exit Function
        End Try

    End Function

    Public Overrides Sub Plot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotExBase, ByVal oSignals As ZenveLor.CVoteLineBase)
        Const sPROC As String = "CInertia.Plot"
        Dim sERROR_DESC As String = String.Empty
        Dim afIndicator() As Single

        Try
            ' Plotting is turned on; afIndicator starts as Nothing and is filled by the library
            ' call inside PlotIndicator.
            PlotIndicator(oDP, afIndicator, oIndicators, oPlot, True)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sERROR_DESC)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sERROR_DESC, False)
            Exit Sub
        End Try
    End Sub

    Public Overrides Function GetEntryFilterData(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
        Const sPROC As String = "CInertia.GetEntryFilterData"
        Dim sERROR_DESC As String = String.Empty

        Try
            ' Long and short share one array, so separate arrays are reported as off.
            bSeperateArrays = False

            If PlotIndicator(oDP, afLongIndicator, oIndicators, Nothing, False) = False Then Return False
            afShortIndicator = afLongIndicator

            Return True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sERROR_DESC)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sERROR_DESC, False)
            Exit Function
        End Try
    End Function


    ''' <summary>
    ''' Returns False when any period is below 1 or the library call fails, and True otherwise.
    ''' oPlot is used only when bShouldPlot is True, which is what lets the filter path pass
    ''' Nothing.
    ''' </summary>
    Private Function PlotIndicator(ByVal oDP As CNSDPBase, ByRef afIndicator() As Single, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal bShouldPlot As Boolean) As Boolean

        Dim iRVIPeriods As Integer = mafParamValue(0)
        Dim iStdDevPeriods As Integer = mafParamValue(1)
        Dim iMovAvgPeriods As Integer = mafParamValue(2)

        ' These lower limits are looser than the ones in ValidParameters: 1 is accepted for every
        ' period, and the standard deviation period is not compared with the RVI period.
        If iRVIPeriods < 1 Then Return False
        If iMovAvgPeriods < 1 Then Return False
        If iStdDevPeriods < 1 Then Return False

        ' Computes over all bars from index 0, using only the high and low arrays.
        If oIndicators.indInertia(0, oDP.NumRec, oDP.ArrHigh, oDP.ArrLow, iRVIPeriods, iStdDevPeriods, iMovAvgPeriods, afIndicator) = False Then Return False

        If bShouldPlot = True Then
            oPlot.PlotFullIndicator(0, oDP.NumRec - 1, afIndicator, manLineColor(0), manLineStyle(0), manLineWidth(0), afIndicator, afIndicator)
            oPlot.PlotFullScaleAuto(afIndicator, afIndicator)
        End If

        Return True
    End Function

End Class
