' Handles pane layout and mouse-driven resizing, panning and zooming for the chart. Pane state
' lives in matPlotInfo (visibility, height share, plot count), indexed by chart area. Each area's
' device rectangle lives in matScales, and each plot in mcolPlots carries its PlotArea. Insert,
' remove and move shuffle entries with MoveSinglePane. When their checks pass, each then compacts
' with PanesResort, refits with FixFullPlotSize, and saves plots and pane heights to the template,
' in that order. Mouse handling first classifies a point and stores the edge pair to drag in the
' mnMouseClick* fields; ProcessMouseMovement then applies the drag using those fields.
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports ZenveLor.modConstants
Imports ZenveLor.modEnums
Imports ZenveLor.modOTError
Imports ZenveLor.modOTFunctions
Imports ZenveLor.modReportingData
Imports ZenveLor.modTypes110
Imports CyraLia.modEnums
Imports CyraLia.modFormat
Imports CyraLia.modTypes
Imports VelnoMex.modUtility
Imports VelnoMex.modUtilityMain

Partial Public Class CChart
    Implements ZenveLor.IGalmeLia
    Implements ZenveLor.IOTGraph
    Implements ZenveLor.IOTDataNotify
    Implements ZenveLor.IOTAnalyzeNotify
    Implements ZenveLor.IOTPicture
    Implements ZenveLor.IOTGraphManager
    Implements ZenveLor.IOTGraphNotify
    Implements System.IDisposable

    ''' <summary>
    ''' Yields the area's rectangle with Y1 &lt;= Y2 whatever the sign of the stored height; e.g.
    ''' fOriginY 100 with fHeight -40 gives Y1 60 and Y2 100, while fHeight 40 gives 100 and 140.
    ''' </summary>
    Private Sub GetAreaCoordinates(nArea As enuChartArea, ByRef fDevX1 As Single, ByRef fDevY1 As Single, ByRef fDevX2 As Single, ByRef fDevY2 As Single)
        'Returns area coordinates measurer from top and left
        fDevX1 = matScales(nArea).tDevScale.fOriginX
        fDevX2 = fDevX1 + matScales(nArea).tDevScale.fWidth
        If matScales(nArea).tDevScale.fHeight >= 0 Then
            fDevY1 = matScales(nArea).tDevScale.fOriginY
            fDevY2 = fDevY1 + matScales(nArea).tDevScale.fHeight
        Else
            fDevY1 = matScales(nArea).tDevScale.fOriginY + matScales(nArea).tDevScale.fHeight
            fDevY2 = fDevY1 - matScales(nArea).tDevScale.fHeight
        End If
    End Sub

    ''' <summary>
    ''' Replaces the height share of each visible plot pane and of the volume pane with their
    ''' average, so the total of those shares is unchanged; e.g. visible shares 0.1, 0.2, 0.3 and
    ''' volume 0.2 sum to 0.8, and each becomes 0.8 / 4 = 0.2. The volume pane is counted whether or
    ''' not it is visible, which also keeps the divisor at least 1.
    ''' </summary>
    Public Sub PaneSizeEqual()
        Dim sProcName As String = "PaneSizeEqual"
        Dim sCaller As String
        Dim sNativeInfo As String = String.Empty
        sCaller = guLastError.Caller
        'If there are multiple Full Graphs make each pan the same size.
        Try
            Dim nNumSizeable As Integer = 0
            Dim fHeightTotal As Single = 0
            Dim eChartArea As enuChartArea
            For eChartArea = enuChartArea.enuChartAreaPlot1 To enuChartArea.enuChartAreaPlot16
                If matPlotInfo(eChartArea).bVisible Then
                    fHeightTotal += matPlotInfo(eChartArea).fHeightPercent
                    nNumSizeable += 1
                End If
            Next eChartArea
            fHeightTotal += matPlotInfo(enuChartArea.enuChartAreaVolume).fHeightPercent
            nNumSizeable += 1
            fHeightTotal /= nNumSizeable
            For eChartArea = enuChartArea.enuChartAreaPlot1 To enuChartArea.enuChartAreaPlot16
                If matPlotInfo(eChartArea).bVisible Then
                    matPlotInfo(eChartArea).fHeightPercent = fHeightTotal
                End If
            Next eChartArea
            matPlotInfo(enuChartArea.enuChartAreaVolume).fHeightPercent = fHeightTotal
            UpdateTemplateWithPaneHeights(True)
        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            Call LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes a plot pane. Zones outside Plot1..Plot16 are ignored; otherwise the zone's plots are
    ''' terminated and dropped, the slot is hidden, and the remaining panes are compacted before
    ''' sizes and the template are updated.
    ''' </summary>
    Public Sub PaneRemove(nPlotArea As enuPCDChartZone)
        Dim sProcName As String = "PaneRemove"
        Dim sCaller As String
        Dim sNativeInfo As String = String.Empty
        sCaller = guLastError.Caller
        Try
            Dim colNewPlots As New List(Of IOTSystemPlotEx)
            Dim oPlot As IOTSystemPlotEx
            If Not (nPlotArea >= enuPCDChartZone.enuChartZonePlot1 And nPlotArea <= enuPCDChartZone.enuChartZonePlot16) Then
                Exit Sub
            End If
            For Each oPlot In mcolPlots
                If oPlot.PlotArea = nPlotArea Then
                    oPlot.Terminate(False)
                Else
                    colNewPlots.Add(oPlot)
                End If
            Next oPlot
            ' Building a new list, rather than removing items inside the For Each, avoids changing
            ' mcolPlots while it is being enumerated.
            mcolPlots = colNewPlots
            matPlotInfo(nPlotArea).bVisible = False
            matPlotInfo(nPlotArea).nNumPlots = 0
            moTemplate.RemoveColorChartPane(nPlotArea)
            ' Closes the gap left by the hidden slot by packing the visible panes into consecutive
            ' slots; the heights are then refitted and everything is saved.
            Call PanesResort()
            Call FixFullPlotSize(mfTotalUsableHeight)
            Call SavePlotsToTemplate()
            UpdateTemplateWithPaneHeights(True)
        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            Call LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)
        End Try
    End Sub
    Public Sub PaneInsert(nPlotArea As enuPCDChartZone)
        Dim sProcName As String = "PaneInsert"
        Dim sCaller As String
        Dim sNativeInfo As String = String.Empty
        sCaller = guLastError.Caller
        Try
            Dim eChartArea As enuChartArea
            ' If the last area already holds a visible pane there is no free slot, so nothing is
            ' inserted.
            If matPlotInfo(enuChartArea.enuChartAreaLast).bVisible Then
                Exit Sub
            End If
            ' Inserting at the price zone puts the new pane in Plot1, and inserting at the volume
            ' zone puts it in Plot16.
            Select Case nPlotArea
                Case enuPCDChartZone.enuChartZoneVolumePlot
                    nPlotArea = enuPCDChartZone.enuChartZonePlot16
                Case enuPCDChartZone.enuChartZonePricePlot
                    nPlotArea = enuPCDChartZone.enuChartZonePlot1
            End Select
            If nPlotArea < enuPCDChartZone.enuChartZonePlot1 Or nPlotArea > enuPCDChartZone.enuChartZonePlot16 Then
                Exit Sub
            End If
            If matPlotInfo(nPlotArea).bVisible Then
                ' If the target slot is taken, every pane from Last - 1 down to the target shifts
                ' up one slot. Walking downward moves each pane out before its own slot is
                ' overwritten; an upward walk would copy the same pane into every slot.
                For eChartArea = enuChartArea.enuChartAreaLast - 1 To nPlotArea Step -1
                    MoveSinglePane(eChartArea, eChartArea + 1)
                Next eChartArea
            End If
            matPlotInfo(nPlotArea).bVisible = True
            ' The initial share is 1 / (full plots + 4 + 1 if volume is visible); e.g. 2 full
            ' plots with volume visible give 1/7.
            matPlotInfo(nPlotArea).fHeightPercent = 1 / (mnNumFullPlots + 4 + TIIf(VolumeVisible, 1, 0))
            matPlotInfo(nPlotArea).nNumPlots = 0
            matPlotInfo(nPlotArea).colPlottable = New List(Of IZalviRo) 'clear out the list
            moTemplate.AddColorChartPane(nPlotArea)
            PanesResort()
            Call FixFullPlotSize(mfTotalUsableHeight)
            Call SavePlotsToTemplate()
            UpdateTemplateWithPaneHeights(True)
        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            Call LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)
        End Try
    End Sub
    Public Sub PaneMove(nFromPlotArea As enuPCDChartZone, nToPlotArea As enuPCDChartZone)
        Dim sProcName As String = "PaneMove"
        Dim sCaller As String
        Dim sNativeInfo As String = String.Empty
        sCaller = guLastError.Caller
        Try
            Dim nDirection As Integer
            Dim eChartArea As enuChartArea
            If Not (nFromPlotArea >= enuPCDChartZone.enuChartZonePlot1 And nFromPlotArea <= enuPCDChartZone.enuChartZonePlot16) Then
                Exit Sub
            End If
            ' A hidden source pane has nothing to move.
            If matPlotInfo(nFromPlotArea).bVisible = False Then
                Exit Sub
            End If

            Select Case nToPlotArea
                Case enuPCDChartZone.enuChartZonePricePlot
                    nToPlotArea = enuPCDChartZone.enuChartZonePlot1
                Case enuPCDChartZone.enuChartZoneVolumePlot
                    nToPlotArea = enuPCDChartZone.enuChartZonePlot16
            End Select
            If Not (nToPlotArea >= enuPCDChartZone.enuChartZonePlot1 And nToPlotArea <= enuPCDChartZone.enuChartZonePlot16) Then
                Exit Sub
            End If
            If nFromPlotArea = nToPlotArea Then
                Exit Sub
            End If
            ' +1 when moving toward higher slots and -1 toward lower ones; it also serves as the
            ' loop step.
            nDirection = TIIf(nFromPlotArea < nToPlotArea, 1, -1)
            ' The slot before the last area is used as scratch. The moving pane is parked there,
            ' each pane between source and target shifts one step back toward the source, and the
            ' parked pane is dropped into the target. E.g. Plot2 to Plot4: Plot2 goes to scratch,
            ' Plot3 to Plot2, Plot4 to Plot3, then scratch to Plot4.
            MoveSinglePane(nFromPlotArea, enuChartArea.enuChartAreaLast - 1)
            For eChartArea = nFromPlotArea + nDirection To nToPlotArea Step nDirection
                MoveSinglePane(eChartArea, eChartArea - nDirection)
            Next eChartArea
            MoveSinglePane(enuChartArea.enuChartAreaLast - 1, nToPlotArea)
            PanesResort()
            Call FixFullPlotSize(mfTotalUsableHeight)
            Call SavePlotsToTemplate()
            UpdateTemplateWithPaneHeights(True)
        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            Call LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)
        End Try
    End Sub
    ''' <summary>
    ''' Packs the visible panes from Plot1 through the volume area into consecutive slots in their
    ''' existing order. Every slot after the last filled one is then hidden and its plot count
    ''' zeroed. E.g. with only Plot1 and Plot3 visible, Plot3 moves to Plot2, and Plot3 onward are
    ''' hidden.
    ''' </summary>
    Private Sub PanesResort()
        Dim eNewArea As enuChartArea
        Dim eChartArea As enuChartArea
        eNewArea = enuChartArea.enuChartAreaPlot1
        For eChartArea = enuChartArea.enuChartAreaPlot1 To enuChartArea.enuChartAreaVolume
            If matPlotInfo(eChartArea).bVisible Then
                ' eNewArea rises at most once per step, so it never passes eChartArea; a pane
                ' already in its packed slot is left alone.
                If eChartArea > eNewArea Then
                    MoveSinglePane(eChartArea, eNewArea)
                End If
                eNewArea += 1
            End If
        Next eChartArea
        For eChartArea = eNewArea To enuChartArea.enuChartAreaVolume
            matPlotInfo(eChartArea).bVisible = False
            matPlotInfo(eChartArea).nNumPlots = 0
        Next eChartArea
    End Sub
    ''' <summary>
    ''' Retags every plot in the source zone with the target zone, calling Terminate(True) on each
    ''' first, then copies the source's matPlotInfo entry over the target's. The source entry is not
    ''' cleared; callers overwrite it with a later move or new values, or hide it in PanesResort.
    ''' </summary>
    Private Sub MoveSinglePane(nFromPlotArea As enuPCDChartZone, nToPlotArea As enuPCDChartZone)
        Dim oPlot As IOTSystemPlotEx
        For Each oPlot In mcolPlots
            If oPlot.PlotArea = nFromPlotArea Then
                oPlot.Terminate(True)
                oPlot.PlotArea = nToPlotArea
            End If
        Next oPlot
        matPlotInfo(nToPlotArea) = matPlotInfo(nFromPlotArea)
    End Sub
    ''' <summary>
    ''' Logging wrapper over AreaFromPoint; when the filter accepts an exception, the default enum
    ''' value is returned.
    ''' </summary>
    Public Function ChartZoneFromPoint(fX As Single, fY As Single) As enuPCDChartZone
        Dim sProcName As String = "ChartZoneFromPoint"
        Dim sCaller As String
        Dim sNativeInfo As String = String.Empty
        sCaller = guLastError.Caller
        Try
            ChartZoneFromPoint = AreaFromPoint(fX, fY)
        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            Call LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)
        End Try
    End Function
    ''' <summary>
    ''' Scans areas from Price to Last and returns the first one containing the point. The two
    ''' full-plot areas and any hidden plot or volume pane are skipped, so where rectangles overlap,
    ''' the area earlier in the enum wins.
    ''' </summary>
    Private Function AreaFromPoint(fX As Single, fY As Single) As enuChartArea
        Dim eChartArea As enuChartArea
        For eChartArea = enuChartArea.enuChartAreaPrice To enuChartArea.enuChartAreaLast
            If WithinArea(eChartArea, fX, fY, False) And eChartArea <> enuChartArea.enuChartAreaFullPlot And eChartArea <> enuChartArea.enuChartAreaFullPlotScale Then
                If eChartArea >= enuChartArea.enuChartAreaPlot1 And eChartArea <= enuChartArea.enuChartAreaVolume Then
                    If matPlotInfo(eChartArea).bVisible Then
                        AreaFromPoint = eChartArea
                        Exit For
                    End If
                Else
                    AreaFromPoint = eChartArea
                    Exit For
                End If
            End If
        Next eChartArea
        ' Without an Exit For the loop counter ends at Last + 1, and ZMin is returned to mean no
        ' area.
        If eChartArea > enuChartArea.enuChartAreaLast Then
            AreaFromPoint = enuChartArea.enuChartAreaZMin
        End If
        Exit Function
    End Function
    ''' <summary>
    ''' Only the price pane, the volume pane and the sixteen plot panes have draggable edges.
    ''' </summary>
    Private Function IsAreaSizeable(ByVal nMouseClickArea As enuChartArea) As Boolean
        Select Case nMouseClickArea
            Case enuChartArea.enuChartAreaPrice, enuChartArea.enuChartAreaVolume
                IsAreaSizeable = True
            Case enuChartArea.enuChartAreaPlot1 To enuChartArea.enuChartAreaPlot16
                IsAreaSizeable = True
            Case Else
                IsAreaSizeable = False
        End Select
    End Function
    ''' <summary>
    ''' True when fY lies strictly within 7 pixels of the area's bottom edge (fOriginY + fHeight),
    ''' for any area except price and dates; e.g. origin 200 and height 100 accept 293 &lt; fY &lt;
    ''' 307.
    ''' </summary>
    Private Function IsAreaBelowPrice(nMouseArea As enuChartArea, fY As Single) As Boolean
        If Not nMouseArea = enuChartArea.enuChartAreaPrice And Not nMouseArea = enuChartArea.enuChartAreaDates _
        And fY < matScales(nMouseArea).tDevScale.fOriginY + matScales(nMouseArea).tDevScale.fHeight + 7 _
        And fY > matScales(nMouseArea).tDevScale.fOriginY + matScales(nMouseArea).tDevScale.fHeight - 7 Then
            IsAreaBelowPrice = True
        Else
            IsAreaBelowPrice = False
        End If
    End Function
    ''' <summary>
    ''' Same 7-pixel test, made against the area's top edge fOriginY, for any area except volume.
    ''' </summary>
    Private Function IsAreaAboveVolume(nMouseClickArea As enuChartArea, fY As Single) As Boolean
        'Eliminates all areas below volume to the Zmin
        If Not nMouseClickArea = enuChartArea.enuChartAreaVolume _
        And fY < matScales(nMouseClickArea).tDevScale.fOriginY + 7 _
        And fY > matScales(nMouseClickArea).tDevScale.fOriginY - 7 Then
            IsAreaAboveVolume = True
        Else
            IsAreaAboveVolume = False
        End If
    End Function
    ''' <summary>
    ''' Picks the two panes that share the edge under the pointer. Near a bottom edge the pointed
    ''' pane is the lower one; near a top edge it is the upper one; ZMin in either means no edge.
    ''' The bottom test runs first, so in a pane under 14 pixels tall it wins. Returns True only
    ''' when both panes are found and no graph is active, otherwise False.
    ''' </summary>
    Private Function DeterminePanesToSize(bDetectOnly As Boolean, nMouseArea As enuChartArea, fX As Single, fY As Single) As Boolean
        Dim ePaneBelow As enuChartArea
        Dim ePaneAbove As enuChartArea
        If Not IsAreaSizeable(nMouseArea) Then
            ePaneBelow = enuChartArea.enuChartAreaZMin
            ePaneAbove = enuChartArea.enuChartAreaZMin
        ElseIf IsAreaBelowPrice(nMouseArea, fY) Then
            ePaneBelow = nMouseArea
            If ePaneBelow = enuChartArea.enuChartAreaVolume Then
                ' Above the volume pane sits Plot1 if it is shown, otherwise the price pane.
                If matPlotInfo(enuChartArea.enuChartAreaPlot1).bVisible Then
                    ePaneAbove = enuChartArea.enuChartAreaPlot1
                Else
                    ePaneAbove = enuChartArea.enuChartAreaPrice
                End If
            ElseIf ePaneBelow = enuChartArea.enuChartAreaPlot16 Then
                ePaneAbove = enuChartArea.enuChartAreaPrice
            Else
                ' The next slot up is the neighbour only if it is visible; if not, this pane is
                ' the topmost plot and borders price.
                If matPlotInfo(ePaneBelow + 1).bVisible Then
                    ePaneAbove = nMouseArea + 1
                Else
                    ePaneAbove = enuChartArea.enuChartAreaPrice
                End If
            End If
        ElseIf IsAreaAboveVolume(nMouseArea, fY) Then
            ePaneAbove = nMouseArea
            If mnNumFullPlots >= 1 Then
                If ePaneAbove = enuChartArea.enuChartAreaPrice Then
                    If mnNumFullPlots >= 1 Then
                        ' Below price sits the highest occupied plot slot, since PanesResort keeps
                        ' the visible plots packed from Plot1; e.g. with 3 full plots this is
                        ' Plot1 + 2.
                        ePaneBelow = enuChartArea.enuChartAreaPlot1 + mnNumFullPlots - 1
                    Else
                        ePaneBelow = enuChartArea.enuChartAreaVolume
                    End If
                ElseIf ePaneAbove = enuChartArea.enuChartAreaPlot1 Then
                    ' Plot1 borders volume; any other plot borders the slot one lower.
                    ePaneBelow = enuChartArea.enuChartAreaVolume
                Else
                    ePaneBelow = ePaneAbove - 1
                End If
            Else
                'No full graphs so can't change sizes
                ePaneBelow = enuChartArea.enuChartAreaVolume
            End If
        Else
            ePaneBelow = enuChartArea.enuChartAreaZMin
            ePaneAbove = enuChartArea.enuChartAreaZMin
        End If
        ' Detect-only calls leave the stored drag pair untouched.
        If Not bDetectOnly Then
            mnMouseClickBelow = ePaneBelow
            mnMouseClickAbove = ePaneAbove
        End If
        If moActiveGraph Is Nothing Then
            If Not ePaneBelow = enuChartArea.enuChartAreaZMin And Not ePaneAbove = enuChartArea.enuChartAreaZMin Then
                DeterminePanesToSize = True
            Else
                DeterminePanesToSize = False
            End If
        End If
    End Function
    ''' <summary>
    ''' Detects the divider between the price area and its scale: the pointer must be within 7
    ''' pixels either side of the scale's left edge. Title and lock areas return False at once
    ''' without touching state. With auto-adjusted margins the stored pair is cleared, even on
    ''' detect-only calls, and False is returned. Otherwise (Price, PriceScale) is stored unless
    ''' detect-only, and True is returned only if no graph is active.
    ''' </summary>
    Private Function DetermineMarginToSize(bDetectOnly As Boolean, nMouseClickArea As enuChartArea, _
      fX As Single, fY As Single) As Boolean
        Select Case nMouseClickArea
            Case enuChartArea.enuChartAreaTitle, enuChartArea.enuChartAreaTitlePure, _
            enuChartArea.enuChartAreaLockAutoScale, enuChartArea.enuChartAreaLockGroup, _
            enuChartArea.enuChartAreaLockSymbol, enuChartArea.enuChartAreaLockSynchronization, _
            enuChartArea.enuChartAreaLockTimeFrame, enuChartArea.enuChartAreaLockZoom, _
            enuChartArea.enuChartAreaLockTrade, enuChartArea.enuChartAreaLockLeftDate
                Exit Function
        End Select
        If mbAutoAdjustMargin Then
            mnMouseClickRight = enuChartArea.enuChartAreaZMin
            mnMouseClickLeft = enuChartArea.enuChartAreaZMin
        ElseIf fX > matScales(enuChartArea.enuChartAreaPriceScale).tDevScale.fOriginX - 7 And
        fX < matScales(enuChartArea.enuChartAreaPriceScale).tDevScale.fOriginX + 7 Then
            If Not bDetectOnly Then
                mnMouseClickLeft = enuChartArea.enuChartAreaPrice
                mnMouseClickRight = enuChartArea.enuChartAreaPriceScale
            End If
            If moActiveGraph Is Nothing Then
                DetermineMarginToSize = True
                Exit Function
            End If
        Else
            If Not bDetectOnly Then
                mnMouseClickLeft = enuChartArea.enuChartAreaZMin
                mnMouseClickRight = enuChartArea.enuChartAreaZMin
            End If
        End If
        Exit Function
    End Function

    ''' <summary>
    ''' Applies a drag from mfMouseX/mfMouseY to (fX, fY). Checks run in priority order: margin
    ''' drag, then pane-edge drag, then panning, price zoom or date zoom according to
    ''' mnMouseClickArea. Nothing happens in Vertedge mode. Returns True for any margin or pane
    ''' drag; otherwise it returns True only when an adjustment value actually changed.
    ''' </summary>
    Private Function ProcessMouseMovement(nButton As enuMouseButtons, ByVal fX As Single, ByVal fY As Single) As Boolean
        Dim sProcName As String = "ProcessMouseMovement"
        Dim sCaller As String
        sCaller = guLastError.Caller
        ' Determines if mouse movments results in change of chart layout or scale
        Dim bChanged As Boolean
        Dim fPriceScaleSave As Single
        Dim fPriceOffsetSave As Single
        Dim fDateScaleSave As Single
        Dim fDateOffsetSave As Single
        Dim fDateOffsetSaveLabmode As Single
        If goGlobals.Mode = enuMode.enuModeVertedge Then
            Exit Function
        End If
        ' These snapshots are compared after the branch to decide whether to raise ScaleAdjusted
        ' and release the auto-scale lock.
        fDateScaleSave = mfAdjustDateScale
        fPriceOffsetSave = mfAdjustPriceOffset
        fPriceScaleSave = mfAdjustPriceScale
        fDateOffsetSave = mfAdjustDateOffset
        fDateOffsetSaveLabmode = mfAdjustDateOffsetLabmode
        If mnMouseClickLeft <> enuChartArea.enuChartAreaZMin And mnMouseClickRight <> enuChartArea.enuChartAreaZMin Then
            ' Right Margin sizing
            mbSizingPanes = True

            ' The margin is kept as the pixel distance from the pointer to the price area's right
            ' edge, capped at 90% of the area's width; e.g. right edge 600 and width 500 with fX
            ' 100 give 500, a ratio of 1.0, so the offset becomes 450.
            mnUserPriceAreaPixelOffset = CInt((matScales(enuChartArea.enuChartAreaPrice).tDevScale.fOriginX + matScales(enuChartArea.enuChartAreaPrice).tDevScale.fWidth) - fX)
            ' The zero-width check keeps the ratio from dividing by zero.
            If Not matScales(enuChartArea.enuChartAreaPrice).tDevScale.fWidth = 0 Then
                If mnUserPriceAreaPixelOffset / matScales(enuChartArea.enuChartAreaPrice).tDevScale.fWidth > 0.9 Then
                    mnUserPriceAreaPixelOffset = CInt(0.9 * matScales(enuChartArea.enuChartAreaPrice).tDevScale.fWidth)
                End If
            End If
            bChanged = True
        ElseIf mnMouseClickBelow <> enuChartArea.enuChartAreaZMin And mnMouseClickAbove <> enuChartArea.enuChartAreaZMin Then
            ' Two Pane Sizing
            Dim fDevSum As Single
            Dim fScaleSum As Single
            mbSizingPanes = True
            ' The two panes' shares are split in proportion to where the pointer sits in their
            ' combined pixel height, which preserves their sum. E.g. shares 0.2 + 0.2 over 100 +
            ' 100 pixels, with the lower pane at origin 300 and fY 350, give (350 - 300) * 0.4 /
            ' 200 = 0.1 below and 0.3 above.
            fScaleSum = matPlotInfo(mnMouseClickBelow).fHeightPercent + matPlotInfo(mnMouseClickAbove).fHeightPercent
            fDevSum = matScales(mnMouseClickBelow).tDevScale.fHeight + matScales(mnMouseClickAbove).tDevScale.fHeight
            If Not fDevSum = 0 Then
                matPlotInfo(mnMouseClickBelow).fHeightPercent = (fY - matScales(mnMouseClickBelow).tDevScale.fOriginY) * fScaleSum / fDevSum
                ' The clamps keep the lower pane at least 20 pixels of mfTotalUsableHeight if it
                ' is volume (otherwise at least 10) and the upper pane at least 10; only the first
                ' clamp that matches is applied.
                If mnMouseClickBelow = enuChartArea.enuChartAreaVolume And matPlotInfo(mnMouseClickBelow).fHeightPercent * mfTotalUsableHeight < 20 Then
                    matPlotInfo(mnMouseClickBelow).fHeightPercent = 20 / mfTotalUsableHeight
                ElseIf matPlotInfo(mnMouseClickBelow).fHeightPercent * mfTotalUsableHeight < 10 Then
                    matPlotInfo(mnMouseClickBelow).fHeightPercent = 10 / mfTotalUsableHeight
                ElseIf (fScaleSum - matPlotInfo(mnMouseClickBelow).fHeightPercent) * mfTotalUsableHeight < 10 Then
                    matPlotInfo(mnMouseClickBelow).fHeightPercent = fScaleSum - 10 / mfTotalUsableHeight
                End If
                matPlotInfo(mnMouseClickAbove).fHeightPercent = fScaleSum - matPlotInfo(mnMouseClickBelow).fHeightPercent
                ' False pushes heights to the template during the drag without saving it on every
                ' move.
                UpdateTemplateWithPaneHeights(False)
            End If
            bChanged = True
        ElseIf mnMouseClickArea = enuChartArea.enuChartAreaPrice Then   'Picturing moving vertical scale
            If nButton = enuMouseButtons.enuLeftButton And Not goGlobals.Mode = enuMode.enuModeVerthedge Then
                ' Panning turns the vertical pixel delta into price units via the user-to-device
                ' height ratio. The horizontal delta becomes records via the visible record count
                ' (mlNumRec + mfAdjustDateScale, rounded) over the width of the dates area.
                mfAdjustPriceOffset = mfAdjustPriceOffset + matScales(enuChartArea.enuChartAreaPrice).tUserScale.fHeight * (mfMouseY - fY) / matScales(enuChartArea.enuChartAreaPrice).tDevScale.fHeight
                bChanged = (Not fPriceOffsetSave = mfAdjustPriceOffset)
                ' In lab mode the horizontal pan goes into its own separate offset.
                If Not goGlobals.Mode = enuMode.LAB_MODE And Not goGlobals.Mode = enuMode.LAB_MODE Then
                    mfAdjustDateOffset = mfAdjustDateOffset + CInt(mlNumRec + mfAdjustDateScale) * (fX - mfMouseX) / matScales(enuChartArea.enuChartAreaDates).tDevScale.fWidth
                    bChanged = bChanged Or (Not fDateOffsetSave = mfAdjustDateOffset)
                Else
                    mfAdjustDateOffsetLabmode = mfAdjustDateOffsetLabmode + CInt(mlNumRec + mfAdjustDateScale) * (fX - mfMouseX) / matScales(enuChartArea.enuChartAreaDates).tDevScale.fWidth
                    bChanged = bChanged Or (Not fDateOffsetSaveLabmode = mfAdjustDateOffsetLabmode)
                End If
            End If
        ElseIf mnMouseClickArea = enuChartArea.enuChartAreaPriceScale Then   'Picturing zooming vertical scale
            If Not goGlobals.Mode = enuMode.enuModeVerthedge Then
                If nButton = enuMouseButtons.enuLeftButton Then
                    fPriceScaleSave = mfAdjustPriceScale
                    ' Dragging up by a tenth of the price pane's height raises the scale by 0.8 *
                    ' 0.1 = 0.08; the scale is floored at -0.5.
                    mfAdjustPriceScale = mfAdjustPriceScale + 0.8 * (mfMouseY - fY) / matScales(enuChartArea.enuChartAreaPrice).tDevScale.fHeight
                    If mfAdjustPriceScale < -0.5 Then
                        mfAdjustPriceScale = -0.5
                    End If
                    bChanged = Not fPriceScaleSave = mfAdjustPriceScale
                End If
            End If
        ElseIf mnMouseClickArea = enuChartArea.enuChartAreaDates Then  'Picturing Zoom
            If Not goGlobals.Mode = enuMode.enuModeVerthedge Then
                If nButton = enuMouseButtons.enuLeftButton Then
                    fDateScaleSave = mfAdjustDateScale
                    'Changed Constant from 1000 to 500 to make vertedge zoom twice as fast
                    mfAdjustDateScale = mfAdjustDateScale + 500 * (fX - mfMouseX) / matScales(enuChartArea.enuChartAreaDates).tDevScale.fWidth
                    ' The visible record count mlNumRec + scale is kept at least 1; e.g. 200
                    ' records with scale -250 round to -50, so the scale becomes -199.
                    If CInt(mlNumRec + mfAdjustDateScale) <= 0 Then
                        mfAdjustDateScale = 1 - mlNumRec
                    End If

                    bChanged = Not fDateScaleSave = mfAdjustDateScale
                End If
            End If
        End If

        ' ScaleAdjusted fires only for date-axis changes, while the check below releases the lock
        ' for any change, price included.
        If Not fDateOffsetSave = mfAdjustDateOffset Or Not fDateScaleSave = mfAdjustDateScale Or Not fDateOffsetSaveLabmode = mfAdjustDateOffsetLabmode Then
            RaiseEvent ScaleAdjusted()
        End If
        'Detects when Labmode changed, which means the chart was dragged with the left mouse button in Verthedge mode
        If Not fDateOffsetSave = mfAdjustDateOffset Or Not fDateScaleSave = mfAdjustDateScale Or Not fDateOffsetSaveLabmode = mfAdjustDateOffsetLabmode Or Not fPriceOffsetSave = mfAdjustPriceOffset Or Not fPriceScaleSave = mfAdjustPriceScale Then
            mbLockAutoScale = False
        End If
        ProcessMouseMovement = bChanged
    End Function

    ''' <summary>
    ''' Copies pane height shares from matPlotInfo into the template. These are sixteen plot shares,
    ''' with each hidden slot given 1 / (full plots + 5), e.g. 0.125 for 3 full plots, plus the
    ''' volume share and the entry at index 2. Lab mode skips the update. The template is saved only
    ''' if bSave is True and it reports itself dirty.
    ''' </summary>
    Private Sub UpdateTemplateWithPaneHeights(ByVal bSave As Boolean)
        Dim sProcName As String = "setPaneHeights"
        Dim sCaller As String
        sCaller = guLastError.Caller
        ' Set array of chart pane height from matplotinfo into template
        Dim fPlotHeights(15) As Single
        Dim i As Integer
        For i = 0 To 15
            If matPlotInfo(enuChartArea.enuChartAreaPlot1 + i).bVisible Then
                fPlotHeights(i) = matPlotInfo(enuChartArea.enuChartAreaPlot1 + i).fHeightPercent
            Else
                fPlotHeights(i) = 1 / (mnNumFullPlots + 5)
            End If
        Next i
        If Not goGlobals.Mode = enuMode.LAB_MODE Then
            moTemplate.SetPaneHeights(matPlotInfo(enuChartArea.enuChartAreaVolume).fHeightPercent, matPlotInfo(2).fHeightPercent, 16, fPlotHeights)
        End If

        If bSave And moTemplate.Dirty Then
            Call SaveTemplate(True)
        End If
    End Sub

    ''' <summary>
    ''' Converts the crosshair point in the price area to a time value and finds its record. The
    ''' click goes to goWorld.ClickVote only when that record lies within 0..NumRec - 1 and an
    ''' analyzer is attached.
    ''' </summary>
    Private Sub ProcessMouseDownInSignalsArea(nButton As enuMouseButtons, nShift As enuKeyMasks)
        'Add Signals to Chart
        Dim fTBO As Single
        Dim fValue As Single
        Dim nRecord As Integer
        Call ConvertCoordinates(enuChartArea.enuChartAreaPrice, False, mfCrosshairsX, mfCrosshairsY, fTBO, fValue)
        nRecord = moDP.FindRecordByTBO(fTBO)
        If nRecord >= 0 And nRecord < moDP.NumRec Then
            If Not moAnalyze Is Nothing Then
                goWorld.ClickVote(nButton, nShift, nRecord, moDP, moAnalyze, mnPeriodicity, mnCompression)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Clears per-click flags; while mbAddNewGraphStart is set, the drag flag and drag start area
    ''' are kept for the graph being added.
    ''' </summary>
    Private Sub ResetFlagsMouseDown()
        mbMouseDown = False
        mbHasFocus = False
        mbSizingPanes = False
        If Not mbAddNewGraphStart Then
            mbMouseDragging = False
            mnChartAreaDragStart = enuChartArea.enuChartAreaZMin
        End If
    End Sub
    ''' <summary>
    ''' Sets the crosshair, last-move and mouse-down positions to one point, so the next movement
    ''' delta is measured from here.
    ''' </summary>
    Private Sub SaveMousePositions(fX As Single, fY As Single)
        mfCrosshairsX = fX
        mfCrosshairsY = fY
        mfMouseX = fX
        mfMouseY = fY
        mfMouseDownX = fX
        mfMouseDownY = fY
    End Sub
    ''' <summary>
    ''' Clears the selection flag on every plot; DeSelectGraphs below does the same for graphs.
    ''' </summary>
    Private Sub DeSelectPlots()
        Dim oPlot As IOTSystemPlotEx
        For Each oPlot In mcolPlots
            oPlot.Selected = False
        Next oPlot
    End Sub
    Private Sub DeSelectGraphs()
        Dim oGraph As IOTGraph
        For Each oGraph In mcolGraphs
            oGraph.Selected = False
        Next oGraph
    End Sub

    Private Function IsLeftMouseDown(nButton As enuMouseButtons) As Boolean
        IsLeftMouseDown = (nButton = enuMouseButtons.enuLeftButton)
    End Function

    ''' <summary>
    ''' True for the close, maximize, minimize and restore controls; any other area returns the
    ''' default False.
    ''' </summary>
    Private Function IsMouseClickSystemButtons(nChartArea As enuChartArea) As Boolean
        Select Case nChartArea
            Case enuChartArea.enuChartAreaControlsClose, enuChartArea.enuChartAreaControlsMaximize, _
                enuChartArea.enuChartAreaControlsMinimize, enuChartArea.enuChartAreaControlsRestore
                IsMouseClickSystemButtons = True
        End Select
    End Function
    ''' <summary>
    ''' Converts the stored mouse position from the device scale tgScale into the area's user scale,
    ''' giving a time value and a price, with mbLogScale applied.
    ''' </summary>
    Private Sub GetTBOPriceRecord(nChartArea As enuChartArea, ByRef tgScale As tScale, ByRef fTBO As Single, ByRef fPrice As Single)
        Call VelnoMex.CUtility.ScaleCoordinates(tgScale, False, matScales(nChartArea).tUserScale, mbLogScale, mfMouseX, mfMouseY, fTBO, fPrice)
        If moDP.NumRec > 0 Then
            ' A time before the first record or after the last one deactivates the active graph
            ' and marks graphs dirty. Rays, vertical lines and rectangles are the exceptions and
            ' stay active there. With no records loaded, no check is made.
            If fTBO < moDP.TBO(0) Or fTBO > moDP.TBO(moDP.NumRec - 1) Then
                If Not moActiveGraph Is Nothing Then
                    If moActiveGraph.Type = enuGraphType.enuGraphTypeRay Then
                        Exit Sub
                    ElseIf moActiveGraph.Type = enuGraphType.enuGraphTypeVLine Then
                        Exit Sub
                    ElseIf moActiveGraph.Type = enuGraphType.enuGraphTypeRectangle Then
                        Exit Sub
                    End If
                End If
                GraphDeActivate()
                mbDirtyGraphs = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns True at the first selected plot in mcolPlots, and False when none is selected or the
    ''' list is empty.
    ''' </summary>
    Private Function IsPlotSelected() As Boolean
        'IF IT IS NOT A GRAPH THEN IT MUST BE A PLOT
        Dim oPlot As IOTSystemPlotEx
        For Each oPlot In mcolPlots
            If oPlot.Selected Then
                Return True
            End If
        Next oPlot
        Return False
    End Function
End Class
