' Exposes CAdaptiveIndicatorLib.indAdaptADX as a chart oscillator and as an entry filter with two
' period parameters. The constructor registers the name, the type, the defaults of 10 and 30, and
' three display lines. Plot and GetEntryFilterData each run the library call again over every
' record of oDP. Exceptions that FilterNativeException accepts are logged and not raised. Any
' other exception passes to the caller.
Option Explicit On
Imports ZenveLor

''' <summary>
''' Adaptive ADX with its +DI and -DI lines, whose smoothing period follows the dominant cycle
''' (CAdaptiveIndicatorLib.indAdaptADX, as CSystemAdaptADX draws it). The ADX is both entry filter
''' outputs.
''' </summary>
Public NotInheritable Class CAdaptADX
    Inherits ZenveLor.CIndicatorBase

    Public Sub New()
        InitializeDescription("Adaptive ADX", "AADX", "ADX, +DI and -DI whose smoothing period follows the dominant cycle, between the minimum and maximum periods.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeOscillator)
        ' This order fixes the mafParamValue indices the other methods read: 0 is Min Periods and
        ' 1 is Max Periods. The defaults of 10 and 30 pass ValidParameters.
        InitializeParameters(2, New String() {"Min Periods", "Max Periods"}, New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod}, New Single() {10, 30})
        ' Line indices 0 to 2 here select manLineColor, manLineStyle and manLineWidth in Plot, so
        ' the ADX, +DI and -DI must keep this order.
        InitializeDisplaySettings(3, New String() {"ADX", "+DI", "-DI"})
    End Sub

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        ' The same limits as CalculatePeriod in the library.
        If mafParamValue(0) < 2 Then
            sErrorDescription = "Min Periods cannot be less than two (2)."
            Return False
        End If
        ' Min 2 with Max 3 is the narrowest pair accepted. Equal values such as 10 and 10 fail
        ' here.
        If mafParamValue(1) <= mafParamValue(0) Then
            sErrorDescription = "Max Periods must be greater than Min Periods."
            Return False
        End If
        Return True
    End Function

    Public Overrides Sub Plot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotExBase, ByVal oSignals As ZenveLor.CVoteLineBase)
        Dim sRuntimeErr As String = String.Empty
        Try
            Dim afADX() As Single = Nothing, afADXR() As Single = Nothing, afPlusDI() As Single = Nothing, afMinusDI() As Single = Nothing
            ' New arrays start at zero, so afMin stays all zeros and becomes the lower bound for
            ' every bar.
            Dim afMin(oDP.NumRec - 1) As Single
            Dim afMax(oDP.NumRec - 1) As Single

            ' When the library reports failure, nothing is drawn and the Sub returns quietly.
            If Not New CAdaptiveIndicatorLib().indAdaptADX(0, oDP.NumRec, CInt(mafParamValue(0)), CInt(mafParamValue(1)), oDP.ArrHigh, oDP.ArrLow, oDP.ArrClose, afADX, afADXR, afPlusDI, afMinusDI) Then Exit Sub
            ' All three lines are 0 to 100.
            For i As Integer = 0 To oDP.NumRec - 1
                afMax(i) = 100
            Next i
            ' All three lines share the same bound arrays, so they are drawn against one common 0
            ' to 100 range.
            oPlot.PlotFullIndicator(0, oDP.NumRec - 1, afADX, manLineColor(0), manLineStyle(0), manLineWidth(0), afMin, afMax)
            oPlot.PlotFullIndicator(0, oDP.NumRec - 1, afPlusDI, manLineColor(1), manLineStyle(1), manLineWidth(1), afMin, afMax)
            oPlot.PlotFullIndicator(0, oDP.NumRec - 1, afMinusDI, manLineColor(2), manLineStyle(2), manLineWidth(2), afMin, afMax)

        Catch exc As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sRuntimeErr)
            ZenveLor.modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sRuntimeErr, False)
        End Try
    End Sub

    Public Overrides Function GetEntryFilterData(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
        Dim sRuntimeErr As String = String.Empty
        Try
            Dim afADXR() As Single = Nothing, afPlusDI() As Single = Nothing, afMinusDI() As Single = Nothing

            ' False tells the caller that the long and short outputs are one series.
            bSeperateArrays = False
            ' The ADX goes straight into the caller's afLongIndicator. The +DI and -DI results
            ' stay local.
            If Not New CAdaptiveIndicatorLib().indAdaptADX(0, oDP.NumRec, CInt(mafParamValue(0)), CInt(mafParamValue(1)), oDP.ArrHigh, oDP.ArrLow, oDP.ArrClose, afLongIndicator, afADXR, afPlusDI, afMinusDI) Then Return False
            ' Arrays are reference types, so both ByRef outputs now point to the same array and a
            ' change to one shows in the other.
            afShortIndicator = afLongIndicator
            Return True

        Catch exc As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sRuntimeErr)
            ' After logging, control leaves the Try and the function reaches its end without a
            ' Return, so it yields False.
            ZenveLor.modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sRuntimeErr, False)
        End Try
    End Function

End Class
