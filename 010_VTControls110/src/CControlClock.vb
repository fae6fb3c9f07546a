' Draws a half-circle gauge with a side bar scale into a buffer on a picture surface, and turns
' mouse input over it into click events, drag starts, tooltips and alert toggling. Property
' setters store values and mark the control dirty. Draw passes to DrawClockControl, which rebuilds
' the buffer only when mbDirty is set or the origin moved, and repaints the buffer on every call.
' CalcCaption decides the gauge height left above the caption, and CalculateHalfCircle caches arc
' points for that height. DrawClockControl saves the height in mfCapHeight so that AlarmButtonXPos
' and MouseUp hit-test against the layout last drawn. Initialize must run before drawing and
' Terminate releases its buffer.
Imports ZenveLor
Imports VelnoMex
''' <summary>
''' Registers the class for COM with class, interface and event GUIDs; COM clients bind to these
''' identities.
''' </summary>
<ComClass("B3785157-2A03-4780-A3F8-9411B3D94CE3", "9667B105-0728-43EC-A6EC-A4F905E42154", "BC69CA09-E314-4672-B8B1-4B965ED9F962")> _
Public Class CControlClock
    Inherits CControlBase

    Public Sub New()
        MyBase.New(IVTControls.enuControlTypes.enuControlsClock, IVTControls.enuTextureID.enuTextureVolume)
    End Sub

#Region "API-Deklarationen"

    ' Keine

#End Region

#Region "Konstanten"

    ' Keine

#End Region

#Region "Variablen"

    ''' <summary>
    ''' Click comes from the alert toggle button, Silence from the OK button, and ClickControl from
    ''' every handled release over the control.
    ''' </summary>
    Public Event Click()
    Public Event Silence()
    Public Event ClickControl(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal sName As String, ByVal bAlertActive As Boolean, ByVal bAlertsEnabled As Boolean, ByVal bAlertsVisible As Boolean)

    Private mlColorUp As Integer
    Private mlColorDown As Integer
    ''' <summary>
    ''' Arc points relative to the control's top-left corner, indexed from 0 at the bottom of the
    ''' half circle to mnSlices at the top; CalculateHalfCircle rebuilds them.
    ''' </summary>
    Private mafCircleX() As Single
    Private mafCircleY() As Single
    Private mnSlices As Integer
    Private mfTrend As Single
    Private mfLeadingIndicator As Single
    Private mfLeadingIndicatorPositive As Single
    Private mfLeadingIndicatorNegative As Single
    ''' <summary>
    ''' Slice indexes in 0..mnSlices derived from mfTrend and mfLeadingIndicator; the wedges between
    ''' them are filled, and the trend index places the needle.
    ''' </summary>
    Private mnTrendSliceIndex As Integer
    Private mnLeadIndSliceIndex As Integer
    Private mbAlertsEnabled As Boolean
    Private mbAlertsVisible As Boolean
    Private mbAlertActive As Boolean
    ''' <summary>
    ''' Gauge height from the last full redraw, read by AlarmButtonXPos and the silence hit test so
    ''' that clicks match what is on screen.
    ''' </summary>
    Private mfCapHeight As Single
    ''' <summary>
    ''' MouseDown clears this flag; while it is True, MouseUp does not report the click to the
    ''' client.
    ''' </summary>
    Private mbDropped As Boolean

#End Region

#Region "Eigenschaften"

    ''' <summary>
    ''' Returns this same instance typed as IVTControls; the handler only logs, so a failure returns
    ''' Nothing.
    ''' </summary>
    Public ReadOnly Property VTControls() As IVTControls
        Get
            'Einstellungen auslesen
            On Error GoTo Error_Handler

            VTControls = Me 'Property as Read Only

            Exit Property
Error_Handler:
            modOTError.LogError(Err.GetException(), Err.Number, Err.Description, vbNullString, False)
        End Get
    End Property

    Public ReadOnly Property OTGraph() As ZenveLor.IOTGraph
        Get
            'Einstellungen auslesen
            On Error GoTo Error_Handler

            OTGraph = Me 'Property as Read Only

            Exit Property
Error_Handler:
            modOTError.LogError(Err.GetException(), Err.Number, Err.Description, vbNullString, False)
        End Get
    End Property

    Public Property AlertsEnabled() As Boolean
        Get
            'Einstellungen auslesen
            On Error GoTo Error_Handler

            AlertsEnabled = mbAlertsEnabled

            Exit Property
Error_Handler:
            modOTError.LogError(Err.GetException(), Err.Number, Err.Description, vbNullString, False)
        End Get
        Set(ByVal bAlertsEnabled As Boolean)
            mbAlertsEnabled = bAlertsEnabled
            ' Disabling alerts also clears an active alert; enabling leaves mbAlertActive as it
            ' was.
            If bAlertsEnabled = False Then mbAlertActive = bAlertsEnabled
            mbBlinking = bAlertsEnabled
            mbDirty = True
        End Set
    End Property

    Public Property Dropped() As Boolean
        Get
            'Einstellungen auslesen
            On Error GoTo Error_Handler

            Dropped = mbDropped

            Exit Property
Error_Handler:
            modOTError.LogError(Err.GetException(), Err.Number, Err.Description, vbNullString, False)
        End Get
        Set(ByVal bDropped As Boolean)
            ' No redraw is requested; the flag only changes how MouseUp reports a click.
            mbDropped = bDropped
        End Set
    End Property

    Public Property AlertsVisible() As Boolean
        Get
            'Einstellungen auslesen
            On Error GoTo Error_Handler

            AlertsVisible = mbAlertsVisible

            Exit Property
Error_Handler:
            modOTError.LogError(Err.GetException(), Err.Number, Err.Description, vbNullString, False)
        End Get
        Set(ByVal bAlertsVisible As Boolean)
            mbAlertsVisible = bAlertsVisible
            mbDirty = True
        End Set
    End Property

    Public Property AlertActive() As Boolean
        Get
            'Einstellungen auslesen
            On Error GoTo Error_Handler

            AlertActive = mbAlertActive

            Exit Property
Error_Handler:
            modOTError.LogError(Err.GetException(), Err.Number, Err.Description, vbNullString, False)
        End Get
        Set(ByVal Value As Boolean)
            mbAlertActive = Value
            ' Blinking follows the alert, and DrawClockControl draws the OK button only while this
            ' is True.
            mbBlinking = Value
            mbDirty = True
        End Set
    End Property

    Public Property TrendIndicator() As Single
        Get
            'Einstellungen auslesen
            On Error GoTo Error_Handler

            TrendIndicator = mfTrend

            Exit Property
Error_Handler:
            modOTError.LogError(Err.GetException(), Err.Number, Err.Description, vbNullString, False)

        End Get
        Set(ByVal Value As Single)
            mfTrend = Value
            ' Maps -1..1 onto slices 0..mnSlices, with 0 at the middle. With 10 slices, 0.3 gives
            ' 5 + 1.5 = 6.5, which the Integer conversion rounds to even, giving 6; -2 gives -5,
            ' which is clamped to 0.
            Dim nSlice As Integer = (mnSlices / 2) + (mfTrend * (mnSlices / 2))
            If nSlice < 0 Then nSlice = 0
            If nSlice > mnSlices Then nSlice = mnSlices
            ' Redraws only when the slice changes, so movement inside one slice costs no redraw.
            If mnTrendSliceIndex <> nSlice Then
                mbDirty = True
                mnTrendSliceIndex = nSlice
            End If
        End Set
    End Property

    Public Property LeadingIndicator() As Single
        Get
            'Einstellungen auslesen
            On Error GoTo Error_Handler

            LeadingIndicator = mfLeadingIndicator

            Exit Property
Error_Handler:
            modOTError.LogError(Err.GetException(), Err.Number, Err.Description, vbNullString, False)
        End Get
        Set(ByVal Value As Single)
            mfLeadingIndicator = Value
            ' Same mapping as TrendIndicator; with 10 slices, -0.5 gives 5 - 2.5 = 2.5, which
            ' rounds to 2.
            Dim nSlice As Integer = (mnSlices / 2) + (mfLeadingIndicator * (mnSlices / 2))
            If nSlice < 0 Then nSlice = 0
            If nSlice > mnSlices Then nSlice = mnSlices
            If mnLeadIndSliceIndex <> nSlice Then
                mbDirty = True
                mnLeadIndSliceIndex = nSlice
            End If
        End Set
    End Property

    Public Property LeadingIndicatorPositive() As Single
        Get
            'Einstellungen auslesen
            On Error GoTo Error_Handler

            LeadingIndicatorPositive = mfLeadingIndicatorPositive

            Exit Property
Error_Handler:
            modOTError.LogError(Err.GetException(), Err.Number, Err.Description, vbNullString, False)
        End Get
        Set(ByVal Value As Single)
            ' A new value requests a redraw.
            mfLeadingIndicatorPositive = Value
            mbDirty = True
        End Set
    End Property

    Public Property LeadingIndicatorNegative() As Single
        Get
            'Einstellungen auslesen
            On Error GoTo Error_Handler

            LeadingIndicatorNegative = mfLeadingIndicatorNegative

            Exit Property
Error_Handler:
            modOTError.LogError(Err.GetException(), Err.Number, Err.Description, vbNullString, False)
        End Get
        Set(ByVal Value As Single)
            ' As with LeadingIndicatorPositive, a redraw is requested.
            mfLeadingIndicatorNegative = Value
            mbDirty = True
        End Set
    End Property

    Public Property ColorUp() As Integer
        Get
            'Einstellungen auslesen
            On Error GoTo Error_Handler

            ColorUp = mlColorUp

            Exit Property
Error_Handler:
            modOTError.LogError(Err.GetException(), Err.Number, Err.Description, vbNullString, False)
        End Get
        Set(ByVal Value As Integer)
            ' Unlike the leading-indicator setters, the colour setters mark the control dirty only
            ' when the value actually changes.
            If mlColorUp.Equals(Value) = False Then
                mlColorUp = Value

                SetDirty(NameOf(ColorUp))
            End If
        End Set
    End Property

    Public Property ColorDown() As Integer
        Get
            'Einstellungen auslesen
            On Error GoTo Error_Handler

            ColorDown = mlColorDown

            Exit Property
Error_Handler:
            modOTError.LogError(Err.GetException(), Err.Number, Err.Description, vbNullString, False)
        End Get
        Set(ByVal Value As Integer)
            If mlColorDown.Equals(Value) = False Then
                mlColorDown = Value

                SetDirty(NameOf(ColorDown))
            End If
        End Set
    End Property

#End Region

#Region "Methoden"

    ''' <summary>
    ''' Fills mafCircleX/Y with mnSlices + 1 points on the right half of a circle. Its diameter is
    ''' the gauge height from CalcCaption, and its centre sits half that height left of the right
    ''' edge, at half height. The Static locals hold one cached set of inputs per instance.
    ''' </summary>
    Private Sub CalculateHalfCircle()
        Static mfWidthOld As Single
        Static mfHeightOld As Single
        Static fPercentOld As Single
        Static nSlicesOld As Integer
        Dim fPercent As Single
        Dim fPercentPos As Single
        Dim sCaption As String

        sCaption = ""

        ' Only the height is used here; the shortened caption is thrown away.
        CalcCaption(fPercent, sCaption)

        ' Points are rebuilt only when width, height, caption height or mnSlices changed since
        ' the last call.
        If mfWidth = mfWidthOld And mfHeight = mfHeightOld And fPercent = fPercentOld And mnSlices = nSlicesOld Then Exit Sub
        mfWidthOld = mfWidth
        mfHeightOld = mfHeight
        fPercentOld = fPercent
        nSlicesOld = mnSlices

        ' ReDim to mnSlices gives mnSlices + 1 entries, the two ends of every slice.
        ReDim mafCircleX(mnSlices)
        ReDim mafCircleY(mnSlices)

        For i As Integer = 0 To mnSlices
            ' fPercentPos runs from -1 at i = 0 to 1 at i = mnSlices. With height 80 and 10
            ' slices, i = 0 gives the bottom point (mfWidth - 40, 80), i = 5 the rightmost point
            ' (mfWidth, 40), and i = 10 the top point (mfWidth - 40, 0).
            fPercentPos = (i - (mnSlices / 2)) / (mnSlices / 2)
            mafCircleX(i) = mfWidth - (fPercent / 2) + (Math.Cos(fPercentPos * Math.PI / 2) * fPercent / 2)
            mafCircleY(i) = (fPercent / 2) - (Math.Sin(fPercentPos * Math.PI / 2) * fPercent / 2)
        Next i

    End Sub

    ''' <summary>
    ''' Left edge of the alert buttons, from the caption height of the last full redraw: centres the
    ''' 17 px button in the space left of the scale strip. mfWidth 120 and a caption height of 100
    ''' leave 56 px, so (56 - 17) / 2 + 1 = 20.5, stored as 20.
    ''' </summary>
    Private Function AlarmButtonXPos() As Integer
        Dim nPos As Integer = mfWidth - (mfCapHeight / 2) - 14
        Return ((nPos - 17) / 2) + 1
    End Function

    ''' <summary>
    ''' Rebuilds the whole buffer only when mbDirty is set, then always draws it, so clean frames
    ''' reuse the last image.
    ''' </summary>
    Private Sub DrawClockControl(ByVal fX As Single, ByVal fY As Single)
        Dim fPercent As Single
        Dim bTemp As Boolean
        Dim nAlarmButtonXPos As Integer
        Dim sCaption As String

        If mbDirty = True Then
            ' The buffer is drawn in absolute coordinates, so the control's own offset is added to
            ' the parent origin here.
            fX = fX + mfX
            fY = fY + mfY

            Call CalculateHalfCircle()

            sCaption = ""

            CalcCaption(fPercent, sCaption)
            ' Saved for AlarmButtonXPos and the MouseUp hit tests.
            mfCapHeight = fPercent


            ' Clearing first makes the drawing below replace the previous image instead of adding
            ' to it.
            moPicture.EnableBuffer(MlBuffer, True, 0)
            moPicture.ClearBuffer(MlBuffer)

            ' Rechteck zeichnen
            moPicture.Line(enuLineFlags.BF, fX, fY, fX + mfWidth - (fPercent / 2), fY + fPercent, mlBackColor)
            ' The filled and outlined rectangle runs from the left edge to the circle centre; the
            ' half circle bulges right of it up to mfWidth.
            moPicture.Line(enuLineFlags.B, fX, fY, fX + mfWidth - (fPercent / 2), fY + fPercent, &HFF000000)

            With moPicture
                'Ganzes Kreissegment zeichnen
                For i As Integer = 0 To (mnSlices - 1)
                    ' 1. Dreieck im Uhrzeigersinn von aussen nach innen

                    bTemp = (i >= mnLeadIndSliceIndex And i < mnTrendSliceIndex) Or (i >= mnTrendSliceIndex And i < mnLeadIndSliceIndex)


                    ' Each slice is a triangle from the centre to two neighbouring arc points.
                    ' bTemp is True between the leading-indicator and trend indexes in either
                    ' order, so with indexes 3 and 7, slices 3 to 6 take mlForeColor and the rest
                    ' are white.
                    .Triangle(fX + mfWidth - (fPercent / 2), fY + fPercent / 2, fX + mafCircleX(i), fY + mafCircleY(i), fX + mafCircleX(i + 1), fY + mafCircleY(i + 1), 0, TIIf(bTemp, mlForeColor, CInt(&HFFFFFFFF)))


                    .Line(enuLineFlags.Line, fX + mafCircleX(i), fY + mafCircleY(i), fX + mafCircleX(i + 1), fY + mafCircleY(i + 1), &HFF000000)
                Next i

                'rot
                For i As Integer = (mnLeadIndSliceIndex - 1) To mnLeadIndSliceIndex
                    ' Paints red the slices on either side of the leading-indicator index and
                    ' skips any outside 0..mnSlices - 1. Index 0 therefore paints only slice 0,
                    ' and index mnSlices paints only the last slice.
                    If i >= 0 And i <= mnSlices - 1 Then
                        .Triangle(fX + mfWidth - (fPercent / 2), fY + fPercent / 2, fX + mafCircleX(i), fY + mafCircleY(i), fX + mafCircleX(i + 1), fY + mafCircleY(i + 1), 0, &HFFFF0000)
                    End If

                Next
                ' Needle from the centre to the trend arc point; mnTrendSliceIndex may equal
                ' mnSlices, which is still inside the arrays.
                .Line(enuLineFlags.Line, fX + mfWidth - (fPercent / 2), fY + fPercent / 2, fX + mafCircleX(mnTrendSliceIndex), fY + mafCircleY(mnTrendSliceIndex), &HFF000000)

                ' Strich für prozentuale Leading indicator, max 5%
                .Line(enuLineFlags.Line, fX + mfWidth - (fPercent / 2) - 14, fY, fX + mfWidth - (fPercent / 2) - 14, fY + fPercent, &HFF000000)
                ' Eleven ticks sit at j/6 of the half height above or below the midline, all
                ' ending at the circle centre. Even j get 4 px ticks and odd j, negative ones
                ' included, get 2 px ticks. With a half height of 40, j = 3 sits 20 px above the
                ' midline.
                For j As Integer = -5 To 5
                    .Line(enuLineFlags.Line, fX + mfWidth - (fPercent / 2) - (14 - TIIf(j Mod 2 = 0, 10, 12)), fY + (1 - (j / 6)) * fPercent / 2, fX + mfWidth - (fPercent / 2), fY + (1 - (j / 6)) * fPercent / 2, &HFF404040)
                Next

                ' Leading Indicator, negativ und positiv
                .Line(enuLineFlags.Line, fX + mfWidth - (fPercent / 2) - 14, fY + fPercent / 2, fX + mfWidth - (fPercent / 2), fY + fPercent / 2, &HFF000000)
                ' Both bars fill the 14 px strip starting from the midline. Positive values rise
                ' toward the top, while LeadingIndicatorNegative needs a negative value to draw
                ' below the midline: -0.5 with a half height of 40 reaches 60 px from the top. The
                ' negative bar is drawn last and covers the positive one where they overlap.
                .Line(enuLineFlags.BF, fX + mfWidth - (fPercent / 2) - 14, fY + fPercent / 2, fX + mfWidth - (fPercent / 2), fY + ((1 - mfLeadingIndicatorPositive) * fPercent / 2), mlColorUp)
                .Line(enuLineFlags.BF, fX + mfWidth - (fPercent / 2) - 14, fY + fPercent / 2, fX + mfWidth - (fPercent / 2), fY + ((1 - mfLeadingIndicatorNegative) * fPercent / 2), mlColorDown)

            End With

            If mbAlertsVisible = True Then
                nAlarmButtonXPos = AlarmButtonXPos()
                ' The frame appears only while hovering. It is drawn pressed while alerts are
                ' disabled, and the volume icon shows muted at the same time.
                If mbMouseOver = True Then Call DrawSimpleButton(Not mbAlertsEnabled, fX + nAlarmButtonXPos - 1, fY + 3, 19, 19, &HFFA0A0A0)
                Call DrawVolume(Not mbAlertsEnabled, fX + nAlarmButtonXPos, fY + 4)

                If mbAlertActive = True Then
                    ' The OK button sits just above the caption band. On hover its frame blinks
                    ' yellow with mbBlink; without hover the text itself blinks yellow.
                    If mbMouseOver = True Then Call DrawSimpleButton(False, fX + nAlarmButtonXPos - 2, fY + fPercent - 16, 19, 14, TIIf(mbBlink = True, &HFFFFFF00, &HFFA0A0A0))
                    moPicture.Text(TL("OK"), fX + nAlarmButtonXPos - 1, fY + fPercent - 15, 18, 14, IIf((mbBlink = True) = True And (mbMouseOver = False), &HFFFFFF00, &HFF000000), moFont, enuTextFormat.enuTextFormatHCenter + enuTextFormat.enuTextFormatVCenter)
                End If
            End If

            If Len(msCaption) > 0 Then
                ' Uses the caption already shortened to fit mfWidth, drawn in the 14 px band below
                ' the gauge.
                moPicture.Text(TL(sCaption), fX, fY + fPercent, mfWidth, 14, &HFF000000, moFont, enuTextFormat.enuTextFormatHCenter + enuTextFormat.enuTextFormatVCenter)
            End If


            ' Cleared only after a full rebuild; the next property change or hover change sets it
            ' again.
            mbDirty = False
        End If

        moPicture.DrawBuffer(MlBuffer)

    End Sub

    ''' <summary>
    ''' Fills the button, then draws a bevel: pressed has dark top and left edges with light bottom
    ''' and right edges, and raised is the reverse.
    ''' </summary>
    Private Sub DrawSimpleButton(ByVal bDown As Boolean, ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal lBackgroundColor As Integer)
        moPicture.Line(enuLineFlags.BF, fX, fY, fX + fWidth, fY + fHeight, lBackgroundColor)
        If bDown = True Then
            moPicture.Line(enuLineFlags.Line, fX, fY, fX + fWidth, fY, &HFF000000)
            moPicture.Line(enuLineFlags.Line, fX, fY, fX, fY + fHeight, &HFF000000)

            moPicture.Line(enuLineFlags.Line, fX + fWidth, fY, fX + fWidth, fY + fHeight, &HFFC0C0C0)
            moPicture.Line(enuLineFlags.Line, fX, fY + fHeight, fX + fWidth, fY + fHeight, &HFFC0C0C0)
        Else
            moPicture.Line(enuLineFlags.Line, fX, fY, fX + fWidth, fY, &HFFC0C0C0)
            moPicture.Line(enuLineFlags.Line, fX, fY, fX, fY + fHeight, &HFFC0C0C0)

            moPicture.Line(enuLineFlags.Line, fX + fWidth, fY, fX + fWidth, fY + fHeight, &HFF000000)
            moPicture.Line(enuLineFlags.Line, fX, fY + fHeight, fX + fWidth, fY + fHeight, &HFF000000)
        End If
    End Sub

    ''' <summary>
    ''' Draws the icon from gaoTexture entry 18. When muted, it shifts the texture source by that
    ''' entry's checked offsets divided by nBitmapSize, turning pixels into texture coordinates: an
    ''' offset of 32 in a bitmap of 256 becomes 0.125.
    ''' </summary>
    Private Sub DrawVolume(ByVal bMuted As Boolean, ByVal fX As Single, ByVal fY As Single)
        Dim fOffsetX As Single
        Dim fOffsetY As Single
        Dim oTexturedSquare As CTexturedSquare

        oTexturedSquare = gaoTexture(18)

        If bMuted = True Then
            fOffsetX = 1 * oTexturedSquare.nOffsetX_Checked / oTexturedSquare.nBitmapSize
            fOffsetY = 1 * oTexturedSquare.nOffsetY_Checked / oTexturedSquare.nBitmapSize
        End If

        moPicture.Texture(mlTexture, -1, oTexturedSquare.fTU1, oTexturedSquare.fTV1, oTexturedSquare.fTU2, oTexturedSquare.fTV2, fOffsetX, fOffsetY, fX, fY, oTexturedSquare.nWidth, oTexturedSquare.nHeight)

        oTexturedSquare = Nothing
    End Sub

    ''' <summary>
    ''' Returns through fHeight the gauge height left after the caption band, and through sCaption
    ''' the caption cut from the right until it fits mfWidth. With mfHeight 100 and text height 17,
    ''' fHeight is 86, so the gauge overlaps the 14 px band by 3 px. With no picture or no caption,
    ''' the full height is used and the caption is returned unchanged.
    ''' </summary>
    Private Sub CalcCaption(ByRef fHeight As Single, ByRef sCaption As String)

        If Not moPicture Is Nothing And Len(msCaption) > 0 Then
            sCaption = msCaption

            ' And does not short-circuit, so TextWidthEx is also called once the caption is empty.
            Do While Len(sCaption) > 0 And moPicture.TextWidthEx(sCaption, moFont) > mfWidth
                sCaption = Strings.Left(sCaption, Len(sCaption) - 1)
            Loop

            fHeight = mfHeight - moPicture.TextHeight(sCaption) + 3
        Else
            fHeight = mfHeight
            sCaption = msCaption
        End If
    End Sub

    ''' <summary>
    ''' The Static positions are kept per instance. A change of the parent origin forces a rebuild
    ''' because the buffer holds absolute coordinates.
    ''' </summary>
    Friend Overrides Sub Draw(ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single)
        Static fXOld As Single
        Static fYOld As Single

        If mbVisible = False Then
            ' A hidden control empties its buffer instead of drawing and leaves mbDirty as it is.
            moPicture.ClearBuffer(MlBuffer)
            Exit Sub
        End If

        If fX <> fXOld Or fY <> fYOld Then mbDirty = True

        fXOld = fX
        fYOld = fY

        Call DrawClockControl(fX, fY)

    End Sub
    ''' <summary>
    ''' Must run before Draw: creates the front buffer named after the control and loads into
    ''' MlTexture the texture that DrawVolume reads.
    ''' </summary>
    Friend Overrides Sub Initialize(ByVal oPicture As IOTPicture)
        moPicture = oPicture
        MlBuffer = moPicture.CreateBuffer(Me, enuZOrder.enuZOrderFront, msName)
        MlTexture = moPicture.LoadTexture(gsTexturePath, 256, &HFFFF00FF)
    End Sub

    ''' <summary>
    ''' Destroys the buffer and drops the handles and the picture, so drawing again requires a new
    ''' Initialize.
    ''' </summary>
    Friend Overrides Sub Terminate()
        moPicture.DestroyBuffer(MlBuffer)
        MlBuffer = 0
        MlTexture = 0
        moPicture = Nothing
    End Sub

    Friend Overrides Function MouseDown(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOriX As Single, ByVal fOriY As Single) As Boolean
        ' Hit test against the control's rectangle offset by the parent origin, inclusive at every
        ' edge; presses on a disabled or hidden control return False.
        If (fX >= (mfX + fOriX)) And (fX <= (mfX + fOriX + mfWidth)) And (fY >= (mfY + fOriY)) And (fY <= (mfY + fOriY + mfHeight)) And mbEnabled And mbVisible Then

            ' Only a plain left press starts drag and drop; any press inside the control still
            ' arms the click.
            If (nButton = enuMouseButtons.enuLeftButton) And (nShift = enuKeyMasks.enuNoMask) Then moClient.DragDropStart(msName)
            mbDropped = False
            ' MouseUp acts only while this is set, so it handles a release only when the press
            ' began here.
            mbClicked = True
            SetDirty("IOTGraph_MouseDown")
            mbMouseOver = True

            mbTooltip = False
            ' Hides any tooltip and restarts the 3 second wait that MouseMove uses before showing
            ' one.
            mdTooltipTime = Now()
            moClient.HideToolTip(Me)

            MouseDown = True
        Else

        End If


    End Function

    Friend Overrides Function MouseMove(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOriX As Single, ByVal fOriY As Single) As Boolean

        If mbEnabled And mbVisible And (fX >= (mfX + fOriX)) And (fX <= (mfX + fOriX + mfWidth)) And (fY >= (mfY + fOriY)) And (fY <= (mfY + fOriY + mfHeight)) Then

            ' Redraws only on entering, because hover adds the button frames.
            If mbMouseOver = False Then
                mbMouseOver = True
                SetDirty("IOTGraph_MouseMove")
            End If

            MouseMove = True

            ' Shows the tooltip after 3 seconds of hovering with no button pressed since the last
            ' reset; once shown, it is shown again on each move so it follows the pointer.
            If nButton = enuMouseButtons.enuNoButton And mbTooltip = False And Now().Subtract(mdTooltipTime).TotalSeconds >= 3 Then
                mbTooltip = True
                moClient.ShowToolTip(msToolTip, fX, fY)
            ElseIf mbTooltip = True Then
                moClient.ShowToolTip(msToolTip, fX, fY)
            End If
        Else
            ' Leaving hides the tooltip, restarts its timer and redraws without the hover frames.
            If mbMouseOver = True Then
                If mbTooltip = True Then
                    mbTooltip = False
                    mdTooltipTime = Now()
                    moClient.HideToolTip(Me)
                End If
                mbMouseOver = False
                SetDirty("IOTGraph_MouseMove2")

            End If
        End If
    End Function

    ''' <summary>
    ''' Returns True only for a release inside the control that follows a press there.
    ''' </summary>
    Friend Overrides Function MouseUp(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOriX As Single, ByVal fOriY As Single) As Boolean
        Dim bHandled As Boolean
        Dim bMouseUpHandled As Boolean
        Dim bCancel As Boolean
        Dim nAlarmButtonXPos As Integer

        bMouseUpHandled = True

        If (mbClicked = True) And mbEnabled And mbVisible And (fX >= (mfX + fOriX)) And (fX <= (mfX + fOriX + mfWidth)) And (fY >= (mfY + fOriY)) And (fY <= (mfY + fOriY + mfHeight)) Then
            bHandled = True

            ' Raised for every handled release, before the button checks, with the alert state as
            ' it was before any toggle below.
            RaiseEvent ClickControl(nButton, nShift, msName, mbAlertActive, mbAlertsEnabled, mbAlertsVisible)

            If (nButton <> enuMouseButtons.enuLeftButton) Or (nShift <> enuKeyMasks.enuNoMask) Then
                ' Any other button, or any modifier key, skips both buttons and reports to the
                ' client with cancel set to False.
                moClient.SetClickedClock(nButton, nShift, msName, mbAlertActive, mbAlertsEnabled, mbAlertsVisible, False)
                mbClicked = False
                SetDirty("IOTGraph_MouseUp")
            Else

                nAlarmButtonXPos = AlarmButtonXPos()

                'Button  AlarmsEnabled
                If fX >= (mfX + fOriX + nAlarmButtonXPos - 1) And fX <= (mfX + fOriX + nAlarmButtonXPos - 1 + 19) And fY >= (mfY + fOriY + 3) And fY <= (mfY + fOriY + 3 + 19) Then
                    ' The hit box matches the drawn button, 3 to 22 px from the top of the
                    ' control.
                    AlertsEnabled = Not mbAlertsEnabled
                    ' The toggle went through the property setter, so turning alerts off also
                    ' cleared mbAlertActive and stopped blinking.
                    mbDirty = True

                    'Event auslösen
                    RaiseEvent Click

                    'Button im Clienten auslösen
                    moClient.Click(msName)

                    'Click Event vom Client nicht mehr sperren
                    bCancel = True

                    bMouseUpHandled = False
                End If

                'Button Silence
                If mbAlertActive = True And fX >= (mfX + fOriX + nAlarmButtonXPos - 2) And fX <= (mfX + fOriX + nAlarmButtonXPos - 2 + 19) And fY >= (mfY + fOriY + mfCapHeight - 16) And fY <= (mfY + fOriY + mfCapHeight - 14 + 14 - 2) Then
                    ' This applies only while an alert is active. The box matches the drawn
                    ' button, from mfCapHeight - 16 to mfCapHeight - 2 from the top.
                    AlertActive = False
                    ' The setter also stops blinking, and the OK button disappears on the next
                    ' redraw.
                    mbDirty = True

                    'Event auslösen
                    RaiseEvent Silence

                    'Button im Clienten auslösen
                    moClient.Slience(msName)

                    'Click Event vom Client nicht mehr sperren
                    bCancel = True

                    bMouseUpHandled = False
                End If

                'ClickEvent vom Client nicht mehr sperren und die werte zurück setzen.
                'Wenn die variable mbDropped = TRUE ist, handelt es sich um ein click event vom control Dropdown. im IOTGraph_MouseUP wird es behandelt.
                If mbDropped = False Then moClient.SetClickedClock(nButton, nShift, msName, mbAlertActive, mbAlertsEnabled, mbAlertsVisible, bCancel)


                ' Resets the tooltip state as MouseDown does, and keeps hover on because the
                ' pointer is still inside.
                mbTooltip = False
                mdTooltipTime = Now()
                moClient.HideToolTip(Me)

                mbMouseOver = True


                ' Disarms the click so that a later release without a new press is ignored.
                mbClicked = False
                SetDirty("IOTGraph_MouseUp")


            End If
        End If

        MouseUp = bHandled
    End Function

#End Region

#Region "Ereignisse"

    'Keine

#End Region

#Region "IOTControl Implementierungen"

    'Keine

#End Region

#Region "IDispatch Implementierungen"

    'Keine

#End Region

End Class
