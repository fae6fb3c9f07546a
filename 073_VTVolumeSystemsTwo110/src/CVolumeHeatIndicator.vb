' Colours each volume bar by a normalised volume-flow strength, shading from grey at zero towards
' pure green at +1 and pure blue at -1. Plot and GetEntryFilterData both call GetStrength with
' Periods and Smoothing. Each then divides every strength from index Periods onwards by Bandwidth
' and clamps it to -1..1. Plot converts those values to ARGB integers through GetColor and draws
' the volume histogram with them, while GetEntryFilterData returns the clamped values themselves.
' GetColor reads Grey Level on each call, so its output depends on the instance's current
' parameters.
Imports System.Drawing
Imports ZenveLor

Public Class CVolumeHeatIndicator
    Inherits ZenveLor.CIndicatorBase

    Public Sub New()
        MyBase.New()
        InitializeDescription("Volume Heat Indicator", "VHI", "Volume histogram coloured by the volume flow strength, green when strong up, blue when strong down, grey when flat.")
        InitializeIndicator(ZenveLor.enuIndicatorType.enuIndicatorTypeVolumeBased)
        ' Bandwidth (default 2) is the strength that maps to full colour. Grey Level (default 128)
        ' is each channel's shade at zero strength and must lie in 0..255.
        InitializeParameters(4, New String() {"Periods", "Smoothing", "Bandwidth", "Grey Level"}, New ZenveLor.enuParamType() {ZenveLor.enuParamType.enuParamTypePeriod, ZenveLor.enuParamType.enuParamTypePeriod, ZenveLor.enuParamType.enuParamTypeFloat, ZenveLor.enuParamType.enuParamTypeInteger}, New Single() {20, 5, 2, 128})
        ' Only one display slot; its style and width are used for the histogram, while colours
        ' come per bar from GetColor.
        InitializeDisplaySettings(1, New String() {"Volume"})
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
            Dim iPeriods As Integer, fMaxStrength As Single
            Dim arrStrength() As Single
            ReDim arrStrength(0 To oDP.NumRec - 1)
            Dim arrSignal() As Single
            ReDim arrSignal(0 To oDP.NumRec - 1)
            Dim iLoop As Integer, fCurrentStrength As Single, iColor As Integer

            Dim arrColor() As Integer
            ' Bars before index Periods are never assigned and keep the integer default 0 as their
            ' colour value.
            ReDim arrColor(0 To oDP.NumRec - 1)

            ' A False result from GetStrength leaves the chart without the histogram.
            If GetStrength(oDP, oIndicators, ParameterValue(0), ParameterValue(1), arrStrength, arrSignal) = False Then Exit Sub

            ' These Single parameters are narrowed to Integer, so a fractional Periods is rounded.
            iPeriods = ParameterValue(0)
            fMaxStrength = ParameterValue(2)

            For iLoop = iPeriods To oDP.NumRec - 1
                ' Example with Bandwidth 2: a strength of 1 gives 0.5, a strength of 3 gives 1.5,
                ' which is clamped to 1, and -5 is clamped to -1.
                fCurrentStrength = arrStrength(iLoop) / fMaxStrength
                If fCurrentStrength > 1 Then fCurrentStrength = 1
                If fCurrentStrength < -1 Then fCurrentStrength = -1
                arrColor(iLoop) = GetColor(fCurrentStrength)
            Next

            ' Bar heights are the raw volumes; the strength only chooses their colours.
            oPlot.PlotFullHistogramWithColors(0, oDP.NumRec - 1, 0, oDP.ArrVolume, arrColor, ArrLineStyle(0), ArrLineWidth(0), oDP.ArrVolume, oDP.ArrVolume)
            ' The scale follows the volume array alone.
            oPlot.PlotFullScaleAuto(oDP.ArrVolume(), oDP.ArrVolume())
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack) = True
            'Filter for native stack exceptions; handle (suppress) or escalate to fail-fast
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                        "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    Public Overrides Function GetEntryFilterData(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean

        Dim sNativeStack As String : sNativeStack = String.Empty

        Try
            Dim iPeriods As Integer, fMaxStrength As Single
            Dim arrStrength() As Single
            ReDim arrStrength(0 To oDP.NumRec - 1)
            Dim arrSignal() As Single
            ReDim arrSignal(0 To oDP.NumRec - 1)
            Dim iLoop As Integer

            If GetStrength(oDP, oIndicators, ParameterValue(0), ParameterValue(1), arrStrength, arrSignal) = False Then
                GetEntryFilterData = False : Exit Function
            End If

            ' Uses the same start index as Plot, so both normalise exactly the same range.
            iPeriods = ParameterValue(0)
            fMaxStrength = ParameterValue(2)

            ' Normalised in place; entries before Periods keep GetStrength's unscaled values.
            For iLoop = iPeriods To oDP.NumRec - 1
                arrStrength(iLoop) /= fMaxStrength
                If arrStrength(iLoop) > 1 Then arrStrength(iLoop) = 1
                If arrStrength(iLoop) < -1 Then arrStrength(iLoop) = -1
            Next

            ' Both outputs share this array.
            afLongIndicator = arrStrength
            afShortIndicator = arrStrength
            bSeperateArrays = False
            GetEntryFilterData = True
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack) = True
            'Filter for native stack exceptions; handle (suppress) or escalate to fail-fast
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                        "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Maps a strength in -1..1 to an opaque colour by linear interpolation from grey (Grey Level
    ''' on all three channels) at 0 to (0,255,0) at +1 or (0,0,255) at -1. Returns the packed
    ''' integer from Color.ToArgb.
    ''' </summary>
    Public Function GetColor(ByVal fStrength As Single) As Integer

        Dim sNativeStack As String : sNativeStack = String.Empty

        Try
            Dim colorPlot As Color

            If fStrength > 0 Then
                ' Positive branch, with Grey Level 128 and strength 0.5: red and blue are 128*0.5
                ' = 64, and green is 0.5*127 + 128 = 191.5, which the conversion to Integer rounds
                ' to 192.
                colorPlot = Color.FromArgb(255, ParameterValue(3) * (1 - fStrength), _
                                            fStrength * (255 - ParameterValue(3)) + ParameterValue(3), _
                                            ParameterValue(3) * (1 - fStrength))
            Else
                ' Zero and negative strengths take this branch. Strength 0 gives grey
                ' (128,128,128); -0.5 gives red and green 64, with blue at -127*-0.5 + 128 =
                ' 191.5, rounded to 192.
                colorPlot = Color.FromArgb(255, ParameterValue(3) * (fStrength + 1), _
                                            ParameterValue(3) * (fStrength + 1), _
                                            (ParameterValue(3) - 255) * fStrength + ParameterValue(3))
            End If
            ' Color.FromArgb throws for a channel outside 0..255, which a Grey Level outside that
            ' range or a strength beyond -1..1 can cause.
            GetColor = colorPlot.ToArgb
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack) = True
            'Filter for native stack exceptions; handle (suppress) or escalate to fail-fast
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                        "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

End Class
