Option Strict On
Option Explicit On

Imports ADODB
Imports System.IO
Imports ZenveLor
Imports VTPatternEngine110
Imports VTProcess110
Imports VTUIControls110
Imports VelnoMex
Imports VTVBA110
Imports VTVotingEngine110

Imports VTEditor110

Imports VTGraphs110

<ComClass("2EC3463A-51E7-4558-84BF-95E96A23B02E", "0453E496-732F-4487-859E-BFD1CC97D681", "806CA2BC-E27B-4BBF-A4DC-F531E93B7E07")> _
Partial Public Class CChart
  Implements IGalmeLia
  Implements IOTGraph
  Implements IOTDataNotify
  Implements IOTAnalyzeNotify
  Implements IOTPicture
  Implements IOTGraphManager
  Implements IOTGraphNotify
  Implements System.IDisposable


  ''' <summary>
  ''' Slots from 67 up are handed out by CreateScale and freed by DestroyScale. Lower slots are
  ''' indexed by chart zone and are never marked free.
  ''' </summary>
  Private matScales() As ZenveLor.TypeUserScale
  ''' <summary>
  ''' Holds the length of matScales. CreateScale grows both together, so every index below this
  ''' value exists.
  ''' </summary>
  Private mlNumScales As Integer

  Private mfOnePixelSizeX As Single
  Private mfOnePixelSizeY As Single

  Private mbGraphsLoaded As Boolean

  ''' <summary>
  ''' enuChartAreaZMin means no draw scale is set, and Line then treats its points as already
  ''' converted.
  ''' </summary>
  Private mlDrawScale As enuChartArea

  Private mnGraphMode As enuPCDGraphMode
  Private mnLineStyle As enuLineStyle
  Private mnLineWidth As Short

  Private moActiveGraph As IOTGraph

  Private mbDirtyScale As Boolean
  Private mbDirtyGraphs As Boolean
  ''' <summary>
  ''' While set, NotifyGraphDeleted skips the reload and redraw for each graph, so deleting many
  ''' graphs does not repaint once per graph.
  ''' </summary>
  Private mbDeletingAllGraphs As Boolean

  Private mlTag As Integer

  Public Event UpdateTitle As UpdateTitleEventHandler

  Private Property IOTGraphManager_GraphMode() As enuPCDGraphMode Implements IOTGraphManager.GraphMode
    Get
      Return mnGraphMode
    End Get
    Set(ByVal nGraphMode As enuPCDGraphMode)
      ' This tests the old mode before it is replaced, so Done runs whenever a drawing tool is
      ' left, including a switch straight to another tool.
      If mnGraphMode <> enuPCDGraphMode.enuGraphModeNone Then
        goMouse.Done()
      End If
      mnGraphMode = nGraphMode
      Dim oCursorStream As MemoryStream = Nothing
      '//pick the mouse cursor for the drawing tool
      Select Case mnGraphMode
        ' Select and any mode not listed build no stream, so the current mouse icon stays as it
        ' was.
        Case enuPCDGraphMode.enuGraphModeNone
        Case enuPCDGraphMode.enuGraphModeText
          oCursorStream = New MemoryStream(My.Resources.Drawing_Text)
        Case enuPCDGraphMode.enuGraphModeLine, enuPCDGraphMode.enuGraphModeSupport, enuPCDGraphMode.enuGraphModeVLine, _
             enuPCDGraphMode.enuGraphModeParallelLines, enuPCDGraphMode.enuGraphModeRectangle, enuPCDGraphMode.enuGraphModeEllipse, _
             enuPCDGraphMode.enuGraphModeFibonacciRetracement, enuPCDGraphMode.enuGraphModeRewardRisk, enuPCDGraphMode.enuGraphModeFibonacciExt, _
             enuPCDGraphMode.enuGraphModeTironeLevels, enuPCDGraphMode.enuGraphModeFibonacciArc, enuPCDGraphMode.enuGraphModeArc, _
             enuPCDGraphMode.enuGraphModeGannFan, enuPCDGraphMode.enuGraphModePitchfork, enuPCDGraphMode.enuGraphModeSegment, _
             enuPCDGraphMode.enuGraphModeCycleLines, enuPCDGraphMode.enuGraphModeRegressionChannel, enuPCDGraphMode.enuGraphModeArrow, _
             enuPCDGraphMode.enuGraphModeRay, enuPCDGraphMode.enuGraphModeEights, enuPCDGraphMode.enuGraphModeAlert, _
             enuPCDGraphMode.enuGraphModeSupResAlert, enuPCDGraphMode.enuGraphModeEightsAlert, enuPCDGraphMode.enuGraphModeInRange, _
             enuPCDGraphMode.enuGraphModeOutRange
          oCursorStream = New MemoryStream(My.Resources.Drawing_Line)
        Case enuPCDGraphMode.enuGraphModeFulcrum
          oCursorStream = New MemoryStream(My.Resources.Drawing_Fulcrum)
        Case enuPCDGraphMode.enuGraphModeLongSignal, enuPCDGraphMode.enuGraphModeShortSignal, enuPCDGraphMode.enuGraphModeReinforcingLongSignal, enuPCDGraphMode.enuGraphModeReinforcingShortSignal
          oCursorStream = New MemoryStream(My.Resources.Drawing_Signal)
        Case enuPCDGraphMode.enuGraphModeDelete
          oCursorStream = New MemoryStream(My.Resources.Drawing_Delete)
      End Select
      If oCursorStream IsNot Nothing Then
        goMouse.MouseIcon = New System.Windows.Forms.Cursor(oCursorStream)
        ' The cursor is built from the stream before the stream is disposed.
        oCursorStream.Dispose()
      End If
    End Set
  End Property

  Private ReadOnly Property IOTGraphManager_SelectedGraph() As IOTGraph Implements IOTGraphManager.SelectedGraph
    Get
      Return moActiveGraph
    End Get
  End Property

  Private Function fmIOTGraphManager_DoubleClick(ByVal fX As Single, ByVal fY As Single) As Boolean Implements IOTGraphManager.DoubleClick
    ' This member, like the other mouse and key handlers here, always raises the not-implemented
    ' error and never returns a value.
    Err.Raise(-2147467263, "CChart.IOTGraphManager_DoubleClick", "Automation error: not implemented.")
  End Function

  Private Function fmIOTGraphManager_KeyDown(ByVal nKeyCode As Short, ByVal nShift As ZenveLor.enuKeyMasks) As Boolean Implements IOTGraphManager.KeyDown
    Err.Raise(-2147467263, "CChart.IOTGraphManager_KeyDown", "Automation error: not implemented.")
  End Function

  Private Function fmIOTGraphManager_MouseDown(ByVal nButton As ZenveLor.enuMouseButtons, ByVal nShift As ZenveLor.enuKeyMasks, ByVal fX As Single, ByVal fY As Single) As Boolean Implements IOTGraphManager.MouseDown
    Err.Raise(-2147467263, "CChart.IOTGraphManager_MouseDown", "Automation error: not implemented.")
  End Function

  Private Function fmIOTGraphManager_MouseMove(ByVal nButton As ZenveLor.enuMouseButtons, ByVal nShift As ZenveLor.enuKeyMasks, ByVal fX As Single, ByVal fY As Single) As Boolean Implements IOTGraphManager.MouseMove
    Err.Raise(-2147467263, "CChart.IOTGraphManager_MouseMove", "Automation error: not implemented.")
  End Function

  Private Function fmIOTGraphManager_MouseUp(ByVal nButton As ZenveLor.enuMouseButtons, ByVal nShift As ZenveLor.enuKeyMasks, ByVal fX As Single, ByVal fY As Single) As Boolean Implements IOTGraphManager.MouseUp
    Err.Raise(-2147467263, "CChart.IOTGraphManager_MouseUp", "Automation error: not implemented.")
  End Function

  Private Sub IOTGraphNotify_NotifyGraphAdded(ByVal oGraph As ZenveLor.IOTGraph) Implements IOTGraphNotify.NotifyGraphAdded
    ' Reload first, then mark dirty so DrawGraphs rebuilds the graph buffer from the new list.
    ' After that, copy it to the master buffer and refresh the screen.
    ReLoadGraphs()
    mbDirtyGraphs = True
    DrawGraphs()
    If moPicture IsNot Nothing Then
      moPicture.DrawBuffer(mlGraphBuffer)   '//draw the graphbuffer into the masterbuffer (which is on screen)
      'just in case one of these buffers has changes not drawen into the view
      goBrokerManager.DrawBuffers(msChartID)
      moPicture.Refresh()
    End If
  End Sub

  Private Sub IOTGraphNotify_NotifyGraphChanged(ByVal oGraph As ZenveLor.IOTGraph) Implements IOTGraphNotify.NotifyGraphChanged
    ReLoadGraphs()
    mbDirtyGraphs = True
    DrawGraphs()
    If moPicture IsNot Nothing Then
      moPicture.DrawBuffer(mlGraphBuffer)
      goBrokerManager.DrawBuffers(msChartID)

      moPicture.Refresh()
    End If
  End Sub

  Private Sub IOTGraphNotify_NotifyGraphDeleted(ByVal oGraph As ZenveLor.IOTGraph) Implements IOTGraphNotify.NotifyGraphDeleted
    ' A delete-all sets this flag and skips the work per graph.
    If Not mbDeletingAllGraphs Then
      ReLoadGraphs()
      mbDirtyGraphs = True
      DrawGraphs()
      If moPicture IsNot Nothing Then
        'created first the primary picture during load then this mehtod is started when the graphs are loaded
        moPicture.DrawBuffer(mlGraphBuffer)   '//draw the graphbuffer into the masterbuffer (which is on screen)
        'just in case one of these buffers has changes not drawen into the view
        goBrokerManager.DrawBuffers(msChartID)        'ReDraw all remaining graphs (Must be called after NotifyGraphDeleted)
        moPicture.Refresh()
      End If
    End If
  End Sub

  Private Function IOTGraphNotify_GraphData() As Byte() Implements IOTGraphNotify.GraphData
    Return GetGOsBBlob(False)
  End Function

  Private Property IOTGraphNotify_Tag() As Integer Implements IOTGraphNotify.Tag
    Get
      Return mlTag
    End Get
    Set(ByVal lTag As Integer)
      mlTag = lTag
    End Set
  End Property
#Region "IGalmeLia ---------------------------------------- PUBLIC INTERFACE"
  Private Property IGalmeLia_NumRec() As Integer
    Get
      Return NumRec
    End Get
    Set(ByVal lNumRec As Integer)
      NumRec = lNumRec
    End Set
  End Property

  Private Property IGalmeLia_RightDate() As Date
    Get
      Return RightDate
    End Get
    Set(ByVal dRightDate As Date)
      RightDate = dRightDate
    End Set
  End Property

  Public Property IGalmeLia_BTStartDate() As Date Implements IGalmeLia.BTStartDate
    Get
      Dim sNativeStack As String = String.Empty
      Try
        ' The When filter runs before the stack unwinds, which is why it can still read the native
        ' exception pointers. Only exceptions the filter accepts are caught and logged. After a
        ' caught exception the getter returns the default Date.
        IGalmeLia_BTStartDate = BacktestStart
      Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
      End Try
    End Get
    Set(ByVal dBacktestStart As Date)
      BacktestStart = dBacktestStart
    End Set
  End Property

  Public Property IGalmeLia_BTEndDate() As Date Implements IGalmeLia.BTEndDate
    Get
      Dim sNativeStack As String = String.Empty
      Try
        IGalmeLia_BTEndDate = BacktestEnd
      Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
      End Try
    End Get
    Set(ByVal dBacktestEnd As Date)
      BacktestEnd = dBacktestEnd
    End Set
  End Property

  Private ReadOnly Property IGalmeLia_ChartHandle() As Integer Implements IGalmeLia.ChartHandle
    Get
      Return goMainWindow.Handle
    End Get
  End Property

  Private Property IGalmeLia_AutoScale() As Boolean Implements IGalmeLia.AutoScale
    Get
      Return AutoScale
    End Get
    Set(ByVal bAutoScale As Boolean)
      AutoScale = bAutoScale
    End Set
  End Property

  Private Property IGalmeLia_AutoScaleLockVisible() As Boolean Implements IGalmeLia.AutoScaleLockVisible
    Get
      Return AutoScaleLockVisible
    End Get
    Set(ByVal bVisible As Boolean)
      AutoScaleLockVisible = bVisible
    End Set
  End Property
  '+++++++++++++++++++
  '//In case someone used defproperty to access a property (instead of method_object)
  '//then we must explicitly define this property within the class
  Private ReadOnly Property IGalmeLia_DP() As IOTDP
    Get
      ' Without this parameterless overload, default-property access would not resolve to moDP.
      Return CType(moDP, IOTDP)
    End Get
  End Property
  '+++++++++++++++++++
  Private ReadOnly Property IGalmeLia_DP(ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short) As IOTDP Implements IGalmeLia.DPEx
    Get
      ' This returns a DP for the requested periodicity and compression but does not change moDP
      ' or the chart's current periodicity.
      IGalmeLia_DP = moRTData.DPObject(nPeriodicity, nCompression)
    End Get
  End Property
  Private WithEvents moTemplate As CChartTemplate
  '++++++++++++++++++
  Private Property IGalmeLia_Template() As Object Implements IGalmeLia.Template
    Get
      IGalmeLia_Template = moTemplate
    End Get
    Set(ByVal vTemplate As Object)
      ' Anything that is not a CChartTemplate throws InvalidCastException, while Nothing is stored
      ' as is.
      moTemplate = DirectCast(vTemplate, CChartTemplate)
      SetDirty("IGalmeLia_Template: Template changed")
    End Set
  End Property
  '++++++++++++++++++++++++++++++--
  'CHANGED TO POINT TO moRTData v3.0
  Private Sub IGalmeLia_PeriodicityCompression(ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short) Implements IGalmeLia.PeriodicityCompression
    ' The data object and fields are switched first, so the later dirty flags and title refer to
    ' the new periodicity.
    moDP = CType(moRTData.DPObject(nPeriodicity, nCompression), ZenveLor.COTDPBase)
    mnPeriodicity = nPeriodicity
    mnCompression = nCompression

    ' Have to reload graphs, referenced against the graph scale
    mbGraphsLoaded = False
    TerminatePlots()

    ' Remove old graphs so they aren't overwritten
    mcolGraphs = New Collections.Generic.List(Of IOTGraph) ' Destroy all

    ' Deactivate the active graph
    GraphDeActivate()

    SetDirty("IGalmeLia_PeriodicityCompression")

    ' Update the scales and reload graphs before Display()
    mbDirtyScale = True
    mbDirtyGraphs = True

    ' This is raised only after every field and flag above is updated.
    RaiseEvent UpdateTitle(GetTitle())
  End Sub
  Private moChartMenuEvents As IGalmeLiaMenuEvents
  '++++++++++++++++++++++
  Private Sub IGalmeLia_SetMenuEvent(ByVal oEvent As ZenveLor.IGalmeLiaMenuEvents) Implements IGalmeLia.SetMenuEvent
    moChartMenuEvents = oEvent
  End Sub
  Private Sub IGalmeLia_SetDirty(ByVal sReason As String) Implements IGalmeLia.SetDirty
    SetDirty("IGalmeLia_SetDirty: " & sReason)
  End Sub
#End Region
#Region "CLSCHART ------------------------------------------ IOTPicture INTERFACE"

  '**********************************************************************************
  ' ROUTINE:  Clip
  ' PURPOSE:  see remarks
  ' INPUT:    nChartZone  [enuPCDChartZone]
  '             screen area being pointed to
  '           fUserX      [single]
  '             X coordinate in current user scale units
  '           fUserY      [single]
  '             Y coordinate in current user scale units
  '           fDevWidth   [single]
  '             X coordinate in device scale units after translation
  '           fDevHeight  [single]
  '             Y coordinate in device scale units after translation
  '           fHPixelOffset [single] = 0
  '             HEIGHT offset from center of selected scale in pixels
  '           fVPixelOffset [single] = 0
  '             WIDTH offset from center of selected scale in pixels
  ' RETURNS:  VOID
  ' NOTES:    This can be used to see if a specific device/user area is
  '           within a given picture area, screen area, margin area, etc.
  '           Data points could also be clipped as well using this, though
  '           dp's are not wide enough to accomodate mouse points
  '           The available sub-areas are:
  ' outer
  ' front
  ' back
  ' screen
  ' margin
  ' territory
  ' prior close
  ' time value
  ' opt interest
  ' isf
  ' [POSSIBLE v4?] marginleft
  ' [POSSIBLE v4?] marginright
  ' [POSSIBLE v4?] marginalt
  ' [UNAVAILABLE] outside
  ' [UNAVAILABLE] inside
  ' [UNAVAILABLE] border
  ' [UNAVAILABLE] label
  ' [UNAVAILABLE] sidebar
  '*************************<-----v4.5

  Private Function IOTPicture_Clip(ByVal nChartZone As ZenveLor.enuPCDChartZone, ByVal fUserX As Single, ByVal fUserY As Single, ByVal fDevWidth As Single, _
             ByVal fDevHeight As Single, ByVal fHPixelOffset As Single, ByVal fVPixelOffset As Single) As Boolean Implements IOTPicture.Clip

    Dim nChartArea As enuChartArea

    nChartArea = CovnertPCDChartZoneToChartArea(nChartZone)
    IOTPicture_Clip = Clip(nChartArea, fUserX, fUserY, fDevWidth, fDevHeight, fHPixelOffset, fVPixelOffset)

  End Function
  '*************************

  Private ReadOnly Property IOTPicture_API() As Boolean Implements IOTPicture.API
    Get
      ' With no picture attached this reports True.
      If moPicture Is Nothing Then
        Return True
      End If
      Return moPicture.API
    End Get
  End Property

  '*************************
  Private ReadOnly Property IOTPicture_OnePixelSizeX() As Single Implements IOTPicture.OnePixelSizeX
    Get
      Return mfOnePixelSizeX
    End Get
  End Property

  Private ReadOnly Property IOTPicture_OnePixelSizeY() As Single Implements IOTPicture.OnePixelSizeY
    Get
      Return mfOnePixelSizeY
    End Get
  End Property

  '*************************
  Private ReadOnly Property IOTPicture_Scale(ByVal lScale As Integer) As ZenveLor.TypeUserScale Implements IOTPicture.UserScales
    Get
      ' There is no range check, so an index at or past mlNumScales throws
      ' IndexOutOfRangeException.
      Return matScales(lScale)
    End Get
  End Property
  Private Function IOTPicture_WithinArea(ByVal nScale As Integer, ByVal fX As Single, ByVal fY As Single, ByVal bIncludeBorder As Boolean) As Boolean Implements IOTPicture.WithinArea
    ' The scale number is cast straight to enuChartArea, so scale indexes and chart area values
    ' must line up.
    IOTPicture_WithinArea = WithinArea(CType(nScale, enuChartArea), fX, fY, bIncludeBorder)
  End Function
  Private Function IOTPicture_CreateBuffer(ByVal oGraph As IOTGraph, ByVal lZOrder As enuZOrder, ByVal sDescription As String) As Integer Implements IOTPicture.CreateBuffer
    If moPicture Is Nothing Then
      ' A handle of 0 means no buffer was created because no picture is attached.
      Return 0
    End If
    Return moPicture.CreateBuffer(oGraph, lZOrder, sDescription)
  End Function
  Private Sub IOTPicture_DestroyBuffer(ByVal lHandle As Integer) Implements IOTPicture.DestroyBuffer
    If moPicture Is Nothing Then
      Exit Sub
    End If
    moPicture.DestroyBuffer(lHandle)
  End Sub
  Private Sub IOTPicture_ClearBuffer(ByVal lHandle As Integer) Implements IOTPicture.ClearBuffer
    If moPicture Is Nothing Then
      Exit Sub
    End If
    moPicture.ClearBuffer(lHandle)
  End Sub
  Private Sub IOTPicture_DrawBuffer(ByVal lHandle As Integer) Implements IOTPicture.DrawBuffer
    If moPicture Is Nothing Then
      Exit Sub
    End If
    moPicture.DrawBuffer(lHandle)
  End Sub
  Private Sub IOTPicture_DrawBufferEx(ByVal lHandle As Integer, ByVal lDrawStartVertex As Integer, ByVal lDrawNumVertices As Integer, ByVal lDrawStartLine As Integer, ByVal lDrawNumLines As Integer, ByVal nDrawStartArc As Integer, ByVal nDrawNumArcs As Integer) Implements IOTPicture.DrawBufferEx
    If moPicture Is Nothing Then
      Exit Sub
    End If
    moPicture.DrawBufferEx(lHandle, lDrawStartVertex, lDrawNumVertices, lDrawStartLine, lDrawNumLines, nDrawStartArc, nDrawNumArcs)
  End Sub
  Private Sub IOTPicture_EnableBuffer(ByVal lHandle As Integer, ByVal bEnable As Boolean, ByVal lScale As Integer) Implements IOTPicture.EnableBuffer
    If moPicture Is Nothing Then
      Exit Sub
    End If
    moPicture.EnableBuffer(lHandle, bEnable, lScale)
  End Sub
  '*************************
  '****************v4.5*************userscale routines not in page scaling involved
  Private Function IOTPicture_CreateScale(ByVal nChartZone As ZenveLor.enuPCDChartZone, ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Integer Implements IOTPicture.CreateScale
    ' Only the isf zone range, the outer chart scale through right margin range, and the working,
    ' header, footer and export areas are accepted. Any other zone raises the not-implemented
    ' error.
    If Not ((nChartZone >= ZenveLor.enuPCDChartZone.enuChartZonePricePlot And nChartZone <= ZenveLor.enuPCDChartZone.enuChartZoneChevron) Or (nChartZone >= ZenveLor.enuPCDChartZone.enuChartZonePricePlot And nChartZone <= ZenveLor.enuPCDChartZone.enuChartZoneChevron) Or _
     nChartZone = ZenveLor.enuPCDChartZone.enuChartZonePricePlot Or nChartZone = ZenveLor.enuPCDChartZone.enuChartZonePricePlot Or nChartZone = ZenveLor.enuPCDChartZone.enuChartZonePricePlot Or nChartZone = ZenveLor.enuPCDChartZone.enuChartZonePricePlot) Then
      Err.Raise(-2147467263, "CChart.IOTPicture_CreateScale", "Automation error: not implemented for this area: " & CStr(CInt(nChartZone)))
    End If
    Dim lScale As Integer
    ' The search starts at 67 so the zone slots below it are never handed out.
    For lScale = 67 To mlNumScales - 1
      If Not matScales(lScale).bUsed Then
        IOTPicture_CreateScale = lScale
        Exit For
      End If
    Next lScale
    'Since 0 indicates an error for this function, we can't return it
    If IOTPicture_CreateScale = 0 Then
      IOTPicture_CreateScale = mlNumScales
      mlNumScales = (mlNumScales * 2) + 10
      'MUST copy the array and tell VB you mean it
      ReDim Preserve matScales(mlNumScales - 1)
    End If
    With matScales(IOTPicture_CreateScale)
      .bUsed = True
      .bLogScale = False
      .nChartZone = nChartZone
      ' The device rectangle is copied from the slot indexed by the zone itself, so that zone's
      ' scale must already be set up.
      .tDevScale = matScales(nChartZone).tDevScale 'default to full size
      .tUserScale.fOriginX = fX
      ' The origin sits at the top edge and the height is negative, so user Y increases upward.
      ' For example, fY = 10 and fHeight = 5 give origin 15 and height -5.
      .tUserScale.fOriginY = fY + fHeight
      .tUserScale.fWidth = fWidth
      .tUserScale.fHeight = -fHeight
    End With
  End Function

  ' Creates a new scale for the color zone that defines the passed
  ' nChartArea with the zone defined by the protoype scale.
  ' This can be used for:
  '   * Redefining the data scale for drawing operations to extend
  '     the prior close scale to the ISF or the outermargin, for
  '     example because of a bar that is partly off of the chart
  '   * Defining new scales on volumes to allow drawing in the volumes
  '     area in the left margin when using PRIMARY scale color
  '++++++++++++++******
  Private Function IOTPicture_SetChartAreaUserScaleFrom(ByVal nChartZone As ZenveLor.enuPCDChartZone, ByVal nFromScale As Integer) As Boolean Implements IOTPicture.SetChartAreaUserScaleFrom
    If Not ((nChartZone >= ZenveLor.enuPCDChartZone.enuChartZonePricePlot And nChartZone <= ZenveLor.enuPCDChartZone.enuChartZoneChevron) Or (nChartZone >= ZenveLor.enuPCDChartZone.enuChartZonePricePlot And nChartZone <= ZenveLor.enuPCDChartZone.enuChartZoneChevron) Or _
     nChartZone = ZenveLor.enuPCDChartZone.enuChartZonePricePlot Or nChartZone = ZenveLor.enuPCDChartZone.enuChartZonePricePlot Or nChartZone = ZenveLor.enuPCDChartZone.enuChartZonePricePlot Or nChartZone = ZenveLor.enuPCDChartZone.enuChartZonePricePlot) Then
      Err.Raise(-2147467263, "CChart.IOTPicture_SetChartAreaPrimaryScaleFrom", "Automation error: not implemented for this area: " & CStr(CInt(nChartZone)))
    End If
    Dim lScale As Integer
    Dim lNewScale As Integer
    For lScale = 67 To mlNumScales - 1
      If Not matScales(lScale).bUsed Then
        lNewScale = lScale
        Exit For
      End If
    Next lScale
    If lNewScale = 0 Then
      lNewScale = mlNumScales
    End If
    ' The source must be index 66 or above and inside the table. Otherwise the result is False and
    ' no scale changes.
    If nFromScale < 66 Or nFromScale >= mlNumScales Then
      IOTPicture_SetChartAreaUserScaleFrom = False
    Else
      'Even if this area isn't used in the chart, we can still use it for editing
      If matScales(nFromScale).nChartZone >= ZenveLor.enuPCDChartZone.enuChartZonePricePlot And matScales(nFromScale).nChartZone <= ZenveLor.enuPCDChartZone.enuChartZoneChevron Then
        matScales(CInt(nChartZone)).tUserScale = matScales(nFromScale).tUserScale
        matScales(CInt(nChartZone)).bUseThisScale = True
        matScales(nFromScale).bUseThisScale = True
        IOTPicture_SetChartAreaUserScaleFrom = True
      Else
        IOTPicture_SetChartAreaUserScaleFrom = False
      End If
    End If
  End Function

  Private Function IOTPicture_CreateUserDevScale(ByVal fDevX As Single, ByVal fDevY As Single, ByVal fDevWidth As Single, ByVal fDevHeight As Single, _
             ByVal fUserX As Single, ByVal fUserY As Single, ByVal fUserWidth As Single, ByVal fUserHeight As Single) As Integer Implements IOTPicture.CreateUserDevScale
    Err.Raise(-2147467263)
  End Function
  Private Function IOTPicture_CreateUserDevScaleEx(ByVal bLog As Boolean, ByVal fDevX As Single, ByVal fDevY As Single, ByVal fDevWidth As Single, ByVal fDevHeight As Single, _
             ByVal fUserX As Single, ByVal fUserY As Single, ByVal fUserWidth As Single, ByVal fUserHeight As Single) As Integer Implements IOTPicture.CreateUserDevScaleEx
    Err.Raise(-2147467263)
  End Function
  Private Sub IOTPicture_DestroyScale(ByVal lScale As Integer) Implements IOTPicture.DestroyScale
    ' Every scale loses bUseThisScale, but only slots from 67 up are returned to the pool that
    ' CreateScale searches.
    matScales(lScale).bUseThisScale = False   ' Invalidate the scale
    If lScale >= 67 Then
      matScales(lScale).bUsed = False
    End If
  End Sub
  Private Sub IOTPicture_Line(ByVal nFlags As Short, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single, ByVal lColor As Integer) Implements IOTPicture.Line
    If moPicture Is Nothing Then
      Exit Sub
    End If
    Line(False, nFlags, fX1, fY1, fX2, fY2, lColor, 0)
  End Sub
  Private Sub IOTPicture_LineIntoMargin(ByVal nFlags As Short, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single, ByVal lColor As Integer) Implements IOTPicture.LineIntoMargin
    If moPicture Is Nothing Then
      Exit Sub
    End If
    Line(True, nFlags, fX1, fY1, fX2, fY2, lColor, 0)
  End Sub
  '****************************************************************************
  ' ROUTINE:  Line
  ' PURPOSE:  version of line that draws the line using UserPoint,
  '           not pixel locations
  ' INPUTS:   x1, y1  [UserPoint]
  '             first point
  '           x2, y2  [UserPoint]
  '             second point
  '           lColor  [Integer]
  '             resource-ID of color to draw line in
  ' RETURNS:  VOID
  '****************************************************************************
  Private Sub Line(ByVal bAllowMargin As Boolean, ByVal nFlags As Short, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single, ByVal lColor As Integer, ByRef nNumLines As Integer)
    ' This is reset first so the early exit below reports zero lines. Callers that pass a literal,
    ' like the two wrappers above, get a temporary copy and never see the count.
    nNumLines = 0

    ' Conditions:
    If moPicture Is Nothing Then
      Exit Sub
    End If

    '~~~~~~~~~~~~~~~~~
    lColor = lColor Or mlEXITCOLOR

    ' Statements:
    Dim nChartArea As enuChartArea
    Dim p0 As tPoint, p1 As tPoint

    With moPicture
      ' With a draw scale set, user points go through ConvertCoordinates on that area. Otherwise
      ' the points pass through unchanged and the graph scale is used as the area.
      If mlDrawScale <> enuChartArea.enuChartAreaZMin Then
        nChartArea = mlDrawScale             'use what the PriceHand set
        ' find position of data in pixels from left of object
        ConvertCoordinates(nChartArea, True, fX1, fY1, p0.fX, p0.fY)       'v4.5
        ConvertCoordinates(nChartArea, True, fX2, fY2, p1.fX, p1.fY)       'v4.5
      Else
        nChartArea = mlGraphScale            'use what was given, and set it
        p0.fX = fX1                           'v4.5
        p0.fY = fY1                           'v4.5
        p1.fX = fX2                           'v4.5
        p1.fY = fY2                           'v4.5
      End If
      '//If it's a BOX, use the built in line function instead
      Select Case nFlags
        Case 22
          Call DrawBox(bAllowMargin, p0.fX, p0.fY, p1.fX, p1.fY, lColor, nChartArea, mnLineStyle, mnLineWidth)
        ' The picture's line style is set only for this call and then reset after it, so the style
        ' does not carry over to later draws.
        Case 38
          .LineStyle = mnLineStyle 'Sets encapsulated DRAWING property
          If bAllowMargin Then
            .LineIntoMargin(38, p0.fX, p0.fY, p1.fX, p1.fY, lColor)
          Else
            .Line(38, p0.fX, p0.fY, p1.fX, p1.fY, lColor)
          End If
          .LineStyle = enuLineStyle.enuLineStyleSolid   'Always reset back to solid line
        Case Else
          ' Wide lines report their own count through nNumLines. A single-width line counts only
          ' when DrawClipLine returns True.
          If mnLineWidth > 1 Then
            Call DrawLineWidth(bAllowMargin, p0.fX, p0.fY, p1.fX, p1.fY, lColor, nChartArea, mnLineStyle, nNumLines)
          ElseIf DrawClipLine(bAllowMargin, p0.fX, p0.fY, p1.fX, p1.fY, lColor, nChartArea, mnLineStyle) Then
            nNumLines = nNumLines + 1
          End If
      End Select
    End With
  End Sub
#End Region
End Class
