' Produces long and short signals from a momentum series, using 100 as the centre line, and can
' draw the series on a scale spanning its own extremes. RunSignals computes momentum over the
' requested range. It passes the series from the first record after the warm-up periods to
' GenerateSignalsMOMP, whose flags arm a signal when the series crosses 100 and fire it when the
' series next turns. The plot uses the same momentum array for the scale, the line and the
' markers.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CSystemMOMP
	Inherits CSystemBase
	Public Sub New()
	    InitializeDescription("Momentum Peak", "MOMP", "Long when momentum turns up after falling through 100, short when it turns down after rising through 100.")
	    InitializeSystem(enuSystemClass.enuSystemClassOscillator)
	    ' Slot 0 of mafParamValue holds the momentum period read by RunSignals.
	    InitializeParameters(1, New String() {"Periods"}, New enuParamType() {enuParamType.enuParamTypePeriod}, New Single() {10})
	    InitializeDisplaySettings(1, New String() {"Momentum"})
	End Sub
	Public Overrides ReadOnly Property AdvisorText() As String
		Get
			Dim sNatErrInfo As String = String.Empty
 
			Try
				AdvisorText = "a Momentum Peak"
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNatErrInfo)
				' Reached only when FilterNativeException accepts the exception; the filter runs
				' before unwinding and fills sNatErrInfo.
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatErrInfo, False)
			End Try
		End Get
	End Property
	
	Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer 
		Dim sNatErrInfo As String = String.Empty
		
		Try
			WarmupPeriod = CInt(afMaxParm(0))
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNatErrInfo)
			' A logged failure leaves the warm-up at 0; any exception the filter rejects passes to
			' the caller.
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatErrInfo, False)
		End Try
	End Function

    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, _
     ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase)
        Dim sNatErrInfo As String = String.Empty

        Try
            RunSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators, Nothing, False)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNatErrInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatErrInfo, False)
        End Try
    End Sub

    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, _
     ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
        Dim sNatErrInfo As String = String.Empty

        Try
            RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNatErrInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatErrInfo, False)
        End Try
    End Sub

    Private Sub RunSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, _
     ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators _
     As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal bPlot As Boolean)

        Dim afMOM() As Single
        Dim afSignalLevels(2) As Single
        Dim asFLevels(2) As String
        Dim fMax As Single
        Dim fMin As Single
        Dim lSignalLen As Integer
        Dim lStartIndex As Integer
        Dim lPeriods As Integer

        lPeriods = CInt(mafParamValue(0))

        lSignalLen = lEndRec - lStartRec + 1
        If (lSignalLen <= 0) Or (lPeriods < 1) Then Exit Sub
        ' Momentum needs more records than periods, e.g. at least 11 for the default 10.
        If lSignalLen <= lPeriods Then Exit Sub

        ' The signal scan that follows begins at lStartRec + lPeriods, so with start 0 and 10
        ' periods it seeds the previous value from record 10 and first compares records 10 and 11.
        If Not oIndicators.indMomentum(lStartRec, lSignalLen, oDP.ArrClose(), lPeriods, afMOM) Then Exit Sub

        ' Create Signals
        GenerateSignalsMOMP(lStartRec + lPeriods, lEndRec, afMOM, oSignals)

        If Not bPlot Then Exit Sub

        'Plot the system
        lStartIndex = GetStartIndex(afMOM)
        ' Display in percentages
        fMin = oIndicators.indMin(lStartRec + lStartIndex, lSignalLen - lStartIndex, afMOM)
        ' The minimum skips the leading offset from GetStartIndex, while the maximum scans the
        ' whole range.
        fMax = oIndicators.indMax(lStartRec, lSignalLen, afMOM)
        'Scale the y axis
        afSignalLevels(0) = fMin
        ' Only the 100 line is labelled; the minimum and maximum lines carry empty labels and
        ' bound the scale.
        asFLevels(0) = ""
        afSignalLevels(1) = 100.0F
        asFLevels(1) = CStr(100)
        afSignalLevels(2) = fMax
        asFLevels(2) = ""
        oPlot.PlotFullScaleCustom(3, afSignalLevels, asFLevels, afMOM, afMOM, True, oPlot.Palette(enuPCDPalette.enuPalScale))
        'Plot the indicator
        oPlot.PlotFullIndicator(lStartRec + lStartIndex, lEndRec, afMOM, manLineColor(0), manLineStyle(0), manLineWidth(0), afMOM, afMOM)
        'Plot the buy/sell lines
        oPlot.PlotFullSignals(CType(oSignals, CSignalsExBase), afMOM, afMOM)
    End Sub

    Private Shared Sub GenerateSignalsMOMP(ByVal lStartRec As Integer, ByVal lEndRec As Integer, _
     ByRef afDest() As Single, ByVal oSignals As CSignalsBase)
        ' bNeutral stays True until the first crossing of 100, so that crossing can arm either
        ' side whatever lLastSignal holds.
        Dim bNeutral As Boolean = True
        Dim bBuySignalOn As Boolean = False
        Dim bPeakFound As Boolean
        Dim bSellSignalOn As Boolean = False
        Dim fOldYValue As Single
        Dim i As Integer
        Dim lLastSignal As Integer

        ' afDest is read by absolute record number, and the seed is the first value of the scan.
        fOldYValue = CSng(afDest(lStartRec))
        For i = lStartRec + 1 To lEndRec
            ' The firing branches come before the crossing branches, so a rise that also crosses
            ' 100 is handled as a signal. Example 102, 98, 97, 99: the drop to 98 arms the buy, 97
            ' is no rise, and the rise to 99 fires a long at that record with y = 99.
            If Not bPeakFound AndAlso afDest(i) > fOldYValue AndAlso fOldYValue < 100 AndAlso bBuySignalOn = True Then
                oSignals.AddSignalToPlot(enuSignals.enuSignalsLong, i, afDest(i), enuPCDChartZone.enuChartZoneSystemPlot)
                lLastSignal = enuSignals.enuSignalsLong
                bBuySignalOn = False
                ' After a long the short is armed at once, so it fires on the first downturn while
                ' above 100 without a new upward crossing.
                bSellSignalOn = True
            ElseIf Not bPeakFound AndAlso afDest(i) < fOldYValue AndAlso fOldYValue > 100 AndAlso bSellSignalOn = True Then
                oSignals.AddSignalToPlot(enuSignals.enuSignalsShort, i, afDest(i), enuPCDChartZone.enuChartZoneSystemPlot)
                lLastSignal = enuSignals.enuSignalsShort
                bBuySignalOn = True
                bSellSignalOn = False
            ElseIf fOldYValue > 100 AndAlso afDest(i) < 100 Then
                If lLastSignal = enuSignals.enuSignalsLong OrElse bNeutral Then
                    lLastSignal = enuSignals.enuSignalsNone
                    bBuySignalOn = True
                    bNeutral = False
                End If
            ElseIf fOldYValue < 100 AndAlso afDest(i) > 100 Then
                If lLastSignal = enuSignals.enuSignalsShort OrElse bNeutral Then
                    lLastSignal = enuSignals.enuSignalsNone
                    bSellSignalOn = True
                    bNeutral = False
                End If
            End If
            fOldYValue = CSng(afDest(i))
        Next
    End Sub

End Class
