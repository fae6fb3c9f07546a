' Computes and draws a Guppy countback line indicator for a price chart. bPivotBars builds two
' countback series with CalculateCountback, one from highs and one from lows. It then walks the
' bars from bar 21, feeding each close into CDevPivots.bCalculateGuppyPivots, which reverses the
' trend when the close crosses the tracked level; for each bar it records that level, the trend
' direction and the bar the level came from. Plot groups consecutive bars of one direction into
' lines through PlotPolyLine and draws them as steps, while GetEntryFilterData passes the same
' per-bar level to the entry filter; both recompute the whole series on every call.
Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CGuppyCBL
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("Guppy CBL", "GuppyCBL", "Guppy countback line: the level a close must break to reverse the trend, found by counting back over the highs (falling) or lows (rising).")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypePriceBased)
        ' Parameter 0 is the countback depth, meaning how many successively higher highs or lower
        ' lows are counted back to find the level; the default is 3.
        InitializeParameters(0, "Count", enuParamType.enuParamTypeInteger, 3)
        InitializeParameterDisplaySettings(0, 0, 4)
        ' Display index 0 colors rising-trend segments and index 1 falling-trend segments; Plot
        ' picks between them from the per-bar direction.
        InitializeDisplaySettings(2, New String() {"Rising CBL", "Falling CBL"}, New Color() {Color.Green, Color.Red})
    End Sub

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sProcName As String = String.Empty

        Try
            With Me
                ' A Count of 0 passes this check, but CalculateCountback rejects fewer than 1
                ' period, so bPivotBars then returns False and nothing is plotted or returned.
                If .ParameterValue(0) < 0 OrElse _
                    .ParameterValue(0) > 4 Then
                    sErrorDescription = "The Count parameter must be between 0 and 4."
                    ValidParameters = False
                    Exit Function
                End If

                ValidParameters = True
            End With

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sProcName)
            Call modOTError.LogError(ex, _
                        Err.Number, Err.Description, _
                        ex.StackTrace & vbCrLf & vbCrLf & _
                        "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
        End Try
    End Function

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, _
                              ByVal oIndicators As CIndicatorLibBase, _
                              ByVal oPlot As CSystemPlotExBase, _
                              ByVal oSignals As CVoteLineBase)

        Dim sProcName As String = String.Empty

        Dim nStartRec As Integer
        Dim nEndRec As Integer

        Dim afPivots() As Single
        Dim anPivotRec() As Integer
        Dim anPivotDir() As Integer
        Dim anPivotStartRec() As Integer

        Dim fStart As Single
        Dim fEnd As Single
        Dim nEndRecCB As Integer
        Dim nPivotDir As Integer

        Dim afX()() As Single
        Dim afXAnchor()() As Single
        Dim afY()() As Single
        Dim anNumPoints() As Integer
        Dim anStyle() As Short
        Dim nNumLines As Integer
        Dim i As Integer
        Dim k As Integer
        Dim nPivot As Integer

        Try
            With Me

                '  Get the pivot bars over the entire chart
                If Not bPivotBars(oDP, oIndicators, anPivotStartRec, afPivots, anPivotRec, anPivotDir) Then Exit Sub

                ' nPivotDir is the direction of the current run and nStartRec its first bar; bars
                ' before bar 21 have direction 0, which is why they are never part of a run.
                nPivotDir = 0
                ' Example: directions 1 on bars 21 to 30 and -1 on bars 31 to 40. Bar 21 only
                ' opens a run at 22, bar 31 closes the rising run 22 to 31, and the last bar
                ' closes the falling run 32 to 40.
                For i = 0 To oDP.NumRec - 1

                    'Up to down
                    If nPivotDir = 1 And anPivotDir(i) = -1 Then

                        ' plot line if pivot found
                        Call PlotPolyLine(nStartRec, i, _
                            afPivots, anPivotRec, 0, _
                            afX, afXAnchor, afY, anNumPoints, anStyle, nNumLines)
                        ' The reversal bar is included in the run it ends, and on that bar
                        ' afPivots holds the level that was broken, so the line finishes at the
                        ' crossed level.
                        nStartRec = i + 1
                        nPivotDir = -1

                        'Down to up 
                    ElseIf nPivotDir = -1 And anPivotDir(i) = 1 Then

                        ' plot line if pivot found
                        Call PlotPolyLine(nStartRec, i, _
                            afPivots, anPivotRec, 1, _
                            afX, afXAnchor, afY, anNumPoints, anStyle, nNumLines)
                        nStartRec = i + 1
                        nPivotDir = 1
                    ElseIf nPivotDir <> anPivotDir(i) Then
                        ' A change from direction 0 does not plot anything; it only opens a new
                        ' run on the following bar.
                        nStartRec = i + 1
                        nPivotDir = anPivotDir(i)
                    Else
                        ' The final run has no reversal to close it, so it is flushed on the last
                        ' bar. A run of one bar is dropped by PlotPolyLine.
                        If i = oDP.NumRec - 1 Then
                            Call PlotPolyLine(nStartRec, i, _
                                afPivots, anPivotRec, _
                                IIf(nPivotDir = 1, 0, 1), _
                                afX, afXAnchor, afY, anNumPoints, anStyle, nNumLines)
                        End If
                    End If
                Next   'i
                ' Nothing is stored when no run has at least two bars, which leaves the arrays
                ' unallocated.
                If afX Is Nothing Then Exit Sub

                For k = 0 To afX.Length - 1
                    ' The outer arrays grow in blocks of 8, so slots past the last stored line are
                    ' still Nothing and are skipped here.
                    If Not afX(k) Is Nothing Then
                        fStart = afY(k)(0)
                        ' nEndRec tracks the bar where the level last changed, and fStart tracks
                        ' the level in force from that bar.
                        nEndRec = afX(k)(0)
                        For i = 1 To afX(k).Length - 1
                            fEnd = afY(k)(i)
                            nEndRecCB = afX(k)(i)
                            nPivot = afXAnchor(k)(i)
                            ' Bars where the level is unchanged are merged into one horizontal
                            ' segment, so drawing happens only at steps.
                            If fEnd <> fStart Then
                                ' The color comes from the direction at the last step bar rather
                                ' than the current one, so the reversal bar at the end of a rising
                                ' run is still drawn in the rising color.
                                If anPivotDir(nEndRec) = 1 Then
                                    oPlot.PlotPriceLine(nEndRec, fStart, nEndRecCB, fStart, .manLineColor(0), .manLineStyle(0), .manLineWidth(0))
                                    oPlot.PlotPriceLine(nEndRecCB, fStart, nEndRecCB, fEnd, .manLineColor(0), .manLineStyle(0), .manLineWidth(0))
                                    ' The dotted segment runs from the bar the new countback level
                                    ' was taken from (set in bPivotBars) to the step bar, which
                                    ' shows where the level originates.
                                    oPlot.PlotPriceLine(nPivot, fEnd, nEndRecCB, fEnd, .manLineColor(0), enuLineStyle.enuLineStyleDot, .manLineWidth(0))
                                ElseIf anPivotDir(nEndRec) = -1 Then
                                    oPlot.PlotPriceLine(nEndRec, fStart, nEndRecCB, fStart, .manLineColor(1), .manLineStyle(1), .manLineWidth(1))
                                    oPlot.PlotPriceLine(nEndRecCB, fStart, nEndRecCB, fEnd, .manLineColor(1), .manLineStyle(1), .manLineWidth(1))
                                    oPlot.PlotPriceLine(nPivot, fEnd, nEndRecCB, fEnd, .manLineColor(1), enuLineStyle.enuLineStyleDot, .manLineWidth(1))
                                End If
                                fStart = fEnd
                                nEndRec = nEndRecCB
                            End If
                        Next i
                        ' This closes the line with a horizontal segment from the last step to the
                        ' last point of the run.
                        If anPivotDir(nEndRec) = 1 Then
                            oPlot.PlotPriceLine(nEndRec, fStart, nEndRecCB, fStart, .manLineColor(0), .manLineStyle(0), .manLineWidth(0))
                        ElseIf anPivotDir(nEndRec) = -1 Then
                            oPlot.PlotPriceLine(nEndRec, fStart, nEndRecCB, fStart, .manLineColor(1), .manLineStyle(1), .manLineWidth(1))
                        End If
                    End If
                Next k
            End With

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sProcName)
            Call modOTError.LogError(ex, _
                          Err.Number, Err.Description, _
                          ex.StackTrace & vbCrLf & vbCrLf & _
                          "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                          sProcName, False)
        End Try

    End Sub

    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, _
                     ByVal oIndicators As CIndicatorLibBase, _
                     ByRef afLongIndicator() As Single, _
                     ByRef afShortIndicator() As Single, _
                     ByRef bSeperateArrays As Boolean) As Boolean

        Dim sProcName As String = String.Empty

        Dim anHIPivotRec() As Integer
        Dim anPivotStartRec() As Integer
        Dim anPivotDir() As Integer

        Try
            With Me

                ' These sizes are replaced inside bPivotBars, which allocates all of its output
                ' arrays again.
                ReDim anPivotDir(0 To oDP.NumRec - 1)
                ReDim anHIPivotRec(0 To oDP.NumRec - 1)

                If Not bPivotBars(oDP, oIndicators, anPivotStartRec, afLongIndicator, anHIPivotRec, anPivotDir) Then Exit Function

                bSeperateArrays = False
                ' One level serves both sides. Array assignment copies the reference, so both
                ' outputs are the same array object.
                afShortIndicator = afLongIndicator
                GetEntryFilterData = True

            End With

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sProcName)
            Call modOTError.LogError(ex, _
                        Err.Number, Err.Description, _
                        ex.StackTrace & vbCrLf & vbCrLf & _
                        "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
        End Try
    End Function

    Private Function bPivotBars(ByRef oDP As CNSDPBase, _
                            ByVal oIndicators As CIndicatorLibBase, _
                            ByRef anStartRec() As Integer, _
                            ByRef afIndicator() As Single, _
                            ByRef anPivotRec() As Integer, _
                            ByRef anPivotDir() As Integer) As Boolean

        ' The pivot arrays below are declared with upper bound 3, so they hold 4 entries, indices
        ' 0 to 3.
        Const PIVOT_LEVELS As Integer = 3
        Dim anHiPivot(PIVOT_LEVELS) As Integer, nHiPivotType As Integer
        Dim anLoPivot(PIVOT_LEVELS) As Integer
        ' One entry per bar is kept, and each receives the countback level computed at that bar.
        Dim afCBL((oDP.NumRec) - 1) As Single, afCBH((oDP.NumRec) - 1) As Single
        Dim afHiPivot(PIVOT_LEVELS) As Single, fNewPivot As Single, nNewPivotBar As Integer
        Dim afLoPivot(PIVOT_LEVELS) As Single
        Dim bSignalOK As Boolean
        Dim fTarget1 As Single, fTarget2 As Single
        Dim fMeasure As Single
        Dim nPivotType As Single
        Dim nCBBar As Integer
        Dim nLevels As Integer
        Dim i As Integer

        With Me

            ' The pivot walk starts at bar 21. Charts with 21 bars or fewer return False without
            ' allocating the outputs.
            Dim nFirstBar As Integer = 21
            If nFirstBar >= oDP.NumRec Then
                Exit Function
            End If

            If .ParameterValue(0) < 0 Then
                Exit Function
            End If

            ' Allocate memory
            ReDim afIndicator(0 To oDP.NumRec - 1)
            ReDim anPivotRec(0 To oDP.NumRec - 1)
            ReDim anPivotDir(0 To oDP.NumRec - 1)
            ReDim anStartRec(0 To oDP.NumRec - 1)

            Dim afHigh() As Single = oDP.ArrHigh
            Dim afLow() As Single = oDP.ArrLow
            Dim afClose() As Single = oDP.ArrClose
            'low countback
            If Not CalculateCountback(0, oDP.NumRec, oDP.ArrHigh, CInt(MyBase.ParameterValue(0)), True, afCBL) Then
                Exit Function
            End If

            ' The mirror case counts back successively lower lows, giving the line that a rising
            ' trend must hold.
            If Not CalculateCountback(0, oDP.NumRec, oDP.ArrLow, CInt(MyBase.ParameterValue(0)), False, afCBH) Then
                Exit Function
            End If
            ' nLevels picks which stored pivot the start-bar output reads. It is Count minus 1,
            ' clamped to the 0 to 3 range that the 4-entry pivot arrays allow.
            nLevels = CInt(MyBase.ParameterValue(0)) - 1

            If nLevels > 3 Then
                nLevels = 3
            End If
            If nLevels < 0 Then
                nLevels = 0
            End If

            ' This call receives the pivot direction, the candidate pivot, the pivot arrays and
            ' nFirstBar before the forward walk begins.
            Call oIndicators.indInitializeWTPivots(afHigh, afLow, afClose, _
                nHiPivotType, fNewPivot, nNewPivotBar, _
                anHiPivot, afHiPivot, anLoPivot, _
                afLoPivot, bSignalOK, PIVOT_LEVELS, nFirstBar)

            ' Calculate Pivots
            For i = nFirstBar To oDP.NumRec - 1
                ' These values save the previous bar's level and direction so that a reversal on
                ' this bar can be detected after the call.
                fTarget1 = fTarget2
                nPivotType = nHiPivotType

                ' The close is the measure that is compared with the level. The countback arrays
                ' are passed crosswise: the lows series fills the routine's rising-trend slot and
                ' the highs series fills its falling-trend slot.
                fMeasure = CDevPivots.bCalculateGuppyPivots(afHigh(i), afLow(i), afClose(i), _
                        afClose, i, nHiPivotType, fNewPivot, nNewPivotBar, _
                        anHiPivot, afHiPivot, anLoPivot, _
                        afLoPivot, bSignalOK, fTarget2, afCBH, afCBL)

                afIndicator(i) = fTarget2
                anPivotRec(i) = i
                ' On a reversal, fTarget2 already holds the new trend's countback, so the bar
                ' shows the level that was just broken, which is the previous bar's target.
                If nPivotType <> nHiPivotType Then
                    afIndicator(i) = fTarget1
                End If

                ' This scans back for the bar whose low (rising) or high (falling) equals the
                ' current level; that bar becomes the anchor of the dotted segment. If no bar
                ' matches, the anchor stays at the current bar.
                For nCBBar = i To 0 Step -1
                    If IIf(nHiPivotType > 0, afLow(nCBBar) = fTarget2, afHigh(nCBBar) = fTarget2) Then
                        anPivotRec(i) = nCBBar
                        Exit For
                    End If
                Next nCBBar
                anPivotDir(i) = nHiPivotType
                anStartRec(i) = IIf(nHiPivotType > 0, anHiPivot(nLevels), anLoPivot(nLevels))
            Next i
            bPivotBars = True
        End With
    End Function

    ''' <summary>
    ''' Appends one line covering bars nStartRec to nEndRec inclusive, with each point's bar, anchor
    ''' bar and value. nNumLines counts the lines stored so far and is advanced for the caller.
    ''' </summary>
    Public Sub PlotPolyLine(ByVal nStartRec As Integer, _
                  ByVal nEndRec As Integer, _
                  ByVal afValues() As Single, _
                 ByVal anPivotRec() As Integer, _
                  ByVal nStyleIndex As Short, _
                  ByRef afX()() As Single, _
                  ByRef afXAnchor()() As Single, _
                  ByRef afY()() As Single, _
                  ByRef anNumPoints() As Integer, _
                  ByRef anStyleIndex() As Short, _
                  ByRef nNumLines As Integer)

        Dim sProcName As String = String.Empty

        Try
            Dim i As Integer
            Dim nArraySize As Integer
            Dim nNumPoints As Integer

            nNumPoints = nEndRec - nStartRec + 1

            ' Insanity check
            If nNumPoints <= 1 Then Exit Sub

            ' Up the array sizes if necessary
            If nNumLines = 0 Then
                ' When no line is stored yet, the arrays are treated as empty, whatever their
                ' current length.
                nArraySize = 0
            Else
                nArraySize = anNumPoints.Length
            End If

            ' Capacity grows in steps of 8 lines, and Preserve keeps the lines already stored.
            If nNumLines + 1 > nArraySize Then
                nArraySize = nArraySize + 8
                ReDim Preserve afX(0 To nArraySize - 1)
                ReDim Preserve afXAnchor(0 To nArraySize - 1)
                ReDim Preserve afY(0 To nArraySize - 1)
                ReDim Preserve anNumPoints(0 To nArraySize - 1)
                ReDim Preserve anStyleIndex(0 To nArraySize - 1)
            End If

            ' Parse the array of pivots for each bar in the range, and plot line
            ' for every pivot found.
            ReDim Preserve afX(nNumLines)(0 To nNumPoints - 1)
            ' Each line gets its own inner arrays sized to its run, so the lines can have
            ' different lengths.
            ReDim Preserve afXAnchor(nNumLines)(0 To nNumPoints - 1)
            ReDim Preserve afY(nNumLines)(0 To nNumPoints - 1)
            For i = 0 To nNumPoints - 1
                afX(nNumLines)(i) = nStartRec + i
                ' The anchor of each point is the bar the point's countback level was found on, as
                ' recorded by bPivotBars.
                afXAnchor(nNumLines)(i) = anPivotRec(nStartRec + i)
                afY(nNumLines)(i) = afValues(nStartRec + i)
            Next i
            anNumPoints(nNumLines) = nNumPoints
            anStyleIndex(nNumLines) = nStyleIndex
            nNumLines = nNumLines + 1

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sProcName)
            Call modOTError.LogError(ex, _
                        Err.Number, Err.Description, _
                        ex.StackTrace & vbCrLf & vbCrLf & _
                        "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
        End Try
    End Sub

    ''' <summary>
    ''' Produces, for each bar, the countback level over values. It keeps a list whose front is the
    ''' current bar, where each later entry is an earlier bar beyond the previous entry (higher for
    ''' bHigh, lower otherwise). The entry at position Count minus 1, or the last entry if the list
    ''' is shorter, is the level.
    ''' </summary>
    Friend Shared Function CalculateCountback(ByVal nStartRec As Integer, _
                  ByVal nNumRec As Integer, _
                  ByVal afValues() As Single, _
                  ByVal nPeriods As Integer, _
                  ByVal bHigh As Boolean, _
                  ByRef afGuppyCBL() As Single) As Boolean

        Dim afCountback() As Single
        Dim anCountbackRec() As Integer
        Dim nEndRec As Integer = nStartRec + nNumRec - 1
        Dim nDest As Integer
        Dim nPos As Integer
        Dim nIndex As Integer
        Dim nBar As Integer
        Dim nNumCB As Integer
        Dim nCB As Integer
        Dim nNewNumCB As Integer
        Dim nRec As Integer

        If nStartRec < 0 Then Return False
        If nPeriods < 1 Then Return False
        If afValues Is Nothing OrElse afValues.Length = 0 Then Return False

        ' The list starts with room for 2 × nPeriods + 1 entries and is enlarged further down if
        ' pushes outgrow it.
        ReDim afCountback(2 * nPeriods)
        ReDim anCountbackRec(2 * nPeriods)

        ' Collect the initial countback values looking back from the start bar
        afCountback(0) = afValues(nStartRec)
        nIndex = 1
        nNumCB = 1
        For nRec = 0 To nStartRec
            ' When scanning back from the start bar, a value is added only if it goes beyond the
            ' last entry collected. With nStartRec 0 the only value seen is the start value
            ' itself, so the list holds one entry.
            If IIf(bHigh, afValues(nStartRec - nRec) > afCountback(nIndex - 1), afValues(nStartRec - nRec) < afCountback(nIndex - 1)) Then
                afCountback(nIndex) = afValues(nStartRec - nRec)
                anCountbackRec(nIndex) = nStartRec - nRec
                nNumCB = nNumCB + 1
                nIndex = nIndex + 1
                If nIndex = nPeriods OrElse nIndex > 2 * nPeriods Then Exit For
            End If
        Next nRec

        ' When fewer than nPeriods entries exist, the furthest one found is used as the level.
        nCB = Math.Min(nNumCB, nPeriods)
        If nCB > 0 Then afGuppyCBL(nStartRec) = afCountback(nCB - 1)

        For nRec = nStartRec + 1 To nEndRec
            ' A new extreme on the near side of the front entry (lower for bHigh) keeps the whole
            ' list valid, so the value is pushed in front and nothing is dropped.
            If IIf(bHigh, afValues(nRec) < afCountback(0), afValues(nRec) > afCountback(0)) Then
                ' New extreme: push it in front of the list
                nNumCB = nNumCB + 1
                ' Growth adds 11 spare slots beyond the new count, so repeated pushes do not
                ' resize on every bar.
                If nNumCB > afCountback.Length Then
                    ReDim Preserve afCountback(nNumCB + 10)
                    ReDim Preserve anCountbackRec(nNumCB + 10)
                End If
                For nPos = 1 To nNumCB - 1
                    afCountback(nNumCB - nPos) = afCountback(nNumCB - nPos - 1)
                    anCountbackRec(nNumCB - nPos) = anCountbackRec(nNumCB - nPos - 1)
                Next nPos
                afCountback(0) = afValues(nRec)
                anCountbackRec(0) = nRec
            Else
                ' Find the first countback value beyond the current bar
                For nPos = 1 To nNumCB - 1
                    ' Entries that the current value reaches or passes are no longer beyond it.
                    ' The search stops at the first entry still beyond it, and if none is, nPos
                    ' ends at nNumCB.
                    If IIf(bHigh, afValues(nRec) < afCountback(nPos), afValues(nRec) > afCountback(nPos)) Then Exit For
                Next nPos
                afCountback(0) = afValues(nRec)
                anCountbackRec(0) = nRec
                nNewNumCB = 1
                ' The surviving entries, from nPos onward, move up directly behind the new front.
                For nDest = 1 To nNumCB - nPos
                    afCountback(nDest) = afCountback(nPos + nDest - 1)
                    anCountbackRec(nDest) = anCountbackRec(nPos + nDest - 1)
                    nNewNumCB = nNewNumCB + 1
                Next nDest
                ' Refill the remaining countback values from earlier bars
                For nDest = nNumCB - nPos + 1 To nPeriods - 1
                    ' Each missing entry is found by scanning back from the bar of the previous
                    ' entry for the first value beyond it, so the list again holds up to nPeriods
                    ' entries.
                    For nBar = anCountbackRec(nDest - 1) - 1 To 0 Step -1
                        If IIf(bHigh, afValues(nBar) > afCountback(nDest - 1), afValues(nBar) < afCountback(nDest - 1)) Then
                            afCountback(nDest) = afValues(nBar)
                            anCountbackRec(nDest) = nBar
                            nNewNumCB = nNewNumCB + 1
                            Exit For
                        End If
                    Next nBar
                    ' If no earlier bar goes beyond the last entry, the list stays shorter than
                    ' nPeriods.
                    If nBar < 0 Then Exit For
                Next nDest
                nNumCB = nNewNumCB
            End If

            ' The level is read from the rebuilt list. In the 10, 12, 11, 9 example, bar 1's high
            ' of 12 clears the list down to 12 alone, and both following lower highs are pushed in
            ' front of it.
            nCB = Math.Min(nPeriods, nNumCB)
            If nCB > 0 Then afGuppyCBL(nRec) = afCountback(nCB - 1)
        Next nRec

        Return True
    End Function

End Class
