' Draws the floor-trader pivot levels on intraday charts and supplies them as per-bar filter
' values. For each session it takes the previous session's highest high and lowest low, plus the
' close of the bar just before the session opens, and turns them into a pivot, a bottom/top band
' and four resistance and four support prices. Plot and GetEntryFilterData walk the sessions in
' the same way: FindSessionOpen gives a start bar and FindSessionEnd gives the last bar, while
' mnPrevOpenBar carries the previous session's start into GetRange. The "Show Level" parameter
' picks one level, or 6 for all of them.
Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CFloorPivot
    Inherits CIndicatorBase

    ''' <summary>
    ''' The default "Show Level" of 6 shows all levels. The 11 display-setting names are in the
    ''' order of the colour, style and width indices 0 to 10 that Plot passes for R1–R4, S1–S4,
    ''' pivot, bottom and top.
    ''' </summary>
    Public Sub New()
        InitializeDescription("Floor Pivots", "FLOOR", "The floor trader's pivot, supports and resistances of each session, from the session before.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypePriceBased)
        InitializeParameters(2, New String() {"Show Level", "Last Session Only"}, _
                             New enuParamType() {enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger}, _
                             New Single() {6, 0})
        InitializeDisplaySettings(11, New String() {"Resistance 1", "Resistance 2", "Resistance 3", "Resistance 4", "Support 1", "Support 2", "Support 3", "Support 4", "Pivot", "Bottom Pivot", "Top Pivot"})
    End Sub

    ''' <summary>
    ''' These values are what "Show Level" may hold: positive values are the pivot top and
    ''' resistances, negative values are the pivot bottom and supports, 0 is the centre and 6 means
    ''' every level. ValidParameters accepts the span from -5 to 6.
    ''' </summary>
    Protected Enum enuFloorPivotLevel As Integer
        AllLevels = 6
        CenterPivot = 0
        BottomPivot = -1
        TopPivot = 1
        ResistLevel1 = 2
        ResistLevel2 = 3
        ResistLevel3 = 4
        ResistLevel4 = 5
        SupportLevel1 = -2
        SupportLevel2 = -3
        SupportLevel3 = -4
        SupportLevel4 = -5
    End Enum

    ''' <summary>
    ''' Holds the first bar of the session before the one being processed. A value of -1 means there
    ''' is no earlier session, and GetRange then declines. Plot and GetEntryFilterData must reset it
    ''' before their loops and advance it after each session.
    ''' </summary>
    Protected mnPrevOpenBar As Integer

    ''' <summary>
    ''' Fails when "Show Level" is out of range. It also fails when the caller passes in a non-empty
    ''' sErrorDescription, because the result is only True when that string is empty.
    ''' </summary>
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sMSG As String = String.Empty

        Try

            ' Only the bounds are checked. Any value from -5 to 6 passes, including a fractional
            ' one.
            If mafParamValue(0) < enuFloorPivotLevel.SupportLevel4 Or mafParamValue(0) > enuFloorPivotLevel.AllLevels Then
                sErrorDescription = _
                    "'Show Level' Field must be in:" & vbNewLine & _
                    vbTab & "(0=Center Pivot, -1=Bottom Pivot, 1=Top Pivot" & vbNewLine & _
                    vbTab & " 2=Resist1, 3=Resist2, 4=Resist3, 5=Resist4" & vbNewLine & _
                    vbTab & "-2=Support1, -3=Support2, -4=Support3, -5=Support4)"

                ' Leaving here keeps the function's default result, False, with the message
                ' already set.
                Exit Function
            End If

            ValidParameters = (sErrorDescription Is Nothing) OrElse (sErrorDescription = "")

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMSG)
            ' The handler only runs for exceptions that FilterNativeException accepts, which also
            ' fills sMSG. The error is logged and validation reports failure.
            LogError(exc, Err.Number, Err.Description, (exc.StackTrace & vbNewLine & vbNewLine & _
                        "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMSG), False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Draws one horizontal line per selected level across each session, using the previous
    ''' session's range. Nothing is drawn for the first session found, because it has no earlier
    ''' session to measure.
    ''' </summary>
    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, _
                ByVal oSignals As CVoteLineBase)
        Dim sMSG As String = String.Empty

        Dim nPosClose As Integer
        Dim nPosOpen As Integer
        Dim nPosEnd As Integer

        Dim nLevel As enuFloorPivotLevel

        Dim fHigh As Single
        Dim fLow As Single
        Dim fClose As Single

        Dim fCenter As Single
        Dim fBottom As Single
        Dim fTop As Single
        Dim fRes1 As Single
        Dim fRes2 As Single
        Dim fRes3 As Single
        Dim fRes4 As Single
        Dim fSup1 As Single
        Dim fSup2 As Single
        Dim fSup3 As Single
        Dim fSup4 As Single

        Try
            nLevel = ParameterValue(0)

            ' Non-time-based periods produce no lines at all.
            If (Not oDP.Period.TimeBased) Then
                'Only intraday prices(less than 1 day)
                Exit Sub
            End If

            ' Starting at -1 makes GetRange return False for the first session, which has no
            ' predecessor.
            mnPrevOpenBar = -1

            ' A value of -1 is the integer form of True in Visual Basic. With it, only the last
            ' session is processed: its start comes from the last record, and the previous
            ' session's start comes from the bar just before it.
            If ParameterValue(1) = -1 Then
                nPosOpen = FindLastOpen(oDP, oDP.NumRec)
                mnPrevOpenBar = FindLastOpen(oDP, nPosOpen - 1)
            Else
                ' Otherwise the walk begins at the first session open after record 0. Bars before
                ' it are never plotted.
                nPosOpen = FindSessionOpen(oDP, 0)
            End If

            Do
                nPosEnd = FindSessionEnd(oDP, nPosOpen)
                ' When no range is available, no lines are drawn for this session, but the walk
                ' still moves on.
                If GetRange(oDP, nPosOpen, fHigh, fLow, fClose) Then
                    FloorPivotLevels(fHigh, fLow, fClose, fRes1, fRes2, fRes3, fRes4, fSup1, fSup2, fSup3, fSup4, fCenter, fBottom, fTop)

                    ' CheckFloorLevel lets a line through when "Show Level" equals its level or is
                    ' 6. The line runs from the right side of the open bar to the left side of the
                    ' session's last bar, at one constant price.
                    If CheckFloorLevel(nLevel, enuFloorPivotLevel.ResistLevel1) Then _
                        oPlot.PlotPriceLineEx(nPosOpen, fRes1, enuBarPos.enuBarPosRight, nPosEnd, fRes1, enuBarPos.enuBarPosLeft, _
                                manLineColor(0), LineStyle(0), LineWidth(0))

                    If CheckFloorLevel(nLevel, enuFloorPivotLevel.ResistLevel2) Then _
                        oPlot.PlotPriceLineEx(nPosOpen, fRes2, enuBarPos.enuBarPosRight, nPosEnd, fRes2, enuBarPos.enuBarPosLeft, _
                                manLineColor(1), LineStyle(1), LineWidth(1))

                    If CheckFloorLevel(nLevel, enuFloorPivotLevel.ResistLevel3) Then _
                        oPlot.PlotPriceLineEx(nPosOpen, fRes3, enuBarPos.enuBarPosRight, nPosEnd, fRes3, enuBarPos.enuBarPosLeft, _
                                manLineColor(2), LineStyle(2), LineWidth(2))

                    If CheckFloorLevel(nLevel, enuFloorPivotLevel.ResistLevel4) Then _
                        oPlot.PlotPriceLineEx(nPosOpen, fRes4, enuBarPos.enuBarPosRight, nPosEnd, fRes4, enuBarPos.enuBarPosLeft, _
                                manLineColor(3), LineStyle(3), LineWidth(3))

                    If CheckFloorLevel(nLevel, enuFloorPivotLevel.SupportLevel1) Then _
                        oPlot.PlotPriceLineEx(nPosOpen, fSup1, enuBarPos.enuBarPosRight, nPosEnd, fSup1, enuBarPos.enuBarPosLeft, _
                                manLineColor(4), LineStyle(4), LineWidth(4))

                    If CheckFloorLevel(nLevel, enuFloorPivotLevel.SupportLevel2) Then _
                        oPlot.PlotPriceLineEx(nPosOpen, fSup2, enuBarPos.enuBarPosRight, nPosEnd, fSup2, enuBarPos.enuBarPosLeft, _
                                manLineColor(5), LineStyle(5), LineWidth(5))

                    If CheckFloorLevel(nLevel, enuFloorPivotLevel.SupportLevel3) Then _
                        oPlot.PlotPriceLineEx(nPosOpen, fSup3, enuBarPos.enuBarPosRight, nPosEnd, fSup3, enuBarPos.enuBarPosLeft, _
                                manLineColor(6), LineStyle(6), LineWidth(6))

                    If CheckFloorLevel(nLevel, enuFloorPivotLevel.SupportLevel4) Then _
                        oPlot.PlotPriceLineEx(nPosOpen, fSup4, enuBarPos.enuBarPosRight, nPosEnd, fSup4, enuBarPos.enuBarPosLeft, _
                                manLineColor(7), LineStyle(7), LineWidth(7))

                    If CheckFloorLevel(nLevel, enuFloorPivotLevel.CenterPivot) Then _
                        oPlot.PlotPriceLineEx(nPosOpen, fCenter, enuBarPos.enuBarPosRight, nPosEnd, fCenter, enuBarPos.enuBarPosLeft, _
                                manLineColor(8), LineStyle(8), LineWidth(8))

                    If CheckFloorLevel(nLevel, enuFloorPivotLevel.BottomPivot) Then _
                        oPlot.PlotPriceLineEx(nPosOpen, fBottom, enuBarPos.enuBarPosRight, nPosEnd, fBottom, enuBarPos.enuBarPosLeft, _
                            manLineColor(9), LineStyle(9), LineWidth(9))

                    If CheckFloorLevel(nLevel, enuFloorPivotLevel.TopPivot) Then _
                        oPlot.PlotPriceLineEx(nPosOpen, fTop, enuBarPos.enuBarPosRight, nPosEnd, fTop, enuBarPos.enuBarPosLeft, _
                            manLineColor(10), LineStyle(10), LineWidth(10))
                End If

                ' This order matters: the current open must be saved as the previous open before
                ' nPosOpen moves past the session end. Otherwise the next GetRange would measure
                ' the wrong bars.
                mnPrevOpenBar = nPosOpen
                nPosOpen = nPosEnd + 1

            Loop While (nPosOpen < oDP.NumRec)

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMSG)
            LogError(exc, Err.Number, Err.Description, (exc.StackTrace & vbNewLine & vbNewLine & _
                        "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMSG), False)
        End Try
    End Sub

    ''' <summary>
    ''' Fills both arrays with the chosen level's price on every bar of each session that has a
    ''' prior session. The loop matches Plot but always starts from the first session and ignores
    ''' "Last Session Only". It returns False for non-time-based periods or when a filtered
    ''' exception is logged.
    ''' </summary>
    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, _
            ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, _
            ByRef bSeperateArrays As Boolean) As Boolean

        Dim sMSG As String = String.Empty

        Dim nLevel As enuFloorPivotLevel

        Dim nPosClose As Integer
        Dim nPosOpen As Integer
        Dim nPosEnd As Integer

        Dim fHigh As Single
        Dim fLow As Single
        Dim fClose As Single

        Dim fCenter As Single
        Dim fBottom As Single
        Dim fTop As Single
        Dim fRes1 As Single
        Dim fRes2 As Single
        Dim fRes3 As Single
        Dim fRes4 As Single
        Dim fSup1 As Single
        Dim fSup2 As Single
        Dim fSup3 As Single
        Dim fSup4 As Single

        Dim fVal As Single

        Dim i As Integer
        Dim nBarO As Integer
        Dim nBarC As Integer

        Try
            nLevel = ParameterValue(0)

            If (Not oDP.Period.TimeBased) Then
                'Only intraday prices(less than 1 day)
                Return (False)
            End If

            ' Both arrays are sized to the record count and start at zero. Bars in the first
            ' session, and in any session without a range, stay zero.
            bSeperateArrays = False
            ReDim afLongIndicator(oDP.NumRec - 1)
            ReDim afShortIndicator(oDP.NumRec - 1)

            mnPrevOpenBar = -1
            nPosOpen = FindSessionOpen(oDP, 0)

            Do
                nPosEnd = FindSessionEnd(oDP, nPosOpen)
                If GetRange(oDP, nPosOpen, fHigh, fLow, fClose) Then
                    FloorPivotLevels(fHigh, fLow, fClose, fRes1, fRes2, fRes3, fRes4, fSup1, fSup2, _
                        fSup3, fSup4, fCenter, fBottom, fTop)

                    For i = nPosOpen To nPosEnd
                        ' "Show Level" 6 (all levels) falls to Case Else, so the filter uses the
                        ' centre pivot.
                        Select Case nLevel
                            Case enuFloorPivotLevel.SupportLevel4
                                fVal = fSup4
                            Case enuFloorPivotLevel.SupportLevel3
                                fVal = fSup3
                            Case enuFloorPivotLevel.SupportLevel2
                                fVal = fSup2
                            Case enuFloorPivotLevel.SupportLevel1
                                fVal = fSup1
                            Case enuFloorPivotLevel.BottomPivot
                                fVal = fBottom
                            Case enuFloorPivotLevel.TopPivot
                                fVal = fTop
                            Case enuFloorPivotLevel.CenterPivot
                                fVal = fCenter
                            Case enuFloorPivotLevel.ResistLevel1
                                fVal = fRes1
                            Case enuFloorPivotLevel.ResistLevel2
                                fVal = fRes2
                            Case enuFloorPivotLevel.ResistLevel3
                                fVal = fRes3
                            Case enuFloorPivotLevel.ResistLevel4
                                fVal = fRes4
                            Case Else
                                fVal = fCenter
                        End Select

                        ' The long and short arrays get the same value because bSeperateArrays is
                        ' False.
                        afShortIndicator(i) = fVal
                        afLongIndicator(i) = fVal
                    Next
                End If
                mnPrevOpenBar = nPosOpen
                nPosOpen = nPosEnd + 1
            Loop While nPosOpen < oDP.NumRec

            Return (True)

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMSG)
            LogError(exc, Err.Number, Err.Description, (exc.StackTrace & vbNewLine & vbNewLine & _
                        "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMSG), False)
        End Try
    End Function

    ''' <summary>
    ''' True when every level is selected (6) or when the current level is the one being checked.
    ''' </summary>
    Protected Function CheckFloorLevel(ByVal nCurrLevel As enuFloorPivotLevel, _
                ByVal nCheckLevel As enuFloorPivotLevel) As Boolean
        CheckFloorLevel = (nCurrLevel = enuFloorPivotLevel.AllLevels OrElse nCurrLevel = nCheckLevel)
    End Function

    ''' <summary>
    ''' Returns the index of the first record on or after the next trade date that TradePeriod gives
    ''' for the period holding record nStartRec. It returns 0 when there are no more than one
    ''' record, or when no record reaches that date. FindSessionEnd treats 0 as "no later session".
    ''' </summary>
    Protected Function FindSessionOpen(ByVal oDP As CNSDPBase, ByVal nStartRec As Integer) As Integer
        Dim dt As Date
        Dim dtOpen As Date
        Dim nPos As Integer

        If oDP.NumRec <= 1 Then Return (0)

        ' A negative start is clamped to record 0. A start past the end returns the last record.
        If nStartRec < 0 Then
            nStartRec = 0
        ElseIf nStartRec >= oDP.NumRec Then
            Return (oDP.NumRec - 1)
        End If

        dt = oDP.Date(nStartRec)

        Select Case oDP.Periodicity
            Case enuPeriodicity.enuPeriodMinutes
                ' For minute bars, the date is moved to the close of its trade period before the
                ' next trade date is found.
                dt = oDP.TradePeriod(oDP.Periodicity, oDP.Compression).MakeCloseDate(dt)
            Case enuPeriodicity.enuPeriodMonthly
                ' For monthly data the date becomes the last second of its month. For example, a
                ' bar on the 17th at 10:00 goes to midnight on the 1st, then to the 1st of the
                ' next month, then one second earlier.
                dt = dt.Date
                dt = dt.AddDays(-(dt.Day - 1))
                dt = dt.AddMonths(1)
                dt = dt.AddSeconds(-1)
            Case enuPeriodicity.enuPeriodYearly
                ' This does the same for yearly data: the date goes to the first day of the year,
                ' then one year ahead, minus one second.
                dt = dt.Date
                dt = dt.AddDays(-(dt.DayOfYear - 1))
                dt = dt.AddYears(1)
                dt = dt.AddSeconds(-1)
        End Select

        dtOpen = oDP.TradePeriod(oDP.Periodicity, oDP.Compression).NextTradeDate(dt)

        nPos = oDP.FindRecordByDate(dtOpen)
        ' If the record found is dated before the open, the session starts on the next record. If
        ' that record is already the last one, 0 is returned to show that no later session exists.
        If oDP.Date(nPos) < dtOpen Then
            If nPos = oDP.NumRec - 1 Then
                nPos = 0
            Else
                nPos = nPos + 1
            End If
        End If

        Return (nPos)
    End Function

    ''' <summary>
    ''' Returns the first record at or after the session open that TradePeriod.MakeOpenDate gives
    ''' for record nStartRec. A start of 0 or below returns 0, and a start past the end is clamped
    ''' to the last record. Plot uses it to find the last session and the one before it.
    ''' </summary>
    Protected Function FindLastOpen(ByVal oDP As CNSDPBase, ByVal nStartRec As Integer) As Integer
        Dim dt As Date
        Dim dtOpen As Date
        Dim nPos As Integer

        If oDP.NumRec <= 1 Then Return (0)

        If nStartRec <= 0 Then
            Return (0)
        ElseIf nStartRec >= oDP.NumRec Then
            nStartRec = oDP.NumRec - 1
        End If

        dt = oDP.Date(nStartRec)

        Select Case oDP.Periodicity
            Case enuPeriodicity.enuPeriodMonthly
                ' Monthly and yearly dates are moved back to the first day of their month or year,
                ' keeping the time of day, before the open date is made.
                dt = dt.AddDays(-(dt.Day - 1))
            Case enuPeriodicity.enuPeriodYearly
                dt = dt.AddDays(-(dt.DayOfYear - 1))
        End Select

        dtOpen = oDP.TradePeriod(oDP.Periodicity, oDP.Compression).MakeOpenDate(dt)
        dt = oDP.TradePeriod(oDP.Periodicity, oDP.Compression).PrevTradeDate(dtOpen)

        nPos = oDP.FindRecordByDate(dtOpen)
        ' A negative index, or a record dated before the open, moves the result one record
        ' forward. So -1 becomes 0.
        If nPos < 0 OrElse dtOpen > oDP.Date(nPos) Then
            nPos = nPos + 1
        End If
        Return (nPos)
    End Function

    ''' <summary>
    ''' The session ends one bar before the next session's open. For example, if the next open is
    ''' record 40, the end is 39. When FindSessionOpen returns 0, meaning no later session, the end
    ''' is the last record, and that stops the callers' loops.
    ''' </summary>
    Protected Function FindSessionEnd(ByVal oDP As CNSDPBase, ByVal nStartRec As Integer) As Integer
        Dim nPos As Integer
        nPos = FindSessionOpen(oDP, nStartRec)
        If nPos = 0 Then
            FindSessionEnd = oDP.NumRec - 1
        Else
            FindSessionEnd = nPos - 1
        End If
    End Function

    ''' <summary>
    ''' Measures the previous session: bars from mnPrevOpenBar through the bar just before
    ''' nStartBar. It gives the highest high, the lowest low and that bar's close. It returns False
    ''' when there is no bar before the start, no previous open, or an empty span.
    ''' </summary>
    Protected Function GetRange(ByVal oDP As CNSDPBase, _
                    ByVal nStartBar As Integer, _
                    ByRef fHighestHigh As Single, _
                    ByRef fLowestLow As Single, _
                    ByRef fClose As Single) As Boolean

        Dim sngData() As Single
        Dim sngData2() As Single

        ' From here on nStartBar is the last bar of the previous session, not the current open.
        nStartBar = nStartBar - 1
        If nStartBar < 0 Then Return (False)
        If mnPrevOpenBar < 0 Then Return (False)

        ' The close is taken from the single bar before the session opens, not averaged over the
        ' session.
        fClose = oDP.Close(nStartBar)

        ' The span holds nStartBar - mnPrevOpenBar + 1 bars. For example, mnPrevOpenBar 10 and a
        ' last bar of 19 copy 10 highs and 10 lows. When the previous open equals the current
        ' open, the bound is -1 and the arrays are empty.
        ReDim sngData(nStartBar - mnPrevOpenBar)
        ReDim sngData2(nStartBar - mnPrevOpenBar)
        Array.Copy(oDP.ArrHigh(), mnPrevOpenBar, sngData, 0, sngData.Length)
        Array.Copy(oDP.ArrLow(), mnPrevOpenBar, sngData2, 0, sngData2.Length)

        ' After sorting, the last high is the maximum and the first low is the minimum.
        Array.Sort(sngData)
        Array.Sort(sngData2)

        If sngData Is Nothing OrElse sngData.Length = 0 Then Return (False)
        If sngData2 Is Nothing OrElse sngData2.Length = 0 Then Return (False)

        fHighestHigh = sngData(sngData.Length - 1)
        fLowestLow = sngData2(0)
        Return (True)
    End Function

    ''' <summary>
    ''' Computes every level from high H, low L and close C. For example, H=110, L=90 and C=106 give
    ''' P=102, B=100, T=104, R1=114, S1=94, R2=122, S2=82, R3=134, S3=74, R4=142 and S4=62. Plot and
    ''' GetEntryFilterData both call this overload.
    ''' </summary>
    Protected Sub FloorPivotLevels(ByVal fHigh As Single, _
                ByVal fLow As Single, _
                ByVal fClose As Single, _
                ByRef fR1 As Single, _
                ByRef fR2 As Single, _
                ByRef fR3 As Single, _
                ByRef fR4 As Single, _
                ByRef fS1 As Single, _
                ByRef fS2 As Single, _
                ByRef fS3 As Single, _
                ByRef fS4 As Single, _
                ByRef fP As Single, _
                ByRef fB As Single, _
                ByRef fT As Single)
        Dim f As Single

        fP = (fHigh + fLow + fClose) / 3
        fB = (fHigh + fLow) / 2
        ' T is P mirrored about B, so the band is centred on P with half-width |P−B|.
        fT = fP - fB + fP

        ' The swap keeps B at or below T. For example, H=110, L=90 and C=94 give P=98, B=100 and
        ' T=96, which becomes B=96 and T=100.
        If fB > fT Then
            f = fT
            fT = fB
            fB = f
        End If

        fR1 = 2 * fP - fLow
        fS1 = 2 * fP - fHigh

        ' R2 works out to P + (H − L) and S2 to P − (H − L), one full range either side of the
        ' pivot.
        fR2 = fP - fS1 + fR1
        fS2 = fP - (fR1 - fS1)

        ' R3 is H + 2(P − L) and S3 is L − 2(H − P).
        fR3 = 2 * (fP - fLow) + fHigh
        fS3 = fLow - 2 * (fHigh - fP)

        ' R4 adds R2 − R1 (which equals H − P) to R3. S4 subtracts S1 − S2 (which equals P − L)
        ' from S3.
        fR4 = fR2 - fR1 + fR3
        fS4 = fS3 - (fS1 - fS2)
    End Sub

    ''' <summary>
    ''' Uses the same formulas but only hands back R1–R3 and S1–S3. The pivot, band and fourth
    ''' levels stay in locals.
    ''' </summary>
    Protected Sub FloorPivotLevels(ByVal fHigh As Single, _
                ByVal fLow As Single, _
                ByVal fClose As Single, _
                ByRef fR1 As Single, _
                ByRef fR2 As Single, _
                ByRef fR3 As Single, _
                ByRef fS1 As Single, _
                ByRef fS2 As Single, _
                ByRef fS3 As Single)
        Dim fP As Single
        Dim fB As Single
        Dim fT As Single
        Dim f As Single

        fP = (fHigh + fLow + fClose) / 3
        fB = (fHigh + fLow) / 2
        fT = fP - fB + fP

        If fB > fT Then
            f = fT
            fT = fB
            fB = f
        End If

        fR1 = 2 * fP - fLow
        fS1 = 2 * fP - fHigh

        fR2 = fP - fS1 + fR1
        fS2 = fP - (fR1 - fS1)

        fR3 = 2 * (fP - fLow) + fHigh
        fS3 = fLow - 2 * (fHigh - fP)

        f = fR2 - fR1 + fR3
        f = fS3 - (fS1 - fS2)
    End Sub

    ''' <summary>
    ''' Hands back R1–R4 and S1–S4 with the same formulas as the 14-argument overload, but without
    ''' the pivot or band.
    ''' </summary>
    Protected Sub FloorPivotLevels(ByVal fHigh As Single, _
                ByVal fLow As Single, _
                ByVal fClose As Single, _
                ByRef fR1 As Single, _
                ByRef fR2 As Single, _
                ByRef fR3 As Single, _
                ByRef fR4 As Single, _
                ByRef fS1 As Single, _
                ByRef fS2 As Single, _
                ByRef fS3 As Single, _
                ByRef fS4 As Single)
        Dim fP As Single
        Dim fB As Single
        Dim fT As Single
        Dim f As Single

        fP = (fHigh + fLow + fClose) / 3
        fB = (fHigh + fLow) / 2
        fT = fP - fB + fP

        If fB > fT Then
            f = fT
            fT = fB
            fB = f
        End If

        fR1 = 2 * fP - fLow
        fS1 = 2 * fP - fHigh

        fR2 = fP - fS1 + fR1
        fS2 = fP - (fR1 - fS1)

        fR3 = 2 * (fP - fLow) + fHigh
        fS3 = fLow - 2 * (fHigh - fP)

        fR4 = fR2 - fR1 + fR3
        fS4 = fS3 - (fS1 - fS2)
    End Sub

    ''' <summary>
    ''' Hands back R1, R2, S1, S2 and the pivot, bottom and top. The third and fourth levels are
    ''' computed only into the locals and are not returned.
    ''' </summary>
    Protected Sub FloorPivotLevels(ByVal fHigh As Single, _
                ByVal fLow As Single, _
                ByVal fClose As Single, _
                ByRef fR1 As Single, _
                ByRef fR2 As Single, _
                ByRef fS1 As Single, _
                ByRef fS2 As Single, _
                ByRef fP As Single, _
                ByRef fB As Single, _
                ByRef fT As Single)
        Dim f2P_Minus_Low As Single
        Dim f2P_Minus_High As Single
        Dim f2P_Minus_High_Lower As Single
        Dim f2P_Minus_Low_Higher As Single
        Dim f As Single

        fP = (fHigh + fLow + fClose) / 3
        fB = (fHigh + fLow) / 2
        fT = fP - fB + fP

        If fB > fT Then
            f = fT
            fT = fB
            fB = f
        End If

        fR1 = 2 * fP - fLow
        fS1 = 2 * fP - fHigh

        fR2 = fP - fS1 + fR1
        fS2 = fP - (fR1 - fS1)

        f2P_Minus_Low = 2 * (fP - fLow) + fHigh
        f2P_Minus_Low_Higher = fLow - 2 * (fHigh - fP)

        f2P_Minus_High = fR2 - fR1 + f2P_Minus_Low
        f2P_Minus_High_Lower = f2P_Minus_Low_Higher - (fS1 - fS2)
    End Sub


End Class
