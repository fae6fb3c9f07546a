' Adds a long on a gap up and a short on a gap down, where the space between a bar and the bar
' before it must reach either a percentage of price or a multiple of the average true range.
' RunSignals reads the three parameters, checks that there is enough data, and fills the average
' true range array with indWildersVolatility. It then passes everything to GenerateSignalsGAP,
' which tests each bar and, when plotting, draws a rectangle over the gapping pair of bars.
Option Strict On
Option Explicit On

Imports ZenveLor 'Ignore Namespace
Imports System.Runtime.InteropServices

'***************************************************
'CSystemGAPB: Test for gapping up or gapping down in percentage or ATR
'
' Change Log
'***************************************************
' 060828 - Created
Public Class CSystemGAPB
    Inherits CSystemBase
    ''' <summary>
    ''' Parameters are stored in the order Gap % (default 2), ATR Multiple (1.5) and ATR Periods
    ''' (14), and RunSignals reads them by those indexes; display style index 0 is used for every
    ''' gap rectangle.
    ''' </summary>
    Public Sub New()
        InitializeDescription("Gap Breakout", "GAPB", "Long on a gap up, short on a gap down, of at least the percent of the price or the multiple of the average true range.")
        InitializeSystem(enuSystemClass.enuSystemClassTrend)
        InitializeParameters(3, New String() {"Gap %", "ATR Multiple", "ATR Periods"}, New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypePeriod}, New Single() {2, 1.5F, 14})
        InitializeDisplaySettings(1, New String() {"Gap"})
    End Sub
    
   
    '************************************************************
    ' CSystemGAPB.indWarmupPeriod
    ' --------------------------------------------------
    ' 060503 - Created
    ' NOTES:
    ' 1.0.0 3/7/2011 - Converted To .Net
    '************************************************************
    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim sNativeInfo As String = String.Empty
        Try
            ' Warm-up equals the largest ATR period the caller passes, at index 2; the percent and
            ' the multiple add nothing to it.
            Return CType(afMaxParm(2), Integer)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function
    
    '************************************************************
    ' CSystemGAPB.CreateSignals
    ' --------------------------------------------------
    ' 060503 - Created
    ' NOTES:
    ' 1.0.0 3/7/2011 - Converted To .Net
    '************************************************************
    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, _
    ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase)
        Dim sNativeInfo As String = String.Empty
        Try
            ' Passing Nothing for the plot works here because GenerateSignalsGAP touches oPlot
            ' only when bPlot is True.
            RunSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators, Nothing, False)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
    '************************************************************
    ' CSystemGAPB.CreatePlot
    ' --------------------------------------------------
    ' 060503 - Created
    ' NOTES:
    ' 1.0.0 3/7/2011 - Converted To .Net
    '************************************************************
    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, _
    ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
        Dim sNativeInfo As String = String.Empty
        Try
            'Compute gap percentage/multiples above which a buy or sell signal is generated
            RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    '************************************************************
    ' CSystemGAPB.RunSignals
    ' --------------------------------------------------
    ' 060503 - Created
    ' NOTES:
    ' 1.0.0 3/7/2011 - Converted To .Net
    '************************************************************
    Private Sub RunSignals(ByVal nStartRec As Integer, ByVal nEndRec As Integer, _
    ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, _
    ByVal oPlot As CSystemPlotBase, ByVal bPlot As Boolean)
        Dim fPercent As Single
        Dim fATRMult As Single
        Dim fAvgTR() As Single
        Dim bReturn As Boolean
        Dim lDaysToAVG As Integer
        Dim lDataCnt As Integer
        If (nEndRec < nStartRec) Then Exit Sub
        'get user settings
        fPercent = mafParamValue(0)
        fATRMult = mafParamValue(1)
        lDaysToAVG = CType(mafParamValue(2), Integer)
        ' A reversed range, a period below 1, or fewer records than the ATR period exits before
        ' any signal is added.
        lDataCnt = nEndRec - nStartRec + 1
        'Check for sufficient data.
        If lDataCnt <= 0 Or lDaysToAVG < 1 Or lDataCnt < lDaysToAVG Then Exit Sub
        ' Call the indicators into memory
        bReturn = oIndicators.indWildersVolatility(nStartRec, lDataCnt, oDP.ArrHigh(), oDP.ArrLow(), _
              oDP.ArrClose(), lDaysToAVG, fAvgTR)
        ' If the volatility calculation fails, nothing is added; otherwise Gap % is passed divided
        ' by 100, so the default 2 becomes 0.02 of the earlier bar's price.
        If Not bReturn Then Exit Sub
        '   Generate GAP up/down signals
        GenerateSignalsGAP(lDaysToAVG, nStartRec, nEndRec, fPercent / 100.0!, fATRMult, _
          oDP.ArrHigh(), oDP.ArrLow(), fAvgTR, oSignals, oPlot, bPlot, _
          manLineColor, manLineStyle, manLineWidth)
        Exit Sub
    End Sub

    '************************************************************
    ' CSystemGAPB.GenerateSignalsGAP
    ' --------------------------------------------------
    ' 060503 - Created
    ' NOTES:
    ' 1.0.0 3/7/2011 - Converted To .Net
    '************************************************************
    Private Shared Sub GenerateSignalsGAP(ByVal lDaysToAVG As Integer, ByVal lStartRec As Integer, _
        ByVal lEndRec As Integer, ByVal fPercent As Single, ByVal fATRMult As Single, _
        ByVal afArrHigh() As Single, ByVal afArrLow() As Single, ByVal afAvgTR() As Single, _
        ByVal oSignals As CSignalsBase, ByVal oPlot As CSystemPlotBase, ByVal bPlot As Boolean, _
         ByVal anLineColor() As Integer, ByVal anLineStyle() As enuLineStyle, ByVal anLineWidth() As Short)
        ' Testing starts lDaysToAVG records after lStartRec; each bar is compared only with the
        ' bar just before it, and the ElseIf chain gives at most one signal per bar, checking the
        ' gap-up tests before the gap-down ones.
        Dim lRecCnt As Integer

        ' Start counter after longest avg period or 1 bar
        ' add signals to array
        ' for each day in the data (from the first day that 
        ' signals can be given to the last day in the data)
        For lRecCnt = lStartRec + lDaysToAVG To lEndRec
            'Identify the gap percentage Add Signals to Array
            If (afArrLow(lRecCnt) - afArrHigh((lRecCnt - 1))) >= (fPercent * afArrHigh((lRecCnt - 1))) Then
                ' we have a gap up day
                oSignals.AddSignal(enuSignals.enuSignalsLong, lRecCnt)
                ' With an earlier high of 100 and a current low of 102.5, the gap is 2.5, which
                ' meets 0.02 x 100 = 2 and adds a long. The rectangle runs from the earlier bar's
                ' low to the current bar's high, enclosing both bars and the gap.
                If bPlot Then
                    oPlot.PlotPriceEngulfRect((lRecCnt - 1), lRecCnt, afArrHigh(lRecCnt), afArrLow((lRecCnt - 1)), anLineColor(0), anLineStyle(0), anLineWidth(0))
                End If
            ElseIf afArrLow(lRecCnt) - afArrHigh((lRecCnt - 1)) >= fATRMult * afAvgTR(lRecCnt) Then
                ' we have a gap up day
                oSignals.AddSignal(enuSignals.enuSignalsLong, lRecCnt)
                ' The ATR test catches gaps the percent rule misses: an earlier high of 100 and a
                ' current low of 101.9 give 1.9, below 2, but an average true range of 1.2 times
                ' 1.5 gives a threshold of 1.8, so a long is added.
                If bPlot Then
                    oPlot.PlotPriceEngulfRect((lRecCnt - 1), lRecCnt, afArrHigh(lRecCnt), afArrLow((lRecCnt - 1)), anLineColor(0), anLineStyle(0), anLineWidth(0))
                End If

            ElseIf (afArrLow(lRecCnt - 1) - afArrHigh(lRecCnt)) >= (fPercent * afArrLow(lRecCnt - 1)) Then
                ' we have a gap down day
                oSignals.AddSignal(enuSignals.enuSignalsShort, lRecCnt)
                ' Gap down mirrors gap up: the earlier low minus the current high is measured
                ' against the percent of the earlier low. An earlier low of 50 and a current high
                ' of 48.9 give 1.1, which meets 1.0; the rectangle runs from the earlier bar's
                ' high down to the current bar's low.
                If bPlot Then
                    oPlot.PlotPriceEngulfRect((lRecCnt - 1), lRecCnt, afArrHigh((lRecCnt - 1)), afArrLow(lRecCnt), anLineColor(0), anLineStyle(0), anLineWidth(0))
                End If
            ElseIf afArrLow((lRecCnt - 1)) - afArrHigh(lRecCnt) >= fATRMult * afAvgTR(lRecCnt) Then
                ' we have a gap down day
                oSignals.AddSignal(enuSignals.enuSignalsShort, lRecCnt)
                ' Because the tests use >=, a Gap % or ATR Multiple of zero turns any bar whose
                ' low just equals the earlier high, or whose high equals the earlier low, into a
                ' signal.
                If bPlot Then
                    oPlot.PlotPriceEngulfRect((lRecCnt - 1), lRecCnt, afArrHigh((lRecCnt - 1)), afArrLow(lRecCnt), anLineColor(0), anLineStyle(0), anLineWidth(0))
                End If
            End If
        Next lRecCnt

    End Sub
End Class
