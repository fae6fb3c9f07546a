' Implements a chart drawing object that paints a straight line between two user-space points,
' with an arrowhead at the second point, and lets the user create, drag and reshape it with the
' mouse. MouseDown hit-tests through DoSelection and snapshots the points, MouseMove moves one
' endpoint or both, and MouseUp redraws, rounds the X values and reports a change to the picture
' through GraphChange. Draw calls CalculatePoints to build the arrowhead in device coordinates,
' and DoSelection later reuses those cached points to hit-test the head. Persistence goes through
' moSettings: X values are stored as dates via ConvertTBOToDate and turned back into X positions
' by ConvertDateToTBO once a data provider is known, either in SetSettings or in Initialize.
Option Explicit On
Imports System.Runtime.InteropServices
Imports ZenveLor

Imports VelnoMex.modGraphUtils

''' <summary>
''' COM-visible class with fixed class and interface identifiers; it joins the graph framework
''' through the CGraphBase overrides below.
''' </summary>
<ComClass("3847F1B0-D6F6-4CFD-9229-51D4EEC62C42", "E36F43D9-B59C-4784-993C-7AE7A49211C1")> Public Class CDrawArrow
    Inherits CGraphBase

    ''' <summary>
    ''' Length of each arrowhead barb in device units; CalculatePoints applies it after converting
    ''' the endpoints to device coordinates, so the head size does not depend on the user scale.
    ''' </summary>
    Private Const ARROW_LEN As Integer = 25
    ''' <summary>
    ''' Half-angle between the shaft and each barb of the arrowhead, in radians, since
    ''' CalculatePoints feeds it straight to Math.Sin and Math.Cos.
    ''' </summary>
    Private Const ARROW_ANGLE As Single = 0.349065841795235 '20 grads

    ''' <summary>
    ''' Drawing surface and coordinate converter, set in Initialize; most public members exit early
    ''' while it or moDP is Nothing.
    ''' </summary>
    Private moPCD As IOTPicture

    ''' <summary>
    ''' Which part a drag is moving: chosen in MouseDown, switched on in MouseMove and reset to none
    ''' in MouseUp.
    ''' </summary>
    Private mnSelect As enuSelect
    Private mbSelected As Boolean
    ''' <summary>
    ''' False until the arrow exists. The first left click in MouseDown sets it and places both
    ''' points there; SetSettings restores it from saved settings, and Initialize clears it again
    ''' when either saved date is the OLE Automation zero date.
    ''' </summary>
    Private mbRealLine As Boolean
    ''' <summary>
    ''' True while a drag is in progress; Draw and DrawSelection use the XOR pen while it is set,
    ''' and MouseMove and MouseUp do nothing while it is clear.
    ''' </summary>
    Private mbMouseIn As Boolean
    Private moSettings As CDrawSettingsArrow

    ''' <summary>
    ''' Endpoint coordinates in user space: X is the position converted to and from dates by
    ''' ConvertTBOToDate and ConvertDateToTBO, and Y is saved unchanged as fY1/fY2. Point 2 carries
    ''' the arrowhead.
    ''' </summary>
    Private mfX1 As Single
    Private mfX2 As Single
    Private mfY1 As Single
    Private mfY2 As Single
    ''' <summary>
    ''' Copies of the endpoints taken at a left MouseDown; MouseUp compares against them to decide
    ''' whether to call GraphChange.
    ''' </summary>
    Private mfX1Orig As Single
    Private mfX2Orig As Single
    Private mfY1Orig As Single
    Private mfY2Orig As Single

    ''' <summary>
    ''' Last pointer position in user coordinates. Moving the whole arrow adds the difference from
    ''' this anchor and then advances it, so each MouseMove applies only the step since the previous
    ''' one.
    ''' </summary>
    Private mfX As Single
    Private mfY As Single

    ''' <summary>
    ''' Frame rectangle from the latest Draw or MouseDown, kept so MouseUp can redraw with the same
    ''' geometry.
    ''' </summary>
    Private mfOri_X As Single
    Private mfOri_Y As Single
    Private mfWidth As Single
    Private mfHeight As Single

    ''' <summary>
    ''' Arrowhead in device coordinates, filled by CalculatePoints: 2 is the tip (endpoint 2), and 1
    ''' and 3 are the barb ends. DoSelection reads these values as the last Draw left them.
    ''' </summary>
    Private mfDevTX1 As Single
    Private mfDevTX2 As Single
    Private mfDevTX3 As Single
    Private mfDevTY1 As Single
    Private mfDevTY2 As Single
    Private mfDevTY3 As Single

    ''' <summary>
    ''' Draws the selection boxes first, then the shaft and arrowhead with the settings' color,
    ''' style and width. The head points are computed in device space, converted back to user space
    ''' and drawn with DrawScale set to mlScale, like the shaft. DrawScale is then reset to 0, the
    ''' value DrawSelection uses for its device-space boxes.
    ''' </summary>
    Public Overrides Sub Draw(ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal nStartRec As Integer, ByVal nEndRec As Integer)

        Dim sNativeInfo As String = String.Empty
        Try
            Dim afDevTX(2) As Single
            Dim afDevTY(2) As Single
            Dim lStyle As enuLineStyle
            Dim lOldDrawMode As enuPCDDrawMode

            ' With no picture, no data provider, or a provider holding no records, there is
            ' nothing to draw against.
            If moPCD Is Nothing Or moDP Is Nothing Then Exit Sub
            If moDP.NumRec = 0 Then Exit Sub

            ' Cached so that MouseUp can call Draw again with the same frame.
            mfOri_X = fOri_X
            mfOri_Y = fOri_Y
            mfWidth = fWidth
            mfHeight = fHeight

            'if selected - draw selection
            If mbSelected Then DrawSelection()

            'if line is empty (do not exist) - exit
            If (mfX1 = mfX2) And (mfY1 = mfY2) Then Exit Sub

            lOldDrawMode = moPCD.DrawMode

            lStyle = moSettings.lLineStyle

            ' During a drag the XOR pen is used. MouseUp draws once with XOR still selected and
            ' once more after clearing mbMouseIn.
            If mbMouseIn Then
                moPCD.DrawMode = enuPCDDrawMode.enuDrawXorPen
            Else
                moPCD.DrawMode = enuPCDDrawMode.enuDrawCopyPen
            End If

            moPCD.DrawScale = mlScale

            moPCD.ForeColor = moSettings.lColor
            moPCD.LineStyle = lStyle
            moPCD.LineWidth = moSettings.lLineWidth

            ' Fills the mfDevT* fields from the current endpoints, so it must run before the copy
            ' below.
            CalculatePoints()

            afDevTX(2) = mfDevTX3
            afDevTX(1) = mfDevTX2
            afDevTX(0) = mfDevTX1
            afDevTY(2) = mfDevTY3
            afDevTY(1) = mfDevTY2
            afDevTY(0) = mfDevTY1

            ' Converts the head back to user units because Line and PolyLine are drawn with
            ' DrawScale = mlScale, the same space as mfX1..mfY2.
            Dim N As Integer
            For N = 0 To 2
                afDevTX(N) = moPCD.XDevToUser(afDevTX(N), mlScale)
                afDevTY(N) = moPCD.YDevToUser(afDevTY(N), mlScale)
            Next

            moPCD.Line(0, mfX1, mfY1, mfX2, mfY2, moSettings.lColor)
            ' Three points give an open V: barb, tip, barb.
            moPCD.PolyLine(afDevTX, afDevTY, 3, moSettings.lColor)
            ' Reset so that later drawing on the shared picture starts at scale 0.
            moPCD.DrawScale = 0

            moPCD.DrawMode = lOldDrawMode

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a setting or coordinate by numeric id. Ids 103 and 104 convert the X positions to
    ''' dates using the stored period and compression, or return Now when no data provider is set.
    ''' Ids 105 and 106 return Y unchanged, 108 always returns False, and any unknown id returns 0.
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
                    If (moDP Is Nothing) Then
                        GetProperties = Now
                    Else
                        GetProperties = ConvertTBOToDate(mfX1, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                    End If

                Case 104
                    If (moDP Is Nothing) Then
                        GetProperties = Now
                    Else
                        GetProperties = ConvertTBOToDate(mfX2, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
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
                    GetProperties = False

                Case Else
                    GetProperties = 0
            End Select

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Serializes moSettings after copying the current geometry into it; an empty arrow yields
    ''' Nothing.
    ''' </summary>
    Public Overrides Function GetSettings() As Byte()

        Dim sNativeInfo As String = String.Empty
        Try
            If IsEmpty Then
                GetSettings = Nothing
                Exit Function
            End If

            If Not moDP Is Nothing Then
                ' Dates are refreshed only while the provider's periodicity and compression match
                ' the stored ones; otherwise the dates already held in moSettings are written as
                ' they are. Y values are refreshed whenever a provider is set.
                If (moDP.Periodicity = moSettings.nPeriod) And (moDP.Compression = moSettings.nCompression) Then
                    moSettings.dX1 = ConvertTBOToDate(mfX1, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                    moSettings.dX2 = ConvertTBOToDate(mfX2, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                End If
                moSettings.fY1 = mfY1
                moSettings.fY2 = mfY2
            End If

            ' CByte turns True into 255 and False into 0; SetSettings reads a nonzero value back
            ' as True.
            moSettings.nRealLine = CByte(mbRealLine)

            GetSettings = moSettings.WriteToBinary

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns the same field that property id 107 reads.
    ''' </summary>
    Public Overrides Function GetTag() As Object

        Dim sNativeInfo As String = String.Empty
        Try
            GetTag = moSettings.lTag

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Binds the picture and data provider. For an arrow not yet placed, it loads style defaults
    ''' for the graph type (or only the palette's graph-line color when the picture has none) and
    ''' records the provider's periodicity, compression and exchange. For a placed arrow, it turns
    ''' the saved dates back into X positions, which covers settings loaded by SetSettings before a
    ''' provider was available.
    ''' </summary>
    Public Overrides Sub Initialize(ByVal oPicture As IOTPicture, ByVal oGraphManager As IOTGraphManager, ByVal oDP As COTDPBase)

        Dim sNativeInfo As String = String.Empty
        Dim abySettings As Object
        Try
            moDP = oDP
            moPCD = oPicture

            ' Without a provider nothing else is set up, but moPCD is still kept.
            If moDP Is Nothing Then Exit Sub

            If Not mbRealLine Then
                If moPCD.GetDefaultSettings(moSettings.GraphType, abySettings) Then
                    Call SetDefaultSettings(abySettings)
                Else
                    moSettings.lColor = moPCD.Palette(enuPCDPalette.enuPalGraphLine)
                End If
                moSettings.nPeriod = moDP.Periodicity
                moSettings.nCompression = moDP.Compression
                moSettings.sTPExchange = moDP.TradePeriodPC.Exchange
            Else
                ' A zero OLE Automation date on either end means there is no saved position, so
                ' the arrow is treated as not yet placed and the next left click creates it.
                If (moSettings.dX1 <> Date.FromOADate(0)) And (moSettings.dX2 <> Date.FromOADate(0)) Then
                    mfX1 = ConvertDateToTBO(moSettings.dX1, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                    mfX2 = ConvertDateToTBO(moSettings.dX2, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                    mfY1 = moSettings.fY1
                    mfY2 = moSettings.fY2
                Else
                    mbRealLine = False
                End If
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' True only when a data provider is present, the arrow is unselected, and either X is zero or
    ''' negative or both endpoints coincide; with no provider it is False. GetSettings returns
    ''' Nothing for an empty arrow.
    ''' </summary>
    Public Overrides ReadOnly Property IsEmpty() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                IsEmpty = (Not moDP Is Nothing) _
                            And (Not mbSelected) _
                            And ((mfX1 <= 0) Or (mfX2 <= 0) Or ((mfX1 = mfX2) And (mfY1 = mfY2)))

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Ignores its arguments and reports False whenever it completes.
    ''' </summary>
    Public Overrides Function IsOutdated(ByVal oDP As COTDPBase, ByVal dMinX As Date, ByVal dMaxX As Date, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single) As Boolean

        Dim sNativeInfo As String = String.Empty
        Try
            IsOutdated = False

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Hit-tests the click and, on the left button, starts a drag: the endpoints are snapshotted,
    ''' the drag mode is recorded and the pointer anchor is stored. The return value and Selected
    ''' both reflect whether anything was hit, whatever the button.
    ''' </summary>
    Public Overrides Function MouseDown(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean

        Dim sNativeInfo As String = String.Empty
        Try
            mfOri_X = fOri_X
            mfOri_Y = fOri_Y
            mfWidth = fWidth
            mfHeight = fHeight

            If (moPCD Is Nothing) Or (moDP Is Nothing) Then Exit Function

            ' A drag still open from an earlier press is finished through MouseUp first, so its
            ' redraw and change check complete before the new hit test.
            If (mbMouseIn) Then
                Call MouseUp(nButton, nShift, fX, fY, fOri_X, fOri_Y, fWidth, fHeight)
                mbMouseIn = False
            End If

            With Me
                Dim nSelect As enuSelect

                nSelect = .DoSelection(fX, fY, fOri_X, fOri_Y, fWidth, fHeight)
                ' Bit test on the button mask, so any press that includes the left button counts.
                If nButton And enuMouseButtons.enuLeftButton Then
                    ' Taken before a new arrow is placed below, so a first click normally differs
                    ' from these values and MouseUp reports a change unless the click lands on the
                    ' old coordinates.
                    mfX1Orig = mfX1
                    mfX2Orig = mfX2
                    mfY1Orig = mfY1
                    mfY2Orig = mfY2

                    mnSelect = nSelect
                    mbMouseIn = (mnSelect <> enuSelect.enuSelectNone)

                    mfX = moPCD.XDevToUser(fX, mlScale)
                    mfY = moPCD.YDevToUser(fY, mlScale)

                    ' First click on an unplaced arrow: both points start here. DoSelection
                    ' returns Point2 for an unplaced arrow, so the drag that follows pulls out the
                    ' arrowhead end while point 1 stays at the click.
                    If Not mbRealLine Then
                        mbRealLine = True
                        mfX1 = mfX
                        mfX2 = mfX
                        mfY1 = mfY
                        mfY2 = mfY
                    End If
                End If
                MouseDown = (nSelect <> enuSelect.enuSelectNone)
                .Selected = (nSelect <> enuSelect.enuSelectNone)
            End With

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Moves the dragged part to the pointer and returns True while a drag is active; with no drag
    ''' it returns False and changes nothing. It does not redraw.
    ''' </summary>
    Public Overrides Function MouseMove(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean

        Dim fTempX As Single
        Dim fTempY As Single

        Dim sNativeInfo As String = String.Empty
        Try
            If mbMouseIn = False Then Exit Function
            If (moPCD Is Nothing) Or (moDP Is Nothing) Then Exit Function

            MouseMove = True

            Dim bUsePriceMagnet As Boolean

            ' The picture's PriceMagnet is requested only when a single endpoint is dragged; a
            ' whole-arrow move passes False.
            bUsePriceMagnet = moPCD.PriceMagnet And (mnSelect = enuSelect.enuSelectPoint1 Or mnSelect = enuSelect.enuSelectPoint2)

            moPCD.PointDevToUser(fX, fY, fTempX, fTempY, bUsePriceMagnet, mlScale)

            Select Case mnSelect
                Case enuSelect.enuSelectPoint1
                    mfX1 = fTempX
                    mfY1 = fTempY

                Case enuSelect.enuSelectPoint2
                    mfX2 = fTempX
                    mfY2 = fTempY

                ' Translates by the step since the last event: with mfX = 10 and the pointer now
                ' at 12, both X values grow by 2, so the arrow keeps its user-space length and
                ' direction.
                Case enuSelect.enuSelectAll
                    mfX1 = mfX1 + (fTempX - mfX)
                    mfY1 = mfY1 + (fTempY - mfY)
                    mfX2 = mfX2 + (fTempX - mfX)
                    mfY2 = mfY2 + (fTempY - mfY)
            End Select

            mfX = fTempX
            mfY = fTempY

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Ends a drag: redraws, snaps both X values to whole numbers, redraws again, and calls
    ''' GraphChange when any coordinate differs from the MouseDown snapshot. Returns False when no
    ''' drag is in progress.
    ''' </summary>
    Public Overrides Function MouseUp(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean

        Dim sNativeInfo As String = String.Empty
        Try
            If mbMouseIn = False Then Exit Function
            If (moPCD Is Nothing) Or (moDP Is Nothing) Then Exit Function

            ' Drawn while mbMouseIn is still True, so this pass uses the XOR pen; the second Draw,
            ' after it is cleared, uses the copy pen at the rounded positions.
            Draw(mfOri_X, mfOri_Y, mfWidth, mfHeight, 0, 0)
            mbMouseIn = False

            ' Math.Round works on the Single widened to Double and rounds halves to even: 12.5
            ' becomes 12, 13.5 becomes 14 and 12.6 becomes 13. Y stays fractional.
            mfX1 = Math.Round(mfX1)
            mfX2 = Math.Round(mfX2)

            Draw(mfOri_X, mfOri_Y, mfWidth, mfHeight, 0, 0)
            mnSelect = enuSelect.enuSelectNone

            If (mfX1Orig <> mfX1) Or _
                (mfX2Orig <> mfX2) Or _
                (mfY1Orig <> mfY1) Or _
                (mfY2Orig <> mfY2) Then
                moPCD.GraphChange(Me)
            End If

            MouseUp = True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' A fixed prefix followed by the provider's symbol when a provider is set.
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Dim sName As String

                sName = "CDrawArrow: "
                If Not moDP Is Nothing Then _
                    sName = sName & moDP.Symbol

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
                ' The getter reads mbSelected, which the setter stores.
                Selected = mbSelected

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            Dim bMustDraw As Boolean

            ' Selection boxes are drawn only when the state actually changes; setting the same
            ' value again draws nothing.
            bMustDraw = (mbSelected <> Value)
            mbSelected = Value

            If bMustDraw Then Call DrawSelection()

        End Set
    End Property

    ''' <summary>
    ''' Writes a setting or coordinate using the ids GetProperties uses; unknown ids, including 108,
    ''' are ignored. Dates for 103 and 104 are converted only when a provider is set, and only id
    ''' -9992 asks the picture to refresh through GraphChange.
    ''' </summary>
    Public Overrides Sub SetProperties(ByVal nPropId As Short, ByVal Value As Object)

        Dim sNativeInfo As String = String.Empty
        Dim bMustRedraw As Boolean
        Try
            Select Case nPropId
                Case 100
                    moSettings.lLineStyle = CInt(Value)

                Case 101
                    moSettings.lLineWidth = CInt(Value)

                Case 102
                    moSettings.lColor = CInt(Value)

                Case 103
                    If Not moDP Is Nothing Then
                        mfX1 = ConvertDateToTBO(CDate(Value), moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                    End If

                Case 104
                    If Not moDP Is Nothing Then
                        mfX2 = ConvertDateToTBO(CDate(Value), moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                    End If

                Case 105
                    mfY1 = CSng(Value)

                Case 106
                    mfY2 = CSng(Value)

                Case 107
                    moSettings.lTag = CInt(Value)

                Case -9996
                    moSettings.GraphType = CInt(Value)

                Case -9999
                    moSettings.nChartZone = CInt(Value)

                Case -9998
                    moSettings.nPeriod = CInt(Value)

                Case -9997
                    moSettings.nCompression = CShort(Value)

                Case -9993
                    moSettings.sTPExchange = CStr(Value)

                Case -9992
                    moSettings.bShowAcrossTimeframes = CBool(Value)
                    bMustRedraw = True
            End Select

            If bMustRedraw And Not moPCD Is Nothing Then _
                moPCD.GraphChange(Me)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Loads serialized settings and restores the placed flag. When a provider is already bound and
    ''' both saved dates are nonzero, the positions are rebuilt now; with no provider yet,
    ''' Initialize does this later.
    ''' </summary>
    Public Overrides Sub SetSettings(ByVal oValue() As Byte)

        Dim sNativeInfo As String = String.Empty
        Try
            moSettings.LoadFromBinary(oValue)

            mbRealLine = moSettings.nRealLine

            If mbRealLine And (Not moDP Is Nothing) Then
                If (moSettings.dX1 <> Date.FromOADate(0)) And (moSettings.dX2 <> Date.FromOADate(0)) Then
                    mfX1 = ConvertDateToTBO(moSettings.dX1, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                    mfX2 = ConvertDateToTBO(moSettings.dX2, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                    mfY1 = moSettings.fY1
                    mfY2 = moSettings.fY2
                End If
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Stores into the same field that property id 107 reads and writes.
    ''' </summary>
    Public Overrides Sub SetTag(ByVal oValue As Object)

        Dim sNativeInfo As String = String.Empty
        Try
            moSettings.lTag = CInt(oValue)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Overrides ReadOnly Property [Type]() As enuGraphType
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                [Type] = enuGraphType.enuGraphTypeArrow

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property


    ''' <summary>
    ''' Hit test for deletion without endpoint boxes, so only the shaft or a barb within 4 units
    ''' counts. An unplaced arrow reports a hit anywhere because DoSelection returns Point2 for it.
    ''' Nothing is removed here; the result only says whether the point is on the arrow.
    ''' </summary>
    Public Overrides Function Delete(ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean

        Dim sNativeInfo As String = String.Empty
        Try
            Dim nSelect As enuSelect

            If (moPCD Is Nothing) Or (moDP Is Nothing) Then Exit Function

            With Me
                nSelect = .DoSelection(fX, fY, fOri_X, fOri_Y, fWidth, fHeight, False)
            End With
            Delete = (nSelect <> enuSelect.enuSelectNone)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Shows the trend-line settings dialog modally for this object and returns whether the dialog
    ''' reports a change.
    ''' </summary>
    Public Overrides Function DoSettings(ByVal oParent As Object) As Boolean

        Dim sNativeInfo As String = String.Empty
        Try
            Dim oSet As frmTrendLineSet

            oSet = New frmTrendLineSet

            oSet.Initialize(Me, moPCD)
            oSet.Text = TL("Arrow Settings")
            oSet.ShowDialog()

            DoSettings = oSet.SettingsChanged
            oSet.Dispose()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Draws a box around each endpoint in device coordinates, 3 units either side, matching the
    ''' 3-unit grab tolerance in DoSelection. Line style, width and draw mode are saved and put
    ''' back. The boxes use a solid 1-unit pen and a color derived from the background by
    ''' HighLightColor.
    ''' </summary>
    Private Sub DrawSelection()
        Dim fDevTX1, fDevTY1, fDevTX2, fDevTY2 As Single
        Dim lOldDrawMode As enuPCDDrawMode
        Dim lStyle As enuLineStyle
        Dim lLineWidth As Short

        fDevTX1 = moPCD.XUserToDev(mfX1, mlScale)
        fDevTY1 = moPCD.YUserToDev(mfY1, mlScale)
        fDevTX2 = moPCD.XUserToDev(mfX2, mlScale)
        fDevTY2 = moPCD.YUserToDev(mfY2, mlScale)

        lOldDrawMode = moPCD.DrawMode
        lStyle = moPCD.LineStyle
        lLineWidth = moPCD.LineWidth

        If mbMouseIn Then
            moPCD.DrawMode = enuPCDDrawMode.enuDrawXorPen
        Else
            moPCD.DrawMode = enuPCDDrawMode.enuDrawCopyPen
        End If
        moPCD.LineStyle = enuLineStyle.enuLineStyleSolid
        moPCD.LineWidth = 1

        moPCD.ForeColor = moSettings.lColor
        ' Scale 0 pairs with the device coordinates computed above, independent of mlScale.
        moPCD.DrawScale = 0

        moPCD.Line(enuLineFlags.B, fDevTX1 - 3, fDevTY1 - 3, fDevTX1 + 3, fDevTY1 + 3, HighLightColor(moPCD.BackColor))
        moPCD.Line(enuLineFlags.B, fDevTX2 - 3, fDevTY2 - 3, fDevTX2 + 3, fDevTY2 + 3, HighLightColor(moPCD.BackColor))

        moPCD.LineStyle = lStyle
        moPCD.LineWidth = lLineWidth

        moPCD.DrawMode = lOldDrawMode
    End Sub

    ''' <summary>
    ''' Copies only color, line style, width and the across-timeframes flag from the defaults blob;
    ''' position, tag, period and compression in moSettings stay untouched.
    ''' </summary>
    Private Sub SetDefaultSettings(ByRef abySettings() As Byte)
        Dim oSet As New CDrawSettingsArrow

        oSet.LoadFromBinary(abySettings)
        With moSettings
            .lColor = oSet.lColor
            .lLineStyle = oSet.lLineStyle
            .lLineWidth = oSet.lLineWidth
            .bShowAcrossTimeframes = oSet.bShowAcrossTimeframes
        End With
    End Sub

    ''' <summary>
    ''' Part of the arrow under the pointer: none, point 1, point 2 (the head end), or the whole
    ''' arrow.
    ''' </summary>
    Private Enum enuSelect
        enuSelectNone = 0
        enuSelectPoint1 = 1
        enuSelectPoint2 = 2
        enuSelectAll = 3
    End Enum

    ''' <summary>
    ''' Classifies a device-space point against the arrow. The point must lie inside the frame
    ''' rectangle. The tests then run in order: the endpoint 1 box, the endpoint 2 box (both only
    ''' when bBoxes is True), the shaft within 4 units, and the two barbs within 4 units. Example:
    ''' with endpoint 1 at (50,50), a click at (52,47) gives differences 2 and 3, both ≤ 3, so the
    ''' result is Point1.
    ''' </summary>
    Private Function DoSelection(ByVal x As Single, _
                                 ByVal y As Single, _
                                 ByVal fOri_X As Single, _
                                 ByVal fOri_Y As Single, _
                                 ByVal fWidth As Single, _
                                 ByVal fHeight As Single, _
                                 Optional ByRef bBoxes As Boolean = True) As enuSelect


        Dim fDevX1, fDevY1, fDevX2, fDevY2 As Single
        Dim fX1, fY1, fX2, fY2 As Single

        DoSelection = enuSelect.enuSelectNone

        ' An unplaced arrow always answers Point2, which makes MouseDown start a drag of the head
        ' end.
        If mbRealLine = False Then
            DoSelection = enuSelect.enuSelectPoint2
            Exit Function
        End If

        fDevX1 = moPCD.XUserToDev(mfX1, mlScale)
        fDevY1 = moPCD.YUserToDev(mfY1, mlScale)
        fDevX2 = moPCD.XUserToDev(mfX2, mlScale)
        fDevY2 = moPCD.YUserToDev(mfY2, mlScale)

        fX1 = fOri_X
        fY1 = fOri_Y
        fX2 = fOri_X + fWidth
        fY2 = fOri_Y + fHeight

        ' Min and Max accept a frame given with a negative width or height.
        If (x >= Math.Min(fX1, fX2) And x <= Math.Max(fX1, fX2)) And _
            (y >= Math.Min(fY1, fY2) And y <= Math.Max(fY1, fY2)) Then

            If (bBoxes) And (Math.Abs(x - fDevX1) <= 3) And (Math.Abs(y - fDevY1) <= 3) Then
                DoSelection = enuSelect.enuSelectPoint1
            ElseIf (bBoxes) And (Math.Abs(x - fDevX2) <= 3) And (Math.Abs(y - fDevY2) <= 3) Then
                DoSelection = enuSelect.enuSelectPoint2
            ElseIf (PointOnSegment(x, y, fDevX1, fDevY1, fDevX2, fDevY2, 4)) Then
                DoSelection = enuSelect.enuSelectAll
            ElseIf (PointOnSegment(x, y, mfDevTX1, mfDevTY1, mfDevTX2, mfDevTY2, 4)) Or _
                   (PointOnSegment(x, y, mfDevTX3, mfDevTY3, mfDevTX2, mfDevTY2, 4)) Then
                DoSelection = enuSelect.enuSelectAll
            End If
        End If

    End Function

    ''' <summary>
    ''' Builds the arrowhead at endpoint 2 in device coordinates. fAng is the shaft's angle to the
    ''' horizontal, folded into 0..π/2. Each of the four branches, picked by the direction from
    ''' point 1 to point 2, applies the signs that put both barbs ARROW_LEN back along the shaft,
    ''' ARROW_ANGLE either side of it.
    ''' </summary>
    Private Sub CalculatePoints()
        Dim fDevX1 As Single
        Dim fDevX2 As Single
        Dim fDevY1 As Single
        Dim fDevY2 As Single
        Dim fAngle1 As Single
        Dim fAngle2 As Single
        Dim fAng As Single

        fDevX1 = moPCD.XUserToDev(mfX1, mlScale)
        fDevX2 = moPCD.XUserToDev(mfX2, mlScale)
        fDevY1 = moPCD.YUserToDev(mfY1, mlScale)
        fDevY2 = moPCD.YUserToDev(mfY2, mlScale)

        ' A vertical shaft divides by zero, which for Single gives infinity, and Math.Atan of that
        ' is π/2, so no exception occurs.
        fAng = Math.Abs(Math.Atan((fDevY2 - fDevY1) / (fDevX2 - fDevX1)))

        mfDevTX2 = fDevX2
        mfDevTY2 = fDevY2

        ' Example for this branch: point 1 at (0,100), point 2 at (100,0). fAng = |atan(-1)| ≈
        ' 0.785, so fAngle1 = fAngle2 ≈ 0.436. Barb 1 lands at (100 - 0.906·25, 0 + 0.423·25) ≈
        ' (77.3, 10.6) and barb 3 at (100 - 0.423·25, 0 + 0.906·25) ≈ (89.4, 22.7), symmetric
        ' about the shaft.
        If fDevX1 <= fDevX2 And fDevY1 > fDevY2 Then
            fAngle2 = Math.PI / 2 - fAng - ARROW_ANGLE
            fAngle1 = fAng - ARROW_ANGLE
            mfDevTX1 = fDevX2 - Math.Cos(fAngle1) * ARROW_LEN
            mfDevTY1 = fDevY2 + Math.Sin(fAngle1) * ARROW_LEN

            mfDevTX3 = fDevX2 - Math.Sin(fAngle2) * ARROW_LEN
            mfDevTY3 = fDevY2 + Math.Cos(fAngle2) * ARROW_LEN
        ElseIf fDevX1 > fDevX2 And fDevY1 >= fDevY2 Then
            fAngle1 = Math.PI / 2 - fAng - ARROW_ANGLE
            fAngle2 = fAng - ARROW_ANGLE
            mfDevTX1 = fDevX2 + Math.Sin(fAngle1) * ARROW_LEN
            mfDevTY1 = fDevY2 + Math.Cos(fAngle1) * ARROW_LEN

            mfDevTX3 = fDevX2 + Math.Cos(fAngle2) * ARROW_LEN
            mfDevTY3 = fDevY2 + Math.Sin(fAngle2) * ARROW_LEN
        ElseIf fDevX1 > fDevX2 And fDevY1 < fDevY2 Then
            fAngle2 = Math.PI / 2 - fAng - ARROW_ANGLE
            fAngle1 = fAng - ARROW_ANGLE
            mfDevTX1 = fDevX2 + Math.Cos(fAngle1) * ARROW_LEN
            mfDevTY1 = fDevY2 - Math.Sin(fAngle1) * ARROW_LEN

            mfDevTX3 = fDevX2 + Math.Sin(fAngle2) * ARROW_LEN
            mfDevTY3 = fDevY2 - Math.Cos(fAngle2) * ARROW_LEN
        Else
            fAngle1 = Math.PI / 2 - fAng - ARROW_ANGLE
            fAngle2 = fAng - ARROW_ANGLE
            mfDevTX1 = fDevX2 - Math.Sin(fAngle1) * ARROW_LEN
            mfDevTY1 = fDevY2 - Math.Cos(fAngle1) * ARROW_LEN

            mfDevTX3 = fDevX2 - Math.Cos(fAngle2) * ARROW_LEN
            mfDevTY3 = fDevY2 - Math.Sin(fAngle2) * ARROW_LEN
        End If

    End Sub

    ''' <summary>
    ''' moSettings is created here because nearly every member reads it, including Initialize and
    ''' SetSettings.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        moSettings = New CDrawSettingsArrow()
    End Sub

End Class
