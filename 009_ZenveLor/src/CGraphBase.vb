' Option Strict Off lets the data provider, settings and picture members be passed as interface
' types and cast to concrete ones at run time. CGraphBase is the abstract base for chart graphs:
' it implements IOTGraph by forwarding each interface member to an abstract or overridable member
' of its own, casting interface-typed data providers and settings to COTDPBase and Byte() on the
' way. It holds the data provider and scale that derived graphs share, and the scale is fed into
' every coordinate conversion in DrawTrendLine. Where the base gives a default, input handlers
' return False, the picture is Nothing and Dirty is False. Error-handled members log through
' modOTError only when its filter accepts the exception.
Option Strict Off
Option Explicit On

Imports System
Imports System.Runtime.InteropServices

Public MustInherit Class CGraphBase
    Implements IOTGraph

#Region "COMMON"

    ''' <summary>
    ''' Data provider given through DataObject or the IOTGraph bridge, and read back by both;
    ''' derived graphs can reach it directly.
    ''' </summary>
    Protected moDP As COTDPBase
    ''' <summary>
    ''' Scale passed to each XDevToUser, XUserToDev, YDevToUser and YUserToDev call in
    ''' DrawTrendLine, so it must be set before a trendline is drawn.
    ''' </summary>
    Protected mlScale As Integer

    'This method will draw this chart graph within the rectangle specified on the picture object of the manager...
    Public MustOverride Sub Draw(fOri_X As Single, fOri_Y As Single, fWidth As Single, fHeight As Single, nStartRec As Integer, nEndRec As Integer) Implements IOTGraph.Draw
    ''' <summary>
    ''' Takes the concrete COTDPBase; the private IOTGraph.Initialize further down casts its IOTDP
    ''' argument and calls this.
    ''' </summary>
    Public MustOverride Sub Initialize(oPicture As IOTPicture, oGraphManager As IOTGraphManager, oDP As COTDPBase)
    Public MustOverride ReadOnly Property IsEmpty As Boolean Implements IOTGraph.IsEmpty

    'Default is to return false...user only wants grab if this function returns true...
    Public Overridable Function DblClick(fX As Single, fY As Single, fOri_X As Single, fOri_Y As Single, fWidth As Single, fHeight As Single) As Boolean Implements IOTGraph.DblClick
        Dim sNativeInfo As String = String.Empty
        Try
            ' The Catch runs only when FilterNativeException returns True for this exception;
            ' otherwise it propagates to the caller. When caught, the function keeps its default
            ' result of False.
            DblClick = False
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ' Err.Number and Err.Description are logged next to the managed stack trace, and
            ' sNativeInfo is appended after a native-info header.
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public MustOverride Function MouseDown(nButton As enuMouseButtons, nShift As enuKeyMasks, fX As Single, fY As Single, fOri_X As Single, fOri_Y As Single, fWidth As Single, fHeight As Single) As Boolean Implements IOTGraph.MouseDown

    Public MustOverride Function MouseUp(nButton As enuMouseButtons, nShift As enuKeyMasks, fX As Single, fY As Single, fOri_X As Single, fOri_Y As Single, fWidth As Single, fHeight As Single) As Boolean Implements IOTGraph.MouseUp

    Public MustOverride ReadOnly Property Name As String Implements IOTGraph.Name
    Public MustOverride Function GetProperties(nPropId As Short) As Object Implements IOTGraph.GetProperties
    Public MustOverride Sub SetProperties(nPropId As Short, oValue As Object) Implements IOTGraph.SetProperties
    Public MustOverride Property Selected As Boolean Implements IOTGraph.Selected
    Public MustOverride Function GetSettings() As Byte()
    Public MustOverride Sub SetSettings(oValue As Byte())
    Public MustOverride Function GetTag() As Object Implements IOTGraph.GetTag
    Public MustOverride Sub SetTag(oValue As Object) Implements IOTGraph.SetTag
    Public MustOverride ReadOnly Property Type As enuGraphType Implements IOTGraph.Type
#End Region
#Region "NONCOMMON"

    ''' <summary>
    ''' Stores and returns the data provider unchanged; the IOTGraph.DataObject bridge casts through
    ''' this property in both directions.
    ''' </summary>
    Public Property DataObject As COTDPBase
        Set(Value As COTDPBase)

            moDP = Value

        End Set
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                DataObject = moDP
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' No settings dialog in the base; with an empty Try the result stays at False unless a derived
    ''' graph overrides it.
    ''' </summary>
    Public Overridable Function DoSettings(oParent As Object) As Boolean Implements IOTGraph.DoSettings
        Dim sNativeInfo As String = String.Empty
        Try
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns False by default, as the Try is empty; derived graphs override it to delete at the
    ''' given point.
    ''' </summary>
    Public Overridable Function Delete(fX As Single, fY As Single, fOri_X As Single, fOri_Y As Single, fWidth As Single, fHeight As Single) As Boolean Implements IOTGraph.Delete
        Dim sNativeInfo As String = String.Empty
        Try
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Plain store for mlScale, which DrawTrendLine hands to the picture's coordinate conversions.
    ''' </summary>
    Public Overridable Property GraphScale As Integer Implements IOTGraph.GraphScale
        Set(Value As Integer)

            mlScale = Value

        End Set
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                GraphScale = mlScale
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Not Overridable, so a move request through IOTGraph does no work in any graph derived from
    ''' this class.
    ''' </summary>
    Public Sub Move(fX As Single, fY As Single, fWidth As Single, fHeight As Single) Implements IOTGraph.Move
        Dim sNativeInfo As String = String.Empty
        Try
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Bridges the interface call to the abstract Initialize; CType raises InvalidCastException if
    ''' oDP is not a COTDPBase.
    ''' </summary>
    Private Sub Initialize(oPicture As IOTPicture, oGraphManager As IOTGraphManager, oDP As IOTDP) Implements IOTGraph.Initialize

        Initialize(oPicture, oGraphManager, CType(oDP, COTDPBase))

    End Sub

    ''' <summary>
    ''' The Get returns the COTDPBase through its interface type; the Set casts an IOTDP down before
    ''' storing it.
    ''' </summary>
    Private Property IOTGraph_DataObject As IOTDP Implements IOTGraph.DataObject
        Get
            Return DataObject
        End Get
        Set(Value As IOTDP)
            DataObject = CType(Value, COTDPBase)
        End Set
    End Property

    ''' <summary>
    ''' Returns the derived graph's Byte() settings as Object to match the interface signature.
    ''' </summary>
    Private Function IOTGraph_GetSettings() As Object Implements IOTGraph.GetSettings
        Return GetSettings()
    End Function

    ''' <summary>
    ''' The interface hands settings over as Object, so a value that is not a Byte() fails at this
    ''' cast before reaching the derived SetSettings.
    ''' </summary>
    Private Sub IOTGraph_SetSettings(oValue As Object) Implements IOTGraph.SetSettings
        SetSettings(CType(oValue, Byte()))
    End Sub

    ''' <summary>
    ''' Returns False by default; the Date range and the four edge coordinates go unused here and
    ''' only matter to overrides.
    ''' </summary>
    Public Overridable Function IsOutdated(oDP As COTDPBase, dMinX As Date, dMaxX As Date, fXLeft As Single, fYBottom As Single, fXRight As Single, fYTop As Single) As Boolean
        'Base class does nothing...concrete class should implement only if it needs to...
        Dim sNativeInfo As String = String.Empty
        Try
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Private Function IsOutdated(oDP As IOTDP, dMinX As Date, dMaxX As Date, fX1 As Single, fY1 As Single, fX2 As Single, fY2 As Single) As Boolean Implements IOTGraph.IsOutdated
        ' The cast argument selects the public COTDPBase overload; the interface's fX1, fY1, fX2,
        ' fY2 land in fXLeft, fYBottom, fXRight, fYTop in that order.
        IsOutdated = IsOutdated(CType(oDP, COTDPBase), dMinX, dMaxX, fX1, fY1, fX2, fY2)
    End Function

    Public Overridable Function KeyDown(nKeyCode As Short, nShift As enuKeyMasks) As Boolean Implements IOTGraph.KeyDown
        Dim sNativeInfo As String = String.Empty
        Try
            KeyDown = False
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns False so that, by default, mouse movement is left unhandled by the graph.
    ''' </summary>
    Public Overridable Function MouseMove(nButton As enuMouseButtons, nShift As enuKeyMasks, fX As Single, fY As Single, fOri_X As Single, fOri_Y As Single, fWidth As Single, fHeight As Single) As Boolean Implements IOTGraph.MouseMove
        Dim sNativeInfo As String = String.Empty
        Try
            MouseMove = False
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Overridable Function MouseScroll(bScrollUp As Boolean, nKey As Short, fX As Single, fY As Single, fOri_X As Single, fOri_Y As Single) As Boolean Implements IOTGraph.MouseScroll
        Dim sNativeInfo As String = String.Empty
        Try
            MouseScroll = False
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Overridable Sub Refresh() Implements IOTGraph.Refresh
        Dim sNativeInfo As String = String.Empty
        Try
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing unless a derived graph overrides it to expose its picture.
    ''' </summary>
    Public Overridable ReadOnly Property PictureObject As IOTPicture Implements IOTGraph.PictureObject
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                PictureObject = Nothing
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overridable Sub Terminate() Implements IOTGraph.Terminate
        Dim sNativeInfo As String = String.Empty
        Try
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Not Overridable, so through this property every derived graph reports False.
    ''' </summary>
    Public ReadOnly Property Dirty As Boolean Implements IOTGraph.Dirty
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Dirty = False
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' mfX1, mfY1, mfX2, mfY2 are the two anchor points in user coordinates, and fOri_X, fOri_Y,
    ''' fWidth, fHeight are the drawing rectangle in device coordinates. The type decides how far
    ''' the line reaches: Segment stays between the anchors, Line crosses the whole rectangle, and
    ''' Fulcrum, Ray and Support start at point 1 and run to the rectangle edge in the direction of
    ''' point 2.
    ''' </summary>
    Protected Sub DrawTrendLine(nGraphType As enuGraphType, oPCD As IOTPicture, fOri_X As Single, fOri_Y As Single, fWidth As Single, fHeight As Single, mfX1 As Single, mfY1 As Single, mfX2 As Single, mfY2 As Single, nStyle As enuLineStyle, nColor As Integer)
        'Draw a trendline in the picture box to the specified style and color...
        Dim lX1 As Single
        Dim lX2 As Single
        Dim lOx1 As Single
        Dim lOx2 As Single
        Dim lUx1 As Single
        Dim lUx2 As Single
        Dim lY1 As Single
        Dim lY2 As Single
        Dim lOy1 As Single
        Dim lOy2 As Single
        Dim lUy1 As Single
        Dim lUy2 As Single
        Dim nOldStyle As enuLineStyle

        ' A near-flat line is handled here without slope arithmetic, because the interpolation in
        ' the other branch divides by the y difference.
        If System.Math.Abs(mfY2 - mfY1) < 0.0001 Then
            ' lX2 is set to the rectangle edge lying in the direction of point 2, so a line
            ' pointing left reaches the left edge rather than the right.
            If mfX2 > mfX1 Then
                lX1 = oPCD.XDevToUser(fOri_X, mlScale)
                lX2 = oPCD.XDevToUser(fOri_X + fWidth, mlScale)
            Else
                lX1 = oPCD.XDevToUser(fOri_X + fWidth, mlScale)
                lX2 = oPCD.XDevToUser(fOri_X, mlScale)
            End If

            ' Only the x ends change by type; y stays at the anchors' values, as the line is flat.
            Select Case nGraphType
                Case enuGraphType.enuGraphTypeSegment
                    lUx1 = mfX1
                    lUx2 = mfX2
                Case enuGraphType.enuGraphTypeFulcrum
                    lUx1 = mfX1
                    lUx2 = lX2
                Case enuGraphType.enuGraphTypeLine
                    lUx1 = lX1
                    lUx2 = lX2
                Case enuGraphType.enuGraphTypeRay
                    lUx1 = mfX1
                    lUx2 = lX2
                Case enuGraphType.enuGraphTypeSupport
                    lUx1 = mfX1
                    lUx2 = lX2
            End Select

            lUy1 = mfY1
            lUy2 = mfY2
        Else
            ' Anchors move to device space so they can be compared with the device-space rectangle
            ' edges.
            lX1 = oPCD.XUserToDev(mfX1, mlScale)
            lX2 = oPCD.XUserToDev(mfX2, mlScale)
            lY1 = oPCD.YUserToDev(mfY1, mlScale)
            lY2 = oPCD.YUserToDev(mfY2, mlScale)
            ' lOy1 becomes the horizontal edge behind point 1 and lOy2 the edge beyond point 2;
            ' when user y rises from point 1 to point 2, point 1's side is fOri_Y + fHeight.
            If mfY2 > mfY1 Then
                lOy1 = fOri_Y + fHeight
                lOy2 = fOri_Y
            Else
                lOy1 = fOri_Y
                lOy2 = fOri_Y + fHeight
            End If
            ' Solves the anchors' line for x at each edge: x = x1 + (y - y1) * (x2 - x1) / (y2 -
            ' y1). With device anchors (10,100) and (30,60) and edges at 200 and 0, lOx1 = 10 +
            ' 100 * 20 / -40 = -40 and lOx2 = 10 + (-100) * 20 / -40 = 60.
            lOx1 = lX1 + (lOy1 - lY1) * (lX2 - lX1) / (lY2 - lY1)
            lOx2 = lX1 + (lOy2 - lY1) * (lX2 - lX1) / (lY2 - lY1)

            ' Replaces edge points with anchors where the type stops there: both ends for Segment,
            ' the start for Fulcrum, Ray and Support. Line keeps both edge intersections.
            Select Case nGraphType
                Case enuGraphType.enuGraphTypeSegment
                    lOx1 = lX1
                    lOy1 = lY1
                    lOx2 = lX2
                    lOy2 = lY2
                Case enuGraphType.enuGraphTypeFulcrum
                    lOx1 = lX1
                    lOy1 = lY1
                Case enuGraphType.enuGraphTypeLine
                Case enuGraphType.enuGraphTypeRay
                    lOx1 = lX1
                    lOy1 = lY1
                Case enuGraphType.enuGraphTypeSupport
                    lOx1 = lX1
                    lOy1 = lY1
            End Select

            ' Back to user coordinates, because Line is called with user values like the anchors.
            lUx1 = oPCD.XDevToUser(lOx1, mlScale)
            lUx2 = oPCD.XDevToUser(lOx2, mlScale)
            lUy1 = oPCD.YDevToUser(lOy1, mlScale)
            lUy2 = oPCD.YDevToUser(lOy2, mlScale)
        End If

        ' The picture's line style is saved and restored so that later drawing on the same picture
        ' keeps its own style.
        nOldStyle = oPCD.LineStyle
        oPCD.LineStyle = nStyle
        oPCD.Line(enuLineFlags.Line, lUx1, lUy1, lUx2, lUy2, nColor)
        oPCD.LineStyle = nOldStyle

    End Sub
#End Region

End Class
