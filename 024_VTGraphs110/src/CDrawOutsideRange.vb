' Implements an interactive chart tool drawn as a rectangle between two corner points, with two
' solid horizontal range lines inside it and four dashed guide lines between each range line and
' its nearer edge. Mouse events drive it. MouseDown hit-tests with DoSelection and records which
' part is grabbed, MouseMove shifts the chosen corner, range line or whole shape in user units,
' and MouseUp erases the XOR rubber-band image, rounds the X values and redraws with a copy pen.
' Geometry lives in the mf fields as TBO and price values, while moSettings carries the style, the
' timeframe and the date/price form that GetSettings, SetSettings and Initialize convert to and
' from. Initialize must run before drawing or mouse handling, because Draw and the mouse handlers
' exit early while moPCD or moDP is Nothing.
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' Exposed to COM with fixed class and interface GUIDs, so the public members here form a
''' COM-visible interface.
''' </summary>
<ComClass("C657152F-CCE2-482A-87F7-5503DB3FFE32", "447095D2-5745-4ABB-BB6F-EBBAC8EF347A")>
Public Class CDrawOutsideRange
  Inherits CGraphBase

  ''' <summary>
  ''' Drawing surface handed in by Initialize. It is used for coordinate conversion, drawing,
  ''' palette and defaults, and it is told about edits through GraphChange.
  ''' </summary>
  Private moPCD As IOTPicture
  ''' <summary>
  ''' Part being dragged. It is set on a left-button MouseDown and reset to enuSelectNone on
  ''' MouseUp, and MouseMove switches on it.
  ''' </summary>
  Private mnSelect As enuSelect
  Private mbSelected As Boolean
  ''' <summary>
  ''' False until the tool has been placed on the chart. While it is False, DoSelection treats any
  ''' point as the bottom-right handle, so the first click creates the shape. It is stored as
  ''' nRealLine and can also be set through enuGraphActive.
  ''' </summary>
  Private mbRealLine As Boolean
  ''' <summary>
  ''' True while a drag is in progress. It makes Draw and DrawSelection use the XOR pen, so drawing
  ''' the same image twice removes it, and it gates MouseMove and MouseUp.
  ''' </summary>
  Private mbMouseIn As Boolean
  Private moSettings As CDrawSettingsOutsideRange
  ''' <summary>
  ''' Corner coordinates in user units, with X as TBO values and Y as prices. Corner 1 is grabbed
  ''' through enuSelectPointTopLeft and corner 2 through enuSelectPointBottomRight.
  ''' </summary>
  Private mfX1 As Single
  Private mfX2 As Single
  Private mfY1 As Single
  Private mfY2 As Single
  ''' <summary>
  ''' Prices of the two range lines. MouseMove's range-line drags keep mfYR1 between mfYR2 and mfY1,
  ''' and mfYR2 between mfY2 and mfYR1, each at least fMinSpacing away.
  ''' </summary>
  Private mfYR1 As Single
  Private mfYR2 As Single
  ''' <summary>
  ''' Snapshot of the geometry taken on a left-button MouseDown. MouseUp compares against it to
  ''' decide whether to call GraphChange.
  ''' </summary>
  Private mfX1Orig As Single
  Private mfX2Orig As Single
  Private mfY1Orig As Single
  Private mfY2Orig As Single
  Private mfYR1Orig As Single
  Private mfYR2Orig As Single
  ''' <summary>
  ''' Last accepted mouse position in user units. MouseMove moves by the difference from this point
  ''' and updates it only after a step is accepted, so rejected steps add up into the next accepted
  ''' one.
  ''' </summary>
  Private mfX As Single
  Private mfY As Single
  ''' <summary>
  ''' Plot area from the last Draw or MouseDown call. MouseUp reuses it to redraw without being
  ''' passed it.
  ''' </summary>
  Private mfOri_X As Single
  Private mfOri_Y As Single
  Private mfWidth As Single
  Private mfHeight As Single
  Private mfMinHeight As Single
  ''' <summary>
  ''' Set on the first mouse release, when a band is assigned through SetProperties, or when a
  ''' placed tool is restored. After that the bands keep their own values.
  ''' </summary>
  Private mbInit As Boolean

  ''' <summary>
  ''' Hit-test results. DoSelection checks the handles in this order and falls back to enuSelectAll
  ''' for a point inside the rectangle.
  ''' </summary>
  Private Enum enuSelect
    enuSelectNone = 0
    enuSelectPointTopLeft
    enuSelectPointBottomRight
    enuSelectPointRange1
    enuSelectPointRange2
    enuSelectAll
  End Enum

  ''' <summary>
  ''' Handles are drawn first when the tool is selected. A zero-size shape, such as the one left
  ''' right after the first click, then draws nothing more.
  ''' </summary>
  Public Overrides Sub Draw(ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal nStartRec As Integer, ByVal nEndRec As Integer)
    Dim sNativeTrace As String = String.Empty

    Try
      Dim fX(10) As Single, fY(10) As Single
      Dim nPCDDrawMode As enuPCDDrawMode
      Dim nStyle As enuLineStyle
      Dim i As Integer

      ' Nothing is drawn without a surface, a data object, or any records in moDP.
      If moPCD Is Nothing Or moDP Is Nothing OrElse moDP.NumRec = 0 Then Exit Sub

      mfOri_X = fOri_X
      mfOri_Y = fOri_Y
      mfWidth = fWidth
      mfHeight = fHeight

      If mbSelected Then DrawSelection()

      If mfX1 = mfX2 And mfY1 = mfY2 Then Exit Sub

      ' The surface's draw mode is saved here and put back after drawing.
      nPCDDrawMode = moPCD.DrawMode
      nStyle = moSettings.nStyle

      ' XOR while dragging, so the next Draw with the same geometry erases this image. The copy
      ' pen is used otherwise.
      moPCD.DrawMode = IIf(mbMouseIn, enuPCDDrawMode.enuDrawXorPen, enuPCDDrawMode.enuDrawCopyPen)
      ' Lines are given in user units and drawn at mlScale. DrawScale is set back to 0 at the end.
      moPCD.DrawScale = mlScale

      moPCD.ForeColor = moSettings.nColor
      moPCD.LineStyle = nStyle
      moPCD.LineWidth = moSettings.nWidth

      ' Five points close the rectangle (corner 1, across, down, back and corner 1 again), so the
      ' loop below draws four edges.
      fX(0) = mfX1
      fX(1) = mfX2
      fX(2) = mfX2
      fX(3) = mfX1
      fX(4) = mfX1

      fY(0) = mfY1
      fY(1) = mfY1
      fY(2) = mfY2
      fY(3) = mfY2
      fY(4) = mfY1

      For i = 0 To 3
        moPCD.LineIntoMargin(0, fX(i), fY(i), fX(i + 1), fY(i + 1), moSettings.nColor)
      Next

      ' Until mbInit is set, the range lines follow the corners at 45% of the height inward from
      ' each edge. Example: mfY1 = 100 and mfY2 = 80 give a height of 20, so mfYR1 = 100 - 9 = 91
      ' and mfYR2 = 80 + 9 = 89.
      If Not mbInit Then
        mfYR1 = (mfY1 - Math.Abs(mfY1 - mfY2) * 0.45)
        mfYR2 = (mfY2 + Math.Abs(mfY1 - mfY2) * 0.45)
      End If

      moPCD.LineIntoMargin(0, mfX1, mfYR1, mfX2, mfYR1, moSettings.nColor)
      moPCD.LineIntoMargin(0, mfX1, mfYR2, mfX2, mfYR2, moSettings.nColor)

      ' Dashed guides: a horizontal line midway between each edge and its range line, and a
      ' vertical line at the middle X spanning that gap. With the numbers above, the horizontal
      ' guides sit at 95.5 and 84.5.
      moPCD.LineStyle = enuLineStyle.enuLineStyleDash
      moPCD.LineIntoMargin(0, mfX1, (mfY1 + mfYR1) / 2, mfX2, (mfY1 + mfYR1) / 2, moSettings.nColor)
      moPCD.LineIntoMargin(0, (mfX1 + mfX2) / 2, mfY1, (mfX1 + mfX2) / 2, mfYR1, moSettings.nColor)
      moPCD.LineIntoMargin(0, mfX1, (mfY2 + mfYR2) / 2, mfX2, (mfY2 + mfYR2) / 2, moSettings.nColor)
      moPCD.LineIntoMargin(0, (mfX1 + mfX2) / 2, mfYR2, (mfX1 + mfX2) / 2, mfY2, moSettings.nColor)

      moPCD.DrawScale = 0
      moPCD.DrawMode = nPCDDrawMode
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeTrace)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeTrace)
    End Try
  End Sub

  ''' <summary>
  ''' The points that place the graph, as X (TBO) and Y (price) pairs.
  ''' </summary>
  Private Function GraphPoints() As Single()
    ' Four pairs: corner 1, corner 2, then the two range-line handle points, which sit at corner
    ' 2's X as in DrawSelection.
    Return New Single() {mfX1, mfY1, mfX2, mfY2, mfX2, mfYR1, mfX2, mfYR2}
  End Function

  ''' <summary>
  ''' Dates are converted from the stored TBO through ConvertTBOToDate with the tool's own timeframe
  ''' settings, and Now is returned when moDP is not set. An unknown ID gives 0.
  ''' </summary>
  Public Overrides Function GetProperties(ByVal nPropId As Short) As Object
    Dim sNativeTrace As String = String.Empty
    Dim oProp As Object

    Try

      Select Case nPropId
        Case enuOutRangeProp.enuLinePropStyle
          oProp = moSettings.nStyle

        Case enuOutRangeProp.enuLinePropWidth
          oProp = moSettings.nWidth

        Case enuOutRangeProp.enuLinePropColor
          oProp = moSettings.nColor

        Case enuOutRangeProp.enuLinePropDate1
          If moDP IsNot Nothing Then
            oProp = ConvertTBOToDate(mfX1, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
          Else
            oProp = Now
          End If

        Case enuOutRangeProp.enuLinePropDate2
          If moDP IsNot Nothing Then
            oProp = ConvertTBOToDate(mfX2, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
          Else
            oProp = Now
          End If

        Case enuOutRangeProp.enuLinePropPrice1
          oProp = mfY1

        Case enuOutRangeProp.enuLinePropPrice2
          oProp = mfY2

        Case enuOutRangeProp.enuLinePropPriceR1
          oProp = mfYR1

        Case enuOutRangeProp.enuLinePropPriceR2
          oProp = mfYR2

        Case enuOutRangeProp.enuLinePropTag
          oProp = moSettings.lTag

        Case enuGraphProp.enuGraphType
          oProp = moSettings.GraphType

        Case enuGraphProp.enuGraphPropChartZone
          oProp = moSettings.nChartZone

        Case enuGraphProp.enuGraphPropDataPeriod
          oProp = moSettings.nPeriod

        Case enuGraphProp.enuGraphPropDataCompression
          oProp = moSettings.nCompression

        Case enuGraphProp.enuGraphTPExchange
          oProp = moSettings.sTPExchange

        Case enuGraphProp.enuGraphPropShowAcrossAllTimeframes
          oProp = moSettings.bShowAcrossTimeframes

        Case enuOutRangeProp.enuGraphPoints
          oProp = GraphPoints()

        Case Else
          oProp = 0
      End Select

      Return oProp
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeTrace)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeTrace)
    End Try
  End Function

  ''' <summary>
  ''' Serializes moSettings after copying the live geometry into it. An empty tool yields Nothing.
  ''' </summary>
  Public Overrides Function GetSettings() As Byte()
    Dim sNativeTrace As String = String.Empty

    Try

      If IsEmpty Then Return Nothing

      If Not moDP Is Nothing Then
        ' Dates are rewritten only when the loaded data has the tool's own periodicity and
        ' compression. Otherwise the dates already in moSettings are kept, while the prices are
        ' still updated.
        If moDP.Periodicity = moSettings.nPeriod AndAlso moDP.Compression = moSettings.nCompression Then
          moSettings.dX1 = ConvertTBOToDate(mfX1, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
          moSettings.dX2 = ConvertTBOToDate(mfX2, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
        End If
        moSettings.fY1 = mfY1
        moSettings.fY2 = mfY2
        moSettings.fYR1 = mfYR1
        moSettings.fYR2 = mfYR2
      End If
      ' Saved so that SetSettings can tell a placed tool from one that has not been drawn yet.
      moSettings.nRealLine = mbRealLine

      Return moSettings.WriteToBinary()

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeTrace)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeTrace)
    End Try
  End Function

  Public Overrides Function GetTag() As Object
    Dim sNativeTrace As String = String.Empty
    Dim nTag As Object

    Try
      nTag = moSettings.lTag
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeTrace)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeTrace)
    End Try

    Return nTag
  End Function

  ''' <summary>
  ''' A tool that is not yet placed takes its default style from the surface, or the palette's
  ''' graph-line color when there are no defaults, and adopts the data's timeframe and exchange. A
  ''' placed tool converts its stored dates back to TBO positions.
  ''' </summary>
  Public Overrides Sub Initialize(ByVal oPicture As IOTPicture, ByVal oGraphManager As IOTGraphManager, ByVal oDP As COTDPBase)
    Dim sNativeTrace As String = String.Empty
    Dim oProp As Object

    Try
      moDP = oDP
      moPCD = oPicture
      If moDP Is Nothing Then Exit Sub

      If Not mbRealLine Then
        If moPCD.GetDefaultSettings(moSettings.GraphType, oProp) Then
          SetDefaultSettings(oProp)
        Else
          moSettings.nColor = moPCD.Palette(enuPCDPalette.enuPalGraphLine)
        End If

        'not loading settings, give the ability to set date on right click
        moSettings.nPeriod = moDP.Periodicity
        moSettings.nCompression = moDP.Compression

        moSettings.sTPExchange = moDP.TradePeriodPC.Exchange
      Else
        ' Both dates must be non-zero OLE dates to restore the shape; otherwise the tool falls
        ' back to the unplaced state and waits for a new first click. This also covers SetSettings
        ' having run while moDP was still Nothing, since SetSettings then skips the conversion.
        If moSettings.dX1 <> Date.FromOADate(0) And moSettings.dX2 <> Date.FromOADate(0) Then
          mfX1 = ConvertDateToTBO(moSettings.dX1, moDP, moSettings.bShowAcrossTimeframes, CInt(moSettings.nPeriod), moSettings.nCompression)
          mfX2 = ConvertDateToTBO(moSettings.dX2, moDP, moSettings.bShowAcrossTimeframes, CInt(moSettings.nPeriod), moSettings.nCompression)
          mfY1 = moSettings.fY1
          mfY2 = moSettings.fY2
          mfYR1 = moSettings.fYR1
          mfYR2 = moSettings.fYR2
          mbInit = True
        Else
          mbRealLine = False
        End If
      End If
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeTrace)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeTrace)
    End Try
  End Sub

  Public Overrides ReadOnly Property IsEmpty() As Boolean
    Get
      Dim sNativeTrace As String = String.Empty

      Try
        ' True only when moDP is set, the tool is not selected, and either corner has a
        ' non-positive X or both corners coincide. With moDP Nothing it reports False.
        Return (Not moDP Is Nothing) And (Not mbSelected And (mfX1 <= 0 Or mfX2 <= 0 Or (mfX1 = mfX2 And mfY1 = mfY2)))
      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeTrace)
        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeTrace)
      End Try
    End Get
  End Property

  ''' <summary>
  ''' Starts an interaction and returns whether the point hit the tool. The plot area is stored
  ''' first, so a nested MouseUp and later redraws can use it.
  ''' </summary>
  Public Overrides Function MouseDown(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
    Dim bFound As Boolean
    Dim sNativeTrace As String = String.Empty
    Dim nSelect As enuSelect

    Try
      mfOri_X = fOri_X
      mfOri_Y = fOri_Y
      mfWidth = fWidth
      mfHeight = fHeight

      ' Returns False without a surface or data, because Exit Function skips Return bFound and
      ' leaves the default value.
      If moPCD Is Nothing Or moDP Is Nothing Then Exit Function

      ' A drag still open from an earlier press is finished through MouseUp before the new hit
      ' test, so its XOR image is erased and any change is reported.
      If mbMouseIn Then
        MouseUp(nButton, nShift, fX, fY, fOri_X, fOri_Y, fWidth, fHeight)
        mbMouseIn = False
      End If

      nSelect = DoSelection(fX, fY, fOri_X, fOri_Y, fWidth, fHeight)

      ' Only the left button starts a drag. Other buttons still hit-test and update Selected.
      If CBool(nButton And enuMouseButtons.enuLeftButton) Then
        mfX1Orig = mfX1
        mfX2Orig = mfX2
        mfY1Orig = mfY1
        mfY2Orig = mfY2
        mfYR1Orig = mfYR1
        mfYR2Orig = mfYR2

        mnSelect = nSelect
        ' A drag starts only when something was hit.
        mbMouseIn = mnSelect <> enuSelect.enuSelectNone
        mfX = moPCD.XDevToUser(fX, mlScale)
        mfY = moPCD.YDevToUser(fY, mlScale)
        ' First click of a new tool: both corners start at the click point. DoSelection returns
        ' the bottom-right handle for an unplaced tool, so the following MouseMove stretches
        ' corner 2.
        If Not mbRealLine Then
          mbRealLine = True
          mfX1 = mfX
          mfX2 = mfX
          mfY1 = mfY
          mfY2 = mfY
        End If
      End If

      bFound = nSelect <> enuSelect.enuSelectNone
      ' Going through the property setter redraws the handles when the selection changes.
      Selected = nSelect <> enuSelect.enuSelectNone
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeTrace)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeTrace)
    End Try

    Return bFound
  End Function

  ''' <summary>
  ''' Applies one drag step for the part recorded in mnSelect. A step that would break the
  ''' range-line spacing leaves through Exit Function, which returns False despite bFound and keeps
  ''' mfX and mfY at the last accepted point.
  ''' </summary>
  Public Overrides Function MouseMove(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
    Dim sNativeTrace As String = String.Empty
    Dim bFound As Boolean
    Dim fX_Local As Single
    Dim fY_Local As Single
    Dim bMagnet As Boolean
    Dim fMinSpacing As Single

    Try
      If Not mbMouseIn Or moPCD Is Nothing Or moDP Is Nothing Then Exit Function

      bFound = True
      ' The magnet flag passed to PointDevToUser is set only for corner drags, and only when
      ' moPCD.PriceMagnet is on. Range-line and whole-shape drags use the raw position.
      bMagnet = moPCD.PriceMagnet And (mnSelect = enuSelect.enuSelectPointTopLeft Or mnSelect = enuSelect.enuSelectPointBottomRight)

      moPCD.PointDevToUser(fX, fY, fX_Local, fY_Local, bMagnet, mlScale)
      ' Ten device pixels expressed in price units. Example: if 10 pixels span 0.5 in price, the
      ' range-line checks below need at least 0.5 of separation.
      fMinSpacing = Math.Abs(moPCD.YDevToUser(10, mlScale) - moPCD.YDevToUser(0, mlScale))

      Select Case mnSelect
        ' A corner-1 drag moves mfYR1 by the same price step. The step is refused if mfYR1 would
        ' end up less than fMinSpacing above mfYR2.
        Case enuSelect.enuSelectPointTopLeft
          If mfYR1 + (fY_Local - mfY) >= mfYR2 + fMinSpacing Then
            mfX1 = fX_Local
            mfY1 = fY_Local
            mfYR1 += fY_Local - mfY
          Else
            Exit Function
          End If

        Case enuSelect.enuSelectPointBottomRight
          ' Mirror of the corner-1 case: corner 2 moves mfYR2 by the same step, which must leave
          ' mfYR2 more than fMinSpacing below mfYR1.
          If mfYR2 + (fY_Local - mfY) < mfYR1 - fMinSpacing Then
            mfX2 = fX_Local
            mfY2 = fY_Local
            mfYR2 += fY_Local - mfY
          Else
            Exit Function
          End If


        Case enuSelect.enuSelectPointRange1
          ' mfYR1 follows the pointer only while it stays at least fMinSpacing below mfY1 and
          ' above mfYR2. Example: mfY1 = 100, mfYR2 = 89 and a spacing of 0.5 allow 89.5 to 99.5.
          If fY_Local <= mfY1 - fMinSpacing Then
            If fY_Local >= mfYR2 + fMinSpacing Then
              mfYR1 = fY_Local
            Else
              Exit Function
            End If
          Else
            Exit Function
          End If

        Case enuSelect.enuSelectPointRange2
          ' mfYR2 is held at least fMinSpacing above mfY2 and below mfYR1.
          If fY_Local >= mfY2 + fMinSpacing Then
            If fY_Local <= mfYR1 - fMinSpacing Then
              mfYR2 = fY_Local
            Else
              Exit Function
            End If
          Else
            Exit Function
          End If

        ' Whole-shape move: every coordinate shifts by the same step, with no limits.
        Case enuSelect.enuSelectAll
          mfX1 += (fX_Local - mfX)
          mfY1 += (fY_Local - mfY)
          mfX2 += (fX_Local - mfX)
          mfY2 += (fY_Local - mfY)
          mfYR1 += (fY_Local - mfY)
          mfYR2 += (fY_Local - mfY)
      End Select

      mfX = fX_Local
      mfY = fY_Local
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeTrace)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeTrace)
    End Try

    Return bFound
  End Function

  Public Overrides Function MouseUp(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
    Dim sNativeTrace As String = String.Empty
    Dim bFound As Boolean

    Try
      ' Returns False when no drag is active.
      If Not mbMouseIn Or moPCD Is Nothing Or moDP Is Nothing Then Exit Function

      ' A newly drawn shape fixes its range lines from the final corners here, after which Draw
      ' stops recomputing them.
      If Not mbInit Then
        mfYR1 = (mfY1 - Math.Abs(mfY1 - mfY2) * 0.45)
        mfYR2 = (mfY2 + Math.Abs(mfY1 - mfY2) * 0.45)
        mbInit = True
      End If

      ' The first Draw still runs with mbMouseIn True, so the XOR pen erases the rubber-band
      ' image. The second Draw, after X is rounded to whole TBO values, paints the final shape
      ' with the copy pen. Math.Round rounds halves to even, so 12.6 becomes 13 and 12.5 becomes
      ' 12.
      Draw(mfOri_X, mfOri_Y, mfWidth, mfHeight, 0, 0)
      mbMouseIn = False
      mfX1 = CSng(Math.Round(mfX1))
      mfX2 = CSng(Math.Round(mfX2))
      Draw(mfOri_X, mfOri_Y, mfWidth, mfHeight, 0, 0)

      mnSelect = enuSelect.enuSelectNone

      ' Any moved coordinate, including a change from the rounding above, counts as an edit and is
      ' reported through GraphChange.
      If mfX1Orig <> mfX1 Or _
         mfX2Orig <> mfX2 Or _
         mfY1Orig <> mfY1 Or _
         mfY2Orig <> mfY2 OrElse _
         mfYR1Orig <> mfYR1 OrElse _
         mfYR2Orig <> mfYR2 Then
        moPCD.GraphChange(Me)
      End If

      bFound = True
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeTrace)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeTrace)
    End Try

    Return bFound
  End Function

  Public Overrides ReadOnly Property Name() As String
    Get
      Dim sNativeTrace As String = String.Empty
      Dim sName As String

      Try
        sName = "CDrawOutsideRange: "

        ' The data's symbol is appended only when moDP is set.
        If moDP IsNot Nothing Then sName &= moDP.Symbol

        Return sName
      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeTrace)
        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeTrace)
      End Try
    End Get
  End Property

  ''' <summary>
  ''' The setter writes mbSelected, which controls handle drawing and which the getter reports.
  ''' </summary>
  Public Overrides Property Selected() As Boolean
    Get
      Dim sNativeTrace As String = String.Empty

      Try
        Return mbSelected
      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeTrace)
        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeTrace)
      End Try
    End Get

    Set(ByVal Value As Boolean)
      Dim bChange As Boolean

      ' Handles are redrawn only when the value actually changes.
      bChange = mbSelected <> Value
      mbSelected = Value

      If bChange Then DrawSelection()
    End Set
  End Property

  ''' <summary>
  ''' Stores one property by ID; unknown IDs are ignored. Dates set the corner X values through
  ''' ConvertDateToTBO and are ignored while moDP is Nothing.
  ''' </summary>
  Public Overrides Sub SetProperties(ByVal nPropId As Short, ByVal Value As Object)
    Dim sNativeTrace As String = String.Empty
    Dim bChange As Boolean

    Try

      Select Case nPropId
        Case enuOutRangeProp.enuLinePropStyle
          moSettings.nStyle = CInt(Value)

        Case enuOutRangeProp.enuLinePropWidth
          moSettings.nWidth = CShort(Value)

        Case enuOutRangeProp.enuLinePropColor
          moSettings.nColor = CInt(Value)

        Case enuOutRangeProp.enuLinePropDate1    'Start
          If moDP IsNot Nothing Then
            mfX1 = ConvertDateToTBO(CType(Value, Date), moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
          End If
        Case enuOutRangeProp.enuLinePropDate2 'end
          If moDP IsNot Nothing Then
            mfX2 = ConvertDateToTBO(CType(Value, Date), moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
          End If

        Case enuOutRangeProp.enuLinePropPrice1
          mfY1 = CSng(Value)

        Case enuOutRangeProp.enuLinePropPrice2
          mfY2 = CSng(Value)

        ' Setting a range price sets mbInit, so Draw and MouseUp keep that price instead of
        ' deriving it from the corners. Setting a corner price does not set mbInit.
        Case enuOutRangeProp.enuLinePropPriceR1
          mfYR1 = CSng(Value)
          mbInit = True

        Case enuOutRangeProp.enuLinePropPriceR2
          mfYR2 = CSng(Value)
          mbInit = True

        Case enuOutRangeProp.enuLinePropTag
          moSettings.lTag = CInt(Value)

        Case enuGraphProp.enuGraphType
          moSettings.GraphType = CInt(Value)

        Case enuGraphProp.enuGraphPropChartZone
          moSettings.nChartZone = CInt(Value)

        Case enuGraphProp.enuGraphPropDataPeriod
          moSettings.nPeriod = CType(Value, enuPeriodicity)

        Case enuGraphProp.enuGraphPropDataCompression
          moSettings.nCompression = CShort(Value)

        Case enuGraphProp.enuGraphTPExchange
          moSettings.sTPExchange = CStr(Value)

        ' Only this property reports the change through GraphChange, and only when a surface is
        ' attached.
        Case enuGraphProp.enuGraphPropShowAcrossAllTimeframes
          moSettings.bShowAcrossTimeframes = CBool(Value)
          bChange = True

        ' Marks the tool as placed or unplaced, which switches DoSelection and Initialize between
        ' their two paths.
        Case enuGraphProp.enuGraphActive
          mbRealLine = CBool(Value)
      End Select

      If bChange And moPCD IsNot Nothing Then moPCD.GraphChange(Me)
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeTrace)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeTrace)
    End Try
  End Sub

  ''' <summary>
  ''' Restores the geometry only when the tool was saved as placed, moDP is set and both dates are
  ''' non-zero OLE dates. Otherwise the geometry is left to Initialize, which makes the same date
  ''' check for a placed tool.
  ''' </summary>
  Public Overrides Sub SetSettings(ByVal oValue As Byte())
    Dim sNativeTrace As String = String.Empty

    Try
      moSettings.LoadFromBinary(oValue)

      mbRealLine = CBool(moSettings.nRealLine)
      If mbRealLine And Not moDP Is Nothing And moSettings.dX1 <> Date.FromOADate(0) And moSettings.dX2 <> Date.FromOADate(0) Then
        mfX1 = ConvertDateToTBO(moSettings.dX1, moDP, moSettings.bShowAcrossTimeframes, CInt(moSettings.nPeriod), moSettings.nCompression)
        mfX2 = ConvertDateToTBO(moSettings.dX2, moDP, moSettings.bShowAcrossTimeframes, CInt(moSettings.nPeriod), moSettings.nCompression)
        mfY1 = moSettings.fY1
        mfY2 = moSettings.fY2
        mfYR1 = moSettings.fYR1
        mfYR2 = moSettings.fYR2
        mbInit = True
      End If

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeTrace)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeTrace)
    End Try
  End Sub

  Public Overrides Sub SetTag(ByVal oValue As Object)
    Dim sNativeTrace As String = String.Empty

    Try
      moSettings.lTag = CInt(oValue)
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeTrace)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeTrace)
    End Try
  End Sub

  Public Overrides ReadOnly Property Type() As enuGraphType
    Get
      Dim sNativeTrace As String = String.Empty
      Dim nType As enuGraphType

      Try
        nType = enuGraphType.enuGraphTypeOutsideRange
      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeTrace)
        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeTrace)
      End Try

      Return nType
    End Get
  End Property

  ''' <summary>
  ''' Works only on the dates and prices in moSettings. Returns True when either date lies outside
  ''' [dMinX, dMaxX], when compression is not positive, or when the corner-to-corner segment misses
  ''' the window in the tool's own timeframe. When the segment crosses the window, the stored
  ''' corners are clipped to the crossing points and the result is False.
  ''' </summary>
  Public Overrides Function IsOutdated(ByVal oDP As COTDPBase, ByVal dMinX As Date, ByVal dMaxX As Date, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single) As Boolean
    Dim sNativeTrace As String = String.Empty
    Dim bP1InRect As Boolean
    Dim bP2InRect As Boolean
    Dim tP1 As TypePoint
    Dim tP2 As TypePoint
    Dim tPoint As TypePoint
    Dim tIntersect1 As TypePoint
    Dim tIntersect2 As TypePoint

    Try
      ' The date bounds are accepted in either order.
      If dMinX > dMaxX Then
        Dim d As Date
        d = dMinX
        dMinX = dMaxX
        dMaxX = d
      End If

      ' Window corners are normalized so that tRect holds the minimums and tRect2 the maximums.
      Dim tRect As TypePoint, tRect2 As TypePoint
      tRect.dX = Math.Min(fX1, fX2)
      tRect.dY = Math.Min(fY1, fY2)
      tRect2.dX = Math.Max(fX1, fX2)
      tRect2.dY = Math.Max(fY1, fY2)

      With moSettings

        If .dX1 < dMinX Or .dX1 > dMaxX Or .dX2 < dMinX Or .dX2 > dMaxX Then Return True

        If .nCompression <= 0 Then
          Return True
        End If

        ' Across timeframes, the dates are placed in the data's own bars; otherwise they are
        ' placed in the tool's saved timeframe.
        If .bShowAcrossTimeframes Then
          tP1.dX = oDP.ConvertDateToTBO(.dX1, oDP.Periodicity, oDP.Compression)
          tP1.dY = .fY1
          tP2.dX = oDP.ConvertDateToTBO(.dX2, oDP.Periodicity, oDP.Compression)
          tP2.dY = .fY2
        Else
          tP1.dX = oDP.ConvertDateToTBO(.dX1, .nPeriod, .nCompression)
          tP1.dY = .fY1
          tP2.dX = oDP.ConvertDateToTBO(.dX2, .nPeriod, .nCompression)
          tP2.dY = .fY2
        End If


        bP1InRect = PointInRect(tP1, tRect, tRect2, True)
        bP2InRect = PointInRect(tP2, tRect, tRect2, True)

        ' A corner inside the window keeps the tool unchanged.
        If bP1InRect Or bP2InRect Then Return False

      End With

      ' Only the segment between the two corners is tested. When it misses the window, the tool is
      ' kept if its timeframe differs from the data's and is reported outdated otherwise.
      If Not IntersectLineRect(tP1, tP2, tRect, tRect2, tIntersect1, tIntersect2) Then
        If moSettings.nPeriod <> oDP.Periodicity OrElse moSettings.nCompression <> oDP.Compression Then Return False
        Return True 'Outdated if outside!
      Else
        ' The stored dates come from the intersection X values, rounded to whole TBO values by
        ' CInt, and the prices from their Y values. fYR1 and fYR2 are not changed.
        With moSettings
          If .bShowAcrossTimeframes Then
            .dX1 = oDP.ConvertTBOToDate(CInt(tIntersect1.dX), oDP.Periodicity, oDP.Compression)
            .dX2 = oDP.ConvertTBOToDate(CInt(tIntersect2.dX), oDP.Periodicity, oDP.Compression)
          Else
            .dX1 = oDP.ConvertTBOToDate(CInt(tIntersect1.dX), .nPeriod, .nCompression)
            .dX2 = oDP.ConvertTBOToDate(CInt(tIntersect2.dX), .nPeriod, .nCompression)
          End If
          .fY1 = tIntersect1.dY
          .fY2 = tIntersect2.dY
        End With
      End If

      Return False
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeTrace)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeTrace)
    End Try
  End Function

  ''' <summary>
  ''' Hit-tests without the handles, so only a point inside the rectangle counts. An unplaced tool
  ''' always reports a hit, since DoSelection returns a handle for it.
  ''' </summary>
  Public Overrides Function Delete(ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
    Dim bFound As Boolean
    Dim sNativeTrace As String = String.Empty
    Dim nSelect As enuSelect

    Try
      If moPCD Is Nothing Or moDP Is Nothing Then Exit Function

      nSelect = DoSelection(fX, fY, fOri_X, fOri_Y, fWidth, fHeight, False)
      bFound = nSelect <> enuSelect.enuSelectNone
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeTrace)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeTrace)
    End Try

    Return bFound
  End Function

  ''' <summary>
  ''' Shows the trend-line settings form titled for this tool and returns the form's SettingsChanged
  ''' flag. The form is disposed after the modal dialog closes.
  ''' </summary>
  Public Overrides Function DoSettings(ByVal oParent As Object) As Boolean
    Dim sNativeTrace As String = String.Empty
    Dim bChanged As Boolean

    Try
      Dim frmSettings As New frmTrendLineSet()

      frmSettings.Initialize(Me, moPCD)
      frmSettings.Text = TL("Outside Range Settings")
      frmSettings.ShowDialog()
      bChanged = frmSettings.SettingsChanged
      frmSettings.Dispose()
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeTrace)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeTrace)
    End Try

    Return bChanged
  End Function

  ''' <summary>
  ''' Maps a device-space point to the part of the tool under it. Points outside the plot area hit
  ''' nothing; the area is given by an origin plus a width and height that may be negative.
  ''' </summary>
  Private Function DoSelection(ByVal x As Single, ByVal y As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single, Optional ByRef bBoxes As Boolean = True) As enuSelect
    Dim tP1 As TypePoint, tP2 As TypePoint, tSelect As TypePoint
    Dim fX1 As Single, fX2 As Single, fY1 As Single, fY2 As Single, fYR1 As Single, fYR2 As Single
    Dim fOri_Y2 As Single, fOri_X2 As Single
    Dim nSelect As enuSelect

    nSelect = enuSelect.enuSelectNone

    If Not mbRealLine Then
      nSelect = enuSelect.enuSelectPointBottomRight
      Return nSelect
    End If

    fX1 = moPCD.XUserToDev(mfX1, mlScale)
    fY1 = moPCD.YUserToDev(mfY1, mlScale)
    fX2 = moPCD.XUserToDev(mfX2, mlScale)
    fY2 = moPCD.YUserToDev(mfY2, mlScale)
    fYR1 = moPCD.YUserToDev(mfYR1, mlScale)
    fYR2 = moPCD.YUserToDev(mfYR2, mlScale)

    tP1.dX = fX1
    tP1.dY = fY1
    tP2.dX = fX2
    tP2.dY = fY2
    tSelect.dX = x
    tSelect.dY = y

    fOri_X2 = fOri_X
    fOri_Y2 = fOri_Y
    fOri_X = fOri_X + fWidth
    fOri_Y = fOri_Y + fHeight

    If (x < Math.Min(fOri_X2, fOri_X) Or x > Math.Max(fOri_X2, fOri_X)) Then
      Return nSelect
    End If
    If (y < Math.Min(fOri_Y2, fOri_Y) Or y > Math.Max(fOri_Y2, fOri_Y)) Then
      Return nSelect
    End If
    ' Handles are hit within 3 device pixels on both axes and tested in enum order, so the first
    ' match wins where handles overlap. Example: corner 2 at (200, 150) and a click at (202, 148)
    ' selects enuSelectPointBottomRight.
    If bBoxes And (Math.Abs(x - fX1) <= 3) And (Math.Abs(y - fY1) <= 3) Then
      nSelect = enuSelect.enuSelectPointTopLeft
    ElseIf bBoxes And (Math.Abs(x - fX2) <= 3) And (Math.Abs(y - fY2) <= 3) Then
      nSelect = enuSelect.enuSelectPointBottomRight
    ElseIf bBoxes And (Math.Abs(x - fX2) <= 3) And (Math.Abs(y - fYR1) <= 3) Then
      nSelect = enuSelect.enuSelectPointRange1
    ElseIf bBoxes And (Math.Abs(x - fX2) <= 3) And (Math.Abs(y - fYR2) <= 3) Then
      nSelect = enuSelect.enuSelectPointRange2
    ElseIf PointInRect(tSelect, tP1, tP2, True) Then
      Return enuSelect.enuSelectAll
    End If

    Return nSelect
  End Function

  ''' <summary>
  ''' Draws the four handles in device coordinates. Each spans 3 pixels either side of corner 1,
  ''' corner 2, and the points at corner 2's X on each range line, matching the hit tolerance in
  ''' DoSelection.
  ''' </summary>
  Private Sub DrawSelection()
    Dim fX1 As Single, fX2 As Single, fY1 As Single, fY2 As Single, fYR1 As Single, fYR2 As Single
    Dim nPCDDrawMode As enuPCDDrawMode
    Dim nStyle As enuLineStyle
    Dim nWidth As Short

    fX1 = moPCD.XUserToDev(mfX1, mlScale)
    fY1 = moPCD.YUserToDev(mfY1, mlScale)
    fX2 = moPCD.XUserToDev(mfX2, mlScale)
    fY2 = moPCD.YUserToDev(mfY2, mlScale)
    fYR1 = moPCD.YUserToDev(mfYR1, mlScale)
    fYR2 = moPCD.YUserToDev(mfYR2, mlScale)

    nPCDDrawMode = moPCD.DrawMode
    nStyle = moPCD.LineStyle
    nWidth = moPCD.LineWidth

    ' Same pen rule as Draw, so a handle drawn during a drag is erased by the next identical draw.
    moPCD.DrawMode = IIf(mbMouseIn, enuPCDDrawMode.enuDrawXorPen, enuPCDDrawMode.enuDrawCopyPen)
    moPCD.LineStyle = enuLineStyle.enuLineStyleSolid
    moPCD.LineWidth = 1
    moPCD.ForeColor = moSettings.nColor

    'draw anchors
    moPCD.DrawScale = 0
    ' Coordinates here are already in device units. The color passed is HighLightColor of the
    ' surface background rather than the tool color.
    moPCD.LineIntoMargin(enuLineFlags.B, fX1 - 3, fY1 - 3, fX1 + 3, fY1 + 3, HighLightColor(moPCD.BackColor))
    moPCD.LineIntoMargin(enuLineFlags.B, fX2 - 3, fY2 - 3, fX2 + 3, fY2 + 3, HighLightColor(moPCD.BackColor))
    moPCD.LineIntoMargin(enuLineFlags.B, fX2 - 3, fYR1 - 3, fX2 + 3, fYR1 + 3, HighLightColor(moPCD.BackColor))
    moPCD.LineIntoMargin(enuLineFlags.B, fX2 - 3, fYR2 - 3, fX2 + 3, fYR2 + 3, HighLightColor(moPCD.BackColor))

    ' Style, width and draw mode are put back for the caller.
    moPCD.LineStyle = nStyle
    moPCD.LineWidth = nWidth
    moPCD.DrawMode = nPCDDrawMode
  End Sub

  ''' <summary>
  ''' Takes only color, style, width and the across-timeframes flag from a default settings blob.
  ''' Timeframe, dates and prices stay as they are.
  ''' </summary>
  Private Sub SetDefaultSettings(ByRef abySettings() As Byte)
    Dim oSett As New CDrawSettingsOutsideRange

    oSett.LoadFromBinary(abySettings)

    With moSettings
      .nColor = oSett.nColor
      .nStyle = oSett.nStyle
      .nWidth = oSett.nWidth
      .bShowAcrossTimeframes = oSett.bShowAcrossTimeframes
    End With
  End Sub

  Public Sub New()
      MyBase.New()
      ' moSettings must exist before any other member runs, since nearly all of them read it.
      moSettings = New CDrawSettingsOutsideRange()
  End Sub

End Class
