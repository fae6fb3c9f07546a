' Turns the money flow index into long signals when it climbs back up through a lower level and
' short signals when it drops back down through an upper level, and can draw the index on its own
' scaled panel. CreateSignals and CreatePlot both hand off to RunSignals. CreateSignals covers the
' caller's record range without plotting, and CreatePlot covers every record with plotting on.
' RunSignals reads its settings from mafParamValue, computes the index once, checks consecutive
' pairs for crossings, and only then draws the scale, the line and the markers.
Option Strict On
Option Explicit On
Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CSystemMFRC
	Inherits CSystemBase
	Public Sub New()
	    InitializeDescription("Money Flow Index Crossover", "MFRC", "Long when the money flow index rises through the lower level, short when it falls through the upper level.")
	    InitializeSystem(enuSystemClass.enuSystemClassOscillator)
	    ' The order of names, types and defaults here sets the mafParamValue slots that RunSignals
	    ' reads: 0 is the period, 1 the lower level and 2 the upper level.
	    InitializeParameters(3, New String() {"MFI Periods", "Lower Level", "Upper Level"}, New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat}, New Single() {14, 20, 80})
	    InitializeDisplaySettings(1, New String() {"MFI"})
	End Sub
	Private Const MFI_MIDPOINT As Single = 50.0F
	Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer 
		Dim sNatErrInfo As String = String.Empty
		
		Try
			WarmupPeriod = CInt(afMaxParm(0))
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNatErrInfo)
			' Reached only when FilterNativeException accepts the exception; the When filter runs
			' before unwinding and fills sNatErrInfo, while a rejected exception passes on to the
			' caller. A logged failure leaves the result at 0.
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
			' Plotting always spans records 0 to NumRec - 1, whatever range CreateSignals was last
			' given.
			RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True)
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNatErrInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatErrInfo, False)
		End Try
	End Sub
	
	Private Sub RunSignals(ByVal lStartRec As Integer ,ByVal lEndRec As Integer , _
 ByVal oDP As _
CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators  _
As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal bPlot As  _
Boolean) 

		Dim afIndicator() As Single
		Dim afSignalLevels(5) As Single
		Dim asFLevels(5) As String
		Dim lSignalLen As Integer
		Dim lStartIndex As Integer
		Dim lPeriods As Integer
		Dim lLowerLevel As Integer
		Dim lUpperLevel As Integer
		Dim i As Integer
		Dim afDisplayIndicator() As Single
		Dim afThick() As Single
		
		If lEndRec < lStartRec Then Exit Sub
		
		lPeriods = CInt(mafParamValue(0))
		' CInt rounds the float levels to whole numbers, so a lower level of 20.6 is compared as
		' 21.
		lLowerLevel = CInt(mafParamValue(1))
		lUpperLevel = CInt(mafParamValue(2))
		
		lSignalLen = lEndRec - lStartRec + 1
		If (lSignalLen <= 0) Or (lPeriods < 1) Then Exit Sub
		' The index needs more records than periods: with 14 periods at least 15 records must be
		' in range.
		If lSignalLen <= lPeriods Then Exit Sub
		
		If Not oIndicators.indMoneyFlowIndex(lStartRec, lSignalLen, oDP.ArrHigh(), _
		oDP.ArrLow(), oDP.ArrClose(), oDP.ArrVolume(), lPeriods, afIndicator) Then Exit Sub
		
		' Create Signals
		lSignalLen = lStartRec + lPeriods
		' Each record is compared with the one before it, with the index addressed by absolute
		' record number; with start 0 and 14 periods the first pair checked is records 13 and 14.
		For i = lSignalLen To lEndRec
			If (afIndicator(i - 1) < lLowerLevel) AndAlso (afIndicator(i) >= lLowerLevel) Then
				' Long markers are drawn 5 units below the lower line and short markers 5 units
				' above the upper line.
				oSignals.AddSignalToPlot(enuSignals.enuSignalsLong, i, lLowerLevel - 5, enuPCDChartZone.enuChartZoneSystemPlot)
			End If
			If (afIndicator(i - 1) > lUpperLevel) AndAlso (afIndicator(i) <= lUpperLevel) Then
				oSignals.AddSignalToPlot(enuSignals.enuSignalsShort, i, lUpperLevel + 5, enuPCDChartZone.enuChartZoneSystemPlot)
			End If
		Next i
		
		If Not bPlot Then Exit Sub
		
		'Plot the system
		ReDim afThick(lEndRec)
		' afThick holds 100 across the range and afDisplayIndicator stays zero; all three plot
		' calls below receive these two arrays.
		ReDim afDisplayIndicator(lEndRec)
		For i = lStartRec To lEndRec
			afThick(i) = 100.0F
		Next i
		' The five scale lines are the two user levels, the midpoint and the 0 and 100 bounds of
		' the index.
		afSignalLevels(0) = lLowerLevel
		asFLevels(0) = CStr(lLowerLevel)
		afSignalLevels(1) = MFI_MIDPOINT
		asFLevels(1) = CStr(MFI_MIDPOINT)
		afSignalLevels(2) = lUpperLevel
		asFLevels(2) = CStr(lUpperLevel)
		afSignalLevels(3) = 0.0F
		asFLevels(3) = "0"
		afSignalLevels(4) = 100.0F
		asFLevels(4) = "100"

		lStartIndex = GetStartIndex(afIndicator)
		oPlot.PlotFullScaleCustom(5, afSignalLevels, asFLevels, afDisplayIndicator, afThick, False, oPlot.Palette(enuPCDPalette.enuPalScale))
		' The line starts at lStartRec plus the offset GetStartIndex finds in the index array.
		oPlot.PlotFullIndicator(lStartRec + lStartIndex, lEndRec, afIndicator, manLineColor(0), manLineStyle(0), manLineWidth(0), afDisplayIndicator, afThick)
		oPlot.PlotFullSignals(CType(oSignals, CSignalsExBase), afDisplayIndicator, afThick)
	End Sub

End Class
