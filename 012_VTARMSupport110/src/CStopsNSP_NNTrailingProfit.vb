' A trailing stop that stays dormant until price moves a threshold distance past the entry bar,
' then exits when price crosses a level trailed behind the lows (long) or highs (short).
' CalculateExit scans forward from the entry record to find the exit bar. Plot replays the same
' level logic for every trade to draw an initial-stop segment and a trailing segment.
' CalculateParam works backwards from a stop price to a Stop parameter value. GetStop turns
' parameter values into price distances in the unit held in mnUnit; for the stop distance it first
' blends the value with Advisor Limit by an advisor score. Parameters are shared through
' mafParamValue as 0 Threshold, 1 Stop, 2 ATR Period, 3 Maximum Bars and 4 Advisor Limit.
Imports System.Runtime.InteropServices

Imports ZenveLor
Imports VelnoMex

Public Class CStopsNSP_NNTrailingProfit : Inherits CStopBase

    Public Sub New()
        InitializeDescription("NN Trailing Profit Stop", "NN Trailing Profit", "Once price reaches the threshold past the entry bar, trails the stop behind the lows (long) or highs (short), the distance blended by the advisor score.")
        ' Defaults are Threshold 2, Stop 1, ATR Period 14, Maximum Bars 0 and Advisor Limit 1. A
        ' Maximum Bars of 0 means no cap in CalculateExit and Plot. Because Stop and Advisor Limit
        ' are equal by default, the blend in GetStop leaves the stop distance at 1 for any score.
        InitializeParameters(5, New String() {"Threshold", "Stop", "ATR Period", "Maximum Bars", "Advisor Limit"}, New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeFloat}, New Single() {2, 1, 14, 0, 1})
        InitializeDisplaySettings(2, New String() {"Trailing Stop", "Initial Stop"})
        InitializeStop(False, True, enuPriceUnit.enuPriceUnitPoints, True, True, True, INSStops.enuEntryCalcOptions.enuEntry, True)
    End Sub

    '*------------------------------------------------------------------------------
    '* CStopsNSP_NNTrailingProfit.Summary [
    '*------------------------------------------------------------------------------
    Public Overrides ReadOnly Property Summary() As String
        Get
            Const THIS_PROC As String = "NNTrailProfit.Summary"
            Dim sError As String = String.Empty
            Dim sSummary As String

            Try

                ' Only parameters 0 and 1 are shown, followed by the unit word chosen by mnUnit.
                Select Case mnUnit
                    Case enuPriceUnit.enuPriceUnitPoints
                        sSummary = "Trailing Profit Stop with a threshold of " & mafParamValue(0).ToString & " points, and a stop of " & mafParamValue(1).ToString & " points."
                    Case enuPriceUnit.enuPriceUnitPercent
                        sSummary = "Trailing Profit Stop with a threshold of " & mafParamValue(0).ToString & " percent, and a stop of " & mafParamValue(1).ToString & " percent."
                    Case enuPriceUnit.enuPriceUnitATR
                        sSummary = "Trailing Profit Stop with a threshold of " & mafParamValue(0).ToString & " ATR, and a stop of " & mafParamValue(1).ToString & " ATR."
                    Case enuPriceUnit.enuPriceUnitPip
                        sSummary = "Trailing Profit Stop with a threshold of " & mafParamValue(0).ToString & " PIP, and a stop of " & mafParamValue(1).ToString & " PIP."
                End Select

                Summary = sSummary

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sError)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError)
            End Try
        End Get
    End Property

    '*------------------------------------------------------------------------------
    '* CStopsNSP_NNTrailingProfit.CalculateExit [
    '*------------------------------------------------------------------------------
    Public Overrides Sub CalculateExit( _
      ByVal bLong As Boolean, _
      ByVal oDP As CNSDPBase, _
      ByVal oIndicators As CIndicatorLibBase, _
      ByVal lEntryRec As Integer, _
      ByVal fEntryValue As Single, _
      ByVal bCloseThruStop As Boolean, _
      ByVal anLongAdvisor() As Short, _
      ByVal anShortAdvisor() As Short, _
      ByRef tExitInfo As INSStops.TypeExitInfo)

        Const THIS_PROC As String = "NNTrailProfit.CalculateExit"
        Dim sError As String = String.Empty

        Try
            Dim fStopCushion As Single, fStopLevel As Single
            Dim lProfitRec As Integer, lStopRec As Integer, lRec As Integer
            Dim afProfit() As Single, afLoss() As Single, afAdvisorLine() As Single
            Dim afStop() As Single
            Dim nAdvisor As Short


            '+++ Detemine record number to use for trailing Loss +++
            If lEntryRec <= 0 Then Exit Sub
            ' This line is reached only for a positive entry record; otherwise tExitInfo is left
            ' as passed. When mbActive is set, the stop is live from the start: the threshold test
            ' is skipped and hits are checked from the first bar after entry.
            tExitInfo.bActive = mbActive

            ' The last record scanned is the entry plus Maximum Bars, but never beyond the current
            ' exit bar. For example, with entry 100, Maximum Bars 10 and nExitBar 120, the scan
            ' ends at 110; with nExitBar 105, it ends at 105.
            If mafParamValue(3) > 0 Then
                If lEntryRec + mafParamValue(3) < tExitInfo.nExitBar Then
                    lProfitRec = lEntryRec + CInt(mafParamValue(3))
                Else
                    lProfitRec = tExitInfo.nExitBar
                End If
            Else
                lProfitRec = tExitInfo.nExitBar
            End If


            '+++ Check if using close price to trigger trailing stop sequence +++
            If bCloseThruStop Then
                ' afStop is what a long stop is tested against and afLoss what a short stop is
                ' tested against. With bCloseThruStop only a close counts; otherwise an intrabar
                ' low or high touching the level counts.
                afLoss = oDP.ArrClose
                afStop = oDP.ArrClose
            Else
                afLoss = oDP.ArrHigh
                afStop = oDP.ArrLow
            End If


            '+++ Determine price for threshold and initial stop price +++
            If mbUseClosePrice Then
                ' afProfit (highs) sets the long threshold and the base of the short stop.
                ' afAdvisorLine (lows) sets the short threshold and the base of the long stop.
                ' Both become closes when mbUseClosePrice is set.
                afProfit = oDP.ArrClose
                afAdvisorLine = oDP.ArrClose
            Else
                afProfit = oDP.ArrHigh
                afAdvisorLine = oDP.ArrLow
            End If


            '+++ Determine initial stop level +++
            If bLong Then
                ' nAdvisor stays 0 when the side's advisor array is Nothing, and GetStop then
                ' blends with score 0.
                If Not (anLongAdvisor Is Nothing) Then nAdvisor = anLongAdvisor(lEntryRec)
            Else
                If Not (anShortAdvisor Is Nothing) Then nAdvisor = anShortAdvisor(lEntryRec)
            End If
            ' The first cushion is measured from fEntryValue and includes the advisor blend. The
            ' threshold distance on the next lines passes False, so it is never blended.
            fStopCushion = GetStop(oDP, lEntryRec, fEntryValue, mafParamValue(1), nAdvisor, True)
            If bLong Then

                '+++ Calculate Levels +++
                tExitInfo.fThreshold = afProfit(lEntryRec) + GetStop(oDP, lEntryRec, fEntryValue, mafParamValue(0), nAdvisor, False)
                ' Worked example: an entry-bar low of 100 with a cushion of 1 gives an initial
                ' stop of 99.
                fStopLevel = afAdvisorLine(lEntryRec) - fStopCushion
                tExitInfo.fCurrentLossLevel = RoundLevel(fStopLevel, oDP.TickSize)
                ' Next starts equal to current, so the first pass of the loop keeps the initial
                ' level.
                tExitInfo.fNextLossLevel = tExitInfo.fCurrentLossLevel

                ' Each pass first adopts the level computed on the previous pass. A level derived
                ' from bar N therefore takes effect only from bar N+1, one bar later.
                For lRec = lEntryRec + 1 To lProfitRec

                    '+++ Adjust stop price if new stop is higher than old stop +++
                    tExitInfo.fCurrentLossLevel = tExitInfo.fNextLossLevel

                    '+++ Check for and exit if stop has been hit +++
                    If tExitInfo.bActive Then
                        ' The level tested here is the one carried over from the previous bar. A
                        ' hit records this bar as the exit and ends the scan. If no bar hits,
                        ' nExitBar keeps its incoming value.
                        If (afStop(lRec) <= tExitInfo.fCurrentLossLevel) Then
                            tExitInfo.nExitBar = lRec
                            tExitInfo.nSigExit = enuStops.enuStopProfitTrail
                            Exit Sub
                        End If
                    Else

                        '+++ Check if threshold has been reached and stop is active +++
                        If Not tExitInfo.bActive Then
                            ' The bar that first reaches the threshold only arms the stop. Hit
                            ' tests begin on the following bar. The level keeps trailing while the
                            ' stop is still unarmed.
                            tExitInfo.bActive = afProfit(lRec) >= tExitInfo.fThreshold
                            If tExitInfo.bActive Then tExitInfo.nActiveBar = lRec
                        End If

                    End If

                    ' The score follows the current bar; if the array is Nothing it keeps its
                    ' previous value.
                    If Not (anLongAdvisor Is Nothing) Then nAdvisor = anLongAdvisor(lRec)

                    '+++ Determine next potential stop +++
                    fStopCushion = GetStop(oDP, lRec, afAdvisorLine(lRec), mafParamValue(1), nAdvisor, True)
                    fStopLevel = afAdvisorLine(lRec) - fStopCushion
                    ' The long level only ratchets upward. For example, a current level of 99 with
                    ' a candidate of 101 moves up; a candidate of 98 is ignored.
                    If fStopLevel > tExitInfo.fCurrentLossLevel Then tExitInfo.fNextLossLevel = RoundLevel(fStopLevel, oDP.TickSize)
                Next lRec

            Else

                '+++ Calculate Levels +++
                tExitInfo.fThreshold = afAdvisorLine(lEntryRec) - GetStop(oDP, lEntryRec, fEntryValue, mafParamValue(0), nAdvisor, False)
                ' The short stop sits above the entry-bar high (or close) by the blended cushion.
                fStopLevel = afProfit(lEntryRec) + fStopCushion
                tExitInfo.fCurrentLossLevel = RoundLevel(fStopLevel, oDP.TickSize)
                tExitInfo.fNextLossLevel = tExitInfo.fCurrentLossLevel

                For lRec = lEntryRec + 1 To lProfitRec

                    '+++ Adjust stop price if new stop is higher than old stop +++
                    tExitInfo.fCurrentLossLevel = tExitInfo.fNextLossLevel

                    '+++ Check for and exit if stop has been hit +++
                    If tExitInfo.bActive Then
                        ' A short is stopped when the high (or close) reaches the carried-over
                        ' level.
                        If (afLoss(lRec) >= tExitInfo.fCurrentLossLevel) Then
                            tExitInfo.nExitBar = lRec
                            tExitInfo.nSigExit = enuStops.enuStopProfitTrail
                            Exit Sub
                        End If
                    Else

                        '+++ Check if threshold has been reached and stop is active +++
                        If Not tExitInfo.bActive Then
                            ' A short arms once the low (or close) falls to the threshold or below
                            ' it.
                            tExitInfo.bActive = afAdvisorLine(lRec) <= tExitInfo.fThreshold
                            If tExitInfo.bActive Then tExitInfo.nActiveBar = lRec
                        End If

                    End If

                    If Not (anShortAdvisor Is Nothing) Then nAdvisor = anShortAdvisor(lRec)

                    '+++ Determine next potential stop +++
                    fStopCushion = GetStop(oDP, lRec, afProfit(lRec), mafParamValue(1), nAdvisor, True)
                    fStopLevel = afProfit(lRec) + fStopCushion
                    ' The short level only ratchets downward.
                    If fStopLevel < tExitInfo.fCurrentLossLevel Then tExitInfo.fNextLossLevel = RoundLevel(fStopLevel, oDP.TickSize)

                Next lRec

            End If
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sError)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError)
        End Try
    End Sub

    '*------------------------------------------------------------------------------
    '* CStopsNSP_NNTrailingProfit.CalculateParam [
    '*------------------------------------------------------------------------------
    Public Overrides Sub CalculateParam( _
      ByVal fEntryValue As Single, _
      ByRef fStopLevel As Single, _
      ByVal oDP As CNSDPBase, _
      ByVal oIndicators As CIndicatorLibBase, _
      ByVal lEntryRec As Integer, _
      ByVal lEndRec As Integer, _
      ByVal bLong As Boolean _
    )
        Const THIS_PROC As String = "NNTrailProfit.CalculateParam"
        Dim sError As String = String.Empty

        Try
            Dim fThreehold As Single, fMinStop As Single, fToolCushion As Single
            Dim afOpen() As Single, afClose() As Single

            '*------------------------------------------------------
            '* Check input parameters
            '*------------------------------------------------------
            If lEntryRec <= 0 Then Exit Sub
            ' Without an entry or a positive stop price, mafParamValue(1) is left as it was.
            If fStopLevel <= 0 Then Exit Sub

            '*------------------------------------------------------
            '* Setup price reference
            '*------------------------------------------------------
            If mbUseClosePrice Then
                ' Despite their names, afOpen holds highs (or closes) and afClose holds lows (or
                ' closes).
                afOpen = oDP.ArrClose
                afClose = oDP.ArrClose
            Else
                afOpen = oDP.ArrHigh
                afClose = oDP.ArrLow
            End If


            '*------------------------------------------------------
            '* Find the deepest stop cushion...
            '*------------------------------------------------------
            If bLong Then
                ' A score of 50 makes the blend in GetCushion leave fStopLevel in effect
                ' unchanged. The cushion is therefore measured against the stop price as passed.
                fToolCushion = GetCushion(lEntryRec, lEndRec, afClose, fStopLevel, bLong, 50)
            Else
                fToolCushion = GetCushion(lEntryRec, lEndRec, afOpen, fStopLevel, bLong, 50)
            End If


            '*------------------------------------------------------
            '* Adjust parameter
            '*------------------------------------------------------
            Select Case mnUnit
                Case enuPriceUnit.enuPriceUnitATR
                    ' The cushion becomes a multiple of the ATR at the entry bar. For example, a
                    ' cushion of 8 with an ATR of 4 gives Stop 2. An ATR that is not finite and
                    ' positive leaves the parameter unchanged.
                    Dim JTATR As Single = oDP.ATREx(lEntryRec, CInt(mafParamValue(2)))

                    If JTATR > -1.0E+38 And JTATR < 1.0E+38 And JTATR > 0 Then
                        mafParamValue(1) = fToolCushion / JTATR
                    End If

                Case enuPriceUnit.enuPriceUnitPercent

                    ' For example, a cushion of 8 on an entry value of 200 gives Stop 4 percent.
                    mafParamValue(1) = 100 * fToolCushion / fEntryValue
                Case enuPriceUnit.enuPriceUnitPip
                    If oDP.SymbolType = enuSymbolType.enuSymbolTypeForex Then
                        ' Forex symbols express the cushion in pips. Other symbols keep the raw
                        ' price distance.
                        mafParamValue(1) = fToolCushion / CSng(oDP.ProfitData.Pip)
                    Else
                        mafParamValue(1) = fToolCushion
                    End If
                Case Else
                    ' Points and any other unit take the cushion as a plain price distance.
                    mafParamValue(1) = fToolCushion
            End Select


        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sError)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError)
        End Try
    End Sub

    '*------------------------------------------------------------------------------
    '* CStopsNSP_NNTrailingProfit.GetCushion [
    '*------------------------------------------------------------------------------
    Private Function GetCushion( _
      ByVal lEntry As Integer, _
      ByVal lEnd As Integer, _
      ByRef afArray() As Single, _
      ByVal fStopLevel As Single, _
      ByVal bLong As Boolean, _
      ByVal nScore As Short) As Single
        ' GetCushion returns the largest distance between the stop price and afArray from lEntry
        ' through lEnd. It measures price minus stop for longs and stop minus price for shorts,
        ' after the same score blend that GetStop applies. For example, with a stop of 95 and lows
        ' of 100, 98 and 103, the distances are 5, 3 and 8, so it returns 8. The result can be
        ' negative if every bar lies on the wrong side of the stop.
        Dim bDeeperCushion As Boolean
        Dim fStopCushion As Single
        Dim fDeepestCushion As Single
        Dim fDeeperCushion As Single
        Dim lRec As Integer

        'adjust stop level based on fundamental analysis score
        fStopLevel = nScore / 50 * (mafParamValue(4) - fStopLevel) + 2 * fStopLevel - mafParamValue(4)

        'Don't allow negative fStopLevel values
        fStopLevel = Math.Max(fStopLevel, 0)

        'Initialize Deepest Cushion Buffer
        fDeepestCushion = IIf(bLong, afArray(lEntry) - fStopLevel, fStopLevel - afArray(lEntry))

        ' The bDeeperCushion test and the comparison after it check the same condition, so each
        ' bar simply competes for the maximum.
        For lRec = lEntry + 1 To lEnd
            'cush the price chart
            bDeeperCushion = If(bLong, afArray(lRec) - fDeepestCushion > fStopLevel, afArray(lRec) + fDeepestCushion < fStopLevel)
            If bDeeperCushion Then
                fDeeperCushion = IIf(bLong, afArray(lRec) - fStopLevel, fStopLevel - afArray(lRec))
                If fDeeperCushion > fDeepestCushion Then fDeepestCushion = fDeeperCushion
            End If
        Next lRec

        Return fDeepestCushion
    End Function

    '*------------------------------------------------------------------------------
    '* CStopsNSP_NNTrailingProfit.GetStop [
    '*------------------------------------------------------------------------------
    Private Function GetStop( _
        ByVal oDP As CNSDPBase, _
        ByVal lEntryRec As Integer, _
        ByVal fEntryValue As Single, _
        ByVal fValue As Single, _
        ByVal nScore As Short, _
        ByVal bCushion As Boolean _
    ) As Single

        ' GetStop converts fValue from the unit held in mnUnit into a price distance, using the
        ' ATR and pip data at lEntryRec.
        Dim fStop As Single

        If bCushion Then
            ' The blend is linear in the score. Score 50 returns fValue, 100 returns Advisor
            ' Limit, and 0 returns 2*fValue - Advisor Limit. For example, Stop 2 with Limit 1
            ' gives 3, 2 and 1 at scores 0, 50 and 100. The division by 50 is floating-point.
            fValue = nScore / 50 * (mafParamValue(4) - fValue) + 2 * fValue - mafParamValue(4)
            'Don't allow negative fStopLevel values
            fValue = Math.Max(fValue, 0)
        End If

        ' For example, a value of 2 with an ATR of 1.5 gives 3.0. When the ATR is not finite and
        ' positive, 1 percent of fEntryValue is used instead.
        If mnUnit = enuPriceUnit.enuPriceUnitATR Then
            Dim fAtr As Single = oDP.ATREx(lEntryRec, CInt(mafParamValue(2)))
            If fAtr > -1.0E+38 And fAtr < 1.0E+38 And fAtr > 0 Then
                fStop = fValue * fAtr
            Else
                fStop = fEntryValue * 0.01F
            End If
        ElseIf mnUnit = enuPriceUnit.enuPriceUnitPercent Then
            ' For example, an entry value of 200 with a value of 1 gives 2.
            fStop = fEntryValue * fValue / 100
        ElseIf mnUnit = enuPriceUnit.enuPriceUnitPip And oDP.SymbolType = enuSymbolType.enuSymbolTypeForex Then
            ' Pip units on a non-forex symbol fall through to the plain value below.
            fStop = fValue * CSng(oDP.ProfitData.Pip)
        Else
            fStop = fValue
        End If

        Return fStop

    End Function

    '*------------------------------------------------------------------------------
    '* CStopsNSP_NNTrailingProfit.Plot [
    '*------------------------------------------------------------------------------
    Public Overrides Sub Plot( _
      ByVal oDP As CNSDPBase, _
      ByVal oSignals As CSignalsBase, _
      ByVal oIndicators As CIndicatorLibBase, _
      ByVal oPlot As CSystemPlotBase, _
      ByVal anLongAdvisor() As Short, _
      ByVal anShortAdvisor() As Short _
    )

        Const THIS_PROC As String = "NNTrailProfit.Plot"
        Dim sError As String = String.Empty

        Try
            ' With no records there is nothing to draw.
            If oDP.NumRec <= 0 Then Exit Sub

            Dim afProfit() As Single, afLoss() As Single
            Dim afLongArray() As Single, afLongLoss() As Single
            Dim aafPolyX()() As Single, aafPolyY()() As Single, alPolyLen() As Integer, anPolyColor() As Short
            Dim lPolyCount As Integer
            Dim lBarCount As Integer

            Dim lRec As Integer, lStop As Integer, lEntryRec As Integer, lExitRec As Integer
            Dim lFlatRec As Integer
            Dim bLong As Boolean
            Dim fTargetFlat As Single, fThreshold As Single, fNewStopLossLevel As Single, fStopLossLevel As Single, fJTStop As Single
            Dim nAdvisor As Short

            '*-----------------------------------------------------------
            '* setup and plotting array buffers and short cut references
            '*-----------------------------------------------------------
            If mbUseClosePrice Then
                ' afProfit and afLoss play the roles that afProfit and afAdvisorLine play in
                ' CalculateExit, not the hit-test arrays.
                afProfit = oDP.ArrClose
                afLoss = oDP.ArrClose
            Else
                afProfit = oDP.ArrHigh
                afLoss = oDP.ArrLow
            End If
            ' afLongLoss holds the level at every bar of each trade. afLongArray is filled only
            ' from the arming bar, so the two segments can be drawn separately.
            ReDim afLongArray(oDP.NumRec - 1)
            ReDim afLongLoss(oDP.NumRec - 1)
            ' GetNextTrade returns the trade's entry, exit and flat records along with fTargetFlat
            ' and the side. The flat record is passed back in to find the next trade.
            Dim bActive As Boolean = oSignals.GetNextTrade(0, lEntryRec, lExitRec, lFlatRec, lStop, fTargetFlat, bLong)
            ' Only the first trade can enter at record 0 (entries only move forward). It is skipped
            ' rather than ending the walk, since the stop reads the bar before entry.
            If bActive And lEntryRec = 0 Then bActive = oSignals.GetNextTrade(lFlatRec, lEntryRec, lExitRec, lFlatRec, lStop, fTargetFlat, bLong)
            ' Each pass draws one trade; the polylines for all trades are collected and drawn
            ' together after the loop.
            While bActive = True And lEntryRec > 0
                lBarCount = 0

                ' When parameter 3 is set, a trade that lasts longer than it is drawn only up to
                ' that many bars after entry, matching the scan limit in CalculateExit.
                If mafParamValue(3) > 0 Then
                    If lExitRec > lEntryRec + mafParamValue(3) Then lExitRec = lEntryRec + CInt(mafParamValue(3))
                End If


                '+++ Determine initial stop level +++
                If bLong Then
                    ' The score is read from the bar before entry, whereas CalculateExit reads it
                    ' at the entry bar. lEntryRec is at least 1 here, so the index is valid.
                    If Not (anLongAdvisor Is Nothing) Then nAdvisor = anLongAdvisor(lEntryRec - 1)
                    ' fTargetFlat is the reference value for every GetStop call in Plot, including
                    ' the per-bar ones. CalculateExit instead uses the bar's own price there.
                    fJTStop = GetStop(oDP, lEntryRec, fTargetFlat, mafParamValue(1), nAdvisor, True)
                    fThreshold = afProfit(lEntryRec) + GetStop(oDP, lEntryRec, fTargetFlat, mafParamValue(0), nAdvisor, False)
                    fNewStopLossLevel = afLoss(lEntryRec) - fJTStop
                Else
                    If Not (anShortAdvisor Is Nothing) Then nAdvisor = anShortAdvisor(lEntryRec - 1)
                    fJTStop = GetStop(oDP, lEntryRec, fTargetFlat, mafParamValue(1), nAdvisor, True)
                    fThreshold = afLoss(lEntryRec) - GetStop(oDP, lEntryRec, fTargetFlat, mafParamValue(0), nAdvisor, False)
                    fNewStopLossLevel = afProfit(lEntryRec) + fJTStop
                End If

                ' The level stored at the entry bar is the rounded initial stop.
                fStopLossLevel = RoundLevel(fNewStopLossLevel, oDP.TickSize)
                afLongLoss(lEntryRec) = fStopLossLevel

                For lRec = lEntryRec + 1 To lExitRec

                    '+++ Trim arrays - no need to keep redrawing staight lines +++
                    If (((bLong = True) And (afProfit(lRec) >= fThreshold)) _
                        Or ((bLong = False) And (afLoss(lRec) <= fThreshold)) _
                        Or mbActive) _
                        And lBarCount <= 0 Then
                        ' lBarCount marks the first bar where the threshold is reached, or the
                        ' first bar after entry when mbActive is set. It is set only once per
                        ' trade.
                        lBarCount = lRec
                    End If

                    If lBarCount > 0 Then
                        afLongArray(lRec) = fStopLossLevel
                    End If

                    ' The level stored for each bar is the one before this bar's update. This
                    ' gives the same one-bar lag as CalculateExit.
                    afLongLoss(lRec) = fStopLossLevel

                    '+++ Set fJTStop +++
                    If bLong Then
                        If Not (anLongAdvisor Is Nothing) Then nAdvisor = anLongAdvisor(lRec)
                        fJTStop = GetStop(oDP, lRec, fTargetFlat, mafParamValue(1), nAdvisor, True)
                    Else
                        If Not (anShortAdvisor Is Nothing) Then nAdvisor = anShortAdvisor(lRec)
                        fJTStop = GetStop(oDP, lRec, fTargetFlat, mafParamValue(1), nAdvisor, True)
                    End If

                    '+++ Calculate new stop loss level +++
                    fNewStopLossLevel = RoundLevel(IIf(bLong, afLoss(lRec) - fJTStop, _
                                                               afProfit(lRec) + fJTStop), oDP.TickSize)
                    ' The level only ratchets in the trade's favour: up for longs, down for
                    ' shorts.
                    If ((bLong = True) And (fNewStopLossLevel > fStopLossLevel)) _
                        Or _
                         ((bLong = False) And (fNewStopLossLevel < fStopLossLevel)) _
                        Or lRec = lEntryRec Then
                        fStopLossLevel = fNewStopLossLevel
                    End If

                Next lRec

                '+++ Prevent trailing loss from doing its thing +++
                If lBarCount = 0 Then lBarCount = lExitRec

                ' The initial segment runs from entry to the arming bar, or across the whole trade
                ' if the stop never armed. It uses index 1 and the trailing segment uses index 0,
                ' the order of the two display settings set in the constructor. If the stop never
                ' armed, the trailing segment starts and ends at the exit bar.
                PlotPolyLine(lEntryRec, lBarCount, afLongLoss, 1, aafPolyX, aafPolyY, alPolyLen, anPolyColor, lPolyCount)
                If lBarCount > 0 Then PlotPolyLine(lBarCount, lExitRec, afLongArray, 0, aafPolyX, aafPolyY, alPolyLen, anPolyColor, lPolyCount)

                ' The walk continues from the previous trade's flat record.
                bActive = oSignals.GetNextTrade(lFlatRec, lEntryRec, lExitRec, lFlatRec, lStop, fTargetFlat, bLong)

            End While

            ' All collected segments are drawn in one call over the full record range.
            PlotPriceMultiPolyLine(oPlot, 0, oDP.NumRec - 1, aafPolyX, aafPolyY, alPolyLen, anPolyColor, lPolyCount, manLineColor, manLineStyle, manLineWidth)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sError)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError)
        End Try
    End Sub

    '*------------------------------------------------------------------------------
    '* CStopsNSP_NNTrailingProfit.ParamAdjustable [(nParamIndex)
    '*------------------------------------------------------------------------------
    Public Overrides ReadOnly Property ParamAdjustable(ByVal nParamIndex As Integer) As Boolean
        Get
            Const THIS_PROC As String = "NNTrailProfit.ParamAdjustable"
            Dim sError As String = String.Empty

            Try
                ' Only parameter 0, Threshold, reports itself adjustable.
                ParamAdjustable = (nParamIndex = 0)
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sError)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError)
            End Try
        End Get
    End Property
End Class
