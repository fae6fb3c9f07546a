Imports System.Math
Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CFloorPivotDaily
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("Floor Pivots Daily", "FLOORD", "The floor trader's pivot, supports and resistances of each day, from the day before.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypePriceBased)
        InitializeParameters(2, New String() {"Show Level", "Last Day Only"}, _
                             New enuParamType() {enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger}, _
                             New Single() {6, 0})
        InitializeDisplaySettings(11, New String() {"Resistance 1", "Resistance 2", "Resistance 3", "Resistance 4", "Support 1", "Support 2", "Support 3", "Support 4", "Pivot", "Bottom Pivot", "Top Pivot"})
    End Sub

    ''' <summary>
    ''' Negative values are the bottom pivot and supports, positive ones the top pivot and
    ''' resistances. This lets ValidParameters range-check the raw parameter, and 6 selects
    ''' every level.
    ''' </summary>
    Protected Enum enuFloorPivotLevel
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

    Protected mnPrevOpenBar As Integer 'we should override this becuz inherited classes are doing it in their methods

    Private mnPrevOpenBarDaily As Integer

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sCurrentLocation As String = String.Empty
        Try
            ' The allowed range is -5 (SupportLevel4) to 6 (AllLevels). Exit Function leaves
            ' the result False.
            If mafParamValue(0) < enuFloorPivotLevel.SupportLevel4 Or mafParamValue(0) > enuFloorPivotLevel.AllLevels Then
                sErrorDescription = "'Show Level' Field must be in:" & vbCrLf & vbTab _
                & "(0=Center Pivot, -1=Bottom Pivot, 1=Top Pivot" & vbCrLf & vbTab _
                & " 2=Resist1, 3=Resist2, 4=Resist3, 5=Resist4" & vbCrLf & vbTab _
                & "-2=Support1, -3=Support2, -4=Support3, -5=Support4)"
                Exit Function
            End If
            ' A description already set on entry also makes validation fail.
            If sErrorDescription Is Nothing OrElse sErrorDescription = "" Then
                Return True
            End If
            Return False
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentLocation)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentLocation, False)
        End Try
    End Function

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)
        Dim sCurrentLocation As String = String.Empty
        Try
            ' ValidParameters limits this to -5 to 6. -5 to 5 picks one line and 6 draws all
            ' eleven.
            Dim nShowLevel As enuFloorPivotLevel = CInt(Me.ParameterValue(0))
            ' Periods are found by bar dates, so empty data and periods not based on time draw
            ' nothing.
            If oDP.NumRec = 0 Then
                Exit Sub
            ElseIf Not oDP.Period.TimeBased Then
                Exit Sub
            End If

            Dim i As Integer
            Dim fPivHigh As Single
            Dim fPivLow As Single
            Dim fPivClose As Single

            Dim nOpenBar As Integer
            Dim nActOpen As Integer

            Dim nEndBar As Integer

            Dim fR4 As Single
            Dim fR3 As Single
            Dim fR2 As Single
            Dim fR1 As Single
            Dim fS1 As Single
            Dim fS2 As Single
            Dim fS3 As Single
            Dim fS4 As Single
            Dim fP As Single
            Dim fB As Single
            Dim fT As Single

            mnPrevOpenBarDaily = -1

            'starting first session
            If Me.ParameterValue(1) = -1 Then
                'use previous BAR open and prev previous open bar
                nActOpen = FindLastOpenDaily(oDP, oDP.NumRec)
                ' With -1, drawing starts at the open of the period holding the final bar, so
                ' only that period is drawn. Otherwise it starts at the first period after the
                ' one holding bar 0, and that first period gets no lines.
                mnPrevOpenBar = FindLastOpenDaily(oDP, nActOpen - 1)
            Else
                'use this current open bar
                nActOpen = FindSessionOpenDaily(oDP, 0)
            End If

            'for each open bar, close this open and start with the next open
            Do
                ' nEndBar ends the chart period (session, month or year) that opens at
                ' nActOpen; every line spans these two bars.
                nEndBar = FindSessionEndDaily(oDP, nActOpen)

                'get the range between open/close
                If GetRangeDaily(oDP, nActOpen, fPivHigh, fPivLow, fPivClose) Then
                    'calculate the levels
                    FloorPivotLevels(fPivHigh, fPivLow, fPivClose, fR1, fR2, fR3, fR4, _
                        fS1, fS2, fS3, fS4, fP, fB, fT)

                    'plot the levels
                    If CheckFloorLevel(nShowLevel, enuFloorPivotLevel.ResistLevel1) Then
                        ' Line slots: 0 to 3 are R1 to R4, 4 to 7 are S1 to S4, 8 is the
                        ' centre, 9 the bottom and 10 the top pivot.
                        oPlot.PlotPriceLineEx(nActOpen, fR1, enuBarPos.enuBarPosLeft, nEndBar, fR1, enuBarPos.enuBarPosRight, _
                        manLineColor(0), Me.LineStyle(0), Me.LineWidth(0))
                    End If
                    If CheckFloorLevel(nShowLevel, enuFloorPivotLevel.ResistLevel2) Then
                        oPlot.PlotPriceLineEx(nActOpen, fR2, enuBarPos.enuBarPosLeft, nEndBar, fR2, enuBarPos.enuBarPosRight, _
                        manLineColor(1), Me.LineStyle(1), Me.LineWidth(1))
                    End If
                    If CheckFloorLevel(nShowLevel, enuFloorPivotLevel.ResistLevel3) Then
                        oPlot.PlotPriceLineEx(nActOpen, fR3, enuBarPos.enuBarPosLeft, nEndBar, fR3, enuBarPos.enuBarPosRight, _
                        manLineColor(2), Me.LineStyle(2), Me.LineWidth(2))
                    End If
                    If CheckFloorLevel(nShowLevel, enuFloorPivotLevel.ResistLevel4) Then
                        oPlot.PlotPriceLineEx(nActOpen, fR4, enuBarPos.enuBarPosLeft, nEndBar, fR4, enuBarPos.enuBarPosRight, _
                        manLineColor(3), Me.LineStyle(3), Me.LineWidth(3))
                    End If
                    If CheckFloorLevel(nShowLevel, enuFloorPivotLevel.SupportLevel1) Then
                        oPlot.PlotPriceLineEx(nActOpen, fS1, enuBarPos.enuBarPosLeft, nEndBar, fS1, enuBarPos.enuBarPosRight, _
                        manLineColor(4), Me.LineStyle(4), Me.LineWidth(4))
                    End If
                    If CheckFloorLevel(nShowLevel, enuFloorPivotLevel.SupportLevel2) Then
                        oPlot.PlotPriceLineEx(nActOpen, fS2, enuBarPos.enuBarPosLeft, nEndBar, fS2, enuBarPos.enuBarPosRight, _
                        manLineColor(5), Me.LineStyle(5), Me.LineWidth(5))
                    End If
                    If CheckFloorLevel(nShowLevel, enuFloorPivotLevel.SupportLevel3) Then
                        oPlot.PlotPriceLineEx(nActOpen, fS3, enuBarPos.enuBarPosLeft, nEndBar, fS3, enuBarPos.enuBarPosRight, _
                        manLineColor(6), Me.LineStyle(6), Me.LineWidth(6))
                    End If
                    If CheckFloorLevel(nShowLevel, enuFloorPivotLevel.SupportLevel4) Then
                        oPlot.PlotPriceLineEx(nActOpen, fS4, enuBarPos.enuBarPosLeft, nEndBar, fS4, enuBarPos.enuBarPosRight, _
                        manLineColor(7), Me.LineStyle(7), Me.LineWidth(7))
                    End If
                    If CheckFloorLevel(nShowLevel, enuFloorPivotLevel.CenterPivot) Then
                        oPlot.PlotPriceLineEx(nActOpen, fP, enuBarPos.enuBarPosLeft, nEndBar, fP, enuBarPos.enuBarPosRight, _
                        manLineColor(8), Me.LineStyle(8), Me.LineWidth(8))
                    End If
                    If CheckFloorLevel(nShowLevel, enuFloorPivotLevel.BottomPivot) Then
                        oPlot.PlotPriceLineEx(nActOpen, fB, enuBarPos.enuBarPosLeft, nEndBar, fB, enuBarPos.enuBarPosRight, _
                        manLineColor(9), Me.LineStyle(9), Me.LineWidth(9))
                    End If
                    If CheckFloorLevel(nShowLevel, enuFloorPivotLevel.TopPivot) Then
                        oPlot.PlotPriceLineEx(nActOpen, fT, enuBarPos.enuBarPosLeft, nEndBar, fT, enuBarPos.enuBarPosRight, _
                        manLineColor(10), Me.LineStyle(10), Me.LineWidth(10))
                    End If
                End If

                'now set the previous open bar
                mnPrevOpenBarDaily = nActOpen
                ' FindSessionEndDaily returns NumRec - 1 when no later open exists, so this
                ' step ends the loop there.
                nActOpen = nEndBar + 1

            Loop While nActOpen < oDP.NumRec
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentLocation)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentLocation, False)
        End Try
    End Sub

    ''' <summary>
    ''' Gives every bar the level chosen by parameter 0 for the period it sits in. Long and
    ''' short arrays get the same values. Bars in periods with no range stay 0.
    ''' </summary>
    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
        Dim sCurrentLocation As String = String.Empty
        Try
            Dim fR1 As Single
            Dim fR2 As Single
            Dim fR3 As Single
            Dim fR4 As Single
            Dim fS1 As Single
            Dim fS2 As Single
            Dim fS3 As Single
            Dim fS4 As Single
            Dim fP As Single
            Dim fB As Single
            Dim fT As Single
            Dim fPivHH As Single
            Dim fPivLL As Single
            Dim fPivC As Single

            Dim nShowLevel As enuFloorPivotLevel = CInt(Me.ParameterValue(0))
            Dim fR12 As Single

            Dim nEndBar As Integer
            Dim nActOpen As Integer
            Dim i As Integer
            Dim nEnd As Integer

            ' With no bars this returns False before the arrays are sized.
            If oDP.NumRec = 0 Then
                Exit Function
            ElseIf Not oDP.Period.TimeBased Then
                Return False
            End If

            bSeperateArrays = False
            ReDim afLongIndicator(0 To oDP.NumRec - 1)
            ReDim afShortIndicator(0 To oDP.NumRec - 1)

            mnPrevOpenBar = -1

            'furst session
            nActOpen = FindSessionOpen(oDP, 0)

            'for each session open, close this session and start with the next open
            Do
                ' Filling starts at the first period after the one holding bar 0, so the bars
                ' before that open keep 0.
                nEndBar = FindSessionEndDaily(oDP, nActOpen)

                'get the range between open/close
                If GetRangeDaily(oDP, nActOpen, fPivHH, fPivLL, fPivC) Then
                    'calculate the levels
                    FloorPivotLevels(fPivHH, fPivLL, fPivC, fR1, fR2, fR3, fR4, _
                        fS1, fS2, fS3, fS4, fP, fB, fT)

                    nEnd = nEndBar
                    i = nActOpen

                    'find the required level
                    Select Case nShowLevel
                        ' AllLevels cannot be a single value, so it falls back to the centre
                        ' pivot, as does any value outside the enum.
                        Case enuFloorPivotLevel.AllLevels
                            fR12 = fP
                        Case enuFloorPivotLevel.CenterPivot
                            fR12 = fP
                        Case enuFloorPivotLevel.TopPivot
                            fR12 = fT
                        Case enuFloorPivotLevel.BottomPivot
                            fR12 = fB
                        Case enuFloorPivotLevel.ResistLevel4
                            fR12 = fR4
                        Case enuFloorPivotLevel.ResistLevel3
                            fR12 = fR3
                        Case enuFloorPivotLevel.ResistLevel2
                            fR12 = fR2
                        Case enuFloorPivotLevel.ResistLevel1
                            fR12 = fR1
                        Case enuFloorPivotLevel.SupportLevel1
                            fR12 = fS1
                        Case enuFloorPivotLevel.SupportLevel2
                            fR12 = fS2
                        Case enuFloorPivotLevel.SupportLevel3
                            fR12 = fS3
                        Case enuFloorPivotLevel.SupportLevel4
                            fR12 = fS4
                        Case Else
                            fR12 = fP
                    End Select

                    'for each bar in this session, copy the values
                    Do While i <= nEnd
                        ' Every bar from the period open to its end, both included, gets the
                        ' same level.
                        afShortIndicator(i) = fR12
                        afLongIndicator(i) = fR12
                        i += 1
                    Loop
                End If

                'now set the previous open bar
                mnPrevOpenBarDaily = nActOpen
                nActOpen = nEndBar + 1

            Loop While nActOpen < oDP.NumRec

            Return True
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentLocation)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentLocation, False)
        End Try
    End Function

    ''' <summary>
    ''' AllLevels matches every level; any other value matches only itself.
    ''' </summary>
    Protected Function CheckFloorLevel(ByVal nCurrLevel As enuFloorPivotLevel, ByVal nCheckLevel As enuFloorPivotLevel) As Boolean
        If nCurrLevel = enuFloorPivotLevel.AllLevels OrElse nCurrLevel = nCheckLevel Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns the index of the first bar after the period holding nStartRec. That period is
    ''' the trade session on intraday data, the calendar month on daily data and the calendar
    ''' year on weekly data. 0 marks that no later period is in the data, and FindSessionEnd
    ''' relies on it.
    ''' </summary>
    Protected Function FindSessionOpen(ByVal oDP As CNSDPBase, ByVal nStartRec As Integer) As Integer
        If oDP.NumRec <= 1 Then
            Return 0
        Else
            'verify input
            If nStartRec < 0 Then
                nStartRec = 0
            ElseIf nStartRec >= oDP.NumRec Then
                Return oDP.NumRec - 1
            End If

            Dim dMark As Date = oDP.Date(nStartRec)

            Select Case oDP.Periodicity
                Case enuPeriodicity.enuPeriodMinutes
                    'set to end of current trade session
                    dMark = oDP.TradePeriod(oDP.Periodicity, oDP.Compression).MakeCloseDate(dMark)
                Case enuPeriodicity.enuPeriodDaily
                    'set to end of this month
                    dMark = dMark.Date
                    ' Example: a bar on the 17th goes back 16 days to the 1st, forward one
                    ' month, then back one second to the last second of its own month.
                    dMark = dMark.AddDays(-(dMark.Day - 1))
                    dMark = dMark.AddMonths(1)
                    dMark = dMark.AddSeconds(-1)
                Case enuPeriodicity.enuPeriodWeekly
                    'set to end of this year
                    dMark = dMark.Date
                    ' The same steps for the year: back to its first day, forward one year,
                    ' back one second.
                    dMark = dMark.AddDays(-(dMark.DayOfYear - 1))
                    dMark = dMark.AddYears(1)
                    dMark = dMark.AddSeconds(-1)
            End Select

            'move to start of next period
            dMark = oDP.TradePeriod(oDP.Periodicity, oDP.Compression).NextTradeDate(dMark)

            ' A record dated before the mark is stepped to the next record.
            Dim nRec As Integer = oDP.FindRecordByDate(dMark)
            If oDP.Date(nRec) < dMark Then
                ' When that record is the last one, no later period exists, and 0 is returned
                ' as the marker.
                If nRec = oDP.NumRec - 1 Then
                    nRec = 0
                Else
                    nRec += 1
                End If
            End If
            Return nRec
        End If
    End Function

    'this finds the last open BEFORE the provided start index
    Protected Function FindLastOpen(ByVal oDP As CNSDPBase, ByVal nStartRec As Integer) As Integer
        ' 0 is returned for one bar or fewer, and for a start at or before bar 0.
        If oDP.NumRec <= 1 Then
            Return 0
        Else
            'verify input
            If nStartRec <= 0 Then
                Return 0
            ElseIf nStartRec >= oDP.NumRec Then
                nStartRec = oDP.NumRec - 1
            End If

            Dim dMark As Date
            dMark = oDP.Date(nStartRec)

            Select Case oDP.Periodicity
                Case enuPeriodicity.enuPeriodMinutes
                    'do nothing
                Case enuPeriodicity.enuPeriodDaily
                    'set to the beginning of the month
                    dMark = dMark.AddDays(-(dMark.Day - 1))
                Case enuPeriodicity.enuPeriodWeekly
                    'set to the beginning of the year
                    dMark = dMark.AddDays(-(dMark.DayOfYear - 1))
            End Select

            'set to start of next period and get the previous trade date
            dMark = oDP.TradePeriod(oDP.Periodicity, oDP.Compression).MakeOpenDate(dMark)
            Dim dPrev As Date = oDP.TradePeriod(oDP.Periodicity, oDP.Compression).PrevTradeDate(dMark)
            Dim nRec As Integer = oDP.FindRecordByDate(dMark)
            ' A negative index becomes 0, and a mark later than the found record moves on to
            ' the next record.
            If nRec < 0 OrElse dMark > oDP.Date(nRec) Then nRec += 1
            Return nRec
        End If
    End Function

    ''' <summary>
    ''' Last bar of the period holding nStartRec: one before the next period's open, or the last
    ''' bar when FindSessionOpen returns 0.
    ''' </summary>
    Protected Function FindSessionEnd(ByVal oDP As CNSDPBase, ByVal nStartRec As Integer) As Integer
        Dim nSession As Integer = FindSessionOpen(oDP, nStartRec)

        'get session end
        If nSession = 0 Then
            nSession = oDP.NumRec - 1
        Else
            nSession -= 1
        End If

        Return nSession
    End Function

    ''' <summary>
    ''' Highest high and lowest low from mnPrevOpenBar to the bar before nStartBar, plus that
    ''' bar's close. mnPrevOpenBar must be set and must not lie after nStartBar - 1. Example:
    ''' mnPrevOpenBar 10 and nStartBar 20 use bars 10 to 19 and the close of bar 19.
    ''' </summary>
    Protected Function GetRange(ByVal oDP As CNSDPBase, ByVal nStartBar As Integer, ByRef fHighestHigh As Single, ByRef fLowestLow As Single, ByRef fClose As Single) As Boolean
        'this gets the highest high and lowest low between the current
        'open and the previous open
        Dim afSort() As Single
        Dim afSort2() As Single

        nStartBar = nStartBar - 1
        If nStartBar < 0 Then
            Return False
        ElseIf mnPrevOpenBar < 0 Then
            Return False
        End If
        fClose = oDP.Close(nStartBar)

        ReDim afSort(0 To nStartBar - mnPrevOpenBar)
        ReDim afSort2(0 To nStartBar - mnPrevOpenBar)

        Array.Copy(oDP.ArrHigh, mnPrevOpenBar, afSort, 0, afSort.Length)
        Array.Copy(oDP.ArrLow, mnPrevOpenBar, afSort2, 0, afSort2.Length)

        Array.Sort(afSort)
        Array.Sort(afSort2)

        fHighestHigh = afSort(afSort.Length - 1)
        fLowestLow = afSort2(0)
        Return True
    End Function


    ''' <summary>
    ''' Same search as FindSessionOpen, with errors logged; a caught error returns 0.
    ''' </summary>
    Public Function FindSessionOpenDaily(ByVal oDP As CNSDPBase, ByVal nStartRec As Integer) As Integer
        Dim sCurrentLocation As String = String.Empty
        Try
            If oDP.NumRec <= 1 Then
                Return 0
            End If

            'verify input
            If nStartRec < 0 Then
                nStartRec = 0
            ElseIf nStartRec >= oDP.NumRec Then
                Return oDP.NumRec - 1
            End If

            Dim dMark As Date = oDP.Date(nStartRec)

            Select Case oDP.Periodicity
                Case enuPeriodicity.enuPeriodMinutes
                    'set to end of current trade session
                    dMark = oDP.TradePeriod(oDP.Periodicity, oDP.Compression).MakeCloseDate(dMark)
                Case enuPeriodicity.enuPeriodDaily
                    'set to end of this month
                    dMark = dMark.Date
                    dMark = dMark.AddDays(-(dMark.Day - 1))
                    dMark = dMark.AddMonths(1)
                    dMark = dMark.AddSeconds(-1)
                Case enuPeriodicity.enuPeriodWeekly
                    'set to end of this year
                    dMark = dMark.Date
                    dMark = dMark.AddDays(-(dMark.DayOfYear - 1))
                    dMark = dMark.AddYears(1)
                    dMark = dMark.AddSeconds(-1)
            End Select

            'move to start of next period
            dMark = oDP.TradePeriod(oDP.Periodicity, oDP.Compression).NextTradeDate(dMark)

            Dim nRec As Integer = oDP.FindRecordByDate(dMark)
            If oDP.Date(nRec) < dMark Then
                If nRec = oDP.NumRec - 1 Then
                    nRec = 0
                Else
                    nRec += 1
                End If
            End If
            Return nRec
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentLocation)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentLocation, False)
        End Try
    End Function

    'this finds the last open BEFORE the provided start index
    Friend Function FindLastOpenDaily(ByVal oDP As CNSDPBase, ByVal nStartRec As Integer) As Integer
        ' Same search as FindLastOpen.
        If oDP.NumRec <= 1 Then
            Return 0
        End If

        'verify input
        If nStartRec <= 0 Then
            Return 0
        ElseIf nStartRec >= oDP.NumRec Then
            nStartRec = oDP.NumRec - 1
        End If

        Dim dMark As Date
        dMark = oDP.Date(nStartRec)

        Select Case oDP.Periodicity
            Case enuPeriodicity.enuPeriodMinutes
                'do nothing
            Case enuPeriodicity.enuPeriodDaily
                'set to the beginning of the month
                dMark = dMark.AddDays(-(dMark.Day - 1))
            Case enuPeriodicity.enuPeriodWeekly
                'set to the beginning of the year
                dMark = dMark.AddDays(-(dMark.DayOfYear - 1))
        End Select

        'set to start of next period and get the previous trade date
        dMark = oDP.TradePeriod(oDP.Periodicity, oDP.Compression).MakeOpenDate(dMark)
        Dim dPrev As Date = oDP.TradePeriod(oDP.Periodicity, oDP.Compression).PrevTradeDate(dMark)
        Dim nRec As Integer = oDP.FindRecordByDate(dMark)
        If nRec < 0 OrElse dMark > oDP.Date(nRec) Then nRec += 1
        Return nRec
    End Function

    ''' <summary>
    ''' Last bar of the chart period holding nStartBar. Unlike FindSessionEnd, a next open on
    ''' the very last bar is kept as the end. That bar then joins the current period, and the
    ''' Plot loop stops instead of drawing a one-bar period.
    ''' </summary>
    Public Function FindSessionEndDaily(ByVal oDP As CNSDPBase, ByVal nStartBar As Integer) As Integer
        Dim sCurrentLocation As String = String.Empty
        Try
            Dim nSession As Integer = FindSessionOpen(oDP, nStartBar)

            'get session end
            If nSession = 0 Then
                nSession = oDP.NumRec - 1
            ElseIf nSession <> oDP.NumRec - 1 Then
                nSession -= 1
            End If

            Return nSession
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentLocation)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentLocation, False)
        End Try
    End Function

    ''' <summary>
    ''' Gets the high, low and close of the calendar month before the month holding nStartBar,
    ''' read from daily bars. Returns False when that month cannot be bounded in the data, and
    ''' the caller then draws nothing for the period.
    ''' </summary>
    Public Function GetRangeDaily(ByVal oDP As CNSDPBase, ByVal nStartBar As Integer, ByRef fHighestHigh As Single, ByRef fLowestLow As Single, ByRef fClose As Single) As Boolean
        Dim sCurrentLocation As String = String.Empty
        Try
            'this gets the highest high and lowest low between the current
            'open and the previous open
            Dim afSort() As Single
            Dim afSort2() As Single
            Dim dMark As Date
            Dim dMark2 As Date
            Dim nStart2 As Integer
            Dim oDp2 As CNSDPBase

            'Get the previous month's high and low

            'Get daily dp
            oDp2 = oDP.GetDP(enuDPConfirmation.enuDPConfirmationTimeFrame, enuPeriodicity.enuPeriodDaily, 1)

            dMark = oDP.Date(nStartBar).Date
            If dMark = Nothing OrElse oDp2 Is Nothing Then
                Return False
            End If

            'get the corresponding daily bar
            dMark = dMark.AddDays(-(dMark.Day - 1))
            ' Both marks land one second before a month start. dMark becomes the last second
            ' of the previous month, and dMark2 the last second of the month before that. For
            ' a bar on the 17th, dMark goes back 16 days to the 1st, then back one more
            ' second.
            dMark2 = dMark.AddMonths(-1)
            dMark = dMark.AddSeconds(-1)
            dMark2 = dMark2.AddSeconds(-1)
            ' oDp2 is daily, so FindSessionOpen steps by calendar month here. From the record
            ' found for dMark it jumps to the first daily bar of the following month, and one
            ' less is the last bar of the month before it.
            nStartBar = oDp2.FindRecordByDate(dMark)

            'get the ed bar of the previous month
            nStartBar = FindSessionOpen(oDp2, nStartBar) - 1
            ' -1 means FindSessionOpen returned 0: no later month was found, or the daily
            ' series has one bar or fewer.
            If nStartBar < 0 Then
                Return False
            End If

            'then get the begin bar of the the previous month
            nStart2 = oDp2.FindRecordByDate(dMark2)
            ' Negative indexes are refused here because FindSessionOpen would clamp them to 0
            ' and give a wrong start.
            If nStart2 < 0 Then
                Return False
            End If

            ' Moves on to the first daily bar of the previous month, so the range covers
            ' exactly that month's daily bars.
            nStart2 = FindSessionOpen(oDp2, nStart2)
            ' The pivot close is the daily close of the previous month's last bar, not the
            ' close of a chart bar.
            fClose = oDp2.Close(nStartBar)

            'call only if we have valid nStart2
            If nStart2 > nStartBar Then
                Return False
            End If

            'if both rec are ok, then we can proceed
            ReDim afSort(0 To nStartBar - nStart2)
            ReDim afSort2(0 To nStartBar - nStart2)

            Array.Copy(oDp2.ArrHigh, nStart2, afSort, 0, afSort.Length)
            Array.Copy(oDp2.ArrLow, nStart2, afSort2, 0, afSort2.Length)

            ' After an ascending sort, the last high is the highest and the first low is the
            ' lowest.
            Array.Sort(afSort)
            Array.Sort(afSort2)

            fHighestHigh = afSort(afSort.Length - 1)
            fLowestLow = afSort2(0)
            Return True
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentLocation)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentLocation, False)
        End Try
    End Function


    ''' <summary>
    ''' Builds all eleven levels from one period's high, low and close, in Single precision.
    ''' Example with H 110, L 90, C 105: P 101.67, B 100, T 103.33, R1 113.33, S1 93.33, R2
    ''' 121.67, S2 81.67, R3 133.33, S3 73.33, R4 141.67, S4 61.67. The other overloads repeat
    ''' these formulas, so a change here must be made in all four.
    ''' </summary>
    Protected Sub FloorPivotLevels(ByVal fHigh As Single, ByVal fLow As Single, ByVal fClose As Single, _
        ByRef fR1 As Single, ByRef fR2 As Single, ByRef fR3 As Single, ByRef fR4 As Single, ByRef fS1 As Single, _
        ByRef fS2 As Single, ByRef fS3 As Single, ByRef fS4 As Single, ByRef fP As Single, _
        ByRef fB As Single, ByRef fT As Single)
        Dim fT2 As Single
        Dim fR5 As Single
        Dim fS5 As Single

        'first get the center pivot
        fP = (fHigh + fLow + fClose) / 3

        'then get the bottom pivot = (high + low) /2, and the top pivot = two times the center minus the bottom
        fB = (fHigh + fLow) / 2
        ' T = 2P - B. When the close is below the midpoint of high and low, P < B and T lands
        ' below B. The swap keeps fB at or below fT. Example: H 110, L 90, C 95 gives P 98.33,
        ' B 100, T 96.67, swapped to B 96.67 and T 100.
        fT = fP - fB + fP
        If fB > fT Then
            fT2 = fB
            fB = fT
            fT = fT2
        End If

        'note again that for bullish market: top>center>bottom
        'the reverse is true for bearish market

        'now calculate the 4 resistance and support levels
        'R1 = the two times the center minus the low, and S1 = two times the center minus the high
        fR1 = (2 * fP) - fLow
        fS1 = (2 * fP) - fHigh

        'R2 = the center - S1 + R1, and S2 =  the center - (R1 - S1)
        fR2 = fP - fS1 + fR1
        ' These reduce to P + (H - L) and P - (H - L); with the example above, 101.67 +/- 20.
        fS2 = fP - (fR1 - fS1)

        'R3 = two times (center - low) + high, and S3 = low - two times (high - center)
        fR3 = (2 * (fP - fLow)) + fHigh
        fS3 = fLow - (2 * (fHigh - fP))

        'R4 = R2 - R1 + R3 and S4 = S3 -(S1 - S2)
        fR4 = fR2 - fR1 + fR3
        ' These reduce to R3 + (H - P) and S3 - (P - L); in the example, 133.33 + 8.33 and
        ' 73.33 - 11.67.
        fS4 = fS3 - (fS1 - fS2)
    End Sub

    ''' <summary>
    ''' Same formulas; only R1 to R3 and S1 to S3 are returned.
    ''' </summary>
    Protected Sub FloorPivotLevels(ByVal fHigh As Single, ByVal fLow As Single, ByVal fClose As Single, _
        ByRef fR1 As Single, ByRef fR2 As Single, ByRef fR3 As Single, ByRef fS1 As Single, _
        ByRef fS2 As Single, ByRef fS3 As Single)
        Dim fP As Single
        Dim fB As Single
        Dim fT As Single
        Dim fT2 As Single
        Dim fR4 As Single
        Dim fS4 As Single

        'first get the center pivot
        fP = (fHigh + fLow + fClose) / 3
        'then get the bottom pivot = (high + low) /2, and the top pivot = two times the center minus the bottom
        fB = (fHigh + fLow) / 2
        fT = fP - fB + fP
        If fB > fT Then
            fT2 = fB
            fB = fT
            fT = fT2
        End If

        'note again that for bullish market: top>center>bottom
        'the reverse is true for bearish market

        'now calculate the 4 resistance and support levels
        'R1 = the two times the center minus the low, and S1 = two times the center minus the high
        fR1 = (2 * fP) - fLow
        fS1 = (2 * fP) - fHigh

        'R2 = the center - S1 + R1, and S2 =  the center - (R1 - S1)
        fR2 = fP - fS1 + fR1
        fS2 = fP - (fR1 - fS1)

        'R3 = two times (center - low) + high, and S3 = low - two times (high - center)
        fR3 = (2 * (fP - fLow)) + fHigh
        fS3 = fLow - (2 * (fHigh - fP))

        'R4 = R2 - R1 + R3 and S4 = S3 -(S1 - S2)
        fR4 = fR2 - fR1 + fR3
        fS4 = fS3 - (fS1 - fS2)
    End Sub

    ''' <summary>
    ''' Same formulas; returns R1 to R4 and S1 to S4 but none of the pivots.
    ''' </summary>
    Protected Sub FloorPivotLevels(ByVal fHigh As Single, ByVal fLow As Single, ByVal fClose As Single, _
        ByRef fR1 As Single, ByRef fR2 As Single, ByRef fR3 As Single, ByRef fR4 As Single, ByRef fS1 As Single, _
        ByRef fS2 As Single, ByRef fS3 As Single, ByRef fS4 As Single)
        Dim fP As Single
        Dim fB As Single
        Dim fT As Single
        Dim fT2 As Single

        'first get the center pivot
        fP = (fHigh + fLow + fClose) / 3
        'then get the bottom pivot = (high + low) /2, and the top pivot = two times the center minus the bottom
        fB = (fHigh + fLow) / 2
        fT = fP - fB + fP
        If fB > fT Then
            fT2 = fB
            fB = fT
            fT = fT2
        End If

        'note again that for bullish market: top>center>bottom
        'the reverse is true for bearish market

        'now calculate the 4 resistance and support levels
        'R1 = the two times the center minus the low, and S1 = two times the center minus the high
        fR1 = (2 * fP) - fLow
        fS1 = (2 * fP) - fHigh

        'R2 = the center - S1 + R1, and S2 =  the center - (R1 - S1)
        fR2 = fP - fS1 + fR1
        fS2 = fP - (fR1 - fS1)

        'R3 = two times (center - low) + high, and S3 = low - two times (high - center)
        fR3 = (2 * (fP - fLow)) + fHigh
        fS3 = fLow - (2 * (fHigh - fP))

        'R4 = R2 - R1 + R3 and S4 = S3 -(S1 - S2)
        fR4 = fR2 - fR1 + fR3
        fS4 = fS3 - (fS1 - fS2)
    End Sub

    ''' <summary>
    ''' Same formulas; returns R1, R2, S1, S2 and the centre, bottom and top pivots.
    ''' </summary>
    Protected Sub FloorPivotLevels(ByVal fHigh As Single, ByVal fLow As Single, ByVal fClose As Single, _
        ByRef fR1 As Single, ByRef fR2 As Single, ByRef fS1 As Single, _
        ByRef fS2 As Single, ByRef fP As Single, ByRef fB As Single, ByRef fT As Single)
        Dim fT2 As Single
        Dim fR3 As Single
        Dim fS3 As Single
        Dim fR4 As Single
        Dim fS4 As Single

        'first get the center pivot
        fP = (fHigh + fLow + fClose) / 3
        'then get the bottom pivot = (high + low) /2, and the top pivot = two times the center minus the bottom
        fB = (fHigh + fLow) / 2
        fT = fP - fB + fP
        If fB > fT Then
            fT2 = fB
            fB = fT
            fT = fT2
        End If

        'note again that for bullish market: top>center>bottom
        'the reverse is true for bearish market

        'now calculate the 4 resistance and support levels
        'R1 = the two times the center minus the low, and S1 = two times the center minus the high
        fR1 = (2 * fP) - fLow
        fS1 = (2 * fP) - fHigh

        'R2 = the center - S1 + R1, and S2 =  the center - (R1 - S1)
        fR2 = fP - fS1 + fR1
        fS2 = fP - (fR1 - fS1)

        'R3 = two times (center - low) + high, and S3 = low - two times (high - center)
        fR3 = (2 * (fP - fLow)) + fHigh
        fS3 = fLow - (2 * (fHigh - fP))

        'R4 = R2 - R1 + R3 and S4 = S3 -(S1 - S2)
        fR4 = fR2 - fR1 + fR3
        fS4 = fS3 - (fS1 - fS2)
    End Sub

End Class
