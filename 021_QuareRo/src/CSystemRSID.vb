' Finds divergences between the closing price and the RSI. RunSignals computes the RSI over the
' requested range, builds a zigzag of its peaks and valleys with a fixed 25 percent reversal, and
' passes the zigzag, the closes and the RSI to the inherited GenericDivergence, which adds the
' signals. CreateSignals calls it for the caller's record range without plotting. CreatePlot calls
' it for all records, and only in that case are minimum and maximum arrays derived from the RSI.
' Those arrays serve as bounds for GenericDivergence and for the scale and indicator line.
Option Strict On
Option Explicit On
Imports ZenveLor

Public Class CSystemRSID
    Inherits CSystemBase
    Public Sub New()
        InitializeDescription("Relative Strength Divergence", "RSID", "Signals where the close and the RSI diverge at the RSI's zigzag peaks and valleys.")
        InitializeSystem(enuSystemClass.enuSystemClassDivergence)
        InitializeParameters(3, New String() {"RSI Periods", "Lock-Out Interval", "Level"}, New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger}, New Single() {14, 50, 50})
        InitializeDisplaySettings(2, New String() {"RSI", "Divergence"})
    End Sub


    '************************************************************************
    ' Public Overrides ReadOnly Property AdvisorText As String
    '   This method is used to provide a one line description
    '   of the system for use in the VT Monitor Control
    Public Overrides ReadOnly Property AdvisorText As String
        Get
            Dim sNativeError As String = ""

            Try
                ' Fixed phrase; it does not change with the parameter values.
                AdvisorText = "a Relative Strength Divergence"

            '*** Error Handler
            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Warm-up equals the largest RSI period in afMaxParm(0); the lock-out and level parameters do
    ''' not lengthen it.
    ''' </summary>
    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim sNativeError As String = ""

        Try
            WarmupPeriod = CInt(afMaxParm(0))

        '*** Error Handler
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Function

    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, _
                            ByVal lEndRec As Integer, _
                            ByVal oDP As CNSDPBase, _
                            ByVal oSignals As CSignalsBase, _
                            ByVal oIndicators As CIndicatorLibBase)
        Dim sNativeError As String = ""

        Try
            Call RunSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators, Nothing, False)

        '*** Error Handler
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Sub

    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, _
                            ByVal oSignals As CSignalsBase, _
                            ByVal oIndicators As CIndicatorLibBase, _
                            ByVal oPlot As CSystemPlotBase)
        Dim sNativeError As String = ""

        Try
            ' The plot path recomputes over every record, from 0 to NumRec - 1.
            Call RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True)

        '*** Error Handler
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Sub

    Private Sub RunSignals(ByVal lStartRec As Integer, _
                         ByVal lEndRec As Integer, _
                         ByVal oDP As CNSDPBase, _
                         ByVal oSignals As CSignalsBase, _
                         ByVal oIndicators As CIndicatorLibBase, _
                         ByVal oPlot As CSystemPlotBase, _
                         ByVal bPlot As Boolean)


        '*** Relative Strength with Divergence
        Dim afROC() As Single
        Dim afHiPrice() As Single, afLowPrice() As Single
        Dim afPlotBottom(2) As Single
        Dim alHighZZ() As Integer, alLowZZ() As Integer
        Dim asPlotLabel(2) As String
        Dim lIndex As Integer, lPeriods As Integer, lRSIPeriods As Integer, lLevel As Integer
        Dim lLockOutInt As Integer
        Dim fHiLoDiffPct As Single
        '*** For Divergence Calculations
        If lEndRec < lStartRec Then Exit Sub

        lRSIPeriods = CInt(mafParamValue(0))
        lLockOutInt = CInt(mafParamValue(1))
        lLevel = CInt(mafParamValue(2))
        lPeriods = lEndRec - lStartRec + 1
        fHiLoDiffPct = 25

        ' RSI periods must be at least 1 and below the number of records in range; with the
        ' default 14, a 15-record range is the smallest that proceeds.
        If ((lPeriods <= 0) Or (lRSIPeriods < 1) Or (lPeriods <= lRSIPeriods)) Then Exit Sub

        ' ATTACH RELATIVE STRENGTH INDEX INDICATOR
        If Not (oIndicators.indRelStrengthIndex(lStartRec, lPeriods, oDP.ArrClose, lRSIPeriods, afROC)) Then Exit Sub

        ' Build the ZigZag on the RSI
        If Not (oIndicators.indZigZagOld(0, (lEndRec + 1), afROC, afROC, fHiLoDiffPct, alHighZZ, alLowZZ)) Then Exit Sub

        If bPlot Then
            ' The bound arrays exist only when plotting, sized to be indexed by record number up
            ' to lEndRec. In the signals-only path they stay Nothing, and GenericDivergence
            ' receives Nothing for both.
            ReDim afHiPrice(lEndRec)
            ReDim afLowPrice(lEndRec)
            ' The return values of indMinArray and indMaxArray replace the local references, so
            ' the arrays later passed on are whatever those calls return.
            afLowPrice = oIndicators.indMinArray(lStartRec, lPeriods, afLowPrice, afROC)
            afHiPrice = oIndicators.indMaxArray(lStartRec, lPeriods, afHiPrice, afROC)
        End If

        ' afROC holds RSI values despite its name; the same array feeds the zigzag, the divergence
        ' test and the plot.
        Call GenericDivergence(lStartRec, lEndRec, lLockOutInt, lLevel, alHighZZ, alLowZZ, oDP.ArrClose, afROC, bPlot, afLowPrice, afHiPrice, manLineColor, manLineStyle, manLineWidth, 1, oDP, oSignals, oPlot)

        '*** Do The Plotting if Called For Plotting
        If (bPlot) Then
            ' The scale bottom and the plotted line start at lStartRec plus the offset
            ' GetStartIndex returns for the RSI.
            lIndex = GetStartIndex(afROC)
            ' The bottom is the least entry of afLowPrice from that offset, and the top is the
            ' greatest entry of afHiPrice over the whole range.
            afPlotBottom(0) = CSng(oIndicators.indMin(lStartRec + lIndex, lPeriods - lIndex, afLowPrice))
            afPlotBottom(1) = oIndicators.indMax(lStartRec, lPeriods, afHiPrice)
            asPlotLabel(0) = ""
            asPlotLabel(1) = ""
            ' The same bound arrays go to both the scale and the RSI line.
            oPlot.PlotFullScaleCustom(2, afPlotBottom, asPlotLabel, afLowPrice, afHiPrice, True, oPlot.Palette(enuPCDPalette.enuPalScale))
            oPlot.PlotFullIndicator(lStartRec + lIndex, lEndRec, afROC, manLineColor(0), manLineStyle(0), manLineWidth(0), afLowPrice, afHiPrice)
            ' oSignals must actually be a CSignalsExBase, or the CType cast throws into
            ' CreatePlot's handler.
            oPlot.PlotFullSignals(CType(oSignals, CSignalsExBase), Nothing, Nothing)
        End If		'If (bPlot) Then


    End Sub

End Class
