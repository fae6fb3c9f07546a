' Turns the VWAP band arrays into stepped pivot levels. At each change of boundary period, the
' centre band and its two neighbours, as they stood on the last bar of the ending period, are held
' flat through the whole next period. indVWAPPivots does all the work. Plot calls it with drawing
' switched on, and GetEntryFilterData calls it without drawing to hand the held levels out as long
' and short filter arrays. Parameters are read by position from mafParamValue, so their order in
' the constructor must match the indices used by both callers.
Option Explicit On
Option Strict On

Imports VelnoMex
Imports System.Math
Imports ZenveLor
Imports System.Runtime.InteropServices
Imports VTProfitBands110.CVWAPBandsIndicator

Public Class CVWAPPivotsIndicator
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("VWAP Pivots", "VWAPPivots", "The VWAP and its first bands at the end of each boundary period, held as levels through the next period.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypePriceEnvelope)
        ' Parameters are read by index 0 to 6, with defaults taken from the matching entries of
        ' the Single array. Band (index 5) selects the output: 1 is the VWAP pivot, 2 the lower
        ' and 3 the upper. The default 4 draws all three lines and, like any other value, gives
        ' separate lower and upper filter arrays. Levels (index 6) is how many past period
        ' segments are drawn.
        InitializeParameters(7, New String() {"Boundary", "Boundary Periods", "Method", "Deviation Periods", "Deviation Factor", "Band", "Levels"}, _
                             New enuParamType() {enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger}, _
                             New Single() {1, 1, 1, 20, 1, 4, 5})
        ' The colour, style and width entries 0, 1 and 2 of these three slots style the VWAP,
        ' lower and upper pivot lines, in that order.
        InitializeDisplaySettings(3, New String() {"VWAP Pivot", "Lower Pivot", "Upper Pivot"})
    End Sub

    ''' <summary>
    ''' Adds no warm-up of its own: it returns the base result, or 0 when an exception accepted by
    ''' the filter is logged.
    ''' </summary>
    Public Overrides Function WarmupPeriod(ByRef afMaxParam() As Single) As Integer
        Dim sNativeInfo As String = String.Empty
        Dim nWarmupPeriod As Integer

        Try
            nWarmupPeriod = MyBase.WarmupPeriod(afMaxParam)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

        Return nWarmupPeriod
    End Function

    ''' <summary>
    ''' Validation is left entirely to the base class; a logged exception leaves bValid at False.
    ''' </summary>
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sNativeInfo As String = String.Empty
        Dim bValid As Boolean

        Try
            bValid = MyBase.ValidParameters(sErrorDescription)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

        Return bValid
    End Function

    ''' <summary>
    ''' Computes pivots over every record with drawing on; the three output arrays are filled but
    ''' not used here, since only the drawn segments reach the chart.
    ''' </summary>
    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)
        Dim sNativeInfo As String = String.Empty
        Dim afPivot() As Single = Nothing
        Dim afPivot_L1() As Single = Nothing
        Dim afPivot_H1() As Single = Nothing

        Try
            ' The Boundary parameter is shifted up by one before the cast to enuPeriodicity, so a
            ' stored 1 becomes enum value 2.
            Call CVWAPPivotsIndicator.indVWAPPivots(oDP, _
                                                     oIndicators, _
                                                     0, _
                                                     oDP.NumRec, _
                                                     oDP.ArrDate(), _
                                                     oDP.ArrHigh(), _
                                                     oDP.ArrLow(), _
                                                     oDP.ArrClose(), _
                                                     oDP.ArrVolume(), _
                                                     CType(mafParamValue(0) + 1, enuPeriodicity), _
                                                     CInt(mafParamValue(1)), _
                                                     CInt(mafParamValue(2)), _
                                                     CInt(mafParamValue(3)), _
                                                     mafParamValue(4), _
                                                     CInt(mafParamValue(5)), _
                                                     afPivot, _
                                                     afPivot_L1, _
                                                     afPivot_H1, _
                                                     True, _
                                                     CInt(mafParamValue(6)), _
                                                     manLineColor, _
                                                     manLineStyle, _
                                                     manLineWidth, _
                                                     oPlot)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the same calculation with bPlot False and no plot object, so nothing is drawn, then
    ''' maps the chosen band onto the long and short arrays. Returns False if the calculation fails
    ''' or a logged exception occurs.
    ''' </summary>
    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, _
                                    ByVal oIndicators As CIndicatorLibBase, _
                                    ByRef afLongIndicator() As Single, _
                                    ByRef afShortIndicator() As Single, _
                                    ByRef bSeperateArrays As Boolean) _
                                    As Boolean
        Dim sNativeInfo As String = String.Empty
        Dim bSuccess As Boolean
        Dim afData() As Single = Nothing
        Dim afHigh() As Single = Nothing
        Dim afLow() As Single = Nothing
        Dim nBandToUse As Integer

        Try
            'return a single or dual band array depending on what output is required
            nBandToUse = CInt(Me.mafParamValue(5))
            ' The outputs arrive in the callee's order VWAP, L1, H1, so afHigh ends up holding the
            ' lower level and afLow the upper level; the branches below depend on that order.
            bSuccess = CVWAPPivotsIndicator.indVWAPPivots(oDP, _
                                                           oIndicators, _
                                                           0, _
                                                           oDP.NumRec, _
                                                           oDP.ArrDate(), _
                                                           oDP.ArrHigh(), _
                                                           oDP.ArrLow(), _
                                                           oDP.ArrClose(), _
                                                           oDP.ArrVolume(), _
                                                           CType(mafParamValue(0) + 1, enuPeriodicity), _
                                                           CInt(mafParamValue(1)), _
                                                           CInt(mafParamValue(2)), _
                                                           CInt(mafParamValue(3)), _
                                                           mafParamValue(4), _
                                                           CInt(mafParamValue(5)), _
                                                           afData, _
                                                           afHigh, _
                                                           afLow, _
                                                           False, _
                                                           CInt(mafParamValue(6)), _
                                                           manLineColor, _
                                                           manLineStyle, _
                                                           manLineWidth, _
                                                           Nothing)

            If bSuccess = False Then
                Return False
            End If

            ' Bands 1, 2 and 3 give one array for both sides (VWAP, lower, upper). Any other
            ' value, including the default 4, gives longs the lower level and shorts the upper
            ' level as separate arrays.
            If nBandToUse = 1 Then
                afLongIndicator = afData
                afShortIndicator = afData
                bSeperateArrays = False
            ElseIf nBandToUse = 2 Then
                afLongIndicator = afHigh
                afShortIndicator = afHigh
                bSeperateArrays = False
            ElseIf nBandToUse = 3 Then
                afLongIndicator = afLow
                afShortIndicator = afLow
                bSeperateArrays = False
            Else
                afLongIndicator = afHigh
                afShortIndicator = afLow
                bSeperateArrays = True
            End If

            Return True
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns three arrays, indexed by absolute bar, that hold the levels of the previous period's
    ''' last bar at each bar. Bars before the first period change hold 0. With bPlot set it also
    ''' collects one point per period change and draws flat segments between consecutive points.
    ''' Returns False when the close data is too short or the band calculation fails.
    ''' </summary>
    Public Shared Function indVWAPPivots(ByVal oDP As CNSDPBase, _
                                            ByVal oIndicators As CIndicatorLibBase, _
                                            ByVal nStartRec As Integer, _
                                            ByVal nNumRec As Integer, _
                                            ByVal adDate() As Date, _
                                            ByVal afHigh() As Single, _
                                            ByVal afLow() As Single, _
                                            ByVal afClose() As Single, _
                                            ByVal afVolume() As Single, _
                                            ByVal nBoundary As enuPeriodicity, _
                                            ByVal nBoundaryPeriods As Integer, _
                                            ByVal nMethod As Integer, _
                                            ByVal nPeriods As Integer, _
                                            ByVal fDeviations As Single, _
                                            ByVal nBand As Integer, _
                                            ByRef afPivotsVWAP() As Single, _
                                            ByRef afPivotsL1() As Single, _
                                            ByRef afPivotsH1() As Single, _
                                            ByVal bPlot As Boolean, _
                                            ByVal nLevelsToPlot As Integer, _
                                            ByVal anLineColor() As Integer, _
                                            ByVal anLineStyle() As enuLineStyle, _
                                            ByVal anLineWidth() As Short, _
                                            ByVal oPlot As CSystemPlotBase _
                                            ) As Boolean
        Dim sNativeInfo As String = String.Empty
        Dim nPivotsPlotted As Integer
        Dim nBar As Integer
        Dim nStartBar As Integer
        ' Receives the seven band outputs of indVWAPBands; only indices 2, 3 and 4 are read here,
        ' as the lower level, the VWAP and the upper level.
        Dim afVWAP()() As Single

        Dim afPivotVWAP() As Single = Nothing
        Dim afPivotH1() As Single = Nothing
        Dim afPivotL1() As Single = Nothing
        ' Holds the bar at which each collected pivot starts. It runs parallel to afPivotVWAP,
        ' afPivotL1 and afPivotH1, with nPivotsPlotted counting the used entries.
        Dim anPivotBar() As Integer = Nothing
        ' Holds the period ID being scanned; it is reused later as the segment index in the
        ' drawing loop.
        Dim nCurrentWeek As Integer
        Dim fPivotVWAPVal As Single
        Dim fPivotVWAPH1Val As Single
        Dim fPivotVWAPL1Val As Single

        Dim anIDs() As Integer = Nothing

        Try
            nPivotsPlotted = 0
            ReDim afVWAP(6)
            fPivotVWAPVal = 0
            fPivotVWAPH1Val = 0
            fPivotVWAPL1Val = 0

            'check we have the right arrays
            If afClose Is Nothing OrElse afClose.Length < nStartRec + nNumRec Then
                ' The arrays must reach bar nStartRec + nNumRec - 1. Only the close array's length
                ' is tested here; the high, low, volume and date arrays are passed on as given.
                Return False '"Close Data Not Available"
            End If
            'Calculate the VWAP Bands
            If indVWAPBands(oDP, _
                            oIndicators, _
                            nStartRec, _
                            nNumRec, _
                            nBoundary, _
                            nBoundaryPeriods, _
                            nMethod, _
                            nPeriods, _
                            fDeviations, _
                            adDate, _
                            afHigh, _
                            afLow, _
                            afClose, _
                            afVolume, _
                            afVWAP(0), _
                            afVWAP(1), _
                            afVWAP(2), _
                            afVWAP(3), _
                            afVWAP(4), _
                            afVWAP(5), _
                            afVWAP(6), _
                            anIDs) = False Then
                ' A failed band calculation returns before the ByRef pivot arrays are allocated,
                ' so callers must check the result before reading them.
                Return False
            End If

            ' The output arrays are allocated on every successful run; the four plotting arrays
            ' exist only when drawing.
            ReDim afPivotsVWAP(nStartRec + nNumRec - 1)
            ReDim afPivotsL1(nStartRec + nNumRec - 1)
            ReDim afPivotsH1(nStartRec + nNumRec - 1)
            If bPlot Then
                ReDim afPivotVWAP(nStartRec + nNumRec - 1)
                ReDim afPivotL1(nStartRec + nNumRec - 1)
                ReDim afPivotH1(nStartRec + nNumRec - 1)
                ReDim anPivotBar(nStartRec + nNumRec - 1)
            End If

            ' Bars after nStartRec up to the first period change take the running value 0 from the
            ' loop, and bars below nStartRec keep the zero left by ReDim.
            afPivotsVWAP(0) = 0
            afPivotsL1(0) = 0
            afPivotsH1(0) = 0

            ' anIDs holds one period ID per bar; a change between neighbouring bars marks the
            ' first bar of a new boundary period.
            nCurrentWeek = anIDs(nStartRec)
            For nBar = nStartRec + 1 To nStartRec + nNumRec - 1
                'if new period calculate Pivot values for end of prev period
                If anIDs(nBar) <> nCurrentWeek Then
                    fPivotVWAPVal = afVWAP(3)(nBar - 1)
                    fPivotVWAPL1Val = afVWAP(2)(nBar - 1)
                    fPivotVWAPH1Val = afVWAP(4)(nBar - 1)
                    If bPlot Then
                        afPivotVWAP(nPivotsPlotted) = fPivotVWAPVal
                        afPivotL1(nPivotsPlotted) = fPivotVWAPL1Val
                        afPivotH1(nPivotsPlotted) = fPivotVWAPH1Val
                        ' Each point starts on the first bar of the new period, so every drawn
                        ' level begins where it takes effect.
                        anPivotBar(nPivotsPlotted) = nBar
                        nPivotsPlotted = nPivotsPlotted + 1
                    End If
                    nCurrentWeek = anIDs(nBar)
                End If
                ' Written on every bar, so the held value carries forward until the next period
                ' change.
                afPivotsVWAP(nBar) = fPivotVWAPVal
                afPivotsL1(nBar) = fPivotVWAPL1Val
                afPivotsH1(nBar) = fPivotVWAPH1Val
            Next nBar

            'plot Pivots on graph
            If bPlot AndAlso nPivotsPlotted > 0 Then
                'add last point (right of chart) for band plotting
                If anPivotBar(nPivotsPlotted - 1) < nStartRec + nNumRec - 1 Then
                    ' When the last change came before the final bar, the last level is repeated
                    ' at the final bar. Without this end point, the segment loop would have
                    ' nothing to draw the current period's level up to.
                    afPivotVWAP(nPivotsPlotted) = afPivotVWAP(nPivotsPlotted - 1)
                    afPivotL1(nPivotsPlotted) = afPivotL1(nPivotsPlotted - 1)
                    afPivotH1(nPivotsPlotted) = afPivotH1(nPivotsPlotted - 1)
                    anPivotBar(nPivotsPlotted) = nStartRec + nNumRec - 1
                    nPivotsPlotted = nPivotsPlotted + 1
                End If

                ' Segments nStartBar to nPivotsPlotted - 2 are drawn, which is nLevelsToPlot
                ' segments when enough exist. Example: 8 points and 5 levels give nStartBar 2 and
                ' segments 2 to 6. With 3 points, -3 is clamped to 0 and both available segments
                ' are drawn.
                nStartBar = nPivotsPlotted - nLevelsToPlot - 1
                If nStartBar < 0 Then nStartBar = 0
                For nCurrentWeek = nStartBar To nPivotsPlotted - 2
                    ' Segment k is flat at point k's level, running from point k's bar to point
                    ' k+1's bar. nBand 4 draws all three lines, 1 to 3 draw one, and any other
                    ' value draws none.
                    If nBand = 4 OrElse nBand = 1 Then
                        oPlot.PlotPriceLine(anPivotBar(nCurrentWeek), afPivotVWAP(nCurrentWeek), anPivotBar(nCurrentWeek + 1), afPivotVWAP(nCurrentWeek), anLineColor(0), anLineStyle(0), anLineWidth(0))
                    End If
                    If nBand = 4 OrElse nBand = 2 Then
                        oPlot.PlotPriceLine(anPivotBar(nCurrentWeek), afPivotL1(nCurrentWeek), anPivotBar(nCurrentWeek + 1), afPivotL1(nCurrentWeek), anLineColor(1), anLineStyle(1), anLineWidth(1))
                    End If
                    If nBand = 4 OrElse nBand = 3 Then
                        oPlot.PlotPriceLine(anPivotBar(nCurrentWeek), afPivotH1(nCurrentWeek), anPivotBar(nCurrentWeek + 1), afPivotH1(nCurrentWeek), anLineColor(2), anLineStyle(2), anLineWidth(2))
                    End If
                Next nCurrentWeek
            End If

            Return True
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

End Class
