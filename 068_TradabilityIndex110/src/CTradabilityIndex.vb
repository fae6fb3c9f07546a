' Computes an oscillator that rates how much risk and reward the price legs behind recent
' moving-average crossovers offered, and supplies it both as a chart and as an entry-filter array.
' Plot and GetEntryFilterData each check that there are enough records and then call
' PerformTICalculations. That method runs a fixed pipeline: short and long simple averages of the
' close, GetCrossovers to flag where they swap order, GetPivots to fetch per-record peak and
' valley indices, GetRewardRisk to sum risk and reward over the pivot-to-pivot leg at each
' crossover, and GetTIValues to turn a trailing window of those sums into one value per record.
' The calculation steps read the lookback, short period, long period and level from mafParamValue
' indices 0 to 3. Plot also clips the result against the level to build its histogram.
Option Explicit On
Imports System
Imports ZenveLor

Public Class CTradabilityIndex : Inherits CIndicatorBase

    Public Sub New()
        MyBase.New()
        InitializeDescription("Tradability Index Filter", "TI", "Scores how tradable the moving-average crossovers of the lookback window were, from the risk and reward of each trend leg.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeOscillator)
        ' Parameter order fixes the indices used everywhere below: 0 is the lookback (default 50),
        ' 1 the short period (5), 2 the long period (20) and 3 the level (DEFAULT_TI_LEVEL).
        InitializeParameters(4, New String() {"Lookback Periods", "Short Periods", "Long Periods", "Tradability Level"}, _
            New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeFloat}, _
            New Single() {50, 5, 20, DEFAULT_TI_LEVEL})
        ' Display slot 0 is the index line, slot 1 the histogram and slot 2 the level line; Plot
        ' indexes manLineColor, manLineStyle and manLineWidth with these same slots.
        InitializeDisplaySettings(3, New String() {"Tradability Index", "Tradable", "Tradability Level"}, _
            New Color() {ColorTranslator.FromWin32(GREEN), ColorTranslator.FromWin32(BRIGHTPURPLE), ColorTranslator.FromWin32(DARKGREY)})
    End Sub


    ''' <summary>
    ''' BASE_FACTOR and PI only scale the final value in GetTIValues; changing either rescales every
    ''' index value relative to the level.
    ''' </summary>
    Private Const BASE_FACTOR As Single = 20
    Private Const PI As Single = 3.14159265
    Private Const DEFAULT_TI_LEVEL As Single = 70

    ''' <summary>
    ''' Checks run in order and stop at the first failure, leaving its message in sErrorDescription;
    ''' the lookback at index 0 is not checked here, and Plot and GetEntryFilterData instead skip
    ''' their work when it is zero or negative.
    ''' </summary>
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean

        Const sPROCEDURE As String = "ValidParameters"

        Dim sNativeErrorDescription As String = String.Empty

        Try

            If Me.mafParamValue(1) < 1 Then
                sErrorDescription = _
                    "Short Periods cannot be less than one (1)."
                ValidParameters = False
                Exit Function
            End If

            If Me.mafParamValue(2) < 1 Then
                sErrorDescription = _
                    "Long Periods cannot be less than one (1)."
                ValidParameters = False
                Exit Function
            End If

            ' Equal periods would make both averages identical, so the strict comparisons in
            ' GetCrossovers could never flag a crossover.
            If Me.mafParamValue(1) >= Me.mafParamValue(2) Then
                sErrorDescription = _
                    "Short Periods cannot equal or be greater than Long Periods."
                ValidParameters = False
                Exit Function
            End If

            ' The range is inclusive, so both 1 and 100 are accepted.
            If Me.mafParamValue(3) < 1 Or Me.mafParamValue(3) > 100 Then
                sErrorDescription = _
                    "Tradability level must be set between 1 and 100."
                ValidParameters = False
                Exit Function
            End If

            ValidParameters = True


        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrorDescription)

            ' Only exceptions accepted by the When filter reach this handler; others propagate to
            ' the caller, and after logging the function returns its default False.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorDescription)


        End Try

    End Function

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)

        Const sPROCEDURE As String = "Plot"

        Dim sNativeErrorDescription As String = String.Empty

        Dim afYValues() As Single
        Dim afIndValues() As Single
        Dim asLabels() As String
        Dim afHistLabels() As Single
        Dim bReturn As Boolean
        Dim lNumRecs As Integer
        Dim lLastRec As Integer
        Dim lLoop As Integer
        Dim lStartRec As Integer
        Dim lEndRec As Integer

        Try

            ' Nothing is drawn when the data is shorter than any period or the lookback is not
            ' positive; a lookback of zero would make GetTIValues write to index -1.
            If oDP.NumRec < Me.mafParamValue(1) Then
                Exit Sub
            ElseIf oDP.NumRec < Me.mafParamValue(2) Then
                Exit Sub
            ElseIf oDP.NumRec < Me.mafParamValue(0) Then
                Exit Sub
            ElseIf Me.mafParamValue(0) <= 0 Then
                Exit Sub
            End If

            lLastRec = oDP.NumRec - 1
            lStartRec = 0
            lEndRec = lLastRec
            ' Entries before the first full lookback window stay 0, because GetTIValues never
            ' writes them.
            ReDim afIndValues(0 To lLastRec)
            ReDim afYValues(0 To 6)
            ReDim asLabels(0 To 6)

            ' A False result means the pivot data could not be fetched, and the chart is left
            ' without any of the three plots.
            bReturn = PerformTICalculations(oDP, oIndicators, afIndValues)
            If bReturn = False Then
                Exit Sub
            End If

            Call SetupHistogram(lStartRec, lLastRec, afIndValues, afHistLabels)

            ' The lookback is passed here as the first argument where the histogram and the level
            ' line pass 0; the first full window ends at index lookback - 1.
            Call oPlot.PlotFullIndicator(Me.mafParamValue(0), lLastRec, afIndValues, Me.manLineColor(0), Me.manLineStyle(0), Me.manLineWidth(0), afIndValues, afIndValues)
            ' The histogram receives the clipped array from SetupHistogram, which equals the level
            ' everywhere the index does not exceed it, together with the level itself.
            Call oPlot.PlotFullHistogram(0, lLastRec, Me.mafParamValue(3), afHistLabels, Me.manLineColor(1), Me.manLineStyle(1), Me.manLineWidth(1), afIndValues, afIndValues)

            afYValues(0) = 100
            afYValues(1) = 80
            afYValues(2) = 60
            afYValues(3) = 40
            afYValues(4) = 20
            afYValues(5) = 0
            asLabels(0) = "100"
            asLabels(1) = "80"
            asLabels(2) = "60"
            asLabels(3) = "40"
            asLabels(4) = "20"
            asLabels(5) = "0"

            ' The level line spans from record 0 to lLastRec at the constant height of the level
            ' parameter.
            Call oPlot.PlotFullLine(0, Me.mafParamValue(3), lLastRec, _
                    Me.mafParamValue(3), Me.manLineColor(2), Me.manLineStyle(2), _
                    Me.manLineWidth(2), afIndValues, afIndValues)


        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrorDescription)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorDescription)


        End Try

    End Sub

    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean

        Const sPROCEDURE As String = "GetEntryFilterData"

        Dim sNativeErrorDescription As String = String.Empty

        Dim bReturn As Boolean
        Dim asSignals() As Object
        Dim lEndRec As Integer

        Try

            ' Exit Try skips the calculation, so the function returns its default False and leaves
            ' afLongIndicator as passed.
            If oDP.NumRec < Me.ParameterValue(1) Then Exit Try
            If oDP.NumRec < Me.ParameterValue(2) Then Exit Try
            If oDP.NumRec < Me.ParameterValue(0) Then Exit Try
            If Me.ParameterValue(0) <= 0 Then Exit Try

            lEndRec = oDP.NumRec - 1
            ReDim afLongIndicator(0 To lEndRec)
            ReDim asSignals(0 To lEndRec)

            ' This returns False when pivots are unavailable, and afLongIndicator then holds only
            ' the zeros from the ReDim above.
            bReturn = PerformTICalculations(oDP, oIndicators, afLongIndicator)

            ' Clone gives the short side its own array with identical values, and bSeperateArrays
            ' is set False because both sides carry the same data.
            afShortIndicator = CType(afLongIndicator.Clone, Single())
            bSeperateArrays = False

            GetEntryFilterData = bReturn

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrorDescription)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorDescription)


        End Try

    End Function

    ''' <summary>
    ''' Returns the result of GetPivots; when that is False the reward, risk and TI steps are
    ''' skipped and afValues keeps what the caller put in it, which is zeros for both callers.
    ''' </summary>
    Private Function PerformTICalculations(ByVal oDP As INSDP, _
    ByVal oIndicators As INSIndicatorLib, _
    ByRef afValues() As Single) _
    As Boolean

        Const sPROCEDURE As String = "PerformTICalculations"

        Dim bReturn As Boolean

        Dim lLastRec As Integer
        Dim lStartRec As Integer
        Dim lEndRec As Integer
        Dim lLoop As Integer

        Dim abCrossOverLong() As Boolean
        Dim abCrossOverShort() As Boolean
        Dim afMovAvgShort() As Single
        Dim afMovAvgLong() As Single

        Dim afRisk() As Single
        Dim afReward() As Single

        Dim afClose() As Single
        Dim afLow() As Single
        Dim afHigh() As Single

        Dim anPeaks() As Integer
        Dim anValleys() As Integer

        lLastRec = oDP.NumRec - 1
        lStartRec = 0
        lEndRec = lLastRec

        ReDim abCrossOverLong(0 To lLastRec)
        ReDim abCrossOverShort(0 To lLastRec)
        ReDim afReward(0 To lLastRec)
        ReDim afRisk(0 To lLastRec)
        ReDim afClose(0 To lLastRec)
        ReDim afLow(0 To lLastRec)
        ReDim afHigh(0 To lLastRec)
        ReDim anPeaks(0 To lLastRec)
        ReDim anValleys(0 To lLastRec)
        ReDim afMovAvgShort(0 To lLastRec)
        ReDim afMovAvgLong(0 To lLastRec)

        ' These assignments take the provider's arrays in place of the ones just allocated; the
        ' later steps only read them.
        afClose = oDP.ArrClose
        afLow = oDP.ArrLow
        afHigh = oDP.ArrHigh

        ' The short average goes into afMovAvg1 and the long one into afMovAvg2 of GetCrossovers,
        ' so a long crossover means the short average rose above the long one.
        Call oIndicators.indSimpleMovAvg(lStartRec, lLastRec + 1, afClose, _
                    CInt(Me.mafParamValue(1)), afMovAvgShort)

        Call oIndicators.indSimpleMovAvg(lStartRec, lLastRec + 1, afClose, _
                    CInt(Me.mafParamValue(2)), afMovAvgLong)

        Call GetCrossovers(lStartRec, lLastRec, afMovAvgShort, afMovAvgLong, abCrossOverLong, abCrossOverShort)

        bReturn = GetPivots(oDP, anPeaks, anValleys)

        If bReturn = True Then
            Call GetRewardRisk(lStartRec, lLastRec, afClose, afLow, afHigh, _
                abCrossOverLong, abCrossOverShort, anPeaks, anValleys, _
                afRisk, afReward)

            Call GetTIValues(lLastRec, afRisk, afReward, abCrossOverLong, abCrossOverShort, afValues)

        End If

        PerformTICalculations = bReturn

    End Function

    ''' <summary>
    ''' Walks the records as alternating runs. While afMovAvg1 is below afMovAvg2, it scans ahead
    ''' for the first record where it is strictly above and flags a long crossover there; otherwise,
    ''' including equal values, it scans for the first record strictly below and flags a short
    ''' crossover. Example: averages with 1 below 2 at records 0 to 2 and above from record 3 on
    ''' mark only abCrossOverLong(3). The first record is never flagged, because each scan starts at
    ''' a record that fails its own test.
    ''' </summary>
    Private Sub GetCrossovers(ByVal lStartRec As Integer, _
                ByVal lEndRec As Integer, _
                ByRef afMovAvg1() As Single, _
                ByRef afMovAvg2() As Single, _
                ByRef abCrossOverLong() As Boolean, _
                ByRef abCrossOverShort() As Boolean)

        Dim lBaseRec As Integer
        Dim lWorkRec As Integer

        For lBaseRec = lStartRec To lEndRec

            If afMovAvg1(lBaseRec) < afMovAvg2(lBaseRec) Then
                For lWorkRec = lBaseRec To lEndRec

                    If afMovAvg1(lWorkRec) > afMovAvg2(lWorkRec) Then
                        abCrossOverLong(lWorkRec) = True
                        ' Setting lBaseRec one before the crossing makes Next resume at the
                        ' crossing itself, where the order has flipped, so the opposite branch
                        ' searches for the next swap; if no crossing is found, lBaseRec is
                        ' unchanged and the outer loop advances by one.
                        lBaseRec = lWorkRec - 1
                        Exit For
                    End If
                Next lWorkRec
            Else
                For lWorkRec = lBaseRec To lEndRec

                    If afMovAvg1(lWorkRec) < afMovAvg2(lWorkRec) Then
                        abCrossOverShort(lWorkRec) = True
                        lBaseRec = lWorkRec - 1
                        Exit For
                    End If
                Next lWorkRec
            End If
        Next lBaseRec

    End Sub

    ''' <summary>
    ''' Asks the data provider, through IOTDP, for the pivot-point calculation with the medium term
    ''' and a one-element argument array. The result is accepted only when both integer arrays exist
    ''' and each has exactly one entry per record; array 0 supplies the peaks and array 1 the
    ''' valleys. On any failure it returns False and leaves anPeaks and anValleys as passed.
    ''' </summary>
    Private Function GetPivots(ByVal oDP As CNSDPBase, _
                ByRef anPeaks() As Integer, _
                ByRef anValleys() As Integer) _
            As Boolean

        Dim afArray(0) As Single
        Dim oDPFunc As IOTDP
        Dim oScreenFunc As CCalculationsBase

        afArray(0) = 1

        oDPFunc = oDP

        oScreenFunc = CType(oDPFunc.GetDPCalculation(enuDPCalculationType.enuDPCalculationTypePivotPoints, enuTerm.enuTermMedium, afArray), CCalculationsBase)

        If oScreenFunc Is Nothing Then
            Return False
        ElseIf oScreenFunc.ArrayIntegerData(0) Is Nothing Or oScreenFunc.ArrayIntegerData(1) Is Nothing Then
            Return False
        ElseIf oScreenFunc.ArrayIntegerData(0).Length <> oDP.NumRec Or oScreenFunc.ArrayIntegerData(1).Length <> oDP.NumRec Then
            Return False
        Else
            anPeaks = oScreenFunc.ArrayIntegerData(0)
            anValleys = oScreenFunc.ArrayIntegerData(1)
            Return True
        End If

    End Function

    ''' <summary>
    ''' Only crossover records get nonzero risk and reward; every other entry keeps the zero from
    ''' allocation, so the window sums in GetTIValues add only crossover legs.
    ''' </summary>
    Private Sub GetRewardRisk(ByVal lStartRec As Integer, _
                    ByVal lEndRec As Integer, _
                    ByRef afClose() As Single, _
                    ByRef afLow() As Single, _
                    ByRef afHigh() As Single, _
                    ByRef abCrossOverLong() As Boolean, _
                    ByRef abCrossOverShort() As Boolean, _
                    ByRef anPeaks() As Integer, _
                    ByRef anValleys() As Integer, _
                    ByRef afRisk() As Single, _
                    ByRef afReward() As Single)

        Dim fReward As Single
        Dim fRisk As Single
        Dim lBaseRec As Integer
        Dim lWorkRec As Integer
        Dim fCumReward As Single
        Dim fCumRisk As Single
        Dim lCurrentTrendStartRec As Integer
        Dim lCurrentTrendEndRec As Integer

        For lBaseRec = lStartRec To lEndRec
            fCumReward = 0
            fCumRisk = 0

            If abCrossOverLong(lBaseRec) = True Then
                ' For a long crossover, the leg runs from the valley index stored at the crossover
                ' record to the peak index stored there; a missing pivot becomes record 0.
                lCurrentTrendStartRec = GetPreviousPivot(lBaseRec, False, anPeaks, anValleys)
                lCurrentTrendEndRec = GetPreviousPivot(lBaseRec, True, anPeaks, anValleys)

                ' Each record of the leg adds the risk and reward of holding from its own close to
                ' the leg's end; if the end index is below the start, the loop does not run and
                ' both sums stay 0.
                For lWorkRec = lCurrentTrendStartRec To lCurrentTrendEndRec
                    fRisk = GetRisk(lWorkRec, lCurrentTrendEndRec, True, afClose(lWorkRec), afLow, afHigh)
                    fReward = GetReward(lWorkRec, lCurrentTrendEndRec, True, afClose(lWorkRec), afLow, afHigh)
                    fCumReward = fCumReward + fReward
                    fCumRisk = fCumRisk + fRisk

                Next lWorkRec

                afReward(lBaseRec) = fCumReward
                afRisk(lBaseRec) = fCumRisk

            ElseIf abCrossOverShort(lBaseRec) = True Then
                ' Short legs mirror the long case, running from the stored peak to the stored
                ' valley and measuring risk and reward in the opposite direction.
                lCurrentTrendStartRec = GetPreviousPivot(lBaseRec, True, anPeaks, anValleys)
                lCurrentTrendEndRec = GetPreviousPivot(lBaseRec, False, anPeaks, anValleys)

                For lWorkRec = lCurrentTrendStartRec To lCurrentTrendEndRec
                    fRisk = GetRisk(lWorkRec, lCurrentTrendEndRec, False, afClose(lWorkRec), afLow, afHigh)
                    fReward = GetReward(lWorkRec, lCurrentTrendEndRec, False, afClose(lWorkRec), afLow, afHigh)
                    fCumReward = fCumReward + fReward
                    fCumRisk = fCumRisk + fRisk
                Next lWorkRec

                afReward(lBaseRec) = fCumReward
                afRisk(lBaseRec) = fCumRisk
            End If
        Next lBaseRec

    End Sub

    ''' <summary>
    ''' Writes values only from index lookback - 1 onward, so each value has a full window behind
    ''' it.
    ''' </summary>
    Private Sub GetTIValues(ByVal lEndRec As Integer, _
                ByRef afRisk() As Single, _
                ByRef afReward() As Single, _
                ByRef abCrossOverLong() As Boolean, _
                ByRef abCrossOverShort() As Boolean, _
                ByRef afValues() As Single)

        Dim lBaseRec As Integer = Me.mafParamValue(0) - 1
        Dim lWorkRec As Integer
        Dim fAvgRisk As Single
        Dim fAvgReward As Single
        Dim fCumRisk As Single
        Dim fCumReward As Single
        Dim lCrossOverCount As Integer

        For lBaseRec = lBaseRec To lEndRec
            fCumRisk = 0
            fCumReward = 0
            lCrossOverCount = 0

            ' With a lookback of 50 and lBaseRec at 49, this runs from 49 down to 0, which is
            ' exactly 50 records.
            For lWorkRec = lBaseRec To lBaseRec - CInt(Me.mafParamValue(0) - 1) Step -1
                fCumRisk = fCumRisk + afRisk(lWorkRec)
                fCumReward = fCumReward + afReward(lWorkRec)
                If abCrossOverLong(lWorkRec) = True Or abCrossOverShort(lWorkRec) = True Then
                    lCrossOverCount = lCrossOverCount + 1
                End If
            Next lWorkRec

            ' Averages divide by the lookback, not by the number of crossovers, so records without
            ' a crossover dilute the average.
            fAvgRisk = fCumRisk / Me.mafParamValue(0)
            fAvgReward = fCumReward / Me.mafParamValue(0)

            If lCrossOverCount > 0 Then
                ' The Euclidean length of the average risk and reward is multiplied by PI, divided
                ' by the crossover count and multiplied by BASE_FACTOR, left to right. Example:
                ' average risk 2, average reward 3 and 2 crossovers give sqrt(13) * 3.14159 / 2 *
                ' 20, about 113.3. More crossovers lower the value, and it is not capped at 100.
                afValues(lBaseRec) = System.Math.Sqrt((-fAvgRisk) ^ 2 + (-fAvgReward) ^ 2) * PI / lCrossOverCount * BASE_FACTOR
            Else
                afValues(lBaseRec) = 0
            End If
        Next lBaseRec

    End Sub

    ''' <summary>
    ''' Returns the pivot index stored at lCurrentRec, taken from the peaks when bLong and from the
    ''' valleys otherwise; -1 is mapped to 0 so the callers' loops start at the first record instead
    ''' of indexing -1.
    ''' </summary>
    Private Function GetPreviousPivot(ByVal lCurrentRec As Integer, _
                ByVal bLong As Boolean, _
                ByRef anPeaks() As Integer, _
                ByRef anValleys() As Integer) _
            As Integer

        If bLong = True Then
            GetPreviousPivot = anPeaks(lCurrentRec)
        Else
            GetPreviousPivot = anValleys(lCurrentRec)
        End If

        If GetPreviousPivot = -1 Then
            GetPreviousPivot = 0
        End If

    End Function

    ''' <summary>
    ''' Measures how far price moved against a position opened at fCurrentClose over the records
    ''' after lStartRec through lEndRec. Long risk is 100 - lowest low / close * 100; for example,
    ''' close 50 and lowest later low 45 give 10. Short risk is 100 - close / highest high * 100;
    ''' for example, close 50 and high 55 give about 9.09. Because the extremes start at the close,
    ''' the result is 0 when no later record moves against the position.
    ''' </summary>
    Private Function GetRisk(ByVal lStartRec As Integer, _
                ByVal lEndRec As Integer, ByVal bLong As Boolean, _
                ByVal fCurrentClose As Single, _
                ByRef afLow() As Single, _
                ByRef afHigh() As Single) _
            As Single

        Dim fLow As Single
        Dim fHigh As Single
        Dim lBaseRec As Integer

        fLow = fCurrentClose
        fHigh = fCurrentClose

        If bLong = True Then
            For lBaseRec = lStartRec + 1 To lEndRec
                If afLow(lBaseRec) < fLow Then
                    fLow = afLow(lBaseRec)
                End If
            Next lBaseRec
        Else
            For lBaseRec = lStartRec + 1 To lEndRec
                If afHigh(lBaseRec) > fHigh Then
                    fHigh = afHigh(lBaseRec)
                End If
            Next lBaseRec
        End If

        ' A non-positive close skips the formula and returns the default 0.
        If fHigh + fLow > 0 And fCurrentClose > 0 Then
            GetRisk = 100 - CSng(IIf(bLong = True, fLow / fCurrentClose, fCurrentClose / fHigh)) * 100
        End If

    End Function

    ''' <summary>
    ''' Mirrors GetRisk for movement in the position's favour. Long reward is 100 - close / highest
    ''' high * 100; for example, close 50 and high 60 give about 16.67. Short reward is 100 - lowest
    ''' low / close * 100.
    ''' </summary>
    Private Function GetReward(ByVal lStartRec As Integer, _
                ByVal lEndRec As Integer, ByVal bLong As Boolean, _
                ByVal fCurrentClose As Single, _
                ByRef afLow() As Single, _
                ByRef afHigh() As Single) _
            As Single

        Dim fLow As Single
        Dim fHigh As Single
        Dim lBaseRec As Integer

        fLow = fCurrentClose
        fHigh = fCurrentClose

        If bLong = True Then
            For lBaseRec = lStartRec + 1 To lEndRec
                If afHigh(lBaseRec) > fHigh Then
                    fHigh = afHigh(lBaseRec)
                End If
            Next lBaseRec
        Else
            For lBaseRec = lStartRec + 1 To lEndRec
                If afLow(lBaseRec) < fLow Then
                    fLow = afLow(lBaseRec)
                End If
            Next lBaseRec
        End If

        If fHigh + fLow > 0 And fCurrentClose > 0 Then
            GetReward = 100 - CSng(IIf(bLong = True, fCurrentClose / fHigh, fLow / fCurrentClose)) * 100
        End If

    End Function

    ''' <summary>
    ''' Builds the histogram array so bars show only where the index rises above the level. Example
    ''' with lookback 50 and level 70: record 60 with value 85 keeps 85, while value 65 becomes 70.
    ''' </summary>
    Private Sub SetupHistogram(ByVal lStartRec As Integer, _
                ByVal lEndRec As Integer, _
                ByRef afValues() As Single, ByRef afHistValues() As Single)

        Dim lLoop As Integer

            ReDim afHistValues(lEndRec)

            For lLoop = 0 To lEndRec
                ' Records up to and including the lookback index are forced to the level, which
                ' also covers the leading zeros left by GetTIValues.
                If lLoop <= Me.mafParamValue(0) Then
                    afHistValues(lLoop) = Me.mafParamValue(3)
                ElseIf afValues(lLoop) <= Me.mafParamValue(3) Then
                    afHistValues(lLoop) = Me.mafParamValue(3)
                Else
                    afHistValues(lLoop) = afValues(lLoop)
                End If
            Next lLoop

    End Sub

End Class
