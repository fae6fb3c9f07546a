' Holds the geometry and housekeeping helpers of CChart: screen-space line, ellipse and
' point-to-line calculations, checks on which graph types persist and whether a persistent graph
' still matches the chart, and template-editing flows that ask the user before deleting graphs or
' switching to a custom template. ClipLine normalises an area's device scale with MakeScreenScale,
' tests the endpoints with WithinArea and cuts the segment against the area rectangle through
' IntersectLines. DeleteGraphInternal drives deletion: it removes the first selected plot through
' RemoveTemplatePlot, possibly after SwitchToCustomIfApplicable, or else deletes the active
' persistent graph. The flags mbWasDeleteGraph and mbWasRightClicked are shared by these methods,
' and the switch methods clear them.
Imports VTIndicators110
Imports VTVotingEngine110
Imports System.Runtime.InteropServices
Imports VTProcess110
Imports VTVBA110
Imports VTGraphs110
Imports ZenveLor
Imports VelnoMex
Imports VT.StandardOffice.Interop.MSOutl
Imports VTUIControls110

' Chart platform
Public Partial Class CChart
    Implements IGalmeLia
    Implements IOTGraph
    Implements IOTDataNotify
    Implements IOTAnalyzeNotify
    Implements IOTPicture
    Implements IOTGraphManager
    Implements IOTGraphNotify
    Implements IDisposable

    Public Structure tPoint
        Dim fX As Single    'In screen scale
        Dim fY As Single    'In screen scale
    End Structure

    ''' <summary>
    ''' Finds where a horizontal line through p1 (p1.fY = p2.fY) or, in every other case, a vertical
    ''' line at p1.fX meets an ellipse centred at pOri. The semi-axes fA and fB are pOri's x and y
    ''' distances to pArcLeft. bParallel reports the horizontal case. Example: pOri (100,100) and
    ''' pArcLeft (60,70) give fA 40 and fB 30. The horizontal line y=100 hits at x 140. The vertical
    ''' line x=100 hits at y 130, or at y 70 for an upward arc.
    ''' </summary>
    Private Function IntersectEllipse(ByVal p1 As CChart.tPoint, p2 As CChart.tPoint, _
                ByVal pArcLeft As CChart.tPoint, pArcRight As CChart.tPoint, _
                ByVal pOri As CChart.tPoint, ByVal bArcUp As Boolean, bEllipse As Boolean, _
                ByRef pI As CChart.tPoint, ByRef bParallel As Boolean) As Boolean
        Dim fA As Single = Math.Abs(pOri.fX - pArcLeft.fX)
        Dim fB As Single = Math.Abs(pOri.fY - pArcLeft.fY)

        bParallel = False
        If p1.fY = p2.fY Then
            If Not bEllipse Then
                If bArcUp Then
                    ' For an upward arc, a horizontal line is rejected when pOri.fY is below p1.fY
                    ' + 0.5 or pArcRight.fY is above it. The 0.5 gives half a unit of tolerance.
                    If pOri.fY < p1.fY + 0.5 OrElse pArcRight.fY > p1.fY + 0.5 Then
                        Return False
                    End If
                End If
                If Not bArcUp Then
                    ' For a downward arc, the line is rejected when both arc ends have a smaller y
                    ' than the line, or the centre's y exceeds p1.fY + 0.5.
                    If Math.Max(pArcRight.fY, pArcLeft.fY) < p1.fY OrElse pOri.fY > p1.fY + 0.5 Then
                        Return False
                    End If
                End If
            End If
            bParallel = True
            ' Only the positive root is taken, so the horizontal hit always lies at or to the
            ' right of the centre.
            pI.fX = CSng(Math.Sqrt(fA ^ 2 * (fB ^ 2 - (p1.fY - pOri.fY) ^ 2) / fB ^ 2)) + pOri.fX
            pI.fY = p1.fY
        Else
            pI.fX = p1.fX
            If bEllipse Then
                pI.fY = CSng(Math.Sqrt(fB ^ 2 * (fA ^ 2 - (p1.fX - pOri.fX) ^ 2) / fA ^ 2)) + pOri.fY
            ElseIf bArcUp Then
                pI.fY = pOri.fY - CSng(Math.Sqrt(fB ^ 2 * (fA ^ 2 - (p1.fX - pOri.fX) ^ 2) / fA ^ 2))
            Else
                pI.fY = CSng(Math.Sqrt(fB ^ 2 * (fA ^ 2 - (p1.fX - pOri.fX) ^ 2) / fA ^ 2)) + pOri.fY
            End If
        End If

        ' NaN comes from a negative value under the root, which means the line lies beyond the
        ' ellipse. A zero semi-axis also gives NaN, because the division becomes 0/0 or puts
        ' negative infinity under the root.
        If Single.IsNaN(pI.fX) OrElse Single.IsNaN(pI.fY) Then
            Return False
        End If

        ' When p1.fX is below 10, the hit fails only if both arc ends lie left of p1.fX. Otherwise
        ' it fails when both arc ends lie right of p1.fX.
        If p1.fX < 10 Then
            If Math.Max(pArcRight.fX, pArcLeft.fX) < p1.fX Then
                Return False
            End If
        ElseIf Math.Min(pArcRight.fX, pArcLeft.fX) > p1.fX Then
            Return False
        End If

        Return True
    End Function


    ''' <summary>
    ''' Clips the segment (fX1,fY1)-(fX2,fY2) to the device rectangle of lArea. On True it writes
    ''' the kept ends back through the ByRef coordinates; a segment already wholly inside comes back
    ''' unchanged. On False the inputs are left as they were.
    ''' </summary>
    Private Function ClipLine(ByVal bAllowMargin As Boolean, ByVal fDevRightTBO As Single, _
                    ByRef fX1 As Single, ByRef fY1 As Single, _
                    ByRef fX2 As Single, ByRef fY2 As Single, _
                    ByVal lArea As CChart.enuChartArea) As Boolean
        Dim bParallel As Boolean
        Dim bFound1 As Boolean
        Dim bFound2 As Boolean
        Dim bResult As Boolean
        Dim tyIntersect As tPoint
        Dim atCorners(4) As tPoint
        Dim bIntersect, bInside1, bInside2 As Boolean
        Dim fTop, fBottom As Single
        Dim i As Integer
        Dim p1, p2, pClip1, pClip2 As tPoint
        Dim tyScale As tScale = matScales(lArea).tDevScale

        ' After this call fHeight is non-negative and fOriginY is the top edge, which the corner
        ' list and the parallel range checks below rely on.
        MakeScreenScale(tyScale)

        p1.fX = fX1
        p1.fY = fY1
        p2.fX = fX2
        p2.fY = fY2

        bInside1 = WithinArea(lArea, p1.fX, p1.fY, True)
        bInside2 = WithinArea(lArea, p2.fX, p2.fY, True)

        ' With bAllowMargin, a point counts as inside when it lies right of the area's right edge,
        ' left of fDevRightTBO, and strictly between top and bottom. fTop and fBottom are ordered
        ' for either sign of fHeight.
        If bAllowMargin Then
            If tyScale.fHeight >= 0 Then
                fTop = tyScale.fOriginY
                fBottom = fTop + tyScale.fHeight
            Else
                fTop = tyScale.fOriginY + tyScale.fHeight
                fBottom = fTop - tyScale.fHeight
            End If
            If Not bInside1 AndAlso p1.fX < fDevRightTBO AndAlso p1.fX > tyScale.fWidth + tyScale.fOriginX AndAlso p1.fY > fTop AndAlso p1.fY < fBottom Then
                bInside1 = True
            End If
            If Not bInside2 AndAlso p2.fX < fDevRightTBO AndAlso p2.fX > tyScale.fWidth + tyScale.fOriginX AndAlso p2.fY > fTop AndAlso p2.fY < fBottom Then
                bInside2 = True
            End If
        End If

        If bInside1 And bInside2 Then
            bResult = True
        Else
            ' The four corners are listed in order around the rectangle. atCorners(4) repeats
            ' corner 0, so the i+1 index in the loop also closes the last edge.
            atCorners(0).fX = tyScale.fOriginX
            atCorners(0).fY = tyScale.fOriginY
            atCorners(1).fX = tyScale.fOriginX
            atCorners(1).fY = tyScale.fOriginY + tyScale.fHeight
            atCorners(2).fX = tyScale.fOriginX + tyScale.fWidth
            atCorners(2).fY = tyScale.fOriginY + tyScale.fHeight
            atCorners(3).fX = tyScale.fOriginX + tyScale.fWidth
            atCorners(3).fY = tyScale.fOriginY
            atCorners(4) = atCorners(0)

            pClip1 = p1
            pClip2 = p2

            ' Each rectangle edge is tested against the segment, and the first two hits become
            ' pClip1 and pClip2. Any later hit is ignored. A segment passing exactly through a
            ' corner meets two edges at the same point, so both clips can coincide.
            For i = LBound(atCorners) To UBound(atCorners) - 1
                bIntersect = IntersectLines(p1, p2, atCorners(i), atCorners(i + 1), tyIntersect, bParallel)
                If bIntersect Then
                    If Not bFound1 Then
                        pClip1 = tyIntersect
                        bFound1 = True
                    ElseIf Not bFound2 Then
                        pClip2 = tyIntersect
                        bFound2 = True
                    End If
                ElseIf bParallel Then
                    If p1.fX = p2.fX Then
                        If Not (p1.fX >= tyScale.fOriginX And p1.fX <= tyScale.fOriginX + tyScale.fWidth) Then
                            Return False
                        End If
                    ElseIf Not (p1.fY >= tyScale.fOriginY And p1.fY <= tyScale.fOriginY + tyScale.fHeight) Then
                        Return False
                    End If
                End If
            Next i

            ' Two hits mean the segment crosses the rectangle, so both ends are replaced. With one
            ' hit, only the end that was outside moves. Example: area x 0..100, y 0..50, segment
            ' (50,25)-(150,25). The right edge is hit at (100,25), p1 is inside, so p2 becomes
            ' (100,25).
            If bFound1 And bFound2 Then
                p1 = pClip1
                p2 = pClip2
            ElseIf bFound1 Or bFound2 Then
                If bFound1 Then
                    tyIntersect = pClip1
                Else
                    tyIntersect = pClip2
                End If
                If Not bInside1 Then
                    p1 = tyIntersect
                Else
                    p2 = tyIntersect
                End If
            End If

            ' The ends are re-tested here, so a segment with both ends outside that meets no edge,
            ' or whose clipped points still fail WithinArea, gives False.
            If WithinArea(lArea, p1.fX, p1.fY, True) And WithinArea(lArea, p2.fX, p2.fY, True) Then
                fX1 = p1.fX
                fY1 = p1.fY
                fX2 = p2.fX
                fY2 = p2.fY
                bResult = True
            Else
                bResult = False
            End If
        End If

        ClipLine = bResult
    End Function

    ''' <summary>
    ''' Uses the parametric form: fUa is the position along p1-p2 and fUb the position along p3-p4.
    ''' The segments meet only when both lie in 0..1, and PI is written only then. Parallel and
    ''' collinear segments both make fDenom zero. Example: (0,0)-(10,10) against (0,10)-(10,0) gives
    ''' fDenom -200 and fUa 0.5, so PI is (5,5).
    ''' </summary>
    Private Function IntersectLines(ByRef p1 As CChart.tPoint, ByRef p2 As CChart.tPoint, _
                ByRef p3 As CChart.tPoint, ByRef p4 As CChart.tPoint, ByRef PI As CChart.tPoint, _
                ByRef bParallel As Boolean) As Boolean
        Dim fDenom As Single = (p4.fY - p3.fY) * (p2.fX - p1.fX) - (p4.fX - p3.fX) * (p2.fY - p1.fY)

        If fDenom = 0 Then
            bParallel = True
            IntersectLines = False
        Else
            bParallel = False
            Dim fUa As Single = ((p4.fX - p3.fX) * (p1.fY - p3.fY) - (p4.fY - p3.fY) * (p1.fX - p3.fX)) / fDenom
            Dim fUb As Single = ((p2.fX - p1.fX) * (p1.fY - p3.fY) - (p2.fY - p1.fY) * (p1.fX - p3.fX)) / fDenom
            If fUa >= 0 And fUa <= 1 And (fUb >= 0 And fUb <= 1) Then
                PI.fX = p1.fX + fUa * (p2.fX - p1.fX)
                PI.fY = p1.fY + fUa * (p2.fY - p1.fY)
                IntersectLines = True
            Else
                IntersectLines = False
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns the perpendicular distance from (X,Y) to the infinite line through the two points,
    ''' not clamped to the segment. When the two points coincide, it returns the distance to that
    ''' point. Example: the line (0,0)-(10,0) and the point (5,3) give 30/10 = 3.
    ''' </summary>
    Private Function DistPointToLine(ByVal X As Single, ByVal Y As Single, _
                ByVal x0 As Single, ByVal y0 As Single, _
                ByVal x1 As Single, ByVal y1 As Single) As Single
        Dim dDist As Double

        If x1 = x0 And y1 = y0 Then
            dDist = Math.Abs(Math.Sqrt((x1 - X) * (x1 - X) + (y1 - Y) * (y1 - Y)))
        Else
            dDist = Math.Abs(((y0 - y1) * X + (x1 - x0) * Y + (x0 * y1 - x1 * y0)) / Math.Sqrt((x1 - x0) * (x1 - x0) + (y1 - y0) * (y1 - y0)))
        End If

        DistPointToLine = CSng(dDist)
    End Function

    ''' <summary>
    ''' Rewrites a scale with negative height as the same rectangle measured down from its top.
    ''' Example: origin y 200 and height -150 become origin y 50 and height 150.
    ''' </summary>
    Private Sub MakeScreenScale(ByRef tyScale As tScale)
        With tyScale
            If .fHeight < 0 Then
                .fHeight = -.fHeight
                .fOriginY = .fOriginY - .fHeight
            End If
        End With
    End Sub

    ''' <summary>
    ''' Non-persistent graph types always pass. A persistent graph needs matching periodicity and
    ''' compression, unless property -9992 is true. It also needs an exchange equal, ignoring case,
    ''' to the data provider's. With no moDP, bExchangeOK stays False, so every persistent graph
    ''' fails.
    ''' </summary>
    Private Function IsValidGraph(oGraph As IOTGraph) As Boolean
        Dim bPeriodOK As Boolean = False
        Dim bExchangeOK As Boolean = False
        Dim nCompression As Short
        Dim nPeriodicity As enuPeriodicity
        Dim sExchange As String = ""

        If Not IsPersistentGraph(oGraph.Type) Then
            Return True
        End If

        nPeriodicity = CType(CInt(oGraph.GetProperties(-9998)), enuPeriodicity)
        nCompression = CShort(oGraph.GetProperties(-9997))

        If CBool(oGraph.GetProperties(-9992)) Then
            bPeriodOK = True
        Else
            bPeriodOK = (nPeriodicity = mnPeriodicity) And (nCompression = mnCompression)
        End If

        sExchange = CStr(oGraph.GetProperties(-9993))
        If moDP IsNot Nothing Then
            bExchangeOK = StrComp(sExchange, moDP.TradePeriodPC.Exchange, CompareMethod.Text) = 0
        End If

        If Not bPeriodOK OrElse Not bExchangeOK Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Types listed here are the ones IsValidGraph compares with the chart's settings. They are
    ''' also the ones DeleteGraphInternal may delete as the active graph.
    ''' </summary>
    Private Function IsPersistentGraph(nType As enuGraphType) As Boolean
        IsPersistentGraph = nType = enuGraphType.enuGraphTypeAlert Or nType = enuGraphType.enuGraphTypeEights Or _
            nType = enuGraphType.enuGraphTypeLine Or nType = enuGraphType.enuGraphTypeRay Or _
            nType = enuGraphType.enuGraphTypeSegment Or nType = enuGraphType.enuGraphTypeSignal Or _
            nType = enuGraphType.enuGraphTypeSupport Or nType = enuGraphType.enuGraphTypeText Or _
            nType = enuGraphType.enuGraphTypeFibonacciRetracement Or nType = enuGraphType.enuGraphTypeRewardRisk Or _
            nType = enuGraphType.enuGraphTypeEquityCurve Or nType = enuGraphType.enuGraphTypeFulcrum Or _
            nType = enuGraphType.enuGraphTypeStrategyFinderCurve Or nType = enuGraphType.enuGraphTypeRegressionChannel Or _
            nType = enuGraphType.enuGraphTypeGannFan Or nType = enuGraphType.enuGraphTypeFibonacciArc Or _
            nType = enuGraphType.enuGraphTypeFibonacciExt Or nType = enuGraphType.enuGraphTypeCycleLines Or _
            nType = enuGraphType.enuGraphTypeRectangle Or nType = enuGraphType.enuGraphTypeParallelLines Or _
            nType = enuGraphType.enuGraphTypeArc Or nType = enuGraphType.enuGraphTypeEllipse Or _
            nType = enuGraphType.enuGraphTypeVLine Or nType = enuGraphType.enuGraphTypeArrow Or _
            nType = enuGraphType.enuGraphTypePitchfork Or nType = enuGraphType.enuGraphTypeTironeLevels Or _
            nType = enuGraphType.enuGraphTypeInsideRange Or nType = enuGraphType.enuGraphTypeOutsideRange Or _
            nType = enuGraphType.enuGraphTypeTarget Or nType = enuGraphType.enuGraphTypeSineWave
    End Function

    ''' <summary>
    ''' Each of the five accepted types also passes IsPersistentGraph.
    ''' </summary>
    Private Function IsAlertType(nType As enuGraphType) As Boolean
        IsAlertType = nType = enuGraphType.enuGraphTypeLine Or nType = enuGraphType.enuGraphTypeRay Or _
            nType = enuGraphType.enuGraphTypeSupport Or nType = enuGraphType.enuGraphTypeEights Or _
            nType = enuGraphType.enuGraphTypeAlert
    End Function


    ''' <summary>
    ''' Returns True only after the user answers Yes and the area's graphs are deleted. A No, or a
    ''' caught exception, returns the default False.
    ''' </summary>
    Public Function ProcessAddPlotWhenGraphExists(nChartArea As enuChartArea) As Boolean
        Dim sNativeInfo As String = String.Empty

        Try
            Dim nResult As MsgBoxResult = MsgBox("There is Graph in the chart area that you are adding another Indicator/System." & vbCrLf & _
                "This action requires delete all graphs currently in the chart area." & vbCrLf & _
                "Do you want to continue?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Delete all graphs in chart area.")
            If nResult = MsgBoxResult.Yes Then
                ' The area is cast to enuPCDChartZone by its numeric value, not through
                ' CovnertPCDChartZoneToChartArea.
                DeleteAllGraphsInArea(CType(nChartArea, enuPCDChartZone))
                Return True
            End If
            ProcessAddPlotWhenGraphExists = False
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Acts only on a non-custom template. In ask mode, No creates a custom template and Yes keeps
    ''' editing the shared one. Other modes create a custom template only for
    ''' EditChartCreateCustomTemplate. A custom copy is cloned, its scripts are saved under the
    ''' template name and the colour-chart project is compiled before SetToCustom marks it. The two
    ''' flags are cleared even when the template was already custom.
    ''' </summary>
    Public Sub SwitchToCustomIfApplicable()
        Dim sNativeInfo As String = String.Empty
        Dim bCreateCustom As Boolean
        Dim nResult As MsgBoxResult
        Dim sCompileErrors As String = Nothing

        Try
            If Not moTemplate.Custom Then
                If modMain.goChartTemplateMgr.EditChartBehaviour = CChartTemplateMgr.enuEditChart.EditChartAsk Then
                    nResult = MsgBox("Do you want to update the template?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Update template, or create custom template")
                    goOTProcessCallback.PreventShadows(True)
                    bCreateCustom = (nResult = MsgBoxResult.No)
                Else
                    bCreateCustom = (modMain.goChartTemplateMgr.EditChartBehaviour = CChartTemplateMgr.enuEditChart.EditChartCreateCustomTemplate)
                End If

                If bCreateCustom Then
                    moTemplate = moTemplate.Clone()
                    moTemplate.SaveScripts(moTemplate.Name)
                    CIDE.GetInstance().Compile(enuVBACompileProject.enuCompileColorCharts, "Custom", False, False, False, False, Now, sCompileErrors)
                    moTemplate.SetToCustom()
                End If
            End If

            mbWasDeleteGraph = False
            mbWasRightClicked = False
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Makes the same decision as SwitchToCustomIfApplicable but offers Cancel. Any answer other
    ''' than Yes or No returns False and leaves both flags set. Unlike that method, the clone is
    ''' neither script-saved nor compiled.
    ''' </summary>
    Public Function SwitchToCustomDeleteAll() As Boolean
        Dim sNativeInfo As String = String.Empty

        Try
            If Not moTemplate.Custom Then
                Dim bCreateCustom As Boolean
                If modMain.goChartTemplateMgr.EditChartBehaviour = CChartTemplateMgr.enuEditChart.EditChartAsk Then
                    Dim nResult As MsgBoxResult = MsgBox("Do you want to update the template?", MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Question, "Update template, or create custom template")
                    If nResult <> MsgBoxResult.Yes AndAlso nResult <> MsgBoxResult.No Then
                        Return False
                    End If
                    goOTProcessCallback.PreventShadows(True)
                    bCreateCustom = (nResult = MsgBoxResult.No)
                Else
                    bCreateCustom = (modMain.goChartTemplateMgr.EditChartBehaviour = CChartTemplateMgr.enuEditChart.EditChartCreateCustomTemplate)
                End If

                If bCreateCustom Then
                    moTemplate = moTemplate.Clone()
                    moTemplate.SetToCustom()
                End If
            End If

            mbWasDeleteGraph = False
            mbWasRightClicked = False
            SwitchToCustomDeleteAll = True
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Price and volume get fixed names. Any other area becomes its number between pipes, for
    ''' example value 7 gives "|AREA7|".
    ''' </summary>
    Private Function AreaIDString(ByVal nArea As enuChartArea) As String
        Select Case nArea
            Case enuChartArea.enuChartAreaPrice
                AreaIDString = "|PRICE|"
            Case enuChartArea.enuChartAreaVolume
                AreaIDString = "|VOLUME|"
            Case Else
                AreaIDString = "|AREA" & CStr(CInt(nArea)) & "|"
        End Select
    End Function

    ''' <summary>
    ''' Graphs that fail IsValidGraph are skipped, not removed, so they stay in mcolGraphs and can
    ''' refresh again once the settings match.
    ''' </summary>
    Private Sub RefreshGraphs()
        Dim oGraph As IOTGraph
        Dim tyScreenScale As tScale

        For Each oGraph In mcolGraphs
            If IsValidGraph(oGraph) Then
                tyScreenScale = matScales(oGraph.GraphScale).tDevScale
                Call MakeScreenScale(tyScreenScale)
                oGraph.Refresh()
            End If
        Next oGraph

    End Sub

    ''' <summary>
    ''' bShortButtons picks the short label. Outside game mode, lock type 5 shows the raw symbol
    ''' from mtSymbolInfo, and every other value gets the generic symbol label.
    ''' </summary>
    Private Function LockSymbolText(ByVal bShortButtons As Boolean) As String
        Dim sText As String

        If goGlobals.Mode = enuMode.GAME_MODE Then
            If mnLockType = enuLockType.enuLockSymbolCurrent Then
                sText = TIIf(bShortButtons, TL("G Sym"), TL("Game Symbol"))
            Else
                sText = TIIf(bShortButtons, TL("Sym"), TL("Symbol"))
            End If
        Else
            Select Case CInt(mnLockType)
                Case 0
                    sText = TIIf(bShortButtons, TL("Sym"), TL("Symbol"))
                Case 5
                    sText = mtSymbolInfo.sSymbol
                Case 1, 2, 3, 4
                    sText = TIIf(bShortButtons, TL("Sym"), TL("Symbol"))
                Case Else
                    sText = TIIf(bShortButtons, TL("Sym"), TL("Symbol"))
            End Select
        End If

        LockSymbolText = sText
    End Function


    ''' <summary>
    ''' Plots whose child name contains "Voted Signals" or "Dynamic Target" are refused with False.
    ''' Quick-indicator cleanup runs only after the template confirms the removal.
    ''' </summary>
    Public Function RemoveTemplatePlot(oPlot As IOTSystemPlotEx) As Boolean
        Dim bRemoved As Boolean
        Dim sNativeInfo As String = String.Empty

        Try
            If InStr(CType(oPlot.GetChild(), CPlottableBase).Name, "Voted Signals") <> 0 OrElse _
               InStr(CType(oPlot.GetChild(), CPlottableBase).Name, "Dynamic Target") <> 0 Then
                Return False
            End If

            moTemplate.RemovePlot(oPlot, bRemoved)
            If bRemoved AndAlso oPlot.ProgID.StartsWith("VBAQuickIndicator") Then
                DeleteQuickIndicatorPlot(oPlot)
            End If
            RemoveTemplatePlot = bRemoved
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns 0 when there is no data provider (Exit Function keeps the default) or when either
    ''' date is not later than the threshold date. Otherwise it counts trade bars from FirstBarDate
    ''' to today's trade date.
    ''' </summary>
    Public Function TotalBars() As Integer
        Dim sNativeInfo As String = String.Empty

        Try
            If moDP Is Nothing Then
                Exit Function
            End If

            Dim dtFirst, dtToday As Date
            Dim oTradePeriod As INSTradePeriodPC = moDP.TradePeriodPC
            dtToday = oTradePeriod.MakeTradeDate(Now)
            dtFirst = FirstBarDate
            If dtToday > #1/1/1970# And dtFirst > #1/1/1970# Then
                Return oTradePeriod.NumTradeBarsBetween(dtFirst, dtToday)
            End If
            TotalBars = 0
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Zones 17 to 32 all map to the full plot area, and 33 to 48 to its scale. Any unlisted value,
    ''' including -1, falls back to enuChartAreaZMin.
    ''' </summary>
    Private Function CovnertPCDChartZoneToChartArea(ByVal nChartZone As enuPCDChartZone) As enuChartArea
        Dim nArea As enuChartArea = enuChartArea.enuChartAreaZMin

        Select Case CInt(nChartZone)
            Case 1
                nArea = enuChartArea.enuChartAreaPrice
            Case 2
                nArea = enuChartArea.enuChartAreaPriceScale
            Case 3
                nArea = enuChartArea.enuChartAreaVolume
            Case 4
                nArea = enuChartArea.enuChartAreaVolumeScale
            Case 17 To 32
                nArea = enuChartArea.enuChartAreaFullPlot
            Case 33 To 48
                nArea = enuChartArea.enuChartAreaFullPlotScale
            Case -1
                nArea = enuChartArea.enuChartAreaZMin
        End Select

        CovnertPCDChartZoneToChartArea = nArea
    End Function


    ''' <summary>
    ''' Draws a horizontal dashed line at fY1 and adds one to lNumLines per dash. A dash is five
    ''' user-scale pixels, with one pixel assumed when the measured width is zero. Example: fX1 0,
    ''' fX2 100 and a dash of 10 give nDashes 10. Odd i then draws 0-10, 20-30 and so on to 80-90,
    ''' which is five dashes.
    ''' </summary>
    Private Sub DrawDashedLine(ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, _
                ByVal fY2 As Single, ByVal lLineColor As Integer, ByRef lNumLines As Integer)
        Dim fDashLen As Single
        Dim i, nDashes As Integer
        Dim fYPixel As Single = 0

        CalculatePixelInUserScale(CType(53, enuChartArea), fDashLen, fYPixel)
        If fDashLen = 0 Then
            fDashLen = 1
        End If
        fDashLen = 5 * fDashLen

        nDashes = CInt(Math.Abs(fX2 - fX1) / fDashLen)
        ' The dashes run from fX1 towards fX2, leftwards when fX2 is the smaller.
        If fX2 < fX1 Then fDashLen = -fDashLen
        For i = 1 To nDashes Step 2
            moPicture.Line(0, fX1 + fDashLen * (i - 1), fY1, fX1 + fDashLen * i, fY1, lLineColor)
            lNumLines = lNumLines + 1
        Next i
    End Sub

    ''' <summary>
    ''' Measures one device unit in user scale by converting (0,0) and (1000,1000) and dividing the
    ''' difference by 1000. fXPixel keeps its sign; fYPixel is made positive.
    ''' </summary>
    Public Sub CalculatePixelInUserScale(ByVal nArea As enuChartArea, ByRef fXPixel As Single, _
                            ByRef fYPixel As Single)
        Dim sNativeInfo As String = String.Empty
        Dim fX1000, fX0, fY1000, fY0 As Single

        Try
            ConvertCoordinates(nArea, False, 0, 0, fX0, fY0)
            ConvertCoordinates(nArea, False, 1000, 1000, fX1000, fY1000)
            fXPixel = (fX1000 - fX0) / 1000
            fYPixel = Math.Abs(fY1000 - fY0) / 1000
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' True only when lTBO is the TBO of the last data record and any bit of the &amp;HF0000 mask
    ''' is set in lSig. moDP must be set and hold at least one record.
    ''' </summary>
    Private Function IsPendingSignal(lTBO As Integer, lSig As Integer) As Boolean
        IsPendingSignal = TIIf(lTBO = moDP.TBO(CType(moDP, CNSDPBase).NumRec - 1) And (lSig And &HF0000) <> 0, True, False)

    End Function

    ''' <summary>
    ''' mbWasDeleteGraph is set first, and SwitchToCustomIfApplicable clears it again if it runs.
    ''' Only the first selected plot that is not a pattern, stop or trade-plan plot is handled,
    ''' because of the Exit For. Outside the price plot, that area's graphs are deleted before the
    ''' plot is removed. If RemoveTemplatePlot refuses or fails, bDeleted is False again, so the
    ''' active persistent graph is deleted instead. Any deletion deactivates the graph and flags
    ''' graphs dirty and a render.
    ''' </summary>
    Private Function DeleteGraphInternal(bDisplaySwitchToCustom As Boolean) As Boolean
        Dim bDeleted As Boolean

        mbWasDeleteGraph = True

        For Each oPlot As IOTSystemPlotEx In mcolPlots
            Dim bQuickIndicator As Boolean
            If oPlot.Selected And Not (oPlot.PlotType = enuPlotType.enuPlotTypePatterns) And _
               Not (oPlot.PlotType = enuPlotType.enuPlotTypeStops) And Not (oPlot.PlotType = enuPlotType.enuPlotTypeTradePlans) Then
                bDeleted = True
                If oPlot.PlotArea <> enuPCDChartZone.enuChartZonePricePlot Then
                    DeleteAllGraphsInArea(oPlot.PlotArea)
                End If

                ' Quick-indicator plots skip the template switch, so removing them never prompts
                ' the user.
                bQuickIndicator = oPlot.ProgID.StartsWith("VBAQuickIndicator")
                If Not bQuickIndicator Then
                    If bDisplaySwitchToCustom Then
                        SwitchToCustomIfApplicable()
                    End If
                End If

                bDeleted = RemoveTemplatePlot(oPlot)
                If bDeleted Then
                    moTemplate.Refresh()
                    moTemplate.Save()
                End If
                Exit For
            End If
        Next oPlot

        If Not bDeleted AndAlso moActiveGraph IsNot Nothing AndAlso IsPersistentGraph(moActiveGraph.Type) Then
            DeleteGraphObj(moActiveGraph)
            bDeleted = True
        End If

        If bDeleted Then
            GraphDeActivate()
            mbDirtyGraphs = True
            mbRender = True
            DeleteGraphInternal = True
        End If

    End Function

End Class
