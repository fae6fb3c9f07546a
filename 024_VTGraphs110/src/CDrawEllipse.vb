' Draws an ellipse, or a half-ellipse arc, between two chart points and lets the user create, drag
' and reshape it with the mouse. X values are chart positions converted to and from dates through
' the data provider, and Y values are prices. The class keeps the two corners in private fields,
' and the mouse handlers update them in a fixed order: MouseDown hit-tests and snapshots,
' MouseMove edits, MouseUp redraws, rounds and notifies. GetSettings and SetSettings turn the
' corners into dates and prices in the settings object and back. Initialize supplies the picture
' and data provider that every drawing and conversion needs.
Option Strict Off
Option Explicit On

Imports ZenveLor
Imports VelnoMex.modGraphUtils
Imports ZenveLor.modOTError
Imports ZenveLor.modLocalize

''' <summary>
''' Chart object that keeps one ellipse or arc; whether it is an arc follows the Arc property, which
''' is stored in the settings as well.
''' </summary>
<ComClass("2FE77BEB-64C9-4480-8B36-CE7C056115DF", "306D191C-F456-4CAA-9F31-EB3F7E77D13E")> _
Public Class CDrawEllipse
    Inherits CGraphBase

    ''' <summary>
    ''' Drawing surface from Initialize; it does the user/device coordinate conversion, the drawing
    ''' and the change notifications. Most members do nothing while it is Nothing.
    ''' </summary>
    Private moPCD As ZenveLor.IOTPicture
    ''' <summary>
    ''' Which part is being dragged. It is set on a left-button MouseDown and reset to none in
    ''' MouseUp.
    ''' </summary>
    Private mnSelect As enuSelect
    Private mbSelected As Boolean
    ''' <summary>
    ''' False until the object has been placed. While it is False, DoSelection reports a hit on
    ''' point 2 anywhere, so the first click-drag creates the shape.
    ''' </summary>
    Private mbRealLine As Boolean
    ''' <summary>
    ''' True only during a drag. It makes Draw and DrawSelection use the XOR pen, and it gates
    ''' MouseMove and MouseUp.
    ''' </summary>
    Private mbMouseIn As Boolean
    Private moSettings As CDrawSettingsEllipse
    Private mbArc As Boolean
    ''' <summary>
    ''' The two defining corners in user units: X as a chart position and Y as a price.
    ''' </summary>
    Private mfX1 As Single
    Private mfX2 As Single
    Private mfY1 As Single
    Private mfY2 As Single
    ''' <summary>
    ''' Corners as they were at MouseDown; MouseUp compares against them to decide whether to raise
    ''' GraphChange.
    ''' </summary>
    Private mfX1Orig As Single
    Private mfX2Orig As Single
    Private mfY1Orig As Single
    Private mfY2Orig As Single
    ''' <summary>
    ''' Last mouse position in user units, used to move the whole shape by the delta between moves.
    ''' </summary>
    Private mfX As Single
    Private mfY As Single
    ''' <summary>
    ''' Plot area origin and size last passed in, kept so MouseUp can redraw without being given
    ''' them.
    ''' </summary>
    Private mfOri_X As Single
    Private mfOri_Y As Single
    Private mfWidth As Single
    Private mfHeight As Single

#Region "Variable declarations"
    Private Enum enuSelect
        enuSelectNone
        enuSelectPoint1
        enuSelectPoint2
        enuSelectAll
    End Enum
#End Region

    ''' <summary>
    ''' Paints the selection boxes and the shape for the current corners, using the pen settings,
    ''' and restores the picture's draw mode afterwards.
    ''' </summary>
    Public Overrides Sub Draw(ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal nStartRec As Integer, ByVal nEndRec As Integer)

        Dim sNativeCallstack As String = String.Empty

        Try

            ' Needs both the picture and a data provider that holds at least one record.
            If moPCD Is Nothing Or moDP Is Nothing Then Exit Sub
            If moDP.NumRec = 0 Then Exit Sub

            mfOri_X = fOri_X
            mfOri_Y = fOri_Y
            mfWidth = fWidth
            mfHeight = fHeight

            ' Boxes are drawn before the empty-shape check, so a selected shape whose corners
            ' coincide still shows its handles.
            If mbSelected = True Then DrawSelection()

            If mfX1 = mfX2 And mfY1 = mfY2 Then Exit Sub

            Dim nDrawMode As Integer
            Dim nLineStyle As enuLineStyle

            ' The draw mode is saved so the XOR mode used during a drag does not leak into other
            ' graphs drawn afterwards.
            nDrawMode = moPCD.DrawMode
            nLineStyle = CType(moSettings.lLineStyle, enuLineStyle)
            moPCD.DrawMode = IIf(mbMouseIn = True, enuPCDDrawMode.enuDrawXorPen, enuPCDDrawMode.enuDrawCopyPen)
            moPCD.DrawScale = mlScale
            moPCD.ForeColor = moSettings.lColor
            moPCD.LineStyle = nLineStyle
            moPCD.LineWidth = CType(moSettings.lLineWidth, Short)

            ' For an arc, the bounding box is centred vertically on Y1 with a half-height of |Y2 -
            ' Y1|. For Y1 = 100 and Y2 = 110, the box runs from 90 to 110, and the start and end
            ' angles are 0 and PI. When Y2 is below Y1, the two angles swap, which picks the other
            ' half of the ellipse.
            If mbArc = True Then
                If mfY2 > mfY1 Then
                    moPCD.Arc(mfX1, mfY1 - Math.Abs(mfY2 - mfY1), mfX2, mfY1 + Math.Abs(mfY2 - mfY1), 0, Math.PI, moSettings.lColor, 0, 0, 0)
                Else
                    moPCD.Arc(mfX1, mfY1 - Math.Abs(mfY2 - mfY1), mfX2, mfY1 + Math.Abs(mfY2 - mfY1), Math.PI, 0, moSettings.lColor, 0, 0, 0)
                End If
            Else
                moPCD.Ellipse(mfX1, mfY1, mfX2, mfY2, moSettings.lColor, 0, 0, 0, 0)
            End If

            ' When selected, a dashed line joins the two corners so the defining points are
            ' visible.
            If mbSelected = True Then
                moPCD.LineStyle = enuLineStyle.enuLineStyleDash
                moPCD.Line(0, mfX1, mfY1, mfX2, mfY2, moSettings.lColor)
            End If

            ' Resets the scale to 0, the same value DrawSelection uses for its device-pixel boxes.
            moPCD.DrawScale = 0
            moPCD.DrawMode = nDrawMode

        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeCallstack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeCallstack, False)
        End Try

    End Sub

    ''' <summary>
    ''' Returns one property by id. Dates come from converting the X positions through the provider,
    ''' prices come from the Y fields, and the rest are read from the settings. Unknown ids give 0.
    ''' </summary>
    Public Overrides Function GetProperties(ByVal nPropId As Short) As Object

        Dim sNativeCallstack As String = String.Empty

        Try

            Select Case nPropId
                Case enuTrendlineProp.enuLinePropStyle
                    GetProperties = moSettings.lLineStyle

                Case enuTrendlineProp.enuLinePropWidth
                    GetProperties = moSettings.lLineWidth

                Case enuTrendlineProp.enuLinePropColor
                    GetProperties = moSettings.lColor

                Case enuTrendlineProp.enuLinePropDate1
                    If moDP IsNot Nothing Then
                        ' With no provider there is nothing to convert against, so the current
                        ' time is returned instead.
                        GetProperties = ConvertTBOToDate(mfX1, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                    Else
                        GetProperties = Now
                    End If

                Case enuTrendlineProp.enuLinePropDate2
                    If moDP IsNot Nothing Then
                        GetProperties = ConvertTBOToDate(mfX2, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                    Else
                        GetProperties = Now
                    End If

                Case enuTrendlineProp.enuLinePropPrice1
                    GetProperties = mfY1

                Case enuTrendlineProp.enuLinePropPrice2
                    GetProperties = mfY2

                Case enuTrendlineProp.enuLinePropTag
                    GetProperties = moSettings.lTag

                Case enuGraphProp.enuGraphType
                    GetProperties = moSettings.GraphType

                Case enuGraphProp.enuGraphPropChartZone
                    GetProperties = moSettings.nChartZone

                Case enuGraphProp.enuGraphPropDataPeriod
                    GetProperties = moSettings.nPeriod

                Case enuGraphProp.enuGraphPropDataCompression
                    GetProperties = moSettings.nCompression

                Case enuGraphProp.enuGraphTPExchange
                    GetProperties = moSettings.sTPExchange

                Case enuGraphProp.enuGraphPropShowAcrossAllTimeframes
                    GetProperties = moSettings.bShowAcrossTimeframes

                Case Else
                    GetProperties = 0
            End Select

        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeCallstack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeCallstack, False)
        End Try

    End Function

    ''' <summary>
    ''' Serialises the object. Before writing, it copies the current corners into the settings as
    ''' dates and prices so they survive a change of timeframe.
    ''' </summary>
    Public Overrides Function GetSettings() As Byte()

        Dim sNativeCallstack As String = String.Empty

        Try

            ' An empty shape serialises to Nothing.
            If IsEmpty Then GetSettings = Nothing : Exit Function

            If moDP IsNot Nothing Then
                ' Dates are refreshed only on the timeframe the object was drawn on. On any other
                ' period or compression the previously stored dates are kept, because converting
                ' positions from a different bar size would move the shape.
                If moDP.Periodicity = moSettings.nPeriod And moDP.Compression = moSettings.nCompression Then
                    moSettings.dX1 = ConvertTBOToDate(mfX1, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                    moSettings.dX2 = ConvertTBOToDate(mfX2, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                End If
                moSettings.fY1 = mfY1
                moSettings.fY2 = mfY2
            End If
            ' Stores True as a nonzero byte. SetSettings reads any nonzero value back as True.
            moSettings.nRealLine = CByte(mbRealLine)

            GetSettings = moSettings.WriteToBinary()

        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeCallstack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeCallstack, False)
        End Try

    End Function

    Public Overrides Function GetTag() As Object

        Dim sNativeCallstack As String = String.Empty

        Try

            GetTag = moSettings.lTag

        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeCallstack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeCallstack, False)
        End Try

    End Function

    ''' <summary>
    ''' Binds the picture and data provider. A new object takes its default pen and the provider's
    ''' timeframe, and a loaded object rebuilds its corners from the stored dates and prices.
    ''' </summary>
    Public Overrides Sub Initialize(ByVal oPicture As IOTPicture, ByVal oGraphManager As IOTGraphManager, ByVal oDP As COTDPBase)

        Dim sNativeCallstack As String = String.Empty

        Try

            moDP = oDP
            moPCD = oPicture

            If moDP Is Nothing Then Exit Sub

            ' A new object takes the picture's saved defaults for this graph type, or falls back
            ' to the palette's graph-line colour. It then records the timeframe and exchange it is
            ' being drawn on.
            If mbRealLine = False Then
                Dim ySettings() As Byte = Nothing

                If moPCD.GetDefaultSettings(moSettings.GraphType, ySettings) Then
                    SetDefaultSettings(ySettings)
                Else
                    moSettings.lColor = moPCD.Palette(enuPCDPalette.enuPalGraphLine)
                End If

                moSettings.nPeriod = moDP.Periodicity
                moSettings.nCompression = moDP.Compression
                moSettings.sTPExchange = moDP.TradePeriodPC.Exchange
            Else
                ' This also covers SetSettings being called before a provider existed, since
                ' SetSettings skips the conversion in that case. If either stored date is the zero
                ' OLE Automation date, the corners cannot be restored and the object goes back to
                ' the unplaced state.
                If moSettings.dX1 <> Date.FromOADate(0) And moSettings.dX2 <> Date.FromOADate(0) Then
                    mfX1 = ConvertDateToTBO(moSettings.dX1, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                    mfX2 = ConvertDateToTBO(moSettings.dX2, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                    mfY1 = moSettings.fY1
                    mfY2 = moSettings.fY2
                Else
                    mbRealLine = False
                End If
            End If

        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeCallstack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeCallstack, False)
        End Try

    End Sub

    ''' <summary>
    ''' True only when a provider is bound, the object is not selected, and the shape is degenerate:
    ''' a corner at X 0 or less, or both corners identical. For example, X1 = 0 and X2 = 5 is empty.
    ''' With no provider the result is False.
    ''' </summary>
    Public Overrides ReadOnly Property IsEmpty() As Boolean
        Get

            Dim sNativeCallstack As String = String.Empty

            Try

                IsEmpty = (moDP IsNot Nothing) And (mbSelected = False) And (mfX1 <= 0 Or mfX2 <= 0 Or (mfX1 = mfX2 And mfY1 = mfY2))

            Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeCallstack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeCallstack, False)
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Decides from the stored dates and prices whether the object should be discarded for a view.
    ''' The view is given as a date range plus a rectangle in chart units. When the segment between
    ''' the two stored corners crosses the rectangle, the stored corners are clipped to the crossing
    ''' points.
    ''' </summary>
    Public Overrides Function IsOutdated(ByVal oDP As COTDPBase, ByVal dMinX As Date, ByVal dMaxX As Date, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single) As Boolean

        Dim sNativeCallstack As String = String.Empty

        Try

            ' Accepts the range in either order; a minimum later than the maximum is swapped.
            If dMinX > dMaxX Then Dim dTemp As Date : dTemp = dMinX : dMinX = dMaxX : dMaxX = dTemp

            Dim oTopLeftGraph As TypePoint
            Dim oBotRightGraph As TypePoint
            Dim oView0 As TypePoint
            ' Normalises the view rectangle so that oView0 is its lower corner and oView3 its
            ' upper corner.
            oView0.dX = Math.Min(fX1, fX2)
            oView0.dY = Math.Min(fY1, fY2)
            Dim oView3 As TypePoint
            oView3.dX = Math.Max(fX1, fX2)
            oView3.dY = Math.Max(fY1, fY2)

            With moSettings
                ' Any stored date outside the range, or a non-positive compression, makes the
                ' object outdated.
                If .dX1 < dMinX Or .dX1 > dMaxX Or .dX2 < dMinX Or .dX2 > dMaxX Then IsOutdated = True : Exit Function

                If .nCompression <= 0 Then IsOutdated = True : Exit Function

                ' When shown across timeframes, the dates are placed on the provider's own bar
                ' size; otherwise they are placed on the timeframe the object was drawn on.
                If .bShowAcrossTimeframes = True Then
                    oTopLeftGraph.dX = oDP.ConvertDateToTBO(.dX1, oDP.Periodicity, oDP.Compression)
                    oTopLeftGraph.dY = .fY1
                    oBotRightGraph.dX = oDP.ConvertDateToTBO(.dX2, oDP.Periodicity, oDP.Compression)
                    oBotRightGraph.dY = .fY2
                Else
                    oTopLeftGraph.dX = oDP.ConvertDateToTBO(.dX1, .nPeriod, .nCompression)
                    oTopLeftGraph.dY = .fY1
                    oBotRightGraph.dX = oDP.ConvertDateToTBO(.dX2, .nPeriod, .nCompression)
                    oBotRightGraph.dY = .fY2
                End If
            End With

            Dim bTopLeftInView As Boolean = PointInRect(oTopLeftGraph, oView0, oView3, True)
            Dim bBotRightInView As Boolean = PointInRect(oBotRightGraph, oView0, oView3, True)

            ' If either corner lies in the view, the object is kept unchanged.
            If bTopLeftInView Or bBotRightInView Then IsOutdated = False : Exit Function

            Dim oIntersect0 As TypePoint
            Dim oIntersect1 As TypePoint
            ' The test uses the straight segment between the corners, which for an ellipse is the
            ' diagonal of its box. A miss is outdated only on the object's own timeframe; on
            ' another timeframe the object is kept.
            If IntersectLineRect(oTopLeftGraph, oBotRightGraph, oView0, oView3, oIntersect0, oIntersect1) = False Then
                If moSettings.nPeriod <> oDP.Periodicity Or moSettings.nCompression <> oDP.Compression Then
                    IsOutdated = False : Exit Function
                Else
                    IsOutdated = True : Exit Function
                End If
            End If

            ' Clips the stored corners to where the segment enters and leaves the view. Only the
            ' settings change; the live corner fields stay as they were.
            With moSettings
                If .bShowAcrossTimeframes = True Then
                    .dX1 = oDP.ConvertTBOToDate(oIntersect0.dX, oDP.Periodicity, oDP.Compression)
                    .dX2 = oDP.ConvertTBOToDate(oIntersect1.dX, oDP.Periodicity, oDP.Compression)
                Else
                    .dX1 = oDP.ConvertTBOToDate(oIntersect0.dX, .nPeriod, .nCompression)
                    .dX2 = oDP.ConvertTBOToDate(oIntersect1.dX, .nPeriod, .nCompression)
                End If

                .fY1 = oIntersect0.dY
                .fY2 = oIntersect1.dY
            End With

            IsOutdated = False
        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeCallstack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeCallstack, False)
        End Try

    End Function

    ''' <summary>
    ''' Starts a drag or selection. It returns True when the click hits the object, and it sets
    ''' Selected to match.
    ''' </summary>
    Public Overrides Function MouseDown(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean

        Dim sNativeCallstack As String = String.Empty

        Try

            ' Geometry is cached before the null checks so a later MouseUp can redraw with it.
            mfOri_X = fOri_X
            mfOri_Y = fOri_Y
            mfWidth = fWidth
            mfHeight = fHeight

            If moPCD Is Nothing Or moDP Is Nothing Then Exit Function

            ' A drag still in progress is completed through MouseUp first, so its redraw and
            ' change notification are not lost.
            If mbMouseIn = True Then
                MouseUp(nButton, nShift, fX, fY, fOri_X, fOri_Y, fWidth, fHeight)
                mbMouseIn = False
            End If

            Dim nSelect As enuSelect : nSelect = DoSelection(fX, fY, fOri_X, fOri_Y, fWidth, fHeight)

            ' Only the left button starts editing; other buttons just report the hit and
            ' selection.
            If (nButton And enuMouseButtons.enuLeftButton) <> 0 Then
                mfX1Orig = mfX1
                mfX2Orig = mfX2
                mfY1Orig = mfY1
                mfY2Orig = mfY2

                mnSelect = nSelect
                ' A drag starts only on a hit. An unplaced object always counts as a hit on point
                ' 2.
                mbMouseIn = (mnSelect <> enuSelect.enuSelectNone)

                mfX = moPCD.XDevToUser(fX, mlScale)
                mfY = moPCD.YDevToUser(fY, mlScale)

                ' First placement: both corners start at the click, and the drag then stretches
                ' point 2 outward.
                If mbRealLine = False Then
                    mbRealLine = True
                    mfX1 = mfX
                    mfX2 = mfX
                    mfY1 = mfY
                    mfY2 = mfY
                End If
            End If

            ' Setting Selected after mbMouseIn means the selection boxes are drawn with the XOR
            ' pen when a drag has begun.
            MouseDown = (nSelect <> enuSelect.enuSelectNone)
            Me.Selected = (nSelect <> enuSelect.enuSelectNone)

        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeCallstack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeCallstack, False)
        End Try

    End Function

    ''' <summary>
    ''' During a drag, converts the mouse position to user units and moves the selected corner or
    ''' the whole shape. It returns True whenever a drag is active.
    ''' </summary>
    Public Overrides Function MouseMove(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean

        Dim sNativeCallstack As String = String.Empty

        Try

            Dim fXNew As Single
            Dim fYNew As Single

            If mbMouseIn = False Then Exit Function
            If moPCD Is Nothing Or moDP Is Nothing Then Exit Function

            MouseMove = True

            ' The price magnet applies only when a single corner is dragged, never when the whole
            ' shape is moved.
            Dim bMagnet As Boolean : bMagnet = moPCD.PriceMagnet And (mnSelect = enuSelect.enuSelectPoint1 Or mnSelect = enuSelect.enuSelectPoint2)
            moPCD.PointDevToUser(fX, fY, fXNew, fYNew, bMagnet, mlScale)
            Select Case mnSelect
                Case enuSelect.enuSelectPoint1 : mfX1 = fXNew : mfY1 = fYNew
                Case enuSelect.enuSelectPoint2 : mfX2 = fXNew : mfY2 = fYNew
                ' Moves both corners by the change since the last event. If mfX is 10 and the new
                ' X is 12, both X1 and X2 grow by 2.
                Case enuSelect.enuSelectAll : mfX1 += (fXNew - mfX) : mfY1 += (fYNew - mfY) : mfX2 += (fXNew - mfX) : mfY2 += (fYNew - mfY)
            End Select

            mfX = fXNew
            mfY = fYNew

        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeCallstack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeCallstack, False)
        End Try

    End Function

    ''' <summary>
    ''' Ends a drag. It redraws, snaps the corners' X to whole positions, and notifies the picture
    ''' if the corners moved since MouseDown.
    ''' </summary>
    Public Overrides Function MouseUp(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean

        Dim sNativeCallstack As String = String.Empty

        Try

            If mbMouseIn = False Then Exit Function
            If moPCD Is Nothing Or moDP Is Nothing Then Exit Function


            ' While mbMouseIn is still True, this pass uses the XOR pen over the current shape.
            Draw(mfOri_X, mfOri_Y, mfWidth, mfHeight, 0, 0)

            ' Clearing the flag first makes the next Draw use the copy pen, so the final shape is
            ' painted normally.
            mbMouseIn = False

            ' Only X is rounded, to whole chart positions; prices keep their fractions. Math.Round
            ' rounds halves to even, so 12.5 becomes 12.
            mfX1 = Math.Round(mfX1)
            mfX2 = Math.Round(mfX2)

            Draw(mfOri_X, mfOri_Y, mfWidth, mfHeight, 0, 0)

            mnSelect = enuSelect.enuSelectNone

            ' A click that did not move anything raises no change notification.
            If mfX1Orig <> mfX1 Or mfX2Orig <> mfX2 Or mfY1Orig <> mfY1 Or mfY2Orig <> mfY2 Then moPCD.GraphChange(Me)

            MouseUp = True
        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeCallstack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeCallstack, False)
        End Try

    End Function

    ''' <summary>
    ''' The class name followed by the provider's symbol, when a provider is bound.
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get

            Dim sNativeCallstack As String = String.Empty

            Try

                Name = "CDrawEllipse: "
                If moDP Is Nothing = False Then Name &= moDP.Symbol

            Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeCallstack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeCallstack, False)
            End Try

        End Get
    End Property

    Public Overrides Property Selected() As Boolean
        Get

            Dim sNativeCallstack As String = String.Empty

            Try

                Selected = mbSelected

            Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeCallstack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeCallstack, False)
            End Try

        End Get

        Set(ByVal Value As Boolean)

            ' The selection boxes are redrawn only when the state actually changes.
            Dim bChanged As Boolean : bChanged = mbSelected <> Value
            mbSelected = Value
            If bChanged Then DrawSelection()

        End Set
    End Property

    ''' <summary>
    ''' Sets one property by id. Date values are converted to X positions through the provider and
    ''' are ignored when no provider is bound.
    ''' </summary>
    Public Overrides Sub SetProperties(ByVal nPropId As Short, ByVal Value As Object)

        Dim sNativeCallstack As String = String.Empty

        Try

            Dim bNotify As Boolean

            Select Case nPropId
                Case enuTrendlineProp.enuLinePropStyle : moSettings.lLineStyle = Value
                Case enuTrendlineProp.enuLinePropWidth : moSettings.lLineWidth = Value
                Case enuTrendlineProp.enuLinePropColor : moSettings.lColor = Value
                Case enuTrendlineProp.enuLinePropDate1
                    If moDP Is Nothing = False Then mfX1 = ConvertDateToTBO(Value, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                Case enuTrendlineProp.enuLinePropDate2
                    If moDP Is Nothing = False Then mfX2 = ConvertDateToTBO(Value, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                Case enuTrendlineProp.enuLinePropPrice1 : mfY1 = Value
                Case enuTrendlineProp.enuLinePropPrice2 : mfY2 = Value
                Case enuTrendlineProp.enuLinePropTag : moSettings.lTag = Value
                Case enuGraphProp.enuGraphType
                    moSettings.GraphType = Value
                Case enuGraphProp.enuGraphPropChartZone
                    moSettings.nChartZone = Value
                Case enuGraphProp.enuGraphPropDataPeriod
                    moSettings.nPeriod = Value
                Case enuGraphProp.enuGraphPropDataCompression
                    moSettings.nCompression = Value
                Case enuGraphProp.enuGraphTPExchange
                    moSettings.sTPExchange = Value
                Case enuGraphProp.enuGraphPropShowAcrossAllTimeframes
                    ' Only a change to showing across timeframes is reported to the picture,
                    ' because it changes where the stored dates are placed.
                    moSettings.bShowAcrossTimeframes = Value : bNotify = True
            End Select

            If bNotify And moPCD Is Nothing = False Then moPCD.GraphChange(Me)

        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeCallstack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeCallstack, False)
        End Try

    End Sub

    ''' <summary>
    ''' Loads a serialised object. The placed flag comes from the data, and corners are rebuilt only
    ''' when a provider is bound and both stored dates are set; otherwise the current corners stay
    ''' as they are.
    ''' </summary>
    Public Overrides Sub SetSettings(ByVal oValue() As Byte)

        Dim sNativeCallstack As String = String.Empty

        Try

            moSettings.LoadFromBinary(oValue)
            mbRealLine = moSettings.nRealLine

            If mbRealLine = True And moDP Is Nothing = False Then
                If moSettings.dX1 <> Date.FromOADate(0) And moSettings.dX2 <> Date.FromOADate(0) Then
                    mfX1 = ConvertDateToTBO(moSettings.dX1, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                    mfX2 = ConvertDateToTBO(moSettings.dX2, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                    mfY1 = moSettings.fY1
                    mfY2 = moSettings.fY2
                End If
            End If

        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeCallstack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeCallstack, False)
        End Try

    End Sub

    Public Overrides Sub SetTag(ByVal oValue As Object)

        Dim sNativeCallstack As String = String.Empty

        Try

            moSettings.lTag = oValue

        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeCallstack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeCallstack, False)
        End Try

    End Sub

    ''' <summary>
    ''' Reports the arc type or the ellipse type, depending on the Arc flag.
    ''' </summary>
    Public Overrides ReadOnly Property Type() As enuGraphType
        Get

            Dim sNativeCallstack As String = String.Empty

            Try

                If mbArc = True Then Type = enuGraphType.enuGraphTypeArc Else Type = enuGraphType.enuGraphTypeEllipse

            Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeCallstack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeCallstack, False)
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Does not remove anything itself. It reports whether the point hits the outline, with the
    ''' corner handles excluded from the test.
    ''' </summary>
    Public Overrides Function Delete(ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean

        Dim sNativeCallstack As String = String.Empty

        Try

            If moPCD Is Nothing Or moDP Is Nothing Then Exit Function

            Dim nSelect As enuSelect : nSelect = DoSelection(fX, fY, fOri_X, fOri_Y, fWidth, fHeight, False)
            Delete = nSelect <> enuSelect.enuSelectNone

        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeCallstack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeCallstack, False)
        End Try

    End Function

    ''' <summary>
    ''' Opens the shared line-settings dialog modally, titled for an arc or an ellipse, and returns
    ''' whether the user changed anything.
    ''' </summary>
    Public Overrides Function DoSettings(ByVal oParent As Object) As Boolean

        Dim sNativeCallstack As String = String.Empty

        Try

            Dim frmTrendLineSetting As New frmTrendLineSet


            frmTrendLineSetting.Initialize(Me, moPCD)
            If mbArc Then
                frmTrendLineSetting.Text = TL("Arc Line Settings")
            Else
                frmTrendLineSetting.Text = TL("Ellipse Line Settings")
            End If
            frmTrendLineSetting.ShowDialog()

            DoSettings = frmTrendLineSetting.SettingsChanged
            frmTrendLineSetting.Dispose()

        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeCallstack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeCallstack, False)
        End Try

    End Function


#Region "Private methods"
    ''' <summary>
    ''' Draws a 7 by 7 pixel box around each corner in a colour derived from the background. It uses
    ''' device pixels at scale 0 so the boxes keep the same size at any zoom.
    ''' </summary>
    Private Sub DrawSelection()

        Dim fOri_X As Single
        Dim fOri_Y As Single
        Dim fEnd_X As Single
        Dim fEnd_Y As Single
        Dim nDrawMode As Integer
        Dim nPenStyle As enuLineStyle
        Dim nPenWidth As Short

        fOri_X = moPCD.XUserToDev(mfX1, mlScale)
        fOri_Y = moPCD.YUserToDev(mfY1, mlScale)
        fEnd_X = moPCD.XUserToDev(mfX2, mlScale)
        fEnd_Y = moPCD.YUserToDev(mfY2, mlScale)

        nDrawMode = moPCD.DrawMode
        nPenStyle = moPCD.LineStyle
        nPenWidth = moPCD.LineWidth
        ' During a drag the boxes are drawn with the XOR pen, like the shape itself.
        moPCD.DrawMode = IIf(mbMouseIn = True, enuPCDDrawMode.enuDrawXorPen, enuPCDDrawMode.enuDrawCopyPen)

        moPCD.LineStyle = enuLineStyle.enuLineStyleSolid
        moPCD.LineWidth = 1
        moPCD.ForeColor = moSettings.lColor
        moPCD.DrawScale = 0

        moPCD.Line(enuLineFlags.B, fOri_X - 3, fOri_Y - 3, fOri_X + 3, fOri_Y + 3, HighLightColor(moPCD.BackColor))
        moPCD.Line(enuLineFlags.B, fEnd_X - 3, fEnd_Y - 3, fEnd_X + 3, fEnd_Y + 3, HighLightColor(moPCD.BackColor))
        ' Restores the caller's pen style, width and draw mode.
        moPCD.LineStyle = nPenStyle
        moPCD.LineWidth = nPenWidth
        moPCD.DrawMode = nDrawMode

    End Sub

    ''' <summary>
    ''' Reads a stored default block into a temporary settings object and copies only the pen and
    ''' timeframe-display choices. Coordinates, period and compression are not taken from the
    ''' defaults.
    ''' </summary>
    Private Sub SetDefaultSettings(ByRef abySettings() As Byte)

        Dim oSettings As CDrawSettingsEllipse

        oSettings = New CDrawSettingsEllipse
        ' The temporary object gets the same Arc flag as this graph before the block is read.
        If mbArc = True Then oSettings.Arc = True
        oSettings.LoadFromBinary(abySettings)

        With moSettings
            .lColor = oSettings.lColor
            .lLineStyle = oSettings.lLineStyle
            .lLineWidth = oSettings.lLineWidth
            .bShowAcrossTimeframes = oSettings.bShowAcrossTimeframes
        End With
    End Sub

    ''' <summary>
    ''' Hit-tests a device point: point 1 handle, then point 2 handle, then the outline. The point
    ''' must lie inside the plot area given by origin and size. With bBoxes False, only the outline
    ''' counts.
    ''' </summary>
    Private Function DoSelection(ByVal x As Single, ByVal y As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single, Optional ByRef bBoxes As Boolean = True) As enuSelect

        DoSelection = enuSelect.enuSelectNone

        If mbRealLine = False Then
            ' An unplaced object treats every point as a hit on point 2, so the first drag defines
            ' the second corner.
            DoSelection = enuSelect.enuSelectPoint2
        Else
            Dim fX1 As Single
            Dim fY1 As Single
            Dim fE_X1 As Single
            Dim fE_Y1 As Single
            Dim fX2 As Single
            Dim fY2 As Single
            Dim fE_X2 As Single
            Dim fE_Y2 As Single
            Dim fB_Y1 As Single
            Dim fB_Y2 As Single
            ' For an arc, fY1 and fY2 are the top and bottom of the same box Draw uses, while
            ' fE_Y1 and fE_Y2 are the actual corner heights where the handles sit.
            If mbArc = True Then
                fX1 = moPCD.XUserToDev(mfX1, mlScale)
                fY1 = moPCD.YUserToDev(mfY1 - Math.Abs(mfY2 - mfY1), mlScale)
                fE_Y1 = moPCD.YUserToDev(mfY1, mlScale)
                fX2 = moPCD.XUserToDev(mfX2, mlScale)
                fY2 = moPCD.YUserToDev(mfY1 + Math.Abs(mfY2 - mfY1), mlScale)
                fE_Y2 = moPCD.YUserToDev(mfY2, mlScale)

            Else
                fX1 = moPCD.XUserToDev(mfX1, mlScale)
                fE_Y1 = moPCD.YUserToDev(mfY1, mlScale)
                fX2 = moPCD.XUserToDev(mfX2, mlScale)
                fE_Y2 = moPCD.YUserToDev(mfY2, mlScale)

            End If
            ' These locals are reused to hold the plot-area bounds, not corner positions.
            fE_X1 = fOri_X
            fB_Y1 = fOri_Y
            fE_X2 = fOri_X + fWidth
            fB_Y2 = fOri_Y + fHeight

            If x >= Math.Min(fE_X1, fE_X2) And x <= Math.Max(fE_X1, fE_X2) And _
                y >= Math.Min(fB_Y1, fB_Y2) And y <= Math.Max(fB_Y1, fB_Y2) Then
                ' A handle is hit within 3 pixels on each axis. If it sits at (100, 50), a click
                ' at (102, 48) selects it. Point 1 is tested first, so it wins when the two
                ' handles overlap.
                If bBoxes = True And Math.Abs(x - fX1) <= 3 And Math.Abs(y - fE_Y1) <= 3 Then
                    DoSelection = enuSelect.enuSelectPoint1
                ElseIf bBoxes = True And Math.Abs(x - fX2) <= 3 And Math.Abs(y - fE_Y2) <= 3 Then
                    DoSelection = enuSelect.enuSelectPoint2
                ElseIf mbArc = True Then
                    ' The outline is hit within 4 pixels of the shape's bounding box; arcs use the
                    ' centred box, and ellipses use the corner box directly.
                    If PointOnArc(x, y, fX1, fY1, fX2, fY2, 4) = True Then DoSelection = enuSelect.enuSelectAll
                ElseIf PointOnArc(x, y, fX1, fE_Y1, fX2, fE_Y2, 4) = True Then
                    DoSelection = enuSelect.enuSelectAll
                End If
            End If
        End If
    End Function
#End Region
    ''' <summary>
    ''' Switches between arc and ellipse. The setter also stores the flag in the settings so it is
    ''' saved and passed to defaults.
    ''' </summary>
    Public Property Arc() As Boolean
        Get

            Dim sNativeCallstack As String = String.Empty

            Try

                Arc = mbArc

            Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeCallstack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeCallstack, False)
            End Try

        End Get

        Set(ByVal value As Boolean)
            mbArc = value
            moSettings.Arc = mbArc
        End Set

    End Property

    Public Sub New()
        MyBase.New()
        ' The settings object must exist before any other member runs, because nearly all of them
        ' read or write it.
        moSettings = New CDrawSettingsEllipse()
    End Sub

End Class
