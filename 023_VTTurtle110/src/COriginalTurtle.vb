' Produces channel-breakout signals: a long when the close crosses above the prior bar's upper
' Donchian channel, and a short when it crosses below the lower one. CreatePlot and CreateSignals
' both delegate to the shared RunSignals with the single Periods parameter. CreatePlot covers
' every record and also draws both channels. CreateSignals covers the requested range and passes
' no plot object. WarmupPeriod returns the Periods slot of afMaxParam as the warm-up length.
Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class COriginalTurtle
    Inherits CSystemBase

    Public Sub New()
        InitializeDescription("Original Turtle", "Turtle", "Channel breakout: long when the close first rises above the highest high of the channel, short when it first falls below the lowest low.")
        InitializeSystem(enuSystemClass.enuSystemClassTrend)
        InitializeParameters(0, "Periods", enuParamType.enuParamTypePeriod, 20)
        InitializeDisplaySettings(2, New String() {"Upper Channel", "Lower Channel"})
    End Sub

    Public Overrides Sub CreatePlot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotBase)

        Const csPROCEDURE As String = "COriginalTurtle::CreatePlot"
        Dim sETrace As String = String.Empty
        Try

            ' Covers records 0 to NumRec - 1 with bPlot True. This is the only call that supplies
            ' a plot object.
            Call RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True, manLineColor, manLineStyle, manLineWidth, CInt(ParameterValue(0)))

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sETrace)

            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine _
                                                        & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sETrace, False)

        End Try

    End Sub

    Public Overrides Sub CreateSignals(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase)

        Const csPROCEDURE As String = "COriginalTurtle::CreateSignals"
        Dim sETrace As String = String.Empty
        Try

            ' Nothing is passed for the plot, and because bPlot is False, RunSignals never reads
            ' oPlot.
            Call RunSignals(nStartRec, nEndRec, oDP, oSignals, oIndicators, Nothing, False, manLineColor, _
                            manLineStyle, manLineWidth, CInt(ParameterValue(0)))

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sETrace)

            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine _
                                                        & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sETrace, False)

        End Try

    End Sub

    Public Overrides Function WarmupPeriod(ByRef afMaxParam() As Single) As Integer

        Const csPROCEDURE As String = "COriginalTurtle::WarmupPeriod"
        Dim sETrace As String = String.Empty
        Try

            ' CInt rounds to the nearest integer, and halves go to the even number.
            WarmupPeriod = CInt(afMaxParam(0))

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sETrace)

            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine _
                                                        & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sETrace, False)

        End Try

    End Function

    Private Shared Sub RunSignals(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oDP As ZenveLor.CNSDPBase, _
                                    ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
                                    ByVal oPlot As ZenveLor.CSystemPlotBase, ByVal bPlot As Boolean, _
                                    ByVal anColor() As Integer, ByVal anStyle() As ZenveLor.enuLineStyle, _
                                    ByVal anWidth() As Short, ByVal nPeriods As Integer)

        Dim adwHighest(), adwLowest() As Single
        Dim lNumRec As Integer
        Dim nLoop, nPlotDelay As Integer

        lNumRec = nEndRec - nStartRec + 1
        ' The delay is one bar longer than the channel because each test reads the channel two
        ' bars back. For example, Periods 20 with nStartRec 0 makes bar 21 the first tested bar,
        ' which reads the channels at bars 20 and 19.
        nPlotDelay = nPeriods + 1

        If lNumRec < nPlotDelay Then Exit Sub

        ' The channel arrays are indexed by absolute record number, so they must reach nEndRec
        ' even when nStartRec is above 0.
        ReDim adwHighest(nEndRec + 1)
        ReDim adwLowest(nEndRec + 1)

        'Get Indicator Data
        If Not oIndicators.indDonchianChannels(nStartRec, lNumRec, oDP.ArrHigh, oDP.ArrLow, nPeriods, _
                                                0, adwHighest, adwLowest) Then Exit Sub

        'Evaluate all bars in opt range for signals
        For nLoop = nStartRec + nPlotDelay To nEndRec

            'Long Signal
            If (oDP.ArrClose(nLoop) > adwHighest(nLoop - 1)) And (oDP.ArrClose(nLoop - 1) <= adwHighest(nLoop - 2)) Then
                ' A long needs a fresh crossing. With channel values 50.0 at the prior bar and
                ' 49.9 two bars back, a prior close of 49.8 and a close of 50.5 signal. Later bars
                ' that stay above the channel do not signal.
                Call oSignals.AddSignal(ZenveLor.enuSignals.enuSignalsLong, nLoop)
            ElseIf (oDP.ArrClose(nLoop) < adwLowest(nLoop - 1)) And (oDP.ArrClose(nLoop - 1) >= adwLowest(nLoop - 2)) Then
                ' Mirrors the long test against the lower channel. Because this is an ElseIf, a
                ' bar that meets both tests gets only the long.
                Call oSignals.AddSignal(ZenveLor.enuSignals.enuSignalsShort, nLoop)
            End If

        Next nLoop

        ' Plotting starts at absolute bar nPlotDelay. CreatePlot starts at record 0, so this
        ' matches the first bar the signal loop tested.
        If bPlot Then
            'Plot Indicators
            Call oPlot.PlotPriceIndicator(nPlotDelay, nEndRec, adwHighest, anColor(0), anStyle(0), anWidth(0))
            Call oPlot.PlotPriceIndicator(nPlotDelay, nEndRec, adwLowest, anColor(1), anStyle(1), anWidth(1))
        End If

    End Sub

End Class
