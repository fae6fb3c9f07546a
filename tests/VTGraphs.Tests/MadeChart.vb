' Stands in for a chart window so drawing objects can run without a screen. A 400 by 300 bitmap is
' the picture, and coordinates handed in are turned into its pixels through a table of scales
' keyed by integer. Scale 1 is the price plot, and a number with no entry falls back to it. Tests
' add graphs with AddGraph, which initialises each one against this object and the bars, then
' drive them with Place or Paint. Each drawing call converts through whatever scale the drawings
' put in DrawScale. Segments and texts are also kept in Lines and Texts for assertions.
Imports System.Drawing.Drawing2D

''' <summary>
''' A chart picture for the drawing tests: the drawings' IOTPicture and IOTGraphManager over a
''' bitmap. Its price plot shows TBO 0 to Bars across and MinPrice to MaxPrice up, which is
''' scale 1 (any scale but 0 reads as it; 0 is device pixels). What the drawings draw lands on
''' the bitmap and in Lines and Texts, in device pixels.
''' </summary>
Public Class CMadeChart
    Implements IOTPicture, IOTGraphManager

    ''' <summary>
    ''' One recorded segment, already in bitmap pixels: the corners after DevX and DevY, plus the
    ''' flags and the OLE color exactly as the drawing passed them, before the color is masked for
    ''' the pen.
    ''' </summary>
    Public Structure TLine
        Dim fX1, fY1, fX2, fY2 As Single
        Dim nFlags As Short
        Dim lColor As Integer
    End Structure

    ''' <summary>
    ''' Fixed at 400 by 300 pixels; Width and Height read from it, so every conversion below scales
    ''' to this size.
    ''' </summary>
    Public ReadOnly Picture As Bitmap
    ''' <summary>
    ''' Gets one entry per call to Line, whether it came directly, through LineIntoMargin or
    ''' VerticalMarker, or as one segment of a polyline or sine wave; polygons, triangles, ellipses,
    ''' arcs, bitmaps and textures draw without adding entries.
    ''' </summary>
    Public ReadOnly Lines As New List(Of TLine)
    ''' <summary>
    ''' Holds each string given to Text or ClipText, plus "signal N" for each DrawSignal, in call
    ''' order.
    ''' </summary>
    Public ReadOnly Texts As New List(Of String)
    ''' <summary>
    ''' Painted in list order by Paint, so later graphs draw over earlier ones.
    ''' </summary>
    Public ReadOnly Graphs As New List(Of IOTGraph)
    ''' <summary>
    ''' Texture paths in load order; entry i is the path of the texture whose id LoadTexture
    ''' returned as i, since this list grows in step with maoTextures.
    ''' </summary>
    Public ReadOnly Textures As New List(Of String)
    ''' <summary>
    ''' Counts GraphChange calls so a test can see whether a drawing reported a change.
    ''' </summary>
    Public Changes As Integer
    Private ReadOnly moDP As COTDPBase
    Private ReadOnly moGraphics As Graphics
    Private ReadOnly mfBars, mfMin, mfMax As Single
    ''' <summary>
    ''' Key 1 is set by the constructor and DestroyScale never removes it, so the fallback in Scale
    ''' and the Max in CreateScale always have an entry to use.
    ''' </summary>
    Private ReadOnly maScales As New Dictionary(Of Integer, RectangleF)
    Private ReadOnly maoTextures As New List(Of Bitmap)
    ''' <summary>
    ''' Keyed by graph type; SetDefaultSettings replaces any earlier entry for the same type.
    ''' </summary>
    Private ReadOnly moDefaults As New Dictionary(Of enuGraphType, Object)

    Public Sub New(ByVal oDP As COTDPBase, ByVal fBars As Single, ByVal fMinPrice As Single, ByVal fMaxPrice As Single)
        moDP = oDP
        Picture = New Bitmap(400, 300)
        moGraphics = Graphics.FromImage(Picture)
        ' Cleared to white so tests can tell drawn pixels from the background; this matches
        ' BackColor and the background palette entry.
        moGraphics.Clear(Color.White)
        mfBars = fBars : mfMin = fMinPrice : mfMax = fMaxPrice
        ' Scale 1 runs left to right over TBO 0 to fBars and top to bottom from fMaxPrice down to
        ' fMinPrice, so its height is negative. With Bars 40, MinPrice 10 and MaxPrice 20 the
        ' rectangle is X 0, Y 20, width 40, height -10.
        maScales(1) = New RectangleF(0, fMaxPrice, fBars, fMinPrice - fMaxPrice)
    End Sub

    Public ReadOnly Property Width As Single
        Get
            Return Picture.Width
        End Get
    End Property

    Public ReadOnly Property Height As Single
        Get
            Return Picture.Height
        End Get
    End Property

    ''' <summary>Draws every graph the way the chart's paint does.</summary>
    Public Sub Paint()
        For Each oGraph As IOTGraph In Graphs
            ' Every graph gets the whole bitmap as its device area and TBO 0 to CInt(mfBars) as
            ' its bar range; CInt rounds a half to the nearest even integer, so 40.5 bars gives
            ' 40.
            oGraph.Draw(0, 0, Width, Height, 0, CInt(mfBars))
        Next
    End Sub

    ''' <summary>Places a new drawing with the left button, from one chart point to another.</summary>
    Public Sub Place(ByVal oGraph As IOTGraph, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single)
        ' The three calls mimic a left-button drag: press at the first chart point, then move to
        ' the second and release there. Points go through scale 1 whatever DrawScale holds. With
        ' the example chart above, Place(g, 10, 15, 20, 12) presses at pixel (100, 150) and
        ' releases at (200, 240).
        oGraph.MouseDown(enuMouseButtons.enuLeftButton, 0, XUserToDev(fX1, 1), YUserToDev(fY1, 1), 0, 0, Width, Height)
        oGraph.MouseMove(enuMouseButtons.enuLeftButton, 0, XUserToDev(fX2, 1), YUserToDev(fY2, 1), 0, 0, Width, Height)
        oGraph.MouseUp(enuMouseButtons.enuLeftButton, 0, XUserToDev(fX2, 1), YUserToDev(fY2, 1), 0, 0, Width, Height)
    End Sub

    Private Function Scale(ByVal nScale As Integer) As RectangleF
        ' Any scale number without an entry, including negative and destroyed ones, maps through
        ' scale 1 rather than failing.
        Return If(maScales.ContainsKey(nScale), maScales(nScale), maScales(1))
    End Function

    Private Function DevX(ByVal fX As Single) As Single
        ' DrawScale 0 means the drawing already passes bitmap pixels, so they are kept as they
        ' are; any other value converts through that scale, which for an unknown number is scale
        ' 1.
        Return If(DrawScale = 0, fX, XUserToDev(fX, DrawScale))
    End Function

    Private Function DevY(ByVal fY As Single) As Single
        Return If(DrawScale = 0, fY, YUserToDev(fY, DrawScale))
    End Function

    Private Function Pen(ByVal lColor As Integer) As Pen
        ' The mask keeps the low 24 bits, which FromOle reads as red, green and blue from the
        ' lowest byte up, so &HFF is pure red and any high byte is dropped. The width is at least
        ' one pixel, so LineWidth 0 still draws.
        Dim oPen As New Pen(ColorTranslator.FromOle(lColor And &HFFFFFF), Math.Max(1, CInt(LineWidth)))
        ' Every style other than solid becomes the same dash.
        oPen.DashStyle = If(LineStyle = enuLineStyle.enuLineStyleSolid, DashStyle.Solid, DashStyle.Dash)
        Return oPen
    End Function

    Public Function XUserToDev(ByVal fUserX As Single, ByVal nScale As Integer) As Single Implements IOTPicture.XUserToDev
        If nScale = 0 Then Return fUserX
        ' Linear map from the scale's X range onto 0 to Width; with the example chart, TBO 10
        ' gives 10 / 40 * 400 = 100. A scale of width 0 divides by zero, which in Single gives
        ' infinity or NaN rather than an exception.
        Return (fUserX - Scale(nScale).X) / Scale(nScale).Width * Width
    End Function

    Public Function YUserToDev(ByVal fUserY As Single, ByVal nScale As Integer) As Single Implements IOTPicture.YUserToDev
        If nScale = 0 Then Return fUserY
        ' Because the height of scale 1 is negative, higher prices land nearer the top: with the
        ' example chart, price 15 gives (15 - 20) / -10 * 300 = 150, and price 20 gives 0.
        Return (fUserY - Scale(nScale).Y) / Scale(nScale).Height * Height
    End Function

    Public Function XDevToUser(ByVal fDevX As Single, ByVal nScale As Integer) As Single Implements IOTPicture.XDevToUser
        If nScale = 0 Then Return fDevX
        ' Inverse of XUserToDev: pixel 100 gives 0 + 100 / 400 * 40 = 10.
        Return Scale(nScale).X + fDevX / Width * Scale(nScale).Width
    End Function

    Public Function YDevToUser(ByVal fDevY As Single, ByVal nScale As Integer) As Single Implements IOTPicture.YDevToUser
        If nScale = 0 Then Return fDevY
        ' Inverse of YUserToDev: pixel 150 gives 20 + 150 / 300 * -10 = 15.
        Return Scale(nScale).Y + fDevY / Height * Scale(nScale).Height
    End Function

    Public Function PointDevToUser(ByVal fDevX As Single, ByVal fDevY As Single, ByRef fUserX As Single, ByRef fUserY As Single, ByVal bPriceMagnet As Boolean, ByVal nScale As Integer) As Boolean Implements IOTPicture.PointDevToUser
        ' bPriceMagnet has no effect here, and True is returned for every input.
        fUserX = XDevToUser(fDevX, nScale) : fUserY = YDevToUser(fDevY, nScale)
        Return True
    End Function

    Public Function PointUserToDev(ByVal fUserX As Single, ByVal fUserY As Single, ByRef fDevX As Single, ByRef fDevY As Single, ByVal bPriceMagnet As Boolean, ByVal nScale As Integer) As Boolean Implements IOTPicture.PointUserToDev
        fDevX = XUserToDev(fUserX, nScale) : fDevY = YUserToDev(fUserY, nScale)
        Return True
    End Function

    Public Function PointVisible(ByVal fX As Single, ByVal fY As Single, ByVal nScale As Integer) As Boolean Implements IOTPicture.PointVisible
        ' Checks against the ranges of scale 1 with inclusive ends whatever nScale is, so TBO 0,
        ' TBO Bars and both price limits count as visible.
        Return fX >= 0 AndAlso fX <= mfBars AndAlso fY >= mfMin AndAlso fY <= mfMax
    End Function

    Public Sub Line(ByVal nFlags As Short, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single, ByVal lColor As Integer) Implements IOTPicture.Line, IOTPicture.LineIntoMargin, IOTPicture.VerticalMarker
        ' Corners are converted before storing, so Lines holds bitmap pixels even when the drawing
        ' worked in chart units.
        Dim tLine As New TLine With {.fX1 = DevX(fX1), .fY1 = DevY(fY1), .fX2 = DevX(fX2), .fY2 = DevY(fY2), .nFlags = nFlags, .lColor = lColor}
        Lines.Add(tLine)
        ' With flags equal to enuLineFlags.B the two points are opposite corners of an outlined
        ' rectangle; Min and Abs let the corners come in either order.
        If nFlags = enuLineFlags.B Then
            moGraphics.DrawRectangle(Pen(lColor), Math.Min(tLine.fX1, tLine.fX2), Math.Min(tLine.fY1, tLine.fY2), Math.Abs(tLine.fX2 - tLine.fX1), Math.Abs(tLine.fY2 - tLine.fY1))
        Else
            moGraphics.DrawLine(Pen(lColor), tLine.fX1, tLine.fY1, tLine.fX2, tLine.fY2)
        End If
    End Sub

    Public Sub PolyLine(ByRef afArrXCoord() As Single, ByRef afArrYCoord() As Single, ByVal lNumPoints As Integer, ByVal lColor As Integer) Implements IOTPicture.PolyLine, IOTPicture.PolyLineIntoMargin
        ' n points give n - 1 segments, each a separate Line call with flags 0; fewer than two
        ' points add nothing.
        For i As Integer = 1 To lNumPoints - 1
            Line(0, afArrXCoord(i - 1), afArrYCoord(i - 1), afArrXCoord(i), afArrYCoord(i), lColor)
        Next
    End Sub

    Public Sub PolyLineWithColors(ByRef afArrXCoord() As Single, ByRef afYCoord() As Single, ByVal lNumPoints As Integer, ByRef anArrColors() As Integer) Implements IOTPicture.PolyLineWithColors
        For i As Integer = 1 To lNumPoints - 1
            ' Segment i takes the color of its end point, so anArrColors(0) is never read.
            Line(0, afArrXCoord(i - 1), afYCoord(i - 1), afArrXCoord(i), afYCoord(i), anArrColors(i))
        Next
    End Sub

    Public Sub Polygon(ByRef afArrXCoord() As Single, ByRef afYCoord() As Single, ByVal lNumPoints As Integer, ByVal lLineColor As Integer, ByVal lFillColor As Integer) Implements IOTPicture.Polygon
        Dim aPoints(lNumPoints - 1) As PointF
        For i As Integer = 0 To lNumPoints - 1
            aPoints(i) = New PointF(DevX(afArrXCoord(i)), DevY(afYCoord(i)))
        Next
        ' The fill goes first and the outline second, so the outline stays visible over the fill;
        ' neither adds to Lines.
        moGraphics.FillPolygon(New SolidBrush(ColorTranslator.FromOle(lFillColor And &HFFFFFF)), aPoints)
        moGraphics.DrawPolygon(Pen(lLineColor), aPoints)
    End Sub

    Public Sub Triangle(ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single, ByVal fX3 As Single, ByVal fY3 As Single, ByVal lLineColor As Integer, ByVal lFillColor As Integer) Implements IOTPicture.Triangle
        ' Packs the three corners into arrays so a triangle takes the same conversion and
        ' fill-then-outline path as Polygon.
        Polygon(New Single() {fX1, fX2, fX3}, New Single() {fY1, fY2, fY3}, 3, lLineColor, lFillColor)
    End Sub

    Private Function Box(ByVal fLeft As Single, ByVal fTop As Single, ByVal fRight As Single, ByVal fBottom As Single) As RectangleF
        ' Each corner is converted on its own, so the box can be given in chart units or in
        ' pixels, as DrawScale says.
        Dim fX1 As Single = DevX(fLeft), fX2 As Single = DevX(fRight), fY1 As Single = DevY(fTop), fY2 As Single = DevY(fBottom)
        ' Normalises the corners so right may lie left of left, and keeps each side at least one
        ' pixel so a flat ellipse or arc still draws; pixel corners 100 and 80 give X 80, width
        ' 20.
        Return New RectangleF(Math.Min(fX1, fX2), Math.Min(fY1, fY2), Math.Max(1, Math.Abs(fX2 - fX1)), Math.Max(1, Math.Abs(fY2 - fY1)))
    End Function

    Public Sub Ellipse(ByVal fLeft As Single, ByVal fTop As Single, ByVal fRight As Single, ByVal fBottom As Single, ByVal lLineColor As Integer, ByVal lFillColor As Integer, ByVal fXOnePixelInUserScale As Single, ByVal fYOnePixelInUserScale As Single, ByRef nCount As Integer) Implements IOTPicture.Ellipse
        moGraphics.DrawEllipse(Pen(lLineColor), Box(fLeft, fTop, fRight, fBottom))
    End Sub

    Public Sub Arc(ByVal fLeft As Single, ByVal fTop As Single, ByVal fRight As Single, ByVal fBottom As Single, ByVal fStartAngle As Single, ByVal fSweepAngle As Single, ByVal lLineColor As Integer, ByVal fXOnePixelInUserScale As Single, ByVal fYOnePixelInUserScale As Single, ByRef nCount As Integer) Implements IOTPicture.Arc
        ' The start angle arrives in radians and GDI+ takes degrees, hence the factor 180 / π; π /
        ' 2 becomes 90.
        moGraphics.DrawArc(Pen(lLineColor), Box(fLeft, fTop, fRight, fBottom), CSng(fStartAngle * 180 / Math.PI), 180)
    End Sub

    Public Sub SineWave(ByVal fLeft As Single, ByVal fTop As Single, ByVal fRight As Single, ByVal fBottom As Single, ByVal fAmplitude As Single, ByVal fFrequency As Single, ByVal lLyneStyle As enuLineStyle, ByVal lLineColor As Integer, ByVal fXOnePixelInUserScale As Single, ByVal fYOnePixelInUserScale As Single, ByRef nCount As Integer) Implements IOTPicture.SineWave
        ' Records the box's diagonal as one straight segment through Line, so it is counted in
        ' Lines.
        Line(0, fLeft, fTop, fRight, fBottom, lLineColor)
    End Sub

    ''' <summary>
    ''' Inside this method Width and Height name the parameters, not the bitmap's size.
    ''' </summary>
    Public Sub Text(ByVal sText As String, ByVal fX As Single, ByVal fY As Single, ByVal Width As Single, ByVal Height As Single, ByVal Color As Object, ByVal Font As Object, ByVal Format As enuTextFormat) Implements IOTPicture.Text
        Texts.Add(sText)
        ' Only the anchor point is converted; whatever Color, Font and Format say, the text draws
        ' black in the default system font with its top-left corner at that point.
        moGraphics.DrawString(sText, SystemFonts.DefaultFont, Brushes.Black, DevX(fX), DevY(fY))
    End Sub

    Public Sub ClipText(ByVal fX As Single, ByVal fY As Single, ByVal nOption As Integer, ByVal fLeft As Single, ByVal fRight As Single, ByVal fTop As Single, ByVal fBottom As Single, ByVal sText As String, ByVal lColor As Integer, ByRef oFont As Object) Implements IOTPicture.ClipText
        ' The clip bounds and nOption are not applied; sending everything through Text means
        ' clipped text also lands in Texts.
        Text(sText, fX, fY, 0, 0, lColor, oFont, 0)
    End Sub

    Public Function TextWidth(ByVal sText As String) As Single Implements IOTPicture.TextWidth
        ' Measured with the bitmap's graphics and the same default font Text draws with, so the
        ' result is in bitmap pixels and matches what appears.
        Return moGraphics.MeasureString(sText, SystemFonts.DefaultFont).Width
    End Function

    Public Function TextWidthEx(ByVal sText As String, ByVal oFont As Object) As Single Implements IOTPicture.TextWidthEx
        ' The font argument has no effect; the width is the default-font one from TextWidth.
        Return TextWidth(sText)
    End Function

    Public Function TextHeight(ByVal sText As String) As Single Implements IOTPicture.TextHeight
        Return moGraphics.MeasureString(sText, SystemFonts.DefaultFont).Height
    End Function

    Public Function TextHeightEx(ByVal sText As String, ByVal oFont As Object) As Single Implements IOTPicture.TextHeightEx
        Return TextHeight(sText)
    End Function

    Public Sub DrawSignal(ByVal nSignal As enuSignals, ByVal fX As Single, ByVal fY As Single) Implements IOTPicture.DrawSignal
        ' Nothing is drawn; the signal's enum value is recorded, so value 3 shows as "signal 3".
        Texts.Add("signal " & CInt(nSignal))
    End Sub

    Public Sub DrawBitmap(ByVal oPicture As Object, ByVal fX As Single, ByVal fY As Single, ByVal Width As Single, ByVal Height As Single, ByVal TransparentColor As Object) Implements IOTPicture.DrawBitmap
        ' Only the position is converted; Width and Height here are the parameters and go to
        ' DrawImage as pixels. The cast throws for anything that is not an Image.
        moGraphics.DrawImage(CType(oPicture, Image), DevX(fX), DevY(fY), Width, Height)
    End Sub

    Public Function LoadTexture(ByVal sPath As String, ByVal nBitmapPixelSize As Short, ByVal lTransparentColor As Integer) As Integer Implements IOTPicture.LoadTexture
        Textures.Add(sPath)
        ' Backslashes become the platform separator, so paths written with them load on any OS.
        ' The Bitmap constructor throws if the file cannot be read, and by then the path is
        ' already in Textures.
        Dim oTexture As New Bitmap(sPath.Replace("\"c, IO.Path.DirectorySeparatorChar))
        oTexture.MakeTransparent(ColorTranslator.FromOle(lTransparentColor And &HFFFFFF))
        maoTextures.Add(oTexture)
        ' The id is the texture's index in maoTextures, so the first load returns 0; Texture
        ' indexes the list with it.
        Return maoTextures.Count - 1
    End Function

    Public Sub Texture(ByVal lTextureId As Integer, ByVal lColor As Integer, ByVal fTU1 As Single, ByVal fTV1 As Single, ByVal fTU2 As Single, ByVal fTV2 As Single, ByVal fOffsetX As Single, ByVal fOffsetY As Single, ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single) Implements IOTPicture.Texture
        ' An id that LoadTexture never returned makes the list indexer throw.
        Dim oTexture As Bitmap = maoTextures(lTextureId)
        ' TU and TV are fractions of the texture: on a 64-pixel-wide texture, TU1 0.25 and TU2
        ' 0.75 pick the source strip from x 16, 32 pixels wide. The destination size is taken as
        ' pixels, unconverted.
        moGraphics.DrawImage(oTexture, New RectangleF(DevX(fX), DevY(fY), fWidth, fHeight),
                             New RectangleF(fTU1 * oTexture.Width, fTV1 * oTexture.Height, (fTU2 - fTU1) * oTexture.Width, (fTV2 - fTV1) * oTexture.Height), GraphicsUnit.Pixel)
    End Sub

    Public Sub Refresh() Implements IOTPicture.Refresh
    End Sub

    Public Sub GraphChange(ByRef oGraph As IOTGraph) Implements IOTPicture.GraphChange
        Changes += 1
    End Sub

    Public Sub GraphSelChange(ByRef oGraph As IOTGraph) Implements IOTPicture.GraphSelChange
    End Sub

    Public Sub CancelGraph(ByVal oGraph As IOTGraph) Implements IOTPicture.CancelGraph
    End Sub

    Public Function GetDefaultSettings(ByVal nGraphType As enuGraphType, ByRef oSettings As Object) As Boolean Implements IOTPicture.GetDefaultSettings
        ' When no default is stored for the type, TryGetValue returns False and leaves oSettings
        ' as Nothing.
        Return moDefaults.TryGetValue(nGraphType, oSettings)
    End Function

    Public Function SetDefaultSettings(ByVal nGraphType As enuGraphType, ByRef oSettings As Object) As Boolean Implements IOTPicture.SetDefaultSettings
        moDefaults(nGraphType) = oSettings
        Return True
    End Function

    Public Function CreateScale(ByVal nGraphZone As enuPCDChartZone, ByVal fOriX As Single, ByVal fOriY As Single, ByVal fExtX As Single, ByVal fExtY As Single) As Integer Implements IOTPicture.CreateScale
        ' Key 1 always exists, so the first scale created is 2. Numbers follow the current highest
        ' key, so destroying the highest scale lets its number be handed out again, while a gap
        ' lower down is never refilled.
        Dim nScale As Integer = maScales.Keys.Max() + 1
        ' Origin and extents are stored as given, and a negative extent flips that axis, as scale
        ' 1 does for price. The zone argument has no effect.
        maScales(nScale) = New RectangleF(fOriX, fOriY, fExtX, fExtY)
        Return nScale
    End Function

    Public Function CreateUserDevScale(ByVal fDevX As Single, ByVal fDevY As Single, ByVal fDevWidth As Single, ByVal fDevHeight As Single, ByVal fUserX As Single, ByVal fUserY As Single, ByVal fUserWidth As Single, ByVal fUserHeight As Single) As Integer Implements IOTPicture.CreateUserDevScale
        ' Only the user rectangle is kept and the device rectangle is ignored, so the new scale
        ' still maps onto the whole bitmap.
        Return CreateScale(0, fUserX, fUserY, fUserWidth, fUserHeight)
    End Function

    Public Function CreateUserDevScaleEx(ByVal bLog As Boolean, ByVal fDevX As Single, ByVal fDevY As Single, ByVal fDevWidth As Single, ByVal fDevHeight As Single, ByVal fUserX As Single, ByVal fUserY As Single, ByVal fUserWidth As Single, ByVal fUserHeight As Single) As Integer Implements IOTPicture.CreateUserDevScaleEx
        ' Same as CreateUserDevScale; bLog has no effect, so the mapping stays linear.
        Return CreateScale(0, fUserX, fUserY, fUserWidth, fUserHeight)
    End Function

    Public Function Create3DIdentityScale() As Integer Implements IOTPicture.Create3DIdentityScale
        ' 0 is the number every conversion treats as bitmap pixels.
        Return 0
    End Function

    Public Function SetChartAreaUserScaleFrom(ByVal nGraphZone As enuPCDChartZone, ByVal nFromScale As Integer) As Boolean Implements IOTPicture.SetChartAreaUserScaleFrom
        Return True
    End Function

    Public Sub DestroyScale(ByVal nScale As Integer) Implements IOTPicture.DestroyScale
        ' Numbers 1 and below are never removed, which keeps the fallback and the Max in
        ' CreateScale working; removing a number that is not present does nothing.
        If nScale > 1 Then maScales.Remove(nScale)
    End Sub

    Public Sub GetScaleInfo(ByVal nScale As Integer, ByVal bUserScale As Boolean, ByRef fOriginX As Single, ByRef fOriginY As Single, ByRef fWidth As Single, ByRef fHeight As Single) Implements IOTPicture.GetScaleInfo
        ' For a user scale, an unknown number reports scale 1; otherwise the device scale is the
        ' full bitmap from 0, 0.
        Dim tScale As RectangleF = If(bUserScale, Scale(nScale), New RectangleF(0, 0, Width, Height))
        fOriginX = tScale.X : fOriginY = tScale.Y : fWidth = tScale.Width : fHeight = tScale.Height
    End Sub

    Public Function GetScale(ByVal nGraphZone As enuPCDChartZone) As Integer Implements IOTPicture.GetScale
        ' Every zone reports scale 1, the price plot.
        Return 1
    End Function

    Public Function WithinArea(ByVal nScale As Integer, ByVal fX As Single, ByVal fY As Single, ByVal bIncludeBorder As Boolean) As Boolean Implements IOTPicture.WithinArea
        Return True
    End Function

    Public ReadOnly Property UserScales(ByVal nScale As Integer) As TypeUserScale Implements IOTPicture.UserScales
        Get
            ' A new default structure on each read, whatever the scale.
            Return New TypeUserScale
        End Get
    End Property

    Public Function GetPlotArea(ByVal sCaption As String, ByVal nPlotType As enuPlotType) As enuPCDChartZone Implements IOTPicture.GetPlotArea
        ' Every request gets plot zone 1, and ReleasePlotArea does nothing, so plot areas are not
        ' tracked.
        Return enuPCDChartZone.enuChartZonePlot1
    End Function

    Public Sub ReleasePlotArea(ByVal nPlotArea As enuPCDChartZone) Implements IOTPicture.ReleasePlotArea
    End Sub

    Public Function Clip(ByVal nChartZone As enuPCDChartZone, ByVal fUserX As Single, ByVal fUserY As Single, ByVal fDevWidth As Single, ByVal fDevHeight As Single, ByVal fHPixelOffset As Single, ByVal fVPixelOffset As Single) As Boolean Implements IOTPicture.Clip
        Return False
    End Function

    Public Function CreateBuffer(ByVal oGraph As IOTGraph, ByVal lZOrder As enuZOrder, ByVal sDescription As String) As Integer Implements IOTPicture.CreateBuffer
        Return 0
    End Function

    ''' <summary>
    ''' One empty body serves four interface members: DestroyBuffer, ClearBuffer, DrawBuffer and
    ''' AsyncSetFocus.
    ''' </summary>
    Public Sub DestroyBuffer(ByVal lHandle As Integer) Implements IOTPicture.DestroyBuffer, IOTPicture.ClearBuffer, IOTPicture.DrawBuffer, IOTPicture.AsyncSetFocus
    End Sub

    Public Sub EnableBuffer(ByVal lHandle As Integer, ByVal bEnable As Boolean, ByVal lScale As Integer) Implements IOTPicture.EnableBuffer
    End Sub

    Public Sub DrawBufferEx(ByVal lHandle As Integer, ByVal lDrawStartVertex As Integer, ByVal lDrawNumVertices As Integer, ByVal lDrawStartLine As Integer, ByVal lDrawNumLines As Integer, ByVal nDrawStartArc As Integer, ByVal nDrawNumArcs As Integer) Implements IOTPicture.DrawBufferEx
    End Sub

    Public Sub ScaleScreenCoordinates(ByVal bConvertToMonitorCoordinates As Boolean, ByVal fX As Single, ByVal fY As Single, ByRef fXAdjusted As Single, ByRef fYAdjusted As Single) Implements IOTPicture.ScaleScreenCoordinates
        ' Screen and chart coordinates are taken to be the same in both directions.
        fXAdjusted = fX : fYAdjusted = fY
    End Sub

    Public Sub SetCrossHairs(ByVal bVisible As Boolean, ByVal lX As Integer) Implements IOTPicture.SetCrossHairs
    End Sub

    Public Sub RecalcChart(ByVal nRecalc As enuRecalcChart, ByRef oCallerPlot As IOTSystemPlotEx) Implements IOTPicture.RecalcChart
    End Sub

    Public Function GetGraphFont() As Object Implements IOTPicture.GetGraphFont
        Return Nothing
    End Function

    Public Sub SetGraphFont(ByVal oFont As Object) Implements IOTPicture.SetGraphFont
    End Sub

    Public Property Palette(ByVal nPaletteIndex As enuPCDPalette) As Integer Implements IOTPicture.Palette
        Get
            ' The background reads white and every other entry blue, as OLE colors; the setter
            ' discards its value.
            Return If(nPaletteIndex = enuPCDPalette.enuPalBackground, ColorTranslator.ToOle(Color.White), ColorTranslator.ToOle(Color.Blue))
        End Get
        Set(ByVal value As Integer)
        End Set
    End Property

    Public Property PlotCaption(ByVal nPlotArea As enuPCDChartZone) As String Implements IOTPicture.PlotCaption
        Get
            Return String.Empty
        End Get
        Set(ByVal value As String)
        End Set
    End Property

    Public Property PriceScalePosition As enuPriceScalePosition Implements IOTPicture.PriceScalePosition
    Public Property CurrentX As Single Implements IOTPicture.CurrentX
    Public Property CurrentY As Single Implements IOTPicture.CurrentY
    Public Property DrawMode As enuPCDDrawMode Implements IOTPicture.DrawMode
    Public Property LineStyle As enuLineStyle Implements IOTPicture.LineStyle
    Public Property LineWidth As Short Implements IOTPicture.LineWidth
    Public Property TextAlign As Integer Implements IOTPicture.TextAlign
    Public Property FillColor As Integer Implements IOTPicture.FillColor
    Public Property FillStyle As enuFillStyle Implements IOTPicture.FillStyle
    ''' <summary>
    ''' Starts white to match the bitmap the constructor clears.
    ''' </summary>
    Public Property BackColor As Integer = ColorTranslator.ToOle(Color.White) Implements IOTPicture.BackColor
    Public Property ForeColor As Integer Implements IOTPicture.ForeColor
    Public Property hDC As Integer Implements IOTPicture.hDC
    ''' <summary>
    ''' ReadOnly auto-properties that nothing here sets, so hWnd reads 0 and API reads False.
    ''' </summary>
    Public ReadOnly Property hWnd As Integer Implements IOTPicture.hWnd
    ''' <summary>
    ''' Drawings set this before drawing; 0 makes DevX and DevY pass coordinates through as pixels.
    ''' </summary>
    Public Property DrawScale As Integer Implements IOTPicture.DrawScale
    Public Property MousePointer As Integer Implements IOTPicture.MousePointer
    Public Property PriceMagnet As Boolean Implements IOTPicture.PriceMagnet
    Public Property UseClip As Boolean Implements IOTPicture.UseClip
    Public Property BufferDrawing As Boolean Implements IOTPicture.BufferDrawing
    Public ReadOnly Property API As Boolean Implements IOTPicture.API

    Public ReadOnly Property LeftTBO As Integer Implements IOTPicture.LeftTBO
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property RightTBO As Integer Implements IOTPicture.RightTBO
        Get
            ' Same rounding as the bar range in Paint.
            Return CInt(mfBars)
        End Get
    End Property

    Public ReadOnly Property OnePixelSizeX As Single Implements IOTPicture.OnePixelSizeX
        Get
            ' Chart units per pixel across: 40 bars over 400 pixels give 0.1 TBO.
            Return mfBars / Width
        End Get
    End Property

    Public ReadOnly Property OnePixelSizeY As Single Implements IOTPicture.OnePixelSizeY
        Get
            ' Price per pixel up, positive even though the height of scale 1 is negative: a range
            ' of 10 to 20 over 300 pixels gives about 0.0333.
            Return (mfMax - mfMin) / Height
        End Get
    End Property

    ''' <summary>The chart binds a graph it takes to itself and to its bars.</summary>
    Public Sub AddGraph(ByVal oGraph As IOTGraph, ByVal nChartZone As enuPCDChartZone) Implements IOTGraphManager.AddGraph
        ' The graph is initialised before it joins Graphs, so if Initialize throws, the graph is
        ' not painted. This object is passed as both of the first two arguments, and the bars
        ' given to the constructor as the third; the zone argument has no effect.
        oGraph.Initialize(Me, Me, moDP)
        Graphs.Add(oGraph)
    End Sub

    Public Sub DeleteGraph(ByRef oGraph As Object) Implements IOTGraphManager.DeleteGraph
        ' The cast throws for an object that is not an IOTGraph; a graph not in the list is left
        ' alone.
        Graphs.Remove(CType(oGraph, IOTGraph))
    End Sub

    Public Function CreateSystemPlot(ByVal oDP As IOTDP, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sCaption As String, ByVal sName As String, ByVal nPlotType As enuPlotType, ByVal sProgId As String, ByVal oChild As Object) As IOTSystemPlotEx Implements IOTGraphManager.CreateSystemPlot
        ' Any drawing that asks the manager for a system plot throws here.
        Throw New NotSupportedException()
    End Function

    Public Sub DeleteSystemPlot(ByVal oSystemPlot As IOTSystemPlotEx) Implements IOTGraphManager.DeleteSystemPlot
    End Sub

    ''' <summary>
    ''' Never set, so it reads Nothing.
    ''' </summary>
    Public ReadOnly Property SelectedGraph As IOTGraph Implements IOTGraphManager.SelectedGraph

    Public ReadOnly Property OTPicture As IOTPicture Implements IOTGraphManager.OTPicture
        Get
            ' The manager's picture is this same object.
            Return Me
        End Get
    End Property

    Public Property GraphMode As enuPCDGraphMode Implements IOTGraphManager.GraphMode

    Public Function KeyDown(ByVal nKeyCode As Short, ByVal nShift As enuKeyMasks) As Boolean Implements IOTGraphManager.KeyDown
        Return False
    End Function

    Public Function DoubleClick(ByVal fX As Single, ByVal fY As Single) As Boolean Implements IOTGraphManager.DoubleClick
        Return False
    End Function

    ''' <summary>
    ''' One method answers mouse down, move and up for the manager and returns False each time;
    ''' graphs get mouse input straight from Place instead.
    ''' </summary>
    Public Function MouseDown(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single) As Boolean Implements IOTGraphManager.MouseDown, IOTGraphManager.MouseMove, IOTGraphManager.MouseUp
        Return False
    End Function
End Class
