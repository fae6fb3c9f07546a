' Produces a volume-weighted MACD: the short-period volume-weighted average of the close minus the
' long-period one, as a zero-centred series. GetEntryFilterData does the work by running one
' CVolWeightedMA instance twice, once per period, and subtracting the results. Plot calls
' GetEntryFilterData and splits the difference into positive and negative parts for drawing and
' scaling. ValidParameters enforces 1 <= Short < Long.
Imports ZenveLor

Public Class CVolWeightedMACD
    Inherits ZenveLor.CIndicatorBase

    Public Sub New()
        MyBase.New()
        InitializeDescription("Volume Weighted MACD", "VWMACD", "Short volume weighted moving average less the long one.")
        InitializeIndicator(ZenveLor.enuIndicatorType.enuIndicatorTypeZeroBased)
        ' Defaults are 12 and 26; ParameterValue(0) is the short window and ParameterValue(1) the
        ' long one.
        InitializeParameters(2, New String() {"Short Periods", "Long Periods"}, New ZenveLor.enuParamType() {ZenveLor.enuParamType.enuParamTypePeriod, ZenveLor.enuParamType.enuParamTypePeriod}, New Single() {12, 26})
        InitializeDisplaySettings(1, New String() {"VWMACD"})
    End Sub

    ' Check the validity of parameters 
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean

        Dim sNativeStack As String : sNativeStack = String.Empty

        Try
            ' The checks run in order and stop at the first failure, whose message is returned
            ' through sErrorDescription.
            If ParameterValue(0) < 1 Then
                sErrorDescription = "Short Periods must be a positive number."
                Return False
            End If
            ' two MAs must be non-negative numbers.
            If ParameterValue(1) < 1 Then
                sErrorDescription = "Long Periods must be a positive number."
                Return False
            End If

            ' two MAs must be different.
            If ParameterValue(0) >= ParameterValue(1) Then
                sErrorDescription = "Long Periods must be greater than Short Periods."
                Return False
            End If

            Return True
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack) = True
            'Filter for native stack exceptions; handle (suppress) or escalate to fail-fast
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                        "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    Public Overrides Sub Plot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotExBase, ByVal oSignals As ZenveLor.CVoteLineBase)

        Dim sNativeStack As String : sNativeStack = String.Empty
        ' Receives the separate-arrays flag, which Plot does not use.
        Dim bDummy As Boolean

        Try
            Dim VWMACD() As Single, VWMACDShort() As Single, VWMACDPOS() As Single, VWMACDNeg() As Single

            ' The first two sizes are replaced, because GetEntryFilterData ReDims its ByRef
            ' outputs; the Pos and Neg arrays keep their sizes.
            ReDim VWMACD(0 To oDP.NumRec - 1)
            ReDim VWMACDShort(0 To oDP.NumRec - 1)
            ReDim VWMACDPOS(0 To oDP.NumRec - 1)
            ReDim VWMACDNeg(0 To oDP.NumRec - 1)

            ' Both outputs come back holding the same differences, so VWMACDShort duplicates
            ' VWMACD's values.
            If GetEntryFilterData(oDP, oIndicators, VWMACD, VWMACDShort, bDummy) = False Then Exit Sub

            Dim iLoop As Integer
            For iLoop = 0 To oDP.NumRec - 1
                ' Clips each value to one side of zero: -0.4 gives Pos 0 and Neg -0.4, while 1.2
                ' gives Pos 1.2 and Neg 0.
                VWMACDPOS(iLoop) = Math.Max(0, VWMACD(iLoop))
                VWMACDNeg(iLoop) = Math.Min(0, VWMACD(iLoop))
            Next iLoop

            oPlot.PlotFullIndicator(0, oDP.NumRec - 1, VWMACD, ArrLineColor(0), ArrLineStyle(0), ArrLineWidth(0), VWMACDNeg, _
                                    VWMACDPOS)
            ' The scale is fed the Neg and Pos parts rather than the raw line.
            oPlot.PlotFullScaleAuto(VWMACDNeg, VWMACDPOS)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack) = True
            'Filter for native stack exceptions; handle (suppress) or escalate to fail-fast
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                        "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    Public Overrides Function GetEntryFilterData(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean

        Dim sNativeStack As String : sNativeStack = String.Empty
        ' Flag output of the inner CVolWeightedMA calls, ignored here.
        Dim bDummy As Boolean

        Try
            Dim MA1() As Single, MA2() As Single
            Dim iLoop As Integer

            ReDim MA1(0 To oDP.NumRec - 1)
            ReDim MA2(0 To oDP.NumRec - 1)

            ' A single helper instance is reused, and its Periods parameter is overwritten between
            ' the two calls, so each call must follow its own assignment.
            Dim VWMA As ZenveLor.CIndicatorBase : VWMA = New CVolWeightedMA
            VWMA.ParameterValue(0) = ParameterValue(0)
            ' MA1 is passed for both outputs, and CVolWeightedMA points both at the same filled
            ' array, so MA1 ends up holding the short average. A failure, for example Short
            ' Periods above the record count, makes this whole function return False.
            If VWMA.GetEntryFilterData(oDP, oIndicators, MA1, MA1, bDummy) = False Then
                GetEntryFilterData = False : Exit Function
            End If

            VWMA.ParameterValue(0) = ParameterValue(1)
            ' Same step for the long window; with valid parameters this is the first call to fail
            ' when the series is too short.
            If VWMA.GetEntryFilterData(oDP, oIndicators, MA2, MA2, bDummy) = False Then
                GetEntryFilterData = False : Exit Function
            End If

            ReDim afLongIndicator(0 To oDP.NumRec - 1)
            ReDim afShortIndicator(0 To oDP.NumRec - 1)

            For iLoop = 0 To oDP.NumRec - 1
                ' Example: a short average of 17.5 and a long average of 15 give 2.5, which is
                ' positive whenever the short average sits above the long one.
                afLongIndicator(iLoop) = MA1(iLoop) - MA2(iLoop)
                ' The short output is a separate array holding the same values.
                afShortIndicator(iLoop) = afLongIndicator(iLoop)
            Next
            bSeperateArrays = False : GetEntryFilterData = True
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack) = True
            'Filter for native stack exceptions; handle (suppress) or escalate to fail-fast
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                        "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

End Class
