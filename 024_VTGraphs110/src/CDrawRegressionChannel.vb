' Draws a linear regression channel on a chart picture: a least-squares line fitted to closing
' prices between two chosen record positions, plus one line above and one below it, each offset by
' the largest high or low deviation from the fitted line. The mouse handlers let the user place a
' new channel by clicking and dragging, move one endpoint, or shift the whole channel. While a
' drag is in progress drawing uses an XOR pen, and on release the channel is redrawn with a copy
' pen. Endpoints are held in user coordinates, with X as a TBO position, and are stored as dates
' and prices in CDrawSettingsRegressionChannel. SetSettings and Initialize convert the stored
' dates to TBO positions, and GetSettings converts them back. Draw has to run before DoSelection
' can hit the outer lines, because only Draw refreshes the stored channel offsets.
Option Strict Off
Option Explicit On

Imports System.Math
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex

<ComClass("0691BB95-F810-4D7F-B0C6-172D07F2E252", "87DB8D7A-596A-4FC6-A0B3-ABF9F612BB3A")> _
Public Class CDrawRegressionChannel
    Inherits CGraphBase

#Region "CONSTRUCTOR"

#End Region

#Region "Private VARIABLES"

    ''' <summary>
    ''' Picture the channel is drawn on and whose coordinate conversions are used; Draw, MouseDown,
    ''' MouseMove, MouseUp and Delete all do nothing while it is Nothing.
    ''' </summary>
    Private moPCD As IOTPicture

    ''' <summary>
    ''' What the current drag changes: one endpoint or the whole channel. MouseDown sets it,
    ''' MouseMove reads it and MouseUp sets it back to none.
    ''' </summary>
    Private mnSelect As enuSelect
    ''' <summary>
    ''' Whether the endpoint boxes are shown. The Selected setter redraws them only when this value
    ''' actually changes.
    ''' </summary>
    Private mbSelected As Boolean

    ''' <summary>
    ''' False until a channel has been placed or loaded. While it is False, DoSelection reports
    ''' point 2 so that the first click starts a new channel.
    ''' </summary>
    Private mbRealLine As Boolean
    ''' <summary>
    ''' True only during a drag. It switches Draw and DrawSelection to the XOR pen, so drawing the
    ''' same shape a second time erases it.
    ''' </summary>
    Private mbMouseIn As Boolean

    Private moSettings As CDrawSettingsRegressionChannel

    ''' <summary>
    ''' Endpoint coordinates in user units. X is a TBO record position, which MouseUp rounds to a
    ''' whole number. Draw overwrites Y with the regression values.
    ''' </summary>
    Private mfX1 As Single
    Private mfX2 As Single
    Private mfY1 As Single
    Private mfY2 As Single
    ''' <summary>
    ''' Distances from the fitted line to the upper and lower lines, saved by the last Draw so that
    ''' DoSelection can hit-test the outer lines.
    ''' </summary>
    Private mfDHigh As Single
    Private mfDLow As Single

    ''' <summary>
    ''' Copy of the endpoints taken on MouseDown. MouseUp compares against it to decide whether to
    ''' report a change to the picture.
    ''' </summary>
    Private mfX1Orig As Single
    Private mfX2Orig As Single
    Private mfY1Orig As Single
    Private mfY2Orig As Single

    ''' <summary>
    ''' Last mouse position in user units. A whole-channel drag moves both endpoints by the
    ''' difference between this position and the new one.
    ''' </summary>
    Private mfX As Single
    Private mfY As Single

    ''' <summary>
    ''' Drawing frame saved by Draw and MouseDown, so MouseUp can redraw without receiving a frame
    ''' of its own.
    ''' </summary>
    Private mfOri_X As Single
    Private mfOri_Y As Single
    Private mfWidth As Single
    Private mfHeight As Single

#End Region

#Region "CGraphBase Implementation"

    ''' <summary>
    ''' The record range arguments are not used. The channel's extent comes from mfX1 and mfX2,
    ''' which CalculateRegressionLines maps to records.
    ''' </summary>
    Public Overrides Sub Draw(ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single, _
                              ByVal nStartRec As Integer, ByVal nEndRec As Integer)

        Dim sNativeInfo As String = String.Empty

        Try


            Dim dYStart As Single
            Dim dYEnd As Single
            Dim fDHigh As Single
            Dim fDLow As Single

            Dim nLineStyle As enuLineStyle
            Dim nPCDDrawMode As enuPCDDrawMode

            ' Or evaluates both sides, so this line relies only on the two Nothing checks and
            ' reads no members.
            If moPCD Is Nothing Or moDP Is Nothing Then Exit Sub
            If moDP.NumRec = 0 Then Exit Sub

            mfOri_X = fOri_X
            mfOri_Y = fOri_Y
            mfWidth = fWidth
            mfHeight = fHeight

            ' Selected?
            If (mbSelected) Then
                DrawSelection()
            End If

            ' INDICATION: MOST INDICATORS CAN BE DRAWN IF IN REAL LINE
            ' MODE OR NOT, BUT WE HAVE TO PREVENT DRAWING WHILE THE basLine-
            ' Points() ARE ALL ZERO!
            If mfX1 = mfX2 And mfY1 = mfY2 Then Exit Sub

            ' Draw the TrendLine in the DrawRegressionChannel correctly by 
            ' storing current values, then resetting
            ' usual picture values when we're done:
            nPCDDrawMode = moPCD.DrawMode

            ' The settings line style is applied to the picture below. Only DrawMode is put back
            ' at the end of this method.
            nLineStyle = moSettings.lLineStyle

            ' Draw the main line
            moPCD.DrawMode = CType(IIf(mbMouseIn, enuPCDDrawMode.enuDrawXorPen, enuPCDDrawMode.enuDrawCopyPen), enuPCDDrawMode)
            moPCD.DrawScale = mlScale
            moPCD.ForeColor = moSettings.lColor
            moPCD.LineStyle = nLineStyle
            moPCD.LineWidth = CType(moSettings.lLineWidth, Short)

            ' Only X is used by the fit. The Y endpoints become the regression values, so a Y set
            ' by a drag or by SetProperties is replaced on every Draw.
            CalculateRegressionLines(dYStart, dYEnd, fDHigh, fDLow)
            ' STore the values
            mfY1 = dYStart
            mfY2 = dYEnd
            mfDHigh = fDHigh
            mfDLow = fDLow

            ' The centre line comes first, then the lower line (shifted down by fDLow), then the
            ' upper line (shifted up by fDHigh). All three have the same slope.
            moPCD.Line(CType(0, Short), mfX1, dYStart, mfX2, dYEnd, moSettings.lColor)
            moPCD.Line(CType(0, Short), mfX1, dYStart - fDLow, mfX2, dYEnd - fDLow, moSettings.lColor)
            moPCD.Line(CType(0, Short), mfX1, dYStart + fDHigh, mfX2, dYEnd + fDHigh, moSettings.lColor)

            ' Resets the picture's scale so that later device-space drawing, such as the selection
            ' boxes, is not scaled.
            moPCD.DrawScale = 0


            ' Restore style of PCD
            moPCD.DrawMode = nPCDDrawMode

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Maps numeric property ids to channel values. Ids 103 and 104 return the endpoint dates, 105
    ''' and 106 the Y values, negative ids return settings metadata, and any unknown id returns 0.
    ''' </summary>
    Public Overrides Function GetProperties(ByVal nPropId As Short) As Object

        Dim sNativeInfo As String = String.Empty

        Try


            Select Case nPropId

                Case 100
                    GetProperties = moSettings.lLineStyle

                Case 101
                    GetProperties = moSettings.lLineWidth

                Case 102
                    GetProperties = moSettings.lColor

                Case 103
                    If moDP IsNot Nothing Then
                        ' Turns the TBO position into a date using the channel's own period and
                        ' compression, or those of the data when the channel is shown across
                        ' timeframes. Without data the current time is returned.
                        GetProperties = ConvertTBOToDate(mfX1, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                    Else
                        GetProperties = Now
                    End If

                Case 104
                    If moDP IsNot Nothing Then
                        GetProperties = ConvertTBOToDate(mfX2, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                    Else
                        GetProperties = Now
                    End If

                Case 105
                    GetProperties = mfY1

                Case 106
                    GetProperties = mfY2

                Case 107
                    GetProperties = moSettings.lTag

                Case -9996
                    GetProperties = moSettings.GraphType

                Case -9999
                    GetProperties = moSettings.nChartZone

                Case -9998
                    GetProperties = moSettings.nPeriod

                Case -9997
                    GetProperties = moSettings.nCompression

                Case -9993
                    GetProperties = moSettings.sTPExchange

                Case -9992
                    GetProperties = moSettings.bShowAcrossTimeframes

                Case 108
                    ' Id 108 is answered with a fixed False here.
                    GetProperties = False

                Case Else
                    GetProperties = 0

            End Select

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Serializes the settings after copying the current geometry into them. A channel that IsEmpty
    ''' reports as empty returns Nothing, so it is not saved.
    ''' </summary>
    Public Overrides Function GetSettings() As Byte()

        Dim sNativeInfo As String = String.Empty

        Try

            If IsEmpty Then
                GetSettings = Nothing
                Exit Function
            End If

            ' Update the settings
            If moDP IsNot Nothing Then
                ' Dates are refreshed only when the data's timeframe matches the channel's own.
                ' Under another timeframe, the stored dates are kept unchanged instead of being
                ' recomputed.
                If (moDP.Periodicity = moSettings.nPeriod) AndAlso (moDP.Compression = moSettings.nCompression) Then
                    moSettings.dX1 = ConvertTBOToDate(mfX1, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                    moSettings.dX2 = ConvertTBOToDate(mfX2, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                End If
                moSettings.fY1 = mfY1
                moSettings.fY2 = mfY2
            End If
            ' CByte(True) yields 255 and CByte(False) yields 0. SetSettings treats any nonzero
            ' value as a placed channel.
            moSettings.nRealLine = CByte(mbRealLine)

            GetSettings = moSettings.WriteToBinary()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    Public Overrides Function GetTag() As Object

        Dim sNativeInfo As String = String.Empty

        Try
            GetTag = moSettings.lTag

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' SetSettings can run before this method, while moDP is still Nothing; in that case the loaded
    ''' dates are turned into TBO positions here instead.
    ''' </summary>
    Public Overrides Sub Initialize(ByVal oPicture As IOTPicture, _
                                    ByVal oGraphManager As IOTGraphManager, _
                                    ByVal oDP As COTDPBase)

        Dim sNativeInfo As String = String.Empty

        Try


            Dim vDXYArr As Object

            moDP = oDP
            moPCD = oPicture

            If moDP Is Nothing Then Exit Sub

            ' If not realline - try to obtain default appearance setting
            ' from PCD
            If Not mbRealLine Then
                If moPCD.GetDefaultSettings(moSettings.GraphType, vDXYArr) Then
                    SetDefaultSettings(vDXYArr)
                Else
                    moSettings.lColor = moPCD.Palette(enuPCDPalette.enuPalOverlayplot)
                End If

                moSettings.nPeriod = moDP.Periodicity
                moSettings.nCompression = moDP.Compression
                moSettings.sTPExchange = moDP.TradePeriodPC.Exchange
                Exit Sub
            End If

            ' A zero OLE date marks an endpoint that was never stored. If either date is missing,
            ' the channel goes back to the unplaced state and the next click starts a new one.
            If CBool(Not (moSettings.dX1 = Date.FromOADate(0))) And CBool(Not (moSettings.dX2 = Date.FromOADate(0))) Then
                mfX1 = ConvertDateToTBO(moSettings.dX1, moDP, moSettings.bShowAcrossTimeframes, CType(moSettings.nPeriod, Integer), moSettings.nCompression)
                mfX2 = ConvertDateToTBO(moSettings.dX2, moDP, moSettings.bShowAcrossTimeframes, CType(moSettings.nPeriod, Integer), moSettings.nCompression)
                mfY1 = moSettings.fY1
                mfY2 = moSettings.fY2
            Else
                ' Can't set it on this picturebox!
                mbRealLine = False
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Empty means data is present, the channel is not selected, and either an X is not positive or
    ''' both endpoints coincide. Without data this returns False.
    ''' </summary>
    Public Overrides ReadOnly Property IsEmpty() As Boolean
        Get

            Dim sNativeInfo As String = String.Empty

            Try

                Return (moDP IsNot Nothing) And (Not mbSelected) And _
                       (mfX1 <= 0 Or mfX2 <= 0 Or (mfX1 = mfX2 And mfY1 = mfY2))

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Decides whether a stored channel no longer fits the visible date range and value rectangle.
    ''' When the channel only partly fits, its stored endpoints are clipped to the rectangle as a
    ''' side effect.
    ''' </summary>
    Public Overrides Function IsOutdated(ByVal oDP As COTDPBase, ByVal dMinX As Date, ByVal dMaxX As Date, _
                                         ByVal fX1 As Single, ByVal fY1 As Single, _
                                         ByVal fX2 As Single, ByVal fY2 As Single) As Boolean

        Dim sNativeInfo As String = String.Empty

        Try


            Dim dTemp As Date
            Dim bIn1 As Boolean
            Dim bIn2 As Boolean

            Dim tPoint1 As TypePoint
            Dim tPoint2 As TypePoint
            Dim tRectMin As TypePoint
            Dim tRectMax As TypePoint
            Dim tCross1 As TypePoint
            Dim tCross2 As TypePoint

            'WARNING: Code for converting X1 and X2 to num based on graph's own
            'period/compression must be adjusted to conversion factors used in
            'moDP... then both X1 and X2 should be converted to a common timeframe
            'and the actual relationship of the points to on-screen lines can be
            'calculated!

            If dMinX > dMaxX Then
                ' Swaps the range bounds so that the range checks below work whichever order the
                ' caller passes them in.
                dTemp = dMinX
                dMinX = dMaxX
                dMaxX = dTemp
            End If

            ' Normalized rectangle
            tRectMin.dX = Min(fX1, fX2)
            tRectMin.dY = Min(fY1, fY2)
            tRectMax.dX = Max(fX1, fX2)
            tRectMax.dY = Max(fY1, fY2)

            With moSettings
                ' Easy to detect if outdated... simply look at the timeperiods
                If (.dX1 < dMinX Or .dX1 > dMaxX) Or _
                   (.dX2 < dMinX Or .dX2 > dMaxX) Then
                    Return True
                End If
                ' Compression range: if < 0 - if indeterminate (0) returns True too

                If .nCompression <= 0 Then
                    Return True
                End If

                ' Convert the end points to the timeframe of oDP
                If .bShowAcrossTimeframes Then
                    tPoint1.dX = oDP.ConvertDateToTBO(.dX1, oDP.Periodicity, oDP.Compression)
                    tPoint1.dY = .fY1
                    tPoint2.dX = oDP.ConvertDateToTBO(.dX2, oDP.Periodicity, oDP.Compression)
                    tPoint2.dY = .fY2
                Else
                    tPoint1.dX = oDP.ConvertDateToTBO(.dX1, .nPeriod, .nCompression)
                    tPoint1.dY = .fY1
                    tPoint2.dX = oDP.ConvertDateToTBO(.dX2, .nPeriod, .nCompression)
                    tPoint2.dY = .fY2
                End If

                bIn1 = PointInRect(tPoint1, tRectMin, tRectMax, True)
                bIn2 = PointInRect(tPoint2, tRectMin, tRectMax, True)
                ' When both endpoints fall outside the rectangle, a channel from a different
                ' timeframe is kept (False) and one from the same timeframe is reported outdated.
                If Not (bIn1 Or bIn2) Then
                    If moSettings.nPeriod <> oDP.Periodicity OrElse moSettings.nCompression <> oDP.Compression Then
                        Return False
                    End If
                    Return True
                End If

            End With

            ' Clip the line to the rectangle
            If Not IntersectLineRect(tPoint1, tPoint2, tRectMin, tRectMax, tCross1, tCross2) Then
                If moSettings.nPeriod <> oDP.Periodicity OrElse moSettings.nCompression <> oDP.Compression Then
                    Return False
                End If
                Return True
            End If

            ' The clipped crossing points replace the stored dates and prices. X is truncated to a
            ' whole TBO position before it is converted back to a date.
            With moSettings
                If .bShowAcrossTimeframes Then
                    .dX1 = oDP.ConvertTBOToDate(CInt(tCross1.dX), oDP.Periodicity, oDP.Compression)
                    .dX2 = oDP.ConvertTBOToDate(CInt(tCross2.dX), oDP.Periodicity, oDP.Compression)
                Else
                    .dX1 = oDP.ConvertTBOToDate(CInt(tCross1.dX), .nPeriod, .nCompression)
                    .dX2 = oDP.ConvertTBOToDate(CInt(tCross2.dX), .nPeriod, .nCompression)
                End If
                .fY1 = CSng(tCross1.dY)
                .fY2 = CSng(tCross2.dY)
            End With

            Return False

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Starts a drag. Any drag still in progress is finished through MouseUp first, then the hit
    ''' point is recorded along with a snapshot of the endpoints.
    ''' </summary>
    Public Overrides Function MouseDown(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, _
                                         ByVal fX As Single, ByVal fY As Single, _
                                         ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean

        Dim sNativeInfo As String = String.Empty

        Try


            Dim nSel As enuSelect


            mfOri_X = fOri_X
            mfOri_Y = fOri_Y
            mfWidth = fWidth
            mfHeight = fHeight

            ' Reset graph if we MouseDown when we're already in input:
            If (moPCD Is Nothing Or moDP Is Nothing) Then Exit Function
            If mbMouseIn Then
                MouseUp(nButton, nShift, fX, fY, fOri_X, fOri_Y, fWidth, fHeight)
                mbMouseIn = False
            End If

            ' Hit-tests before any state changes. For a channel that has not been placed, this
            ' yields point 2, so the drag stretches the second endpoint away from the click.
            nSel = DoSelection(fX, fY, fOri_X, fOri_Y, fWidth, fHeight)

            ' Set independent coordinates and
            ' move to actual value
            If (nButton And 1) Then
                mfX1Orig = mfX1
                mfX2Orig = mfX2
                mfY1Orig = mfY1
                mfY2Orig = mfY2

                mnSelect = nSel
                mbMouseIn = (mnSelect <> enuSelect.enuSelectNone)
                mfX = moPCD.XDevToUser(fX, mlScale)
                mfY = moPCD.YDevToUser(fY, mlScale)

                ' Start new line (if can be drawn)
                If Not mbRealLine Then
                    mbRealLine = True
                    mfX1 = mfX
                    mfX2 = mfX
                    mfY1 = mfY
                    mfY2 = mfY
                End If
            End If

            MouseDown = (nSel <> enuSelect.enuSelectNone)
            ' Goes through the property setter, so the selection boxes are redrawn when the
            ' selection state changes.
            Selected = (nSel <> enuSelect.enuSelectNone)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Applies a drag step. Returns True while a drag is in progress and False otherwise, with no
    ''' coordinates changed when there is no drag.
    ''' </summary>
    Public Overrides Function MouseMove(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, _
                                         ByVal fX As Single, ByVal fY As Single, _
                                         ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean

        Dim sNativeInfo As String = String.Empty

        Try


            Dim fUser_X As Single
            Dim fUser_Y As Single

            Dim bMagnet As Boolean

            If (Not mbMouseIn) Or _
                (moPCD Is Nothing) Or _
                (moDP Is Nothing) Then Exit Function

            MouseMove = True

            ' Price magnet snapping is passed on only when a single endpoint is being dragged,
            ' never when the whole channel moves.
            bMagnet = (moPCD.PriceMagnet And _
                       ((mnSelect = enuSelect.enuSelectPoint1) Or _
                        (mnSelect = enuSelect.enuSelectPoint2)))

            moPCD.PointDevToUser(fX, fY, fUser_X, fUser_Y, bMagnet, mlScale)

            Select Case mnSelect
                Case enuSelect.enuSelectPoint1
                    mfX1 = fUser_X
                    mfY1 = fUser_Y

                Case enuSelect.enuSelectPoint2
                    mfX2 = fUser_X
                    mfY2 = fUser_Y

                ' Moves both endpoints by the same delta, which keeps the channel's width and
                ' slope. For example, with mfX at 10 and the pointer at 12, both X values increase
                ' by 2.
                Case enuSelect.enuSelectAll
                    mfX1 += fUser_X - mfX
                    mfY1 += fUser_Y - mfY
                    mfX2 += fUser_X - mfX
                    mfY2 += fUser_Y - mfY

            End Select

            ' Saved so that the next whole-channel step measures its delta from this position.
            mfX = fUser_X
            mfY = fUser_Y

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Ends a drag and returns True; it returns False when no drag was in progress. GraphChange is
    ''' raised only if an endpoint differs from the snapshot taken on MouseDown.
    ''' </summary>
    Public Overrides Function MouseUp(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, _
                                         ByVal fX As Single, ByVal fY As Single, _
                                         ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean

        Dim sNativeInfo As String = String.Empty

        Try


            If (Not mbMouseIn) Or _
                (moPCD Is Nothing) Or _
                (moDP Is Nothing) Then Exit Function

            ' mbMouseIn is still True here, so this Draw uses the XOR pen to remove the drag image
            ' before the final draw.
            Draw(mfOri_X, mfOri_Y, mfWidth, mfHeight, 0, 0)
            mbMouseIn = False

            ' The actual coordinates should be timestamps, so:
            ' Set to a normalized extent
            mfX1 = CSng(Round(mfX1))
            mfX2 = CSng(Round(mfX2))
            ' mbMouseIn is now False, so this Draw uses the copy pen and also recomputes Y and the
            ' channel offsets from the snapped range.
            Draw(mfOri_X, mfOri_Y, mfWidth, mfHeight, 0, 0)


            ' Done working with this one.
            mnSelect = enuSelect.enuSelectNone

            If (mfX1Orig <> mfX1) Or (mfX2Orig <> mfX2) Or (mfY1Orig <> mfY1) Or (mfY2Orig <> mfY2) Then
                moPCD.GraphChange(Me)
            End If

            MouseUp = True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Returns the class label followed by the data symbol, or only the label when there is no
    ''' data.
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get

            Dim sNativeInfo As String = String.Empty

            Try

                Dim sName As String = "CDrawRegressionChannel: "
                If moDP IsNot Nothing Then
                    sName &= moDP.Symbol
                End If
                Name = sName

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
    End Property

    Public Overrides Property Selected() As Boolean
        Get

            Dim sNativeInfo As String = String.Empty

            Try

                Selected = mbSelected

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
        Set(ByVal Value As Boolean)

            Dim bChanged As Boolean


            bChanged = (mbSelected <> Value)
            mbSelected = Value
            ' DrawSelection draws the boxes with the copy pen unless a drag is in progress; the
            ' setter itself does not erase boxes when the channel is deselected.
            If bChanged Then DrawSelection()

        End Set
    End Property

    ''' <summary>
    ''' Same id scheme as GetProperties. Ids 103 and 104 take dates and are ignored when there is no
    ''' data. Only changing the across-timeframes flag (-9992) notifies the picture.
    ''' </summary>
    Public Overrides Sub SetProperties(ByVal nPropId As Short, ByVal Value As Object)

        Dim sNativeInfo As String = String.Empty

        Try


            Dim bChanged As Boolean

            Select Case nPropId

                Case 100
                    moSettings.lLineStyle = CType(Value, Integer)

                Case 101
                    moSettings.lLineWidth = CType(Value, Integer)

                Case 102
                    moSettings.lColor = CType(Value, Integer)

                Case 103
                    If moDP IsNot Nothing Then mfX1 = ConvertDateToTBO(CDate(Value), moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)

                Case 104
                    If moDP IsNot Nothing Then mfX2 = ConvertDateToTBO(CDate(Value), moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)

                Case 105
                    mfY1 = CType(Value, Single)

                Case 106
                    mfY2 = CType(Value, Single)

                Case 107
                    moSettings.lTag = CInt(Value)

                Case -9996
                    moSettings.GraphType = CType(Value, enuGraphType)

                Case -9999
                    moSettings.nChartZone = CType(Value, enuPCDChartZone)

                Case -9998
                    moSettings.nPeriod = CType(Value, enuPeriodicity)

                Case -9997
                    moSettings.nCompression = CType(Value, Short)

                Case -9993
                    moSettings.sTPExchange = CStr(Value)

                Case -9992
                    moSettings.bShowAcrossTimeframes = CType(Value, Boolean)
                    bChanged = True

            End Select

            If bChanged And (moPCD IsNot Nothing) Then moPCD.GraphChange(Me)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Loads settings. Coordinates are restored only for a placed channel with data and both dates
    ''' set; otherwise Initialize restores them later.
    ''' </summary>
    Public Overrides Sub SetSettings(ByVal oValue() As Byte)

        Dim sNativeInfo As String = String.Empty

        Try

            moSettings.LoadFromBinary(oValue)
            mbRealLine = (moSettings.nRealLine <> 0)

            If (mbRealLine) And CBool((Not moDP Is Nothing)) And CBool((Not moSettings.dX1 = Date.FromOADate(0))) And CBool((Not moSettings.dX2 = Date.FromOADate(0))) Then
                mfX1 = ConvertDateToTBO(moSettings.dX1, moDP, moSettings.bShowAcrossTimeframes, CType(moSettings.nPeriod, Integer), moSettings.nCompression)
                mfX2 = ConvertDateToTBO(moSettings.dX2, moDP, moSettings.bShowAcrossTimeframes, CType(moSettings.nPeriod, Integer), moSettings.nCompression)
                mfY1 = moSettings.fY1
                mfY2 = moSettings.fY2
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    Public Overrides Sub SetTag(ByVal oValue As Object)

        Dim sNativeInfo As String = String.Empty

        Try

            moSettings.lTag = CInt(oValue)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    Public Overrides ReadOnly Property Type() As enuGraphType
        Get

            Dim sNativeInfo As String = String.Empty

            Try

                Type = enuGraphType.enuGraphTypeRegressionChannel

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
    End Property


    ''' <summary>
    ''' Returns True when the point lies on one of the channel's three lines. Passing False for
    ''' bBoxes means the endpoint boxes alone do not count as a hit.
    ''' </summary>
    Public Overrides Function Delete(ByVal fX As Single, ByVal fY As Single, _
                                      ByVal fOri_X As Single, ByVal fOri_Y As Single, _
                                      ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        Dim sNativeInfo As String = String.Empty

        Try


            ' Check if relevant here and from the base
            If (moPCD Is Nothing) Or (moDP Is Nothing) Then Exit Function
            ' Without a placed channel, DoSelection returns point 2, so this returns True.
            Delete = (DoSelection(fX, fY, fOri_X, fOri_Y, fWidth, fHeight, False) <> enuSelect.enuSelectNone)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function


    Public Overrides Function DoSettings(ByVal oParent As Object) As Boolean

        Dim sNativeInfo As String = String.Empty

        Try

            ' The channel is configured through the trend line settings form. The result is read
            ' before the form is disposed.
            Dim oSet As New frmTrendLineSet

            oSet.Initialize(Me, moPCD)
            oSet.Text = TL("Regression Channel Study Settings")

            oSet.ShowDialog()
            DoSettings = oSet.SettingsChanged
            oSet.Dispose()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Draws a 6-pixel box around each endpoint in device units, then restores the picture's draw
    ''' mode, line style and line width.
    ''' </summary>
    Private Sub DrawSelection()


        Dim fDevX1 As Single
        Dim fDevY1 As Single
        Dim fDevX2 As Single
        Dim fDevY2 As Single

        Dim nDrawMode As enuPCDDrawMode
        Dim nLineStyle As enuLineStyle
        Dim nLineWidth As Short

        ' Draw a small "x" on both the start and end point
        ' when selected.

        fDevX1 = moPCD.XUserToDev(mfX1, mlScale)
        fDevY1 = moPCD.YUserToDev(mfY1, mlScale)
        fDevX2 = moPCD.XUserToDev(mfX2, mlScale)
        fDevY2 = moPCD.YUserToDev(mfY2, mlScale)

        ' Store and restore:
        nDrawMode = moPCD.DrawMode
        nLineStyle = moPCD.LineStyle
        nLineWidth = moPCD.LineWidth

        moPCD.DrawMode = CType(IIf(mbMouseIn, enuPCDDrawMode.enuDrawXorPen, enuPCDDrawMode.enuDrawCopyPen), enuPCDDrawMode)
        moPCD.LineStyle = enuLineStyle.enuLineStyleSolid
        moPCD.LineWidth = CType(1, Short)

        moPCD.ForeColor = moSettings.lColor
        moPCD.DrawScale = 0

        ' Start point:
        moPCD.Line(CType(enuLineFlags.B, Short), fDevX1 - 3, fDevY1 - 3, _
                    fDevX1 + 3, fDevY1 + 3, _
                    HighLightColor(moPCD.BackColor))
        ' The box at the end point is skipped when the settings' graph type is Support, which can
        ' be set through property -9996.
        If (moSettings.GraphType <> enuGraphType.enuGraphTypeSupport) Then
            ' End point:
            moPCD.Line(CType(enuLineFlags.B, Short), fDevX2 - 3, fDevY2 - 3, _
                        fDevX2 + 3, fDevY2 + 3, _
                        HighLightColor(moPCD.BackColor))
        End If

        ' Restore
        moPCD.LineStyle = nLineStyle
        moPCD.LineWidth = nLineWidth
        moPCD.DrawMode = nDrawMode

    End Sub

    ''' <summary>
    ''' Takes only the appearance values and the across-timeframes flag from a default settings
    ''' blob. Geometry, timeframe and tag in moSettings are left as they are.
    ''' </summary>
    Private Sub SetDefaultSettings(ByRef abySettings() As Byte)

        Dim oTempSettings As New CDrawSettingsRegressionChannel

        oTempSettings.LoadFromBinary(abySettings)

        With moSettings
            .lColor = oTempSettings.lColor
            .lLineStyle = oTempSettings.lLineStyle
            .lLineWidth = oTempSettings.lLineWidth

            .bShowAcrossTimeframes = oTempSettings.bShowAcrossTimeframes
        End With

    End Sub

    ''' <summary>
    ''' Hit-tests a device point against the channel. Point 1's box is checked before point 2's, so
    ''' where the boxes overlap point 1 is chosen. Any line hit selects the whole channel.
    ''' </summary>
    Private Function DoSelection(ByVal x As Single, ByVal y As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single, Optional ByRef bBoxes As Boolean = True) As enuSelect

        Dim fDevX1 As Single
        Dim fDevY1 As Single
        Dim fDevX2 As Single
        Dim fDevY2 As Single

        Dim fDevDYHigh1 As Single
        Dim fDevDYHigh2 As Single
        Dim fDevDYLow1 As Single
        Dim fDevDYLow2 As Single

        Dim fOri_X2 As Single
        Dim fOri_Y2 As Single

        DoSelection = enuSelect.enuSelectNone

        ' Until a channel has been placed, every point counts as a hit on point 2, even outside
        ' the frame.
        If Not mbRealLine Then
            DoSelection = enuSelect.enuSelectPoint2
            Exit Function
        End If


        ' Convert the points to current conditions
        fDevX1 = moPCD.XUserToDev(mfX1, mlScale)
        fDevY1 = moPCD.YUserToDev(mfY1, mlScale)
        fDevX2 = moPCD.XUserToDev(mfX2, mlScale)
        fDevY2 = moPCD.YUserToDev(mfY2, mlScale)

        ' The outer lines use the offsets from the last Draw; before any Draw they are zero and
        ' lie on the centre line.
        fDevDYHigh1 = moPCD.YUserToDev(mfDHigh + mfY1, mlScale)
        fDevDYHigh2 = moPCD.YUserToDev(mfDHigh + mfY2, mlScale)
        fDevDYLow1 = moPCD.YUserToDev(mfY1 - mfDLow, mlScale)
        fDevDYLow2 = moPCD.YUserToDev(mfY2 - mfDLow, mlScale)

        ' Check if x,y inside frame:
        fOri_X2 = fOri_X + fWidth
        fOri_Y2 = fOri_Y + fHeight
        If (x >= Min(fOri_X, fOri_X2)) And (x <= Max(fOri_X, fOri_X2)) And _
            (y >= Min(fOri_Y, fOri_Y2)) And (y <= Max(fOri_Y, fOri_Y2)) Then

            ' Check point1, within 3 pixels:
            If bBoxes And (Abs(x - fDevX1) <= 3) And (Abs(y - fDevY1) <= 3) Then
                DoSelection = enuSelect.enuSelectPoint1
            ElseIf bBoxes And (Abs(x - fDevX2) <= 3) And (Abs(y - fDevY2) <= 3) Then
                ' Check point2, within 3 pixels:
                DoSelection = enuSelect.enuSelectPoint2
            ElseIf PointOnSegment(x, y, fDevX1, fDevY1, fDevX2, fDevY2, 4) OrElse _
                PointOnSegment(x, y, fDevX1, fDevDYHigh1, fDevX2, fDevDYHigh2, 4) OrElse _
                PointOnSegment(x, y, fDevX1, fDevDYLow1, fDevX2, fDevDYLow2, 4) _
                Then
                ' Check main line!
                ' Check on line (within 4 pixels); true on all lines in
                ' plotted channel:
                DoSelection = enuSelect.enuSelectAll
            End If

        End If

    End Function

    ''' <summary>
    ''' Fits closing prices over the records between the two X positions, with X values 1 to N. It
    ''' returns the fitted values at both ends and the largest deviation of any high or low from the
    ''' line.
    ''' </summary>
    Private Sub CalculateRegressionLines(ByRef fY1 As Single, ByRef fY2 As Single, _
                                         ByRef fHighVal As Single, ByRef fLowVal As Single)

        Dim fRegIntercept As Single
        Dim fRegSlope As Single
        Dim fRegDenominator As Single
        Dim fRegNumerator As Single
        Dim fOldX As Single
        Dim fYStart As Single
        Dim fYEnd As Single
        Dim nXMult As Single
        Dim nDev As Single
        Dim nYVal As Single
        Dim nXSq As Double
        Dim nXY As Double
        Dim nSumX As Double
        Dim nSumY As Double
        Dim nNumRecs As Integer

        Dim nLoop As Integer
        Dim nCount As Integer

        Dim nStartRec As Integer
        Dim nEndRec As Integer

        nStartRec = moDP.FindRecordByTBO(CInt(mfX1))
        nEndRec = moDP.FindRecordByTBO(CInt(mfX2))
        ' Positions that find no record fall back to record 0. If both ends then map to the same
        ' record, the outputs are left as they were passed in.
        If nStartRec < 0 Then
            nStartRec = 0
        End If
        If nEndRec < 0 Then
            nEndRec = 0
        End If
        If nStartRec = nEndRec Then Exit Sub

        If nStartRec >= moDP.NumRec Then
            nStartRec = moDP.NumRec - 1
        End If
        If nEndRec >= moDP.NumRec Then
            nEndRec = moDP.NumRec - 1
        End If
        ' After the indices are clamped to the last record, a start past the end collapses to a
        ' single record (N = 1). The denominator is then 0 and the fit is a flat line through that
        ' record's close.
        If nStartRec > nEndRec Then nEndRec = nStartRec

        ' NumRecords and subdivisions
        nNumRecs = nEndRec - nStartRec + 1

        'first loop to get basic regression values
        For nCount = 1 To nNumRecs
            'Slope & Intercept Formulas
            nLoop = nStartRec + nCount - 1

            nSumX = nSumX + nCount
            nSumY = nSumY + moDP.Close(nLoop)

            nXSq = nXSq + (nCount * nCount)

            nXY = nXY + (moDP.Close(nLoop) * nCount)
        Next nCount


        ' Numerator is sum XY minus sum X times sum Y over N, and denominator is sum X squared
        ' minus (sum X) squared over N. In the example these are 76 - 72 = 4 and 14 - 12 = 2.
        fRegNumerator = CType(IIf(nNumRecs <> 0, nXY - (nSumX * nSumY) / nNumRecs, 0), Single)
        fRegDenominator = CType(IIf(nNumRecs <> 0, nXSq - (nSumX * nSumX) / nNumRecs, 0), Single)

        ' Slope is the numerator over the denominator, with 0 as the alternative when the
        ' denominator is 0. Intercept is (sum Y - slope times sum X) / N. The example gives a
        ' slope of 2 and an intercept of (36 - 12) / 3 = 8.
        fRegSlope = TIIf(fRegDenominator <> 0, fRegNumerator / fRegDenominator, 0)
        fRegIntercept = CType(IIf(nNumRecs <> 0, (nSumY - (fRegSlope * nSumX)) / nNumRecs, 0), Single)


        ' The fit is evaluated at X = 1 and X = N; the example gives 10 and 14.
        fYStart = ((1 * fRegSlope) + fRegIntercept)         'Y value of the start point
        fYEnd = ((nNumRecs * fRegSlope) + fRegIntercept)     'Y value of the end point

        nXMult = nNumRecs - 1        'How far on X axis
        fOldX = 0
        If nXMult <> 0 Then
            ' Step per record along the line; the example gives (14 - 10) / 2 = 2. A single record
            ' keeps the step at 0.
            fOldX = (fYEnd - fYStart) / nXMult       'get slopes x2 and x1 (increment)
        End If


        'now to get the distance in dy to the farthest point: high or low
        nCount = 0                   'counts the populations of records
        nDev = 0                     'current maximum deviation
        ' Walks the same records again, comparing each high above the line and each low below it
        ' against one running maximum. For example, a high of 15 over a line value of 12 gives a
        ' deviation of 3.
        For nLoop = nStartRec To nEndRec
            nCount = nCount + 1       'increment record count (gives us x val)
            nYVal = fYStart + (fOldX * (nCount - 1))     'getting y val

            If Abs(moDP.High(nLoop) - nYVal) > nDev Then
                nDev = Abs(moDP.High(nLoop) - nYVal)
            End If
            If Abs(nYVal - moDP.Low(nLoop)) > nDev Then
                nDev = Abs(nYVal - moDP.Low(nLoop))
            End If
        Next nLoop

        fY1 = fYStart
        fY2 = fYEnd
        ' One deviation is used for both sides, so the upper and lower lines are always the same
        ' distance from the centre line.
        fHighVal = nDev
        fLowVal = nDev

    End Sub

    ''' <summary>
    ''' Values stored in mnSelect and returned by DoSelection. None means no hit, the point values
    ''' mean a single endpoint, and All means the whole channel moves.
    ''' </summary>
    Private Enum enuSelect
        enuSelectNone = 0
        enuSelectPoint1 = 1
        enuSelectPoint2 = 2
        enuSelectAll = 3
    End Enum

#End Region

    Public Sub New()
        MyBase.New()
        ' Settings must exist before any other member runs, because nearly every method reads
        ' them.
        moSettings = New CDrawSettingsRegressionChannel()
    End Sub

End Class
