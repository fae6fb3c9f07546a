' Graphs call the IOTPicture drawing methods while Render asks each of them to Draw. Each drawing
' call converts its coordinates to device pixels at once, through the current scale, and keeps the
' shape as a closure. That closure goes into the enabled buffer, into the frame list while
' rendering, or straight onto the bitmap. Buffers, scales and textures take their handles from one
' counter, so 0 is never issued and serves as "pixels" and "no buffer". Render resets the current
' buffer and scale before each graph, and PaintFrame then layers the shapes that graph queued;
' Present copies the bitmap out. Mouse and key input reach the graphs through IOTGraphManager and
' render again when a graph takes it.
Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports ZenveLor

''' <summary>
''' The GDI+ drawing surface of a chart window: it holds the graphs placed on a control (a chart
''' fills it), gives them their picture (IOTPicture) and manages them (IOTGraphManager). What a
''' graph draws goes into buffers, lists of shapes in device pixels, which are painted onto the
''' surface's bitmap in the order the graph draws them (DrawBuffer); Render paints every graph
''' anew and shows the bitmap on the control, or on the Graphics the host hands in while it
''' paints (GraphicsObject). Coordinates are those of the current scale: 0 is device pixels, a
''' scale made by CreateUserDevScale maps a user rectangle (origin at its bottom left, Y up) onto
''' a device rectangle.
''' </summary>
Partial Public Class CGDIPlus
    Implements IOTPicture
    Implements IOTGraphManager

    ''' <summary>Raised when a graph shows or hides the crosshairs; the host draws them.</summary>
    Public Event DrawCrosshairs(ByVal bVisible As Boolean, ByVal lX As Integer, ByRef bRefresh As Boolean)

    ''' <summary>
    ''' A scale as it was created. The device rectangle is in pixels with Y down, the user
    ''' rectangle's Y and Height run upward from the device rectangle's bottom, and the zone is set
    ''' only by CreateScale (other scales carry enuChartZoneNone).
    ''' </summary>
    Private Structure TScaleDef
        Dim tDev As RectangleF
        Dim tUser As RectangleF
        Dim bLog As Boolean
        Dim nChartZone As enuPCDChartZone
    End Structure

    ''' <summary>
    ''' The shapes are closures over pixel coordinates that were already converted, so painting them
    ''' later needs no scale. bEnabled starts True.
    ''' </summary>
    Private Class CBuffer
        ''' <summary>
        ''' The owner; DeleteGraph drops every buffer whose graph is the one removed.
        ''' </summary>
        Friend oGraph As IOTGraph
        ''' <summary>
        ''' Used only while Render runs, to layer the buffer's shapes in PaintFrame; outside Render
        ''' they paint at once whatever this value is.
        ''' </summary>
        Friend nZOrder As enuZOrder
        Friend sDescription As String
        Friend bEnabled As Boolean = True
        ''' <summary>
        ''' Painted in the order added. ClearBuffer empties the list, and the next shape added then
        ''' records the scale anew in AddShape.
        ''' </summary>
        Friend ReadOnly colShapes As New List(Of Action(Of Graphics))
        ''' <summary>The scale the buffer was last enabled with, and the scale its shapes were drawn in.</summary>
        Friend nScale As Integer
        ''' <summary>
        ''' False when the first shape after an empty list was drawn with no known scale (pixels);
        ''' RescaleOf then leaves the shapes as drawn.
        ''' </summary>
        Friend bDrawnScaled As Boolean
        Friend tDrawnScale As TScaleDef
    End Class

    ''' <summary>
    ''' WithEvents so its Paint event can repaint the bitmap. While it is Nothing (before
    ''' Initialize, after Terminate), Present skips the control, and the cursor, focus and hWnd
    ''' members do nothing or give 0.
    ''' </summary>
    Private WithEvents moSurface As Control
    ''' <summary>
    ''' While this is not Nothing, Present draws on it and the Paint handler stands aside.
    ''' </summary>
    Private moGraphics As Graphics
    ''' <summary>
    ''' The bitmap and its Graphics are made and disposed together in Resize; the Graphics persists,
    ''' so RenderBuffer and direct shapes paint into the same picture Render cleared.
    ''' </summary>
    Private moBitmap As Bitmap
    Private moBitmapGraphics As Graphics
    ''' <summary>
    ''' Input is offered to the graphs in the order they joined, and Render draws them in that
    ''' order, so later graphs cover earlier ones.
    ''' </summary>
    Private ReadOnly mcolGraphs As New List(Of IOTGraph)
    ''' <summary>
    ''' Keyed by handles from mnLastHandle; a handle that is not here is ignored by every buffer
    ''' call.
    ''' </summary>
    Private ReadOnly mcolBuffers As New Dictionary(Of Integer, CBuffer)
    ''' <summary>
    ''' Keyed by handles from mnLastHandle; the conversion methods treat a missing handle as plain
    ''' pixels.
    ''' </summary>
    Private ReadOnly mcolScales As New Dictionary(Of Integer, TScaleDef)
    Private ReadOnly mcolTextures As New Dictionary(Of Integer, Bitmap)
    ''' <summary>
    ''' Whatever settings object a caller stored per graph type, returned as it was given.
    ''' </summary>
    Private ReadOnly mcolDefaults As New Dictionary(Of enuGraphType, Object)
    ''' <summary>
    ''' Incremented before each use, so the first handle is 1 and a buffer, scale or texture never
    ''' shares a handle with one of another kind.
    ''' </summary>
    Private mnLastHandle As Integer
    ''' <summary>
    ''' Nothing sends AddShape's shapes to mcolFrame during Render or straight onto the bitmap
    ''' otherwise.
    ''' </summary>
    Private moCurrentBuffer As CBuffer
    ''' <summary>What a graph paints while Render draws it, with the z-order of its buffer.</summary>
    Private ReadOnly mcolFrame As New List(Of KeyValuePair(Of enuZOrder, Action(Of Graphics)))
    ''' <summary>
    ''' The scale DevX and DevY convert through. 0, or a handle no longer in mcolScales, leaves
    ''' coordinates as pixels.
    ''' </summary>
    Private mnCurrentScale As Integer
    ''' <summary>
    ''' Set by MouseDown and GraphSelChange; cleared when the graph is deleted or cancelled.
    ''' </summary>
    Private moSelectedGraph As IOTGraph
    ''' <summary>
    ''' True only inside Render's loop. It blocks a nested Render and makes DrawBuffer and AddShape
    ''' queue shapes in mcolFrame instead of painting them.
    ''' </summary>
    Private mbRendering As Boolean
    ''' <summary>
    ''' The last fallback of ToFont when neither the call nor the graph font gives a font.
    ''' </summary>
    Private moFont As Font = New Font("Arial", 8)
    ''' <summary>
    ''' May hold a Font or a stdole.Font; ToFont and the measuring methods read it when a call
    ''' passes no font.
    ''' </summary>
    Private moGraphFont As Object
    Private mnGraphMode As enuPCDGraphMode
    Private mnLineStyle As enuLineStyle
    ''' <summary>
    ''' NewPen makes pens at least one pixel wide, so 0 or a negative width still draws.
    ''' </summary>
    Private mnLineWidth As Short = 1
    Private mnDrawMode As enuPCDDrawMode = enuPCDDrawMode.enuDrawCopyPen
    Private mnFillColor As Integer
    ''' <summary>
    ''' Ellipse fills only when this is opaque, so with the starting value its fill colour is not
    ''' painted.
    ''' </summary>
    Private mnFillStyle As enuFillStyle = enuFillStyle.enuFillStyleTransparent
    ''' <summary>
    ''' Render clears the bitmap with it; through ToColor, &amp;HFFFFFF gives opaque white.
    ''' </summary>
    Private mnBackColor As Integer = &HFFFFFF
    Private mnForeColor As Integer
    Private mnTextAlign As Integer
    ''' <summary>
    ''' Set by Line to its end point in the coordinates the caller passed, not in pixels.
    ''' </summary>
    Private mfCurrentX, mfCurrentY As Single
    Private mnMousePointer As Integer
    Private mbPriceMagnet As Boolean
    Private mbUseClip As Boolean = True
    ''' <summary>
    ''' False makes AddShape bypass the enabled buffer, so shapes are painted or queued at once.
    ''' </summary>
    Private mbBufferDrawing As Boolean = True
    Private mnPriceScalePosition As enuPriceScalePosition
    ''' <summary>
    ''' One caption per zone.
    ''' </summary>
    Private ReadOnly mcolPlotCaptions As New Dictionary(Of enuPCDChartZone, String)

#Region "The surface"
    ''' <summary>Puts the surface on a control: its size is the bitmap's.</summary>
    Public Sub Initialize(ByVal oSurface As Control)
        moSurface = oSurface
        ' The bitmap is made at the control's client size here, before any graph can draw.
        Resize()
    End Sub

    ''' <summary>The bitmap takes the control's new size; the graphs are drawn anew on the next render.</summary>
    Public Sub Resize()
        ' With no control, or a collapsed one, the size stays 1 by 1: Bitmap rejects a zero size,
        ' and Width and Height then remain above 0.
        Dim nWidth As Integer = 1, nHeight As Integer = 1
        If Not moSurface Is Nothing Then
            nWidth = Math.Max(1, moSurface.ClientSize.Width)
            nHeight = Math.Max(1, moSurface.ClientSize.Height)
        End If
        ' An unchanged size keeps the bitmap and what is painted on it. A new bitmap starts blank
        ' until the next Render.
        If Not moBitmap Is Nothing AndAlso moBitmap.Width = nWidth AndAlso moBitmap.Height = nHeight Then Exit Sub
        ' The Graphics is disposed before the bitmap it draws into.
        If Not moBitmapGraphics Is Nothing Then moBitmapGraphics.Dispose()
        If Not moBitmap Is Nothing Then moBitmap.Dispose()
        moBitmap = New Bitmap(nWidth, nHeight)
        moBitmapGraphics = Graphics.FromImage(moBitmap)
        ' No antialiasing, so lines and box edges fall on whole pixels.
        moBitmapGraphics.SmoothingMode = SmoothingMode.None
    End Sub

    ''' <summary>The control the surface draws on.</summary>
    Public ReadOnly Property Surface() As Control
        Get
            Return moSurface
        End Get
    End Property

    ''' <summary>What the graphs last drew on the surface (the picture shown).</summary>
    Public ReadOnly Property Image() As Bitmap
        Get
            Return moBitmap
        End Get
    End Property

    ''' <summary>The Graphics the host paints with (its paint event's); the surface is shown on it while it is set.</summary>
    Public Property GraphicsObject() As Graphics
        Get
            Return moGraphics
        End Get
        Set(ByVal oGraphics As Graphics)
            moGraphics = oGraphics
        End Set
    End Property

    ''' <summary>Paints every graph anew into the bitmap and shows it.</summary>
    Public Sub Render()
        ' A graph that calls Refresh, GraphChange or RecalcChart while drawing lands here and
        ' returns, because its shapes are already being gathered.
        If mbRendering OrElse moBitmap Is Nothing Then Exit Sub
        mbRendering = True
        Try
            moBitmapGraphics.Clear(ToColor(mnBackColor))
            ' A copy is walked, so a graph that adds or deletes graphs while drawing does not
            ' break the loop.
            For Each oGraph As IOTGraph In New List(Of IOTGraph)(mcolGraphs)
                ' Reset per graph, so a buffer or scale one graph left enabled does not catch the
                ' next graph's first shapes.
                moCurrentBuffer = Nothing
                mnCurrentScale = 0
                ' Each graph gets the whole bitmap as its area, with no offset.
                oGraph.Draw(0, 0, moBitmap.Width, moBitmap.Height, 0, 0)
                ' The graph's queued shapes are painted before the next graph draws, so z-order
                ' layers only within one graph. A later graph's back layer still covers an earlier
                ' graph's front layer.
                PaintFrame()
            Next
            ' Left reset, so drawing calls made after Render go to the bitmap in pixels.
            moCurrentBuffer = Nothing
            mnCurrentScale = 0
        Finally
            ' In Finally, so a graph that throws does not leave every later Render blocked.
            mbRendering = False
        End Try
        ' Reached only by the outer call, once per Render. If a graph throws, the exception leaves
        ' before the bitmap is shown.
        Present()
    End Sub

    ''' <summary>Paints one buffer onto the bitmap and shows the bitmap.</summary>
    Public Sub RenderBuffer(ByVal lHandle As Integer)
        ' Outside Render the buffer paints straight onto the bitmap, over what is there, with
        ' nothing cleared first.
        IOTPicture_DrawBuffer(lHandle)
        Present()
    End Sub

    Private Sub Present()
        If moBitmap Is Nothing Then Exit Sub
        ' The host's paint Graphics comes first; a control with no handle, or hidden, gets nothing
        ' until its next Paint.
        If Not moGraphics Is Nothing Then
            moGraphics.DrawImageUnscaled(moBitmap, 0, 0)
        ElseIf Not moSurface Is Nothing AndAlso moSurface.IsHandleCreated AndAlso moSurface.Visible Then
            ' A Graphics for this one copy, disposed right after it.
            Using oGraphics As Graphics = moSurface.CreateGraphics()
                oGraphics.DrawImageUnscaled(moBitmap, 0, 0)
            End Using
        End If
    End Sub

    Private Sub moSurface_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles moSurface.Paint
        ' Only when the host has not handed in its own Graphics, which Present then draws on
        ' instead.
        If Not moBitmap Is Nothing AndAlso moGraphics Is Nothing Then e.Graphics.DrawImageUnscaled(moBitmap, 0, 0)
    End Sub

    ''' <summary>The graphs leave the surface, which lets go of its control.</summary>
    Public Sub Terminate()
        ' A copy is walked, since a graph's Terminate may call back into the manager.
        For Each oGraph As IOTGraph In New List(Of IOTGraph)(mcolGraphs)
            oGraph.Terminate()
        Next
        mcolGraphs.Clear()
        ' Buffers and scales of every graph go. Textures, default settings, captions and the
        ' bitmap stay.
        mcolBuffers.Clear()
        mcolScales.Clear()
        moSurface = Nothing
        moGraphics = Nothing
    End Sub

    ''' <summary>
    ''' A button pressed on the surface goes to the first graph under it that takes it. The surface
    ''' takes the focus, as a clicked window does, so the wheel and the keys come to it.
    ''' </summary>
    Public Function MouseDown(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single) As Boolean Implements IOTGraphManager.MouseDown
        ' Focus is taken before any graph sees the press, even when no graph takes it.
        IOTPicture_AsyncSetFocus(0)
        ' The first graph that returns True takes the press and ends the search; later graphs
        ' never see it.
        For Each oGraph As IOTGraph In New List(Of IOTGraph)(mcolGraphs)
            ' The area passed is the whole bitmap in pixels.
            If oGraph.MouseDown(nButton, nShift, fX, fY, 0, 0, Width, Height) Then
                moSelectedGraph = oGraph
                Render()
                Return True
            End If
        Next
        Return False
    End Function

    Public Function MouseMove(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single) As Boolean Implements IOTGraphManager.MouseMove
        Dim bHandled As Boolean
        For Each oGraph As IOTGraph In New List(Of IOTGraph)(mcolGraphs)
            ' Or rather than OrElse, so every graph sees the move even after one has taken it.
            bHandled = bHandled Or oGraph.MouseMove(nButton, nShift, fX, fY, 0, 0, Width, Height)
        Next
        ' At most one Render per move, and none when no graph took it.
        If bHandled Then Render()
        Return bHandled
    End Function

    Public Function MouseUp(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single) As Boolean Implements IOTGraphManager.MouseUp
        Dim bHandled As Boolean
        For Each oGraph As IOTGraph In New List(Of IOTGraph)(mcolGraphs)
            ' As with MouseMove, every graph sees the release, and one Render follows if any took
            ' it.
            bHandled = bHandled Or oGraph.MouseUp(nButton, nShift, fX, fY, 0, 0, Width, Height)
        Next
        If bHandled Then Render()
        Return bHandled
    End Function

    Private Function DoubleClick(ByVal fX As Single, ByVal fY As Single) As Boolean Implements IOTGraphManager.DoubleClick
        For Each oGraph As IOTGraph In New List(Of IOTGraph)(mcolGraphs)
            ' The first graph that takes the double click ends the search, with no Render here.
            If oGraph.DblClick(fX, fY, 0, 0, Width, Height) Then Return True
        Next
        Return False
    End Function

    Private Function KeyDown(ByVal nKeyCode As Short, ByVal nShift As enuKeyMasks) As Boolean Implements IOTGraphManager.KeyDown
        For Each oGraph As IOTGraph In New List(Of IOTGraph)(mcolGraphs)
            ' The first graph that takes the key stops the search and the surface is drawn again.
            If oGraph.KeyDown(nKeyCode, nShift) Then
                Render()
                Return True
            End If
        Next
        Return False
    End Function

    Private ReadOnly Property Width() As Single
        Get
            ' 0 before Initialize; at least 1 afterwards, since Resize never makes a smaller
            ' bitmap.
            Return If(moBitmap Is Nothing, 0, moBitmap.Width)
        End Get
    End Property

    Private ReadOnly Property Height() As Single
        Get
            Return If(moBitmap Is Nothing, 0, moBitmap.Height)
        End Get
    End Property
#End Region

#Region "IOTGraphManager: the graphs on the surface"
    ''' <summary>A graph joins the surface: it gets the surface as its picture and manager.</summary>
    Private Sub AddGraph(ByVal oGraph As IOTGraph, ByVal nChartZone As enuPCDChartZone) Implements IOTGraphManager.AddGraph
        ' A graph already on the surface is ignored, so Initialize runs once per graph.
        If mcolGraphs.Contains(oGraph) Then Exit Sub
        mcolGraphs.Add(oGraph)
        ' The surface is passed as both the picture and the manager.
        oGraph.Initialize(Me, Me, Nothing)
    End Sub

    Private Sub DeleteGraph(ByRef oGraph As Object) Implements IOTGraphManager.DeleteGraph
        Dim oTheGraph As IOTGraph = TryCast(oGraph, IOTGraph)
        ' Not a graph, or not on this surface: nothing is done and the caller's reference is kept.
        If oTheGraph Is Nothing OrElse Not mcolGraphs.Remove(oTheGraph) Then Exit Sub
        oTheGraph.Terminate()
        ' The keys are copied first, because removing from a Dictionary while walking its Keys
        ' throws.
        For Each nHandle As Integer In New List(Of Integer)(mcolBuffers.Keys)
            If mcolBuffers(nHandle).oGraph Is oTheGraph Then mcolBuffers.Remove(nHandle)
        Next
        If moSelectedGraph Is oTheGraph Then moSelectedGraph = Nothing
        ' Clears the caller's variable through ByRef, only after a graph was actually removed.
        oGraph = Nothing
    End Sub

    ''' <summary>The surface has no data of its own: system plots belong to the charts on it.</summary>
    Private Function CreateSystemPlot(ByVal oDP As IOTDP, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sCaption As String, ByVal sName As String, ByVal nPlotType As enuPlotType, ByVal sProgId As String, ByVal oChild As Object) As IOTSystemPlotEx Implements IOTGraphManager.CreateSystemPlot
        ' Callers get Nothing and no plot is made.
        Return Nothing
    End Function

    Private Sub DeleteSystemPlot(ByVal oSystemPlot As IOTSystemPlotEx) Implements IOTGraphManager.DeleteSystemPlot
    End Sub

    Private ReadOnly Property SelectedGraph() As IOTGraph Implements IOTGraphManager.SelectedGraph
        Get
            Return moSelectedGraph
        End Get
    End Property

    Private ReadOnly Property OTPicture() As IOTPicture Implements IOTGraphManager.OTPicture
        Get
            ' The surface is its own picture.
            Return Me
        End Get
    End Property

    Private Property GraphMode() As enuPCDGraphMode Implements IOTGraphManager.GraphMode
        Get
            Return mnGraphMode
        End Get
        Set(ByVal nGraphMode As enuPCDGraphMode)
            mnGraphMode = nGraphMode
        End Set
    End Property
#End Region

#Region "Buffers and scales"
    Private Function IOTPicture_CreateBuffer(ByVal oGraph As IOTGraph, ByVal lZOrder As enuZOrder, ByVal sDescription As String) As Integer Implements IOTPicture.CreateBuffer
        ' Drawn from the shared counter, so it never matches a scale's or a texture's handle.
        mnLastHandle += 1
        ' A new buffer is enabled and empty, but it receives shapes only after EnableBuffer makes
        ' it current.
        mcolBuffers(mnLastHandle) = New CBuffer With {.oGraph = oGraph, .nZOrder = lZOrder, .sDescription = sDescription}
        Return mnLastHandle
    End Function

    Private Sub IOTPicture_DestroyBuffer(ByVal lHandle As Integer) Implements IOTPicture.DestroyBuffer
        If mcolBuffers.ContainsKey(lHandle) Then
            ' Cleared so later shapes do not go into a buffer that is no longer listed.
            If moCurrentBuffer Is mcolBuffers(lHandle) Then moCurrentBuffer = Nothing
            mcolBuffers.Remove(lHandle)
        End If
    End Sub

    ''' <summary>The buffer's shapes are dropped.</summary>
    Private Sub IOTPicture_ClearBuffer(ByVal lHandle As Integer) Implements IOTPicture.ClearBuffer
        ' Once empty, the buffer records the scale of the next shape drawn into it (AddShape).
        If mcolBuffers.ContainsKey(lHandle) Then mcolBuffers(lHandle).colShapes.Clear()
    End Sub

    ''' <summary>What is drawn from now on goes into the buffer, in the coordinates of the scale (0 for pixels).</summary>
    Private Sub IOTPicture_EnableBuffer(ByVal lHandle As Integer, ByVal bEnable As Boolean, ByVal lScale As Integer) Implements IOTPicture.EnableBuffer
        ' An unknown handle, such as 0, turns buffering off but still sets the scale, so the
        ' shapes that follow are painted directly in that scale.
        If Not mcolBuffers.ContainsKey(lHandle) Then
            moCurrentBuffer = Nothing
            mnCurrentScale = lScale
            Exit Sub
        End If
        ' A disabled buffer keeps its shapes; DrawBuffer skips it until it is enabled again.
        mcolBuffers(lHandle).bEnabled = bEnable
        If bEnable Then
            moCurrentBuffer = mcolBuffers(lHandle)
            ' The scale the buffer is now shown in; RescaleOf compares it with the scale its
            ' shapes were drawn in.
            moCurrentBuffer.nScale = lScale
            mnCurrentScale = lScale
        ElseIf moCurrentBuffer Is mcolBuffers(lHandle) Then
            moCurrentBuffer = Nothing
        End If
    End Sub

    ''' <summary>The buffer's shapes are painted onto the surface's bitmap.</summary>
    ''' <summary>
    ''' Paints a buffer. While Render draws a graph, the buffers it paints are layered by their
    ''' z-order (back, middle, front, front-front) once the graph is done, as the chart's picture
    ''' layered them: the chart paints its bars before its background buffer.
    ''' </summary>
    Private Sub IOTPicture_DrawBuffer(ByVal lHandle As Integer) Implements IOTPicture.DrawBuffer
        ' Nothing before Initialize, and nothing for an unknown handle.
        If moBitmapGraphics Is Nothing OrElse Not mcolBuffers.ContainsKey(lHandle) Then Exit Sub
        Dim oBuffer As CBuffer = mcolBuffers(lHandle)
        If Not oBuffer.bEnabled Then Exit Sub
        ' Computed once per paint and shared by all of the buffer's shapes.
        Dim oRescale As Matrix = RescaleOf(oBuffer)
        For Each oBufferShape As Action(Of Graphics) In oBuffer.colShapes
            Dim oShape As Action(Of Graphics) = oBufferShape
            If Not oRescale Is Nothing Then
                ' Wrapped so the rescale holds only around this shape: the Graphics' transform is
                ' saved and put back, so later shapes and other buffers see it unchanged.
                ' MultiplyTransform prepends, so the stored pixels are rescaled before any
                ' transform already on the Graphics.
                oShape = Sub(g)
                             Dim oSaved As Matrix = g.Transform
                             g.MultiplyTransform(oRescale)
                             oBufferShape(g)
                             g.Transform = oSaved
                         End Sub
            End If
            ' During Render the shape waits in mcolFrame under its buffer's z-order; otherwise it
            ' paints at once.
            If mbRendering Then
                mcolFrame.Add(New KeyValuePair(Of enuZOrder, Action(Of Graphics))(oBuffer.nZOrder, oShape))
            Else
                oShape(moBitmapGraphics)
            End If
        Next
    End Sub

    ''' <summary>
    ''' A buffer keeps its shapes in the pixels of the scale they were drawn in. When the graph has
    ''' since enabled it with another scale (the chart resized, zoomed or scrolled without drawing
    ''' its bars again), the shapes are carried from the old scale's pixels to the new one's, as the
    ''' picture maps a buffer's user coordinates through its current scale. Nothing when the scale
    ''' is the same (or logarithmic).
    ''' </summary>
    Private Function RescaleOf(ByVal oBuffer As CBuffer) As Matrix
        ' No known drawn scale, or the buffer's current scale was destroyed: the shapes stay where
        ' they were drawn.
        If Not oBuffer.bDrawnScaled OrElse Not mcolScales.ContainsKey(oBuffer.nScale) Then Return Nothing
        Dim tOld As TScaleDef = oBuffer.tDrawnScale, tNew As TScaleDef = mcolScales(oBuffer.nScale)
        ' Same device and user rectangles: no change is needed.
        If tOld.tDev = tNew.tDev AndAlso tOld.tUser = tNew.tUser Then Return Nothing
        ' A logarithmic scale does not map linearly, and a zero width or height would divide by
        ' zero, so those cases also stay as drawn.
        If tOld.bLog OrElse tNew.bLog OrElse tOld.tDev.Width = 0 OrElse tOld.tDev.Height = 0 OrElse tNew.tUser.Width = 0 OrElse tNew.tUser.Height = 0 Then Return Nothing
        ' Old pixels to user units, then user units to new pixels. Old dev width 100 over user
        ' width 10, new dev width 200 over the same 10 user units: 10 / 100 * 200 / 10 = 2, so
        ' every X distance doubles.
        Dim fScaleX As Single = tOld.tUser.Width / tOld.tDev.Width * tNew.tDev.Width / tNew.tUser.Width
        Dim fScaleY As Single = tOld.tUser.Height / tOld.tDev.Height * tNew.tDev.Height / tNew.tUser.Height
        ' Maps the old device left through the old user origin into the new device rectangle; the
        ' result is 0 when both scales start at 0.
        Dim fOffsetX As Single = tNew.tDev.X + (tOld.tUser.X - tOld.tDev.X * tOld.tUser.Width / tOld.tDev.Width - tNew.tUser.X) * tNew.tDev.Width / tNew.tUser.Width
        ' Y runs up from the bottoms. Same device 0..100 with user height 10 becoming 20: fScaleY
        ' = 0.5, fOffsetY = 100 - (0 + 100 * 10 / 100) * 100 / 20 = 50. Old pixel 0 (user 10) maps
        ' to 50, which is user 10 on the new scale.
        Dim fOffsetY As Single = tNew.tDev.Bottom - (tOld.tUser.Y - tNew.tUser.Y + tOld.tDev.Bottom * tOld.tUser.Height / tOld.tDev.Height) * tNew.tDev.Height / tNew.tUser.Height
        ' Scale and offset only, with no rotation or shear.
        Return New Matrix(fScaleX, 0, 0, fScaleY, fOffsetX, fOffsetY)
    End Function

    ''' <summary>Paints what the graph drew during Render, back to front (in drawing order within a layer).</summary>
    Private Sub PaintFrame()
        ' OrderBy is stable, so within one z-order the shapes keep the order they were drawn in.
        For Each oItem As KeyValuePair(Of enuZOrder, Action(Of Graphics)) In mcolFrame.OrderBy(Function(o) o.Key).ToList()
            oItem.Value.Invoke(moBitmapGraphics)
        Next
        ' Emptied so the next graph starts with no queued shapes.
        mcolFrame.Clear()
    End Sub

    ''' <summary>The shapes are kept per buffer, not per vertex: the whole buffer is painted.</summary>
    Private Sub IOTPicture_DrawBufferEx(ByVal lHandle As Integer, ByVal lDrawStartVertex As Integer, ByVal lDrawNumVertices As Integer, ByVal lDrawStartLine As Integer, ByVal lDrawNumLines As Integer, ByVal nDrawStartArc As Integer, ByVal nDrawNumArcs As Integer) Implements IOTPicture.DrawBufferEx
        ' The vertex, line and arc ranges are not used.
        IOTPicture_DrawBuffer(lHandle)
    End Sub

    Private Property IOTPicture_BufferDrawing() As Boolean Implements IOTPicture.BufferDrawing
        Get
            Return mbBufferDrawing
        End Get
        Set(ByVal bValue As Boolean)
            ' Read by AddShape on every shape, so switching it takes effect at once.
            mbBufferDrawing = bValue
        End Set
    End Property

    ''' <summary>A scale from a user rectangle (origin at its bottom left, Y up) onto a device rectangle.</summary>
    Private Function IOTPicture_CreateUserDevScale(ByVal fDevX As Single, ByVal fDevY As Single, ByVal fDevWidth As Single, ByVal fDevHeight As Single, ByVal fUserX As Single, ByVal fUserY As Single, ByVal fUserWidth As Single, ByVal fUserHeight As Single) As Integer Implements IOTPicture.CreateUserDevScale
        ' Linear, with no logarithmic Y.
        Return IOTPicture_CreateUserDevScaleEx(False, fDevX, fDevY, fDevWidth, fDevHeight, fUserX, fUserY, fUserWidth, fUserHeight)
    End Function

    Private Function IOTPicture_CreateUserDevScaleEx(ByVal bLog As Boolean, ByVal fDevX As Single, ByVal fDevY As Single, ByVal fDevWidth As Single, ByVal fDevHeight As Single, ByVal fUserX As Single, ByVal fUserY As Single, ByVal fUserWidth As Single, ByVal fUserHeight As Single) As Integer Implements IOTPicture.CreateUserDevScaleEx
        mnLastHandle += 1
        ' The rectangles are stored as given, with the zone None; GetScale finds a zone only on
        ' scales that CreateScale tagged.
        mcolScales(mnLastHandle) = New TScaleDef With {.tDev = New RectangleF(fDevX, fDevY, fDevWidth, fDevHeight), .tUser = New RectangleF(fUserX, fUserY, fUserWidth, fUserHeight), .bLog = bLog, .nChartZone = enuPCDChartZone.enuChartZoneNone}
        Return mnLastHandle
    End Function

    Private Function IOTPicture_Create3DIdentityScale() As Integer Implements IOTPicture.Create3DIdentityScale
        ' User coordinates equal pixels with Y down. User Y 30 gives Height - (30 - Height) *
        ' Height / -Height = 30.
        Return IOTPicture_CreateUserDevScale(0, 0, Width, Height, 0, Height, Width, -Height)
    End Function

    ''' <summary>A scale over the whole surface for a zone; the surface has no zones of its own.</summary>
    Private Function IOTPicture_CreateScale(ByVal nGraphZone As enuPCDChartZone, ByVal fOriX As Single, ByVal fOriY As Single, ByVal fExtX As Single, ByVal fExtY As Single) As Integer Implements IOTPicture.CreateScale
        ' The device rectangle is the surface as it is now; a later Resize does not widen it.
        Dim nScale As Integer = IOTPicture_CreateUserDevScale(0, 0, Width, Height, fOriX, fOriY, fExtX, fExtY)
        ' A structure comes out of the Dictionary as a copy, so the changed copy has to be stored
        ' back.
        Dim tScale As TScaleDef = mcolScales(nScale)
        tScale.nChartZone = nGraphZone
        mcolScales(nScale) = tScale
        Return nScale
    End Function

    Private Function IOTPicture_SetChartAreaUserScaleFrom(ByVal nGraphZone As enuPCDChartZone, ByVal nFromScale As Integer) As Boolean Implements IOTPicture.SetChartAreaUserScaleFrom
        ' Only reports whether the scale exists; nothing is copied from it.
        Return mcolScales.ContainsKey(nFromScale)
    End Function

    Private Sub IOTPicture_DestroyScale(ByVal nScale As Integer) Implements IOTPicture.DestroyScale
        mcolScales.Remove(nScale)
        ' The current scale falls back to pixels, so later drawing is not converted through a
        ' removed scale.
        If mnCurrentScale = nScale Then mnCurrentScale = 0
    End Sub

    Private Function IOTPicture_GetScale(ByVal nGraphZone As enuPCDChartZone) As Integer Implements IOTPicture.GetScale
        ' The first match in the Dictionary's order; 0 (pixels) when no scale has that zone.
        For Each nScale As Integer In mcolScales.Keys
            If mcolScales(nScale).nChartZone = nGraphZone Then Return nScale
        Next
        Return 0
    End Function

    Private Sub IOTPicture_GetScaleInfo(ByVal nScale As Integer, ByVal bUserScale As Boolean, ByRef fOriginX As Single, ByRef fOriginY As Single, ByRef fWidth As Single, ByRef fHeight As Single) Implements IOTPicture.GetScaleInfo
        ' An unknown scale reports the whole surface in pixels, for the user and the device
        ' rectangle alike.
        Dim tRect As RectangleF = New RectangleF(0, 0, Width, Height)
        If mcolScales.ContainsKey(nScale) Then tRect = If(bUserScale, mcolScales(nScale).tUser, mcolScales(nScale).tDev)
        fOriginX = tRect.X : fOriginY = tRect.Y : fWidth = tRect.Width : fHeight = tRect.Height
    End Sub

    Private ReadOnly Property IOTPicture_UserScales(ByVal nScale As Integer) As TypeUserScale Implements IOTPicture.UserScales
        Get
            ' An unknown scale returns the default structure, with bUsed False.
            Dim tUserScale As TypeUserScale
            If mcolScales.ContainsKey(nScale) Then
                With mcolScales(nScale)
                    ' The device rectangle is given from its bottom with a negative height,
                    ' running upward like the user Y.
                    tUserScale.tDevScale.fOriginX = .tDev.X : tUserScale.tDevScale.fOriginY = .tDev.Bottom
                    tUserScale.tDevScale.fWidth = .tDev.Width : tUserScale.tDevScale.fHeight = -.tDev.Height
                    tUserScale.tUserScale.fOriginX = .tUser.X : tUserScale.tUserScale.fOriginY = .tUser.Y
                    tUserScale.tUserScale.fWidth = .tUser.Width : tUserScale.tUserScale.fHeight = .tUser.Height
                    tUserScale.bLogScale = .bLog
                    tUserScale.nChartZone = .nChartZone
                    tUserScale.bUsed = True
                    tUserScale.bUseThisScale = True
                End With
            End If
            Return tUserScale
        End Get
    End Property

    Private Property IOTPicture_DrawScale() As Integer Implements IOTPicture.DrawScale
        Get
            Return mnCurrentScale
        End Get
        Set(ByVal nScale As Integer)
            mnCurrentScale = nScale
        End Set
    End Property

    Private Function IOTPicture_XUserToDev(ByVal fUserX As Single, ByVal nScale As Integer) As Single Implements IOTPicture.XUserToDev
        If Not mcolScales.ContainsKey(nScale) Then Return fUserX
        With mcolScales(nScale)
            ' A zero-width user rectangle maps to the device left rather than dividing by zero.
            If .tUser.Width = 0 Then Return .tDev.X
            ' Device (10, 0, 200, 100) with user X 0 and width 50: user 25 gives 10 + 25 * 200 /
            ' 50 = 110.
            Return .tDev.X + (fUserX - .tUser.X) * .tDev.Width / .tUser.Width
        End With
    End Function

    Private Function IOTPicture_YUserToDev(ByVal fUserY As Single, ByVal nScale As Integer) As Single Implements IOTPicture.YUserToDev
        If Not mcolScales.ContainsKey(nScale) Then Return fUserY
        With mcolScales(nScale)
            ' A zero-height user rectangle maps to the device bottom.
            If .tUser.Height = 0 Then Return .tDev.Bottom
            ' Logs need positive values, so a logarithmic scale with a value, bottom or top at or
            ' below 0 falls back to the linear mapping.
            If .bLog AndAlso fUserY > 0 AndAlso .tUser.Y > 0 AndAlso .tUser.Y + .tUser.Height > 0 Then
                ' User Y 1 to 100 on a device 100 high: 10 gives log(10) / log(100) = 0.5 of the
                ' height up from the bottom.
                Return .tDev.Bottom - CSng((Math.Log(fUserY) - Math.Log(.tUser.Y)) / (Math.Log(.tUser.Y + .tUser.Height) - Math.Log(.tUser.Y))) * .tDev.Height
            End If
            ' Y up: user Y 0 to 10 on device 0 to 100, so 2.5 gives 100 - 2.5 * 100 / 10 = 75.
            Return .tDev.Bottom - (fUserY - .tUser.Y) * .tDev.Height / .tUser.Height
        End With
    End Function

    Private Function IOTPicture_XDevToUser(ByVal fDevX As Single, ByVal nScale As Integer) As Single Implements IOTPicture.XDevToUser
        If Not mcolScales.ContainsKey(nScale) Then Return fDevX
        With mcolScales(nScale)
            ' A zero device width maps to the user left.
            If .tDev.Width = 0 Then Return .tUser.X
            Return .tUser.X + (fDevX - .tDev.X) * .tUser.Width / .tDev.Width
        End With
    End Function

    Private Function IOTPicture_YDevToUser(ByVal fDevY As Single, ByVal nScale As Integer) As Single Implements IOTPicture.YDevToUser
        If Not mcolScales.ContainsKey(nScale) Then Return fDevY
        With mcolScales(nScale)
            ' A zero device height maps to the user bottom.
            If .tDev.Height = 0 Then Return .tUser.Y
            If .bLog AndAlso .tUser.Y > 0 AndAlso .tUser.Y + .tUser.Height > 0 Then
                ' The inverse of the log mapping. On user 1 to 100 over a device 100 high, pixel
                ' 50 gives exp(log 1 + 0.5 * log 100) = 10.
                Return CSng(Math.Exp(Math.Log(.tUser.Y) + (.tDev.Bottom - fDevY) / .tDev.Height * (Math.Log(.tUser.Y + .tUser.Height) - Math.Log(.tUser.Y))))
            End If
            ' Pixel 75 on device 0 to 100 with user Y 0 to 10 gives 0 + 25 * 10 / 100 = 2.5.
            Return .tUser.Y + (.tDev.Bottom - fDevY) * .tUser.Height / .tDev.Height
        End With
    End Function

    ''' <summary>
    ''' The price magnet is not applied, and the result is True for any point.
    ''' </summary>
    Private Function IOTPicture_PointDevToUser(ByVal fDevX As Single, ByVal fDevY As Single, ByRef fUserX As Single, ByRef fUserY As Single, ByVal bPriceMagnet As Boolean, ByVal nScale As Integer) As Boolean Implements IOTPicture.PointDevToUser
        fUserX = IOTPicture_XDevToUser(fDevX, nScale)
        fUserY = IOTPicture_YDevToUser(fDevY, nScale)
        Return True
    End Function

    Private Function IOTPicture_PointUserToDev(ByVal fUserX As Single, ByVal fUserY As Single, ByRef fDevX As Single, ByRef fDevY As Single, ByVal bPriceMagnet As Boolean, ByVal nScale As Integer) As Boolean Implements IOTPicture.PointUserToDev
        fDevX = IOTPicture_XUserToDev(fUserX, nScale)
        fDevY = IOTPicture_YUserToDev(fUserY, nScale)
        Return True
    End Function

    Private Function IOTPicture_PointVisible(ByVal fX As Single, ByVal fY As Single, ByVal nScale As Integer) As Boolean Implements IOTPicture.PointVisible
        ' Converted to pixels and tested against the scale's device rectangle, border included.
        Return IOTPicture_WithinArea(nScale, IOTPicture_XUserToDev(fX, nScale), IOTPicture_YUserToDev(fY, nScale), True)
    End Function

    Private Function IOTPicture_WithinArea(ByVal nScale As Integer, ByVal fX As Single, ByVal fY As Single, ByVal bIncludeBorder As Boolean) As Boolean Implements IOTPicture.WithinArea
        Dim tRect As RectangleF = If(mcolScales.ContainsKey(nScale), mcolScales(nScale).tDev, New RectangleF(0, 0, Width, Height))
        ' With the border included, a point on the edge (X equal to Left) counts as inside;
        ' without it, the same point is outside.
        If bIncludeBorder Then Return fX >= tRect.Left AndAlso fX <= tRect.Right AndAlso fY >= tRect.Top AndAlso fY <= tRect.Bottom
        Return fX > tRect.Left AndAlso fX < tRect.Right AndAlso fY > tRect.Top AndAlso fY < tRect.Bottom
    End Function

    Private Function IOTPicture_Clip(ByVal nChartZone As enuPCDChartZone, ByVal fUserX As Single, ByVal fUserY As Single, ByVal fDevWidth As Single, ByVal fDevHeight As Single, ByVal fHPixelOffset As Single, ByVal fVPixelOffset As Single) As Boolean Implements IOTPicture.Clip
        ' No clipping is done, and the result is False.
        Return False
    End Function

    Private Sub IOTPicture_ScaleScreenCoordinates(ByVal bConvertToMonitorCoordinates As Boolean, ByVal fX As Single, ByVal fY As Single, ByRef fXAdjusted As Single, ByRef fYAdjusted As Single) Implements IOTPicture.ScaleScreenCoordinates
        ' Screen coordinates are passed back unchanged.
        fXAdjusted = fX
        fYAdjusted = fY
    End Sub

    Private ReadOnly Property IOTPicture_OnePixelSizeX() As Single Implements IOTPicture.OnePixelSizeX
        Get
            ' One unit per pixel, whatever the scale.
            Return 1
        End Get
    End Property

    Private ReadOnly Property IOTPicture_OnePixelSizeY() As Single Implements IOTPicture.OnePixelSizeY
        Get
            Return 1
        End Get
    End Property
#End Region

#Region "Drawing"
    ''' <summary>A colour of the pictures (red in the low byte, an alpha byte above blue; none means opaque).</summary>
    Private Shared Function ToColor(ByVal lColor As Integer) As Color
        ' Red in the low byte and blue in the third. &H0000FF gives red 255, green 0, blue 0; its
        ' alpha byte is 0, so it becomes 255 (opaque).
        Dim nAlpha As Integer = (lColor >> 24) And &HFF
        If nAlpha = 0 Then nAlpha = 255
        Return Color.FromArgb(nAlpha, lColor And &HFF, (lColor >> 8) And &HFF, (lColor >> 16) And &HFF)
    End Function

    Private Shared Function ToColor(ByVal oColor As Object) As Color
        ' A Color passes as it is, Nothing or DBNull gives black, and anything else goes through
        ' CInt to the Integer form.
        If TypeOf oColor Is Color Then Return CType(oColor, Color)
        If oColor Is Nothing OrElse IsDBNull(oColor) Then Return Color.Black
        Return ToColor(CInt(oColor))
    End Function

    Private Function ToFont(ByVal oFont As Object) As Font
        ' The order of choice: a Font as it is, then a stdole.Font passed in, then the graph font,
        ' then the default 8-point Arial.
        If TypeOf oFont Is Font Then Return CType(oFont, Font)
        Dim oStdFont As stdole.Font = TryCast(oFont, stdole.Font)
        If oStdFont Is Nothing Then oStdFont = TryCast(moGraphFont, stdole.Font)
        If oStdFont Is Nothing Then Return moFont
        Dim nStyle As FontStyle = If(oStdFont.Bold, FontStyle.Bold, FontStyle.Regular) Or If(oStdFont.Italic, FontStyle.Italic, FontStyle.Regular)
        ' The size is kept at least 1, which Font requires to be positive.
        Return New Font(oStdFont.Name, Math.Max(1.0F, CSng(oStdFont.Size)), nStyle)
    End Function

    Private Function DevX(ByVal fX As Single) As Single
        ' 0 skips the lookup; an unknown non-zero scale also passes through unchanged, in
        ' XUserToDev.
        Return If(mnCurrentScale = 0, fX, IOTPicture_XUserToDev(fX, mnCurrentScale))
    End Function

    Private Function DevY(ByVal fY As Single) As Single
        Return If(mnCurrentScale = 0, fY, IOTPicture_YUserToDev(fY, mnCurrentScale))
    End Function

    Private Function NewPen(ByVal lColor As Integer) As Pen
        ' At least one pixel wide.
        Dim oPen As New Pen(ToColor(lColor), Math.Max(1, CInt(mnLineWidth)))
        ' Styles not listed here draw solid.
        Select Case mnLineStyle
            Case enuLineStyle.enuLineStyleDash : oPen.DashStyle = DashStyle.Dash
            Case enuLineStyle.enuLineStyleDot : oPen.DashStyle = DashStyle.Dot
            Case enuLineStyle.enuLineStyleDashDot : oPen.DashStyle = DashStyle.DashDot
            Case enuLineStyle.enuLineStyleDashDotDot : oPen.DashStyle = DashStyle.DashDotDot
        End Select
        Return oPen
    End Function

    ''' <summary>A shape goes into the current buffer, or straight onto the bitmap when there is none.</summary>
    Private Sub AddShape(ByVal oShape As Action(Of Graphics))
        ' Buffered only while a buffer is current and BufferDrawing is on.
        If Not moCurrentBuffer Is Nothing AndAlso mbBufferDrawing Then
            ' The first shape in an empty buffer records the scale it was drawn in, which
            ' RescaleOf later measures against.
            If moCurrentBuffer.colShapes.Count = 0 Then
                moCurrentBuffer.bDrawnScaled = mcolScales.ContainsKey(mnCurrentScale)
                If moCurrentBuffer.bDrawnScaled Then moCurrentBuffer.tDrawnScale = mcolScales(mnCurrentScale)
            End If
            moCurrentBuffer.colShapes.Add(oShape)
        ElseIf mbRendering Then
            ' During Render, unbuffered shapes go to the front layer, so they cover the graph's
            ' buffered back and middle layers.
            mcolFrame.Add(New KeyValuePair(Of enuZOrder, Action(Of Graphics))(enuZOrder.enuZOrderFront, oShape))
        ElseIf Not moBitmapGraphics Is Nothing Then
            oShape(moBitmapGraphics)
        End If
    End Sub

    ''' <summary>A line; flags 22 draw the box of the two corners, 38 the filled box.</summary>
    Private Sub IOTPicture_Line(ByVal nFlags As Short, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single, ByVal lColor As Integer) Implements IOTPicture.Line
        ' Converted now; the closures keep pixels, not user coordinates.
        Dim x1 As Single = DevX(fX1), y1 As Single = DevY(fY1), x2 As Single = DevX(fX2), y2 As Single = DevY(fY2)
        Dim oPen As Pen = NewPen(lColor)
        Select Case nFlags
            Case enuLineFlags.B
                AddShape(Sub(g) g.DrawRectangle(oPen, Math.Min(x1, x2), Math.Min(y1, y2), Math.Abs(x2 - x1), Math.Abs(y2 - y1)))
            Case enuLineFlags.BF
                Dim oBrush As New SolidBrush(ToColor(lColor))
                ' At least one pixel each way, so a flat box still shows as a line.
                AddShape(Sub(g) g.FillRectangle(oBrush, Math.Min(x1, x2), Math.Min(y1, y2), Math.Max(1, Math.Abs(x2 - x1)), Math.Max(1, Math.Abs(y2 - y1))))
            Case Else
                AddShape(Sub(g) g.DrawLine(oPen, x1, y1, x2, y2))
        End Select
        ' The pen position keeps the end in caller coordinates.
        mfCurrentX = fX2
        mfCurrentY = fY2
    End Sub

    Private Sub IOTPicture_LineIntoMargin(ByVal nFlags As Short, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single, ByVal lColor As Integer) Implements IOTPicture.LineIntoMargin
        ' Drawn as an ordinary Line, with the same flags.
        IOTPicture_Line(nFlags, fX1, fY1, fX2, fY2, lColor)
    End Sub

    Private Sub IOTPicture_VerticalMarker(ByVal nFlags As Short, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single, ByVal lColor As Integer) Implements IOTPicture.VerticalMarker
        ' Drawn as an ordinary Line, with the same flags.
        IOTPicture_Line(nFlags, fX1, fY1, fX2, fY2, lColor)
    End Sub

    Private Function DevPoints(ByVal afX() As Single, ByVal afY() As Single, ByVal lNumPoints As Integer) As PointF()
        ' A zero or negative count gives an empty array rather than a negative bound.
        Dim atPoints(Math.Max(0, lNumPoints) - 1) As PointF
        For nIndex As Integer = 0 To lNumPoints - 1
            atPoints(nIndex) = New PointF(DevX(afX(nIndex)), DevY(afY(nIndex)))
        Next
        Return atPoints
    End Function

    Private Sub IOTPicture_PolyLine(ByRef afArrXCoord() As Single, ByRef afArrYCoord() As Single, ByVal lNumPoints As Integer, ByVal lColor As Integer) Implements IOTPicture.PolyLine
        ' Fewer than 2 points draw nothing.
        If lNumPoints < 2 Then Exit Sub
        Dim atPoints() As PointF = DevPoints(afArrXCoord, afArrYCoord, lNumPoints)
        Dim oPen As Pen = NewPen(lColor)
        AddShape(Sub(g) g.DrawLines(oPen, atPoints))
    End Sub

    Private Sub IOTPicture_PolyLineIntoMargin(ByRef afArrXCoord() As Single, ByRef afArrYCoord() As Single, ByVal lNumPoints As Integer, ByVal lColor As Integer) Implements IOTPicture.PolyLineIntoMargin
        IOTPicture_PolyLine(afArrXCoord, afArrYCoord, lNumPoints, lColor)
    End Sub

    Private Sub IOTPicture_PolyLineWithColors(ByRef afArrXCoord() As Single, ByRef afYCoord() As Single, ByVal lNumPoints As Integer, ByRef anArrColors() As Integer) Implements IOTPicture.PolyLineWithColors
        If lNumPoints < 2 Then Exit Sub
        Dim atPoints() As PointF = DevPoints(afArrXCoord, afYCoord, lNumPoints)
        ' Segment i takes the colour of its end point, so anArrColors(0) is not read; each segment
        ' is its own shape with its own pen.
        For nIndex As Integer = 1 To lNumPoints - 1
            Dim oPen As Pen = NewPen(anArrColors(nIndex))
            Dim tFrom As PointF = atPoints(nIndex - 1), tTo As PointF = atPoints(nIndex)
            AddShape(Sub(g) g.DrawLine(oPen, tFrom, tTo))
        Next
    End Sub

    Private Sub IOTPicture_Polygon(ByRef afArrXCoord() As Single, ByRef afYCoord() As Single, ByVal lNumPoints As Integer, ByVal lLineColor As Integer, ByVal lFillColor As Integer) Implements IOTPicture.Polygon
        If lNumPoints < 3 Then Exit Sub
        Dim atPoints() As PointF = DevPoints(afArrXCoord, afYCoord, lNumPoints)
        Dim oBrush As New SolidBrush(ToColor(lFillColor))
        Dim oPen As Pen = NewPen(lLineColor)
        ' Filled first and outlined after, so the outline stays on top of the fill.
        AddShape(Sub(g)
                     g.FillPolygon(oBrush, atPoints)
                     g.DrawPolygon(oPen, atPoints)
                 End Sub)
    End Sub

    Private Sub IOTPicture_Triangle(ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single, ByVal fX3 As Single, ByVal fY3 As Single, ByVal lLineColor As Integer, ByVal lFillColor As Integer) Implements IOTPicture.Triangle
        ' Fewer than 3 points draw nothing, so a triangle always has enough.
        IOTPicture_Polygon(New Single() {fX1, fX2, fX3}, New Single() {fY1, fY2, fY3}, 3, lLineColor, lFillColor)
    End Sub

    Private Sub IOTPicture_Ellipse(ByVal fLeft As Single, ByVal fTop As Single, ByVal fRight As Single, ByVal fBottom As Single, ByVal lLineColor As Integer, ByVal lFillColor As Integer, ByVal fXOnePixelInUserScale As Single, ByVal fYOnePixelInUserScale As Single, ByRef nCount As Integer) Implements IOTPicture.Ellipse
        Dim x1 As Single = DevX(fLeft), y1 As Single = DevY(fTop), x2 As Single = DevX(fRight), y2 As Single = DevY(fBottom)
        Dim tRect As New RectangleF(Math.Min(x1, x2), Math.Min(y1, y2), Math.Abs(x2 - x1), Math.Abs(y2 - y1))
        Dim oPen As Pen = NewPen(lLineColor)
        ' The fill colour is painted only under an opaque fill style; the outline is drawn either
        ' way.
        If mnFillStyle = enuFillStyle.enuFillStyleOpaque Then
            Dim oBrush As New SolidBrush(ToColor(lFillColor))
            AddShape(Sub(g) g.FillEllipse(oBrush, tRect))
        End If
        AddShape(Sub(g) g.DrawEllipse(oPen, tRect))
        ' nCount counts shapes drawn, one per ellipse whether filled or not.
        nCount += 1
    End Sub

    Private Sub IOTPicture_Arc(ByVal fLeft As Single, ByVal fTop As Single, ByVal fRight As Single, ByVal fBottom As Single, ByVal fStartAngle As Single, ByVal fSweepAngle As Single, ByVal lLineColor As Integer, ByVal fXOnePixelInUserScale As Single, ByVal fYOnePixelInUserScale As Single, ByRef nCount As Integer) Implements IOTPicture.Arc
        Dim x1 As Single = DevX(fLeft), y1 As Single = DevY(fTop), x2 As Single = DevX(fRight), y2 As Single = DevY(fBottom)
        ' Width and height are kept at least one pixel.
        Dim tRect As New RectangleF(Math.Min(x1, x2), Math.Min(y1, y2), Math.Max(1, Math.Abs(x2 - x1)), Math.Max(1, Math.Abs(y2 - y1)))
        Dim oPen As Pen = NewPen(lLineColor)
        ' Negated because GDI+ measures angles clockwise with Y down, which turns the caller's
        ' angles counterclockwise on screen.
        AddShape(Sub(g) g.DrawArc(oPen, tRect, -fStartAngle, -fSweepAngle))
        nCount += 1
    End Sub

    Private Sub IOTPicture_SineWave(ByVal fLeft As Single, ByVal fTop As Single, ByVal fRight As Single, ByVal fBottom As Single, ByVal fAmplitude As Single, ByVal fFrequency As Single, ByVal lLyneStyle As enuLineStyle, ByVal lLineColor As Integer, ByVal fXOnePixelInUserScale As Single, ByVal fYOnePixelInUserScale As Single, ByRef nCount As Integer) Implements IOTPicture.SineWave
        ' 100 samples across the width.
        Dim nPoints As Integer = 100
        Dim afX(nPoints - 1) As Single, afY(nPoints - 1) As Single
        Dim fMid As Single = (fTop + fBottom) / 2
        For nIndex As Integer = 0 To nPoints - 1
            afX(nIndex) = fLeft + (fRight - fLeft) * nIndex / (nPoints - 1)
            ' The frequency is in cycles per user unit of X: frequency 0.5 over a width of 4 gives
            ' 2 cycles around the middle of fTop and fBottom.
            afY(nIndex) = fMid + fAmplitude * CSng(Math.Sin(2 * Math.PI * fFrequency * (afX(nIndex) - fLeft)))
        Next
        IOTPicture_PolyLine(afX, afY, nPoints, lLineColor)
        nCount += 1
    End Sub

    Private Sub IOTPicture_Text(ByVal sText As String, ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal oColor As Object, ByVal oFont As Object, ByVal nFormat As enuTextFormat) Implements IOTPicture.Text
        ' Empty or Nothing text draws nothing.
        If String.IsNullOrEmpty(sText) Then Exit Sub
        Dim x As Single = DevX(fX), y As Single = DevY(fY)
        Dim oTextFont As Font = ToFont(oFont)
        Dim oBrush As New SolidBrush(ToColor(oColor))
        Dim oFormat As New StringFormat
        ' Right is tested after centre, so with both flags the text goes right.
        If (nFormat And enuTextFormat.enuTextFormatHCenter) <> 0 Then oFormat.Alignment = StringAlignment.Center
        If (nFormat And enuTextFormat.enuTextFormatRight) <> 0 Then oFormat.Alignment = StringAlignment.Far
        ' As DrawText's flags: the vertical alignment holds for a single line only, else the text
        ' starts at the top.
        If (nFormat And enuTextFormat.enuTextFormatSingleLine) <> 0 Then
            If (nFormat And enuTextFormat.enuTextFormatVCenter) <> 0 Then oFormat.LineAlignment = StringAlignment.Center
            If (nFormat And enuTextFormat.enuTextFormatBottom) <> 0 Then oFormat.LineAlignment = StringAlignment.Far
        End If
        ' Width and height are in pixels, not converted; only the corner is.
        If fWidth > 0 AndAlso fHeight > 0 Then
            Dim tRect As New RectangleF(x, y, fWidth, fHeight)
            AddShape(Sub(g) g.DrawString(sText, oTextFont, oBrush, tRect, oFormat))
        Else
            ' At a point, the StringFormat is not passed, so the alignment flags have no effect.
            AddShape(Sub(g) g.DrawString(sText, oTextFont, oBrush, x, y))
        End If
    End Sub

    Private Sub IOTPicture_ClipText(ByVal fX As Single, ByVal fY As Single, ByVal nOption As Integer, ByVal fLeft As Single, ByVal fRight As Single, ByVal fTop As Single, ByVal fBottom As Single, ByVal sText As String, ByVal lColor As Integer, ByRef oFont As Object) Implements IOTPicture.ClipText
        ' Drawn as plain text at its point; the Integer colour goes through ToColor(Object) to
        ' ToColor(Integer).
        IOTPicture_Text(sText, fX, fY, 0, 0, lColor, oFont, enuTextFormat.enuTextFormatLeftTop)
    End Sub

    Private Function MeasureText(ByVal sText As String, ByVal oFont As Object) As SizeF
        If String.IsNullOrEmpty(sText) Then Return SizeF.Empty
        ' A 1 by 1 bitmap gives a Graphics to measure with even before Initialize.
        Using oBitmap As New Bitmap(1, 1)
            Using oGraphics As Graphics = Graphics.FromImage(oBitmap)
                Return oGraphics.MeasureString(sText, ToFont(oFont))
            End Using
        End Using
    End Function

    Private Function IOTPicture_TextWidth(ByVal sText As String) As Single Implements IOTPicture.TextWidth
        Return MeasureText(sText, moGraphFont).Width
    End Function

    Private Function IOTPicture_TextWidthEx(ByVal sText As String, ByVal oFont As Object) As Single Implements IOTPicture.TextWidthEx
        Return MeasureText(sText, oFont).Width
    End Function

    Private Function IOTPicture_TextHeight(ByVal sText As String) As Single Implements IOTPicture.TextHeight
        ' Empty text measures "X", so the height of a line comes back instead of 0.
        Return MeasureText(If(String.IsNullOrEmpty(sText), "X", sText), moGraphFont).Height
    End Function

    Private Function IOTPicture_TextHeightEx(ByVal sText As String, ByVal oFont As Object) As Single Implements IOTPicture.TextHeightEx
        Return MeasureText(If(String.IsNullOrEmpty(sText), "X", sText), oFont).Height
    End Function

    Private Function IOTPicture_GetGraphFont() As Object Implements IOTPicture.GetGraphFont
        Return moGraphFont
    End Function

    Private Sub IOTPicture_SetGraphFont(ByVal oFont As Object) Implements IOTPicture.SetGraphFont
        moGraphFont = oFont
    End Sub

    ''' <summary>A long, short or exit mark: an arrow up, an arrow down, a cross.</summary>
    Private Sub IOTPicture_DrawSignal(ByVal nSignal As enuSignals, ByVal fX As Single, ByVal fY As Single) Implements IOTPicture.DrawSignal
        Dim x As Single = DevX(fX), y As Single = DevY(fY)
        ' Masked to the three marks, so other bits don't stop the match; more than one of them set
        ' matches no case and draws nothing.
        Select Case nSignal And (enuSignals.enuSignalsLong Or enuSignals.enuSignalsShort Or enuSignals.enuSignalsExit)
            Case enuSignals.enuSignalsLong
                ' The tip sits on the point with the base 8 pixels below it, an arrow pointing up;
                ' the short mark mirrors it above.
                AddShape(Sub(g) g.FillPolygon(Brushes.Green, New PointF() {New PointF(x, y), New PointF(x - 5, y + 8), New PointF(x + 5, y + 8)}))
            Case enuSignals.enuSignalsShort
                AddShape(Sub(g) g.FillPolygon(Brushes.Red, New PointF() {New PointF(x, y), New PointF(x - 5, y - 8), New PointF(x + 5, y - 8)}))
            Case enuSignals.enuSignalsExit
                ' An 8 by 8 pixel cross centred on the point.
                AddShape(Sub(g)
                             g.DrawLine(Pens.Black, x - 4, y - 4, x + 4, y + 4)
                             g.DrawLine(Pens.Black, x - 4, y + 4, x + 4, y - 4)
                         End Sub)
        End Select
    End Sub

    Private Sub IOTPicture_DrawBitmap(ByVal oPicture As Object, ByVal fX As Single, ByVal fY As Single, ByVal Width As Single, ByVal Height As Single, ByVal TransparentColor As Object) Implements IOTPicture.DrawBitmap
        Dim oImage As Image = TryCast(oPicture, Image)
        If oImage Is Nothing Then Exit Sub
        ' The position is converted, but the width and height are in pixels.
        Dim tRect As New RectangleF(DevX(fX), DevY(fY), Width, Height)
        AddShape(Sub(g) g.DrawImage(oImage, tRect))
    End Sub

    ''' <summary>A texture from a bitmap file (its transparent colour made clear); -1 when it can't be read.</summary>
    Private Function IOTPicture_LoadTexture(ByVal sPath As String, ByVal nBitmapPixelSize As Short, ByVal lTransparentColor As Integer) As Integer Implements IOTPicture.LoadTexture
        Try
            ' Read through a MemoryStream, so the Bitmap does not keep the file open.
            Dim oBitmap As New Bitmap(New IO.MemoryStream(IO.File.ReadAllBytes(sPath)))
            ' Alpha forced to 255, so the colour matches the image's opaque pixels of that RGB.
            oBitmap.MakeTransparent(Color.FromArgb(ToColor(lTransparentColor).ToArgb Or &HFF000000))
            mnLastHandle += 1
            mcolTextures(mnLastHandle) = oBitmap
            Return mnLastHandle
        Catch ex As IO.IOException
            Return -1
        Catch ex As ArgumentException
            Return -1
        End Try
    End Function

    ''' <summary>A part of a texture (its corners as fractions of the texture) drawn in a rectangle.</summary>
    Private Sub IOTPicture_Texture(ByVal lTextureId As Integer, ByVal lColor As Integer, ByVal fTU1 As Single, ByVal fTV1 As Single, ByVal fTU2 As Single, ByVal fTV2 As Single, ByVal fOffsetX As Single, ByVal fOffsetY As Single, ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single) Implements IOTPicture.Texture
        If Not mcolTextures.ContainsKey(lTextureId) Then Exit Sub
        Dim oTexture As Bitmap = mcolTextures(lTextureId)
        ' The corners are fractions of the texture: 0.5 to 1 across a texture 64 wide takes source
        ' X 32, width 32.
        Dim tSource As New RectangleF(fTU1 * oTexture.Width, fTV1 * oTexture.Height, (fTU2 - fTU1) * oTexture.Width, (fTV2 - fTV1) * oTexture.Height)
        ' The offsets and size are in pixels, added after the position is converted.
        Dim tDest As New RectangleF(DevX(fX) + fOffsetX, DevY(fY) + fOffsetY, fWidth, fHeight)
        AddShape(Sub(g) g.DrawImage(oTexture, tDest, tSource, GraphicsUnit.Pixel))
    End Sub

    Private Sub IOTPicture_Refresh() Implements IOTPicture.Refresh
        Render()
    End Sub

    Private Sub IOTPicture_SetCrossHairs(ByVal bVisible As Boolean, ByVal lX As Integer) Implements IOTPicture.SetCrossHairs
        Dim bRefresh As Boolean
        ' The host draws the crosshairs and sets bRefresh through ByRef when the bitmap must be
        ' shown again.
        RaiseEvent DrawCrosshairs(bVisible, lX, bRefresh)
        If bRefresh Then Present()
    End Sub
#End Region

#Region "Picture state"
    Private Sub IOTPicture_GraphChange(ByRef oGraph As IOTGraph) Implements IOTPicture.GraphChange
        ' During Render the call returns at once because of the reentry guard.
        Render()
    End Sub

    Private Sub IOTPicture_GraphSelChange(ByRef oGraph As IOTGraph) Implements IOTPicture.GraphSelChange
        moSelectedGraph = oGraph
    End Sub

    Private Sub IOTPicture_CancelGraph(ByVal oGraph As IOTGraph) Implements IOTPicture.CancelGraph
        If moSelectedGraph Is oGraph Then moSelectedGraph = Nothing
    End Sub

    Private Sub IOTPicture_RecalcChart(ByVal nRecalc As enuRecalcChart, ByRef oCallerPlot As IOTSystemPlotEx) Implements IOTPicture.RecalcChart
        ' Any recalculation is answered with a full Render.
        Render()
    End Sub

    Private Function IOTPicture_GetDefaultSettings(ByVal nGraphType As enuGraphType, ByRef oSettings As Object) As Boolean Implements IOTPicture.GetDefaultSettings
        If Not mcolDefaults.ContainsKey(nGraphType) Then Return False
        oSettings = mcolDefaults(nGraphType)
        Return True
    End Function

    Private Function IOTPicture_SetDefaultSettings(ByVal nGraphType As enuGraphType, ByRef oSettings As Object) As Boolean Implements IOTPicture.SetDefaultSettings
        ' Overwrites any earlier settings for the type, and returns True.
        mcolDefaults(nGraphType) = oSettings
        Return True
    End Function

    ''' <summary>The surface has no panes: a plot stands on the whole of it.</summary>
    Private Function IOTPicture_GetPlotArea(ByVal sCaption As String, ByVal nPlotType As enuPlotType) As enuPCDChartZone Implements IOTPicture.GetPlotArea
        ' Every plot gets the price plot zone, so all plots share one caption key.
        Return enuPCDChartZone.enuChartZonePricePlot
    End Function

    Private Sub IOTPicture_ReleasePlotArea(ByVal nPlotArea As enuPCDChartZone) Implements IOTPicture.ReleasePlotArea
    End Sub

    Private Property IOTPicture_PlotCaption(ByVal nPlotArea As enuPCDChartZone) As String Implements IOTPicture.PlotCaption
        Get
            Return If(mcolPlotCaptions.ContainsKey(nPlotArea), mcolPlotCaptions(nPlotArea), String.Empty)
        End Get
        Set(ByVal sCaption As String)
            mcolPlotCaptions(nPlotArea) = sCaption
        End Set
    End Property

    Private Sub IOTPicture_AsyncSetFocus(ByVal lWndLostFocus As Integer) Implements IOTPicture.AsyncSetFocus
        ' Focus is set at once, only when the control can take it.
        If Not moSurface Is Nothing AndAlso moSurface.CanFocus Then moSurface.Focus()
    End Sub

    Private ReadOnly Property IOTPicture_API() As Boolean Implements IOTPicture.API
        Get
            Return False
        End Get
    End Property

    Private ReadOnly Property IOTPicture_hWnd() As Integer Implements IOTPicture.hWnd
        Get
            ' Reading Handle creates the control's window if it has none yet.
            Return If(moSurface Is Nothing, 0, moSurface.Handle.ToInt32)
        End Get
    End Property

    Private Property IOTPicture_hDC() As Integer Implements IOTPicture.hDC
        Get
            Return 0
        End Get
        Set(ByVal nValue As Integer)
        End Set
    End Property

    Private ReadOnly Property IOTPicture_LeftTBO() As Integer Implements IOTPicture.LeftTBO
        Get
            Return 0
        End Get
    End Property

    Private ReadOnly Property IOTPicture_RightTBO() As Integer Implements IOTPicture.RightTBO
        Get
            Return 0
        End Get
    End Property

    Private Property IOTPicture_Palette(ByVal nPaletteIndex As enuPCDPalette) As Integer Implements IOTPicture.Palette
        Get
            ' Only the background is kept per index; the signal entries are fixed, and other
            ' indexes read the fore colour.
            Select Case nPaletteIndex
                Case enuPCDPalette.enuPalBackground : Return mnBackColor
                Case enuPCDPalette.enuPalSigLong : Return &H8000&
                Case enuPCDPalette.enuPalSigShort : Return &HFF&
                Case Else : Return mnForeColor
            End Select
        End Get
        Set(ByVal nColor As Integer)
            ' Setting any other index is ignored.
            If nPaletteIndex = enuPCDPalette.enuPalBackground Then mnBackColor = nColor
        End Set
    End Property

    Private Property IOTPicture_PriceScalePosition() As enuPriceScalePosition Implements IOTPicture.PriceScalePosition
        Get
            Return mnPriceScalePosition
        End Get
        Set(ByVal nValue As enuPriceScalePosition)
            mnPriceScalePosition = nValue
        End Set
    End Property

    Private Property IOTPicture_CurrentX() As Single Implements IOTPicture.CurrentX
        Get
            Return mfCurrentX
        End Get
        Set(ByVal fValue As Single)
            mfCurrentX = fValue
        End Set
    End Property

    Private Property IOTPicture_CurrentY() As Single Implements IOTPicture.CurrentY
        Get
            Return mfCurrentY
        End Get
        Set(ByVal fValue As Single)
            mfCurrentY = fValue
        End Set
    End Property

    Private Property IOTPicture_DrawMode() As enuPCDDrawMode Implements IOTPicture.DrawMode
        Get
            Return mnDrawMode
        End Get
        Set(ByVal nValue As enuPCDDrawMode)
            mnDrawMode = nValue
        End Set
    End Property

    Private Property IOTPicture_LineStyle() As enuLineStyle Implements IOTPicture.LineStyle
        Get
            Return mnLineStyle
        End Get
        Set(ByVal nValue As enuLineStyle)
            mnLineStyle = nValue
        End Set
    End Property

    Private Property IOTPicture_LineWidth() As Short Implements IOTPicture.LineWidth
        Get
            Return mnLineWidth
        End Get
        Set(ByVal nValue As Short)
            mnLineWidth = nValue
        End Set
    End Property

    Private Property IOTPicture_TextAlign() As Integer Implements IOTPicture.TextAlign
        Get
            Return mnTextAlign
        End Get
        Set(ByVal nValue As Integer)
            mnTextAlign = nValue
        End Set
    End Property

    Private Property IOTPicture_FillColor() As Integer Implements IOTPicture.FillColor
        Get
            Return mnFillColor
        End Get
        Set(ByVal nValue As Integer)
            mnFillColor = nValue
        End Set
    End Property

    Private Property IOTPicture_FillStyle() As enuFillStyle Implements IOTPicture.FillStyle
        Get
            Return mnFillStyle
        End Get
        Set(ByVal nValue As enuFillStyle)
            mnFillStyle = nValue
        End Set
    End Property

    Private Property IOTPicture_BackColor() As Integer Implements IOTPicture.BackColor
        Get
            Return mnBackColor
        End Get
        Set(ByVal nValue As Integer)
            mnBackColor = nValue
        End Set
    End Property

    Private Property IOTPicture_ForeColor() As Integer Implements IOTPicture.ForeColor
        Get
            Return mnForeColor
        End Get
        Set(ByVal nValue As Integer)
            mnForeColor = nValue
        End Set
    End Property

    Private Property IOTPicture_MousePointer() As Integer Implements IOTPicture.MousePointer
        Get
            Return mnMousePointer
        End Get
        Set(ByVal nValue As Integer)
            mnMousePointer = nValue
            ' The value is kept even with no control, but no cursor is set.
            If moSurface Is Nothing Then Exit Property
            Select Case CType(nValue, enuMousePointers)
                Case enuMousePointers.enuCrossHair : moSurface.Cursor = Cursors.Cross
                Case enuMousePointers.enuSizeNS : moSurface.Cursor = Cursors.SizeNS
                Case enuMousePointers.enuSizeWE : moSurface.Cursor = Cursors.SizeWE
                Case enuMousePointers.enuSizeAll : moSurface.Cursor = Cursors.SizeAll
                Case enuMousePointers.enuHourGlass : moSurface.Cursor = Cursors.WaitCursor
                Case enuMousePointers.enuIBeam : moSurface.Cursor = Cursors.IBeam
                Case enuMousePointers.enuNoDrop : moSurface.Cursor = Cursors.No
                ' Unknown pointer values show the default cursor.
                Case Else : moSurface.Cursor = Cursors.Default
            End Select
        End Set
    End Property

    Private Property IOTPicture_PriceMagnet() As Boolean Implements IOTPicture.PriceMagnet
        Get
            Return mbPriceMagnet
        End Get
        Set(ByVal bValue As Boolean)
            mbPriceMagnet = bValue
        End Set
    End Property

    Private Property IOTPicture_UseClip() As Boolean Implements IOTPicture.UseClip
        Get
            Return mbUseClip
        End Get
        Set(ByVal bValue As Boolean)
            mbUseClip = bValue
        End Set
    End Property
#End Region

End Class
