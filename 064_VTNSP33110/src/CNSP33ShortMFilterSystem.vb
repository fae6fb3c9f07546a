' Adds long signals gated at month changes. On the first bar of each month it checks whether the
' 60-bar highest-high minus lowest-low span exceeds 7 average bar ranges now, 60 bars back and 120
' bars back. It also checks that no range spike was flagged in the last 60 bars. The combined
' result is latched in bTrendDelle and applied to every bar until the next month change. All
' series are built from bar 0 before the scan, which starts at the 200-bar warmup; ValidParameters
' always accepts and CreatePlot draws nothing.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CNSP33ShortMFilterSystem

    Inherits CSystemBase

    Public Sub New()
        MyBase.New()
        InitializeDescription("NSP-33 Short Monthly Filter", "NSP33SMF", "Monthly filter: holds while the 60-bar high-low span exceeds 7 average bar ranges now, 60 and 120 bars back, with no range spike.")
        InitializeSystem(enuSystemClass.enuSystemClassTrend)
        InitializeParameters(0, New String() {}, New enuParamType() {}, New Single() {})
    End Sub


    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sFILE As String = ""

        Try

            ValidParameters = True
            Exit Function

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFILE)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sFILE, False)
        End Try

    End Function


    Public Overrides Sub CreatePlot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotBase)
        Dim sFILE As String = ""

        Try


            Exit Sub

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFILE)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sFILE, False)
        End Try

    End Sub

    Public Overrides Function WarmupPeriod(ByRef afMaxParam() As Single) As Integer
        Dim sFILE As String = ""
        Try

            ' Fixed at 200. This keeps nBar - 120 and nBar - 1 at valid indexes in the scan, whose
            ' first bar is 200.
            WarmupPeriod = 200

            Exit Function

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFILE)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sFILE, False)
        End Try
    End Function

    Public Overrides Sub CreateSignals(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase)
        Dim sFILE As String = ""


        Try

            Dim adtDate() As Date
            Dim fHOTrap() As Single
            Dim afHigh() As Single
            Dim afLow() As Single
            Dim afClose() As Single
            Dim afFastOMTrap() As Single
            Dim afTrendLine() As Single
            Dim anTrenddelle() As Single
            Dim abPriceNotBelow() As Single
            Dim nBar As Integer
            Dim bTrendDelle As Boolean
            Dim bPriceNotBelow As Boolean
            Dim abTrend(nEndRec) As Boolean
            Dim bTrend As Boolean
            Dim afStopLine() As Single


            Dim nWarmupPeriod As Integer = WarmupPeriod(mafParamValue)


            'ensure there is enough data
            If nEndRec < nStartRec + nWarmupPeriod Then Exit Sub

            ReDim fHOTrap(nEndRec)

            ReDim afFastOMTrap(nEndRec)
            ReDim afTrendLine(nEndRec)
            ReDim anTrenddelle(nEndRec)
            ReDim abPriceNotBelow(nEndRec)
            ReDim afStopLine(nEndRec)

            'set date, high low, close to the DP's pointers
            adtDate = oDP.ArrDate()
            afHigh = oDP.ArrHigh()
            afLow = oDP.ArrLow()
            afClose = oDP.ArrClose()

            If oIndicators.indHighestHigh(0, nEndRec + 1, afHigh, 60, fHOTrap) = False Then Exit Sub

            If oIndicators.indLowestLow(0, nEndRec + 1, afLow, 60, afFastOMTrap) = False Then Exit Sub

            If oIndicators.indWildersVolatility(0, nEndRec + 1, afHigh, afLow, afClose, 14, afTrendLine) = False Then Exit Sub

            For nBar = 0 To nEndRec
                ' Each bar's own high-low range, which is averaged over 60 bars below to give the
                ' divisor for the span tests.
                afStopLine(nBar) = afHigh(nBar) - afLow(nBar)
            Next nBar

            ' Starts at 15 so that nBar - 1 is at least 14 when reading the 14-bar Wilders series.
            ' Entries before 15 stay 0, which means not flagged.
            For nBar = 15 To nEndRec

                'check for short trend
                abPriceNotBelow(nBar) = IIf(Math.Max(afHigh(nBar) - afLow(nBar - 1), afHigh(nBar - 1) - afLow(nBar)) > 5 * afTrendLine(nBar - 1), 1, 0)

            Next nBar


            ' The 0/1 flags go through the same 60-bar routine used for highs, so the test at the
            ' month change treats 0 as no flagged bar in the window.
            If oIndicators.indHighestHigh(0, nEndRec + 1, abPriceNotBelow, 60, anTrenddelle) = False Then Exit Sub

            '60 day tranditional moving average of this system's custom HI-LO (or range)
            Dim afHiLoMovAvg(nEndRec) As Single
            If oIndicators.indSimpleMovAvg(0, nEndRec + 1, afStopLine, 60, afHiLoMovAvg) = False Then Exit Sub

            'loop thru each bar in the specified range
            For nBar = nWarmupPeriod To nEndRec
                If adtDate(nBar).Month <> adtDate(nBar - 1).Month Then
                    ' Guards all three divisions against zero averages. If any average is zero,
                    ' bTrend and bTrendDelle keep their previous values, which start as False.
                    If afHiLoMovAvg(nBar) <> 0 AndAlso afHiLoMovAvg(nBar - 60) <> 0 AndAlso afHiLoMovAvg(nBar - 120) <> 0 Then
                        ' All three spans must pass. Example: a span of 140 over an average range
                        ' of 18 gives 7.78, which clears 7.
                        bTrend = (((fHOTrap(nBar) - afFastOMTrap(nBar)) / afHiLoMovAvg(nBar) > 7 AndAlso (fHOTrap(nBar - 60) - afFastOMTrap(nBar - 60)) / afHiLoMovAvg(nBar - 60) > 7 AndAlso (fHOTrap(nBar - 120) - afFastOMTrap(nBar - 120)) / afHiLoMovAvg(nBar - 120) > 7))
                        bPriceNotBelow = (anTrenddelle(nBar) = 0)
                        bTrendDelle = (bTrend AndAlso bPriceNotBelow)
                    End If
                End If


                ' bTrendDelle is only recomputed at a month change, so once it is True every
                ' following bar of that month adds a signal.
                If bTrendDelle = True Then
                    'see that we have skipped the necessary warmup period
                    If nBar < nStartRec + nWarmupPeriod Then
                        'we have not
                        'do nothing
                    ElseIf nBar > nEndRec Then
                        'do nothing
                    Else
                        'add a buy sigma
                        Call oSignals.AddSignal(ZenveLor.enuSignals.enuSignalsLong, nBar)
                    End If
                End If

            Next nBar


            Exit Sub

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFILE)
            ' Errors accepted by the native-exception filter are logged with the stack trace and
            ' sFILE. The sub then returns and keeps any signals already added.
            LogError(exc, Err.Number, Err.Description, exc.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sFILE, False)
        End Try

    End Sub
End Class
