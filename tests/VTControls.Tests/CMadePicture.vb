' CMadePicture implements the chart picture interface for control tests. Calls to Line and Text
' are appended in order to the public Lines and Texts lists. Texture calls are only counted, and
' each CreateBuffer call hands out the next handle. Text measures come from fixed per-character
' sizes, so tests can predict layout exactly. Every other member keeps nothing and returns its
' type's default value, except the auto-implemented properties, which simply hold whatever was
' last assigned.
Imports System.Collections.Generic
Imports ZenveLor

''' <summary>
''' A chart picture for the controls: it keeps what they draw in device pixels (texts with their
''' places, lines with their flags, textures) and hands out buffers. Text is 6 pixels a character
''' wide and 13 high. The picture's other members are not part of a control's job here.
''' </summary>
Public Class CMadePicture
    Implements IOTPicture

    ''' <summary>
    ''' Holds one Text call with its box and colour. The font and format are not kept.
    ''' </summary>
    Public Structure TText
        Dim sText As String
        Dim fX, fY, fWidth, fHeight As Single
        Dim lColor As Integer
    End Structure

    ''' <summary>
    ''' Holds one Line call, flags included, so tests can check how a line was styled.
    ''' </summary>
    Public Structure TLine
        Dim nFlags As Short
        Dim fX1, fY1, fX2, fY2 As Single
        Dim lColor As Integer
    End Structure

    ''' <summary>
    ''' Holds the texts in call order and is never cleared. A test has to compare counts or use a
    ''' fresh picture for each draw.
    ''' </summary>
    Public ReadOnly Texts As New List(Of TText)
    Public ReadOnly Lines As New List(Of TLine)
    ''' <summary>
    ''' Counts Texture calls, whatever texture id or coordinates they pass.
    ''' </summary>
    Public Textures As Integer
    ''' <summary>
    ''' Holds the last buffer handle given out. It starts at 0, so the first handle is 1.
    ''' </summary>
    Private mnBuffers As Integer

    ''' <summary>
    ''' Only this call is recorded. LineIntoMargin, VerticalMarker and the polyline calls leave
    ''' Lines unchanged.
    ''' </summary>
    Public Sub Line(ByVal nFlags As Short, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single, ByVal lColor As Integer) Implements IOTPicture.Line
        Lines.Add(New TLine With {.nFlags = nFlags, .fX1 = fX1, .fY1 = fY1, .fX2 = fX2, .fY2 = fY2, .lColor = lColor})
    End Sub
    Public Sub Text(ByVal sText As String, ByVal fX As Single, ByVal fY As Single, ByVal Width As Single, ByVal Height As Single, ByVal Color As Object, ByVal Font As Object, ByVal Format As enuTextFormat) Implements IOTPicture.Text
        ' CInt turns a Nothing colour into 0. A colour that can't convert to Integer raises an
        ' exception in this call.
        Texts.Add(New TText With {.sText = sText, .fX = fX, .fY = fY, .fWidth = Width, .fHeight = Height, .lColor = CInt(Color)})
    End Sub
    Public Function TextWidth(ByVal sText As String) As Single Implements IOTPicture.TextWidth
        ' For example, "Price" gives 6 × 5 = 30. Len of Nothing is 0, so a missing string measures
        ' 0.
        Return 6 * Len(sText)
    End Function
    Public Function TextWidthEx(ByVal sText As String, ByVal oFont As Object) As Single Implements IOTPicture.TextWidthEx
        ' The font is ignored, so this gives the same width as TextWidth.
        Return 6 * Len(sText)
    End Function
    Public Function TextHeight(ByVal sText As String) As Single Implements IOTPicture.TextHeight
        ' Every string, even an empty one, is 13 high.
        Return 13
    End Function
    Public Function TextHeightEx(ByVal sText As String, ByVal oFont As Object) As Single Implements IOTPicture.TextHeightEx
        Return 13
    End Function
    Public Function CreateBuffer(ByVal oGraph As IOTGraph, ByVal lZOrder As enuZOrder, ByVal sDescription As String) As Integer Implements IOTPicture.CreateBuffer
        ' Handles rise 1, 2, 3 for each picture instance. DestroyBuffer never lowers the count, so
        ' a handle is never reused.
        mnBuffers += 1
        Return mnBuffers
    End Function
    Public Sub Texture(ByVal lTextureId As Integer, ByVal lColor As Integer, ByVal fTU1 As Single, ByVal fTV1 As Single, ByVal fTU2 As Single, ByVal fTV2 As Single, ByVal fOffsetX As Single, ByVal fOffsetY As Single, ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single) Implements IOTPicture.Texture
        Textures += 1
    End Sub

    ''' <summary>
    ''' Unlike Line, this keeps nothing, so margin lines never appear in Lines.
    ''' </summary>
    Public Sub LineIntoMargin(ByVal nFlags As Short, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single, ByVal lColor As Integer) Implements IOTPicture.LineIntoMargin
    End Sub
    Public Sub PolyLine(ByRef afArrXCoord() As Single, ByRef afArrYCoord() As Single, ByVal lNumPoints As Integer, ByVal lColor As Integer) Implements IOTPicture.PolyLine
    End Sub
    Public Sub PolyLineIntoMargin(ByRef afArrXCoord() As Single, ByRef afArrYCoord() As Single, ByVal lNumPoints As Integer, ByVal lColor As Integer) Implements IOTPicture.PolyLineIntoMargin
    End Sub
    Public Sub DrawSignal(ByVal nSignal As enuSignals, ByVal fX As Single, ByVal fY As Single) Implements IOTPicture.DrawSignal
    End Sub
    Public Sub DrawBitmap(ByVal oPicture As Object, ByVal fX As Single, ByVal fY As Single, ByVal Width As Single, ByVal Height As Single, ByVal TransparentColor As Object) Implements IOTPicture.DrawBitmap
    End Sub
    ''' <summary>
    ''' A Function with no Return gives 0 here. The coordinate conversions below therefore all map
    ''' to 0.
    ''' </summary>
    Public Function XDevToUser(ByVal fDevX As Single, ByVal nScale As Integer) As Single Implements IOTPicture.XDevToUser
    End Function
    Public Function YDevToUser(ByVal fDevY As Single, ByVal nScale As Integer) As Single Implements IOTPicture.YDevToUser
    End Function
    Public Function XUserToDev(ByVal fUserX As Single, ByVal nScale As Integer) As Single Implements IOTPicture.XUserToDev
    End Function
    Public Function YUserToDev(ByVal fUserY As Single, ByVal nScale As Integer) As Single Implements IOTPicture.YUserToDev
    End Function
    ''' <summary>
    ''' This returns False, and the ByRef outputs keep whatever the caller passed in.
    ''' </summary>
    Public Function PointDevToUser(ByVal fDevX As Single, ByVal fDevY As Single, ByRef fUserX As Single, ByRef fUserY As Single, ByVal bPriceMagnet As Boolean, ByVal nScale As Integer) As Boolean Implements IOTPicture.PointDevToUser
    End Function
    Public Function PointUserToDev(ByVal fUserX As Single, ByVal fUserY As Single, ByRef fDevX As Single, ByRef fDevY As Single, ByVal bPriceMagnet As Boolean, ByVal nScale As Integer) As Boolean Implements IOTPicture.PointUserToDev
    End Function
    ''' <summary>
    ''' Returns False, so any point a caller tests counts as not visible.
    ''' </summary>
    Public Function PointVisible(ByVal fX As Single, ByVal fY As Single, ByVal nScale As Integer) As Boolean Implements IOTPicture.PointVisible
    End Function
    Public Sub Refresh() Implements IOTPicture.Refresh
    End Sub
    ''' <summary>
    ''' Returns 0 as the scale handle, and GetScale below also gives 0.
    ''' </summary>
    Public Function CreateScale(ByVal nGraphZone As enuPCDChartZone, ByVal fOriX As Single, ByVal fOriY As Single, ByVal fExtX As Single, ByVal fExtY As Single) As Integer Implements IOTPicture.CreateScale
    End Function
    Public Function SetChartAreaUserScaleFrom(ByVal nGraphZone As enuPCDChartZone, ByVal nFromScale As Integer) As Boolean Implements IOTPicture.SetChartAreaUserScaleFrom
    End Function
    Public Sub DestroyScale(ByVal nScale As Integer) Implements IOTPicture.DestroyScale
    End Sub
    ''' <summary>
    ''' The ByRef outputs are left as the caller passed them.
    ''' </summary>
    Public Sub GetScaleInfo(ByVal nScale As Integer, ByVal bUserScale As Boolean, ByRef fOriginX As Single, ByRef fOriginY As Single, ByRef fWidth As Single, ByRef fHeight As Single) Implements IOTPicture.GetScaleInfo
    End Sub
    Public Function GetScale(ByVal nGraphZone As enuPCDChartZone) As Integer Implements IOTPicture.GetScale
    End Function
    Public Sub GraphChange(ByRef oGraph As ZenveLor.IOTGraph) Implements IOTPicture.GraphChange
    End Sub
    Public Sub GraphSelChange(ByRef oGraph As ZenveLor.IOTGraph) Implements IOTPicture.GraphSelChange
    End Sub
    Public Sub CancelGraph(ByVal oGraph As ZenveLor.IOTGraph) Implements IOTPicture.CancelGraph
    End Sub
    ''' <summary>
    ''' Returns False, and oSettings is left untouched.
    ''' </summary>
    Public Function GetDefaultSettings(ByVal nGraphType As enuGraphType, ByRef oSettings As Object) As Boolean Implements IOTPicture.GetDefaultSettings
    End Function
    Public Function SetDefaultSettings(ByVal nGraphType As enuGraphType, ByRef oSettings As Object) As Boolean Implements IOTPicture.SetDefaultSettings
    End Function
    Public Sub Polygon(ByRef afArrXCoord() As Single, ByRef afYCoord() As Single, ByVal lNumPoints As Integer, ByVal lLineColor As Integer, ByVal lFillColor As Integer) Implements IOTPicture.Polygon
    End Sub
    Public Sub Ellipse(ByVal fLeft As Single, ByVal fTop As Single, ByVal fRight As Single, ByVal fBottom As Single, ByVal lLineColor As Integer, ByVal lFillColor As Integer, ByVal fXOnePixelInUserScale As Single, ByVal fYOnePixelInUserScale As Single, ByRef nCount As Integer) Implements IOTPicture.Ellipse
    End Sub
    Public Sub SineWave(ByVal fLeft As Single, ByVal fTop As Single, ByVal fRight As Single, ByVal fBottom As Single, ByVal fAmplitude As Single, ByVal fFrequency As Single, ByVal lLyneStyle As enuLineStyle, ByVal lLineColor As Integer, ByVal fXOnePixelInUserScale As Single, ByVal fYOnePixelInUserScale As Single, ByRef nCount As Integer) Implements IOTPicture.SineWave
    End Sub
    Public Sub Arc(ByVal fLeft As Single, ByVal fTop As Single, ByVal fRight As Single, ByVal fBottom As Single, ByVal fStartAngle As Single, ByVal fSweepAngle As Single, ByVal lLineColor As Integer, ByVal fXOnePixelInUserScale As Single, ByVal fYOnePixelInUserScale As Single, ByRef nCount As Integer) Implements IOTPicture.Arc
    End Sub
    Public Function GetPlotArea(ByVal sCaption As String, ByVal nPlotType As enuPlotType) As enuPCDChartZone Implements IOTPicture.GetPlotArea
    End Function
    Public Sub ReleasePlotArea(ByVal nPlotArea As enuPCDChartZone) Implements IOTPicture.ReleasePlotArea
    End Sub
    Public Sub PolyLineWithColors(ByRef afArrXCoord() As Single, ByRef afYCoord() As Single, ByVal lNumPoints As Integer, ByRef anArrColors() As Integer) Implements IOTPicture.PolyLineWithColors
    End Sub
    ''' <summary>
    ''' Markers are not added to Lines.
    ''' </summary>
    Public Sub VerticalMarker(ByVal nFlags As Short, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single, ByVal lColor As Integer) Implements IOTPicture.VerticalMarker
    End Sub
    Public Sub ClipText(ByVal fX As Single, ByVal fY As Single, ByVal nOption As Integer, ByVal fLeft As Single, ByVal fRight As Single, ByVal fTop As Single, ByVal fBottom As Single, ByVal sText As String, ByVal lColor As Integer, ByRef oFont As Object) Implements IOTPicture.ClipText
    End Sub
    ''' <summary>
    ''' Returns False.
    ''' </summary>
    Public Function Clip(ByVal nChartZone As enuPCDChartZone, ByVal fUserX As Single, ByVal fUserY As Single, ByVal fDevWidth As Single, ByVal fDevHeight As Single, ByVal fHPixelOffset As Single, ByVal fVPixelOffset As Single) As Boolean Implements IOTPicture.Clip
    End Function
    ''' <summary>
    ''' Auto-implemented, so it returns the last value set, and Nothing or 0 before that.
    ''' </summary>
    Public Property PriceScalePosition As ZenveLor.enuPriceScalePosition Implements IOTPicture.PriceScalePosition
    ''' <summary>
    ''' Being Default, this can be read as picture(zone). The setter discards its value and the
    ''' getter returns Nothing.
    ''' </summary>
    Public Default Property PlotCaption(ByVal nPlotArea As enuPCDChartZone) As String Implements IOTPicture.PlotCaption
        Get
        End Get
        Set(value As String)
        End Set
    End Property
    Public Property CurrentX As Single Implements IOTPicture.CurrentX
    Public Property CurrentY As Single Implements IOTPicture.CurrentY
    Public Property DrawMode As ZenveLor.enuPCDDrawMode Implements IOTPicture.DrawMode
    Public Property LineStyle As ZenveLor.enuLineStyle Implements IOTPicture.LineStyle
    Public Property LineWidth As Short Implements IOTPicture.LineWidth
    Public Property TextAlign As Integer Implements IOTPicture.TextAlign
    Public Property FillColor As Integer Implements IOTPicture.FillColor
    Public Property FillStyle As ZenveLor.enuFillStyle Implements IOTPicture.FillStyle
    Public Property BackColor As Integer Implements IOTPicture.BackColor
    Public Property ForeColor As Integer Implements IOTPicture.ForeColor
    ''' <summary>
    ''' hDC holds any number assigned to it, while hWnd always reads 0.
    ''' </summary>
    Public Property hDC As Integer Implements IOTPicture.hDC
    Public ReadOnly Property hWnd() As Integer Implements IOTPicture.hWnd
        Get
        End Get
    End Property
    Public Property DrawScale As Integer Implements IOTPicture.DrawScale
    Public Function GetGraphFont() As Object Implements IOTPicture.GetGraphFont
    End Function
    Public Sub SetGraphFont(ByVal oFont As Object) Implements IOTPicture.SetGraphFont
    End Sub
    Public Property MousePointer As Integer Implements IOTPicture.MousePointer
    ''' <summary>
    ''' Setting a palette entry keeps nothing, and every entry reads back as 0.
    ''' </summary>
    Public Property Palette(ByVal nPaletteIndex As enuPCDPalette) As Integer Implements IOTPicture.Palette
        Get
        End Get
        Set(value As Integer)
        End Set
    End Property
    Public Property PriceMagnet As Boolean Implements IOTPicture.PriceMagnet
    Public Property UseClip As Boolean Implements IOTPicture.UseClip
    ''' <summary>
    ''' Both trim offsets read 0.
    ''' </summary>
    Public ReadOnly Property LeftTBO() As Integer Implements IOTPicture.LeftTBO
        Get
        End Get
    End Property
    Public ReadOnly Property RightTBO() As Integer Implements IOTPicture.RightTBO
        Get
        End Get
    End Property
    ''' <summary>
    ''' Returns texture id 0, whatever the path.
    ''' </summary>
    Public Function LoadTexture(ByVal sPath As String, ByVal nBitmapPixelSize As Short, ByVal lTransparentColor As Integer) As Integer Implements IOTPicture.LoadTexture
    End Function
    ''' <summary>
    ''' Buffers are not tracked, so destroying, enabling, clearing or drawing one has no effect on
    ''' the counters.
    ''' </summary>
    Public Sub DestroyBuffer(ByVal lHandle As Integer) Implements IOTPicture.DestroyBuffer
    End Sub
    Public Sub EnableBuffer(ByVal lHandle As Integer, ByVal bEnable As Boolean, ByVal lScale As Integer) Implements IOTPicture.EnableBuffer
    End Sub
    Public Sub ClearBuffer(ByVal lHandle As Integer) Implements IOTPicture.ClearBuffer
    End Sub
    Public Sub DrawBufferEx(ByVal lHandle As Integer, ByVal lDrawStartVertex As Integer, ByVal lDrawNumVertices As Integer, ByVal lDrawStartLine As Integer, ByVal lDrawNumLines As Integer, ByVal nDrawStartArc As Integer, ByVal nDrawNumArcs As Integer) Implements IOTPicture.DrawBufferEx
    End Sub
    ''' <summary>
    ''' Both scale builders return 0.
    ''' </summary>
    Public Function CreateUserDevScale(ByVal fDevX As Single, ByVal fDevY As Single, ByVal fDevWidth As Single, ByVal fDevHeight As Single, ByVal fUserX As Single, ByVal fUserY As Single, ByVal fUserWidth As Single, ByVal fUserHeight As Single) As Integer Implements IOTPicture.CreateUserDevScale
    End Function
    Public Function CreateUserDevScaleEx(ByVal bLog As Boolean, ByVal fDevX As Single, ByVal fDevY As Single, ByVal fDevWidth As Single, ByVal fDevHeight As Single, ByVal fUserX As Single, ByVal fUserY As Single, ByVal fUserWidth As Single, ByVal fUserHeight As Single) As Integer Implements IOTPicture.CreateUserDevScaleEx
    End Function
    Public Function Create3DIdentityScale() As Integer Implements IOTPicture.Create3DIdentityScale
    End Function
    ''' <summary>
    ''' Returns False, so no point counts as inside an area.
    ''' </summary>
    Public Function WithinArea(ByVal nScale As Integer, ByVal fX As Single, ByVal fY As Single, ByVal bIncludeBorder As Boolean) As Boolean Implements IOTPicture.WithinArea
    End Function
    ''' <summary>
    ''' Returns the default value of TypeUserScale for any scale number.
    ''' </summary>
    Public ReadOnly Property UserScales(ByVal nScale As Integer) As TypeUserScale Implements IOTPicture.UserScales
        Get
        End Get
    End Property
    ''' <summary>
    ''' The ByRef adjusted outputs are left untouched.
    ''' </summary>
    Public Sub ScaleScreenCoordinates(ByVal bConvertToMonitorCoordinates As Boolean, ByVal fX As Single, ByVal fY As Single, ByRef fXAdjusted As Single, ByRef fYAdjusted As Single) Implements IOTPicture.ScaleScreenCoordinates
    End Sub
    Public Sub AsyncSetFocus(ByVal lWndLostFocus As Integer) Implements IOTPicture.AsyncSetFocus
    End Sub
    Public Sub SetCrossHairs(ByVal bVisible As Boolean, ByVal lX As Integer) Implements IOTPicture.SetCrossHairs
    End Sub
    Public Property BufferDrawing As Boolean Implements IOTPicture.BufferDrawing
    Public Sub RecalcChart(ByVal nRecalc As enuRecalcChart, ByRef oCallerPlot As ZenveLor.IOTSystemPlotEx) Implements IOTPicture.RecalcChart
    End Sub
    ''' <summary>
    ''' Reads False.
    ''' </summary>
    Public ReadOnly Property API() As Boolean Implements IOTPicture.API
        Get
        End Get
    End Property
    ''' <summary>
    ''' Reads 0. A caller that divides a Single by it gets infinity or NaN, not an exception.
    ''' </summary>
    Public ReadOnly Property OnePixelSizeX() As Single Implements IOTPicture.OnePixelSizeX
        Get
        End Get
    End Property
    Public ReadOnly Property OnePixelSizeY() As Single Implements IOTPicture.OnePixelSizeY
        Get
        End Get
    End Property
    Public Sub DrawBuffer(ByVal lHandle As Integer) Implements IOTPicture.DrawBuffer
    End Sub
    ''' <summary>
    ''' Triangles are not recorded.
    ''' </summary>
    Public Sub Triangle(ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single, ByVal fX3 As Single, ByVal fY3 As Single, ByVal lLineColor As Integer, ByVal lFillColor As Integer) Implements IOTPicture.Triangle
    End Sub
End Class
