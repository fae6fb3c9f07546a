#If  TWNEWS10 <> -1 Then
Imports ZenveLor
Imports ADODB
Imports VelnoMex
Imports VelnoMex.CUtility
Imports CyraLia.CMoneyZoneChart.enuChartArea

Friend Class CMoneyZoneChart
    Implements ZenveLor.IOTGraph

#Region "Constant Definitions"
    'Number of plots
    Friend Const mnNUMPLOTS As Integer = 3
    'Constants for sizing
    Const mfSMALLESTWIDTH As Single = 130 ' Smallest acceptable width is 125, arbitrarily set at 130
    Const mfSMALLESTHEIGHT As Single = 150 ' Smallest acceptable height is 80, arbitrarily set at 150
    Const mfLeftMargin As Single = 5
    Const mfRightMargin As Single = 5
#End Region 'Constant Definitions

#Region "Variable Definitions"
    Private moPicture As IOTPicture
    Private mbRender As Boolean
    Private mbDirty As Boolean
    Private msReason As String
    Private mbVisible As Boolean
    ''' <summary>
    ''' Each buffer array holds one handle per plot, indexed by plot number. The handles are
    ''' created in IOTGraph_Initialize and set to 0 in IOTGraph_Terminate.
    ''' </summary>
    Private manBackBuffer() As Integer 'Back buffer for dividers, scale and names --> for 3 plots
    Private manTPOBuffer() As Integer 'Backbuffer for TPOs ---> for 3 plots
    Private manTPOScaleBuffer() As Integer 'Backbuffer for TPO scale ----> for 3 plots
    Private manCountScaleBuffer() As Integer 'Backbuffer for Count scale ----> for 3 plots
    Private manTitleBuffer() As Integer 'Backbuffer for Titles ----> for 3 plots
    Private manBarBuffer() As Integer 'Backbuffer for bars ---> for bar chart
    'Screen scales
    Private mlNumScales As Integer
    Private matScales() As TypeUserScale
    Private manTPOScale() As Integer 'the scales for TPO
    Private manTPOScaleScale() As Integer 'the scales for TPO Scale
    Private manBarScale() As Integer 'the scales for bars
    'charting coord.
    Dim mfOnePixelSizeX As Single 'width for 1 pixel
    Dim mfOnePixelSizeY As Single 'height for 1 pixel
    'Modular Variables
    Dim moDP As ZenveLor.COTDPBase
    Private masTitle() As String ' For the 3 plot titles from user card settings

    ''' <summary>
    ''' Keyed by plot number 0 to 2, each value being that plot's prices in ascending order.
    ''' </summary>
    Private mcolRange As SortedList(Of Integer, Single()) 'Range of values
    Private mcolTicks As SortedList(Of Integer, Single()) 'Ticks for each price
    Private mcolVAPTicks As SortedList(Of Integer, Single()) 'Ticks for VAP for each price
    ''' <summary>
    ''' These hold indices into the matching plot's range array, not prices.
    ''' </summary>
    Private manValueRangeLow() As Integer
    Private manValueRangeHigh() As Integer
    Private manValueLine() As Integer
    Private manStartRec() As Integer
    Private manEndRec() As Integer
    'Card Settings
    Dim mbDisplayChart As Boolean
    Dim mbDisplayVAP As Boolean
    'Defaul Card Settings
    Dim moFont As stdole.Font
    Dim moColorValueLine As System.Drawing.Color
    Dim moColorValueArea As System.Drawing.Color
    Dim moColorNormal As System.Drawing.Color
    Dim moColorBackground As System.Drawing.Color
    Dim moColorTitle As System.Drawing.Color
    Dim moColorLabel As System.Drawing.Color
    Dim moColorLabelBackground As System.Drawing.Color
    Dim moColorDivider As System.Drawing.Color
    Dim moColorPriceBarEdgeUp As System.Drawing.Color
    Dim moColorPriceBarEdgeDown As System.Drawing.Color
    Dim moColorVAPOutline As System.Drawing.Color
#End Region ' Variable Definitions

#Region "Drawing Area Constants"
    'This enumeration contains the names of the rectangular areas
    'in which this object will draw.
    Enum enuChartArea
        ''' <summary>
        ''' enuChartAreaZMin and enuChartAreaWholeArea are both 0. Each per-plot group is a base
        ''' value plus the plot index 0 to 2, so the three members of a group must stay
        ''' consecutive.
        ''' </summary>
        enuChartAreaZMin = 0
        enuChartAreaWholeArea = 0
        enuChartAreaWholeArea0 = 1
        enuChartAreaWholeArea1 = 2
        enuChartAreaWholeArea2 = 3
        enuChartAreaPrice0 = 4
        enuChartAreaPrice1 = 5
        enuChartAreaPrice2 = 6
        enuChartAreaScale0 = 7
        enuChartAreaScale1 = 8
        enuChartAreaScale2 = 9
        enuChartAreaCountScale0 = 10
        enuChartAreaCountScale1 = 11
        enuChartAreaCountScale2 = 12
        enuChartAreaTitle0 = 13
        enuChartAreaTitle1 = 14
        enuChartAreaTitle2 = 15
        enuChartAreaBars0 = 16
        enuChartAreaBars1 = 17
        enuChartAreaBars2 = 18
        enuChartAreaGDIDeviceCoordinates = 19
        enuChartAreaZMax = 20
    End Enum

#End Region 'Drawing Area Constants

#Region "Framework Constructor and Initialize"

    ''' <summary>
    ''' Sets up the 21 area scales, the default font and a 200 by 200 starting area.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        ' Without goGlobals nothing below is allocated, and Move then returns at once because
        ' matScales is Nothing.
        If goGlobals Is Nothing Then
            Exit Sub
        End If

        ' ZMax - ZMin + 1 gives 21 entries, indexed 0 to 20.
        mlNumScales = enuChartArea.enuChartAreaZMax - enuChartArea.enuChartAreaZMin + 1

        ReDim matScales(mlNumScales - 1)
        For lScaleNum As Integer = 0 To (mlNumScales - 1)
            matScales(lScaleNum).bUseThisScale = False
        Next

        moFont = New OleAut.StdFont()
        moFont.Name = "Arial"
        moFont.Size = 8
        moFont.Bold = True

        mbVisible = True 'Start visible
        Move(0, 0, 200, 200)

        mfOnePixelSizeX = 1
        mfOnePixelSizeY = 1
        SetDirty("Class_Initialize")

        ReDim masTitle(mnNUMPLOTS - 1) 'Titles
        mcolRange = New SortedList(Of Integer, Single())
        mcolTicks = New SortedList(Of Integer, Single())
        mcolVAPTicks = New SortedList(Of Integer, Single())

        ReDim manValueRangeLow(mnNUMPLOTS - 1)
        ReDim manValueLine(mnNUMPLOTS - 1)
        ReDim manValueRangeHigh(mnNUMPLOTS - 1)
        ReDim manStartRec(mnNUMPLOTS - 1)
        ReDim manEndRec(mnNUMPLOTS - 1)
    End Sub

#End Region 'Framework Constructor and Initialize

#Region "IOTGraph"

#Region "IOTGraph: Properties"

    Private ReadOnly Property IOTGraph_Name() As String Implements IOTGraph.Name
        Get
            ' Uses plot 0's title. Before Initialize sets it, the name is just the prefix.
            IOTGraph_Name = "Money Zone: " + masTitle(0)
        End Get
    End Property

    Private ReadOnly Property IOTGraph_PictureObject() As IOTPicture Implements IOTGraph.PictureObject
        Get
            IOTGraph_PictureObject = moPicture
        End Get
    End Property

    Private ReadOnly Property IOTGraph_Type() As enuGraphType Implements IOTGraph.Type
        Get
            IOTGraph_Type = enuGraphType.enuGraphTypeChart
        End Get
    End Property

    Private ReadOnly Property IOTGraph_Dirty() As Boolean Implements IOTGraph.Dirty
        Get
            ' This reports mbRender, not mbDirty. Draw sets mbRender to False after every
            ' paint.
            IOTGraph_Dirty = mbRender
        End Get
    End Property

    ''' <summary>
    ''' &amp;H80004001 is the COM E_NOTIMPL code, raised for members this chart does not
    ''' support.
    ''' </summary>
    Private Property IOTGraph_DataObject() As IOTDP Implements IOTGraph.DataObject
        Get
            Err.Raise(&H80004001, "CChart.IOTGraph_DataObject (Get)", "Automation error: not implemented.")
        End Get
        Set(ByVal Value As IOTDP)
            Err.Raise(&H80004001, "CChart.IOTGraph_DataObject (Set)", "Automation error: not implemented.")
        End Set
    End Property

    Private ReadOnly Property IOTGraph_IsEmpty() As Boolean Implements IOTGraph.IsEmpty
        Get
            Err.Raise(&H80004001, "CChart.IOTGraph_IsEmpty", "Automation error: not implemented.")
        End Get
    End Property

    Private Property IOTGraph_GraphScale() As Integer Implements IOTGraph.GraphScale
        Get
            Err.Raise(&H80004001, "CChart.IOTGraph_GraphScale (Get)", "Automation error: not implemented.")
        End Get
        Set(ByVal Value As Integer)
            Err.Raise(&H80004001, "CChart.IOTGraph_GraphScale (Set)", "Automation error: not implemented.")
        End Set
    End Property

    Private Property IOTGraph_Selected() As Boolean Implements IOTGraph.Selected
        Get
            Err.Raise(&H80004001, "CChart.IOTGraph_Selected (Get)", "Automation error: not implemented.")
        End Get
        Set(ByVal Value As Boolean)
            Err.Raise(&H80004001, "CChart.IOTGraph_Selected (Set)", "Automation error: not implemented.")
        End Set
    End Property

#End Region 'IOTGraph: Properties

#Region "IOTGraph: Methods"


    ''' <summary>
    ''' The arguments are not used. Layout comes from the whole-area device scale set by Move.
    ''' </summary>
    Private Sub IOTGraph_Draw(ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal lStartRec As Integer, ByVal lEndRec As Integer) Implements IOTGraph.Draw
        ' A Static local in an instance method is kept per instance between calls. It starts
        ' False, so a change in data presence in either direction marks the chart dirty.
        Static mbHadData As Boolean

        'Added error proofing code
        If moPicture Is Nothing Then Exit Sub

        'if there are dramatically reduced dimension, don't render the ZOV at all - we'll just wing this...
        If matScales(0).tDevScale.fWidth < mfSMALLESTWIDTH / 3 Or matScales(0).tDevScale.fHeight < mfSMALLESTHEIGHT / 3 Then Exit Sub

        'Hide and show chart according to mbVisible (where value taken from user settings)
        If Not mbVisible Then Exit Sub

        'Test for new DP status change
        Dim bHasData As Boolean

        ' Data counts as present only when plot 2 has a non-empty range. That decides between
        ' DrawChart and DrawChartNoData for all three panels.
        If (mcolRange IsNot Nothing) AndAlso mcolRange.Count > 0 AndAlso mcolRange.Item(2) IsNot Nothing AndAlso mcolRange.Item(2).Length > 0 Then bHasData = True
        ' Switching between the data and no-data layouts needs the buffers rebuilt, because
        ' both layouts draw into the same buffers.
        If mbHadData <> bHasData Then
            SetDirty("IOTGraph_Draw: DP status changed")
        End If
        mbHadData = bHasData

        moPicture.BufferDrawing = True
        moPicture.LineStyle = enuLineStyle.enuLSTransparent 'Transparent lines
        moPicture.SetGraphFont(moFont)

        If bHasData Then
            DrawChart(matScales(0).tDevScale.fOriginX, matScales(0).tDevScale.fOriginY, matScales(0).tDevScale.fWidth, matScales(0).tDevScale.fHeight)
        Else
            DrawChartNoData(matScales(0).tDevScale.fOriginX, matScales(0).tDevScale.fOriginY, matScales(0).tDevScale.fWidth, matScales(0).tDevScale.fHeight)
        End If

        ' Only mbRender is cleared here; mbDirty is cleared by the draw routine that rebuilt
        ' the buffers.
        mbRender = False
    End Sub

    ''' <summary>
    ''' Creates six buffers per plot. Bars go on the top z-order and backgrounds on the back, so
    ''' bars always paint over the profile.
    ''' </summary>
    Private Sub IOTGraph_Initialize(ByVal oPicture As IOTPicture, ByVal oGraphManager As IOTGraphManager, ByVal oDP As IOTDP) Implements IOTGraph.Initialize
        moPicture = oPicture
        SetDirty("IOTGraph_Initialize")

        ReDim manBackBuffer(mnNUMPLOTS - 1)
        ReDim manTPOBuffer(mnNUMPLOTS - 1)
        ReDim manTPOScaleBuffer(mnNUMPLOTS - 1)
        ReDim manCountScaleBuffer(mnNUMPLOTS - 1)
        ReDim manTitleBuffer(mnNUMPLOTS - 1)
        ReDim manBarBuffer(mnNUMPLOTS - 1)

        For lBuffers As Integer = 0 To mnNUMPLOTS - 1
            'Back buffer for background
            manBackBuffer(lBuffers) = moPicture.CreateBuffer(Me, enuZOrder.enuZOrderBack, "BackBuffer_" & lBuffers)
            'Front buffer for TPO
            manTPOBuffer(lBuffers) = moPicture.CreateBuffer(Me, enuZOrder.enuZOrderMiddle, "FrontBuffer_" & lBuffers)
            'Front buffer for TPO Values
            manTPOScaleBuffer(lBuffers) = moPicture.CreateBuffer(Me, enuZOrder.enuZOrderMiddle, "TPOValueBuffer_" & lBuffers)
            'Front buffer for Count Scale Values
            manCountScaleBuffer(lBuffers) = moPicture.CreateBuffer(Me, enuZOrder.enuZOrderMiddle, "CountScaleBuffer_" & lBuffers)
            'Front buffer for Titles
            manTitleBuffer(lBuffers) = moPicture.CreateBuffer(Me, enuZOrder.enuZOrderMiddle, "TitleBuffer_" & lBuffers)
            'Bar buffers
            manBarBuffer(lBuffers) = moPicture.CreateBuffer(Me, enuZOrder.enuZOrderFront, "BarBuffer_" & lBuffers)
        Next


        mbVisible = True

    End Sub
    Private Sub IOTGraph_Terminate() Implements IOTGraph.Terminate
        mbVisible = False

        'Added error-proofing code to check for moPicture = Nothing
        If moPicture IsNot Nothing Then
            For lBuffers As Integer = 0 To mnNUMPLOTS - 1
                moPicture.DestroyBuffer(manBackBuffer(lBuffers))
                moPicture.DestroyBuffer(manTPOBuffer(lBuffers))
                moPicture.DestroyBuffer(manTPOScaleBuffer(lBuffers))
                moPicture.DestroyBuffer(manCountScaleBuffer(lBuffers))
                moPicture.DestroyBuffer(manTitleBuffer(lBuffers))
                moPicture.DestroyBuffer(manBarBuffer(lBuffers))
                ' Handles are zeroed after they are destroyed, so no stale handle stays in the
                ' arrays.
                manBackBuffer(lBuffers) = 0
                manTPOBuffer(lBuffers) = 0
                manTPOScaleBuffer(lBuffers) = 0
                manCountScaleBuffer(lBuffers) = 0
                manTitleBuffer(lBuffers) = 0
                manBarBuffer(lBuffers) = 0
            Next
        End If

    End Sub

    Private Sub IOTGraph_Move(ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single) Implements IOTGraph.Move
        Move(fX, fY, fWidth, fHeight)
    End Sub

    Private Function IOTGraph_Delete(ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean Implements IOTGraph.Delete
        IOTGraph_Delete = False
    End Function

    Private Sub IOTGraph_Refresh() Implements IOTGraph.Refresh
        SetDirty("IOTGraph_Refresh")
    End Sub

    ''' <summary>
    ''' The input handlers return the default False, so input is never reported as handled here.
    ''' </summary>
    Public Function KeyDown(ByVal nKeyCode As Short, ByVal nShift As enuKeyMasks) As Boolean Implements IOTGraph.KeyDown
    End Function

    Public Function DblClick(ByVal fX As Single, ByVal fY As Single, ByVal Ori_X As Single, ByVal Ori_Y As Single, ByVal Width As Single, ByVal Height As Single) As Boolean Implements IOTGraph.DblClick
    End Function

    Public Function MouseDown(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal Ori_X As Single, ByVal Ori_Y As Single, ByVal Width As Single, ByVal Height As Single) As Boolean Implements IOTGraph.MouseDown
    End Function

    Public Function MouseMove(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal Ori_X As Single, ByVal Ori_Y As Single, ByVal Width As Single, ByVal Height As Single) As Boolean Implements IOTGraph.MouseMove
    End Function

    Public Function MouseScroll(ByVal bScrollUp As Boolean, ByVal nKey As Short, ByVal fX As Single, ByVal fY As Single, ByVal Ori_X As Single, ByVal Ori_Y As Single) As Boolean Implements IOTGraph.MouseScroll
    End Function

    Public Function MouseUp(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal Ori_X As Single, ByVal Ori_Y As Single, ByVal Width As Single, ByVal Height As Single) As Boolean Implements IOTGraph.MouseUp
    End Function

    Private Function IOTGraph_DoSettings(ByVal oParent As Object) As Boolean Implements IOTGraph.DoSettings
        Err.Raise(&H80004001, "CChart.IOTGraph_DoSettings", "Automation error: not implemented.")
    End Function

    Private Sub IOTGraph_SetProperties(ByVal PropId As Short, ByVal vProp As Object) Implements IOTGraph.SetProperties
        Err.Raise(&H80004001, "CChart.IOTGraph_Properties (Let)", "Automation error: not implemented.")
    End Sub

    Private Function IOTGraph_GetProperties(ByVal PropId As Short) As Object Implements IOTGraph.GetProperties
        Err.Raise(&H80004001, "CChart.IOTGraph_Properties (Get)", "Automation error: not implemented.")
    End Function

    Private Sub IOTGraph_SetSettings(ByVal vSettings As Object) Implements IOTGraph.SetSettings
        Err.Raise(&H80004001, "CChart.IOTGraph_Settings (Set)", "Automation error: not implemented.")
    End Sub

    Private Function IOTGraph_GetSettings() As Object Implements IOTGraph.GetSettings
        Err.Raise(&H80004001, "CChart.IOTGraph_Settings (Get)", "Automation error: not implemented.")
    End Function

    Private Sub IOTGraph_SetTag(ByVal VTag As Object) Implements IOTGraph.SetTag
        Err.Raise(&H80004001, "CChart.IOTGraph_Tag (Set)", "Automation error: not implemented.")
    End Sub

    Private Function IOTGraph_GetTag() As Object Implements IOTGraph.GetTag
        Err.Raise(&H80004001, "CChart.IOTGraph_Tag (Get)", "Automation error: not implemented.")
    End Function

    Private Function IOTGraph_IsOutdated(ByVal oDP As IOTDP, ByVal dMinX As Date, ByVal dMaxX As Date, ByVal fY1 As Single, ByVal fX1 As Single, ByVal fX2 As Single, ByVal fY2 As Single) As Boolean Implements IOTGraph.IsOutdated
        Err.Raise(&H80004001, "CChart.IOTGraph_IsOutdated (Get)", "Automation error: not implemented.")
    End Function

#End Region 'IOTGraph: Methods

#End Region 'IOTGraph

#Region "Chart Specific Methods"
    ''' <summary>
    ''' Stores one plot's data; nPlot must be 0, 1 or 2. afRange must be in ascending price
    ''' order. afTicks and afVAPTicks are indexed in parallel with afRange, and the three value
    ''' indices point into afRange. This does not call SetDirty, so new data shows only after
    ''' something else marks the chart dirty.
    ''' </summary>
    Friend Sub Initialize(ByVal oDP As COTDPBase, ByVal nPlot As Integer, ByVal sTitle As String, ByVal afRange() As Single, ByVal afTicks() As Single, ByVal afVAPTicks() As Single, ByVal nValueRangeLow As Integer, ByVal nValueLine As Integer, ByVal nValueRangeHigh As Integer, ByVal nStartRec As Integer, ByVal nEndRec As Integer)

        moDP = oDP
        masTitle(nPlot) = sTitle
        ' Assigning through Item adds the key if it is missing and replaces it if present.
        mcolRange.Item(nPlot) = afRange
        mcolTicks.Item(nPlot) = afTicks
        mcolVAPTicks.Item(nPlot) = afVAPTicks

        manValueRangeLow(nPlot) = nValueRangeLow
        manValueLine(nPlot) = nValueLine 'help to center the VAP to the current price
        manValueRangeHigh(nPlot) = nValueRangeHigh
        manStartRec(nPlot) = nStartRec
        manEndRec(nPlot) = nEndRec

    End Sub

#Region "Draw"

    ''' <summary>
    ''' Lays out the panels on a unit price axis and centres a message in each panel wide enough
    ''' for it.
    ''' </summary>
    Private Sub DrawChartNoData(ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single)
        'Labels with "No data to display" when data is not available
        Dim fBarWidth As Single
        Dim fMinPrice As Single
        Dim fMaxPrice As Single
        Dim sMessage As String
        Dim fWidthofText As Single

        If mbDirty Then
            ' With fMinPrice left at 0, the price axis runs from 0 to 1 (-0.01 to 1.01 after
            ' padding), so (0.5, 0.5) is the panel centre.
            fMaxPrice = 1
            fBarWidth = 1
            'calculate the pos of the area
            CalculateAreas(fX, fY, fWidth, fHeight, fMinPrice, fMaxPrice, 0, 1)
            ' create the scales of the picture
            CreatePictureScales()

            'Draw into the back buffer
            For k As Integer = 0 To mnNUMPLOTS - 1
                ' fill the background and dividers onto the background buffer
                moPicture.ClearBuffer(manBackBuffer(k))
                moPicture.ClearBuffer(manTPOBuffer(k))
                moPicture.ClearBuffer(manTPOScaleBuffer(k))
                moPicture.ClearBuffer(manCountScaleBuffer(k))
                moPicture.ClearBuffer(manTitleBuffer(k))
                moPicture.ClearBuffer(manBarBuffer(k))
                'Ready for the drawing
                'Drawing No Historical Data Available
                If ((matScales(enuChartArea.enuChartAreaWholeArea0 + k).tDevScale.fWidth > 0) And (matScales(enuChartArea.enuChartAreaWholeArea0 + k).tDevScale.fHeight > 0)) Then

                    'Draw the divider on background with position 4 + i
                    moPicture.EnableBuffer(manBackBuffer(k), True, 0)
                    DrawDividers(matScales(enuChartArea.enuChartAreaPrice0 + k).tDevScale.fOriginX, matScales(enuChartArea.enuChartAreaPrice0 + k).tDevScale.fOriginY, matScales(enuChartArea.enuChartAreaPrice0 + k).tDevScale.fWidth, matScales(enuChartArea.enuChartAreaPrice0 + k).tDevScale.fHeight)
                    'draw the title in the title buffer
                    DrawTitle(k, True)
                    ' Print message here
                    sMessage = TL("No Historical Data Available")

                    'when there are as many dimensions as possible, guarantee that there will be ample space to 
                    ' draw the widest data x ticks
                    fWidthofText = moPicture.TextWidth(sMessage)
                    ' Allow a 25 pixels margin.
                    If fWidthofText + 25 < matScales(enuChartArea.enuChartAreaPrice0 + k).tDevScale.fWidth Then
                        'Drawing No Historical Data Available
                        RenderText(enuChartArea.enuChartAreaPrice0 + k, sMessage, 0.5, 0.5, ReverseColor(moColorTitle.ToArgb()), 0 - fWidthofText / 2, 0, enuTextFormat.enuTextFormatLeftTop)
                    End If
                End If
            Next

            'draw the Rectanggle on background with position 0
            moPicture.EnableBuffer(manBackBuffer(0), True, 0)
            ' The bevelled box is drawn after all the panels, on plot 0's back buffer, so it
            ' frames all three panels.
            DrawBox(matScales(0).tDevScale.fOriginX, matScales(0).tDevScale.fOriginY, matScales(0).tDevScale.fWidth, matScales(0).tDevScale.fHeight)
            ' The cached buffers are reused on later paints until something calls SetDirty.
            mbDirty = False
        End If

        'On the other hand, Done twice for flicker-free paint.
        For k As Integer = 0 To mnNUMPLOTS - 1
            moPicture.DrawBuffer(manBackBuffer(k))
            moPicture.DrawBuffer(manTPOBuffer(k))
            moPicture.DrawBuffer(manTPOScaleBuffer(k))
            moPicture.DrawBuffer(manCountScaleBuffer(k))
            moPicture.DrawBuffer(manTitleBuffer(k))
            moPicture.DrawBuffer(manBarBuffer(k))
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds every buffer only when dirty, then composites the cached buffers on every call.
    ''' </summary>
    Private Sub DrawChart(ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single)

        'define variables
        Dim fBarWidth As Single
        Dim fMinPrice As Single
        Dim fMaxPrice As Single
        Dim bFirstLoop As Boolean = True
        ' Declare variable of data arrays
        Dim alNumVertices() As Integer
        Dim alNumLines() As Integer

        Dim lNumRecs As Integer
        Dim lStartRec As Integer 'the first record for DP to grab data from to draw
        Dim lEndRec As Integer 'the last record for DP to grab data from to draw
        Dim fFirstPlotEndTime As Single
        Dim sMessage As String
        Dim fWidthofText As Single
        'Check to see if the max and min need to be calculated
        If mbDirty Then
            'calculate the max and min price range from DP
            For lPlotID As Integer = 0 To mnNUMPLOTS - 1
                ' Plots whose range was set to Nothing add nothing to the shared price axis.
                ' All three panels use the same minimum and maximum, so their rows line up.
                If mcolRange.Item(lPlotID) IsNot Nothing AndAlso mcolRange.Item(lPlotID).Length > 0 Then
                    If bFirstLoop Then
                        'we need to first assign value in the first record of that day for the min and max price
                        fMinPrice = mcolRange.Item(lPlotID)(0)
                        ' The minimum is read from element 0 and the maximum from the last
                        ' element, which requires each afRange to be in ascending price order.
                        fMaxPrice = fMinPrice
                        lNumRecs = mcolRange.Item(lPlotID).Length
                        bFirstLoop = False
                    End If

                    'find min and max price and the number of rec for the array of DP values for a plot
                    If mcolRange.Item(lPlotID)(0) < fMinPrice Then
                        fMinPrice = mcolRange.Item(lPlotID)(0)
                    End If

                    If mcolRange.Item(lPlotID)(mcolRange.Item(lPlotID).Length - 1) > fMaxPrice Then
                        fMaxPrice = mcolRange.Item(lPlotID)(mcolRange.Item(lPlotID).Length - 1)
                    End If

                    'Find NumRecs (lNumRecs) per plot and use the smallest one of the plot for ChartManager to use as an index 
                    If mcolRange.Item(lPlotID).Length < lNumRecs Then
                        lNumRecs = mcolRange.Item(lPlotID).Length
                    End If

                End If
            Next

            'the number of pixel allowed for a tick
            If lNumRecs <= 1 Then
                lNumRecs = 2 ' avoid division by zero error...
            End If
            'if the max/min price from DP are that close to each other that the numeric_up_down won't detect the value difference between them
            If fMaxPrice - fMinPrice < 0.005 Then
                ' This widens a flat or nearly flat range so the price axis never has zero
                ' height. For example, 100 to 100 becomes 99.9975 to 100.0025, a span of
                ' 0.005.
                fMaxPrice = fMaxPrice + 0.0025
                fMinPrice = fMinPrice - 0.0025
            End If

            ' All six buffers for the plot are cleared, so a panel that falls back to the
            ' message shows no leftover profile.
            For k As Integer = 0 To mnNUMPLOTS - 1
                ' fill the background and dividers onto the background buffer
                moPicture.ClearBuffer(manBackBuffer(k))
                moPicture.ClearBuffer(manTPOBuffer(k))
                moPicture.ClearBuffer(manTPOScaleBuffer(k))
                moPicture.ClearBuffer(manCountScaleBuffer(k))
                moPicture.ClearBuffer(manTitleBuffer(k))
                moPicture.ClearBuffer(manBarBuffer(k))

                ' need to check if moDP.NumRecs is 0 then don't draw the bar, 
                ' else handle the bar.

                If moDP.NumRec > 0 Then
                    ' The names are crossed over in the CalculateAreas call below: lEndRec
                    ' goes in as lStartTBO and lStartRec as lEndTBO. The bar area therefore
                    ' runs from one TBO before manStartRec to one TBO after manEndRec. For
                    ' example, TBO values of 10 and 30 give a user x range of 9 to 31, a width
                    ' of 22.
                    lStartRec = moDP.TBO(manEndRec(k)) + 1
                    ' This is the lower x bound of the bar area. It is one TBO before the
                    ' first bar, so the first bar's open stub is not drawn on the panel edge.
                    lEndRec = moDP.TBO(manStartRec(k)) - 1
                Else
                    ' With no records the bar area still gets a user width of 2 (from 0 to 2),
                    ' so its scale never has zero width.
                    lStartRec = 2
                    lEndRec = 0
                End If


                'Get all the View Areas settings 
                CalculateAreas(fX, fY, fWidth, fHeight, fMinPrice, fMaxPrice, lEndRec, lStartRec)
                ' create the scales of the picture
                CreatePictureScales()

                ' fill the background and dividers onto the background buffer
                moPicture.EnableBuffer(manBackBuffer(k), True, 0)

                'Drawing in the Price Panel
                'Draw the divider on background with position 4 + i
                DrawDividers(matScales(enuChartArea.enuChartAreaPrice0 + k).tDevScale.fOriginX, matScales(enuChartArea.enuChartAreaPrice0 + k).tDevScale.fOriginY, matScales(enuChartArea.enuChartAreaPrice0 + k).tDevScale.fWidth, matScales(enuChartArea.enuChartAreaPrice0 + k).tDevScale.fHeight)
                'draw the title in the title buffer
                DrawTitle(k, True)

                ' if the retrieved tick is nothing, move ahead to next iteration.
                If mcolTicks.Item(k) Is Nothing Then
                    ' Print message here
                    sMessage = TL("Not Enough Data Available")

                    'when there are as many dimensions as possible, guarantee that there will be ample space to 
                    ' draw the widest data x ticks
                    fWidthofText = moPicture.TextWidth(sMessage)
                    ' Allow a 25 pixels margin.
                    If fWidthofText + 25 < matScales(enuChartArea.enuChartAreaPrice0 + k).tDevScale.fWidth Then
                        'Drawing Not Enough Data Available
                        RenderText(enuChartArea.enuChartAreaPrice0 + k, sMessage, 0.5, fMinPrice + (fMaxPrice - fMinPrice) / 2, ReverseColor(moColorTitle.ToArgb()), 0 - fWidthofText / 2, 0, enuTextFormat.enuTextFormatLeftTop)
                    End If

                Else

                    'Next build the TPO
                    fFirstPlotEndTime = 0
                    ' The areas and picture scales are recomputed on every pass of this loop,
                    ' so manTPOScale(k) must be read after CalculateAreas and
                    ' CreatePictureScales have run for plot k. Each pass also destroys and
                    ' rebuilds all three plots' scales.
                    moPicture.EnableBuffer(manTPOBuffer(k), True, manTPOScale(k)) 'draw TPO on front buffer with scale 1, scale means use a dev scale to map the data.
                    ' fFirstPlotEndTime is passed ByRef as fMaxTicks. DrawTPO raises it to the
                    ' largest count, and it is then reused by the VAP pass and printed by the
                    ' count scale. It has to be reset to 0 for each plot.
                    DrawTPO(k, mcolRange.Item(k), mcolTicks.Item(k), manValueRangeLow(k), manValueLine(k), manValueRangeHigh(k), False, fFirstPlotEndTime)

                    If mbDisplayVAP Then
                        ' The VAP outline starts from the maximum left by the TPO pass, so
                        ' both profiles are divided by the same count unless a VAP count is
                        ' larger. Passing 0, 0, 0 as the value-area indices only affects fill
                        ' colours, and no fill is drawn when only the outline is drawn.
                        DrawTPO(k, mcolRange.Item(k), mcolVAPTicks.Item(k), 0, 0, 0, True, fFirstPlotEndTime)
                    End If

                    ' Second, Draw Count Scale and Y Axis
                    moPicture.EnableBuffer(manTPOScaleBuffer(k), True, manTPOScaleScale(k)) 'draw TPO scale on front buffer with scale 1
                    DrawTPOScale(k, True, mcolRange.Item(k), manValueRangeLow(k), manValueLine(k), manValueRangeHigh(k))

                    ' Third, Draw the Count Scale
                    moPicture.EnableBuffer(manCountScaleBuffer(k), True, 0) 'draw Count Scale on front buffer
                    ' The right-hand label shows fMaxTicks, the count that maps to the full
                    ' panel width. It is formatted with ToString, so it follows the current
                    ' culture.
                    DrawCountScale(k, True, fFirstPlotEndTime)

                    'Drawing in Charting Panel
                    'bar chart
                    If mbDisplayChart Then
                        If moDP.NumRec > 0 Then ' If 0 no data or no DP ==> Draw NO DATA only, or nothing
                            ' manStartRec and manEndRec are used directly as indices into the
                            ' moDP arrays, while the x positions come from alTBO for those
                            ' records.
                            moPicture.EnableBuffer(manBarBuffer(k), True, manBarScale(k))
                            'creat a variable to calculate width of each bar from "ChartMgr_CalculateBarWidth"
                            fBarWidth = CalculateBarWidth(k)
                            'Draw Bars
                            DrawBars(k, manStartRec(k), manEndRec(k), moPicture.API, alNumVertices, alNumLines, moDP.ArrOpen, moDP.ArrHigh, moDP.ArrLow, moDP.ArrClose, moDP.ArrVolume, moDP.ArrDate, moDP.ArrTBO, fBarWidth)
                        End If
                    End If
                End If ' end of checking if mcolTicks is nothing 

            Next

            'draw the Rectangle on background with position 0
            moPicture.EnableBuffer(manBackBuffer(0), True, 0)
            DrawBox(matScales(0).tDevScale.fOriginX, matScales(0).tDevScale.fOriginY, matScales(0).tDevScale.fWidth, matScales(0).tDevScale.fHeight)
            ' Resetting this only after all three plots are drawn means a partial rebuild is
            ' never treated as complete.
            mbDirty = False

        End If
        'On the other hand, Done twice for flicker-free paint.
        For k As Integer = 0 To mnNUMPLOTS - 1
            moPicture.DrawBuffer(manBackBuffer(k))
            moPicture.DrawBuffer(manTPOBuffer(k))
            moPicture.DrawBuffer(manTPOScaleBuffer(k))
            moPicture.DrawBuffer(manCountScaleBuffer(k))
            moPicture.DrawBuffer(manTitleBuffer(k))
            moPicture.DrawBuffer(manBarBuffer(k))
        Next


    End Sub

    ''' <summary>
    ''' Draws one plot's profile as a stack of horizontal rows, one per price, each row as wide
    ''' as afTicks(n) / fMaxTicks of the panel. afTicks must have at least as many entries as
    ''' afRange, and the value-range indices must be valid in afRange. The function always
    ''' returns 0; callers read the maximum through fMaxTicks instead.
    ''' </summary>
    Private Function DrawTPO(ByVal nPlotID As Integer, ByVal afRange() As Single, ByVal afTicks() As Single, ByVal nValueRangeLow As Integer, ByVal nValueLine As Integer, ByVal nValueRangeHigh As Integer, ByVal bOutlineOnly As Boolean, ByRef fMaxTicks As Single) As Single
        'draw TPO
        Dim nColor As Integer
        'define variables
        Dim fCenterPrice As Single
        Dim bTickWidth As Boolean
        Dim fDevTickHeight As Single
        Dim fDevCenterPrice As Single
        Dim fLowestPrice As Single
        Dim fHighestPrice As Single
        Dim nArea As enuChartArea
        Dim nOutlineColor As Integer
        nArea = enuChartArea.enuChartAreaPrice0 + nPlotID

        If afTicks Is Nothing Then Return 0

        Dim lCount As Integer = afRange.Length
        For k As Integer = 0 To lCount - 1
            ' fMaxTicks is only ever raised here, never lowered, so its value depends on what
            ' the caller passes in.
            If afTicks(k) > fMaxTicks Then
                fMaxTicks = afTicks(k)
            End If
        Next

        'If the chart is delete to zero, we will not see outline - piont.
        If lCount >= 2 Then
            ' The first price step is converted to device units to decide the outline style.
            ' bTickWidth is true when a row is more than 3 device units tall; thinner rows get
            ' the stepped outline drawn line by line.
            ConvertCoordinates(nArea, True, 0, afRange(0), 0, fDevCenterPrice)
            ConvertCoordinates(nArea, True, 0, afRange(1), 0, fDevTickHeight)
            bTickWidth = (fDevCenterPrice - fDevTickHeight > 3)
            ' fCenterPrice holds the row height in price units, taken from the first two
            ' prices. This assumes evenly spaced prices. For example, prices 100.00 and 100.25
            ' give 0.25, so each row spans its price ±0.125.
            fCenterPrice = afRange(1) - afRange(0)
        Else
            bTickWidth = True
            ' With a single price there is no step to measure, so that one row fills 95% of
            ' the panel's user height.
            fCenterPrice = matScales(nArea).tUserScale.fHeight * 0.95F
        End If

        If bOutlineOnly Then
            nOutlineColor = ReverseColor(moColorVAPOutline.ToArgb())
        Else
            nOutlineColor = ReverseColor(System.Drawing.Color.Black.ToArgb)
        End If


        ' The centre-line colour takes priority over the value-area colour, which takes
        ' priority over the normal colour. The value area includes both nValueRangeLow and
        ' nValueRangeHigh.
        For nRange As Integer = 0 To lCount - 1
            If nRange = nValueLine Then
                ' cenytre line
                nColor = ReverseColor(moColorValueLine.ToArgb())
            Else
                If (nRange >= nValueRangeLow And nRange <= nValueRangeHigh) Then
                    ' value area
                    nColor = ReverseColor(moColorValueArea.ToArgb())
                Else
                    ' normal
                    nColor = ReverseColor(moColorNormal.ToArgb())
                End If
            End If

            ' adjust low/high
            If nRange > 0 Then
                ' Each row starts exactly where the previous one ended, so the rows always
                ' touch even if the prices are unevenly spaced.
                fLowestPrice = fHighestPrice
            Else
                ' Only the first row is placed from its own price, half a step below it.
                fLowestPrice = afRange(nRange) - fCenterPrice / 2
            End If

            fHighestPrice = afRange(nRange) + fCenterPrice / 2

            If Not bOutlineOnly Then
                ' The fill runs from x = 0 to this row's share of fMaxTicks. A row whose count
                ' equals fMaxTicks reaches x = 1, the right edge of the panel.
                moPicture.Line(enuDrawStyle.enuDSFillOpaque, 0, fLowestPrice, afTicks(nRange) / fMaxTicks, fHighestPrice, nColor)
            End If

            'draw the outline of each tick
            If bTickWidth And Not bOutlineOnly Then
                ' For rows tall enough, the picture's vertical-tick style draws each row's
                ' edge in one call.
                moPicture.Line(enuDrawStyle.enuDSVerticalTick, 0, fLowestPrice, afTicks(nRange) / fMaxTicks, fHighestPrice, nOutlineColor)
            Else
                'if the user wants outline, use the black line to outline
                Dim lTimes As Integer = TIIf(bOutlineOnly, 3, 1)
                ' The manual outline draws a vertical line at the row's right edge and a
                ' horizontal line along its bottom. Together the rows form a staircase around
                ' the profile.
                Dim fDevPrice As Single
                Dim fNextDevPrice As Single
                'Loop to outline each TPO, with 50% left margin and % 50 right margin...
                For lLoop As Integer = 0 To lTimes - 1
                    fDevPrice = afTicks(nRange) / fMaxTicks
                    ' For the VAP outline this runs three times, shifting the vertical line
                    ' right by 0, 1 and 2 pixels to make it thicker than the TPO outline.
                    fDevPrice = fDevPrice + PixelOffsetX(nArea, lLoop, fDevPrice)
                    moPicture.Line(0, fDevPrice, fLowestPrice, fDevPrice, fHighestPrice, nOutlineColor)
                    'check if the line is first one in the range and if yes don't draw vertical lines 

                    If nRange > 0 Then
                        ' The bottom edge joins the previous row's width to this row's width,
                        ' so the step between them is closed.
                        fNextDevPrice = afTicks(nRange - 1) / fMaxTicks
                        moPicture.Line(0, fNextDevPrice, fLowestPrice, fDevPrice, fLowestPrice, nOutlineColor)
                    Else
                        ' The first row has no previous row, so its bottom edge starts from x
                        ' = 0.
                        moPicture.Line(0, 0, fLowestPrice, fDevPrice, fLowestPrice, nOutlineColor)
                    End If
                Next
            End If
        Next

        ' draw last 0 line
        If Not bOutlineOnly Then
            ' A band one pixel tall is drawn on the value line, after all the rows so it stays
            ' on top of their edges. PixelOffsetY halved and applied on both sides gives the
            ' same band whatever its sign.
            moPicture.Line(enuDrawStyle.enuDSFillOpaque, 0, afRange(nValueLine) - PixelOffsetY(nArea, 1, afRange(nValueLine)) / 2, afTicks(nValueLine) / fMaxTicks, afRange(nValueLine) + PixelOffsetY(nArea, 1, afRange(nValueLine)) / 2, ReverseColor(moColorValueLine.ToArgb()))
        End If
        'draw upper horizontal line if the chart is not start at 0.
        If (Not bTickWidth) Or bOutlineOnly Then
            ' The manual outline only draws bottom edges, so the top of the last row is closed
            ' here.
            moPicture.Line(0, 0, fHighestPrice, afTicks(lCount - 1) / fMaxTicks, fHighestPrice, nOutlineColor)
        End If

        ' draw the black vertical line on the left for the 3 panels
        moPicture.Line(0, 0, matScales(nArea).tUserScale.fOriginY, 0, matScales(nArea).tUserScale.fOriginY + matScales(nArea).tUserScale.fHeight, &HFF000000)

        'Return value must be assigned in order to full-fil the whole function! 
        Return DrawTPO

    End Function


    Private Function DrawTitle(ByVal nBuffer As Integer, ByVal bDraw As Boolean) As Single
        Dim nTitleHeight As Single
        Dim sTitle As String

        sTitle = masTitle(nBuffer) 'plot title

        'If the user changes the font size, the height of font will be changed accordingly.
        nTitleHeight = moPicture.TextHeight(sTitle)
        If bDraw Then
            RenderText(enuChartArea.enuChartAreaTitle0 + nBuffer, sTitle, 0, 1, ReverseColor(moColorTitle.ToArgb()), 0, 3, enuTextFormat.enuTextFormatLeftTop)
        End If
        ' This uses the same minimum-plus-margin rule as DrawCountScale, so the title and
        ' count rows are equally tall for equally tall text.
        DrawTitle = TIIf(nTitleHeight >= 14 * mfOnePixelSizeY, nTitleHeight, 14 * mfOnePixelSizeY) + 5 * mfOnePixelSizeY
    End Function


    Private Function DrawCountScale(ByVal nBuffer As Integer, ByVal bDraw As Boolean, ByVal fMaxTicks As Single) As Single
        ' draw the count scale at the bottom of the plot
        Dim nCountHeight As Single

        ' The height is measured on the digits only, so it does not depend on the label being
        ' drawn.
        nCountHeight = moPicture.TextHeight("0123456789")
        ' draw the scale 0 in both buffer
        If bDraw Then
            RenderText(enuChartArea.enuChartAreaCountScale0 + nBuffer, "0", 0, 1, ReverseColor(moColorTitle.ToArgb()), 0, 1, enuTextFormat.enuTextFormatLeftTop)
            RenderText(enuChartArea.enuChartAreaCountScale0 + nBuffer, fMaxTicks.ToString(), 0, 1, ReverseColor(moColorTitle.ToArgb()), 0, 1, enuTextFormat.enuTextFormatRightTop)
        End If
        ' The height is at least 14 pixels, plus 5. For example, a text height of 12 gives 19
        ' and a height of 16 gives 21. fMaxTicks only matters when bDraw is True.
        DrawCountScale = TIIf(nCountHeight >= 14 * mfOnePixelSizeY, nCountHeight, 14 * mfOnePixelSizeY) + 5 * mfOnePixelSizeY
    End Function

    Private Sub DrawDividers(ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single)
        'fill the background and draw the divider within the main plot
        moPicture.Line(enuDrawStyle.enuDSFillOpaque, fX, fY, fX + fWidth, fY + fHeight, ReverseColor(moColorBackground.ToArgb))
        '3d stage: Dividers should be Black
        moPicture.Line(enuDrawStyle.enuDSVerticalTick, fX, fY, fX + fWidth, fY + fHeight, &HFF000000)
    End Sub


    ''' <summary>
    ''' Bevels the frame: light lines on the left and top, dark lines on the right and bottom,
    ''' each with a second line one pixel further in.
    ''' </summary>
    Private Sub DrawBox(ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single)
        'draw 2 lines, left and top for the box 
        moPicture.Line(enuDrawStyle.enuDSNormal, fX, fY, fX, fY + fHeight, ReverseColor(System.Drawing.SystemColors.ControlLightLight.ToArgb()))
        moPicture.Line(enuDrawStyle.enuDSNormal, fX + mfOnePixelSizeX, fY + mfOnePixelSizeY, fX + mfOnePixelSizeX, fY + fHeight - mfOnePixelSizeY, ReverseColor(System.Drawing.SystemColors.ControlLight.ToArgb))

        moPicture.Line(enuDrawStyle.enuDSNormal, fX, fY, fX + fWidth, fY, ReverseColor(System.Drawing.SystemColors.ControlLightLight.ToArgb()))
        moPicture.Line(enuDrawStyle.enuDSNormal, fX + mfOnePixelSizeX, fY + mfOnePixelSizeY, fX + fWidth - mfOnePixelSizeX, fY + mfOnePixelSizeY, ReverseColor(System.Drawing.SystemColors.ControlLight.ToArgb))

        'draw 2 lines, right and bottom for the box 
        moPicture.Line(enuDrawStyle.enuDSNormal, fX + fWidth, fY, fX + fWidth, fY + fHeight, ReverseColor(System.Drawing.SystemColors.ControlDarkDark.ToArgb()))
        moPicture.Line(enuDrawStyle.enuDSNormal, fX + fWidth - mfOnePixelSizeX, fY + mfOnePixelSizeY, fX + fWidth - mfOnePixelSizeX, fY + fHeight - mfOnePixelSizeY, ReverseColor(System.Drawing.SystemColors.ControlDark.ToArgb()))

        moPicture.Line(enuDrawStyle.enuDSNormal, fX, fY + fHeight, fX + fWidth, fY + fHeight, ReverseColor(System.Drawing.SystemColors.ControlDarkDark.ToArgb()))
        moPicture.Line(enuDrawStyle.enuDSNormal, fX + mfOnePixelSizeX, fY + fHeight - mfOnePixelSizeY, fX + fWidth - mfOnePixelSizeX, fY + fHeight - mfOnePixelSizeY, ReverseColor(System.Drawing.SystemColors.ControlDark.ToArgb()))
    End Sub

    ''' <summary>
    ''' Draws labels at the value-area high, the value-area low and the value line, and returns
    ''' the widest label. That width becomes the price-scale column width in CalculateAreas.
    ''' </summary>
    Private Function DrawTPOScale(ByVal nBuffer As Integer, ByVal bDraw As Boolean, ByVal afRange() As Single, ByVal nValueRangeLow As Integer, ByVal nValueLine As Integer, ByVal nValueRangeHigh As Integer) As Single
        Dim nPriceHeight As Single
        Dim fTemp As Single
        Dim fTmpWidth As Single
        Dim fHighestPriceWidth As Single
        Dim nFormat As enuTextFormat

        If afRange Is Nothing Then
            ' With no range there are no labels to measure, so a fixed 20-unit column is
            ' reserved instead.
            Return 20
        End If

        nPriceHeight = moPicture.TextHeight("0123456789.,")

        'Draw the price scale in a data backbuffer
        nFormat = enuTextFormat.enuTextFormatLeftTop

        'Draw price scale
        'Get the high value and Draw as the first value
        fHighestPriceWidth = DrawPriceScaleCurrent(nBuffer, bDraw, nPriceHeight, nFormat, afRange(nValueRangeHigh))
        fTmpWidth = fHighestPriceWidth

        'Get the lower value and Draw as the second value
        fTemp = DrawPriceScaleCurrent(nBuffer, bDraw, nPriceHeight, nFormat, afRange(nValueRangeLow))
        If (fTemp > fTmpWidth) Then
            fTmpWidth = fTemp
        End If

        ' draw the zero scale
        fTemp = DrawPriceScaleCurrent(nBuffer, bDraw, nPriceHeight, nFormat, afRange(nValueLine))
        If (fTemp > fTmpWidth) Then
            fTmpWidth = fTemp
        End If

        DrawTPOScale = fTmpWidth

    End Function

    ''' <summary>
    ''' Formats a price with five decimals, then drops trailing zeros while keeping at least
    ''' two. For example, 1234.5 becomes "1,234.50", 0.125 stays "0.125" and 1.23456 is
    ''' unchanged. The returned width includes a padding space on each side.
    ''' </summary>
    Private Function DrawPriceScaleCurrent(ByVal nBuffer As Integer, ByVal bDraw As Boolean, ByVal fFontHeight As Single, ByVal nFormat As ZenveLor.enuTextFormat, ByVal fPrice As Single) As Single
        Dim fWidth As Single
        Dim fMinOffsetY As Single
        Dim fMaxOffsetY As Single
        Dim fPixelOffsetX As Single
        Dim sPrice As String

        'Add a price to the price scale
        'Display the truncate scale where the second digit after the . appears
        sPrice = Microsoft.VisualBasic.Strings.Format(fPrice, "#,###,###,###,##0.00000")

        'Get ride of any 0's at the end of the string
        While Right(sPrice, 1) = "0" And (Len(sPrice) - InStr(sPrice, ".")) > 2
            ' in VB.NET, we send start index and end index to specified length.
            sPrice = sPrice.Substring(0, Len(sPrice) - 1)
        End While

        'Add a blank space on either side of the string
        sPrice = " " & sPrice & " "
        'Get the width of the string
        fWidth = moPicture.TextWidth(sPrice)
        If bDraw Then
            fPixelOffsetX = PixelOffsetX(enuChartArea.enuChartAreaScale0 + nBuffer, mfOnePixelSizeX, 0)
            'Get the offset for the last date (so the full x tick is visible)
            'Don't change the pos (item label)
            fMinOffsetY = PixelOffsetY(enuChartArea.enuChartAreaScale0 + nBuffer, -fFontHeight / 2&, fPrice)
            ' nPixels is an Integer, so half the font height is rounded to whole pixels before
            ' the label band is measured.
            fMaxOffsetY = PixelOffsetY(enuChartArea.enuChartAreaScale0 + nBuffer, fFontHeight / 2&, fPrice)

            ' The label background runs from one pixel inside the left edge to one pixel
            ' inside the right edge of the scale column, centred vertically on the price.
            moPicture.Line(enuDrawStyle.enuDSFillOpaque, fPixelOffsetX, fPrice + fMinOffsetY, 1 - fPixelOffsetX, fPrice + fMaxOffsetY, ReverseColor(moColorLabelBackground.ToArgb()))
            'Don't change the pos (item label)
            moPicture.Text(sPrice, 0, fPrice + fMinOffsetY, matScales(enuChartArea.enuChartAreaScale0 + nBuffer).tDevScale.fWidth, Math.Abs(matScales(enuChartArea.enuChartAreaScale0 + nBuffer).tDevScale.fHeight), ReverseColor(moColorLabel.ToArgb()), moFont, nFormat)
        End If
        ' The width is returned even when bDraw is False. CalculateAreas uses that to size the
        ' scale column before anything is drawn.
        DrawPriceScaleCurrent = fWidth
    End Function

    ''' <summary>
    ''' The position is converted to device units here, and the pixel offsets are added
    ''' afterwards. Every caller uses it while the enabled buffer has scale 0.
    ''' </summary>
    Private Sub RenderText(ByVal nArea As enuChartArea, ByVal sText As String, ByVal fX1 As Single, ByVal fY1 As Single, ByVal lColor As Integer, ByVal fHPixelOffset As Single, ByVal fVPixelOffset As Single, ByVal nFormat As enuTextFormat)
        Dim fDevX As Single
        Dim fDevY As Single
        'convert fX1, fY1 to dev coordinates for the area
        ConvertCoordinates(nArea, True, fX1, fY1, fDevX, fDevY)
        moPicture.Text(sText, fDevX + fHPixelOffset, fDevY + fVPixelOffset, matScales(nArea).tDevScale.fWidth, Math.Abs(matScales(nArea).tDevScale.fHeight), lColor, moFont, nFormat)
    End Sub

    ''' <summary>
    ''' Returns how many user x units nPixels device units cover at fCalculationPoint. Going
    ''' through device coordinates and back makes the result correct on a log scale, where that
    ''' distance depends on the point.
    ''' </summary>
    Private Function PixelOffsetX(ByVal nArea As enuChartArea, ByVal nPixels As Integer, ByVal fCalculationPoint As Single) As Single
        'Normalize the number of pixels.  Since we want to work with whole
        '  pixels - and we can can get partial pixels with using a float,
        '  use an integer, then convert back to dev coordinates.
        'Don't round the pos!
        Dim fDevX As Single
        Dim fDevY As Single

        CUtility.ScaleCoordinates(matScales(nArea).tUserScale, matScales(nArea).bLogScale, matScales(nArea).tDevScale, False, fCalculationPoint, 0, fDevX, fDevY)

        Dim fUserX As Single
        Dim fUserY As Single
        CUtility.ScaleCoordinates(matScales(nArea).tDevScale, False, matScales(nArea).tUserScale, matScales(nArea).bLogScale, fDevX + nPixels, 0, fUserX, fUserY)
        'Now, find the number it takes to increment the y by the number of pixels
        PixelOffsetX = fUserX - fCalculationPoint
    End Function

    ''' <summary>
    ''' Returns the same kind of offset for y. The sign follows the direction of the area's
    ''' device axis.
    ''' </summary>
    Private Function PixelOffsetY(ByVal nArea As enuChartArea, ByVal nPixels As Integer, ByVal fCalculationPoint As Single) As Single
        'Normalize the number of pixels.  Since we want to work with whole
        '  pixels - and we can get partial pixels with using a float,
        '  use an integer, then convert back to dev coordinates,
        'Don't round the pos!),
        Dim fDevX As Single
        Dim fDevY As Single
        CUtility.ScaleCoordinates(matScales(nArea).tUserScale, matScales(nArea).bLogScale, matScales(nArea).tDevScale, False, 0, fCalculationPoint, fDevX, fDevY)

        Dim fUserX As Single
        Dim fUserY As Single
        CUtility.ScaleCoordinates(matScales(nArea).tDevScale, False, matScales(nArea).tUserScale, matScales(nArea).bLogScale, 0, fDevY + nPixels, fUserX, fUserY)

        'Now, find the number it takes to increment the y by the number of pixels
        PixelOffsetY = fUserY - fCalculationPoint
    End Function


#End Region 'Draw

#Region "Coordinates and Scaling"

    Public Sub ConvertCoordinates(ByVal nArea As enuChartArea, ByVal bFromUserCoordinates As Boolean, ByVal fFromX As Single, ByVal fFromY As Single, ByRef fToX As Single, ByRef fToY As Single)
        'Converts coordinates from device to user (if bFromUserCoordinates
        '  is False) or from user to device (if bFromUserCoordinates is
        '  true.)
        If bFromUserCoordinates Then
            CUtility.ScaleCoordinates(matScales(nArea).tUserScale, matScales(nArea).bLogScale, matScales(nArea).tDevScale, False, fFromX, fFromY, fToX, fToY)
        Else
            CUtility.ScaleCoordinates(matScales(nArea).tDevScale, False, matScales(nArea).tUserScale, matScales(nArea).bLogScale, fFromX, fFromY, fToX, fToY)
        End If
    End Sub

    ''' <summary>
    ''' Only mbDirty decides whether the buffers are rebuilt on the next Draw; msReason keeps
    ''' only the most recent cause.
    ''' </summary>
    Public Sub SetDirty(ByVal sReason As String)
        'If someone screws with the card or collection, we'll need to log it.
        mbDirty = True
        msReason = sReason
    End Sub

    Private Sub SetChartScale(ByVal nArea As enuChartArea, ByVal bUserCoordinates As Boolean, ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single)
        'Sets the user or device scale of an area
        If bUserCoordinates Then
            CUtility.SetScale(matScales(nArea).tUserScale, fX, fY, fWidth, fHeight)
        Else
            CUtility.SetScale(matScales(nArea).tDevScale, fX, fY, fWidth, fHeight)
        End If
    End Sub

#End Region 'Coordinates and Scaling

    ''' <summary>
    ''' Fix truncates toward zero, so the area lands on whole device units. For example, 10.7
    ''' becomes 10 and -2.5 becomes -2.
    ''' </summary>
    Public Sub Move(ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single)
        If matScales Is Nothing Then Exit Sub

        fX = Fix(fX)
        fY = Fix(fY)
        fWidth = Fix(fWidth)
        fHeight = Fix(fHeight)
        ' Only the whole-area device rectangle is stored here. The sub-areas are derived from
        ' it in CalculateAreas on the next rebuild.
        SetChartScale(enuChartArea.enuChartAreaZMin, False, fX, fY, fWidth, fHeight)
        SetDirty("Move")
    End Sub

    ''' <summary>
    ''' Splits the whole area into three equal columns. Each column has a title on top, a count
    ''' scale at the bottom and the price area between them. A 5-unit margin sits left of the
    ''' price area, and the price-scale column and another 5-unit margin sit on its right.
    ''' Device heights are stored as negative values with the origin on the lower edge.
    ''' </summary>
    Private Sub CalculateAreas(ByVal fAreaX As Single, ByVal fAreaY As Single, ByVal fAreaWidth As Single, ByVal fAreaHeight As Single, ByVal fMinPrice As Single, ByVal fMaxPrice As Single, ByVal lStartTBO As Integer, ByVal lEndTBO As Integer)
        'Given a total area, the function will calculate the subareas for each
        ' part of the chart

        'cheat on the min max by 1% to prevent out of bounds lines on the top and bottom
        'insure that there is one pixel on the top and bottom of the bars maybe
        Dim fPriceRange As Single = (fMaxPrice - fMinPrice) * 0.01F

        ' This pads the price axis by 1% on each side. For example, 100 to 110 becomes 99.9 to
        ' 110.1.
        fMinPrice = fMinPrice - fPriceRange
        fMaxPrice = fMaxPrice + fPriceRange

        Dim fTempDevY As Single
        Dim fTempDevHeight As Single
        Dim fTempDevWidth As Single
        Dim fTempDevX As Single
        ' These are Integers, so measured text widths and heights are rounded to whole pixels
        ' when assigned.
        Dim fTempPriceHeight As Integer
        Dim nTitleHeight As Integer
        Dim nCountHeight As Integer

        'Price and Scale are one-off the first tab.
        For nPlot As Integer = 0 To mnNUMPLOTS - 1
            'View Areas
            fTempDevY = fAreaY
            fTempDevHeight = fAreaHeight
            ' For example, a 600-wide area starting at 0 gives columns at x 0, 200 and 400,
            ' each 200 wide. With a 50-wide price-scale column, the price area is 140 wide and
            ' the scale column starts at x + 145.
            fTempDevWidth = fAreaWidth / mnNUMPLOTS
            fTempDevX = fAreaX + fTempDevWidth * nPlot

            ' calculate the size of the price scale required
            ' Specify Price Panel (price bar) + Price scale
            fTempPriceHeight = DrawTPOScale(nPlot, False, If(mcolRange.ContainsKey(nPlot), mcolRange.Item(nPlot), Nothing), manValueRangeLow(nPlot), manValueLine(nPlot), manValueRangeHigh(nPlot))

            ' Specify Title Panel ... get height of title

            nTitleHeight = DrawTitle(nPlot, False)
            ' if any title, then at least 14 Pixels high...
            nTitleHeight = TIIf(nTitleHeight < 14 * mfOnePixelSizeY, 14 * mfOnePixelSizeY, nTitleHeight)

            ' Specify CountScaleHeight Panel ... get the height of count scale which is the same size as title

            nCountHeight = DrawCountScale(nPlot, False, 79)

            ' Specify Price Bar Panel
            Dim fBarHeight As Single
            ' The price and bar areas get whatever height is left. For example, 200 minus a
            ' 19-unit title and a 19-unit count scale leaves 162.
            fBarHeight = fTempDevHeight - nTitleHeight - nCountHeight

            '1 nWhole Area
            SetChartScale(enuChartArea.enuChartAreaWholeArea0 + nPlot, False, fTempDevX, fTempDevY, fTempDevWidth, fTempDevHeight)


            ' 3 nTitles
            SetChartScale(enuChartArea.enuChartAreaTitle0 + nPlot, False, fTempDevX + 5, fTempDevY + nTitleHeight, fTempDevWidth - fTempPriceHeight - 5 - 5, -nTitleHeight)
            ' 5 nCountScales
            SetChartScale(enuChartArea.enuChartAreaCountScale0 + nPlot, False, fTempDevX + 5, fTempDevY + fTempDevHeight, fTempDevWidth - fTempPriceHeight - 5 - 5, -nCountHeight)
            ' 4 nPrice
            SetChartScale(enuChartArea.enuChartAreaPrice0 + nPlot, False, fTempDevX + 5, fTempDevY + nTitleHeight + fBarHeight, fTempDevWidth - fTempPriceHeight - 5 - 5, -1 * fBarHeight)

            ' 6 nPriceScales
            SetChartScale(enuChartArea.enuChartAreaScale0 + nPlot, False, fTempDevX + fTempDevWidth - fTempPriceHeight - 5, matScales(enuChartArea.enuChartAreaPrice0 + nPlot).tDevScale.fOriginY, fTempPriceHeight, matScales(enuChartArea.enuChartAreaPrice0 + nPlot).tDevScale.fHeight)
            ' 7 nBars
            SetChartScale(enuChartArea.enuChartAreaBars0 + nPlot, False, fTempDevX + 5, fTempDevY + nTitleHeight + fBarHeight, fTempDevWidth - fTempPriceHeight - 5 - 5, -1 * fBarHeight)

            ' Specify UserScales
            '1 nWhole Area
            SetChartScale(enuChartArea.enuChartAreaWholeArea0 + nPlot, True, 0, 0, 1, 1)

            '4 nPrice
            SetChartScale(enuChartArea.enuChartAreaPrice0 + nPlot, True, 0, fMinPrice, 1, fMaxPrice - fMinPrice)
            '7 nBars
            SetChartScale(enuChartArea.enuChartAreaBars0 + nPlot, True, lStartTBO, fMinPrice, lEndTBO - lStartTBO, fMaxPrice - fMinPrice)
            '6 nPriceScales
            SetChartScale(enuChartArea.enuChartAreaScale0 + nPlot, True, 0, fMinPrice, 1, fMaxPrice - fMinPrice)
            '5 nCountScales
            SetChartScale(enuChartArea.enuChartAreaCountScale0 + nPlot, True, 0, 0, 1, 1)
            ' 3 Titles
            SetChartScale(enuChartArea.enuChartAreaTitle0 + nPlot, True, 0, 0, 1, 1)

        Next


        ' DrawBars refuses to draw when this whole-area user scale has zero width or height.
        SetChartScale(enuChartArea.enuChartAreaZMin, True, 0, 0, 1, 1)

    End Sub

    ''' <summary>
    ''' Each device rectangle is passed as its top edge and a positive height, because the areas
    ''' store a negative height measured from the bottom. The Price and Bars areas share one
    ''' device rectangle, so the bar scale can use the Price height.
    ''' </summary>
    Private Sub CreatePictureScales()
        'Create the scales for the larger drawing areas
        ReDim Preserve manTPOScale(2) 'new for plot 1,2
        ReDim Preserve manTPOScaleScale(2) 'new for plot 1,2
        ReDim Preserve manBarScale(2) 'new for plot 1,2
        'Database plot
        For nPlot As Integer = 0 To 2

            If manTPOScale(nPlot) Then
                moPicture.DestroyScale(manTPOScale(nPlot))
                manTPOScale(nPlot) = 0
            End If

            If manTPOScaleScale(nPlot) Then
                moPicture.DestroyScale(manTPOScaleScale(nPlot))
                manTPOScaleScale(nPlot) = 0
            End If

            If manBarScale(nPlot) Then
                moPicture.DestroyScale(manBarScale(nPlot))
                manBarScale(nPlot) = 0
            End If

            'Create the regular scales
            '4  create scale for price
            ' this will map the price information onto the screen
            manTPOScale(nPlot) = moPicture.CreateUserDevScaleEx(False, matScales(enuChartArea.enuChartAreaPrice0 + nPlot).tDevScale.fOriginX, matScales(enuChartArea.enuChartAreaPrice0 + nPlot).tDevScale.fOriginY + matScales(enuChartArea.enuChartAreaPrice0 + nPlot).tDevScale.fHeight, matScales(enuChartArea.enuChartAreaPrice0 + nPlot).tDevScale.fWidth, -matScales(enuChartArea.enuChartAreaPrice0 + nPlot).tDevScale.fHeight, matScales(enuChartArea.enuChartAreaPrice0 + nPlot).tUserScale.fOriginX, matScales(enuChartArea.enuChartAreaPrice0 + nPlot).tUserScale.fOriginY, matScales(enuChartArea.enuChartAreaPrice0 + nPlot).tUserScale.fWidth, matScales(enuChartArea.enuChartAreaPrice0 + nPlot).tUserScale.fHeight)

            manTPOScaleScale(nPlot) = moPicture.CreateUserDevScaleEx(False, matScales(enuChartArea.enuChartAreaScale0 + nPlot).tDevScale.fOriginX, matScales(enuChartArea.enuChartAreaScale0 + nPlot).tDevScale.fOriginY + matScales(enuChartArea.enuChartAreaScale0 + nPlot).tDevScale.fHeight, matScales(enuChartArea.enuChartAreaScale0 + nPlot).tDevScale.fWidth, -matScales(enuChartArea.enuChartAreaScale0 + nPlot).tDevScale.fHeight, matScales(enuChartArea.enuChartAreaScale0 + nPlot).tUserScale.fOriginX, matScales(enuChartArea.enuChartAreaScale0 + nPlot).tUserScale.fOriginY, matScales(enuChartArea.enuChartAreaScale0 + nPlot).tUserScale.fWidth, matScales(enuChartArea.enuChartAreaScale0 + nPlot).tUserScale.fHeight)
            'Implement BarFrame & Volume bar scaling
            manBarScale(nPlot) = moPicture.CreateUserDevScaleEx(False, matScales(enuChartArea.enuChartAreaBars0 + nPlot).tDevScale.fOriginX, matScales(enuChartArea.enuChartAreaBars0 + nPlot).tDevScale.fOriginY + matScales(enuChartArea.enuChartAreaPrice0 + nPlot).tDevScale.fHeight, matScales(enuChartArea.enuChartAreaBars0 + nPlot).tDevScale.fWidth, -matScales(enuChartArea.enuChartAreaBars0 + nPlot).tDevScale.fHeight, matScales(enuChartArea.enuChartAreaBars0 + nPlot).tUserScale.fOriginX, matScales(enuChartArea.enuChartAreaBars0 + nPlot).tUserScale.fOriginY, matScales(enuChartArea.enuChartAreaBars0 + nPlot).tUserScale.fWidth, matScales(enuChartArea.enuChartAreaBars0 + nPlot).tUserScale.fHeight)

        Next
    End Sub

#End Region 'Chart Specific Methods

#Region "Chart Properties"

    'Display Chart: Price BAR display property
    Public Property DisplayChart() As Boolean
        Get
            DisplayChart = mbDisplayChart
        End Get
        Set(ByVal Value As Boolean)
            mbDisplayChart = Value
            ' The bar buffer is built only during a rebuild, so a toggle must mark the chart
            ' dirty to take effect.
            SetDirty("DisplayChart")
        End Set
    End Property

    Public Property DisplayVAP() As Boolean
        Get
            DisplayVAP = mbDisplayVAP
        End Get
        Set(ByVal Value As Boolean)
            mbDisplayVAP = Value
            SetDirty("DisplayVAP")
        End Set
    End Property


    ' ----------------------------------------------------------------------
    ' Color properties (set are used for defaults only; assign values in CCProperty_Pop)
    Public Property ColorValueArea() As System.Drawing.Color
        Get
            ColorValueArea = moColorValueArea
        End Get
        Set(ByVal Value As System.Drawing.Color)
            ' Unlike DisplayChart and DisplayVAP, the colour setters do not call SetDirty. A
            ' new colour appears only after the buffers are rebuilt.
            moColorValueArea = Value
        End Set
    End Property
    Public Property ColorValueLine() As System.Drawing.Color
        Get
            ColorValueLine = moColorValueLine
        End Get
        Set(ByVal Value As System.Drawing.Color)
            moColorValueLine = Value
        End Set
    End Property
    Public Property ColorNormal() As System.Drawing.Color
        Get
            ColorNormal = moColorNormal
        End Get
        Set(ByVal Value As System.Drawing.Color)
            moColorNormal = Value
        End Set
    End Property
    Public Property ColorBackground() As System.Drawing.Color
        Get
            ColorBackground = moColorBackground
        End Get
        Set(ByVal Value As System.Drawing.Color)
            moColorBackground = Value
        End Set
    End Property
    Public Property ColorTitle() As System.Drawing.Color
        Get
            ColorTitle = moColorTitle
        End Get
        Set(ByVal Value As System.Drawing.Color)
            moColorTitle = Value
        End Set
    End Property
    Public Property ColorLabel() As System.Drawing.Color
        Get
            ColorLabel = moColorLabel
        End Get
        Set(ByVal Value As System.Drawing.Color)
            moColorLabel = Value
        End Set
    End Property
    Public Property ColorLabelBackground() As System.Drawing.Color
        Get
            ColorLabelBackground = moColorLabelBackground
        End Get
        Set(ByVal Value As System.Drawing.Color)
            moColorLabelBackground = Value
        End Set
    End Property

    Public Property ColorPriceBarEdgeUp() As System.Drawing.Color
        Get
            ColorPriceBarEdgeUp = moColorPriceBarEdgeUp
        End Get
        Set(ByVal Value As System.Drawing.Color)
            moColorPriceBarEdgeUp = Value
        End Set
    End Property

    Public Property ColorPriceBarEdgeDown() As System.Drawing.Color
        Get
            ColorPriceBarEdgeDown = moColorPriceBarEdgeDown
        End Get
        Set(ByVal Value As System.Drawing.Color)
            moColorPriceBarEdgeDown = Value
        End Set
    End Property
    Public Property ColorDivider() As System.Drawing.Color
        Get
            ColorDivider = moColorDivider
        End Get
        Set(ByVal Value As System.Drawing.Color)
            moColorDivider = Value
        End Set
    End Property

    Public Property ColorVAPOutline() As System.Drawing.Color
        Get
            ColorVAPOutline = moColorVAPOutline
        End Get
        Set(ByVal Value As System.Drawing.Color)
            moColorVAPOutline = Value
        End Set
    End Property
#End Region 'Chart Properties

#Region "Draw Bars"

    Private Sub DrawBars(ByVal nPlotID As Integer, ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal bAPI As Boolean, ByRef anNumVertices() As Integer, ByRef anNumLines() As Integer, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef adDate() As Date, ByRef alTBO() As Integer, ByVal fBarWidth As Single)

        Dim nSelect As enuChartType
        ' don't bother since this screws things up
        If matScales(enuChartArea.enuChartAreaWholeArea).tDevScale.fWidth < mfSMALLESTWIDTH / 3 Or matScales(enuChartArea.enuChartAreaWholeArea).tDevScale.fHeight < mfSMALLESTHEIGHT / 3 Or matScales(enuChartArea.enuChartAreaWholeArea).tUserScale.fWidth = 0 Or matScales(enuChartArea.enuChartAreaWholeArea).tUserScale.fHeight = 0 Then
            Exit Sub
        End If

        ' Make two big ReDims to describe all of the vertices and lines that will
        '  make up the price chart.
        ReDim anNumVertices(moDP.NumRec) ' number of vertices will always be « 1 index 1
        ' Both arrays get NumRec + 1 entries, because DrawBars_Bar writes index lRec + 1.
        ' nEndRec must therefore be below moDP.NumRec.
        ReDim anNumLines(moDP.NumRec) ' number of lines will always be  « 1 index 1

        'Now draw the stuff.
        Select Case nSelect ' depending on the selection draw different kind of chart
            Case enuChartType.enuChartTypeBar
                DrawBars_Bar(nPlotID, nStartRec, nEndRec, fBarWidth, bAPI, anNumVertices, anNumLines, alTBO, afOpen, afHigh, afLow, afClose)
        End Select

    End Sub

    ''' <summary>
    ''' Draws one OHLC bar per record in user coordinates: x is the record's TBO and y is price.
    ''' Each bar is a low-to-high vertical line with the open stub on the left and the close
    ''' stub on the right.
    ''' </summary>
    Private Sub DrawBars_Bar(ByVal nPlotID As Integer, ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal fBarWidth As Single, ByVal bAPI As Boolean, ByRef anNumVertices() As Integer, ByRef anNumLines() As Integer, ByRef alTBO() As Integer, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single)

        Dim fOpen As Single
        Dim fHigh As Single
        Dim fLow As Single
        Dim fClose As Single
        Dim lTBO As Integer
        Dim lColor As Integer
        Dim fStartX As Single

        Dim fDevY As Single
        Dim fDevYMax As Single


        'Get the highest and lowest point on the vertical axis.
        'Fix y positions for bars
        fDevY = matScales(enuChartArea.enuChartAreaBars0 + nPlotID).tUserScale.fOriginY
        fDevYMax = fDevY + matScales(enuChartArea.enuChartAreaBars0 + nPlotID).tUserScale.fHeight


        'Create fMinPosition to describe the start of the bars
        Dim fMinPosition As Single
        Dim fNewDevBarWidth As Single


        ' This finds the user width of two pixels on the x axis. Stubs are never drawn
        ' narrower than that.
        ConvertCoordinates(enuChartArea.enuChartAreaBars0 + nPlotID, True, 0, 0, fStartX, fDevY)
        fMinPosition = fStartX + 2 * mfOnePixelSizeX
        'convert to user coordinates
        ConvertCoordinates(enuChartArea.enuChartAreaBars0 + nPlotID, False, fMinPosition, 0, fNewDevBarWidth, fDevY)
        'If minimum bar width is smaller than default bar width, then apply default bar width
        If fNewDevBarWidth > fBarWidth Then fBarWidth = fNewDevBarWidth

        'Loop through for all of the bars....
        Dim lRec As Integer

        For lRec = lStartRec To lEndRec
            '******************************
            'Get point info
            '******************************
            'Get TBO
            lTBO = alTBO(lRec)
            'For plot opening
            fOpen = afOpen(lRec)
            'For plot highs
            fHigh = afHigh(lRec)
            'for plot lows
            fLow = afLow(lRec)
            ' For  for plot close
            fClose = afClose(lRec)

            '******************************
            'Set the color
            '******************************
            If fClose >= fOpen Then
                ' A close equal to the open counts as up.
                lColor = ReverseColor(moColorPriceBarEdgeUp.ToArgb()) 'Vertical line as above, expect colored correctly for volume
            Else
                lColor = ReverseColor(moColorPriceBarEdgeDown.ToArgb()) 'Vertical line as above, expect colored correctly for volume
            End If

            '******************************
            'Draw the bar
            '******************************
            'Draw the vertical line
            moPicture.Line(0, lTBO, fLow, lTBO, fHigh, lColor)

            'Draw the open price (stubb on left)
            moPicture.Line(0, lTBO - fBarWidth, fOpen, lTBO, fOpen, lColor)

            'Draw the close price (stubb on right)
            moPicture.Line(0, lTBO, fClose, lTBO + fBarWidth, fClose, lColor)

            ' These are running totals: each bar adds three lines and no vertices. For bars at
            ' records 5, 6 and 7, anNumLines(6), (7) and (8) become 3, 6 and 9.
            anNumVertices(lRec + 1) = anNumVertices(lRec + 0) + 0
            anNumLines(lRec + 1) = anNumLines(lRec + 0) + 3
        Next

    End Sub

    ''' <summary>
    ''' Returns the stub length in TBO units. It is half the larger of two values: one TBO minus
    ''' two pixels (capped at 0.85 TBO), or 2.4 pixels. For example, if one TBO is 10 pixels, 8
    ''' pixels gives 0.8 TBO, so each stub is 0.4 TBO, or 4 pixels.
    ''' </summary>
    Private Function CalculateBarWidth(ByVal nPlotID As Integer) As Single
        'calculate the width of each bar on the bar chart by getting the width of a time increment
        Dim fMaxAllowedWidth As Single
        Dim fWidthAvailForBars As Single
        Dim fDevX As Single
        Dim fUserY As Single
        Dim fDevY As Single
        Dim fUserX As Single
        Dim fCalcDefaultWidth As Single

        ConvertCoordinates(enuChartArea.enuChartAreaBars0 + nPlotID, True, 0, 0, fDevX, fDevY)

        '2 remove 1.5 to 0 pixels on either side of the bar after converting in Dev coordinates
        'Get the number available for the bars
        ConvertCoordinates(enuChartArea.enuChartAreaBars0 + nPlotID, True, 1, 0, fUserX, fUserY)

        ' This is the device width of one TBO less a pixel on each side. It goes negative when
        ' a TBO is narrower than 2 pixels, and the 2.4-pixel default then wins.
        fWidthAvailForBars = fUserX - fDevX - (2 * mfOnePixelSizeX)
        'Convert back to userCoordinates
        ConvertCoordinates(enuChartArea.enuChartAreaBars0 + nPlotID, False, 0, 0, fDevX, fDevY)
        ConvertCoordinates(enuChartArea.enuChartAreaBars0 + nPlotID, False, fWidthAvailForBars, 0, fUserX, fUserY)
        'Calculate the width in User Coordinates
        fMaxAllowedWidth = fUserX - fDevX
        'Don't let the fRender be wider than 0.85 of a tick or there will be extra space
        If fMaxAllowedWidth > 0.85 Then fMaxAllowedWidth = 0.85

        'Calculate default width of the fRender (if the ticks are 2% wider than three
        '  pixels, just make it three pixels; otherwise, make it 1.8% smaller.)
        ConvertCoordinates(enuChartArea.enuChartAreaBars0 + nPlotID, False, 0, 0, fDevX, fDevY)
        ConvertCoordinates(enuChartArea.enuChartAreaBars0 + nPlotID, False, 2.4F * mfOnePixelSizeX, 0, fUserX, fUserY)
        ' This is the absolute value of the width, so the default stays positive whichever way
        ' the axis runs.
        fCalcDefaultWidth = Math.Abs(fUserX - fDevX)

        'always the larger one...
        If fCalcDefaultWidth > fMaxAllowedWidth Then fMaxAllowedWidth = fCalcDefaultWidth
        'Now, adjust the width
        Return fMaxAllowedWidth / 2
    End Function


#End Region 'Draw Bars

End Class
#End If
