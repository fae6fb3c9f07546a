' Implements a rectangle drawn on a price chart, held as two opposite corners in chart user units
' (X from ConvertDateToTBO, Y a price). MouseDown, MouseMove and MouseUp form one drag cycle:
' MouseDown hit-tests with DoSelection and records which corner or the whole shape is grabbed,
' MouseMove moves those coordinates, and MouseUp settles them and reports the change through
' moPCD.GraphChange. Draw and DrawSelection render the outline and the corner markers onto the
' IOTPicture given to Initialize. GetSettings and SetSettings persist the shape through
' CDrawSettingsRectangle, storing the X corners as dates so they can be mapped back to X positions
' once a data provider is present. In in-range mode the rectangle also gets centre lines, margin
' drawing and interior hit-testing.
Option Explicit On


Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex
Imports VelnoMex.modGraphUtils
''' <summary>
''' The ComClass attribute exposes the class to COM under the given class and interface GUIDs, so
''' its public overrides are also reachable by COM clients.
''' </summary>
<Microsoft.VisualBasic.ComClass("02CC0DC0-A2D7-4BED-992F-A72C8B010DD8", "E1A26B87-1AE9-49A4-9E67-A07538FA7E3F")> Public Class CDrawRectangle
    Inherits CGraphBase

    ''' <summary>
    ''' The hit-test result that DoSelection returns and that MouseMove uses to decide which
    ''' coordinates follow the mouse; enuSelectNone is the zero member, so an unassigned result
    ''' means no hit.
    ''' </summary>
    Private Enum enuSelect
        enuSelectNone
        enuSelectPoint1
        enuSelectPoint2
        enuSelectAll
    End Enum
    ''' <summary>
    ''' Drawing surface set by Initialize; every draw, coordinate conversion and GraphChange notice
    ''' goes through it.
    ''' </summary>
    Private moPCD As IOTPicture
    ''' <summary>
    ''' What the current drag moves; set at left-button MouseDown and reset to enuSelectNone by
    ''' MouseUp.
    ''' </summary>
    Private mnSelect As enuSelect
    Private mbSelected As Boolean
    ''' <summary>
    ''' False until the first left-button press places the shape; while False, DoSelection reports
    ''' enuSelectPoint2 for any point, so the first drag stretches the second corner out of the
    ''' first.
    ''' </summary>
    Private mbRealLine As Boolean
    ''' <summary>
    ''' True only between a MouseDown that hit the shape and the matching MouseUp; it selects draw
    ''' mode 7 instead of 13 and gates MouseMove and MouseUp.
    ''' </summary>
    Private mbMouseIn As Boolean
    Private moSettings As CDrawSettingsRectangle
    ''' <summary>
    ''' Corner coordinates in user units, X1/Y1 being corner 1 and X2/Y2 corner 2; they need not be
    ''' ordered, so X1 may exceed X2.
    ''' </summary>
    Private mfX1 As Single
    Private mfX2 As Single
    Private mfY1 As Single
    Private mfY2 As Single
    ''' <summary>
    ''' Copies of the corners taken at left-button MouseDown, compared in MouseUp to decide whether
    ''' GraphChange must be raised.
    ''' </summary>
    Private mfX1Orig As Single
    Private mfX2Orig As Single
    Private mfY1Orig As Single
    Private mfY2Orig As Single
    ''' <summary>
    ''' Last mouse position in user units; MouseMove moves the whole shape by the difference from
    ''' this anchor and then replaces it.
    ''' </summary>
    Private mfX As Single
    Private mfY As Single
    ''' <summary>
    ''' Plot-area origin and size from the latest Draw or MouseDown, reused by MouseUp when it
    ''' redraws.
    ''' </summary>
    Private mfOri_X As Single
    Private mfOri_Y As Single
    Private mfWidth As Single
	Private mfHeight As Single
	Private mfDistance As Single
	Private mfRec1 As Single
	Private mfRec2 As Single
    ''' <summary>
    ''' In-range mode flag, mirrored in moSettings.InRange by SetProperties id 111 and the InRange
    ''' property.
    ''' </summary>
    Private mbInRange As Boolean


    Public Overrides Sub Draw(ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal nStartRec As Integer, ByVal nEndRec As Integer)
        Dim zsNativeStack As String = String.Empty

        Try

            Dim e_X(4) As Single
            Dim e_Y(4) As Single

            ' Nothing is drawn until Initialize has supplied both the picture and a provider, nor
            ' when the provider holds no records.
            If moPCD Is Nothing Or moDP Is Nothing Then Exit Sub
            If moDP.NumRec = 0 Then Exit Sub

            ' The geometry is cached so MouseUp can call Draw with the same area later.
            mfOri_X = fOri_X
            mfOri_Y = fOri_Y
            mfWidth = fWidth
            mfHeight = fHeight

            ' Corner markers are drawn before the degenerate check, so a selected shape whose
            ' corners coincide still shows its markers.
            If mbSelected Then
                Call DrawSelection()
            End If

            ' A rectangle whose two corners are identical, as right after the first press, has no
            ' outline to draw.
            If mfX1 = mfX2 And mfY1 = mfY2 Then Exit Sub

            Dim nOldDrawMode As enuPCDDrawMode
            Dim nOldLineStyle As enuLineStyle

            nOldDrawMode = moPCD.DrawMode
            nOldLineStyle = CType(moSettings.lLineStyle, enuLineStyle)

            ' Mode 7 while a drag is in progress, mode 13 otherwise; the same choice is made in
            ' DrawSelection.
            moPCD.DrawMode = CType(IIf(mbMouseIn, CType(7, enuPCDDrawMode), CType(13, enuPCDDrawMode)), enuPCDDrawMode)
            moPCD.DrawScale = mlScale
            moPCD.ForeColor = moSettings.lColor
            moPCD.LineStyle = nOldLineStyle
            moPCD.LineWidth = CShort(moSettings.lLineWidth)

            ' Five vertices trace the outline and return to the start, so four segments close it;
            ' for X1=10, Y1=100, X2=20, Y2=90 the path is (10,100), (20,100), (20,90), (10,90),
            ' (10,100).
            e_X(0) = mfX1
            e_X(1) = mfX2
            e_X(2) = mfX2
            e_X(3) = mfX1
            e_X(4) = mfX1

            e_Y(0) = mfY1
            e_Y(1) = mfY1
            e_Y(2) = mfY2
            e_Y(3) = mfY2
            e_Y(4) = mfY1

            ' In-range mode draws through LineIntoMargin and adds a horizontal and a vertical
            ' centre line in line style 1; with Y1=100 and Y2=90 the horizontal one lies at 95.
            If mbInRange Then
                For i = 0 To 3
                    Call moPCD.LineIntoMargin(0, e_X(i), e_Y(i), e_X(i + 1), e_Y(i + 1), moSettings.lColor)
                Next i

                moPCD.LineStyle = CType(1, enuLineStyle)
                Call moPCD.LineIntoMargin(0, mfX1, (mfY1 + mfY2) / 2, mfX2, (mfY1 + mfY2) / 2, moSettings.lColor)
                Call moPCD.LineIntoMargin(0, (mfX1 + mfX2) / 2, mfY1, (mfX1 + mfX2) / 2, mfY2, moSettings.lColor)
            Else
                For i = 0 To 3
                    Call moPCD.Line(0, e_X(i), e_Y(i), e_X(i + 1), e_Y(i + 1), moSettings.lColor)
                Next i
            End If

            ' Only the draw scale and draw mode are put back here.
            moPCD.DrawScale = 0
            moPCD.DrawMode = nOldDrawMode
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, zsNativeStack)
            ' The managed stack trace and the native stack text are logged together.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & zsNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Property ids are shared with SetProperties. Ids 103 and 104 return corner dates, which fall
    ''' back to Now when there is no data provider.
    ''' </summary>
    ''' <summary>
    ''' The points that place the graph, as X (TBO) and Y (price) pairs.
    ''' </summary>
    Private Function GraphPoints() As Single()
        Return New Single() {mfX1, mfY1, mfX2, mfY2}
    End Function

    ''' <summary>
    ''' Reads one value by id, using the same ids as SetProperties; ids 103 and 104 convert the
    ''' stored X corners back to dates with the saved period, compression and timeframe flag.
    ''' </summary>
    Public Overrides Function GetProperties(ByVal nPropId As Short) As Object
        Dim zsNativeStack As String = String.Empty

        Try
            Select Case nPropId
                Case 100
                    GetProperties = moSettings.lLineStyle
                Case 101
                    GetProperties = moSettings.lLineWidth
                Case 102
                    GetProperties = moSettings.lColor
                Case 103
                    If moDP Is Nothing = False Then
                        GetProperties = ConvertTBOToDate(mfX1, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                    Else
                        GetProperties = Now
                    End If
                Case 104
                    If moDP Is Nothing = False Then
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
                Case -9994
                    ' Returns the four corner values in the order X1, Y1, X2, Y2.
                    GetProperties = GraphPoints()
                Case 108
                    ' Id 108 is constant False, and SetProperties ignores it.
                    GetProperties = False
                Case 111
                    GetProperties = moSettings.InRange
                ' Unknown ids, including -9995 which SetProperties accepts, read as 0.
                Case Else
                    GetProperties = 0
            End Select
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, zsNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & zsNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing for an empty shape; otherwise it refreshes the stored corners and serializes
    ''' the settings object.
    ''' </summary>
    Public Overrides Function GetSettings() As Byte()
        Dim zsNativeStack As String = String.Empty

        Try
            If IsEmpty Then
                GetSettings = Nothing
            Else
                If moDP Is Nothing = False Then
                    ' The X corners are turned into dates only when the provider's periodicity and
                    ' compression match the saved ones; otherwise dX1 and dX2 keep the values from
                    ' the last save or load, while the Y values are always refreshed.
                    If moDP.Periodicity = moSettings.nPeriod AndAlso moDP.Compression = moSettings.nCompression Then
                        moSettings.dX1 = ConvertTBOToDate(mfX1, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                        moSettings.dX2 = ConvertTBOToDate(mfX2, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                    End If
                    moSettings.fY1 = mfY1
                    moSettings.fY2 = mfY2
                End If

                ' CByte(True) is 255 and CByte(False) is 0; SetSettings tests for nonzero, so
                ' either nonzero value restores the flag.
                moSettings.nRealLine = CByte(mbRealLine)
                GetSettings = moSettings.WriteToBinary()
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, zsNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & zsNativeStack, False)
        End Try
    End Function

    Public Overrides Function GetTag() As Object
        Dim zsNativeStack As String = String.Empty

        Try
            GetTag = moSettings.lTag
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, zsNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & zsNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' The order of calls matters: SetSettings may run before or after this, and whichever one runs
    ''' with a provider present converts the stored dates to X positions.
    ''' </summary>
    Public Overrides Sub Initialize(ByVal oPicture As IOTPicture, ByVal oGraphManager As IOTGraphManager, ByVal oDP As COTDPBase)
        Dim zsNativeStack As String = String.Empty

        Try
            ' Both references are kept even when one is Nothing, so a later call sees whatever was
            ' supplied.
            moDP = oDP
            moPCD = oPicture

            If moDP Is Nothing Then Exit Sub
            If oPicture Is Nothing Then Exit Sub

            ' A shape not yet placed takes its style from the picture's defaults for this graph
            ' type, or palette entry 23 as its colour, and is tied to the provider's current
            ' periodicity, compression and exchange.
            If mbRealLine = False Then
                Dim vSettings As Object
                If moPCD.GetDefaultSettings(moSettings.GraphType, vSettings) Then
                    Call SetDefaultSettings(vSettings)
                Else
                    moSettings.lColor = moPCD.Palette(CType(23, enuPCDPalette))
                End If

                moSettings.nPeriod = moDP.Periodicity
                moSettings.nCompression = moDP.Compression
                moSettings.sTPExchange = moDP.TradePeriodPC.Exchange
            Else
                ' Both stored dates must differ from the zero OLE date for the saved corners to be
                ' usable; otherwise the shape reverts to unplaced, and the next left-button press
                ' starts a new rectangle.
                If moSettings.dX1 = Date.FromOADate(0) = False And moSettings.dX2 = Date.FromOADate(0) = False Then
                    mfX1 = ConvertDateToTBO(moSettings.dX1, moDP, moSettings.bShowAcrossTimeframes, CInt(moSettings.nPeriod), moSettings.nCompression)
                    mfX2 = ConvertDateToTBO(moSettings.dX2, moDP, moSettings.bShowAcrossTimeframes, CInt(moSettings.nPeriod), moSettings.nCompression)
                    mfY1 = moSettings.fY1
                    mfY2 = moSettings.fY2
                Else
                    mbRealLine = False
                End If
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, zsNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & zsNativeStack, False)
        End Try
    End Sub

    Public Overrides ReadOnly Property IsEmpty() As Boolean
        Get
            Dim zsNativeStack As String = String.Empty

            Try
                ' Not proves to bind after Is, and And before Or inside the parentheses, so the
                ' shape is empty only when a provider exists, it is not selected, and either X
                ' corner is at or below zero or both corners coincide; without a provider it never
                ' counts as empty.
                IsEmpty = Not moDP Is Nothing And mbSelected = False And (mfX1 <= 0 Or mfX2 <= 0 Or mfX1 = mfX2 And mfY1 = mfY2)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, zsNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & zsNativeStack, False)
            End Try
        End Get
    End Property

    Public Overrides Function IsOutdated(ByVal oDP As COTDPBase, ByVal dMinX As Date, ByVal dMaxX As Date, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single) As Boolean
        Dim zsNativeStack As String = String.Empty

        Try
            ' Reports False for every input; the arguments are not consulted.
            IsOutdated = False
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, zsNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & zsNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Starts a drag cycle; the return value and Selected reflect whether the point hit the shape,
    ''' whichever button was pressed.
    ''' </summary>
    Public Overrides Function MouseDown(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        Dim zsNativeStack As String = String.Empty

        Try
            Dim nWhat As enuSelect

            mfOri_X = fOri_X
            mfOri_Y = fOri_Y
            mfWidth = fWidth
            mfHeight = fHeight

            If moPCD Is Nothing Or moDP Is Nothing Then Exit Function

            ' A drag whose MouseUp was never delivered is finished first, so its redraw and change
            ' notice still happen before a new hit test.
            If mbMouseIn Then
                Call MouseUp(nButton, nShift, fX, fY, fOri_X, fOri_Y, fWidth, fHeight)
                mbMouseIn = False
            End If

            nWhat = DoSelection(fX, fY, fOri_X, fOri_Y, fWidth, fHeight)
            ' Bit 1 of the button mask is the left button; only it snapshots the corners and
            ' starts moving anything.
            If (nButton And 1) <> 0 Then
                mfX1Orig = mfX1
                mfX2Orig = mfX2
                mfY1Orig = mfY1
                mfY2Orig = mfY2

                mnSelect = nWhat
                mbMouseIn = mnSelect <> enuSelect.enuSelectNone

                mfX = moPCD.XDevToUser(fX, mlScale)
                mfY = moPCD.YDevToUser(fY, mlScale)

                ' On the first left-button press both corners collapse onto the press point, and
                ' because DoSelection reported enuSelectPoint2, MouseMove then drags corner 2 to
                ' span the rectangle.
                If Not mbRealLine Then
                    mbRealLine = True
                    mfX1 = mfX
                    mfX2 = mfX
                    mfY1 = mfY
                    mfY2 = mfY
                End If
            End If

            MouseDown = nWhat <> enuSelect.enuSelectNone
            ' Setting Selected redraws the corner markers only when the selection state actually
            ' changes.
            Selected = nWhat <> enuSelect.enuSelectNone
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, zsNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & zsNativeStack, False)
        End Try
    End Function

    Public Overrides Function MouseMove(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        Dim zsNativeStack As String = String.Empty

        Try
            ' Moves are ignored unless a MouseDown hit the shape; in that case False is returned.
            If mbMouseIn = False Then Exit Function
            If moPCD Is Nothing Or moDP Is Nothing Then Exit Function

            MouseMove = True
            Dim bMagnet As Boolean
            ' Price snapping applies only when a single corner is dragged, not when the whole
            ' shape is moved.
            bMagnet = moPCD.PriceMagnet And (mnSelect = enuSelect.enuSelectPoint1 Or mnSelect = enuSelect.enuSelectPoint2)
            Dim fNewX As Single, fNewY As Single
            moPCD.PointDevToUser(fX, fY, fNewX, fNewY, bMagnet, mlScale)

            Select Case mnSelect
                Case enuSelect.enuSelectPoint1
                    mfX1 = fNewX
                    mfY1 = fNewY

                Case enuSelect.enuSelectPoint2
                    mfX2 = fNewX
                    mfY2 = fNewY

                ' Moving the whole shape adds the mouse delta to both corners; with the anchor at
                ' X 50 and the new X 53, X1 and X2 each grow by 3.
                Case enuSelect.enuSelectAll
                    mfX1 = mfX1 + (fNewX - mfX)
                    mfY1 = mfY1 + (fNewY - mfY)
                    mfX2 = mfX2 + (fNewX - mfX)
                    mfY2 = mfY2 + (fNewY - mfY)
            End Select

            ' The anchor moves with the mouse, so each event applies only the delta since the
            ' previous one.
            mfX = fNewX
            mfY = fNewY
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, zsNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & zsNativeStack, False)
        End Try
    End Function

    Public Overrides Function MouseUp(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        Dim zsNativeStack As String = String.Empty

        Try
            If mbMouseIn = False Then Exit Function
            If moPCD Is Nothing Or moDP Is Nothing Then Exit Function

            ' The first Draw runs with mbMouseIn still True, so it uses mode 7 at the unrounded
            ' coordinates; after the flag is cleared the second Draw uses mode 13 at the rounded
            ' ones.
            Call Draw(mfOri_X, mfOri_Y, mfWidth, mfHeight, 0, 0)

            mbMouseIn = False

            ' X corners are rounded to whole units with Math.Round's default rounding to even, so
            ' 12.6 becomes 13 and 12.5 becomes 12; Y values stay unrounded.
            mfX1 = CSng(Math.Round(mfX1))
            mfX2 = CSng(Math.Round(mfX2))

            Call Draw(mfOri_X, mfOri_Y, mfWidth, mfHeight, 0, 0)

            mnSelect = enuSelect.enuSelectNone

            ' GraphChange is raised only if some corner differs from the snapshot taken at
            ' MouseDown, including a difference caused by the rounding above.
            If mfX1Orig <> mfX1 Or mfX2Orig <> mfX2 Or mfY1Orig <> mfY1 Or mfY2Orig <> mfY2 Then
                moPCD.GraphChange(Me)
            End If

            MouseUp = True
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, zsNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & zsNativeStack, False)
        End Try
    End Function

    Public Overrides ReadOnly Property Name() As String
        Get
            Dim zsNativeStack As String = String.Empty
            Dim zName As String

            Try
                ' The name is the class label followed by the provider's symbol, or the bare label
                ' without a provider.
                zName = "CDrawRectangle: "
                If moDP Is Nothing = False Then zName = zName & moDP.Symbol
                Name = zName
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, zsNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & zsNativeStack, False)
            End Try
        End Get
    End Property

    Public Overrides Property Selected() As Boolean
        Get
            Dim zsNativeStack As String = String.Empty

            Try
                Selected = mbSelected
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, zsNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & zsNativeStack, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            ' The setter has no exception filter, and DrawSelection uses moPCD directly, so the
            ' picture must be set before the selection state changes.
            Dim bOldSelected As Boolean
            bOldSelected = mbSelected
            mbSelected = Value
            If bOldSelected <> Value Then
                Call DrawSelection()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Writes one value by id, the counterpart of GetProperties; unknown ids are ignored, and a
    ''' value that cannot be converted throws inside the Try.
    ''' </summary>
    Public Overrides Sub SetProperties(ByVal nPropId As Short, ByVal Value As Object)
        Dim zsNativeStack As String = String.Empty

        Try
            Dim bDraw As Boolean
            Select Case nPropId
                Case 100
                    moSettings.lLineStyle = CInt(Value)
                Case 101
                    moSettings.lLineWidth = CInt(Value)
                Case 102
                    moSettings.lColor = CInt(Value)
                Case 103
                    ' Date corners are applied only when a provider is present to convert them;
                    ' otherwise the value is dropped.
                    If moDP Is Nothing = False Then
                        mfX1 = ConvertDateToTBO(CDate(Value), moDP, moSettings.bShowAcrossTimeframes, CInt(moSettings.nPeriod), moSettings.nCompression)
                    End If
                Case 104
                    If moDP Is Nothing = False Then
                        mfX2 = ConvertDateToTBO(CDate(Value), moDP, moSettings.bShowAcrossTimeframes, CInt(moSettings.nPeriod), moSettings.nCompression)
                    End If
                Case 105
                    mfY1 = CSng(Value)
                Case 106
                    mfY2 = CSng(Value)
                Case 107
                    moSettings.lTag = CInt(Value)
                Case 111
                    ' The field and the settings flag are updated together so that Draw, Type and
                    ' the saved settings agree.
                    mbInRange = CBool(Value)
                    moSettings.InRange = mbInRange
                Case -9996
                    moSettings.GraphType = CType(Value, enuGraphType)
                Case -9999
                    moSettings.nChartZone = CType(Value, enuPCDChartZone)
                Case -9998
                    moSettings.nPeriod = CType(Value, enuPeriodicity)
                Case -9997
                    moSettings.nCompression = CShort(Value)
                Case -9993
                    moSettings.sTPExchange = CStr(Value)
                Case -9992
                    moSettings.bShowAcrossTimeframes = CBool(Value)
                    ' Only the timeframe flag asks the picture to handle the change; the other ids
                    ' leave redrawing to the caller.
                    bDraw = True
                Case -9995
                    ' Id -9995 sets the placed flag directly and has no matching getter.
                    mbRealLine = CBool(Value)
            End Select
            If bDraw And Not moPCD Is Nothing Then moPCD.GraphChange(Me)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, zsNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & zsNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Restores the settings from bytes; when a provider is already present and both stored dates
    ''' are set, the corners are rebuilt here, otherwise Initialize does it.
    ''' </summary>
    Public Overrides Sub SetSettings(ByVal oValue() As Byte)
        Dim zsNativeStack As String = String.Empty

        Try
            Call moSettings.LoadFromBinary(oValue)

            mbRealLine = moSettings.nRealLine <> 0
            If mbRealLine = True And moDP Is Nothing = False And moSettings.dX1 = Date.FromOADate(0) = False And moSettings.dX2 = Date.FromOADate(0) = False Then
                mfX1 = ConvertDateToTBO(moSettings.dX1, moDP, moSettings.bShowAcrossTimeframes, CInt(moSettings.nPeriod), moSettings.nCompression)
                mfX2 = ConvertDateToTBO(moSettings.dX2, moDP, moSettings.bShowAcrossTimeframes, CInt(moSettings.nPeriod), moSettings.nCompression)
                mfY1 = moSettings.fY1
                mfY2 = moSettings.fY2
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, zsNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & zsNativeStack, False)
        End Try
    End Sub

    Public Overrides Sub SetTag(ByVal oValue As Object)
        Dim zsNativeStack As String = String.Empty

        Try
            moSettings.lTag = CInt(oValue)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, zsNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & zsNativeStack, False)
        End Try
    End Sub

    Public Overrides ReadOnly Property [Type]() As ZenveLor.enuGraphType
        Get
            Dim zsNativeStack As String = String.Empty

            Try
                ' The reported graph type depends only on in-range mode: 33 when it is on, 26 when
                ' it is off.
                If mbInRange Then
                    [Type] = CType(33, ZenveLor.enuGraphType)
                Else
                    [Type] = CType(26, ZenveLor.enuGraphType)
                End If
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, zsNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & zsNativeStack, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' A hit for deletion counts only on the outline or, in in-range mode, inside it, because
    ''' corner boxes are switched off; an unplaced shape always reports a hit, since DoSelection
    ''' returns enuSelectPoint2 for it.
    ''' </summary>
    Public Overrides Function Delete(ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        Dim zsNativeStack As String = String.Empty

        Try
            If moPCD Is Nothing Or moDP Is Nothing Then Exit Function

            Dim nWhat As enuSelect
            nWhat = DoSelection(fX, fY, fOri_X, fOri_Y, fWidth, fHeight, False)
            Delete = nWhat <> enuSelect.enuSelectNone
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, zsNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & zsNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Shows the settings dialog modally, titled according to the mode, and returns whether the
    ''' dialog changed anything; Using disposes the form afterwards.
    ''' </summary>
    Public Overrides Function DoSettings(ByVal oParent As Object) As Boolean
        Dim zsNativeStack As String = String.Empty

        Try
            Using oFrm As New frmTrendLineSet
                With oFrm
                    Call .Initialize(Me, moPCD)
                    If mbInRange Then
                        .Text = TL("Inside Range Settings")
                    Else
                        .Text = TL("Rectangle Line Settings")
                    End If
                    Call .ShowDialog()
                    DoSettings = .SettingsChanged
                End With
            End Using
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, zsNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & zsNativeStack, False)
        End Try
    End Function


    ''' <summary>
    ''' Draws a marker at each corner in device units: coordinates are converted with XUserToDev and
    ''' YUserToDev and DrawScale is set to 0, unlike Draw, which passes user units with DrawScale
    ''' set to mlScale.
    ''' </summary>
    Private Sub DrawSelection()
        Dim fX1 As Single
        Dim fY1 As Single
        Dim fX2 As Single
        Dim fy2 As Single

        fX1 = moPCD.XUserToDev(mfX1, mlScale)
        fY1 = moPCD.YUserToDev(mfY1, mlScale)
        fX2 = moPCD.XUserToDev(mfX2, mlScale)
        fy2 = moPCD.YUserToDev(mfY2, mlScale)

        Dim nOldDrawMode As enuPCDDrawMode
        Dim nOldLineStyle As enuLineStyle
        Dim nOldLineWidth As Short

        ' The picture's style, width and draw mode are saved and put back, so drawing the markers
        ' leaves the pen state as it found it.
        nOldDrawMode = moPCD.DrawMode
        nOldLineStyle = moPCD.LineStyle
        nOldLineWidth = moPCD.LineWidth

        moPCD.DrawMode = CType(IIf(mbMouseIn, CType(7, enuPCDDrawMode), CType(13, enuPCDDrawMode)), enuPCDDrawMode)
        moPCD.LineStyle = CType(0, enuLineStyle)
        moPCD.LineWidth = 1S
        moPCD.ForeColor = moSettings.lColor
        moPCD.DrawScale = 0

        If mbInRange Then
            ' Each marker spans 3 device units each side of the corner; a corner at (100,40) gives
            ' a box from (97,37) to (103,43), drawn in the highlight colour derived from the
            ' background.
            moPCD.LineIntoMargin(22, fX1 - 3, fY1 - 3, fX1 + 3, fY1 + 3, HighLightColor(moPCD.BackColor))
            moPCD.LineIntoMargin(22, fX2 - 3, fy2 - 3, fX2 + 3, fy2 + 3, HighLightColor(moPCD.BackColor))
        Else
            moPCD.Line(22, fX1 - 3, fY1 - 3, fX1 + 3, fY1 + 3, HighLightColor(moPCD.BackColor))
            moPCD.Line(22, fX2 - 3, fy2 - 3, fX2 + 3, fy2 + 3, HighLightColor(moPCD.BackColor))
        End If

        moPCD.LineStyle = nOldLineStyle
        moPCD.LineWidth = nOldLineWidth
        moPCD.DrawMode = nOldDrawMode
    End Sub

    ''' <summary>
    ''' Parses default settings into a temporary object and copies only colour, line style, line
    ''' width and the timeframe flag; period, compression, tag and corners remain unchanged.
    ''' </summary>
    Private Sub SetDefaultSettings(ByRef abySettings() As Byte)
        Dim oSettings As CDrawSettingsRectangle
        oSettings = New CDrawSettingsRectangle
        Call oSettings.LoadFromBinary(abySettings)

        With moSettings
            .lColor = oSettings.lColor
            .lLineStyle = oSettings.lLineStyle
            .lLineWidth = oSettings.lLineWidth
            .bShowAcrossTimeframes = oSettings.bShowAcrossTimeframes
        End With
    End Sub

    ''' <summary>
    ''' Hit-tests a device point against the shape; it returns enuSelectNone by default when nothing
    ''' below assigns a result.
    ''' </summary>
    Private Function DoSelection(ByVal x As Single, ByVal y As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single, Optional ByRef bBoxes As Boolean = True) As enuSelect
        Dim fX1 As Single
        Dim fY1 As Single
        Dim fX2 As Single
        Dim fy2 As Single
        Dim fClipX1 As Single
        Dim fClipY1 As Single
        Dim fClipX2 As Single
        Dim fClipy2 As Single

        ' Before the shape is placed, every point selects corner 2, which is what lets the first
        ' drag create the rectangle.
        If Not mbRealLine Then
            DoSelection = enuSelect.enuSelectPoint2
            Exit Function
        End If

        fX1 = moPCD.XUserToDev(mfX1, mlScale)
        fY1 = moPCD.YUserToDev(mfY1, mlScale)
        fX2 = moPCD.XUserToDev(mfX2, mlScale)
        fy2 = moPCD.YUserToDev(mfY2, mlScale)

        ' The point must lie within the plot area given by origin and size; Min and Max keep the
        ' test correct even when width or height is negative.
        fClipX1 = fOri_X
        fClipY1 = fOri_Y
        fClipX2 = fOri_X + fWidth
        fClipy2 = fOri_Y + fHeight

        If x >= Math.Min(fClipX1, fClipX2) And x <= Math.Max(fClipX1, fClipX2) And (y >= Math.Min(fClipY1, fClipy2) And y <= Math.Max(fClipY1, fClipy2)) Then
            ' A corner is hit within 3 device units on both axes, and corner 1 is tested first, so
            ' it wins when both corners are that close; a corner at (100,40) clicked at (102,38)
            ' gives enuSelectPoint1.
            If bBoxes And Math.Abs(x - fX1) <= 3 And Math.Abs(y - fY1) <= 3 Then
                DoSelection = enuSelect.enuSelectPoint1
            ElseIf bBoxes And Math.Abs(x - fX2) <= 3 And Math.Abs(y - fy2) <= 3 Then
                DoSelection = enuSelect.enuSelectPoint2
            Else
                ' The four edges are tested with a tolerance argument of 4, each built from the
                ' device corners so that an unordered X1/X2 still yields the right sides.
                If PointOnSegment(x, y, fX1, fY1, fX2, fY1, 4) OrElse PointOnSegment(x, y, fX2, fY1, fX2, fy2, 4) OrElse PointOnSegment(x, y, fX1, fy2, fX2, fy2, 4) OrElse PointOnSegment(x, y, fX1, fY1, fX1, fy2, 4) Then
                    DoSelection = enuSelect.enuSelectAll
                End If
                ' In in-range mode a point inside the rectangle also selects the whole shape, not
                ' just a point on its outline.
                If mbInRange Then
                    Dim P2 As TypePoint
                    Dim P1 As TypePoint
                    Dim P3 As TypePoint

                    P1.dX = fX1
                    P1.dY = fY1
                    P3.dX = fX2
                    P3.dY = fy2
                    P2.dX = x
                    P2.dY = y
                    If PointInRect(P2, P1, P3, True) Then
                        DoSelection = enuSelect.enuSelectAll
                        Exit Function
                    End If
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Keeps the field and the settings flag together; changing it does not redraw.
    ''' </summary>
    Public Property InRange() As Boolean
        Get
            Dim zsNativeStack As String = String.Empty

            Try
                InRange = mbInRange
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, zsNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & zsNativeStack, False)
            End Try
        End Get
        Set(ByVal value As Boolean)
            mbInRange = value
            moSettings.InRange = value
        End Set
    End Property

    Public Sub New()
        MyBase.New()
        ' The settings object is created here so every other member can use moSettings without a
        ' null check.
        moSettings = New CDrawSettingsRectangle()
    End Sub

End Class
