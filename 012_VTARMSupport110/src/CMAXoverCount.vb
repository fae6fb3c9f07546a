' Counts how often the close crossed its exponential moving average within a sliding window of
' recent bars and scales that count into a zero-based indicator. Plot and GetEntryFilterData both
' run the private MAXoverCount calculation: Plot draws the resulting array, and GetEntryFilterData
' returns copies of it as identical long and short filter data. Periods (the average length) and
' Lookback (the window length) must both be at least two, which ValidParameters checks and the
' calculation checks again.
Imports System.Runtime.InteropServices
Imports ZenveLor


Public Class CMAXoverCount
    Inherits CIndicatorBase


    Public Const FLT_FLOOR As Single = -3.4028235E+38F

    Public Sub New()
        InitializeDescription("MA Crossover Count", "MAXoverCount", "How often the close crossed its exponential moving average over the lookback, scaled by periods / lookback.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeZeroBased)
        ' Parameter 0 is Periods (default 10) and parameter 1 is Lookback (default 20); the other
        ' methods read them by index.
        InitializeParameters(2, New String() {"Periods", "Lookback"}, New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod}, New Single() {10, 20})
        InitializeDisplaySettings(1, New String() {"Crossover Count"})
    End Sub

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Const sSOURCE_FILE As String = "CMAXoverCount.vb"

        Dim sMethodName As String = String.Empty

        Try

            ' When both values are too small, only the Periods message is reported. On an
            ' exception the function leaves the Catch without a Return and so yields False.
            If Me.ParameterValue(0) < 2 Or Me.ParameterValue(1) < 2 Then
                If Me.ParameterValue(0) < 2 Then
                    sErrorDescription = "Periods cannot be less than two."
                Else
                    sErrorDescription = "Lookback cannot be less than two."
                End If
                Return False
            Else
                Return True
            End If


        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMethodName)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sMethodName, False)

        End Try

    End Function

    Public Overrides Sub Plot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotExBase, ByVal oSignals As ZenveLor.CVoteLineBase)
        Const sSOURCE_FILE As String = "CMAXoverCount.vb"

        Dim sMethodName As String = String.Empty
        Dim fIND As Single() = Nothing
        Dim Result As Boolean

        Try

            Result = MAXoverCount(oDP, oIndicators, fIND)

            If Result = True Then
                ' Drawing starts at bar Periods, and the indicator array also supplies both scale
                ' bounds.
                oPlot.PlotFullIndicator(CInt(Me.ParameterValue(0)), oDP.NumRec - 1, fIND, Me.manLineColor(0), MyBase.LineStyle(0), MyBase.LineWidth(0), fIND, fIND)
                oPlot.PlotFullScaleAuto(fIND, fIND)
            End If

            Exit Sub


        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMethodName)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sMethodName, False)

            Exit Sub

        End Try

    End Sub

    Public Overrides Function GetEntryFilterData(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByRef afLongIndicator As Single(), ByRef afShortIndicator As Single(), ByRef bSeperateArrays As Boolean) As Boolean
        Const sSOURCE_FILE As String = "CMAXoverCount.vb"

        Dim sMethodName As String = String.Empty
        Dim iResult As Boolean
        Dim IndicatorArray() As Single = Nothing

        Try

            iResult = MAXoverCount(oDP, oIndicators, IndicatorArray)

            If iResult Then

                ' Clone gives each side its own copy, so changing one array leaves the other
                ' unchanged.
                afLongIndicator = DirectCast(IndicatorArray.Clone, Single())
                afShortIndicator = DirectCast(IndicatorArray.Clone, Single())
                bSeperateArrays = False


            End If
            GetEntryFilterData = iResult
            Exit Function

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMethodName)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sMethodName, False)

        End Try

    End Function

    Private Function MAXoverCount(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afIndicator As Single()) As Boolean
        Dim aiCount2 As Boolean()
        Dim fPriceBar As Single()
        Dim fMovingAverage As Single() = Nothing
        Dim aiCount As Integer()
        Dim bResult As Boolean
        Dim n As Integer

        ' The success flag of this call becomes the return value. A Nothing average or a parameter
        ' below two returns False before any counting.
        bResult = oIndicators.indExpMovAvg(0, oDP.NumRec, oDP.ArrClose, CInt(Me.ParameterValue(0)), fMovingAverage)

        If fMovingAverage Is Nothing Or Me.ParameterValue(0) < 2 Or Me.ParameterValue(1) < 2 Then
            Return False
        Else

            fPriceBar = oDP.ArrClose

            ' ReDim with upper bound NumRec makes NumRec + 1 elements. The loop never writes index
            ' 0 or the last index, so both stay zero.
            ReDim afIndicator(oDP.NumRec)
            ReDim aiCount(oDP.NumRec)
            ReDim aiCount2(oDP.NumRec)


            For n = 1 To oDP.NumRec - 1

                If n < Me.ParameterValue(0) Then
                    aiCount(n) = 0
                End If

                ' The comparisons are strict, so a bar where the close equals the average does not
                ' count as a cross. For example, a close at the average on bar n-1 and above it on
                ' bar n is not counted.
                If fPriceBar(n) > fMovingAverage(n) And fPriceBar(n - 1) < fMovingAverage(n - 1) Then
                    aiCount(n) = aiCount(n - 1) + 1
                    aiCount2(n) = True
                ElseIf fPriceBar(n) < fMovingAverage(n) And fPriceBar(n - 1) > fMovingAverage(n - 1) Then
                    aiCount(n) = aiCount(n - 1) + 1
                    aiCount2(n) = True
                Else
                    aiCount(n) = aiCount(n - 1)
                    aiCount2(n) = False
                End If

                ' aiCount is a running total. Subtracting the cross flagged Lookback bars back
                ' turns it into a count over bars n-Lookback+1 through n. With Lookback 20, a
                ' cross at bar 1 drops out at bar 21.
                If n > CInt(Me.ParameterValue(1)) Then
                    If aiCount2(n - CInt(Me.ParameterValue(1))) Then
                        aiCount(n) -= 1
                    End If
                End If

                If n > CInt(Me.ParameterValue(1)) Then
                    ' Only bars past Lookback get a value, and earlier ones stay zero. For
                    ' example, with Periods 10, Lookback 20 and 4 crosses in the window, the value
                    ' is 50 * 10 * 4 / 20 = 100.
                    afIndicator(n) = 50 * Me.ParameterValue(0) * aiCount(n) / Me.ParameterValue(1)
                End If

            Next

        End If

        MAXoverCount = bResult


    End Function

End Class
