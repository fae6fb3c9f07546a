' Declares the drawing surface that graphs render onto. It combines primitives such as lines,
' polygons, ellipses, arcs, text, bitmaps and textures with conversion between device and user
' coordinates, scale handling, plot-area allocation and drawing buffers. Scales are Integer
' handles: CreateScale, CreateUserDevScale, CreateUserDevScaleEx and Create3DIdentityScale return
' one, the conversion, visibility, info and area members accept one, and DestroyScale takes one.
' Buffers follow the same handle pattern through CreateBuffer and DestroyBuffer. Line and fill
' colors are Integer values, while fonts, text colors and bitmaps travel as Object.
Imports System.Runtime.InteropServices

<Guid("97F3CA60-F716-4E89-96DF-5612C0470CB8")> _
Public Interface IOTPicture

    ''' <summary>
    ''' LineIntoMargin and PolyLineIntoMargin have the same parameters as Line and PolyLine, so a
    ''' call can switch between a plain and a margin variant without changing its arguments.
    ''' </summary>
    Sub Line(ByVal nFlags As Short, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single, ByVal lColor As Integer)
    Sub LineIntoMargin(ByVal nFlags As Short, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single, ByVal lColor As Integer)
    ''' <summary>
    ''' Points arrive as two parallel ByRef arrays plus an explicit count lNumPoints, so the X and Y
    ''' arrays must stay aligned index by index.
    ''' </summary>
    Sub PolyLine(ByRef afArrXCoord() As Single, ByRef afArrYCoord() As Single, ByVal lNumPoints As Integer, ByVal lColor As Integer)
    Sub PolyLineIntoMargin(ByRef afArrXCoord() As Single, ByRef afArrYCoord() As Single, ByVal lNumPoints As Integer, ByVal lColor As Integer)
    ''' <summary>
    ''' Text takes its color and font as Object, unlike the Integer colors of the line and shape
    ''' members.
    ''' </summary>
    Sub Text(ByVal sText As String, ByVal fX As Single, ByVal fY As Single, ByVal Width As Single, ByVal Height As Single, ByVal Color As Object, ByVal Font As Object, ByVal Format As enuTextFormat)
    ''' <summary>
    ''' The Ex measuring variants take a font Object. The plain ones take none, so the font they
    ''' measure with comes from the picture's own state, which SetGraphFont and GetGraphFont expose.
    ''' </summary>
    Function TextWidth(ByVal sText As String) As Single
    Function TextWidthEx(ByVal sText As String, ByVal oFont As Object) As Single
    Function TextHeight(ByVal sText As String) As Single
    Function TextHeightEx(ByVal sText As String, ByVal oFont As Object) As Single
    Sub DrawSignal(ByVal nSignal As enuSignals, ByVal fX As Single, ByVal fY As Single)
    Sub DrawBitmap(ByVal oPicture As Object, ByVal fX As Single, ByVal fY As Single, ByVal Width As Single, ByVal Height As Single, ByVal TransparentColor As Object)
    ''' <summary>
    ''' Each single-axis conversion takes a scale handle, so the same device value maps to different
    ''' user values under different scales.
    ''' </summary>
    Function XDevToUser(ByVal fDevX As Single, ByVal nScale As Integer) As Single
    Function YDevToUser(ByVal fDevY As Single, ByVal nScale As Integer) As Single
    Function XUserToDev(ByVal fUserX As Single, ByVal nScale As Integer) As Single
    Function YUserToDev(ByVal fUserY As Single, ByVal nScale As Integer) As Single
    ''' <summary>
    ''' The point conversions return the converted pair through ByRef arguments and report success
    ''' as a Boolean. bPriceMagnet is a per-call switch that sits alongside the PriceMagnet
    ''' property.
    ''' </summary>
    Function PointDevToUser(ByVal fDevX As Single, ByVal fDevY As Single, ByRef fUserX As Single, ByRef fUserY As Single, ByVal bPriceMagnet As Boolean, ByVal nScale As Integer) As Boolean
    Function PointUserToDev(ByVal fUserX As Single, ByVal fUserY As Single, ByRef fDevX As Single, ByRef fDevY As Single, ByVal bPriceMagnet As Boolean, ByVal nScale As Integer) As Boolean
    Function PointVisible(ByVal fX As Single, ByVal fY As Single, ByVal nScale As Integer) As Boolean
    Sub Refresh()
    ''' <summary>
    ''' CreateScale ties a new Integer handle to a chart zone with an origin and an extent. That
    ''' handle is what GetScaleInfo, WithinArea, UserScales and the conversions accept, and
    ''' DestroyScale takes it back.
    ''' </summary>
    Function CreateScale(ByVal nGraphZone As enuPCDChartZone, ByVal fOriX As Single, ByVal fOriY As Single, ByVal fExtX As Single, ByVal fExtY As Single) As Integer
    Function SetChartAreaUserScaleFrom(ByVal nGraphZone As enuPCDChartZone, ByVal nFromScale As Integer) As Boolean
    Sub DestroyScale(ByVal nScale As Integer)
    ''' <summary>
    ''' GetScaleInfo returns four separate ByRef Singles rather than a structure, and the bUserScale
    ''' flag is passed with the request.
    ''' </summary>
    Sub GetScaleInfo(ByVal nScale As Integer, ByVal bUserScale As Boolean, ByRef fOriginX As Single, ByRef fOriginY As Single, ByRef fWidth As Single, ByRef fHeight As Single)
    Function GetScale(ByVal nGraphZone As enuPCDChartZone) As Integer
    ''' <summary>
    ''' GraphChange and GraphSelChange take the graph ByRef, while CancelGraph takes it ByVal.
    ''' </summary>
    Sub GraphChange(ByRef oGraph As ZenveLor.IOTGraph)
    Sub GraphSelChange(ByRef oGraph As ZenveLor.IOTGraph)
    Sub CancelGraph(ByVal oGraph As ZenveLor.IOTGraph)
    ''' <summary>
    ''' Default settings are keyed by enuGraphType and passed as ByRef Object. This matches
    ''' IOTGraph's GetSettings and SetSettings, which also exchange Object values.
    ''' </summary>
    Function GetDefaultSettings(ByVal nGraphType As enuGraphType, ByRef oSettings As Object) As Boolean
    Function SetDefaultSettings(ByVal nGraphType As enuGraphType, ByRef oSettings As Object) As Boolean
    Sub Triangle(ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single, ByVal fX3 As Single, ByVal fY3 As Single, ByVal lLineColor As Integer, ByVal lFillColor As Integer)
    Sub Polygon(ByRef afArrXCoord() As Single, ByRef afYCoord() As Single, ByVal lNumPoints As Integer, ByVal lLineColor As Integer, ByVal lFillColor As Integer)
    ''' <summary>
    ''' Ellipse, SineWave and Arc take the size of one pixel in user scale for each axis and return
    ''' an Integer through ByRef nCount.
    ''' </summary>
    Sub Ellipse(ByVal fLeft As Single, ByVal fTop As Single, ByVal fRight As Single, ByVal fBottom As Single, ByVal lLineColor As Integer, ByVal lFillColor As Integer, ByVal fXOnePixelInUserScale As Single, ByVal fYOnePixelInUserScale As Single, ByRef nCount As Integer)
    Sub SineWave(ByVal fLeft As Single, ByVal fTop As Single, ByVal fRight As Single, ByVal fBottom As Single, ByVal fAmplitude As Single, ByVal fFrequency As Single, ByVal lLyneStyle As enuLineStyle, ByVal lLineColor As Integer, ByVal fXOnePixelInUserScale As Single, ByVal fYOnePixelInUserScale As Single, ByRef nCount As Integer)
    Sub Arc(ByVal fLeft As Single, ByVal fTop As Single, ByVal fRight As Single, ByVal fBottom As Single, ByVal fStartAngle As Single, ByVal fSweepAngle As Single, ByVal lLineColor As Integer, ByVal fXOnePixelInUserScale As Single, ByVal fYOnePixelInUserScale As Single, ByRef nCount As Integer)
    ''' <summary>
    ''' GetPlotArea returns an enuPCDChartZone for a caption and a plot type. ReleasePlotArea takes
    ''' a value of that same type, which pairs the two calls.
    ''' </summary>
    Function GetPlotArea(ByVal sCaption As String, ByVal nPlotType As enuPlotType) As enuPCDChartZone
    Sub ReleasePlotArea(ByVal nPlotArea As enuPCDChartZone)
    ''' <summary>
    ''' PolyLineWithColors takes a ByRef Integer color array beside the two coordinate arrays in
    ''' place of a single color.
    ''' </summary>
    Sub PolyLineWithColors(ByRef afArrXCoord() As Single, ByRef afYCoord() As Single, ByVal lNumPoints As Integer, ByRef anArrColors() As Integer)
    Sub VerticalMarker(ByVal nFlags As Short, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single, ByVal lColor As Integer)
    ''' <summary>
    ''' ClipText takes its text position, an option, a left-right-top-bottom box, an Integer color
    ''' and a ByRef font Object.
    ''' </summary>
    Sub ClipText(ByVal fX As Single, ByVal fY As Single, ByVal nOption As Integer, ByVal fLeft As Single, ByVal fRight As Single, ByVal fTop As Single, ByVal fBottom As Single, ByVal sText As String, ByVal lColor As Integer, ByRef oFont As Object)
    Function Clip(ByVal nChartZone As enuPCDChartZone, ByVal fUserX As Single, ByVal fUserY As Single, ByVal fDevWidth As Single, ByVal fDevHeight As Single, ByVal fHPixelOffset As Single, ByVal fVPixelOffset As Single) As Boolean

    Property PriceScalePosition() As ZenveLor.enuPriceScalePosition
    ''' <summary>
    ''' Because PlotCaption is the Default property, a caption can be read or written as
    ''' picture(zone) without naming the property.
    ''' </summary>
    Default Property PlotCaption(ByVal nPlotArea As enuPCDChartZone) As String
    Property CurrentX() As Single
    Property CurrentY() As Single
    Property DrawMode() As ZenveLor.enuPCDDrawMode
    Property LineStyle() As ZenveLor.enuLineStyle
    Property LineWidth() As Short
    Property TextAlign() As Integer
    Property FillColor() As Integer
    Property FillStyle() As ZenveLor.enuFillStyle
    Property BackColor() As Integer
    Property ForeColor() As Integer
    ''' <summary>
    ''' The device-context and window handles are typed as 32-bit Integer. hDC is writable, while
    ''' hWnd is read-only.
    ''' </summary>
    Property hDC() As Integer
    ReadOnly Property hWnd() As Integer
    Property DrawScale() As Integer
    Function GetGraphFont() As Object
    Sub SetGraphFont(ByVal oFont As Object)
    Property MousePointer() As Integer
    ''' <summary>
    ''' Palette is an indexed property that reads and writes one Integer per enuPCDPalette entry.
    ''' </summary>
    Property Palette(ByVal nPaletteIndex As enuPCDPalette) As Integer
    Property PriceMagnet() As Boolean
    Property UseClip() As Boolean
    ReadOnly Property LeftTBO() As Integer
    ReadOnly Property RightTBO() As Integer
    ''' <summary>
    ''' LoadTexture returns the Integer id that Texture accepts as lTextureId.
    ''' </summary>
    Function LoadTexture(ByVal sPath As String, ByVal nBitmapPixelSize As Short, ByVal lTransparentColor As Integer) As Integer
    ''' <summary>
    ''' Besides that id and a color, Texture takes the fTU and fTV pairs, an offset and a
    ''' destination rectangle.
    ''' </summary>
    Sub Texture(ByVal lTextureId As Integer, ByVal lColor As Integer, ByVal fTU1 As Single, ByVal fTV1 As Single, ByVal fTU2 As Single, ByVal fTV2 As Single, ByVal fOffsetX As Single, ByVal fOffsetY As Single, ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single)
    ''' <summary>
    ''' CreateBuffer ties a buffer to a graph, a z-order and a description, and returns an Integer
    ''' handle. EnableBuffer, ClearBuffer, DrawBuffer, DrawBufferEx and DestroyBuffer all take that
    ''' handle.
    ''' </summary>
    Function CreateBuffer(ByVal oGraph As ZenveLor.IOTGraph, ByVal lZOrder As enuZOrder, ByVal sDescription As String) As Integer
    Sub DestroyBuffer(ByVal lHandle As Integer)
    Sub EnableBuffer(ByVal lHandle As Integer, ByVal bEnable As Boolean, ByVal lScale As Integer)
    Sub ClearBuffer(ByVal lHandle As Integer)
    Sub DrawBuffer(ByVal lHandle As Integer)
    ''' <summary>
    ''' DrawBufferEx takes three start-and-count pairs, one each for vertices, lines and arcs.
    ''' </summary>
    Sub DrawBufferEx(ByVal lHandle As Integer, ByVal lDrawStartVertex As Integer, ByVal lDrawNumVertices As Integer, ByVal lDrawStartLine As Integer, ByVal lDrawNumLines As Integer, ByVal nDrawStartArc As Integer, ByVal nDrawNumArcs As Integer)
    Function CreateUserDevScale(ByVal fDevX As Single, ByVal fDevY As Single, ByVal fDevWidth As Single, ByVal fDevHeight As Single, ByVal fUserX As Single, ByVal fUserY As Single, ByVal fUserWidth As Single, ByVal fUserHeight As Single) As Integer
    ''' <summary>
    ''' CreateUserDevScaleEx repeats CreateUserDevScale's device and user rectangles, with a leading
    ''' bLog flag.
    ''' </summary>
    Function CreateUserDevScaleEx(ByVal bLog As Boolean, ByVal fDevX As Single, ByVal fDevY As Single, ByVal fDevWidth As Single, ByVal fDevHeight As Single, ByVal fUserX As Single, ByVal fUserY As Single, ByVal fUserWidth As Single, ByVal fUserHeight As Single) As Integer
    Function Create3DIdentityScale() As Integer
    Function WithinArea(ByVal nScale As Integer, ByVal fX As Single, ByVal fY As Single, ByVal bIncludeBorder As Boolean) As Boolean
    ''' <summary>
    ''' UserScales returns a TypeUserScale value for a given scale handle.
    ''' </summary>
    ReadOnly Property UserScales(ByVal nScale As Integer) As TypeUserScale
    ''' <summary>
    ''' ScaleScreenCoordinates returns the adjusted coordinates through ByRef arguments, and a
    ''' Boolean chooses the conversion direction.
    ''' </summary>
    Sub ScaleScreenCoordinates(ByVal bConvertToMonitorCoordinates As Boolean, ByVal fX As Single, ByVal fY As Single, ByRef fXAdjusted As Single, ByRef fYAdjusted As Single)
    Sub AsyncSetFocus(ByVal lWndLostFocus As Integer)
    Sub SetCrossHairs(ByVal bVisible As Boolean, ByVal lX As Integer)
    Property BufferDrawing() As Boolean
    ''' <summary>
    ''' RecalcChart takes the calling plot ByRef along with an enuRecalcChart value.
    ''' </summary>
    Sub RecalcChart(ByVal nRecalc As enuRecalcChart, ByRef oCallerPlot As ZenveLor.IOTSystemPlotEx)
    ReadOnly Property API() As Boolean
    ReadOnly Property OnePixelSizeX() As Single
    ReadOnly Property OnePixelSizeY() As Single

End Interface
