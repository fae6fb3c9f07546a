' Two price-based chart indicators for time-based data, both walking the chart one session at a
' time. CindCamPivot gets each session's open, high and low from SessionInfo.GetRange and turns
' them into ten levels with Levels.CamarillaLevels. It then either collects horizontal segments
' for a single PlotPriceMultiPolyLine call, or copies one chosen level onto every bar of its
' session as filter data. indTimeAxis splits each minute-based session into equal bar spacings,
' drawing vertical lines at the boundaries or numbering the segments for filtering. Every method
' resets the shared SessionInfo.mnPrevOpenBar to -1 before its walk, and each session steps on to
' the bar after FindSessionEnd's result.
Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices
Imports ZenveLor

''' <summary>
''' Parameter 0 picks the level: 0 gives a group of lines, and -5..5 gives one line. Parameter 1
''' limits plotting to the latest session. Parameter 2 adds the four first and second levels when
''' parameter 0 is 0.
''' </summary>
Public Class CindCamPivot
    Inherits ZenveLor.CIndicatorBase

    ''' <summary>
    ''' Registers three parameters and ten display slots. The slot order is the index Plot passes to
    ''' manLineColor, LineStyle and LineWidth, so reordering the names here changes which colour and
    ''' style each level gets.
    ''' </summary>
    Public Sub New()
        InitializeDescription("CamPivot", "CamPivot", "Camarilla pivot levels of each session, from the session open and the previous session's high and low.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypePriceBased)
        InitializeParameters(0, "Level", enuParamType.enuParamTypeInteger, 0)
        InitializeParameters(1, "Show Current", enuParamType.enuParamTypeBoolean, 0)
        InitializeParameters(2, "Show First/Second", enuParamType.enuParamTypeBoolean, 0)
        ' Parameter 0's display range matches the -5..5 bounds that ValidParameters enforces.
        InitializeParameterDisplaySettings(0, -5, 5)
        InitializeDisplaySettings(10, New String() {"R1", "R2", "R3", "R4", "Pivot", "S1", "S2", "S3", "S4", "Breakout"})
    End Sub
#Region "Overrides"
    ''' <summary>
    ''' Returns a fixed 500 bars, whatever afMaxParam holds.
    ''' </summary>
    Public Overrides Function WarmupPeriod(ByRef afMaxParam() As Single) As Integer

        Const sPROCEDURE As String = "WarmupPeriod"
        Dim sNativeStack As String = String.Empty

        Try

            WarmupPeriod = 500

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            ' The When filter runs before the stack unwinds, so FilterNativeException can read
            ' Marshal.GetExceptionPointers and fill sNativeStack. If the filter returns False, the
            ' exception is not caught here and passes to the caller.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Function

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean

        Const sPROCEDURE As String = "ValidParameters"
        Dim sNativeStack As String = String.Empty

        Try

            ' Only the level is range-checked; the two boolean parameters need no bounds. The
            ' result also depends on the incoming sErrorDescription: any non-empty text passed in
            ' counts as an error, so callers start it as Nothing or empty.
            If ParameterValue(0) < -5 Then
                sErrorDescription = "Show level can not be lower than -5"
            ElseIf ParameterValue(0) > 5 Then
                sErrorDescription = "Show level can not be greater than 5"
            End If

            If sErrorDescription Is Nothing OrElse sErrorDescription = "" Then
                ValidParameters = True
            Else
                ValidParameters = False
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Builds one array row per horizontal segment and hands all rows to the plot object in one
    ''' call after the session loop. Each segment starts one bar before a session's open bar and
    ''' ends at that session's last bar, with the level price on both ends.
    ''' </summary>
    Overrides Sub Plot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotExBase, ByVal oSignals As ZenveLor.CVoteLineBase)

        Const sPROCEDURE As String = "Plot"
        Dim sNativeStack As String = String.Empty

        Try

            Dim i As Integer
            Dim nNumLines As Integer = 0
            Dim nLastOpen As Integer
            Dim nThisOpen As Integer
            Dim nNextOpen As Integer

            ' Level 0 can add ten lines per session, and there are at most NumRec + 1 sessions,
            ' so the bound is sized from the data and is never below 5000.
            Dim nMaxLine As Integer = System.Math.Max(5000, 10 * (oDP.NumRec + 1))
            ' VB upper bounds are inclusive, so each array has nMaxLine + 1 rows. Column 0 holds a
            ' segment's start and column 1 its end: bar positions here, prices in afValueArray.
            Dim afLineArray(,) As Single = New Single(nMaxLine, 1) {}
            Dim afValueArray(,) As Single = New Single(nMaxLine, 1) {}
            Dim anBarArray(nMaxLine) As Integer
            Dim anInfoArray(nMaxLine) As Integer
            Dim ans_InfoArray(nMaxLine) As Short
            Dim anColorArray(nMaxLine) As Integer
            Dim alnStyle(nMaxLine) As ZenveLor.enuLineStyle
            Dim ans_WidthArray(nMaxLine) As Short

            Dim fR1 As Single
            Dim fR2 As Single
            Dim fR3 As Single
            Dim fR4 As Single
            Dim fS1 As Single
            Dim fS2 As Single
            Dim fS3 As Single
            Dim fS4 As Single
            Dim fPPO As Single
            Dim fHigh As Single
            Dim fOpen As Single
            Dim fLow As Single
            Dim fClose As Single
            Dim fNTMaxRed As Single
            Dim fNTMaxBlue As Single

            ' With no bars, the method returns before any plot call.
            If oDP.NumRec = 0 Then
                Exit Sub
            End If

            'This is a timebased indicator only
            If oDP.Period.TimeBased = False Then
                Exit Sub
            End If

            ' Both classes in this file write this shared field, so it is reset before the start
            ' session is chosen.
            SessionInfo.mnPrevOpenBar = -1
            ' The boolean parameter is compared with -1, the numeric value of True. When it is
            ' set, the loop starts at the last session open, and mnPrevOpenBar is preset to the
            ' open before it, which the all-sessions path otherwise reaches only by walking
            ' forward.
            If ParameterValue(1) = -1 Then
                'This has the advantage of plotting forward in the subsequent sessions, but has the disadvantage of only showing the levels for the current trading day
                nLastOpen = SessionInfo.FindLastOpen(oDP, oDP.NumRec)
                SessionInfo.mnPrevOpenBar = SessionInfo.FindLastOpen(oDP, nLastOpen - 1)
                nThisOpen = nLastOpen
            Else
                nThisOpen = SessionInfo.FindSessionOpen(oDP, 0)
            End If

            ' Do...Loop Until runs the body at least once, so one session is always processed.
            ' nNextOpen receives the session's last bar, and the next session begins one bar after
            ' it.
            Do
                nNextOpen = SessionInfo.FindSessionEnd(oDP, nThisOpen)

                ' A session opening at bar 0 gets no lines, because its segment would start at bar
                ' -1. Only sessions for which GetRange returns True get levels.
                If nThisOpen > 0 Then
                    If SessionInfo.GetRange(oDP, nThisOpen, fOpen, fHigh, fLow) Then
                        ' The level variables after the low are the ones the blocks below read.
                        Levels.CamarillaLevels(fOpen, fHigh, fLow, fR4, fR3, fR2, fR1, fPPO, fS1, fS2, fS3, fS4, fNTMaxRed)
                        ' And binds tighter than Or in VB, so each test below reads (level 0 And
                        ' First/Second set) Or level equals n. This block is entered when
                        ' First/Second is set or the level is in -2..2. With level 0 and
                        ' First/Second off, it is entered but draws nothing, which leaves the six
                        ' lines that follow.
                        If ParameterValue(2) = -1 Or (ParameterValue(0) <= 2 And ParameterValue(0) >= -2) Then
                            ' Level 1, or the full set, draws fR4 with display slot 0, the slot
                            ' named R1.
                            If ParameterValue(0) = 0 And ParameterValue(2) = -1 Or ParameterValue(0) = 1 Then
                                ' Plot R1
                                afLineArray(nNumLines, 0) = nThisOpen - 1
                                afLineArray(nNumLines, 1) = nNextOpen
                                afValueArray(nNumLines, 0) = fR4
                                afValueArray(nNumLines, 1) = fR4
                                anBarArray(nNumLines) = 0
                                anInfoArray(nNumLines) = 2
                                ' The line's own index is its info value. CShort holds indexes up
                                ' to 32767.
                                ans_InfoArray(nNumLines) = CShort(nNumLines)
                                ' Colour, style and width come from the slot for every segment, so
                                ' the lines for one level in every session share that slot's
                                ' settings.
                                anColorArray(nNumLines) = manLineColor(0)
                                alnStyle(nNumLines) = LineStyle(0)
                                ans_WidthArray(nNumLines) = LineWidth(0)
                                nNumLines += 1
                            End If

                            ' Level 2 draws fR3 with slot 1.
                            If ParameterValue(0) = 0 And ParameterValue(2) = -1 Or ParameterValue(0) = 2 Then
                                ' Plot R2
                                afLineArray(nNumLines, 0) = nThisOpen - 1
                                afLineArray(nNumLines, 1) = nNextOpen
                                afValueArray(nNumLines, 0) = fR3
                                afValueArray(nNumLines, 1) = fR3
                                anBarArray(nNumLines) = 0
                                anInfoArray(nNumLines) = 2
                                ans_InfoArray(nNumLines) = CShort(nNumLines)
                                anColorArray(nNumLines) = manLineColor(1)
                                alnStyle(nNumLines) = LineStyle(1)
                                ans_WidthArray(nNumLines) = LineWidth(1)
                                nNumLines += 1
                            End If

                            ' Level -1 draws fS1 with slot 5.
                            If ParameterValue(0) = 0 And ParameterValue(2) = -1 Or ParameterValue(0) = -1 Then
                                ' Plot S1
                                afLineArray(nNumLines, 0) = nThisOpen - 1
                                afLineArray(nNumLines, 1) = nNextOpen
                                afValueArray(nNumLines, 0) = fS1
                                afValueArray(nNumLines, 1) = fS1
                                anBarArray(nNumLines) = 0
                                anInfoArray(nNumLines) = 2
                                ans_InfoArray(nNumLines) = CShort(nNumLines)
                                anColorArray(nNumLines) = manLineColor(5)
                                alnStyle(nNumLines) = LineStyle(5)
                                ans_WidthArray(nNumLines) = LineWidth(5)
                                nNumLines += 1
                            End If

                            ' Level -2 draws fS2 with slot 6.
                            If ParameterValue(0) = 0 And ParameterValue(2) = -1 Or ParameterValue(0) = -2 Then
                                ' Plot S2
                                afLineArray(nNumLines, 0) = nThisOpen - 1
                                afLineArray(nNumLines, 1) = nNextOpen
                                afValueArray(nNumLines, 0) = fS2
                                afValueArray(nNumLines, 1) = fS2
                                anBarArray(nNumLines) = 0
                                anInfoArray(nNumLines) = 2
                                ans_InfoArray(nNumLines) = CShort(nNumLines)
                                anColorArray(nNumLines) = manLineColor(6)
                                alnStyle(nNumLines) = LineStyle(6)
                                ans_WidthArray(nNumLines) = LineWidth(6)
                                nNumLines += 1
                            End If
                        End If

                        ' From here on, the full set needs only level 0. Level 3 draws fR2 with
                        ' slot 2. For example, level 0 with First/Second on gives ten segments per
                        ' session, so three sessions fill rows 0 to 29.
                        If ParameterValue(0) = 0 Or ParameterValue(0) = 3 Then
                            ' Plot R3
                            afLineArray(nNumLines, 0) = nThisOpen - 1
                            afLineArray(nNumLines, 1) = nNextOpen
                            afValueArray(nNumLines, 0) = fR2
                            afValueArray(nNumLines, 1) = fR2
                            anBarArray(nNumLines) = 0
                            anInfoArray(nNumLines) = 2
                            ans_InfoArray(nNumLines) = CShort(nNumLines)
                            anColorArray(nNumLines) = manLineColor(2)
                            alnStyle(nNumLines) = LineStyle(2)
                            ans_WidthArray(nNumLines) = LineWidth(2)
                            nNumLines += 1
                        End If

                        ' Level 4 draws fR1 with slot 3.
                        If ParameterValue(0) = 0 Or ParameterValue(0) = 4 Then
                            ' Plot R4
                            afLineArray(nNumLines, 0) = nThisOpen - 1
                            afLineArray(nNumLines, 1) = nNextOpen
                            afValueArray(nNumLines, 0) = fR1
                            afValueArray(nNumLines, 1) = fR1
                            anBarArray(nNumLines) = 0
                            anInfoArray(nNumLines) = 2
                            ans_InfoArray(nNumLines) = CShort(nNumLines)
                            anColorArray(nNumLines) = manLineColor(3)
                            alnStyle(nNumLines) = LineStyle(3)
                            ans_WidthArray(nNumLines) = LineWidth(3)
                            nNumLines += 1

                        End If

                        ' Level 5 draws the pivot fPPO with slot 4.
                        If ParameterValue(0) = 0 Or ParameterValue(0) = 5 Then
                            'Plot PPO
                            afLineArray(nNumLines, 0) = nThisOpen - 1
                            afLineArray(nNumLines, 1) = nNextOpen
                            afValueArray(nNumLines, 0) = fPPO
                            afValueArray(nNumLines, 1) = fPPO
                            anBarArray(nNumLines) = 0
                            anInfoArray(nNumLines) = 2
                            ans_InfoArray(nNumLines) = CShort(nNumLines)
                            anColorArray(nNumLines) = manLineColor(4)
                            alnStyle(nNumLines) = LineStyle(4)
                            ans_WidthArray(nNumLines) = LineWidth(4)
                            nNumLines += 1
                        End If

                        ' Level -3 draws fS3 with slot 7.
                        If ParameterValue(0) = 0 Or ParameterValue(0) = -3 Then
                            'Plot S3
                            afLineArray(nNumLines, 0) = nThisOpen - 1
                            afLineArray(nNumLines, 1) = nNextOpen
                            afValueArray(nNumLines, 0) = fS3
                            afValueArray(nNumLines, 1) = fS3
                            anBarArray(nNumLines) = 0
                            anInfoArray(nNumLines) = 2
                            ans_InfoArray(nNumLines) = CShort(nNumLines)
                            anColorArray(nNumLines) = manLineColor(7)
                            alnStyle(nNumLines) = LineStyle(7)
                            ans_WidthArray(nNumLines) = LineWidth(7)
                            nNumLines += 1
                        End If

                        ' Level -4 draws fS4 with slot 8.
                        If ParameterValue(0) = 0 Or ParameterValue(0) = -4 Then
                            'Plot S4
                            afLineArray(nNumLines, 0) = nThisOpen - 1
                            afLineArray(nNumLines, 1) = nNextOpen
                            afValueArray(nNumLines, 0) = fS4
                            afValueArray(nNumLines, 1) = fS4
                            anBarArray(nNumLines) = 0
                            anInfoArray(nNumLines) = 2
                            ans_InfoArray(nNumLines) = CShort(nNumLines)
                            anColorArray(nNumLines) = manLineColor(8)
                            alnStyle(nNumLines) = LineStyle(8)
                            ans_WidthArray(nNumLines) = LineWidth(8)
                            nNumLines += 1
                        End If

                        ' Level -5 draws fNTMaxRed with slot 9, the Breakout slot.
                        If ParameterValue(0) = 0 Or ParameterValue(0) = -5 Then
                            afLineArray(nNumLines, 0) = nThisOpen - 1
                            afLineArray(nNumLines, 1) = nNextOpen
                            afValueArray(nNumLines, 0) = fNTMaxRed
                            afValueArray(nNumLines, 1) = fNTMaxRed
                            anBarArray(nNumLines) = 0
                            anInfoArray(nNumLines) = 2
                            ans_InfoArray(nNumLines) = CShort(nNumLines)
                            anColorArray(nNumLines) = manLineColor(9)
                            alnStyle(nNumLines) = LineStyle(9)
                            ans_WidthArray(nNumLines) = LineWidth(9)
                            nNumLines += 1
                        End If
                    End If
                End If

                ' The value is stored before advancing, so the next session's calls run with this
                ' session's open bar in the shared field. Moving to nNextOpen + 1 means
                ' consecutive sessions never share a bar.
                SessionInfo.mnPrevOpenBar = nThisOpen
                nThisOpen = nNextOpen + 1

            Loop Until nThisOpen >= oDP.NumRec

            ' nNumLines tells the plot how many rows are filled. Rows past it keep default zeros.
            ' If no session qualified, it is 0.
            oPlot.PlotPriceMultiPolyLine(afLineArray, afValueArray, anBarArray, anInfoArray, ans_InfoArray, nNumLines, anColorArray, alnStyle, ans_WidthArray)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Sub

    ''' <summary>
    ''' Supplies one value per bar for entry filtering: the selected level of that bar's session,
    ''' copied into both arrays because bSeperateArrays is False. Level 0 matches no branch and
    ''' leaves every bar at 0. Show Current is not read, so the walk always starts at the first
    ''' session.
    ''' </summary>
    Public Overrides Function GetEntryFilterData(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean

        'Indicator filters should plot themselves with the GetEntryFilterData function

        Const sPROCEDURE As String = "GetEntryFilterData"
        Dim sNativeStack As String = String.Empty

        Try

            ' ReDim replaces the incoming arrays with new zeroed ones of NumRec elements, indexed
            ' 0 to NumRec - 1.
            ReDim afLongIndicator(oDP.NumRec - 1)
            ReDim afShortIndicator(oDP.NumRec - 1)
            bSeperateArrays = False

            Dim nCount As Integer
            Dim nLastOpen As Integer
            Dim nThisOpen As Integer
            Dim nNextOpen As Integer
            Dim nIndex As Integer

            Dim fR1 As Single
            Dim fR2 As Single
            Dim fR3 As Single
            Dim fR4 As Single
            Dim fS1 As Single
            Dim fS2 As Single
            Dim fS3 As Single
            Dim fS4 As Single
            Dim fPPO As Single
            Dim fHigh As Single
            Dim fOpen As Single
            Dim fLow As Single
            Dim fClose As Single
            Dim fNTMaxRed As Single

            ' With no bars, the function ends still returning its default False.
            If oDP.NumRec = 0 Then
                Exit Function
            End If

            'This is a timebased indicator only
            If oDP.Period.TimeBased = False Then
                GetEntryFilterData = False
                Exit Function
            End If


            SessionInfo.mnPrevOpenBar = -1
            ' Unlike Plot, this loop has no bar-0 check, so a first session starting at bar 0 is
            ' filled whenever GetRange succeeds.
            nThisOpen = SessionInfo.FindSessionOpen(oDP, 0)

            Do
                nNextOpen = SessionInfo.FindSessionEnd(oDP, nThisOpen)

                If SessionInfo.GetRange(oDP, nThisOpen, fOpen, fHigh, fLow) Then
                    Levels.CamarillaLevels(fOpen, fHigh, fLow, fR4, fR3, fR2, fR1, fPPO, fS1, fS2, fS3, fS4, fNTMaxRed)

                    ' The bounds are inclusive, so every bar from the open to the session's last
                    ' bar gets the level. For example, a session spanning bars 100 to 189 writes
                    ' 90 entries.
                    For nCount = nThisOpen To nNextOpen
                        ' The mapping matches Plot: 1 gives fR4, -1 fS1, 2 fR3, -2 fS2, 3 fR2, -3
                        ' fS3, 4 fR1, -4 fS4, 5 fPPO and -5 fNTMaxRed.
                        If ParameterValue(0) = 1 Then
                            afLongIndicator(nCount) = fR4
                            afShortIndicator(nCount) = fR4
                        ElseIf ParameterValue(0) = -1 Then
                            afLongIndicator(nCount) = fS1
                            afShortIndicator(nCount) = fS1
                        ElseIf ParameterValue(0) = 2 Then
                            afLongIndicator(nCount) = fR3
                            afShortIndicator(nCount) = fR3
                        ElseIf ParameterValue(0) = -2 Then
                            afLongIndicator(nCount) = fS2
                            afShortIndicator(nCount) = fS2
                        ElseIf ParameterValue(0) = 3 Then
                            afLongIndicator(nCount) = fR2
                            afShortIndicator(nCount) = fR2
                        ElseIf ParameterValue(0) = -3 Then
                            afLongIndicator(nCount) = fS3
                            afShortIndicator(nCount) = fS3
                        ElseIf ParameterValue(0) = 4 Then
                            afLongIndicator(nCount) = fR1
                            afShortIndicator(nCount) = fR1
                        ElseIf ParameterValue(0) = -4 Then
                            afLongIndicator(nCount) = fS4
                            afShortIndicator(nCount) = fS4
                        ElseIf ParameterValue(0) = 5 Then
                            afLongIndicator(nCount) = fPPO
                            afShortIndicator(nCount) = fPPO
                        ElseIf ParameterValue(0) = -5 Then
                            afLongIndicator(nCount) = fNTMaxRed
                            afShortIndicator(nCount) = fNTMaxRed
                        End If

                    Next

                End If

                ' As in Plot, the shared field holds this session's open bar while the next
                ' session is read.
                SessionInfo.mnPrevOpenBar = nThisOpen
                nThisOpen = nNextOpen + 1

            Loop Until nThisOpen >= oDP.NumRec

            ' This line is reached only when the loop completes; an exception caught below leaves
            ' the default False.
            GetEntryFilterData = True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Function

#End Region

End Class

''' <summary>
''' Draws vertical lines that cut each minute-based session into Divisions equal bar spacings. As
''' filter data, it numbers the segments within each session starting from 1. Both methods use the
''' same session walk and spacing rule, so a change to one needs the same change in the other.
''' </summary>
Public Class indTimeAxis
    Inherits ZenveLor.CIndicatorBase

    Public Sub New()
        InitializeDescription("Time Axis", "TimeAxis", "Vertical lines that divide each intraday session into equal parts.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypePriceBased)
        ' Divisions defaults to 4, and ValidParameters rejects values below 2.
        InitializeParameters(0, "Divisions", enuParamType.enuParamTypeInteger, 4)
        InitializeParameters(1, "Current Session Only", enuParamType.enuParamTypeBoolean, 0)
        InitializeDisplaySettings(1, New String() {"Time Axis"})
    End Sub

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean

        Const sPROCEDURE As String = "ValidParameters"
        Dim sNativeStack As String = String.Empty

        Try

            ' Only Divisions is checked; the boolean parameter needs no range.
            If ParameterValue(0) < 2 Then
                sErrorDescription = "Number of Divisions must be greater than or equal to 2"
                ValidParameters = False
                Exit Function
            End If

            ValidParameters = True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Draws each boundary as its own PlotPriceLine call while walking the sessions; nothing is
    ''' collected first.
    ''' </summary>
    Overrides Sub Plot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotExBase, ByVal oSignals As ZenveLor.CVoteLineBase)

        Const sPROCEDURE As String = "Plot"
        Dim sNativeStack As String = String.Empty

        Try

            Dim nLastOpen As Integer
            Dim nThisOpen As Integer
            Dim nNextOpen As Integer
            Dim nDPA As Integer
            Dim nStartDate As Date
            Dim nSessionBarNum As Integer
            Dim nSpacing As Integer
            Dim nTickBar As Integer


            ' Only minute periodicity is drawn; any other periodicity returns with nothing
            ' plotted.
            If oDP.Periodicity <> enuPeriodicity.enuPeriodMinutes Then
                Exit Sub
            End If

            If oDP.NumRec = 0 Then
                Exit Sub
            End If

            'This is a timebased indicator only
            If oDP.Period.TimeBased = False Then
                Exit Sub
            End If

            SessionInfo.mnPrevOpenBar = -1

            ' When Current Session Only is set (-1), the walk starts at the last session open, so
            ' only that session and any bars after it are drawn.
            If ParameterValue(1) = -1 Then
                'We don't know yet how to determine future plotting so the user has the option to plot all days in the chart, otherwise they will see than more than one day only if the system uses a certain periodicity
                nLastOpen = SessionInfo.FindLastOpen(oDP, oDP.NumRec)
                nThisOpen = nLastOpen
            Else
                nThisOpen = SessionInfo.FindSessionOpen(oDP, 0)
            End If

            ' Unlike CamPivot's Do...Loop Until, this test runs first, so a start bar at or past
            ' NumRec draws nothing.
            Do While nThisOpen < oDP.NumRec
                nNextOpen = SessionInfo.FindSessionEnd(oDP, nThisOpen)

                ' nStartDate receives the close date that MakeCloseDate gives for the open bar's
                ' date. NumTradeBarsBetween then counts the trade bars from the open to that
                ' close, so the count comes from the trading calendar rather than from nNextOpen -
                ' nThisOpen.
                nStartDate = oDP.TradePeriod(oDP.Periodicity, oDP.Compression).MakeCloseDate(oDP.Date(nThisOpen))
                nSessionBarNum = oDP.TradePeriod(oDP.Periodicity, oDP.Compression).NumTradeBarsBetween(oDP.Date(nThisOpen), nStartDate)
                ' The spacing is the floor of bars over divisions. For example, 390 bars and 4
                ' divisions give 97.5, which floors to 97.
                nSpacing = CInt(System.Math.Floor(nSessionBarNum / ParameterValue(0)))

                ' Lines appear only when the spacing is at least the number of divisions, so with
                ' 4 divisions a session needs at least 16 bars. For example, spacing 97 from open
                ' bar 1000 with last bar 1389 draws at bars 1000, 1097, 1194, 1291 and 1388.
                If nSpacing > 0 And ParameterValue(0) <= nSpacing Then
                    For nTickBar = nThisOpen To nNextOpen Step (nSpacing)
                        ' Plot line here
                        oPlot.PlotPriceLine(nTickBar, 0, nTickBar, 1000000, manLineColor(0), LineStyle(0), LineWidth(0))


                    Next


                End If

                ' This walk does not update mnPrevOpenBar, so it stays -1 from the reset above.
                nThisOpen = nNextOpen + 1

            Loop

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Sub


    ''' <summary>
    ''' Fills both arrays with the segment number of each bar within its session. Bars in sessions
    ''' too short to divide, and bars outside the walked sessions, stay 0.
    ''' </summary>
    Public Overrides Function GetEntryFilterData(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean

        Const sPROCEDURE As String = "GetEntryFilterData"
        Dim sNativeStack As String = String.Empty

        Try

            ' This returns False before the arrays are resized, so for non-minute data the
            ' caller's arrays are left as passed.
            If oDP.Periodicity <> enuPeriodicity.enuPeriodMinutes Then
                GetEntryFilterData = False
                Exit Function
            End If

            ' ReDim gives fresh zeroed arrays of NumRec elements, which the loop writes into
            ' selectively.
            ReDim afLongIndicator(oDP.NumRec - 1)
            ReDim afShortIndicator(oDP.NumRec - 1)
            bSeperateArrays = False

            Dim nCount As Integer
            Dim nLastOpen As Integer
            Dim nThisOpen As Integer
            Dim nNextOpen As Integer
            Dim nDPA As Integer
            Dim nStartDate As Date
            Dim nSessionBarNum As Integer
            Dim nSpacing As Integer
            Dim nTickBar As Integer

            If oDP.NumRec = 0 Then
                Exit Function
            End If

            'This is a timebased indicator only
            If oDP.Period.TimeBased = False Then
                GetEntryFilterData = False
                Exit Function
            End If
            SessionInfo.mnPrevOpenBar = -1

            If ParameterValue(1) = -1 Then
                'We don't know yet how to determine future plotting so the user has the option to plot all days in the chart, otherwise they will see than more than one day only if the system uses a certain periodicity
                nLastOpen = SessionInfo.FindLastOpen(oDP, oDP.NumRec)
                nThisOpen = nLastOpen
            Else
                nThisOpen = SessionInfo.FindSessionOpen(oDP, 0)
            End If

            Do While nThisOpen < oDP.NumRec
                nNextOpen = SessionInfo.FindSessionEnd(oDP, nThisOpen)

                nStartDate = oDP.TradePeriod(oDP.Periodicity, oDP.Compression).MakeCloseDate(oDP.Date(nThisOpen))
                nSessionBarNum = oDP.TradePeriod(oDP.Periodicity, oDP.Compression).NumTradeBarsBetween(oDP.Date(nThisOpen), nStartDate)
                nSpacing = CInt(System.Math.Floor(nSessionBarNum / ParameterValue(0)))

                ' Sessions that fail this test keep 0 on every bar.
                If nSpacing > 0 And ParameterValue(0) <= nSpacing Then
                    For nTickBar = nThisOpen To nNextOpen Step (nSpacing)
                        ' nCount numbers the segments 1, 2, 3 and so on within the session. It
                        ' starts at 0 from its declaration and is reset after each session.
                        nCount += 1
                        ' The inner range includes nTickBar + nSpacing, so each boundary bar is
                        ' first written with the earlier segment's number and then overwritten by
                        ' the next. For example, spacing 97 from bar 1000 writes 1 on bars 1000 to
                        ' 1097, then 2 on 1097 to 1194, leaving bar 1097 as 2. The last segment
                        ' can run past the session's last bar, and the NumRec check stops writes
                        ' past the array end.
                        For nDPA = nTickBar To nTickBar + nSpacing
                            If nDPA < oDP.NumRec Then
                                afLongIndicator(nDPA) = nCount
                                afShortIndicator(nDPA) = nCount
                            End If
                        Next nDPA

                    Next


                End If

                ' The reset makes the next session's segments start again from 1.
                nCount = 0
                nThisOpen = nNextOpen + 1

            Loop

            ' Returns True once every session from the start bar has been walked.
            GetEntryFilterData = True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Function

End Class
