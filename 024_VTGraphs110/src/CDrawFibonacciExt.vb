' Draws a Fibonacci extension figure on a chart from three anchor points, and lets the user
' create, drag, hit-test, save and restore it. The first left click fixes point 1, and the same
' drag moves point 2. Until editing begins, CalculateLines puts point 3 fifty device pixels right
' of point 2 at point 2's price. Level prices are point 3's price plus each ratio times the point
' 1 to point 2 price move. Draw, DoSelection and DrawSelection all read the same point fields and
' the level array, so CalculateLines must run before the levels are hit-tested. Points are kept as
' TBO x values and prices, and are saved as dates so they can be mapped onto other timeframes.
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' Chart drawing object for the host graph manager, exposed to COM with fixed class and interface
''' identifiers.
''' </summary>
<ComClass("98D5EB9D-4DCE-4F2B-8835-A3473C25B864", "1E3D7274-E637-4215-B6AC-222A0E272CD0")> Public Class CDrawFibonacciExt
    Inherits CGraphBase

#Region "Variables"
    ''' <summary>
    ''' Drawing surface given to Initialize; every drawing and coordinate conversion goes through
    ''' it.
    ''' </summary>
    Private moPCD As ZenveLor.IOTPicture
    ''' <summary>
    ''' Which handle the current drag moves; it is set in MouseDown and cleared in MouseUp.
    ''' </summary>
    Private mnSelect As enuSelect
    Private mbSelected As Boolean
    ''' <summary>
    ''' True once the figure has been started by a click or restored from settings; until then
    ''' DoSelection reports point 2 for any click.
    ''' </summary>
    Private mbRealLine As Boolean
    ''' <summary>
    ''' True while a left-button drag is in progress. It switches Draw and DrawSelection to the XOR
    ''' pen and gates MouseMove and MouseUp.
    ''' </summary>
    Private mbMouseIn As Boolean
    Private moSettings As CDrawSettingsFibonacciExt
    ''' <summary>
    ''' Anchor points in user coordinates: x in TBO units and y as price.
    ''' </summary>
    Private mfX1 As Single
    Private mfX2 As Single
    Private mfX3 As Single
    Private mfY1 As Single
    Private mfY2 As Single
    Private mfY3 As Single
    ''' <summary>
    ''' Snapshot of the anchors taken at MouseDown; MouseUp compares against it to decide whether to
    ''' report a change.
    ''' </summary>
    Private mfX1Orig As Single
    Private mfX2Orig As Single
    Private mfY1Orig As Single
    Private mfY2Orig As Single
    Private mfX3Orig As Single
    Private mfY3Orig As Single
    ''' <summary>
    ''' Last pointer position in user coordinates; an all-points drag moves the figure by the
    ''' difference from it.
    ''' </summary>
    Private mfX As Single
    Private mfY As Single
    ''' <summary>
    ''' Plot rectangle from the last Draw or MouseDown, kept so MouseUp can redraw without being
    ''' passed one.
    ''' </summary>
    Private mfOri_X As Single
    Private mfOri_Y As Single
    Private mfWidth As Single
    Private mfHeight As Single
    ''' <summary>
    ''' Level prices computed by CalculateLines, one per entry of mafRatios and in the same order.
    ''' </summary>
    Private mafY() As Single
    Private mafRatios() As Single
    ''' <summary>
    ''' True once point 3 is fixed, which stops CalculateLines from repositioning it and makes Draw
    ''' check all three point pairs for overlap.
    ''' </summary>
    Private mbEditing As Boolean
#End Region 'Variables

#Region "Enums"
    ''' <summary>
    ''' Hit-test result: a single anchor, the whole figure, or nothing.
    ''' </summary>
    Private Enum enuSelect
        enuSelectNone
        enuSelectPoint1
        enuSelectPoint2
        enuSelectPoint3
        enuSelectAll
    End Enum 'enuSelect

#End Region 'Enums

#Region "Interfaces"

    ''' <summary>
    ''' Renders the level lines with their labels, the dashed base line from point 1 to point 2 and,
    ''' when selected, the handle boxes. The surface's draw mode is saved first and restored at the
    ''' end.
    ''' </summary>
    Public Overrides Sub Draw(ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal nStartRec As Integer, ByVal nEndRec As Integer)
        Dim nRec As Integer
        Dim lLineStyle As ZenveLor.enuLineStyle
        Dim nDrawMode As ZenveLor.enuPCDDrawMode
        Dim sNativeInfo As String = String.Empty

        Try
            With Me
                ' Nothing is drawn without a surface, a data source, or data records.
                If moPCD Is Nothing Or moDP Is Nothing Then Exit Sub
                If moDP.NumRec = 0 Then Exit Sub
                mfOri_X = fOri_X
                mfOri_Y = fOri_Y
                mfWidth = fWidth
                mfHeight = fHeight
                ' Handle boxes are drawn before the exit checks below, so a selected but collapsed
                ' figure still shows them.
                If mbSelected Then DrawSelection()
                ' While editing, any two coincident anchors make the figure degenerate. Before
                ' that, only points 1 and 2 are checked, because point 3 is still derived from
                ' point 2.
                If (mbEditing) Then
                    If (mfX1 = mfX2 And mfY1 = mfY2) Or (mfX2 = mfX3 And mfY2 = mfY3) Or (mfX1 = mfX3 And mfY1 = mfY3) Then Exit Sub
                Else
                    If (mfX1 = mfX2 And mfY1 = mfY2) Then Exit Sub
                End If
                nDrawMode = moPCD.DrawMode
                lLineStyle = moSettings.lLineStyle
                ' During a drag the XOR pen is used. Drawing the same figure again in XOR mode
                ' cancels the earlier drawing, which is how MouseUp removes the drag image.
                moPCD.DrawMode = IIf(mbMouseIn, ZenveLor.enuPCDDrawMode.enuDrawXorPen, ZenveLor.enuPCDDrawMode.enuDrawCopyPen)
                moPCD.DrawScale = mlScale
                moPCD.ForeColor = moSettings.lColor
                moPCD.LineStyle = lLineStyle
                moPCD.LineWidth = moSettings.lLineWidth
                ' Levels must be recomputed before drawing because the anchors may have moved
                ' since the last call.
                CalculateLines()
                ' For each level: a price label right-aligned just left of X2, a percentage label
                ' just right of X3, and a horizontal line from X2 to X3. With the default ratios
                ' this gives three lines.
                For nRec = 0 To mafY.Length - 1
                    DrawLabel(FormatPrice(mafY(nRec)), mfX2, mafY(nRec), True)
                    DrawLabel(Format(mafRatios(nRec) * 100, "") & "%", mfX3, mafY(nRec), False)
                    moPCD.Line(0, mfX2, CSng(mafY(nRec)), mfX3, CSng(mafY(nRec)), moSettings.lColor)
                Next nRec
                ' Only the point 1 to point 2 base line is dashed; the level lines use the
                ' configured style.
                moPCD.LineStyle = enuLineStyle.enuLineStyleDash
                moPCD.Line(0, mfX1, mfY1, mfX2, mfY2, moSettings.lColor)
                ' DrawScale returns to 0 so later callers work in device coordinates.
                moPCD.DrawScale = 0
                moPCD.DrawMode = nDrawMode
            End With
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub 'Draw

    ''' <summary>
    ''' Returns one property by numeric id: 0 to 2 for appearance, 3 to 5 for the anchor dates, 6 to
    ''' 8 for the anchor prices, 9 for the tag, and negative ids for chart-level settings.
    ''' </summary>
    Public Overrides Function GetProperties(ByVal nPropId As Short) As Object
        Dim dTmp As Date
        Dim sNativeInfo As String = String.Empty

        Try
            With Me
                Select Case nPropId
                    Case 2
                        GetProperties = moSettings.lLineStyle
                    Case 0
                        GetProperties = moSettings.lLineWidth
                    Case 1
                        GetProperties = moSettings.lColor
                    Case 3
                        ' Anchor x values are turned into dates using the saved timeframe. Without
                        ' a data source the current time is returned instead.
                        If Not moDP Is Nothing Then
                            dTmp = ConvertTBOToDate(mfX1, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                            GetProperties = dTmp
                        Else
                            GetProperties = Now
                        End If
                    Case 4
                        If Not moDP Is Nothing Then
                            dTmp = ConvertTBOToDate(mfX2, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                            GetProperties = dTmp
                        Else
                            GetProperties = Now
                        End If
                    Case 5
                        If Not moDP Is Nothing Then
                            dTmp = ConvertTBOToDate(mfX3, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                            GetProperties = dTmp
                        Else
                            GetProperties = Now
                        End If
                    Case 6
                        GetProperties = mfY1
                    Case 7
                        GetProperties = mfY2
                    Case 8
                        GetProperties = mfY3
                    Case 9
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
                    ' Unknown ids return 0 rather than raising an error.
                    Case Else
                        GetProperties = 0
                End Select
            End With
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function 'GetProperties

    ''' <summary>
    ''' Serializes the settings to bytes, first writing the live anchors back into them. An empty
    ''' figure gives Nothing.
    ''' </summary>
    Public Overrides Function GetSettings() As Byte()
        Dim sNativeInfo As String = String.Empty

        Try
            With Me
                If (.IsEmpty) Then
                    GetSettings = Nothing
                Else
                    If Not moDP Is Nothing Then
                        ' Dates are refreshed only when the chart shows the timeframe the figure
                        ' was drawn in. Otherwise the stored dates stay as they were, so showing
                        ' the figure on another timeframe does not overwrite them.
                        If moDP.Periodicity = moSettings.nPeriod AndAlso moDP.Compression = moSettings.nCompression Then
                            moSettings.dX1 = ConvertTBOToDate(mfX1, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                            moSettings.dX2 = ConvertTBOToDate(mfX2, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                            moSettings.dX3 = ConvertTBOToDate(mfX3, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                        End If
                        moSettings.fY1 = mfY1
                        moSettings.fY2 = mfY2
                        moSettings.fY3 = mfY3
                    End If
                    ' CByte(True) gives 255. SetSettings reads any nonzero value back as True.
                    moSettings.nRealLine = CByte(mbRealLine)
                    GetSettings = moSettings.WriteToBinary()
                End If
            End With 'Me
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function 'GetSettings

    Public Overrides Function GetTag() As Object
        Dim sNativeInfo As String = String.Empty

        Try
            GetTag = moSettings.lTag
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function 'GetTag

    ''' <summary>
    ''' Binds the surface and data source. A figure that is not yet started only takes on the
    ''' default appearance and the current timeframe, while a started one has its anchors rebuilt
    ''' from the saved dates.
    ''' </summary>
    Public Overrides Sub Initialize(ByVal oPicture As ZenveLor.IOTPicture, ByVal oGraphManager As ZenveLor.IOTGraphManager, ByVal oDP As ZenveLor.COTDPBase)
        Dim vRes As Object
        Dim sNativeInfo As String = String.Empty

        Try
            With Me
                moDP = oDP
                moPCD = oPicture
                ' The surface is stored before this check, so a later call still has it even if
                ' the data source is missing.
                If moDP Is Nothing Then Exit Sub
                ' A new figure takes the stored defaults if the surface has any, or else just the
                ' palette's graph line colour. It also records the timeframe and exchange it is
                ' being drawn on.
                If Not mbRealLine Then
                    If moPCD.GetDefaultSettings(moSettings.GraphType, vRes) Then
                        SetDefaultSettings(CType(vRes, Byte()))
                    Else
                        moSettings.lColor = moPCD.Palette(ZenveLor.enuPCDPalette.enuPalGraphLine)
                    End If
                    moSettings.nPeriod = moDP.Periodicity
                    moSettings.nCompression = moDP.Compression
                    moSettings.sTPExchange = moDP.TradePeriodPC.Exchange
                    Exit Sub
                End If 'Not mbRealLine
                ' All three dates must be set. If any is still at the zero OLE date, the figure is
                ' treated as not started, so the next click begins a new one.
                If Not moSettings.dX1 = Date.FromOADate(0) And Not moSettings.dX2 = Date.FromOADate(0) And Not moSettings.dX3 = Date.FromOADate(0) Then
                    mfX1 = ConvertDateToTBO(moSettings.dX1, moDP, moSettings.bShowAcrossTimeframes, CInt(moSettings.nPeriod), moSettings.nCompression)
                    mfX2 = ConvertDateToTBO(moSettings.dX2, moDP, moSettings.bShowAcrossTimeframes, CInt(moSettings.nPeriod), moSettings.nCompression)
                    mfX3 = ConvertDateToTBO(moSettings.dX3, moDP, moSettings.bShowAcrossTimeframes, CInt(moSettings.nPeriod), moSettings.nCompression)
                    mfY1 = moSettings.fY1
                    mfY2 = moSettings.fY2
                    mfY3 = moSettings.fY3
                    mbEditing = True
                Else
                    mbRealLine = False
                End If
            End With 'Me
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub 'Initialize

    ''' <summary>
    ''' Starts a drag. A left click snapshots the anchors, records which handle was hit and the
    ''' pointer position, and on the very first click puts point 1 at the pointer. Returns True and
    ''' selects the figure when something was hit.
    ''' </summary>
    Public Overrides Function MouseDown(ByVal nButton As ZenveLor.enuMouseButtons, ByVal nShift As ZenveLor.enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        Dim nTmp As enuSelect
        Dim sNativeInfo As String = String.Empty

        Try
            With Me
                mfOri_X = fOri_X
                mfOri_Y = fOri_Y
                mfWidth = fWidth
                mfHeight = fHeight
                If moPCD Is Nothing Or moDP Is Nothing Then Exit Function
                ' A drag left open by a missed button release is finished first, so its XOR image
                ' is removed and any change is reported.
                If mbMouseIn Then
                    MouseUp(nButton, nShift, fX, fY, fOri_X, fOri_Y, fWidth, fHeight)
                    mbMouseIn = False
                End If
                nTmp = DoSelection(fX, fY, fOri_X, fOri_Y, fWidth, fHeight)
                ' The bit test makes any combination that includes the left button start a drag.
                ' Other buttons only update selection.
                If nButton And ZenveLor.enuMouseButtons.enuLeftButton Then
                    mfX1Orig = mfX1
                    mfX2Orig = mfX2
                    mfY1Orig = mfY1
                    mfY2Orig = mfY2
                    mfX3Orig = mfX3
                    mfY3Orig = mfY3
                    mnSelect = nTmp
                    ' A drag is only active when a handle or a level line was hit.
                    mbMouseIn = mnSelect <> enuSelect.enuSelectNone
                    mfX = moPCD.XDevToUser(fX, mlScale)
                    mfY = moPCD.YDevToUser(fY, mlScale)
                    ' On the first click DoSelection has already returned point 2, so the
                    ' following MouseMove drags point 2 out from point 1.
                    If Not mbRealLine Then
                        mbRealLine = True
                        mfX1 = mfX : mfY1 = mfY
                    End If
                End If
                MouseDown = nTmp <> enuSelect.enuSelectNone
                .Selected = nTmp <> enuSelect.enuSelectNone
            End With 'Me
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function 'MouseDown

    ''' <summary>
    ''' Moves the dragged handle, or the whole figure, to the pointer. Returns True whenever a drag
    ''' is active.
    ''' </summary>
    Public Overrides Function MouseMove(ByVal nButton As ZenveLor.enuMouseButtons, ByVal nShift As ZenveLor.enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        Dim lX As Single
        Dim lY As Single
        Dim bMagnet As Boolean
        Dim sNativeInfo As String = String.Empty

        Try
            With Me
                If Not mbMouseIn Or moPCD Is Nothing Or moDP Is Nothing Then Exit Function
                MouseMove = True
                ' Snapping to price is applied only when one anchor is dragged, never when the
                ' whole figure is moved.
                bMagnet = CBool(moPCD.PriceMagnet And (mnSelect = enuSelect.enuSelectPoint1 Or mnSelect = enuSelect.enuSelectPoint2 Or mnSelect = enuSelect.enuSelectPoint3))
                moPCD.PointDevToUser(fX, fY, lX, lY, bMagnet, mlScale)
                Select Case mnSelect
                    Case enuSelect.enuSelectPoint1
                        mfX1 = lX
                        mfY1 = lY
                    Case enuSelect.enuSelectPoint2
                        mfX2 = lX
                        mfY2 = lY
                    Case enuSelect.enuSelectPoint3
                        mfX3 = lX
                        mfY3 = lY
                    ' The whole figure moves by the pointer's change since the last call. For
                    ' example, mfX = 10 and lX = 12 shift all three x values by 2.
                    Case enuSelect.enuSelectAll
                        mfX1 = mfX1 + (lX - mfX)
                        mfY1 = mfY1 + (lY - mfY)
                        mfX2 = mfX2 + (lX - mfX)
                        mfY2 = mfY2 + (lY - mfY)
                        mfX3 = mfX3 + (lX - mfX)
                        mfY3 = mfY3 + (lY - mfY)
                End Select
                ' The new position becomes the reference for the next move delta.
                mfX = lX
                mfY = lY
            End With 'Me
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function 'MouseMove

    ''' <summary>
    ''' Ends a drag. It removes the XOR image, snaps the anchors to whole bars, draws the final
    ''' figure with the copy pen, and switches to editing so point 3 stays fixed.
    ''' </summary>
    Public Overrides Function MouseUp(ByVal nButton As ZenveLor.enuMouseButtons, ByVal nShift As ZenveLor.enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        Dim sNativeInfo As String = String.Empty

        Try
            With Me
                If Not mbMouseIn Or moPCD Is Nothing Or moDP Is Nothing Then Exit Function
                ' This draw runs while mbMouseIn is still True, so it uses XOR and cancels the
                ' drag image.
                Draw(mfOri_X, mfOri_Y, mfWidth, mfHeight, 0, 0)
                mbMouseIn = False
                ' Only X1 and X2 are rounded here. For example, 41.6 becomes 42.
                mfX1 = CSng(Math.Round(mfX1))
                mfX2 = CSng(Math.Round(mfX2))
                ' mbMouseIn is now False, so this draw uses the copy pen and leaves the figure on
                ' screen.
                Draw(mfOri_X, mfOri_Y, mfWidth, mfHeight, 0, 0)
                mnSelect = enuSelect.enuSelectNone
                mbEditing = True
                ' The host is told about a change only if some anchor differs from the MouseDown
                ' snapshot, so a plain click does not report one.
                If Not mfX1Orig = mfX1 Or Not mfX2Orig = mfX2 Or Not mfY1Orig = mfY1 Or Not mfY2Orig = mfY2 Or Not mfX3Orig = mfX3 Or Not mfY3Orig = mfY3 Then
                    moPCD.GraphChange(Me)
                End If
                MouseUp = True
            End With 'Me
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function 'MouseUp

    Public Overrides ReadOnly Property Name() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Name = "CDrawFibonacciExt: " & CStr(If(moDP Is Nothing, "", moDP.Symbol))
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
    End Property 'Name

    ''' <summary>
    ''' The setter redraws the handle boxes only when the value actually changes.
    ''' </summary>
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
            Dim bRedraw As Boolean
            bRedraw = CBool((mbSelected <> Value))
            mbSelected = Value
            If bRedraw Then DrawSelection()

        End Set
    End Property 'Selected

    ''' <summary>
    ''' Writes one property by the same ids as GetProperties. Unknown ids are ignored.
    ''' </summary>
    Public Overrides Sub SetProperties(ByVal nPropId As Short, ByVal Value As Object)
        Dim bChanged As Boolean
        Dim sNativeInfo As String = String.Empty

        Try
            With Me
                Select Case nPropId

                    Case 2
                        moSettings.lLineStyle = CType(Value, ZenveLor.enuLineStyle)
                    Case 0
                        moSettings.lLineWidth = CShort(Value)
                    Case 1
                        moSettings.lColor = CInt(Value)
                    Case 3
                        If Not moDP Is Nothing Then
                            mfX1 = ConvertDateToTBO(CDate(Value), moDP, moSettings.bShowAcrossTimeframes, CInt(moSettings.nPeriod), moSettings.nCompression)
                        End If
                    Case 4
                        If Not moDP Is Nothing Then
                            mfX2 = ConvertDateToTBO(CDate(Value), moDP, moSettings.bShowAcrossTimeframes, CInt(moSettings.nPeriod), moSettings.nCompression)
                        End If
                    Case 5
                        If Not moDP Is Nothing Then
                            mfX3 = ConvertDateToTBO(CDate(Value), moDP, moSettings.bShowAcrossTimeframes, CInt(moSettings.nPeriod), moSettings.nCompression)
                        End If
                    Case 6
                        mfY1 = CSng(Value)
                    Case 7
                        mfY2 = CSng(Value)
                    Case 8
                        mfY3 = CSng(Value)
                    Case 9
                        moSettings.lTag = CInt(Value)
                    Case -9996
                        moSettings.GraphType = CType(Value, ZenveLor.enuGraphType)
                    Case -9999
                        moSettings.nChartZone = CType(Value, ZenveLor.enuPCDChartZone)
                    Case -9998
                        moSettings.nPeriod = CType(Value, ZenveLor.enuPeriodicity)
                    Case -9997
                        moSettings.nCompression = CShort(Value)
                    Case -9993
                        moSettings.sTPExchange = CStr(Value)
                    Case -9992
                        moSettings.bShowAcrossTimeframes = CBool(Value)
                        bChanged = True
                End Select
                ' Only the timeframe-sharing flag (id -9992) tells the host that the graph
                ' changed.
                If bChanged And Not moPCD Is Nothing Then moPCD.GraphChange(Me)
            End With 'Me
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub 'SetProperties

    ''' <summary>
    ''' Restores settings from bytes. Anchors are rebuilt only when a data source is bound and all
    ''' three saved dates are set; otherwise Initialize does this later.
    ''' </summary>
    Public Overrides Sub SetSettings(ByVal oValue() As Byte)
        Dim sNativeInfo As String = String.Empty

        Try
            With Me
                moSettings.LoadFromBinary((oValue))
                ' Any nonzero stored value, including the 255 that GetSettings writes for True,
                ' counts as started.
                mbRealLine = CBool(moSettings.nRealLine)
                If mbRealLine And Not moDP Is Nothing Then
                    If Not moSettings.dX1 = Date.FromOADate(0) And Not moSettings.dX2 = Date.FromOADate(0) And Not moSettings.dX3 = Date.FromOADate(0) Then
                        mfX1 = ConvertDateToTBO(moSettings.dX1, moDP, moSettings.bShowAcrossTimeframes, CInt(moSettings.nPeriod), moSettings.nCompression)
                        mfX2 = ConvertDateToTBO(moSettings.dX2, moDP, moSettings.bShowAcrossTimeframes, CInt(moSettings.nPeriod), moSettings.nCompression)
                        mfX3 = ConvertDateToTBO(moSettings.dX3, moDP, moSettings.bShowAcrossTimeframes, CInt(moSettings.nPeriod), moSettings.nCompression)
                        mfY1 = moSettings.fY1
                        mfY2 = moSettings.fY2
                        mfY3 = moSettings.fY3
                        mbEditing = True
                    End If
                End If
            End With 'Me
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub 'SetSettings

    Public Overrides Sub SetTag(ByVal oValue As Object)
        Dim sNativeInfo As String = String.Empty

        Try
            moSettings.lTag = CInt(oValue)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub 'SetTag

    Public Overrides ReadOnly Property Type() As ZenveLor.enuGraphType
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                [Type] = ZenveLor.enuGraphType.enuGraphTypeFibonacciExt
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
    End Property 'Type

    ''' <summary>
    ''' Reports whether a delete at this point hits the figure. Handle boxes are excluded, so only a
    ''' level line counts.
    ''' </summary>
    Public Overrides Function Delete(ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        Dim sNativeInfo As String = String.Empty

        Try
            With Me
                If moPCD Is Nothing Or moDP Is Nothing Then Exit Function
                Delete = CBool(DoSelection(fX, fY, fOri_X, fOri_Y, fWidth, fHeight, False) <> enuSelect.enuSelectNone)
            End With 'Me
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function 'Delete

    ''' <summary>
    ''' Shows the settings dialog modally and returns whether the user changed anything. The dialog
    ''' is disposed afterwards.
    ''' </summary>
    Public Overrides Function DoSettings(ByVal oParent As Object) As Boolean
        Dim sNativeInfo As String = String.Empty

        Try
            Dim frmSettings As New frmTrendLineSet
            With Me
                frmSettings.Initialize(Me, moPCD)
                frmSettings.Text = TL("Fibonacci Extensions Study Settings")
                frmSettings.ShowDialog()
                DoSettings = frmSettings.SettingsChanged
                frmSettings.Dispose()
            End With 'Me
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function 'DoSettings

    ''' <summary>
    ''' True only when a data source is bound, the figure is not selected, and either an anchor's x
    ''' is out of range or two anchors coincide. GetSettings saves nothing in that case.
    ''' </summary>
    Public Overrides ReadOnly Property IsEmpty() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                With Me
                    IsEmpty = CBool(Not (moDP Is Nothing) And (Not mbSelected) And (mfX1 <= 0 Or mfX2 <= 0 Or mfX3 < 0 Or (mfX1 = mfX2 And mfY1 = mfY2) Or (mfX2 = mfX3 And mfY2 = mfY3) Or (mfX1 = mfX3 And mfY1 = mfY3)))
                End With 'Me
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
    End Property 'IsEmpty

    ''' <summary>
    ''' Decides whether the figure must be redrawn for the date window dMinX to dMaxX and the value
    ''' rectangle (fX1,fY1)-(fX2,fY2). When the line from point 2 to point 3 crosses that rectangle,
    ''' it also stores the clipped segment back into the settings.
    ''' </summary>
    Public Overrides Function IsOutdated(ByVal oDP As ZenveLor.COTDPBase, ByVal dMinX As Date, ByVal dMaxX As Date, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single) As Boolean
        Dim bRes1 As Boolean
        Dim bRes2 As Boolean
        Dim bRes3 As Boolean
        Dim dTmp As Date
        Dim tP1 As ZenveLor.TypePoint
        Dim tP2 As ZenveLor.TypePoint
        Dim tP3 As ZenveLor.TypePoint
        Dim tP1L As ZenveLor.TypePoint
        Dim tP2L As ZenveLor.TypePoint
        Dim tMinR As ZenveLor.TypePoint
        Dim tMaxR As ZenveLor.TypePoint
        Dim sNativeInfo As String = String.Empty

        Try
            ' The dates may arrive in either order; they are swapped so dMinX is the earlier one.
            If dMinX > dMaxX Then
                dTmp = dMinX : dMinX = dMaxX : dMaxX = dTmp
            End If
            ' The rectangle corners are normalised so min and max hold for both axes.
            tMinR.dX = System.Math.Min(fX1, fX2)
            tMinR.dY = System.Math.Min(fY1, fY2)
            tMaxR.dX = System.Math.Max(fX1, fX2)
            tMaxR.dY = System.Math.Max(fY1, fY2)
            With moSettings
                ' Any saved date outside the window means a redraw.
                If .dX1 < dMinX Or .dX1 > dMaxX Or .dX2 < dMinX Or .dX2 > dMaxX Or .dX3 < dMinX Or .dX3 > dMaxX Then
                    'LINE IS OUTIDE TIME LIMITS-EACH REDRAW
                    IsOutdated = True
                    Exit Function
                End If
                ' Non-positive compression always forces a redraw.
                If .nCompression <= 0 Then 'COMPRESSION IS ONE OF -1, -2, -3 OR POSITIVE FOR TICK DATA
                    IsOutdated = True
                    Exit Function
                End If
                ' With timeframe sharing on, the saved dates are placed on the given data's own
                ' timeframe. Otherwise they use the timeframe the figure was saved with.
                If .bShowAcrossTimeframes Then
                    tP1.dX = oDP.ConvertDateToTBO(.dX1, oDP.Periodicity, oDP.Compression) : tP1.dY = .fY1
                    tP2.dX = oDP.ConvertDateToTBO(.dX2, oDP.Periodicity, oDP.Compression) : tP2.dY = .fY2
                    tP3.dX = oDP.ConvertDateToTBO(.dX3, oDP.Periodicity, oDP.Compression) : tP3.dY = .fY3
                Else
                    tP1.dX = oDP.ConvertDateToTBO(.dX1, .nPeriod, .nCompression) : tP1.dY = .fY1
                    tP2.dX = oDP.ConvertDateToTBO(.dX2, .nPeriod, .nCompression) : tP2.dY = .fY2
                    tP3.dX = oDP.ConvertDateToTBO(.dX3, .nPeriod, .nCompression) : tP3.dY = .fY3
                End If
                ' Points that lie on the rectangle's edge count as inside, because the last
                ' argument is True.
                bRes1 = PointInRect(tP1, tMinR, tMaxR, True)
                bRes2 = PointInRect(tP2, tMinR, tMaxR, True)
                bRes3 = PointInRect(tP3, tMinR, tMaxR, True)
                If bRes1 Or bRes2 Or bRes3 Then
                    'NO INTERSECTION: FULLY VISIBLE ON CURRENT CHART- NO REDRAW REQUIRED
                    IsOutdated = False
                    Exit Function
                End If
            End With 'moSettings

            'PARTIALLY VISIBLE OR COMPLETELY OFF SCREEN-ALL THIS MEANS REDRAW IF INTERSECTION CAN OCCUR
            If Not IntersectLineRect(tP2, tP3, tMinR, tMaxR, tP1L, tP2L) Then
                ' When no intersection is found, a redraw is needed only if the figure's timeframe
                ' matches the data's.
                If moSettings.nPeriod <> oDP.Periodicity OrElse moSettings.nCompression <> oDP.Compression Then
                    IsOutdated = False
                    Exit Function
                End If
                IsOutdated = True
                Exit Function
            End If
            'LOCATE
            With moSettings
                ' The clipped ends are turned back into dates using the same timeframe choice as
                ' above, then saved with their prices as points 1 and 2.
                If .bShowAcrossTimeframes Then
                    .dX1 = oDP.ConvertTBOToDate(CInt(tP1L.dX), oDP.Periodicity, oDP.Compression)
                    .dX2 = oDP.ConvertTBOToDate(CInt(tP2L.dX), oDP.Periodicity, oDP.Compression)
                Else
                    .dX1 = oDP.ConvertTBOToDate(CInt(tP1L.dX), .nPeriod, .nCompression)
                    .dX2 = oDP.ConvertTBOToDate(CInt(tP2L.dX), .nPeriod, .nCompression)
                End If
                .fY1 = CSng(tP1L.dY)
                .fY2 = CSng(tP2L.dY)
            End With 'moSettings
            IsOutdated = False
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function 'IsOutdated

#End Region 'Interfaces

#Region "Private Methods"
    ''' <summary>
    ''' Draws a 7 by 7 device pixel marker centred on each of the three anchors. This matches the ±3
    ''' pixel tolerance DoSelection uses for handles. Draw mode, line style and line width are
    ''' restored afterwards.
    ''' </summary>
    Private Sub DrawSelection()
        Dim lXD1 As Single
        Dim lYD1 As Single
        Dim lXD2 As Single
        Dim lYD2 As Single
        Dim lXD3 As Single
        Dim lYD3 As Single
        Dim lDrawMode As ZenveLor.enuPCDDrawMode
        Dim lLineStyle As ZenveLor.enuLineStyle
        Dim nLineWidth As Short

        lXD1 = moPCD.XUserToDev(mfX1, mlScale)
        lYD1 = moPCD.YUserToDev(mfY1, mlScale)
        lXD2 = moPCD.XUserToDev(mfX2, mlScale)
        lYD2 = moPCD.YUserToDev(mfY2, mlScale)
        lXD3 = moPCD.XUserToDev(mfX3, mlScale)
        lYD3 = moPCD.YUserToDev(mfY3, mlScale)

        lDrawMode = moPCD.DrawMode
        lLineStyle = moPCD.LineStyle
        nLineWidth = moPCD.LineWidth
        ' In XOR mode, drawing the markers a second time removes them, which is how the Selected
        ' setter hides them when deselecting.
        moPCD.DrawMode = IIf(mbMouseIn, ZenveLor.enuPCDDrawMode.enuDrawXorPen, ZenveLor.enuPCDDrawMode.enuDrawCopyPen)
        moPCD.LineStyle = ZenveLor.enuLineStyle.enuLineStyleSolid
        moPCD.LineWidth = 1
        moPCD.ForeColor = moSettings.lColor
        ' The marker coordinates are already in device pixels, so scaling is turned off.
        moPCD.DrawScale = 0
        ' The marker colour is derived from the background through HighLightColor, so it differs
        ' from the configured line colour.
        moPCD.Line(22, lXD1 - 3, lYD1 - 3, lXD1 + 3, lYD1 + 3, HighLightColor(moPCD.BackColor))
        moPCD.Line(22, lXD2 - 3, lYD2 - 3, lXD2 + 3, lYD2 + 3, HighLightColor(moPCD.BackColor))
        moPCD.Line(22, lXD3 - 3, lYD3 - 3, lXD3 + 3, lYD3 + 3, HighLightColor(moPCD.BackColor))
        moPCD.LineStyle = lLineStyle
        moPCD.LineWidth = nLineWidth
        moPCD.DrawMode = lDrawMode

    End Sub 'DrawSelection

    ''' <summary>
    ''' Copies only appearance and the timeframe-sharing flag from stored defaults. Anchors and
    ''' timeframe are left untouched.
    ''' </summary>
    Private Sub SetDefaultSettings(ByRef abySettings() As Byte)
        Dim oSettings As New CDrawSettingsFibonacciExt
        oSettings.LoadFromBinary(abySettings)
        With moSettings
            .lColor = oSettings.lColor
            .lLineStyle = oSettings.lLineStyle
            .lLineWidth = oSettings.lLineWidth
            .bShowAcrossTimeframes = oSettings.bShowAcrossTimeframes
        End With
    End Sub

    ''' <summary>
    ''' Hit-tests a device point against the figure inside the plot rectangle. It checks the handles
    ''' of points 1, 2 and 3 in that order, then each level line, and returns the first match. When
    ''' bBoxes is False, the handles are skipped.
    ''' </summary>
    Private Function DoSelection(ByVal x As Single, ByVal y As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single, Optional ByRef bBoxes As Boolean = True) As enuSelect
        Dim lX1 As Single
        Dim lY1 As Single
        Dim lX2 As Single
        Dim lY2 As Single
        Dim lX3 As Single
        Dim lY3 As Single
        Dim nRec As Integer
        Dim lY As Single

        DoSelection = enuSelect.enuSelectNone
        ' Before the figure is started, every click reports point 2, so the first drag stretches
        ' point 2 out from point 1.
        If Not mbRealLine Then
            DoSelection = enuSelect.enuSelectPoint2
            Exit Function
        End If
        lX1 = moPCD.XUserToDev(mfX1, mlScale)
        lY1 = moPCD.YUserToDev(mfY1, mlScale)
        lX2 = moPCD.XUserToDev(mfX2, mlScale)
        lY2 = moPCD.YUserToDev(mfY2, mlScale)
        lX3 = moPCD.XUserToDev(mfX3, mlScale)
        lY3 = moPCD.YUserToDev(mfY3, mlScale)
        'FIRST CHECK IN BOX SURROUNDING LINES
        Dim l1 As Single, l2 As Single, l3 As Single, l4 As Single
        l1 = fOri_X
        l2 = fOri_Y
        l3 = fOri_X + fWidth
        l4 = fOri_Y + fHeight
        ' Clicks outside the plot rectangle never hit. Min and Max allow a negative width or
        ' height.
        If (x >= System.Math.Min(l1, l3) And x <= System.Math.Max(l1, l3)) And (y >= System.Math.Min(l2, l4) And y <= System.Math.Max(l2, l4)) Then
            ' A handle is hit when both the x and y distance are at most 3 device pixels. For
            ' example, a click 3 pixels right and 2 above point 1 selects point 1.
            If (bBoxes And Math.Abs(x - lX1) <= 3 And Math.Abs(y - lY1) <= 3) Then
                DoSelection = enuSelect.enuSelectPoint1
            ElseIf (bBoxes And Math.Abs(x - lX2) <= 3 And Math.Abs(y - lY2) <= 3) Then
                DoSelection = enuSelect.enuSelectPoint2
            ElseIf (bBoxes And Math.Abs(x - lX3) <= 3) And (Math.Abs(y - lY3) <= 3) Then
                DoSelection = enuSelect.enuSelectPoint3
            Else
                ' Each level is tested as a horizontal segment from X2 to X3 with a 4 pixel
                ' tolerance. This uses mafY from the last CalculateLines, and the dashed base line
                ' is never hit-tested.
                For nRec = 0 To mafY.Length - 1
                    lY = moPCD.YUserToDev(mafY(nRec), mlScale)
                    If PointOnSegment(x, y, lX2, lY, lX3, lY, 4) Then
                        DoSelection = enuSelect.enuSelectAll
                        Exit For
                    End If 'PointOnSegment
                Next nRec
            End If
        End If

    End Function 'DoSelection

    ''' <summary>
    ''' Fills mafY from the anchors: level = Y3 + ratio × (Y2 − Y1). With Y1 = 100, Y2 = 120 and Y3
    ''' = 110, the default ratios give 122.36, 130 and 142.36.
    ''' </summary>
    Private Sub CalculateLines()
        Dim fVerDiff As Single
        Dim nRec As Integer

        fVerDiff = mfY2 - mfY1
        ' Until editing starts, point 3 follows point 2. The 50 pixel offset is turned into user x
        ' units through the difference of two device-to-user conversions, so it holds at any zoom.
        If Not mbEditing Then
            ' initialize extension base line 50 px away from x2
            mfY3 = mfY2
            mfX3 = mfX2 + (moPCD.XDevToUser(50, mlScale) - moPCD.XDevToUser(0, mlScale))
        End If

        Dim fYStart As Single

        fYStart = mfY3

        ' A downward move from point 1 to point 2 gives a negative difference, so the levels then
        ' fall below Y3.
        For nRec = 0 To mafY.Length - 1
            mafY(nRec) = fYStart + CSng(mafRatios(nRec) * fVerDiff)
        Next nRec
    End Sub 'CalculateLines

    ''' <summary>
    ''' Draws a label beside the point (fX, fY): right-aligned to its left when bShowAtLeft is set,
    ''' otherwise left-aligned to its right. The gap is 2 device pixels each way, and the gridline
    ''' colour is used.
    ''' </summary>
    Private Sub DrawLabel(ByVal sLabel As String, ByVal fX As Single, ByVal fY As Single, ByVal bShowAtLeft As Boolean)
        Dim fHorDiff As Single
        Dim fVerDiff As Single
        Dim x As Single
        Dim y As Single
        Dim nScale As Integer

        ' A 2 pixel offset in user units, computed from the difference of two conversions so it
        ' scales with zoom.
        fHorDiff = System.Math.Abs(moPCD.XDevToUser(2, mlScale) - moPCD.XDevToUser(0, mlScale))
        fVerDiff = System.Math.Abs(moPCD.YDevToUser(2, mlScale) - moPCD.YDevToUser(0, mlScale))
        ' The vertical nudge is up or down depending on whether point 1 lies left of point 2.
        fVerDiff = Math.Abs(fVerDiff) * CSng(IIf(mfX1 < mfX2, -1, 1))
        nScale = moPCD.DrawScale
        moPCD.DrawScale = 0
        If bShowAtLeft Then
            x = moPCD.XUserToDev(fX - fHorDiff, mlScale)
            y = moPCD.YUserToDev(fY + fVerDiff, mlScale)
            moPCD.Text(sLabel, x, y, 0, 0, moPCD.Palette(ZenveLor.enuPCDPalette.enuPalGridlines), Nothing, ZenveLor.enuTextFormat.enuTextFormatRight Or ZenveLor.enuTextFormat.enuTextFormatVCenter)
        Else
            x = moPCD.XUserToDev(fX + fHorDiff, mlScale)
            y = moPCD.YUserToDev(fY + fVerDiff, mlScale)
            moPCD.Text(sLabel, x, y, 0, 0, moPCD.Palette(ZenveLor.enuPCDPalette.enuPalGridlines), Nothing, ZenveLor.enuTextFormat.enuTextFormatLeft Or ZenveLor.enuTextFormat.enuTextFormatVCenter)
        End If
        moPCD.DrawScale = nScale

    End Sub 'DrawLabel

    ''' <summary>
    ''' Picks decimals from the lower of the two anchor prices: below 3 gives four places, below 10
    ''' gives three, and otherwise two. For example, when the lower price is 2.5, a level of 2.5
    ''' prints as 2.5000.
    ''' </summary>
    Private Function FormatPrice(ByVal fPrice As Single) As String
        Dim sFormat As String
        Dim fPriceMin As Single

        fPriceMin = System.Math.Min(mfY1, mfY2)
        If fPriceMin < 3 Then
            sFormat = "0.0000"
        ElseIf fPriceMin < 10 Then
            sFormat = "0.000"
        Else
            sFormat = "0.00"
        End If
        FormatPrice = Format(fPrice, sFormat)

    End Function 'FormatPrice

#End Region 'Private Methods

    Public Sub New()
        MyBase.New()
        moSettings = New CDrawSettingsFibonacciExt()
        ' The Fibonacci extensions, as parts of the move from point 1 to point 2.
        mafRatios = New Single() {0.618!, 1.0!, 1.618!}
        ' mafY is sized to match the ratios here, so Draw, DoSelection and CalculateLines can loop
        ' over it before any level has been computed.
        ReDim mafY(mafRatios.Length - 1)
    End Sub

End Class 'CDrawFibonacciExt
