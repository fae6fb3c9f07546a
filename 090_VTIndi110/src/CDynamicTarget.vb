' Draws a price-based chart indicator that projects up to three price targets, loss levels, a
' cycle line and time-projection lines from the average height and length of the latest swings
' found by a Wilder's pivot calculation. Plot passes the data to indDynamicTarget, which reads the
' target mode and calls DoDynamicTarget. DoDynamicTarget reads the parameters and records swings
' record by record. It then averages the last Pivots swings and draws from the last one through
' PlotTarget, calling CalculateTarget first in auto mode. GetLastRec picks the record treated as
' current from the global run mode. The only state shared between target draws is the ByRef loss
' flag, and auto mode may call DoDynamicTarget once more with a fixed direction.
#Region " Imports "

Option Strict On

Imports ZenveLor
Imports VelnoMex.modUtilityMain
Imports VelnoMex.modUtility

#End Region        'Imports

    
''' <summary>
''' Each ParameterValue(n) call below reads position n of the name array given to
''' InitializeParameters, so reordering that array changes what every index reads.
''' </summary>
Public NotInheritable Class CDynamicTarget
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("Dynamic Target", "DT", "Price targets and losses projected from the average swing between the latest pivots.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypePriceBased)
        ' Defaults in order are: mode 3 and preset 0; all three targets on at 38/50/62 percent;
        ' loss plotting on with ratio 50/100; sensitivity 1, strength 3 and 4 pivots; two-sided
        ' pivots with swings marked; cycle and time projection off. With preset 0 the three
        ' percent values are never read.
        InitializeParameters(19, New String() {"Target Mode", "Target Preset", "Target 1", "Target 1 Percent", "Target 2", "Target 2 Percent", "Target 3", "Target 3 Percent", "Plot 3rd Target", "Plot Loss", "Loss Base", "Loss", "Pivot Sensitivity", "Pivot Strength", "Pivots", "Two-Sided Pivots", "Mark Swings", "Cycle", "Time Projection"}, _
                             New enuParamType() {enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeBoolean, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeBoolean, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeBoolean, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeBoolean, enuParamType.enuParamTypeBoolean, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeBoolean, enuParamType.enuParamTypeBoolean, enuParamType.enuParamTypeBoolean, enuParamType.enuParamTypeBoolean}, _
                             New Single() {3, 0, 1, 38, 1, 50, 1, 62, 1, 1, 100, 50, 1, 3, 4, 1, 1, 0, 0})
        ' The drawing code indexes these six entries through ArrLineColor, ArrLineStyle and
        ' ArrLineWidth: 0 swing marks, 1 cycle, 2 long targets, 3 short targets, 4 loss, 5
        ' time-projection lines.
        InitializeDisplaySettings(6, New String() {"Swings", "Cycle", "Long Targets", "Short Targets", "Loss", "Time Projection"})
    End Sub


#Region " Data Members "

    ''' <summary>
    ''' Display lines drawn by their own index: the swing marks and the time projection lines
    ''' (lines 1 to 4 are the cycle, the long and short targets and the loss).
    ''' </summary>
    Private Enum enuTargetLines
        eUper1 = 0
        eConfirmLine = 5
    End Enum

#End Region    'Data Members

#Region " Override Functions "

    ''' <summary>
    ''' Supplies no entry-filter data: the result is set to False and none of the ByRef arrays or
    ''' the separate-arrays flag is assigned.
    ''' </summary>
    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean

        Dim sSource As String = String.Empty

        Try
            '****
            '** Initialize return values
            '****
            GetEntryFilterData = False

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            ' Runs only when the FilterNativeException filter accepts the exception; sSource,
            ' handed to the filter, is appended to the stack trace before logging, and the
            ' function keeps its False result.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Function


    ''' <summary>
    ''' Drawing entry point; it does nothing in hot-strategy-finder mode and otherwise hands over to
    ''' indDynamicTarget, whose Boolean result is discarded.
    ''' </summary>
    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)

        Dim sSource As String = String.Empty

        Try
            '****
            '** Return if there is nothing to Plot
            '****
            If goGlobals.Mode = enuMode.HOT_STRATEGY_FINDER_MODE Then Exit Sub

            ' DirectCast needs oDP to be a COTDPBase at run time; any other type throws here and
            ' goes to the exception filter below.
            indDynamicTarget(DirectCast(oDP, COTDPBase), oIndicators, oPlot)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub


    ''' <summary>
    ''' Accepts every parameter set and leaves sErrorDescription unchanged, so bad values show up
    ''' later as early exits in DoDynamicTarget, for example a Pivots count of zero or less.
    ''' </summary>
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean

        Dim sSource As String = String.Empty

        Try
            '****
            '** Initialize return value(s)
            '****
            ValidParameters = True

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Function


#End Region    'Override Functions

#Region " Private Functions "

    ''' <summary>
    ''' Returns False when parameter 0 selects enuNone and True otherwise, whether or not
    ''' DoDynamicTarget managed to draw anything.
    ''' </summary>
    Private Function indDynamicTarget(ByVal oDP As COTDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase) As Boolean

        Dim nTargetMode As enuTargetMode

        nTargetMode = CType(ParameterValue(0), enuTargetMode)
        ' enuNone stops before any pivot calculation or drawing.
        If CInt(nTargetMode) = enuTargetMode.enuNone Then Exit Function

        DoDynamicTarget(oDP, oIndicators, oPlot, nTargetMode)

        indDynamicTarget = True

    End Function


    ''' <summary>
    ''' Works out where a target would lie without drawing it; auto mode in DoDynamicTarget reads
    ''' only the target price, to test whether the close has already passed it. When bTarget is
    ''' False the ByRef outputs keep whatever values they had.
    ''' </summary>
    Private Sub CalculateTarget(ByVal bTarget As Boolean, ByVal fTarget As Single, ByVal nAvgX As Integer, ByVal fAvgY As Single, ByVal nTargetMode As enuTargetMode, ByVal nX As Integer, ByVal fY As Single, ByVal fLossRatio As Single, ByRef nXT As Integer, ByRef fYT As Single, ByRef fLoss As Single)

        If bTarget Then
            If nTargetMode = enuTargetMode.enuLong Then
                ' Long example: fY 100, fAvgY 20, fTarget 50 and ratio 0.5 give fYT 110 and fLoss
                ' 100 - 0.5 * 110 * 0.5 = 72.5, so here the loss scales with the target price, not
                ' with fAvgY as in PlotTarget.
                fYT = fY + fTarget / 100 * fAvgY
                fLoss = fY - (fTarget / 100 * fYT * fLossRatio)
            ElseIf nTargetMode = enuTargetMode.enuShort Then
                fYT = fY - fTarget / 100 * fAvgY
                fLoss = fY + (fTarget / 100 * fYT * fLossRatio)
            End If
            ' The time offset is the same percentage of the average swing length: nAvgX 10 at 50
            ' percent puts the target 5 records after nX.
            nXT = CInt(nX + (nAvgX / 100 * fTarget))
        End If

    End Sub


    ''' <summary>
    ''' Draws one target: a line from the anchor (nX, fY) to the target point, two ellipses around
    ''' that point unless drawing the cycle, and optionally loss lines at the last record.
    ''' bLossPlotted is shared by reference across the calls for one projection and is read only in
    ''' the target-3 loss test.
    ''' </summary>
    Private Sub PlotTarget(ByVal bTarget As Boolean, ByVal fTarget As Single, ByVal nTarget As Short, ByVal nAvgX As Integer, ByVal fAvgY As Single, ByVal fClose As Single, ByVal nEndRec As Integer, ByVal fLossRatio As Single, ByVal nTargetMode As enuTargetMode, ByVal nPivotType As Integer, ByVal nX As Integer, ByVal fY As Single, ByVal bPlotTimeProjection As Boolean, ByVal bPlotLoss As Boolean, ByRef bLossPlotted As Boolean, ByVal bCycle As Boolean, ByVal bAllTargetsEnabled As Boolean, ByVal oDP As COTDPBase, ByVal oPlot As CSystemPlotExBase)
        'Params
        'bTarget: Target enabled?
        'fTarget: Target percentage
        'nAvgX: Average length (in records)
        'fAvgY: Average height
        'fClose: Close of last record
        'nEndRec: Last record with intersection
        'fLossRatio: Percentage for stoploss
        'nTargetMode: Long/short targets
        'nPivotType: Direction of last Wilder's Pivot

        Dim fLoss, fYT As Single
        Dim nColor As Integer
        Dim nXT As Integer

        Dim nTemp As Boolean
        '****
        '** Plot Targets
        '****
        If bTarget Then

            If nTargetMode = enuTargetMode.enuLong Then
                ' A long target lies above the anchor by the percentage of the average swing
                ' height: fY 100, fAvgY 20 and 50 percent give 110.
                fYT = fY + fTarget / 100 * fAvgY
                ' The loss is measured from the anchor-based level when the last pivot direction
                ' is not -1, or for target 3 when all three targets are on and no loss has been
                ' drawn yet; otherwise it is a plain distance below the close.
                If (bAllTargetsEnabled AndAlso (nTarget = 3) AndAlso (Not bLossPlotted)) OrElse (nPivotType <> -1) Then
                    nTemp = True
                Else
                    nTemp = False
                End If
                If nTemp Then
                    ' Example with fClose 108, fY 100, fAvgY 20, 50 percent and ratio 0.5: the
                    ' offset is 5, so this branch gives 108 - |105 - 108| = 105 and the other
                    ' branch gives 108 - 5 = 103.
                    fLoss = fClose - Math.Abs(fY + fTarget / 100 * fAvgY * fLossRatio - fClose)
                Else
                    fLoss = fClose - Math.Abs(fTarget / 100 * fAvgY * fLossRatio)
                End If

                nColor = 2

            ElseIf nTargetMode = enuTargetMode.enuShort Then
                ' Short mirrors the long case: the target lies below the anchor, the test uses
                ' pivot direction 1, and the loss lies above the close.
                fYT = fY - fTarget / 100 * fAvgY
                If (bAllTargetsEnabled AndAlso (nTarget = 3) AndAlso (Not bLossPlotted)) OrElse (nPivotType <> 1) Then
                    nTemp = True
                Else
                    nTemp = False
                End If
                If nTemp Then
                    fLoss = fClose + Math.Abs(fClose - (fY - fTarget / 100 * fAvgY * fLossRatio))
                Else
                    fLoss = fClose + Math.Abs(fTarget / 100 * fAvgY * fLossRatio)
                End If
                nColor = 3

            End If

            'Plot Time Projection
            If bPlotTimeProjection Then
                ' With projection on, the target moves right by the percentage of the average
                ' length (nAvgX 20 at 62 percent gives 12.4, stored by CInt as 12 records); with
                ' it off, the target line is vertical at the anchor record.
                nXT = CInt(nX + (nAvgX / 100 * fTarget))
            Else
                nXT = nX
            End If


            If bCycle Then
                nColor = 1
            Else
                oPlot.PlotPriceEllipse(nXT, fYT, 5.5, ArrLineColor(nColor), ArrLineStyle(nColor), ArrLineWidth(nColor))
                oPlot.PlotPriceEllipse(nXT, fYT, 9.5, ArrLineColor(nColor), ArrLineStyle(nColor), ArrLineWidth(nColor))
            End If
            oPlot.PlotPriceLine(nX, fY, nXT, fYT, ArrLineColor(nColor), ArrLineStyle(nColor), ArrLineWidth(nColor))

            'Plot Loss
            If bPlotLoss Then
                ' A loss is drawn only while the close has not reached the target (below it for
                ' long, above it for short), and each enabled target that qualifies draws its own
                ' pair of loss lines.
                If CBool(IIf(nTargetMode = enuTargetMode.enuLong, (fClose < fYT), (fClose > fYT))) Then
                    oPlot.PlotPriceLine(nEndRec, fClose, nEndRec, fLoss, ArrLineColor(4), ArrLineStyle(4), ArrLineWidth(4))
                    ' The horizontal part runs to the target record, or at least 5 records past
                    ' the last record, so it stays visible when the target lies at or before
                    ' nEndRec.
                    oPlot.PlotPriceLine(nEndRec, fLoss, Math.Max(nXT, nEndRec + 5), fLoss, ArrLineColor(4), ArrLineStyle(4), ArrLineWidth(4))
                    bLossPlotted = True
                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' In simulation, auto, hot-strategy-finder and real modes this is the last record; in lab and
    ''' game modes it is the record found for the global current date. A missing or empty data set
    ''' gives -1, and any other mode returns the default 0.
    ''' </summary>
    Private Function GetLastRec(ByVal oDP As CNSDPBase) As Integer
        If oDP Is Nothing OrElse oDP.NumRec <= 0 Then Return -1

        If goGlobals.Mode = enuMode.SIMULATION_MODE Or _
           goGlobals.Mode = enuMode.AUTO_MODE Or _
           goGlobals.Mode = enuMode.HOT_STRATEGY_FINDER_MODE Or _
           goGlobals.Mode = enuMode.REAL_MODE Then

            GetLastRec = oDP.NumRec - 1

        ElseIf goGlobals.Mode = enuMode.LAB_MODE Then

            GetLastRec = oDP.FindRecordByDate(goGlobals.OT_Now())

        ElseIf goGlobals.Mode = enuMode.GAME_MODE Then

            GetLastRec = oDP.FindRecordByDate(goGlobals.OT_Now())

        Else

        End If
    End Function

#End Region     'Private Functions

#Region " Dynamic Target Alg "

    ''' <summary>
    ''' Main algorithm; returns True after drawing, or the default False when an early check fails.
    ''' It scans records for swings, optionally marks them, then averages the last Pivots swings and
    ''' draws targets, cycle and time lines from the last one.
    ''' </summary>
    Private Function DoDynamicTarget(ByVal oDP As COTDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal nTargetMode As enuTargetMode) As Boolean


        Dim abSwingHigh() As Boolean
        Dim afSwingHigh(), afSwingLow(), afHigh(), afLow(), afClose(), afTempLow(), afTempHigh() As Single
        Dim anPivotEnd(), anLenght(), anSwingCount(), anSwingHighX(), anSwingLowX() As Integer
        Dim bPivotsTwoSided, bMarkSwings, bCycle, bTimeProjection, bPlot3rdTarget, bLoss, bDoTranscendental As Boolean
        Dim bTarget1l, bTarget2L, bTarget3L, bPivotLong, bPivotPointStartFound, bLossPlotted As Boolean
        Dim fLossAverage, fLossRatio, fTargetWidth1L, fTargetWidth2L, fTargetWidth3L As Single
        Dim fAvgY, fAvgYH, fAvgYL, fAvgSwing, fAvgSwingH, fAvgSwingL, fTemp, fTemp2, fLastPivotY As Single
        Dim fNewYT1, fNewYT2, fNewYT3, fLossL1, fLossL2, fLossL3, fNewYTS As Single
        Dim nAvgX, nAvgXH, nAvgXL, nCount, nCountH, nCountL As Integer
        Dim nNewXT1, nNewXT2, nNewXT3, nNewXTS As Integer
        Dim nCurrTargetMode As enuTargetMode
        Dim nLastPivotX, nLastPivotYH, nLastPivotYL, nLastRec, nSum, nTemp, nTemp2, nCurrYT, nStartRec As Integer
        Dim nPivotStrength, nPivots, nPivotCounterH, nPivotCounterL, nTempHigh, nTempLow As Integer
        ' Passed as the pivot count to the Wilder's pivot calculation; the pivot arrays below are
        ' sized with it (indexes 0 to 3), but only index 0 is read.
        Dim nPivotCount As Integer = 3
        Dim nPivotNumber(nPivotCount), nPivotHighX(nPivotCount) As Integer
        Dim afPivotY(oDP.NumRec - 1), fPivotHigh(nPivotCount), fPivotLow(nPivotCount) As Single
        Dim oCalcDP As COTDPBase
        Dim oCalc As CCalculationsBase


        '****
        '** Ensure valid parameters
        '****

        nLastRec = GetLastRec(oDP)
        ' The range check also catches a FindRecordByDate result in lab or game mode that falls
        ' outside the data.
        If nLastRec < 0 OrElse nLastRec >= oDP.NumRec Then Exit Function

        '****
        '** Setup Data members
        '****

        afLow = oDP.ArrLow()
        afHigh = oDP.ArrHigh()
        afClose = oDP.ArrClose()

        '****
        '** Setup parameters
        '****
        Select Case CInt(ParameterValue(1))
            ' Presets 0 to 2 are fixed percentage triples and only preset 3 reads the user
            ' percentages; any other value leaves all three widths at 0, which puts every target
            ' on its anchor.
            Case 0 : fTargetWidth1L = 38 : fTargetWidth2L = 50 : fTargetWidth3L = 62
            Case 1 : fTargetWidth1L = 33 : fTargetWidth2L = 50 : fTargetWidth3L = 67
            Case 2 : fTargetWidth1L = 100 : fTargetWidth2L = 150 : fTargetWidth3L = 232
            Case 3 : fTargetWidth1L = ParameterValue(3) : fTargetWidth2L = ParameterValue(5) : fTargetWidth3L = ParameterValue(7)
        End Select

        bTarget1l = CBool(ParameterValue(2))
        bTarget2L = CBool(ParameterValue(4))
        bTarget3L = CBool(ParameterValue(6))
        ' Having all three targets on switches on PlotTarget's target-3 loss rule through its
        ' bAllTargetsEnabled argument.
        bDoTranscendental = (bTarget1l AndAlso bTarget2L AndAlso bTarget3L)

        bPlot3rdTarget = CBool(ParameterValue(8))
        bLoss = CBool(ParameterValue(9))

        ' The loss ratio is Loss divided by Loss Base, 50 / 100 = 0.5 by default; a zero Loss Base
        ' skips the division and leaves the ratio at 0.
        If (CBool(ParameterValue(10))) Then fLossRatio = CSng(ParameterValue(11) / ParameterValue(10))
        fLossAverage = ParameterValue(12)
        nPivotStrength = CInt(ParameterValue(13))
        nPivots = CInt(ParameterValue(14))

        bPivotsTwoSided = CBool(ParameterValue(15))
        bMarkSwings = CBool(ParameterValue(16))
        bCycle = CBool(ParameterValue(17))
        bTimeProjection = CBool(ParameterValue(18))

        ' Records before 2 * strength + 1 are not scanned (7 with the default strength 3), and a
        ' data set no longer than that draws nothing.
        nStartRec = 2 * nPivotStrength + 1
        If (nStartRec >= oDP.NumRec) Then Exit Function

        If nPivots <= 0 Then Exit Function

        '****
        '** Identify End and Beginning of Transcendental Pivots
        '****
        ReDim anPivotEnd(oDP.NumRec - 1), anLenght(oDP.NumRec - 1), anSwingCount(oDP.NumRec - 1), anSwingHighX(oDP.NumRec - 1), anSwingLowX(oDP.NumRec - 1), afSwingHigh(oDP.NumRec - 1), afSwingLow(oDP.NumRec - 1), abSwingHigh(oDP.NumRec - 1)
        oCalcDP = oDP
        ' Pivot Sensitivity is passed as the third calculation argument. The calculation is redone
        ' only when its stored length differs from the data length, and the method stops if the
        ' length still differs after that.
        oCalc = oCalcDP.GetDPCalculation(enuDPCalculationType.enuDPCalculationWildersPivots, enuTerm.enuTermNone, New Single() {nPivotStrength, nPivotCount, fLossAverage})
        If oCalc.ArrayNumRec(0) <> oDP.NumRec Then oCalc.Calculate(oCalcDP, 0)
        If oCalc.ArrayNumRec(0) <> oDP.NumRec Then Exit Function
        ' Starting at record 1 or later keeps the X - 1 lookups in the later loops inside the
        ' arrays.
        For X As Integer = Math.Max(1, nStartRec) To nLastRec
            ' A swing is recorded at X only when the call returns True with bPivotLong set;
            ' endpoints and prices come from index 0 of the pivot arrays, and nSum = -1 marks a
            ' swing high. After the loop, nSum holds what the call at nLastRec left, and the later
            ' code reads it as the last pivot's direction (1 selects long in auto mode).
            If oCalc.WildersPivotData(X, nSum, fLastPivotY, nLastPivotX, nPivotNumber, fPivotHigh, nPivotHighX, fPivotLow, bPivotLong) Then
                If bPivotLong Then
                    If nSum = 1 Then bPivotLong = False Else If nSum = -1 Then bPivotLong = False
                    anSwingHighX(X) = nPivotNumber(0)
                    anSwingLowX(X) = nPivotHighX(0)
                    afSwingHigh(X) = fPivotHigh(0)
                    afSwingLow(X) = fPivotLow(0)
                    abSwingHigh(X) = nSum = -1
                    If abSwingHigh(X) Then
                        nPivotCounterH += 1
                    Else
                        nPivotCounterL += 1
                    End If
                End If
            End If
            ' These are running totals per record: high swings so far, low swings so far, and
            ' their sum. A record whose sum exceeds the previous record's is where a new swing was
            ' recorded, and the one whose sum equals the final total is the last swing.
            anLenght(X) = nPivotCounterH
            anSwingCount(X) = nPivotCounterL
            anPivotEnd(X) = nPivotCounterH + nPivotCounterL


        Next
        If bMarkSwings Then
            For X As Integer = Math.Max(1, nStartRec) To nLastRec
                If anPivotEnd(X) > anPivotEnd(X - 1) Then oPlot.PlotPriceLine(anSwingHighX(X), afSwingHigh(X), anSwingLowX(X), afSwingLow(X), ArrLineColor(enuTargetLines.eUper1), ArrLineStyle(enuTargetLines.eUper1), ArrLineWidth(enuTargetLines.eUper1))
            Next
        End If
        '****
        '** Ensure parameters
        '****
        If bPivotsTwoSided AndAlso nPivots > (nPivotCounterH + nPivotCounterL) Then Exit Function
        ' Two-sided mode needs at least Pivots swings in total and one-sided mode at least Pivots
        ' of each kind; with the default 4, two-sided, three swings produce only the swing marks.
        If (bPivotsTwoSided = False) AndAlso (nPivots > nPivotCounterH OrElse nPivots > nPivotCounterL) Then Exit Function

        '****
        '** Determine Direction of Last/Current Pivot and set CurrTarget Mode
        '****
        Select Case CInt(nTargetMode)
            ' Auto resolves to long only when the last pivot sum is 1, and to short for any other
            ' value.
            Case enuTargetMode.enuAuto : nCurrTargetMode = CType(IIf(nSum = 1, enuTargetMode.enuLong, enuTargetMode.enuShort), enuTargetMode)
            Case enuTargetMode.enuLong : nCurrTargetMode = enuTargetMode.enuLong
            Case enuTargetMode.enuShort : nCurrTargetMode = enuTargetMode.enuShort
        End Select


        '****
        '** Find intersections and last pivot start
        '****
        For X As Integer = Math.Max(1, nStartRec) To nLastRec
            ' Only new-swing records are looked at. nTempHigh and nTempLow count the swings
            ' skipped so far, so a swing passes once no more than Pivots swings remain from it
            ' onward. Example: 10 swings and Pivots 4, two-sided: the first 6 are skipped and the
            ' last 4 are averaged.
            If anPivotEnd(X) > anPivotEnd(X - 1) Then    'Find intersection
                ' One-sided mode applies the same test to highs and lows separately; both must
                ' hold, so swings of either kind are skipped until each kind has at most Pivots
                ' left.
                If (bPivotsTwoSided AndAlso nPivots >= (nPivotCounterH + nPivotCounterL - (nTempHigh + nTempLow))) OrElse _
                   ((Not bPivotsTwoSided) AndAlso nPivots >= nPivotCounterH - nTempHigh AndAlso nPivots >= nPivotCounterL - nTempLow) Then
                    ' At the last swing, the lowest low and highest high are computed from its
                    ' later endpoint over nLastRec + 1 - nTemp2 records. The scans store the first
                    ' record whose result equals the value at nLastRec as nLastPivotYL and
                    ' nLastPivotYH, used as the anchor when a fixed mode runs against the last
                    ' pivot.
                    If anPivotEnd(X) = nPivotCounterH + nPivotCounterL Then   'X is Intersection
                        'Find real end/beginning of Pivot
                        nTemp2 = Math.Max(anSwingHighX(X), anSwingLowX(X))
                        oIndicators.indLowestLow(nTemp2, CInt(nLastRec + 1 - nTemp2), oDP.ArrLow(), CInt(nLastRec + 1 - nTemp2), afTempLow)
                        oIndicators.indHighestHigh(nTemp2, CInt(nLastRec + 1 - nTemp2), oDP.ArrHigh(), CInt(nLastRec + 1 - nTemp2), afTempHigh)
                        For X2 As Integer = nTemp2 To afTempLow.Length - 1
                            If afTempLow(X2) = afTempLow(nLastRec) Then
                                nLastPivotYL = X2
                                Exit For
                            End If
                        Next
                        For X2 As Integer = nTemp2 To afTempLow.Length - 1
                            If afTempHigh(X2) = afTempHigh(nLastRec) Then
                                nLastPivotYH = X2
                                Exit For
                            End If
                        Next
                    End If
                    ' A swing enters the shared averages when pivots are two-sided, or when its
                    ' kind suits the fixed mode: highs for short, lows for long. With auto mode
                    ' and one-sided pivots neither test holds, so only the per-kind sums below are
                    ' filled.
                    If bPivotsTwoSided OrElse CBool(IIf(abSwingHigh(X), nTargetMode = enuTargetMode.enuShort, nTargetMode = enuTargetMode.enuLong)) Then
                        nAvgX += Math.Abs(anSwingLowX(X) - anSwingHighX(X))
                        ' For the last swing, when the current mode matches its kind (a high for
                        ' long, a low for short), the height is stretched to the extreme reached
                        ' since it. For long that is the swing high minus the lowest low up to
                        ' nLastRec. Other swings use their plain high-to-low height, and fAvgSwing
                        ' always does.
                        If (anPivotEnd(X) = (nPivotCounterH + nPivotCounterL)) AndAlso TIIf(nCurrTargetMode = enuTargetMode.enuLong, abSwingHigh(X), Not abSwingHigh(X)) Then
                            If nCurrTargetMode = enuTargetMode.enuLong Then
                                fAvgY += Math.Abs(afSwingHigh(X) - afTempLow(nLastRec))
                            Else
                                fAvgY += Math.Abs(afTempHigh(nLastRec) - afSwingLow(X))
                            End If
                        Else
                            fAvgY += Math.Abs(afSwingHigh(X) - afSwingLow(X))
                        End If
                        fAvgSwing += Math.Abs(afSwingHigh(X) - afSwingLow(X))
                        nCount += 1
                    End If
                    If Not bPivotsTwoSided Then
                        If (anPivotEnd(X) = (nPivotCounterH + nPivotCounterL)) AndAlso TIIf(nCurrTargetMode = enuTargetMode.enuLong, abSwingHigh(X), Not abSwingHigh(X)) Then
                            If abSwingHigh(X) Then
                                nAvgXH += Math.Abs(anSwingLowX(X) - anSwingHighX(X))
                                fAvgYH += Math.Abs(afSwingHigh(X) - afTempLow(X))
                                fAvgSwingH += Math.Abs(afSwingHigh(X) - afSwingLow(X))
                                nCountH += 1
                            Else
                                nAvgXL += Math.Abs(anSwingLowX(X) - anSwingHighX(X))
                                fAvgYL += Math.Abs(afTempHigh(X) - afSwingLow(X))
                                fAvgSwingL += Math.Abs(afSwingHigh(X) - afSwingLow(X))
                                nCountL += 1
                            End If
                        Else
                            If abSwingHigh(X) Then
                                nAvgXH += Math.Abs(anSwingLowX(X) - anSwingHighX(X))
                                fAvgYH += Math.Abs(afSwingHigh(X) - afSwingLow(X))
                                fAvgSwingH += Math.Abs(afSwingHigh(X) - afSwingLow(X))
                                nCountH += 1
                            Else
                                nAvgXL += Math.Abs(anSwingLowX(X) - anSwingHighX(X))
                                fAvgYL += Math.Abs(afSwingHigh(X) - afSwingLow(X))
                                fAvgSwingL += Math.Abs(afSwingHigh(X) - afSwingLow(X))
                                nCountL += 1
                            End If
                        End If
                    End If
                    ' Reaching the last swing turns the sums into averages and draws everything,
                    ' and the Exit For below ends the loop here. nAvgX is rounded by CInt, so
                    ' lengths of 37 over 4 swings give 9.25, stored as 9, while fAvgY keeps
                    ' fractions (30 over 4 gives 7.5).
                    If (anPivotEnd(X) = (nPivotCounterH + nPivotCounterL)) Then
                        If nCount > 0 Then
                            fAvgY /= nCount : nAvgX = CInt(nAvgX / nCount) : fAvgSwing /= nCount
                        End If
                        If (nCountH > 0) AndAlso (anLenght(X) > 0) Then
                            fAvgYH /= nCountH : nAvgXH = CInt(nAvgXH / nCountH) : fAvgSwingH /= nCountH
                        End If
                        If (nCountL > 0) AndAlso (anSwingCount(X) > 0) Then
                            fAvgYL /= nCountL : nAvgXL = CInt(nAvgXL / nCountL) : fAvgSwingL /= nCountL
                        End If
                        ' The anchor candidate is whichever endpoint of the last swing lies later,
                        ' with the low price if the low endpoint is later and the high price
                        ' otherwise.
                        nCurrYT = Math.Max(anSwingLowX(X), anSwingHighX(X))
                        fTemp2 = CSng(IIf((anSwingLowX(X) > anSwingHighX(X)), afSwingLow(X), afSwingHigh(X)))
                        ' In auto mode the current mode comes from nSum (long only when it is 1),
                        ' so the first test here can never hold and the anchor is always the later
                        ' swing endpoint.
                        If nTargetMode = enuTargetMode.enuAuto Then
                            If (nSum = -1 AndAlso nCurrTargetMode = enuTargetMode.enuLong) OrElse (nSum = 1 AndAlso nCurrTargetMode = enuTargetMode.enuShort) Then
                                If nCurrTargetMode = enuTargetMode.enuLong Then
                                    nTemp = nLastPivotYL
                                    fTemp = afTempLow(nLastRec)
                                Else
                                    nTemp = nLastPivotYH
                                    fTemp = afTempHigh(nLastRec)
                                End If
                            Else
                                nTemp = nCurrYT
                                fTemp = fTemp2
                            End If
                            If Not bPivotsTwoSided Then
                                nAvgX = CInt(IIf(nSum = 1, nAvgXH, nAvgXL))
                                fAvgY = CSng(IIf(nSum = 1, fAvgYH, fAvgYL))
                            End If
                        Else
                            ' A fixed mode anchors at the last swing endpoint when the last pivot
                            ' agrees with it, and at the extreme reached since that swing when it
                            ' runs against it: lowest low for long, highest high for short. If
                            ' nSum is neither 1 nor -1, neither branch runs and nTemp and fTemp
                            ' stay 0.
                            If (nSum = 1 AndAlso nTargetMode = enuTargetMode.enuLong) OrElse (nSum = -1 AndAlso nTargetMode = enuTargetMode.enuShort) Then
                                nTemp = nCurrYT
                                fTemp = fTemp2
                            ElseIf (nSum = -1 AndAlso nTargetMode = enuTargetMode.enuLong) OrElse (nSum = 1 AndAlso nTargetMode = enuTargetMode.enuShort) Then
                                If nCurrTargetMode = enuTargetMode.enuLong Then
                                    nTemp = nLastPivotYL
                                    fTemp = afTempLow(nLastRec)
                                Else
                                    nTemp = nLastPivotYH
                                    fTemp = afTempHigh(nLastRec)
                                End If
                            End If
                        End If
                        ' One-sided pivots replace the shared averages with the per-kind ones:
                        ' high swings for long, low swings for short.
                        If Not bPivotsTwoSided Then
                            If nCurrTargetMode = enuTargetMode.enuLong Then
                                nAvgX = nAvgXH
                                fAvgY = fAvgYH
                                fAvgSwing = fAvgSwingH
                            ElseIf nCurrTargetMode = enuTargetMode.enuShort Then
                                nAvgX = nAvgXL
                                fAvgY = fAvgYL
                                fAvgSwing = fAvgSwingL
                            End If
                        End If

                        If bTarget1l Or bTarget2L Or bTarget3L Then
                            Select Case CInt(nTargetMode)
                                Case enuTargetMode.enuNone
                                Case enuTargetMode.enuLong
                                    ' Fixed modes draw each target from the anchor chosen above;
                                    ' PlotTarget itself skips disabled targets, and nSum is passed
                                    ' as the pivot direction for its loss rule.
                                    Call PlotTarget(bTarget1l, fTargetWidth1L, 1, nAvgX, fAvgY, afClose(nLastRec), nLastRec, fLossRatio, enuTargetMode.enuLong, nSum, nTemp, fTemp, bPlot3rdTarget, bLoss, bLossPlotted, False, bDoTranscendental, oDP, oPlot)
                                    Call PlotTarget(bTarget2L, fTargetWidth2L, 2, nAvgX, fAvgY, afClose(nLastRec), nLastRec, fLossRatio, enuTargetMode.enuLong, nSum, nTemp, fTemp, bPlot3rdTarget, bLoss, bLossPlotted, False, bDoTranscendental, oDP, oPlot)
                                    Call PlotTarget(bTarget3L, fTargetWidth3L, 3, nAvgX, fAvgY, afClose(nLastRec), nLastRec, fLossRatio, enuTargetMode.enuLong, nSum, nTemp, fTemp, bPlot3rdTarget, bLoss, bLossPlotted, False, bDoTranscendental, oDP, oPlot)
                                Case enuTargetMode.enuShort
                                    Call PlotTarget(bTarget1l, fTargetWidth1L, 1, nAvgX, fAvgY, afClose(nLastRec), nLastRec, fLossRatio, enuTargetMode.enuShort, nSum, nTemp, fTemp, bPlot3rdTarget, bLoss, bLossPlotted, False, bDoTranscendental, oDP, oPlot)
                                    Call PlotTarget(bTarget2L, fTargetWidth2L, 2, nAvgX, fAvgY, afClose(nLastRec), nLastRec, fLossRatio, enuTargetMode.enuShort, nSum, nTemp, fTemp, bPlot3rdTarget, bLoss, bLossPlotted, False, bDoTranscendental, oDP, oPlot)
                                    Call PlotTarget(bTarget3L, fTargetWidth3L, 3, nAvgX, fAvgY, afClose(nLastRec), nLastRec, fLossRatio, enuTargetMode.enuShort, nSum, nTemp, fTemp, bPlot3rdTarget, bLoss, bLossPlotted, False, bDoTranscendental, oDP, oPlot)
                                Case enuTargetMode.enuAuto
                                    Call CalculateTarget(bTarget1l, fTargetWidth1L, nAvgX, fAvgY, nCurrTargetMode, nTemp, fTemp, fLossRatio, nNewXT1, fNewYT1, fLossL1)
                                    Call CalculateTarget(bTarget2L, fTargetWidth2L, nAvgX, fAvgY, nCurrTargetMode, nTemp, fTemp, fLossRatio, nNewXT2, fNewYT2, fLossL2)
                                    Call CalculateTarget(bTarget3L, fTargetWidth3L, nAvgX, fAvgY, nCurrTargetMode, nTemp, fTemp, fLossRatio, nNewXT3, fNewYT3, fLossL3)

                                    ' Select Case True takes the first enabled target in the order
                                    ' 3, 2, 1, so the close is compared with the furthest enabled
                                    ' target. Example: anchor 100, fAvgY 20 and widths 38/50/62
                                    ' give long targets 107.6, 110 and 112.4, and a close of 113
                                    ' passes target 3.
                                    If nCurrTargetMode = enuTargetMode.enuLong Then
                                        Select Case True
                                            Case bTarget3L : bPivotPointStartFound = afClose(nLastRec) > fNewYT3
                                            Case bTarget2L : bPivotPointStartFound = afClose(nLastRec) > fNewYT2
                                            Case bTarget1l : bPivotPointStartFound = afClose(nLastRec) > fNewYT1
                                        End Select
                                    ElseIf nCurrTargetMode = enuTargetMode.enuShort Then
                                        Select Case True
                                            Case bTarget3L : bPivotPointStartFound = afClose(nLastRec) < fNewYT3
                                            Case bTarget2L : bPivotPointStartFound = afClose(nLastRec) < fNewYT2
                                            Case bTarget1l : bPivotPointStartFound = afClose(nLastRec) < fNewYT1
                                        End Select
                                    End If

                                    'call DoDynamicTarget again if pivot found
                                    If bPivotPointStartFound Then
                                        ' When the close has already passed that target, the whole
                                        ' projection is redone in the opposite fixed mode (short
                                        ' when nSum is 1) and this call returns. A fixed mode
                                        ' never reaches this branch, so the recursion is only one
                                        ' level deep.
                                        Call DoDynamicTarget(oDP, oIndicators, oPlot, CType(IIf(nSum = 1, enuTargetMode.enuShort, enuTargetMode.enuLong), enuTargetMode))
                                        Return True
                                    End If
                                    ' nTargetMode is overwritten with the resolved direction, so
                                    ' the time projection and the final arrow treat auto like the
                                    ' fixed mode it chose.
                                    nTargetMode = CType(IIf(nSum = 1, enuTargetMode.enuLong, enuTargetMode.enuShort), enuTargetMode)

                                    ' Auto draws from the later swing endpoint, the same point
                                    ' chosen as its anchor above.
                                    Call PlotTarget(bTarget1l, fTargetWidth1L, 1, nAvgX, fAvgY, afClose(nLastRec), nLastRec, fLossRatio, nTargetMode, nSum, nCurrYT, fTemp2, bPlot3rdTarget, bLoss, bLossPlotted, False, bDoTranscendental, oDP, oPlot)
                                    Call PlotTarget(bTarget2L, fTargetWidth2L, 2, nAvgX, fAvgY, afClose(nLastRec), nLastRec, fLossRatio, nTargetMode, nSum, nCurrYT, fTemp2, bPlot3rdTarget, bLoss, bLossPlotted, False, bDoTranscendental, oDP, oPlot)
                                    Call PlotTarget(bTarget3L, fTargetWidth3L, 3, nAvgX, fAvgY, afClose(nLastRec), nLastRec, fLossRatio, nTargetMode, nSum, nCurrYT, fTemp2, bPlot3rdTarget, bLoss, bLossPlotted, False, bDoTranscendental, oDP, oPlot)
                            End Select
                        End If
                        Call PlotTarget(bCycle, 100, -1, nAvgX, fAvgSwing, afClose(nLastRec), nLastRec, fLossRatio, CType(IIf(nSum = 1, enuTargetMode.enuLong, enuTargetMode.enuShort), enuTargetMode), nSum, nCurrYT, fTemp2, True, False, False, True, False, oDP, oPlot)
                        If bTimeProjection Then
                            ' Draws nine horizontal lines, each nAvgX records long, stepped from
                            ' the anchor by an eighth of the average length in time and an eighth
                            ' of the average height in price. Example: anchor (200, 50), nAvgX 16,
                            ' fAvgY 8, long: step 3 starts at record 206, price 53, and ends at
                            ' record 222.
                            For nCounter As Integer = 0 To 8
                                ' A fixed mode running against the last pivot steps from the
                                ' anchor chosen above; otherwise the steps start at the later
                                ' swing endpoint and go up when nSum is 1 and down for any other
                                ' value.
                                If nTargetMode = enuTargetMode.enuLong AndAlso nSum < 0 Then
                                    nNewXTS = CInt(nTemp + nAvgX / 8 * nCounter)
                                    fNewYTS = fTemp + fAvgY / 8 * nCounter
                                ElseIf nTargetMode = enuTargetMode.enuShort AndAlso nSum > 0 Then
                                    nNewXTS = CInt(nTemp + nAvgX / 8 * nCounter)
                                    fNewYTS = fTemp - fAvgY / 8 * nCounter
                                Else
                                    nNewXTS = CInt(nCurrYT + nAvgX / 8 * nCounter)
                                    fNewYTS = CSng(IIf(nSum = 1, fTemp2 + fAvgY / 8 * nCounter, fTemp2 - fAvgY / 8 * nCounter))
                                End If
                                oPlot.PlotPriceLine(nNewXTS, fNewYTS, nNewXTS + nAvgX, fNewYTS, ArrLineColor(enuTargetLines.eConfirmLine), ArrLineStyle(enuTargetLines.eConfirmLine), ArrLineWidth(enuTargetLines.eConfirmLine))
                            Next
                        End If

                        Exit For
                    End If
                Else
                    If abSwingHigh(X) Then nTempHigh += 1 Else nTempLow += 1
                End If
            End If
        Next

        '****
        '** Plot Arrow at last record
        '****
        If bTarget1l OrElse bTarget2L OrElse bTarget3L Then
            ' Marks the last record with an up arrow under its low for long or a down arrow over
            ' its high for short; a mode still at auto here draws nothing.
            Select Case CInt(nTargetMode)
                Case enuTargetMode.enuNone
                Case enuTargetMode.enuLong
                    oPlot.PlotPriceArrow(nLastRec, afLow(nLastRec), True, ArrLineColor(2))
                Case enuTargetMode.enuShort
                    oPlot.PlotPriceArrow(nLastRec, afHigh(nLastRec), False, ArrLineColor(3))
                Case enuTargetMode.enuAuto
            End Select
        End If

        Return True
    End Function


#End Region    'Dynamic Target Alg


End Class
