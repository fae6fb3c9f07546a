' Looks for divergence between the close and the money flow index, using zigzag turning points of
' the index as its peaks and valleys. RunSignals computes the index and runs the zigzag over it
' with a fixed minimum swing. It then hands the resulting valley and peak lines, the close and the
' user's window and length to GenericDivergence, which also receives the signal list and plot.
' When plotting, the index is afterwards drawn on a 0 to 100 scale with a midpoint line.
Option Strict On
Option Explicit On
Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CSystemMFRD
	Inherits CSystemBase
	Public Sub New()
	    InitializeDescription("Money Flow Index Divergence", "MFRD", "Signals where the close and the money flow index diverge at the index's zigzag peaks and valleys.")
	    InitializeSystem(enuSystemClass.enuSystemClassDivergence)
	    ' Slots in mafParamValue follow this order: 0 the MFI period, 1 the peak divergence
	    ' window, 2 the divergence length.
	    InitializeParameters(3, New String() {"MFI Periods", "Peak Divergence Window", "Divergence Length"}, New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger}, New Single() {14, 50, 50})
	    InitializeDisplaySettings(2, New String() {"MFI", "Divergence"})
	End Sub
	Private Const MFI_MIDPOINT As Single = 50.0F
	
	Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer 
		Dim sNatErrInfo As String = String.Empty
		
		Try
			WarmupPeriod = CInt(afMaxParm(0))
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNatErrInfo)
			' Reached only when FilterNativeException accepts the exception; the filter runs
			' before unwinding and fills sNatErrInfo, and a rejected exception passes to the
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
		Dim afDisplayIndicator() As Single
		Dim afIndicator() As Single
		Dim lPeriods As Integer
		Dim lSignalLen As Integer
		Dim fMinPeakHeight As Single
		Dim afSignalLevels(3) As Single
		Dim asFLevels(3) As String
		Dim lPeakDivergenceWin As Integer
		Dim lStartIndex As Integer
		Dim lDivergenceLen As Integer
		Dim i As Integer
		Dim alBottomDivergenceLine() As Integer
		Dim alTopDivergenceLine() As Integer
		Dim afThick() As Single

		If lEndRec < lStartRec Then Exit Sub
		
		lPeriods = CInt(mafParamValue(0))
		lPeakDivergenceWin = CInt(mafParamValue(1))
		lDivergenceLen = CInt(mafParamValue(2))

		lSignalLen = (lEndRec - lStartRec) + 1
		' Fixed zigzag swing in index units, a quarter of the index's 0 to 100 range; it is not a
		' user parameter.
		fMinPeakHeight = 25.0F

		If (lSignalLen <= 0) Or (lPeriods < 1) Then Exit Sub
		' The index needs more records than periods, for example at least 15 with 14 periods.
		If lSignalLen <= lPeriods Then Exit Sub

		If Not oIndicators.indMoneyFlowIndex(lStartRec, lSignalLen, oDP.ArrHigh(), _
		oDP.ArrLow(), oDP.ArrClose(), oDP.ArrVolume(), lPeriods, afIndicator) Then Exit Sub

		' The zigzag covers records 0 through lEndRec rather than starting at lStartRec, and is
		' given the index as both of its input series; it fills alBottomDivergenceLine and
		' alTopDivergenceLine for GenericDivergence.
		If Not oIndicators.indZigZagOld(0, lEndRec + 1, afIndicator, afIndicator, _
		fMinPeakHeight, alBottomDivergenceLine, alTopDivergenceLine) Then Exit Sub

		' The plot arrays exist only when plotting; otherwise both are still Nothing when
		' GenericDivergence receives them.
		If bPlot Then
			ReDim afThick(lEndRec)
			ReDim afDisplayIndicator(lEndRec)
			For i = lStartRec To lEndRec
				' Every record in range gets a thickness value of 100.
				afThick(i) = 100.0F
			Next i
		End If

		'User option for how long the divergence trendline extends
		GenericDivergence(lStartRec, lEndRec, lPeakDivergenceWin, lDivergenceLen, alBottomDivergenceLine, _
		alTopDivergenceLine, oDP.ArrClose(), afIndicator, bPlot, afDisplayIndicator, afThick, _
		manLineColor, manLineStyle, manLineWidth, 1, oDP, oSignals, oPlot)

		If bPlot Then
			' Three scale lines are drawn: 0, the midpoint 50 and 100.
			afSignalLevels(0) = 0.0F
			asFLevels(0) = "0"
			afSignalLevels(1) = MFI_MIDPOINT
			asFLevels(1) = CStr(MFI_MIDPOINT)
			afSignalLevels(2) = 100.0F
			asFLevels(2) = "100"

			lStartIndex = GetStartIndex(afIndicator)
			oPlot.PlotFullScaleCustom(3, afSignalLevels, asFLevels, afDisplayIndicator, afThick, False, oPlot.Palette(enuPCDPalette.enuPalScale))
			' The line starts at lStartRec plus the offset GetStartIndex finds in the index.
			oPlot.PlotFullIndicator(lStartRec + lStartIndex, lEndRec, afIndicator, manLineColor(0), manLineStyle(0), manLineWidth(0), afDisplayIndicator, afThick)
			oPlot.PlotFullSignals(CType(oSignals, CSignalsExBase), afIndicator, afIndicator)
		End If
	End Sub

End Class
