' Implements the chart's picture surface: it converts between user (data) and device coordinates,
' tests point visibility, supplies palette colors, allocates plot areas, requests redraws and
' stores default graph settings. Coordinate calls go straight to moPicture when the scale argument
' is 64 and through ConvertCoordinates for any other chart area. Each member that calls moPicture
' directly first checks it and exits early while it is Nothing. GetPlotArea and ReleasePlotArea
' keep per-slot counts in matPlotInfo, then call FixFullPlotSize so the full-sized plots share
' mfTotalUsableHeight. The public properties at the end read their fields inside an exception
' filter that logs native exception details.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports VTPatternEngine110
Imports VTGraphs110
Imports VTIndicators110
Imports ZenveLor
Imports VelnoMex
Imports VTExchangeMgr110
Imports VTVBA110
Partial Public Class CChart
    Implements ZenveLor.IGalmeLia
    Implements ZenveLor.IOTGraph
    Implements ZenveLor.IOTDataNotify
    Implements ZenveLor.IOTAnalyzeNotify
    Implements ZenveLor.IOTPicture
    Implements ZenveLor.IOTGraphManager
    Implements ZenveLor.IOTGraphNotify
    Implements IDisposable

#Region "CChart Graph Interface Members"
#Region "IOTPicture Properties"

    ''' <summary>
    ''' Only the Y result matters, so X is passed as 0. The function returns the default 0 when
    ''' there is no picture or when the value is one of the ceiling or floor markers, so callers
    ''' cannot tell those cases apart from a real device Y of 0.
    ''' </summary>
    Private Function YUserToDev(ByVal fUserY As Single, ByVal lScale As Integer) As Single Implements ZenveLor.IOTPicture.YUserToDev
        Dim fDevX As Single, fDevY As Single

        If moPicture Is Nothing Then Exit Function

        'Values at the ceiling or floor of the scale have no device location
        If fUserY = FLT_CEIL Or fUserY = FLT_FLOOR Then Exit Function

        ' A scale of 64 uses the picture's own current scaling. Any other value is cast to a chart
        ' area, and ConvertCoordinates converts against that area's scale.
        If lScale = 64 Then
            moPicture.ScaleScreenCoordinates(True, 0, fUserY, fDevX, fDevY)
        Else
            ConvertCoordinates(CType(lScale, enuChartArea), True, 0, fUserY, fDevX, fDevY)
        End If

        YUserToDev = fDevY
    End Function

    ''' <summary>
    ''' Returns False and leaves fUserX and fUserY untouched when there is no picture. Otherwise it
    ''' fills both outputs and returns True. The Boolean passed to the converters is False, which
    ''' selects the device-to-user direction; PointUserToDev passes True for the reverse.
    ''' </summary>
    Private Function PointDevToUser(ByVal fDevX As Single, ByVal fDevY As Single, ByRef fUserX As Single, ByRef fUserY As Single, ByVal PriceMagnet As Boolean, ByVal lScale As Integer) As Boolean Implements ZenveLor.IOTPicture.PointDevToUser

        If moPicture Is Nothing Then
            PointDevToUser = False
        Else
            'Make the translation from the device to the chart scales
            If lScale = 64 Then
                'Use device coordinates
                moPicture.ScaleScreenCoordinates(False, fDevX, fDevY, fUserX, fUserY)
            Else
                'Translate the x, y location into a user coordinate sets for the specified scale
                ConvertCoordinates(CType(lScale, enuChartArea), False, fDevX, fDevY, fUserX, fUserY)
            End If

            ' Success only means a picture existed. The conversion itself reports no failure.
            PointDevToUser = True
        End If

    End Function

    ''' <summary>
    ''' Mirror of PointDevToUser: the same scale-64 branch, but with the direction flag set to True.
    ''' On False the device outputs keep whatever the caller passed in.
    ''' </summary>
    Private Function PointUserToDev(ByVal fUserX As Single, ByVal fUserY As Single, ByRef fDevX As Single, ByRef fDevY As Single, ByVal bPriceMagnet As Boolean, ByVal lScale As Integer) As Boolean Implements ZenveLor.IOTPicture.PointUserToDev

        If moPicture Is Nothing Then
            PointUserToDev = False
        Else
            'If a scale is specified use it, otherwise use current value
            If lScale = 64 Then
                moPicture.ScaleScreenCoordinates(True, fUserX, fUserY, fDevX, fDevY)
            Else
                'Scale the point to something else than the current scale
                ConvertCoordinates(CType(lScale, enuChartArea), True, fUserX, fUserY, fDevX, fDevY)
            End If

            PointUserToDev = True
        End If

    End Function

    ''' <summary>
    ''' Pass-through to the picture's own conversion. With no picture the ByRef outputs are left as
    ''' the caller supplied them.
    ''' </summary>
    Private Sub ScaleScreenCoordinates(ByVal bConvertToMonitorCoordinates As Boolean, ByVal fX As Single, ByVal fY As Single, ByRef fXAdjusted As Single, ByRef fYAdjusted As Single) Implements ZenveLor.IOTPicture.ScaleScreenCoordinates
        If moPicture Is Nothing Then Exit Sub
        moPicture.ScaleScreenCoordinates(bConvertToMonitorCoordinates, fX, fY, fXAdjusted, fYAdjusted)
    End Sub

    ''' <summary>
    ''' Tests the point against the user rectangle stored for lScale in matScales. X must lie within
    ''' origin to origin+width. Y is checked according to the sign of the height. Example: with
    ''' fOriginY 100 and fHeight -50, the visible Y range is 50 to 100.
    ''' </summary>
    Private Function PointVisible(ByVal fUserX As Single, ByVal fUserY As Single, ByVal lScale As Integer) As Boolean Implements ZenveLor.IOTPicture.PointVisible

        With matScales(lScale)
            'Is X value visible?
            If fUserX >= .tUserScale.fOriginX And fUserX <= (.tUserScale.fOriginX + .tUserScale.fWidth) Then
                'Is Y visible
                If .tUserScale.fHeight > 0 Then
                    If fUserY >= .tUserScale.fOriginY And fUserY <= (.tUserScale.fOriginY + .tUserScale.fHeight) Then
                        PointVisible = True
                    End If
                Else
                    ' Negative height means the scale runs downward from the origin, so the
                    ' inequalities are reversed. A point outside either range leaves the result at
                    ' its default False.
                    If fUserY <= .tUserScale.fOriginY And fUserY >= (.tUserScale.fOriginY + .tUserScale.fHeight) Then
                        PointVisible = True
                    End If
                End If
            End If
        End With

    End Function

    ''' <summary>
    ''' Reads the byte array stored under the default-graph-settings section, keyed by the graph
    ''' type's numeric value as a string. It returns True only when data was found, so a missing
    ''' entry yields False and a Nothing vSettings.
    ''' </summary>
    Private Function GetDefaultSettings(ByVal nGraphType As ZenveLor.enuGraphType, ByRef vSettings As Object) As Boolean Implements ZenveLor.IOTPicture.GetDefaultSettings

        vSettings = goGlobals.goIni.LoadData(INI_SECT_DEF_GRAPH_SETTINGS, CStr(nGraphType), CType(Nothing, Byte()))
        'load it as a byte array.
        GetDefaultSettings = Not (vSettings Is Nothing)
        Exit Function
    End Function

    ''' <summary>
    ''' vSettings must hold a Byte array, because the CType conversion throws for any other type
    ''' before anything is saved. If the save call returns normally, the result is True.
    ''' </summary>
    Private Function SetDefaultSettings(ByVal nGraphType As ZenveLor.enuGraphType, ByRef vSettings As Object) As Boolean Implements ZenveLor.IOTPicture.SetDefaultSettings
        Dim yBuffer As Byte()

        yBuffer = CType(vSettings, Byte())

        ' The key matches the one GetDefaultSettings reads, so a saved buffer is what the next
        ' load returns for the same graph type.
        goGlobals.goIni.SaveData(INI_SECT_DEF_GRAPH_SETTINGS, CStr(nGraphType), yBuffer)
        SetDefaultSettings = True
        Exit Function
    End Function

#End Region
#Region "IOTPicture Timing Control Methods"

    ''' <summary>
    ''' Ignores graphs this chart does not hold in mcolGraphs, and all changes once the global exit
    ''' flag is set. Otherwise it forwards the change to GraphChanged.
    ''' </summary>
    Private Sub GraphChange(ByRef oGraph As ZenveLor.IOTGraph) Implements ZenveLor.IOTPicture.GraphChange

        If Not mcolGraphs.Contains(oGraph) Or goGlobals.gbExit Then Exit Sub

        Me.GraphChanged(oGraph)
        Exit Sub
    End Sub

    Private Sub GraphSelChange(ByRef oGraph As ZenveLor.IOTGraph) Implements ZenveLor.IOTPicture.GraphSelChange
        'Mark the current item as not current and erase the handles
        GraphDeActivate()

        'Make the passed item the current item and generate the selection handles
        GraphActivate(oGraph)
    End Sub

#End Region
#Region "IOTPicture Plot Interactions"

    ''' <summary>
    ''' The order matters. The chart is marked dirty, the graphs are drawn, the graph buffer is
    ''' drawn, then the broker buffers for this chart ID are drawn, and only then is the picture
    ''' refreshed, so the final refresh shows the freshly drawn layers.
    ''' </summary>
    Private Sub Refresh() Implements ZenveLor.IOTPicture.Refresh
        If moPicture Is Nothing Then Exit Sub

        SetDirty("IOTPicture_Refresh")
        DrawGraphs()
        moPicture.DrawBuffer(mlGraphBuffer)
        goBrokerManager.DrawBuffers(msChartID)
        moPicture.Refresh()
    End Sub

    ''' <summary>
    ''' enuRecalcChartAll reapplies the whole template. enuRecalcChartSystemPlot rebuilds only the
    ''' passed plot. Any other value just marks the chart dirty and refreshes it.
    ''' </summary>
    Private Sub RecalcChart(ByVal nRecalc As ZenveLor.enuRecalcChart, ByRef oPlot As ZenveLor.IOTSystemPlotEx) Implements ZenveLor.IOTPicture.RecalcChart
        If moPicture Is Nothing Then Exit Sub

        If nRecalc = ZenveLor.enuRecalcChart.enuRecalcChartAll Then
            ApplyTemplate(True, True, CChartTemplate.enuTemplateUpdate.enuAll)
        ElseIf nRecalc = ZenveLor.enuRecalcChart.enuRecalcChartSystemPlot Then
            ' The plot is terminated before it is plotted again, so its previous output is
            ' released before the new plot is produced.
            oPlot.Terminate(True)
            PlotPlotObject(oPlot)
            ' The chart is marked dirty only when the plot's child is a cloud, so other replotted
            ' system plots refresh without forcing a full redraw. The child must be a
            ' CPlottableBase or the cast throws.
            If CType(oPlot.GetChild(), ZenveLor.CPlottableBase).Cloud Then
                SetDirty("IOTPicture_RecalcChart")
            End If
            moPicture.Refresh()
        Else
            SetDirty("IOTPicture_RecalcChart")
            moPicture.Refresh()
        End If
    End Sub

#End Region
#Region "CChart - Standard Properties"

    ''' <summary>
    ''' Held internally as an enuChartArea and exposed as Integer; the setter casts without checking
    ''' the range.
    ''' </summary>
    Private Property DrawScale() As Integer Implements ZenveLor.IOTPicture.DrawScale
        Get
            'Return the enumeration for the scale which is being drawn on
            DrawScale = CType(mlDrawScale, Integer)
        End Get
        Set(ByVal Value As Integer)
            'Set the enumeration for the scale which is being drawn on
            mlDrawScale = CType(Value, enuChartArea)
        End Set
    End Property

    Private Property LineWidth() As Short Implements ZenveLor.IOTPicture.LineWidth
        Get
            LineWidth = mnLineWidth
        End Get
        Set(ByVal Value As Short)
            mnLineWidth = Value
        End Set
    End Property

    ''' <summary>
    ''' The returned colors are fixed constants, except where they follow the chart's background and
    ''' text colors.
    ''' </summary>
    Private Property PaletteColor(ByVal nPaletteIndex As ZenveLor.enuPCDPalette) As Integer Implements ZenveLor.IOTPicture.Palette
        Get
            'Return the basic palette of colors for the picture control
            Select Case nPaletteIndex
                Case ZenveLor.enuPCDPalette.enuPalAsstlines
                    Return RGB(0, 127, 0)

                Case ZenveLor.enuPCDPalette.enuPalAsstbuytag
                    Return RGB(255, 0, 0)

                Case ZenveLor.enuPCDPalette.enuPalAsstselltag
                    Return RGB(0, 0, 255)

                Case ZenveLor.enuPCDPalette.enuPalOverlayplot
                    Return RGB(0, 255, 255)

                Case ZenveLor.enuPCDPalette.enuPalBackground
                    Return mlColorBackground

                ' Only the low 24 bits of the background are compared, so any high-byte flags do
                ' not stop a gray background from getting the silver scale color.
                Case ZenveLor.enuPCDPalette.enuPalScale
                    'Use gray - if the background color is gray, use silver
                    Return modUtility.TIIf((mlColorBackground And &HFFFFFF) = &H808080, &HC0C0C0, &H808080)

                Case ZenveLor.enuPCDPalette.enuPalScaleText
                    Return mlColorText

                Case ZenveLor.enuPCDPalette.enuPalSidTxt
                    Return RGB(0, 0, 255)

                Case ZenveLor.enuPCDPalette.enuPalGraphAlert 'Marks attention location.
                    Return mlColorText

                ' Example: a background of &H000000 gives &HFFFFFF, and &H102030 gives &HEFDFCF.
                ' The mask keeps the result within 24 bits, because Not also flips the high byte.
                Case Else
                    'Use the inverse of the base color. This will handily give a highly contrasting color.
                    Return (Not mlColorBackground) And &HFFFFFF
            End Select
        End Get
        Set(ByVal Value As Integer)
            'Do not allow users to set the base palette colors
        End Set
    End Property

    Private Property PriceMagnet() As Boolean Implements ZenveLor.IOTPicture.PriceMagnet
        Get
        End Get
        Set(ByVal Value As Boolean)
        End Set
    End Property

    ''' <summary>
    ''' Returns 0 when there is no picture; AsyncSetFocus posts to this handle.
    ''' </summary>
    Private ReadOnly Property hWnd() As Integer Implements ZenveLor.IOTPicture.hWnd
        Get
            If moPicture Is Nothing Then Exit Property
            hWnd = moPicture.hWnd
        End Get
    End Property

    ''' <summary>
    ''' Returns 0 when there is no picture.
    ''' </summary>
    Private Property hDC() As Integer Implements ZenveLor.IOTPicture.hDC
        Get
            If moPicture Is Nothing Then Exit Property
            hDC = moPicture.hDC
        End Get
        Set(ByVal Value As Integer)
            Err.Raise(&H80004001, "CD3DPCD.IOTPicture_hDC (Let)", "Automation error: not implemented.")
        End Set
    End Property

    ''' <summary>
    ''' Only a negative lab-mode adjustment is subtracted, which moves the right edge to a later
    ''' TBO. Example: a right date of 500, a pixel offset of 10 and an adjustment of -3 give 500 -
    ''' 10 + 3 = 493. A zero or positive adjustment gives 490.
    ''' </summary>
    Private ReadOnly Property RightTBO() As Integer Implements ZenveLor.IOTPicture.RightTBO
        Get
            'In live, this is just the right side of the chart.
            RightTBO = mlTBORightDate - DateOffsetPixelToTBO() - CInt(modUtility.TIIf(mfAdjustDateOffsetLabmode < 0, mfAdjustDateOffsetLabmode, 0.0F))
        End Get
    End Property

    Private ReadOnly Property LeftTBO() As Integer Implements ZenveLor.IOTPicture.LeftTBO
        Get
            'In live, this is just the left side of the chart.
            LeftTBO = mlTBOLeftDate
        End Get
    End Property

#End Region
#Region "IOTPicture Public Properties"

    ''' <summary>
    ''' Maps a chart zone to the chart area index that the coordinate methods take as lScale. All
    ''' sixteen plot zones share the full-plot area, and all sixteen plot-scale zones share the
    ''' full-plot-scale area. Zones with no case stay at enuChartAreaZMin, while the stops zone
    ''' raises an error.
    ''' </summary>
    Private Function GetScale(ByVal nChartZone As ZenveLor.enuPCDChartZone) As Integer Implements ZenveLor.IOTPicture.GetScale
        Dim nArea As enuChartArea = enuChartArea.enuChartAreaZMin

        Select Case nChartZone
            Case ZenveLor.enuPCDChartZone.enuChartZonePricePlot
                nArea = enuChartArea.enuChartAreaPrice
            Case ZenveLor.enuPCDChartZone.enuChartZonePriceScale
                nArea = enuChartArea.enuChartAreaPriceScale
            Case ZenveLor.enuPCDChartZone.enuChartZoneVolumePlot
                nArea = enuChartArea.enuChartAreaVolume
            Case ZenveLor.enuPCDChartZone.enuChartZoneVolumeScale
                nArea = enuChartArea.enuChartAreaVolumeScale
            Case ZenveLor.enuPCDChartZone.enuChartZonePlot1 To ZenveLor.enuPCDChartZone.enuChartZonePlot16
                nArea = enuChartArea.enuChartAreaFullPlot
            Case ZenveLor.enuPCDChartZone.enuChartZonePlotScale1 To ZenveLor.enuPCDChartZone.enuChartZonePlotScale16
                nArea = enuChartArea.enuChartAreaFullPlotScale
            Case ZenveLor.enuPCDChartZone.enuChartZoneNone
                nArea = enuChartArea.enuChartAreaZMin
            Case ZenveLor.enuPCDChartZone.enuChartZoneStops
                Err.Raise(&H80004001, "CChart.IOTPicture_GetScale", "Automation error: enuPCDChartZone.enuChartZoneStops not implemented.")
        End Select

        GetScale = CType(nArea, Integer)
    End Function

    ''' <summary>
    ''' Copies the four rectangle values for nScale from either the user or the device scale stored
    ''' in matScales. The other scale is left untouched.
    ''' </summary>
    Private Sub GetScaleInfo(ByVal nScale As Integer, ByVal bUserScale As Boolean, ByRef fOriginX As Single, ByRef fOriginY As Single, ByRef fWidth As Single, ByRef fHeight As Single) Implements ZenveLor.IOTPicture.GetScaleInfo

        If bUserScale Then
            fOriginX = matScales(nScale).tUserScale.fOriginX
            fOriginY = matScales(nScale).tUserScale.fOriginY
            fWidth = matScales(nScale).tUserScale.fWidth
            fHeight = matScales(nScale).tUserScale.fHeight
        Else
            fOriginX = matScales(nScale).tDevScale.fOriginX
            fOriginY = matScales(nScale).tDevScale.fOriginY
            fWidth = matScales(nScale).tDevScale.fWidth
            fHeight = matScales(nScale).tDevScale.fHeight
        End If

    End Sub

    ''' <summary>
    ''' Picks the first plot slot whose count is 0, or shares slot 16 when every slot is in use. It
    ''' then raises that slot's count and makes it visible. The area value is cast straight to a
    ''' zone and the zone indexes matPlotInfo, which relies on both enumerations sharing numeric
    ''' values for the plot slots.
    ''' </summary>
    Private Function GetPlotArea(ByVal sCaption As String, ByVal nPlotType As ZenveLor.enuPlotType) As ZenveLor.enuPCDChartZone Implements ZenveLor.IOTPicture.GetPlotArea
        Dim nPlot As enuChartArea
        Dim nPlotNum As ZenveLor.enuPCDChartZone

        nPlotNum = ZenveLor.enuPCDChartZone.enuChartZoneNone

        'Loop through all of the possible plot areas to find one that is available
        For nPlot = enuChartArea.enuChartAreaPlot1 To enuChartArea.enuChartAreaPlot16
            If matPlotInfo(nPlot).nNumPlots = 0 Then
                nPlotNum = CType(nPlot, ZenveLor.enuPCDChartZone)
                Exit For
            End If
        Next

        'All of the individual plot locations are in use, make sure that the last one is available
        If nPlotNum = ZenveLor.enuPCDChartZone.enuChartZoneNone Then
            nPlotNum = ZenveLor.enuPCDChartZone.enuChartZonePlot16
        End If

        'Assign the scale's use
        With matPlotInfo(nPlotNum)
            .nNumPlots = .nNumPlots + 1
            .bVisible = True
            ' Example: with mnNumFullPlots at 3 the slot gets 1/8 = 0.125. The count is read
            ' before FixFullPlotSize runs.
            .fHeightPercent = 1.0F / (mnNumFullPlots + 5)
        End With

        'Resize the full sized plots to allow for changes in the total number of full sized plots
        FixFullPlotSize(mfTotalUsableHeight)

        Return nPlotNum
    End Function

    ''' <summary>
    ''' Values outside the sixteen plot zones are ignored. A shared slot only loses one user, and it
    ''' is cleared once its count reaches 0.
    ''' </summary>
    Private Sub ReleasePlotArea(ByVal nPlotArea As ZenveLor.enuPCDChartZone) Implements ZenveLor.IOTPicture.ReleasePlotArea
        If nPlotArea < ZenveLor.enuPCDChartZone.enuChartZonePlot1 Or _
           nPlotArea > ZenveLor.enuPCDChartZone.enuChartZonePlot16 Then
            Exit Sub
        End If

        With matPlotInfo(nPlotArea)
            .nNumPlots = .nNumPlots - 1
            ' Clamping at 0 keeps a repeated release from driving the count negative. The cleared
            ' slot gets a fresh empty plottable list and a height share of 0, so the next
            ' GetPlotArea sees it as free.
            If .nNumPlots <= 0 Then
                .nNumPlots = 0
                .bVisible = False
                .colPlottable = New List(Of ZenveLor.IZalviRo)
                .fHeightPercent = 0
            End If
        End With

        'Update the other plot locations to take advantage of the space given up by this one.
        FixFullPlotSize(mfTotalUsableHeight)

        'Update the screen
        SetDirty("IOTPicture_ReleasePlotArea")

    End Sub

#End Region
#Region "IOTPicture Timing Control Methods"

    ''' <summary>
    ''' Posts the message to the chart's own window handle instead of acting at once, so the focus
    ''' change is handled later by the window's message loop.
    ''' </summary>
    Private Sub AsyncSetFocus(ByVal lWndLostFocus As Integer) Implements ZenveLor.IOTPicture.AsyncSetFocus
        modMain.PostMessage(hWnd, 7, lWndLostFocus, 0)
    End Sub

#End Region
#Region "IOTPicture Additional Properties And Methods - From Picture Object"

    ''' <summary>
    ''' Reports left or right from mbScaleAtLeft. The setter accepts only the right position and
    ''' raises an error for any other value.
    ''' </summary>
    Private Property PriceScalePosition() As ZenveLor.enuPriceScalePosition Implements ZenveLor.IOTPicture.PriceScalePosition
        Get
            PriceScalePosition = CType(modUtility.TIIf(mbScaleAtLeft, ZenveLor.enuPriceScalePosition.enuPriceScaleLeft, ZenveLor.enuPriceScalePosition.enuPriceScaleRight), ZenveLor.enuPriceScalePosition)
        End Get
        Set(ByVal Value As ZenveLor.enuPriceScalePosition)
            If Not Value = ZenveLor.enuPriceScalePosition.enuPriceScaleRight Then Err.Raise(&H80004001, "CChart.IOTPicture_PriceScalePosition (Let)", "Automation error: not implemented.")

        End Set
    End Property

    Private Property LineStyle() As ZenveLor.enuLineStyle Implements ZenveLor.IOTPicture.LineStyle
        Get
            LineStyle = mnLineStyle
        End Get
        Set(ByVal Value As ZenveLor.enuLineStyle)
            mnLineStyle = Value
        End Set
    End Property

    Private Property MousePointer() As Integer Implements ZenveLor.IOTPicture.MousePointer
        Get

        End Get
        Set(ByVal Value As Integer)

        End Set
    End Property

    ''' <summary>
    ''' Masks the background to its low 24 bits, the same bits PaletteColor compares for the scale
    ''' color.
    ''' </summary>
    Private Property BackColor() As Integer Implements ZenveLor.IOTPicture.BackColor
        Get
            BackColor = (mlColorBackground And &HFFFFFF)
        End Get
        Set(ByVal Value As Integer)
            Err.Raise(&H80004001, "CD3DPCD.IOTPicture_BackColor", "Automation error: not implemented.")

        End Set
    End Property

    Private Property DrawMode() As ZenveLor.enuPCDDrawMode Implements ZenveLor.IOTPicture.DrawMode
        Get

        End Get
        Set(ByVal Value As ZenveLor.enuPCDDrawMode)

        End Set
    End Property

    Private Property ForeColor() As Integer Implements ZenveLor.IOTPicture.ForeColor
        Get

        End Get
        Set(ByVal Value As Integer)

        End Set
    End Property

    Private Sub DrawBitmap(ByVal Picture As Object, ByVal X As Single, ByVal Y As Single, ByVal Width As Single, ByVal Height As Single, ByVal TransparentColor As Object) Implements ZenveLor.IOTPicture.DrawBitmap
        Err.Raise(&H80004001, "CD3DPCD.IOTPicture_DrawBitmap", "Automation error: not implemented.")
    End Sub

    Private Property PlotCaption(ByVal nPlotArea As ZenveLor.enuPCDChartZone) As String Implements ZenveLor.IOTPicture.PlotCaption
        Get
            Err.Raise(&H80004001, "CD3DPCD.IOTPicture_PlotCaption", "Automation error: not implemented.")
        End Get
        Set(ByVal Value As String)
            Err.Raise(&H80004001, "CD3DPCD.IOTPicture_PlotCaption", "Automation error: not implemented.")
        End Set
    End Property

    Private Sub CancelGraph(ByVal Graph As ZenveLor.IOTGraph) Implements ZenveLor.IOTPicture.CancelGraph
        Err.Raise(&H80004001, "CD3DPCD.IOTPicture_CancelGraph", "Automation error: not implemented.")
    End Sub

    Private Property CurrentX() As Single Implements ZenveLor.IOTPicture.CurrentX
        Get
            Err.Raise(&H80004001, "CD3DPCD.IOTPicture_CurrentX", "Automation error: not implemented.")
        End Get
        Set(ByVal Value As Single)
            Err.Raise(&H80004001, "CD3DPCD.IOTPicture_CurrentX", "Automation error: not implemented.")
        End Set
    End Property

    Private Property CurrentY() As Single Implements ZenveLor.IOTPicture.CurrentY
        Get
            Err.Raise(&H80004001, "CD3DPCD.IOTPicture_CurrentY", "Automation error: not implemented.")
        End Get
        Set(ByVal Value As Single)
            Err.Raise(&H80004001, "CD3DPCD.IOTPicture_CurrentY", "Automation error: not implemented.")
        End Set
    End Property

    Private Sub SetCrossHairs(ByVal bVisible As Boolean, ByVal lX As Integer) Implements ZenveLor.IOTPicture.SetCrossHairs
        Err.Raise(&H80004001, "CD3DPCD.IOTPicture_SetCrossHairs", "Automation error: not implemented.")
    End Sub

    Private Property FillColor() As Integer Implements ZenveLor.IOTPicture.FillColor
        Get
            Err.Raise(&H80004001, "CD3DPCD.IOTPicture_FillColor", "Automation error: not implemented.")
        End Get
        Set(ByVal Value As Integer)
            Err.Raise(&H80004001, "CD3DPCD.IOTPicture_FillColor", "Automation error: not implemented.")
        End Set
    End Property

    Private Property FillStyle() As ZenveLor.enuFillStyle Implements ZenveLor.IOTPicture.FillStyle
        Get
            Err.Raise(&H80004001, "CD3DPCD.IOTPicture_FillStyle", "Automation error: not implemented.")
        End Get
        Set(ByVal Value As ZenveLor.enuFillStyle)
            Err.Raise(&H80004001, "CD3DPCD.IOTPicture_FillStyle", "Automation error: not implemented.")
        End Set
    End Property

    Private Property TextAlign() As Integer Implements ZenveLor.IOTPicture.TextAlign
        Get
            Err.Raise(&H80004001, "CD3DPCD.IOTPicture_TextAlign", "Automation error: not implemented.")
        End Get
        Set(ByVal Value As Integer)
            Err.Raise(&H80004001, "CD3DPCD.IOTPicture_TextAlign", "Automation error: not implemented.")
        End Set
    End Property

    Private Property UseClip() As Boolean Implements ZenveLor.IOTPicture.UseClip
        Get

        End Get
        Set(ByVal Value As Boolean)

        End Set
    End Property

    Private Property BufferDrawing() As Boolean Implements ZenveLor.IOTPicture.BufferDrawing
        Get
            Err.Raise(&H80004001, "CD3DPCD.IOTPicture_BufferDrawing", "Automation error: not implemented.")
        End Get
        Set(ByVal Value As Boolean)
            Err.Raise(&H80004001, "CD3DPCD.IOTPicture_BufferDrawing", "Automation error: not implemented.")
        End Set
    End Property

    Private Function Create3DIdentityScale() As Integer Implements ZenveLor.IOTPicture.Create3DIdentityScale
        Err.Raise(&H80004001, "CChart.IOTPicture_Create3DIdentityScale", "Automation error: not implemented.")
    End Function

#End Region
#End Region
#Region "CChart - Public Properties"

    ''' <summary>
    ''' The four public properties below share one pattern: the read runs inside a Try whose
    ''' exception filter collects native exception details into sNativeInfo. Only when the filter
    ''' accepts the exception is it logged and the property returns its default. Otherwise the
    ''' exception propagates.
    ''' </summary>
    Public ReadOnly Property Dirty() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' Reports whether the chart is flagged for rendering.
                Dirty = mbRender
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Adds one mnFIBAREAWIDTHPX strip for each term whose Fibonacci levels the pattern manager has
    ''' enabled. Example: with short and long enabled and medium off, the result is twice
    ''' mnFIBAREAWIDTHPX. With none enabled it is 0.
    ''' </summary>
    Public ReadOnly Property FibonacciWidth() As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Dim nWidth As Integer
            Try
                'Reserve room for each term whose Fibonacci levels are shown
                If modMain.goPatternMgr.FibonacciEnabled(ZenveLor.enuTerm.enuTermShort) Then
                    nWidth = mnFIBAREAWIDTHPX
                End If
                If modMain.goPatternMgr.FibonacciEnabled(ZenveLor.enuTerm.enuTermMedium) Then
                    nWidth = nWidth + mnFIBAREAWIDTHPX
                End If
                If modMain.goPatternMgr.FibonacciEnabled(ZenveLor.enuTerm.enuTermLong) Then
                    nWidth = nWidth + mnFIBAREAWIDTHPX
                End If
                FibonacciWidth = nWidth
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property ChevronWidth() As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ChevronWidth = mnCHEVRONWIDTHPX
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The left edge is the device X origin of scale 0 in matScales.
    ''' </summary>
    Public ReadOnly Property Left() As Single
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Left = matScales(0).tDevScale.fOriginX
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

#End Region
End Class
