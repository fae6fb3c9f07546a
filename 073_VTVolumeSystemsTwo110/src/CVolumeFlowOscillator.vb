' Draws a volume flow oscillator from two series produced by GetStrength, a signal line and a
' strength line, and offers the strength line as entry-filter data. Plot and GetEntryFilterData
' each allocate both arrays to the record count and call GetStrength with the Periods and
' Smoothing parameters. Each stops if GetStrength returns False. Plot draws the signal, the
' strength and a zero reference, all scaled by the signal alone. WarmupPeriod and ValidParameters
' defer to the inherited versions.
Imports ZenveLor

Public Class CVolumeFlowOscillator
    Inherits ZenveLor.CIndicatorBase

    Public Sub New()
        MyBase.New()
        InitializeDescription("Volume Flow Oscillator", "VFO", "Volume-weighted average of the one-bar percent change in standard deviations, with a smoothed strength line.")
        InitializeIndicator(ZenveLor.enuIndicatorType.enuIndicatorTypeZeroBased)
        ' Periods (20) and Smoothing (5) are passed unchanged to GetStrength as ParameterValue(0)
        ' and ParameterValue(1).
        InitializeParameters(2, New String() {"Periods", "Smoothing"}, New ZenveLor.enuParamType() {ZenveLor.enuParamType.enuParamTypePeriod, ZenveLor.enuParamType.enuParamTypePeriod}, New Single() {20, 5})
        ' In Plot, index 0 styles the signal line, index 1 the strength line and index 2 the zero
        ' line.
        InitializeDisplaySettings(3, New String() {"Volume Flow", "Strength", "Zero"})
    End Sub

    ' Calculate maximum warmup required
    Public Overrides Function WarmupPeriod(ByRef afMaxParam() As Single) As Integer

        Dim sNativeStack As String : sNativeStack = String.Empty

        Try
            ' Returns the inherited warmup; a caught filtered exception leaves the result at 0.
            WarmupPeriod = MyBase.WarmupPeriod(afMaxParam)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack) = True
            'Filter for native stack exceptions; handle (suppress) or escalate to fail-fast
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                        "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ' Check the validity of parameters 
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean

        Dim sNativeStack As String : sNativeStack = String.Empty

        Try
            ' Returns the inherited validation; a caught filtered exception leaves the result at
            ' False.
            ValidParameters = MyBase.ValidParameters(sErrorDescription)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack) = True
            'Filter for native stack exceptions; handle (suppress) or escalate to fail-fast
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                        "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    Public Overrides Sub Plot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotExBase, ByVal oSignals As ZenveLor.CVoteLineBase)

        Dim sNativeStack As String : sNativeStack = String.Empty

        Try
            Dim arrStrength() As Single
            ' Both arrays are sized to the record count before GetStrength fills them.
            ReDim arrStrength(0 To oDP.NumRec - 1)
            Dim arrSignal() As Single
            ReDim arrSignal(0 To oDP.NumRec - 1)

            ' If GetStrength reports failure, nothing at all is drawn.
            If GetStrength(oDP, oIndicators, ParameterValue(0), ParameterValue(1), arrStrength, arrSignal) = False Then Exit Sub

            ' The signal is drawn with display setting 0, under the name Volume Flow.
            oPlot.PlotFullIndicator(0, oDP.NumRec - 1, arrSignal, ArrLineColor(0), ArrLineStyle(0), ArrLineWidth(0), arrSignal, arrSignal)
            oPlot.PlotFullIndicator(0, oDP.NumRec - 1, arrStrength, ArrLineColor(1), ArrLineStyle(1), ArrLineWidth(1), arrSignal, arrSignal)
            ' Draws the zero reference across the whole range with display setting 2's colour and
            ' width, and a literal 0 where the other calls pass a line style.
            oPlot.PlotFullLine(0, 0, oDP.NumRec - 1, 0, ArrLineColor(2), 0, ArrLineWidth(2), arrSignal, arrSignal)
            ' Auto-scaling sees only the signal array, not the strength array.
            oPlot.PlotFullScaleAuto(arrSignal, arrSignal)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack) = True
            'Filter for native stack exceptions; handle (suppress) or escalate to fail-fast
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                        "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    Public Overrides Function GetEntryFilterData(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean

        Dim sNativeStack As String : sNativeStack = String.Empty

        Try
            Dim arrStrength() As Single
            ReDim arrStrength(0 To oDP.NumRec - 1)
            Dim arrSignal() As Single
            ReDim arrSignal(0 To oDP.NumRec - 1)

            If GetStrength(oDP, oIndicators, ParameterValue(0), ParameterValue(1), arrStrength, arrSignal) = False Then
                GetEntryFilterData = False : Exit Function
            End If

            ' Only the strength series is exposed; both outputs reference the same array, and the
            ' signal is discarded.
            afLongIndicator = arrStrength
            afShortIndicator = arrStrength
            bSeperateArrays = False
            ' If a filtered exception is caught below, the function returns its default False.
            GetEntryFilterData = True
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack) = True
            'Filter for native stack exceptions; handle (suppress) or escalate to fail-fast
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                        "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

End Class
