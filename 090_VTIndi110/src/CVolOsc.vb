' Exposes a volume oscillator indicator to the host: the constructor registers its description, a
' zero-based type and two period parameters (defaults 10 and 30), and the three overrides share
' those parameter values. Plot and GetEntryFilterData both pass the full volume series and the two
' periods, rounded with CInt, to indVolOsc over bars 0 to NumRec. Plot draws and auto-scales the
' result, while GetEntryFilterData returns it as one array for both trade directions.
' ValidParameters is the check that keeps the short period below the long one.
Imports System.Runtime.InteropServices
Imports ZenveLor

Public NotInheritable Class CVolOsc
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("Volume Oscillator", "VO", "The short less the long simple moving average of the volume.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeZeroBased)
        ' Both parameters are period-typed; index 0 is the short period and index 1 the long one,
        ' which is the order every mafParamValue lookup below relies on.
        InitializeParameters(2, New String() {"Short Periods", "Long Periods"}, _
                             New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod}, _
                             New Single() {10, 30})
        InitializeDisplaySettings(1, New String() {"Volume Oscillator"})
    End Sub

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)
        Dim sBuf As String = String.Empty

        Dim afIndicator() As Single

        Try

            With oDP

                ' CInt rounds to nearest with ties to even, so a stored 10.5 becomes 10 and 11.5
                ' becomes 12; nothing is drawn when the computation returns False.
                If oIndicators.indVolOsc(0, .NumRec, .ArrVolume(), CInt(Me.mafParamValue(0)), CInt(Me.mafParamValue(1)), afIndicator) = True Then
                    ' Parenthesized arguments are passed as evaluated values, so a ByRef parameter
                    ' in PlotFullIndicator cannot rebind the local afIndicator; the same array
                    ' also fills the last two arguments.
                    oPlot.PlotFullIndicator(0, .NumRec - 1, (afIndicator), Me.manLineColor(0), Me.manLineStyle(0), Me.manLineWidth(0), (afIndicator), (afIndicator))
                    oPlot.PlotFullScaleAuto((afIndicator), (afIndicator)) 'This auto scales the indicator
                End If

            End With

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sBuf)
            ' The filter runs before the stack unwinds, which is when Marshal.GetExceptionPointers
            ' is meaningful; exceptions for which FilterNativeException returns False are not
            ' caught here and propagate to the caller.
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuf, False)
        End Try

    End Sub


    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sBuf As String = String.Empty

        Dim nShortPeriods As Integer, nLongPeriods As Integer

        Try

            nShortPeriods = CInt(Me.mafParamValue(0))
            nLongPeriods = CInt(Me.mafParamValue(1))

            ' Exit Function leaves the return value at False, so any failed check returns False
            ' with sErrorDescription set. Example: short 10 and long 30 pass; short 30 and long 30
            ' fail the third check; short 0.4 rounds to 0 and fails the first.
            If nShortPeriods < 1 Then
                sErrorDescription = "Short Periods cannot be less than one (1)." : Exit Function
            ElseIf nLongPeriods < 1 Then
                sErrorDescription = "Long Periods cannot be less than one (1)." : Exit Function
            ElseIf nShortPeriods >= nLongPeriods Then
                sErrorDescription = "Short Periods cannont equal or be greater than Long Periods." : Exit Function
            End If

            Return True

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sBuf)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuf, False)
        End Try
    End Function

    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
        Dim sBuf As String = String.Empty

        Try

            With oDP

                ' The function's own name holds the result, so after an exception it keeps
                ' whatever was assigned before, which is False if indVolOsc itself threw.
                GetEntryFilterData = oIndicators.indVolOsc(0, .NumRec, .ArrVolume(), CInt(Me.mafParamValue(0)), CInt(Me.mafParamValue(1)), afLongIndicator)
                If GetEntryFilterData = True Then
                    ' Only the reference is copied: both outputs point at one array, and the False
                    ' flag below tells the caller not to expect separate long and short data.
                    afShortIndicator = afLongIndicator
                End If
                bSeperateArrays = False

            End With

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sBuf)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuf, False)
        End Try

    End Function

End Class
