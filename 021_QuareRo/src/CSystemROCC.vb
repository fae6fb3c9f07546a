' Generates swing signals from the price rate of change around a band of plus and minus one level.
' RunSignals computes the rate of change, and GenerateSignalsROCC arms a long when the series
' drops through the lower band line and fires it when the series next turns up below that line.
' Shorts follow the mirror rule at the upper line. When plotting, the band lines, a zero line and
' the series' own minimum and maximum set the scale.
Option Strict On
Option Explicit On
Imports System.Runtime.InteropServices
Imports ZenveLor 

Public Class CSystemROCC
	Inherits CSystemBase
	Public Sub New()
	    InitializeDescription("Rate of Change Swing", "ROCC", "Long when the rate of change turns up below minus the level, short when it turns down above the level.")
	    InitializeSystem(enuSystemClass.enuSystemClassOscillator)
	    ' Slot 0 of mafParamValue is the period and slot 1 the band level.
	    InitializeParameters(2, New String() {"ROC Periods", "Level"}, New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeFloat}, New Single() {12, 5})
	    InitializeDisplaySettings(1, New String() {"ROC"})
	End Sub
	Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer 
		Dim sNatErrInfo As String = String.Empty
		
		Try
			WarmupPeriod = CInt(afMaxParm(0))
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNatErrInfo)
			' Reached only when FilterNativeException accepts the exception; the filter fills
			' sNatErrInfo before unwinding. A logged failure leaves the warm-up at 0.
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatErrInfo, False)
		End Try
	End Function
	
	Public Overrides Sub CreateSignals(ByVal lStartRec As Integer ,ByVal lEndRec As Integer , _
ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As _
CIndicatorLibBase) 
		Dim sNatErrInfo As String = String.Empty
		
		Try
			RunSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators, Nothing, False)
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNatErrInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatErrInfo, False)
		End Try
	End Sub
	
	Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals _
 As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As _
CSystemPlotBase) 
		Dim sNatErrInfo As String = String.Empty
		
		Try
			RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True)
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNatErrInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatErrInfo, False)
		End Try
	End Sub
	
	Private Sub RunSignals(ByVal lStartRec As Integer ,ByVal lEndRec As Integer ,  _
ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators  _
As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal bPlot As  _
Boolean) 
		Dim afROC() As Single
		Dim afSignalLevels(4) As Single
		Dim asFLevels(4) As String
		Dim fZeroLo As Single
		Dim fZeroHi As Single
		Dim fSignalMin As Single
		Dim fSignalMax As Single
		Dim lSignalLen As Integer
		Dim lStartIndex As Integer
		Dim lPeriods As Integer
		
		lPeriods = CInt(mafParamValue(0))
		' One parameter gives both band lines: a level of 5 yields -5 and 5.
		fZeroLo = mafParamValue(1) * -1
		fZeroHi = mafParamValue(1)
		
		lSignalLen = lEndRec - lStartRec + 1
		If lSignalLen <= 0 Or lPeriods < 1 Then Exit Sub
		' The series needs more records than periods, e.g. at least 13 for the default 12.
		If lSignalLen <= lPeriods Then Exit Sub
		
		If Not oIndicators.indPriceRateOfChange(lStartRec, lSignalLen, oDP.ArrClose(), lPeriods, afROC) Then Exit Sub
		
		' Create Signals
		'==============
		GenerateSignalsROCC(lPeriods, lStartRec, lEndRec, fZeroLo, fZeroHi, afROC, oSignals)
		
		' GenerateSignalsROCC writes into afROC, so the plotting below reads the array in the
		' state that routine leaves it.
		If Not bPlot Then Exit Sub
		
		'Plot the system
		lStartIndex = GetStartIndex(afROC)
		' The minimum skips the leading offset from GetStartIndex, while the maximum scans the
		' whole range.
		fSignalMin = oIndicators.indMin(lStartRec + lStartIndex, lSignalLen - lStartIndex , afROC)
		fSignalMax = oIndicators.indMax(lStartRec, lSignalLen, afROC)

		' Equal extremes are widened by 1 each way, so a constant 2 is scaled from 1 to 3.
		If fSignalMin = fSignalMax Then
			fSignalMin = fSignalMin - 1
			fSignalMax = fSignalMax + 1
		End If

		afSignalLevels(0) = fZeroLo
		asFLevels(0) = fZeroLo.ToString()
		afSignalLevels(1) = 0.0F
		asFLevels(1) = "0"
		afSignalLevels(2) = fZeroHi
		asFLevels(2) = fZeroHi.ToString()
        
        ' Labels are set only for the band and zero lines; slots 3 and 4 bound the scale.
        afSignalLevels(3) = fSignalMin
        afSignalLevels(4) = fSignalMax
        oPlot.PlotFullScaleCustom(5, afSignalLevels, asFLevels, afROC, afROC, True, oPlot.Palette(enuPCDPalette.enuPalScale))

        oPlot.PlotFullIndicator(lStartRec + lStartIndex, lEndRec, afROC, manLineColor(0), manLineStyle(0), manLineWidth(0), afROC, afROC)
		oPlot.PlotFullSignals(CType(oSignals, CSignalsExBase), afROC, afROC)
	End Sub
	
	
	''' <summary>
	''' fLevel1 is the lower band line and fLevel2 the upper one; afDest is the rate-of-change array
	''' indexed by absolute record, and the routine writes into it.
	''' </summary>
	Private Shared Sub GenerateSignalsROCC(ByVal lPeriods As Integer, ByVal lStartRec As _
 Integer, ByVal lEndRec As Integer, ByVal fLevel1 As Single, ByRef fLevel2 _
 As Single, ByRef afDest() As Single, ByVal oSignals As CSignalsBase) 
		
		Dim fOldYValue As Single
		Dim lLastSignal As Integer
		Dim bNeutral As Boolean = True
		Dim bSellSignalOn As Boolean = False
		Dim bBuySignalOn As Boolean = False
		Dim i As Integer
        
        'Initialize for != fOldYValue initialization
        For i = lStartRec To lPeriods - 1
            ' Records from lStartRec up to lPeriods - 1 are set to Single.MinValue; the loop does
            ' nothing when lStartRec is lPeriods or more.
            afDest(i) = Single.MinValue
        Next i
		
		'Initialize for != fOldYValue initialization
		For i = lStartRec + lPeriods - 1 To lEndRec
			' Scanning from lStartRec + lPeriods - 1, the first value other than Single.MinValue
			' becomes the seed; if every value is Single.MinValue, i ends past lEndRec and the
			' routine returns without signals.
			If afDest(i) <> Single.MinValue Then
				Exit For
			End If
		Next i
		If i > lEndRec Then Exit Sub
		
		' The scan compares each record with this seed and then with each following value.
		fOldYValue = afDest(i)
		For i = i + 1 To lEndRec
			' Example with level 5, so the band lines are -5 and 5: the series -3, -6, -7, -4 arms
			' the buy on the drop to -6, sees no rise at -7, and fires a long at -4.
			If bBuySignalOn = True AndAlso fOldYValue < fLevel1 AndAlso afDest(i) > fOldYValue Then
				oSignals.AddSignalToPlot(enuSignals.enuSignalsLong, i, afDest(i), enuPCDChartZone.enuChartZoneSystemPlot)
				lLastSignal = enuSignals.enuSignalsLong
				bBuySignalOn = False
				' After a long the short is armed at once and fires on the first downturn above
				' the upper line.
				bSellSignalOn = True
			ElseIf bSellSignalOn = True AndAlso fOldYValue > fLevel2 AndAlso afDest(i) < fOldYValue Then
				oSignals.AddSignalToPlot(enuSignals.enuSignalsShort, i, afDest(i), enuPCDChartZone.enuChartZoneSystemPlot)
				lLastSignal = enuSignals.enuSignalsShort
				bBuySignalOn = True
				bSellSignalOn = False
			ElseIf fOldYValue > fLevel1 AndAlso afDest(i) < fLevel1 Then
				If lLastSignal = enuSignals.enuSignalsLong OrElse bNeutral = True Then
					lLastSignal = enuSignals.enuSignalsNone
					bBuySignalOn = True
					bNeutral = False
				End If
			ElseIf fOldYValue < fLevel2 AndAlso afDest(i) > fLevel2 Then
				If lLastSignal = enuSignals.enuSignalsShort OrElse bNeutral = True Then
					lLastSignal = enuSignals.enuSignalsNone
					bSellSignalOn = True
					bNeutral = False
				End If
			End If
			fOldYValue = afDest(i)
		Next
	End Sub
End Class
