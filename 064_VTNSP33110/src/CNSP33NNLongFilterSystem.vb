' Emits a long signal on each bar where a 10-bar volatility-price ratio is below 1.25 times a
' 100-bar one; the system takes no parameters. CreateSignals first asks WarmupPeriod for its fixed
' 105-bar offset. It then fills both ratio series from bar 0 through the indicator library and
' scans from nStartRec plus that offset to nEndRec. ValidParameters always accepts and CreatePlot
' draws nothing.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CNSP33NNLongFilterSystem

    Inherits CSystemBase

    Public Sub New()
        MyBase.New()
        InitializeDescription("NSP-33 Volatility Long Filter", "NSP33NNLF", "Buys while the 10-bar volatility-price ratio stays under 1.25 times the 100-bar ratio.")
        InitializeSystem(enuSystemClass.enuSystemClassTrend)
        InitializeParameters(0, New String() {}, New enuParamType() {}, New Single() {})
    End Sub


    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sFILE As String = ""

        Try

            ValidParameters = True
            Exit Function

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFILE)
            ' Only exceptions for which FilterNativeException returns True reach this handler. The
            ' error is logged with the stack trace and sFILE under a native-exception heading, and
            ' the function then returns its default of False.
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

    ''' <summary>
    ''' Fixed at 105 whatever afMaxParam holds, which is more than the 100-bar window used in
    ''' CreateSignals.
    ''' </summary>
    Public Overrides Function WarmupPeriod(ByRef afMaxParam() As Single) As Integer
        Dim sFILE As String = ""
        Try

            WarmupPeriod = 105

            Exit Function

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFILE)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sFILE, False)
        End Try
    End Function

    Public Overrides Sub CreateSignals(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase)

        Dim sFILE As String = ""


        Try

            Dim afHigh() As Single
            Dim afLow() As Single
            Dim afClose() As Single
            Dim afVolatilityPriceRatio() As Single
            Dim afAvgVolatilityPriceRatio() As Single
            Dim nBar As Integer

            'get computal
            Dim nWarmupPeriod As Integer = WarmupPeriod(mafParamValue)


            'ensure that we have enough data
            If nEndRec < nStartRec Then Exit Sub


            'set high low, close to the DP's pointers
            afHigh = oDP.ArrHigh()
            afLow = oDP.ArrLow()
            afClose = oDP.ArrClose()

            'set the arrays to the current bar count
            ReDim afVolatilityPriceRatio(nEndRec)
            ' Both series cover indexes 0 to nEndRec, matching the count of nEndRec + 1 passed to
            ' the indicator calls below.
            ReDim afAvgVolatilityPriceRatio(nEndRec)

            ' If either call reports failure, the sub exits before any signal is added. Both
            ' series start at bar 0, so the scan never reads an index the calls did not cover.
            If oIndicators.indVolatilityPriceRatio(0, nEndRec + 1, afHigh, afLow, afClose, 10, 5, afVolatilityPriceRatio) = False Then Exit Sub
            If oIndicators.indVolatilityPriceRatio(0, nEndRec + 1, afHigh, afLow, afClose, 100, 5, afAvgVolatilityPriceRatio) = False Then Exit Sub

            'Loop thru each bar in the specified range
            For nBar = nStartRec + nWarmupPeriod To nEndRec
                ' Example: a 10-bar ratio of 1.2 against a 100-bar ratio of 1.0 gives 1.2 < 1.25,
                ' so a signal is added, while 1.3 would not qualify. Every qualifying bar adds its
                ' own signal, so a run of bars adds a run of signals.
                If afVolatilityPriceRatio(nBar) < 1.25 * afAvgVolatilityPriceRatio(nBar) Then
                    'add a buy signal
                    Call oSignals.AddSignal(ZenveLor.enuSignals.enuSignalsLong, nBar)
                End If
            Next nBar

            Exit Sub


        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFILE)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sFILE, False)
        End Try


    End Sub

End Class
