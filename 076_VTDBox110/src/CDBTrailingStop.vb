' Computes and draws a trailing stop whose level comes from the most recent completed Darvas box
' that the close broke out of. The stop sits a percentage of that box's height above its bottom
' for a long, or below its top for a short. GetStop is the core. CalculateExit walks a trade bar
' by bar and exits when price crosses the level GetStop gave for the previous bar. Plot redraws
' the same levels as stepped lines for each trade. CalculateParam inverts the formula to find the
' percentage that yields a given stop. All of them share box arrays that indDarvas rebuilds per
' symbol on demand.
Imports ZenveLor

Public Class CDBTrailingStop
    Inherits CStopBase

    Public Sub New()
        MyBase.New()
        InitializeDescription("Darvas Box Trailing Stop", "DBTSTOP", "Trails the stop at a percent of the height of the last Darvas box that the close broke out of.")
        InitializeParameters(0, "Offset", enuParamType.enuParamTypeFloat, 0)
        InitializeStop(False, True, enuPriceUnit.enuPriceUnitPercent, False, True, False, INSStops.enuEntryCalcOptions.enuEntry, False)
        InitializeDisplaySettings(2, New String() {"Stop", "Step"})
    End Sub

    ''' <summary>
    ''' Box arrays cached across calls and indexed by bar; indDarvas fills all three together. They
    ''' are rebuilt when the symbol changes or a requested bar lies past their end. mafTops starts
    ''' empty so its Length can be tested before the first build.
    ''' </summary>
    Private mafTops() As Single = New Single() {}
    Private mafBottoms() As Single
    Private mabCompleteBox() As Boolean

    ''' <summary>
    ''' Builds the one-line description from the offset parameter, choosing the unit wording by
    ''' mnUnit.
    ''' </summary>
    Public Overrides ReadOnly Property Summary() As String
        Get
            Dim sDescription As String = String.Empty
            Dim sResult As String

            Try
                Select Case mnUnit

                    Case enuPriceUnit.enuPriceUnitPoints
                        sResult = "Darvas Box Trailing Stop with " & CStr(mafParamValue(0)) & " points offset."

                    Case enuPriceUnit.enuPriceUnitPercent
                        sResult = "Darvas Box Trailing Stop with " & CStr(mafParamValue(0)) & "% offset."

                    Case enuPriceUnit.enuPriceUnitATR
                        sResult = "Darvas Box Trailing Stop with " & CStr(mafParamValue(0)) & " ATR."

                    Case enuPriceUnit.enuPriceUnitPip
                        sResult = "Darvas Box Trailing Stop with " & CStr(mafParamValue(0)) & " PIP."
                End Select

                Summary = sResult

            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sDescription)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sDescription, False)
            End Try

        End Get
    End Property


    ''' <summary>
    ''' Scans from the entry bar up to the incoming tExitInfo.nExitBar and stops the trade on the
    ''' first bar whose price reaches the trailing level. The level tested on a bar is the one
    ''' GetStop produced on the previous pass, so it reflects only boxes ending before that bar. For
    ''' example, the check on bar 12 uses GetStop(11), which searches bar 10 and earlier.
    ''' </summary>
    Public Overrides Sub CalculateExit(ByVal bLong As Boolean, oDP As CNSDPBase, oIndicators As CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal fEntryValue As Single, ByVal bCloseThruStop As Boolean, anLongAdvisor() As Short, anShortAdvisor() As Short, ByRef tExitInfo As INSStops.TypeExitInfo)
        Dim sDescription As String = String.Empty

        Try
            Dim alHighLowArr() As Single
            Dim alLowHighArr() As Single
            Dim lIdx As Integer

            ' An entry at bar 0 or earlier is ignored, since GetStop needs at least one bar before
            ' the entry to search for a box.
            If lEntryRec <= 0 Then
                Exit Sub
            End If

            ' With close-through-stop, both sides compare the close; otherwise a long is hit by
            ' the low and a short by the high.
            If bCloseThruStop Then
                alHighLowArr = oDP.ArrClose
                alLowHighArr = oDP.ArrClose
            Else
                alHighLowArr = oDP.ArrHigh
                alLowHighArr = oDP.ArrLow
            End If

            tExitInfo.bActive = True
            ' The first bar is tested against the level from boxes before the entry, so the
            ' current and next levels start out equal.
            tExitInfo.fCurrentLossLevel = GetStop(oDP, bLong, lEntryRec)
            tExitInfo.fNextLossLevel = tExitInfo.fCurrentLossLevel

            If bLong Then
                For lIdx = lEntryRec To tExitInfo.nExitBar
                    tExitInfo.fCurrentLossLevel = tExitInfo.fNextLossLevel

                    ' A long exits when the low (or close) is at or below the level. On exit,
                    ' nExitBar becomes this bar and fCurrentLossLevel is left as the level that
                    ' was hit.
                    If alLowHighArr(lIdx) <= tExitInfo.fCurrentLossLevel Then
                        tExitInfo.nExitBar = lIdx
                        tExitInfo.nSigExit = enuStops.enuStopTrailPivot
                        Exit Sub
                    End If

                    tExitInfo.fNextLossLevel = GetStop(oDP, bLong, lIdx)
                Next
            Else
                For lIdx = lEntryRec To tExitInfo.nExitBar
                    tExitInfo.fCurrentLossLevel = tExitInfo.fNextLossLevel

                    ' Zero is what GetStop returns when no breakout box is found, so a zero level
                    ' is skipped. Otherwise a short exits when the high (or close) reaches or
                    ' exceeds the level.
                    If tExitInfo.fCurrentLossLevel <> 0 AndAlso alHighLowArr(lIdx) >= tExitInfo.fCurrentLossLevel Then
                        tExitInfo.nExitBar = lIdx
                        tExitInfo.nSigExit = enuStops.enuStopTrailPivot
                        Exit Sub
                    End If

                    tExitInfo.fNextLossLevel = GetStop(oDP, bLong, lIdx)
                Next
            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sDescription)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sDescription, False)
        End Try

    End Sub

    ''' <summary>
    ''' Draws each trade's stop as flat segments (style 0) joined by vertical steps (style 1) where
    ''' the level changes, using GetStop levels. Trades are fetched in turn from oSignals with
    ''' nCount as the cursor. A trade entering at bar 0 is skipped at the start and ends the loop
    ''' later, since GetStop has no earlier bar to search.
    ''' </summary>
    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short)
        Dim bLong As Boolean
        Dim lIdx As Integer
        Dim fLCurStop As Single
        Dim fLNextStop As Single
        Dim lStartBar As Integer
        Dim bGetNextTrade As Boolean
        Dim nEntryBar As Integer
        Dim nExitBar As Integer
        Dim nSignalId As Integer
        Dim nCount As Integer
        Dim sDescription As String = String.Empty

        Try
            If oDP.NumRec <= 0 Then Exit Sub

            'First bar in the plot
            bGetNextTrade = oSignals.GetNextTrade(0, nEntryBar, nExitBar, nCount, nSignalId, 0, bLong)

            If bGetNextTrade And nEntryBar = 0 Then bGetNextTrade = oSignals.GetNextTrade(nCount, nEntryBar, nExitBar, nCount, nSignalId, 0, bLong)
            Do While bGetNextTrade And nEntryBar > 0

                'Loop through each bar that has a stop, if the level changes from the day before,
                'draw a line, otherwise keep trailing
                fLNextStop = GetStop(oDP, bLong, nEntryBar)
                lStartBar = nEntryBar

                ' fLNextStop is primed with GetStop(nEntryBar), so the first pass compares that
                ' value with itself and no step is drawn on the entry bar.
                For lIdx = nEntryBar To nExitBar

                    'Keep a copy of the previous days stop
                    fLCurStop = fLNextStop

                    'Get the next days stop
                    fLNextStop = GetStop(oDP, bLong, lIdx)


                    'If the flat lines change, plot the new flat line
                    If fLCurStop <> fLNextStop Then

                        ' On a mid-trade change, the flat segment at the old level is closed up to
                        ' this bar and the step is drawn here. The next segment then starts from
                        ' this bar. Updating fLCurStop keeps the segment open so the tail after
                        ' the loop gets drawn.
                        If Not lIdx = nExitBar Then
                            oPlot.PlotPriceLine(lStartBar, fLCurStop, lIdx, fLCurStop, _
                                                    manLineColor(0), manLineStyle(0), manLineWidth(0))

                            oPlot.PlotPriceLine(lIdx, fLCurStop, lIdx, fLNextStop, _
                                                    manLineColor(1), manLineStyle(1), manLineWidth(1))

                            'Set the start date
                            lStartBar = lIdx
                            fLCurStop = fLNextStop
                        Else
                            'Last record
                            If Not nEntryBar = (lIdx - 1) Then
                                ' A change on the exit bar ends the flat segment and draws the
                                ' step one bar before the exit; this is skipped when that bar is
                                ' the entry bar.
                                oPlot.PlotPriceLine(lStartBar, fLCurStop, (lIdx - 1), fLCurStop, _
                                                        manLineColor(0), manLineStyle(0), manLineWidth(0))

                                'Draw the vertical line to known for the rest of the days
                                oPlot.PlotPriceLine((lIdx - 1), fLCurStop, (lIdx - 1), fLNextStop, _
                                                        manLineColor(1), manLineStyle(1), manLineWidth(1))
                            End If

                            ' A one-bar segment at the new level reaches the exit bar. fLCurStop
                            ' is not updated here, so the tail check after the loop fails and
                            ' nothing is drawn twice.
                            oPlot.PlotPriceLine((lIdx - 1), fLNextStop, lIdx, fLNextStop, _
                                                manLineColor(0), manLineStyle(0), manLineWidth(0))
                        End If


                    End If

                Next

                ' Draws the last open segment up to the exit bar when the final comparison found
                ' no change. Take a trade from bar 10 to 13 where GetStop gives 50 on bars 10 and
                ' 11 and 52 on bars 12 and 13. The loop draws 50 from 10 to 12 and a step at 12,
                ' and this call adds 52 from 12 to 13.
                If fLCurStop = fLNextStop Then
                    oPlot.PlotPriceLine(lStartBar, fLNextStop, nExitBar, fLNextStop, _
                            manLineColor(0), manLineStyle(0), manLineWidth(0))
                End If

                bGetNextTrade = oSignals.GetNextTrade(nCount, nEntryBar, nExitBar, nCount, nSignalId, 0, bLong)
            Loop

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sDescription)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sDescription, False)
        End Try

    End Sub

    ''' <summary>
    ''' Inverts GetStop's formula. Given a stop level, it finds the newest complete box at or before
    ''' lEndRec whose bar closed outside it, then stores the offset percentage that would put the
    ''' stop there. For a box from 100 to 110, a long stop of 105 gives 100*(105-100)/10 = 50, and a
    ''' short stop of 108 gives 100*(110-108)/10 = 20. The parameter is left unchanged when the
    ''' arrays cannot cover lEndRec or no such box exists.
    ''' </summary>
    Public Overrides Sub CalculateParam(ByVal fEntryValue As Single, ByRef fStopLevel As Single, oDP As CNSDPBase, oIndicators As CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal lEndRec As Integer, ByVal bLong As Boolean)
        Dim anOldBarArray() As Integer
        Dim sDescription As String = String.Empty

        Try
            Dim fBoxSize As Single
            Dim lIdx As Integer

            ' Rebuilds the shared box arrays for the whole series when the symbol differs
            ' (compared without case) or the arrays do not reach the entry bar. If indDarvas
            ' fails, the parameter is left unchanged.
            If StrComp(msSymbol, oDP.Symbol, CompareMethod.Text) <> 0 _
              Or mafTops.Length - 1 < lEntryRec Then

                If Not indDarvas(oDP, 0, oDP.NumRec, True, True, 3, mafTops, mafBottoms, anOldBarArray, mabCompleteBox) Then Exit Sub

                msSymbol = oDP.Symbol
            End If


            If mafTops.Length - 1 >= lEndRec Then

                For lIdx = lEndRec To 0 Step -1
                    ' Only bars flagged as a complete box count, and only when that bar's close
                    ' lies above the top or below the bottom.
                    If mabCompleteBox(lIdx) Then
                        fBoxSize = mafTops(lIdx) - mafBottoms(lIdx)

                        If bLong = True Then
                            If oDP.Close(lIdx) > mafTops(lIdx) Or oDP.Close(lIdx) < mafBottoms(lIdx) _
                                Then
                                mafParamValue(0) = 100 * (fStopLevel - mafBottoms(lIdx)) / fBoxSize
                                Exit For
                            End If
                        Else
                            If oDP.Close(lIdx) > mafTops(lIdx) Or oDP.Close(lIdx) < mafBottoms(lIdx) _
                                Then
                                mafParamValue(0) = 100 * (mafTops(lIdx) - fStopLevel) / fBoxSize
                                Exit For
                            End If
                        End If
                    End If
                Next lIdx
            Else
                'Leave the parameter as is
                Exit Sub
            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sDescription)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sDescription, False)
        End Try
    End Sub

    ''' <summary>
    ''' Only the offset, parameter 0, is reported as adjustable.
    ''' </summary>
    Default Public Overloads Overrides ReadOnly Property ParamAdjustable(ByVal nParamIndex As Integer) As Boolean
        Get
            Dim sDescription As String = String.Empty

            Try
                ParamAdjustable = nParamIndex = 0

            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sDescription)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sDescription, False)
            End Try
        End Get
    End Property


    ''' <summary>
    ''' Returns the stop for lEntryRec from the newest complete box before that bar whose own close
    ''' lies outside it. A long gets the bottom plus the offset percent of the height, a short the
    ''' top minus it, rounded by RoundLevel with the tick size. With box 100–110 and offset 30, a
    ''' long gets 103 and a short 107.
    ''' </summary>
    Private Function GetStop(oDP As CNSDPBase, ByVal bLong As Boolean, lEntryRec As Integer) As Single

        Dim fBoxSize As Single
        Dim lLastBox As Integer
        Dim anOldBarArray() As Integer

        ' Same rebuild rule as CalculateParam. If indDarvas fails, or the arrays still do not
        ' reach lEntryRec, the function's default of 0 is returned.
        If StrComp(msSymbol, oDP.Symbol, CompareMethod.Text) <> 0 _
Or mafTops.Length - 1 < lEntryRec Then

            If Not indDarvas(oDP, 0, oDP.NumRec, True, True, 3, mafTops, mafBottoms, anOldBarArray, mabCompleteBox) Then Exit Function

            msSymbol = oDP.Symbol
        End If

        If mafTops.Length - 1 >= lEntryRec Then

            ' Starting one bar before lEntryRec means an entry at bar 0 searches nothing and gets
            ' 0.
            For lLastBox = lEntryRec - 1 To 0 Step -1
                fBoxSize = mafTops(lLastBox) - mafBottoms(lLastBox)

                If bLong = True Then
                    If mabCompleteBox(lLastBox) = True Then
                        If oDP.Close(lLastBox) > mafTops(lLastBox) Or oDP.Close(lLastBox) < mafBottoms(lLastBox) _
                        Then
                            GetStop = RoundLevel(mafBottoms(lLastBox) + fBoxSize _
                           * (mafParamValue(0) / 100), oDP.TickSize)
                            Exit For
                        End If
                    End If

                Else
                    If mabCompleteBox(lLastBox) = True Then
                        If oDP.Close(lLastBox) > mafTops(lLastBox) Or oDP.Close(lLastBox) < mafBottoms(lLastBox) _
                        Then
                            GetStop = RoundLevel(mafTops(lLastBox) - fBoxSize _
                            * (mafParamValue(0) / 100), oDP.TickSize)

                            Exit For
                        End If
                    End If
                End If
            Next lLastBox
        Else
            'if there is no stop, use the existing parameter settings, if possible
            Exit Function
        End If

    End Function

End Class
