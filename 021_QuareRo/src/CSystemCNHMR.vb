' Produces candle pattern signals by passing all of its work to GenerateCandleSignals, with a
' candle length of 1 and the high, low, close and open arrays. CreateSignals passes the caller's
' range with no plot object and drawing turned off. CreatePlot passes records 0 to NumRec - 1
' along with the plot object and drawing turned on. The manLineColor, manLineStyle and
' manLineWidth values are also passed straight through to that routine. Exceptions are logged only
' when FilterNativeException accepts them.
Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CSystemCNHMR

    Inherits ZenveLor.CSystemBase
    Public Sub New()
        InitializeDescription("Hammer/Hanging Man Candle Pattern", "CNHMR", "Long on a hammer after a fall, short on a hanging man after a rise.")
        InitializeSystem(enuSystemClass.enuSystemClassPattern)
        ' Declares one display setting, named Pattern. The other systems in this group pass zero.
        InitializeDisplaySettings(1, New String() {"Pattern"})
    End Sub

    '---------------------------------------------------------------------------------------
    ' Procedure : AdvisorText
    '---------------------------------------------------------------------------------------
    Public Overrides ReadOnly Property AdvisorText() As String
        Get

            Dim sNativeInfo As String = String.Empty

            Try

                AdvisorText = "a Hammer/Hanging Man Candle Pattern"

            Catch exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
    End Property

    '---------------------------------------------------------------------------------------
    ' Procedure : WarmupPeriod
    '---------------------------------------------------------------------------------------
    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer

        Dim sNativeInfo As String = String.Empty

        Try

            ' Eight records of warm-up. RunSignals adds no start offset of its own, so any
            ' skipping of early records happens inside GenerateCandleSignals.
            WarmupPeriod = 8

        Catch exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    '---------------------------------------------------------------------------------------
    ' Procedure : CreateSignals
    '---------------------------------------------------------------------------------------
    Public Overrides Sub CreateSignals( _
    ByVal lStartRec As Integer, _
    ByVal lEndRec As Integer, _
    ByVal oDP As ZenveLor.CNSDPBase, _
    ByVal oSignals As ZenveLor.CSignalsBase, _
    ByVal oIndicators As ZenveLor.CIndicatorLibBase)

        Dim sNativeInfo As String = String.Empty

        Try

            ' Nothing and False mean there is no plot target and no drawing, so only signals are
            ' produced over the given range.
            RunSignals( _
                lStartRec, _
                lEndRec, _
                oDP, _
                oSignals, _
                Nothing, _
                False)

        Catch exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    Public Overrides Sub CreatePlot( _
        ByVal oDP As CNSDPBase, _
        ByVal oSignals As CSignalsBase, _
        ByVal oIndicators As CIndicatorLibBase, _
        ByVal oPlot As CSystemPlotBase)

        Dim sNativeInfo As String = String.Empty

        Try

            ' Passing oPlot with True lets the same routine draw as well as signal, over every
            ' record in the data.
            RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oPlot, True)

        Catch exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    '---------------------------------------------------------------------------------------
    ' Procedure : RunSignals
    '---------------------------------------------------------------------------------------
    Private Sub RunSignals( _
        ByVal lStartRec As Integer, _
        ByVal lEndRec As Integer, _
        ByVal oDP As ZenveLor.CNSDPBase, _
        ByVal oSignals As ZenveLor.CSignalsBase, _
        ByVal oPlot As CSystemPlotBase, _
        ByVal bPlot As Boolean)

        Dim lCandleLen As Integer

        ' A reversed range returns before GenerateCandleSignals is called.
        If lEndRec < lStartRec Then Exit Sub

        ' Fixed at 1. Nothing in this class changes it.
        lCandleLen = 1

        ' The arrays are passed in the order high, low, close, open. This differs from the open,
        ' close, high, low order the other systems here use for CandleMeasurements, so a swap
        ' would go unnoticed by type checks.
        GenerateCandleSignals( _
            lStartRec, _
            lEndRec, _
            lCandleLen, _
            oDP.ArrHigh, _
            oDP.ArrLow, _
            oDP.ArrClose, _
            oDP.ArrOpen, _
            oSignals, oPlot, bPlot,
    manLineColor, manLineStyle, manLineWidth)

    End Sub

End Class
