' Implements a chart alert drawn as a two-point line segment with a small marker icon beside its
' first point, placed and edited with the mouse. The live points sit in mfX1/mfY1/mfX2/mfY2, with
' X in the units ConvertDateToTBO returns and Y as a price, while moSettings holds style,
' timeframe and the stored dates and prices that GetSettings, SetSettings and Initialize keep in
' step with them. Initialize must bind the picture and data provider before drawing or mouse
' handling does anything. The first left MouseDown on an unplaced alert anchors both points at the
' click, MouseMove drags the chosen part, and MouseUp rounds X, redraws and reports the change
' through GraphChange. Most members run inside a handler whose FilterNativeException filter
' decides whether an exception is logged through LogError and swallowed.
Option Explicit On

Imports System.Drawing
Imports System.Runtime.InteropServices

Imports ZenveLor
Imports ZenveLor.modOTError
Imports VelnoMex

''' <summary>
''' The two GUIDs fix the COM class and interface identities, so changing them breaks COM clients
''' built against the current ones.
''' </summary>
<ComClass("9C2538A2-CC0B-48ED-838F-674340800513", "0B888792-E1A4-4BCB-A7E5-06EAA7FC06C4")>
Public Class CDrawAlert
    Inherits CGraphBase
    ''' <summary>
    ''' Picture surface that every drawing call and device/user coordinate conversion goes through;
    ''' set in Initialize.
    ''' </summary>
    Private moPCD As IOTPicture
    ''' <summary>
    ''' Handle of the marker icon texture handed to InitTexture and Texture in Draw.
    ''' </summary>
    Private mlAlertTexture As Integer
    ''' <summary>
    ''' True once the alert has been placed by a first left click or restored from settings with
    ''' usable dates; while False, DoSelection reports Point2 for any position.
    ''' </summary>
    Private mbRealLine As Boolean
    ''' <summary>
    ''' True while a left-button drag is in progress; it gates MouseMove and MouseUp and switches
    ''' Draw and DrawSelection to the XOR pen.
    ''' </summary>
    Private mbMouseIn As Boolean
    ''' <summary>
    ''' Part being dragged, captured at left MouseDown and cleared at MouseUp.
    ''' </summary>
    Private mnSelect As enuSelect

    ''' <summary>
    ''' Point1 and Point2 mean dragging one endpoint handle, All means moving the whole segment.
    ''' </summary>
    Private Enum enuSelect
        enuSelectNone = 0
        enuSelectPoint1 = 1
        enuSelectPoint2 = 2
        enuSelectAll = 3
    End Enum

    ''' <summary>
    ''' Selection flag; while True, Draw also paints the endpoint handles.
    ''' </summary>
    Private mbSelected As Boolean
    Private mfX1 As Single
    Private mfX2 As Single
    Private mfY1 As Single
    Private mfY2 As Single
    ''' <summary>
    ''' Snapshot of the points taken at left MouseDown; MouseUp compares against it to decide
    ''' whether GraphChange is raised.
    ''' </summary>
    Private mfX1Orig As Single
    Private mfX2Orig As Single
    Private mfY1Orig As Single
    Private mfY2Orig As Single
    ''' <summary>
    ''' Last pointer position in user units; MouseMove moves the whole segment by the difference
    ''' from it.
    ''' </summary>
    Private mfX As Single
    Private mfY As Single
    ''' <summary>
    ''' Viewport from the latest Draw or MouseDown, reused by MouseUp because MouseUp redraws with
    ''' these values rather than its own arguments.
    ''' </summary>
    Private mfOri_X As Single
    Private mfOri_Y As Single
    Private mfWidth As Single
    Private mfHeight As Single
    ''' <summary>
    ''' Created in New and only assigned there, so the members that dereference it can rely on it
    ''' existing.
    ''' </summary>
    Private moSettings As CDrawSettingsAlert


    Public Overrides ReadOnly Property Name As String
        Get
            ' Without a data provider the name is only the fixed prefix; otherwise the provider's
            ' symbol is appended.
            Dim sNativeInfo As String = String.Empty
            Try
                Dim sName As String = "CDrawAlerts: "
                If moDP IsNot Nothing Then
                    sName &= moDP.Symbol
                End If
                Name = sName
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Maps a property id to a style setting or to a live point; dates are derived from the current
    ''' X values, prices come from mfY1/mfY2 rather than the stored fY1/fY2, and ids not listed
    ''' return 0.
    ''' </summary>
    Public Overrides Function GetProperties(nPropId As Short) As Object
        Dim sNativeInfo As String = String.Empty
        Try
            With moSettings
                Select Case nPropId
                    Case enuTrendlineProp.enuLinePropStyle : GetProperties = .lLineStyle
                    Case enuTrendlineProp.enuLinePropWidth : GetProperties = .lLineWidth
                    Case enuTrendlineProp.enuLinePropColor : GetProperties = .lColor
                    Case enuTrendlineProp.enuLinePropDate1
                        If moDP IsNot Nothing Then
                            ' Without a provider there is nothing to convert against, so the
                            ' current time is returned in its place.
                            GetProperties = ConvertTBOToDate(mfX1, moDP, .bShowAcrossTimeframes, .nPeriod, .nCompression)
                        Else
                            GetProperties = Now()
                        End If
                    Case enuTrendlineProp.enuLinePropDate2
                        If moDP IsNot Nothing Then
                            GetProperties = ConvertTBOToDate(mfX2, moDP, .bShowAcrossTimeframes, .nPeriod, .nCompression)
                        Else
                            GetProperties = Now()
                        End If
                    Case enuTrendlineProp.enuLinePropPrice1 : GetProperties = mfY1
                    Case enuTrendlineProp.enuLinePropPrice2 : GetProperties = mfY2
                    Case enuTrendlineProp.enuLinePropTag : GetProperties = .lTag
                    Case enuTrendlineProp.enuLinePropAlertEnabled : GetProperties = .bEnabled
                    ' Always True, which lets a caller tell an alert apart from a plain trend line
                    ' through the same property id.
                    Case enuTrendlineProp.enuLinePropAlert : GetProperties = True
                    Case enuGraphProp.enuGraphPropChartZone : GetProperties = .nChartZone
                    Case enuGraphProp.enuGraphPropDataPeriod : GetProperties = .nPeriod
                    Case enuGraphProp.enuGraphPropDataCompression : GetProperties = .nCompression
                    Case enuGraphProp.enuGraphTPExchange : GetProperties = .sTPExchange
                    Case enuGraphProp.enuGraphPropShowAcrossAllTimeframes : GetProperties = .bShowAcrossTimeframes
                    Case Else
                        GetProperties = 0
                End Select
            End With
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Mirror of GetProperties: date ids are ignored when there is no provider, the Alert id is
    ''' accepted and ignored, and unknown ids change nothing; a value the CInt/CDate/CSng
    ''' conversions reject raises an exception handled by the filter below.
    ''' </summary>
    Public Overrides Sub SetProperties(nPropID As Short, Value As Object)
        Dim sNativeInfo As String = String.Empty
        Try
            With moSettings
                Select Case nPropID
                    Case enuTrendlineProp.enuLinePropStyle : .lLineStyle = CInt(Value)
                    Case enuTrendlineProp.enuLinePropWidth : .lLineWidth = CInt(Value)
                    Case enuTrendlineProp.enuLinePropColor : .lColor = CInt(Value)
                    Case enuTrendlineProp.enuLinePropDate1
                        If moDP IsNot Nothing Then mfX1 = ConvertDateToTBO(CDate(Value), moDP, .bShowAcrossTimeframes, CInt(.nPeriod), .nCompression)
                    Case enuTrendlineProp.enuLinePropDate2
                        If moDP IsNot Nothing Then mfX2 = ConvertDateToTBO(CDate(Value), moDP, .bShowAcrossTimeframes, CInt(.nPeriod), .nCompression)
                    Case enuTrendlineProp.enuLinePropPrice1 : mfY1 = CSng(Value)
                    Case enuTrendlineProp.enuLinePropPrice2 : mfY2 = CSng(Value)
                    Case enuTrendlineProp.enuLinePropTag : .lTag = CInt(Value)
                    Case enuTrendlineProp.enuLinePropAlertEnabled : .bEnabled = CBool(Value)
                    Case enuTrendlineProp.enuLinePropAlert
                    Case enuGraphProp.enuGraphPropChartZone : .nChartZone = CType(Value, enuPCDChartZone)
                    Case enuGraphProp.enuGraphPropDataPeriod : .nPeriod = CType(Value, enuPeriodicity)
                    Case enuGraphProp.enuGraphPropDataCompression : .nCompression = CShort(Value)
                    Case enuGraphProp.enuGraphTPExchange : .sTPExchange = CStr(Value)
                    Case enuGraphProp.enuGraphPropShowAcrossAllTimeframes : .bShowAcrossTimeframes = CBool(Value)
                End Select
            End With
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Overrides Function GetTag() As Object
        Dim sNativeInfo As String = String.Empty
        Try
            GetTag = moSettings.lTag
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Overrides Sub SetTag(Value As Object)
        Dim sNativeInfo As String = String.Empty
        Try
            moSettings.lTag = CInt(Value)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Reported from the settings object rather than being fixed in this class.
    ''' </summary>
    Public Overrides ReadOnly Property Type As enuGraphType
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Type = moSettings.GraphType
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides Property Selected As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Selected = mbSelected
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(Value As Boolean)
            ' Handles are redrawn only on a real change: DrawSelection paints with the XOR pen
            ' mode, so drawing the same handles a second time clears them again.
            Dim bChanged As Boolean
            bChanged = (mbSelected <> Value)
            mbSelected = Value
            If bChanged Then
                DrawSelection()
            End If
        End Set
    End Property

    Public Overrides Function GetSettings() As Byte()
        Dim sNativeInfo As String = String.Empty
        Try
            ' An empty alert serializes to Nothing, so it is left out of saved chart state.
            If IsEmpty Then GetSettings = Nothing : Exit Function
            If moDP IsNot Nothing Then
                ' Dates are refreshed from the live X values only when the provider's periodicity
                ' and compression match the stored ones; otherwise the previously stored dates
                ' stay unchanged.
                If moDP.Periodicity = moSettings.nPeriod AndAlso moDP.Compression = moSettings.nCompression Then
                    moSettings.dX1 = ConvertTBOToDate(mfX1, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                    moSettings.dX2 = ConvertTBOToDate(mfX2, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
                End If
                moSettings.fY1 = mfY1
                moSettings.fY2 = mfY2
            End If
            ' CByte(True) gives 255 and CByte(False) gives 0; SetSettings reads any nonzero byte
            ' back as True.
            moSettings.nRealLine = CByte(mbRealLine)
            GetSettings = moSettings.WriteToBinary
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Overrides Sub SetSettings(Value() As Byte)
        Dim sNativeInfo As String = String.Empty
        Try
            ' The live points are restored only for a placed alert with a provider and two dates
            ' that both differ from the sentinel date literal; otherwise mfX1..mfY2 keep their
            ' current values, and Initialize repeats the conversion once a provider is bound.
            moSettings.LoadFromBinary(Value)
            mbRealLine = moSettings.nRealLine
            If mbRealLine And moDP IsNot Nothing And moSettings.dX1 <> #12/30/1899# And moSettings.dX2 <> #12/30/1899# Then
                mfX1 = ConvertDateToTBO(moSettings.dX1, moDP, moSettings.bShowAcrossTimeframes, CInt(moSettings.nPeriod), moSettings.nCompression)
                mfX2 = ConvertDateToTBO(moSettings.dX2, moDP, moSettings.bShowAcrossTimeframes, CInt(moSettings.nPeriod), moSettings.nCompression)
                mfY1 = moSettings.fY1
                mfY2 = moSettings.fY2
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Overrides ReadOnly Property IsEmpty As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' True only when a provider exists, the alert is not selected, and either X is not
                ' positive or both points coincide; for example X1 = 0, or (10, 5) to (10, 5), is
                ' empty, while with no provider the result is always False.
                IsEmpty = moDP IsNot Nothing _
                          And Not mbSelected _
                          And (mfX1 <= 0.0! Or mfX2 <= 0.0! _
                          Or (mfX1 = mfX2 And mfY1 = mfY2))
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides Sub Initialize(oPicture As IOTPicture, oGraphManager As IOTGraphManager, oDP As COTDPBase)
        Dim sNativeInfo As String = String.Empty
        Dim abySettings As Object
        Try
            moDP = oDP
            moPCD = oPicture
            ' With no provider only the references are kept, and the drawing and mouse members
            ' return early afterward.
            If moDP Is Nothing Then Exit Sub
            ' An alert not yet placed takes default style and binds itself to the provider's
            ' current timeframe and exchange, starting enabled and shown across timeframes.
            If Not mbRealLine Then
                ' When GetDefaultSettings returns True, abySettings is used as the default
                ' settings byte array; otherwise only the palette alert colour is applied.
                If moPCD.GetDefaultSettings(enuGraphType.enuGraphTypeAlert, abySettings) Then
                    SetDefaultSettings(CType(abySettings, Byte()))
                Else
                    moSettings.lColor = moPCD.Palette(enuPCDPalette.enuPalGraphAlert)
                End If
                moSettings.nPeriod = moDP.Periodicity
                moSettings.nCompression = moDP.Compression
                moSettings.sTPExchange = moDP.TradePeriodPC.Exchange
                moSettings.bEnabled = True
                moSettings.bShowAcrossTimeframes = True
                Exit Sub
            End If
            ' For a placed alert restored earlier through SetSettings, the stored dates become
            ' live X values; a sentinel date on either end reverts the alert to unplaced, so the
            ' next left click places it afresh.
            If moSettings.dX1 <> #12/30/1899# And moSettings.dX2 <> #12/30/1899# Then
                mfX1 = ConvertDateToTBO(moSettings.dX1, moDP, moSettings.bShowAcrossTimeframes, CInt(moSettings.nPeriod), moSettings.nCompression)
                mfX2 = ConvertDateToTBO(moSettings.dX2, moDP, moSettings.bShowAcrossTimeframes, CInt(moSettings.nPeriod), moSettings.nCompression)
                mfY1 = moSettings.fY1
                mfY2 = moSettings.fY2
            Else
                mbRealLine = False
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Hit test only, nothing is removed here: endpoint boxes are skipped, so a click on the
    ''' segment's hit area returns True, an unplaced alert reports a hit anywhere, and a missing
    ''' picture or provider returns False.
    ''' </summary>
    Public Overrides Function [Delete](fX As Single, fY As Single, fOri_X As Single, fOri_Y As Single, fWidth As Single, fHeight As Single) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            If moPCD Is Nothing Or moDP Is Nothing Then Exit Function
            Dim rnSelect As enuSelect
            rnSelect = DoSelection(fX, fY, fOri_X, fOri_Y, fWidth, fHeight, False)
            Delete = (rnSelect <> enuSelect.enuSelectNone)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Overrides Sub Draw(fOri_X As Single, fOri_Y As Single, fWidth As Single, fHeight As Single, nStartRec As Integer, nEndRec As Integer)
        Dim sNativeInfo As String = String.Empty
        Dim fTmpX As Single, fTmpY As Single, nDrawScale As Integer
        Dim nMode As enuPCDDrawMode
        Try
            If moPCD Is Nothing Or moDP Is Nothing Then Exit Sub
            ' Cached so MouseUp can redraw with the same viewport.
            mfOri_X = fOri_X
            mfOri_Y = fOri_Y
            mfWidth = fWidth
            mfHeight = fHeight
            If mbSelected Then DrawSelection()
            ' A zero-length segment draws nothing beyond the handles.
            If mfX1 = mfX2 And mfY1 = mfY2 Then Exit Sub
            nMode = moPCD.DrawMode
            nDrawScale = moPCD.DrawScale
            moPCD.DrawScale = mlScale
            ' During a drag the XOR pen lets the next identical draw erase this image, which
            ' MouseUp relies on; otherwise the copy pen paints normally.
            moPCD.DrawMode = CInt(IIf(mbMouseIn, enuPCDDrawMode.enuDrawXorPen, enuPCDDrawMode.enuDrawCopyPen))
            moPCD.ForeColor = moSettings.lColor
            moPCD.LineStyle = CType(moSettings.lLineStyle, enuLineStyle)
            moPCD.LineWidth = CShort(moSettings.lLineWidth)
            DrawTrendLine(enuGraphType.enuGraphTypeSegment, moPCD, fOri_X, fOri_Y, fWidth, fHeight, mfX1, mfY1, mfX2, mfY2, enuLineStyle.enuLineStyleSolid, moSettings.lColor)
            ' The marker icon is drawn only outside a drag, 16 by 16 device units, placed 3 device
            ' units right of the first point.
            If Not mbMouseIn Then
                ' Fix truncates toward zero, so a device X of 100.7 becomes 103.7 and then 103.
                fTmpX = Fix(moPCD.XUserToDev(mfX1, mlScale) + 3.0!)
                fTmpY = Fix(moPCD.YUserToDev(mfY1, mlScale))
                moPCD.DrawScale = 0
                InitTexture(moPCD, mlAlertTexture)
                ' Enabled alerts draw the texture region with U from 1/64 to 33/64, disabled ones
                ' the region from 33/64 to 1; both use V from 1/64 to 33/64.
                If moSettings.bEnabled Then
                    moPCD.Texture(mlAlertTexture, -1, 1.0! / 64.0!, 1.0! / 64.0!, 33.0! / 64.0!, 33.0! / 64.0!, 0.0!, 0.0!, fTmpX, fTmpY, 16.0!, 16.0!)
                Else
                    moPCD.Texture(mlAlertTexture, -1, 33.0! / 64.0!, 1.0! / 64.0!, 64.0! / 64.0!, 33.0! / 64.0!, 0.0!, 0.0!, fTmpX, fTmpY, 16.0!, 16.0!)
                End If
            End If
            ' The saved draw mode is put back so the caller's later drawing is unaffected.
            moPCD.DrawScale = 0
            moPCD.DrawMode = nMode
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' The viewport is cached before the early exit so a later MouseUp redraw has valid bounds.
    ''' </summary>
    Public Overrides Function MouseDown(nButton As enuMouseButtons, nShift As enuKeyMasks, fX As Single, fY As Single, fOri_X As Single, fOri_Y As Single, fWidth As Single, fHeight As Single) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            mfOri_X = fOri_X
            mfOri_Y = fOri_Y
            mfWidth = fWidth
            mfHeight = fHeight
            If moPCD Is Nothing Or moDP Is Nothing Then Exit Function
            ' A drag still open from an earlier press is finished through MouseUp first, so its
            ' redraw and change check are not lost.
            If mbMouseIn Then
                MouseUp(nButton, nShift, fX, fY, fOri_X, fOri_Y, fWidth, fHeight)
                mbMouseIn = False
            End If
            Dim rnSelect As enuSelect
            rnSelect = DoSelection(fX, fY, fOri_X, fOri_Y, fWidth, fHeight)

            ' Bitwise test of the button mask; any combination including the left button starts a
            ' drag.
            If (nButton And enuMouseButtons.enuLeftButton) Then
                mfX1Orig = mfX1
                mfX2Orig = mfX2
                mfY1Orig = mfY1
                mfY2Orig = mfY2
                mnSelect = rnSelect
                mbMouseIn = (mnSelect <> enuSelect.enuSelectNone)
                mfX = moPCD.XDevToUser(fX, mlScale)
                mfY = moPCD.YDevToUser(fY, mlScale)
                ' First click on an unplaced alert collapses both points onto the click; as
                ' DoSelection returned Point2 for it, the following MouseMove drags the second
                ' point out from this anchor.
                If Not mbRealLine Then
                    mbRealLine = True
                    mfX1 = mfX
                    mfX2 = mfX
                    mfY1 = mfY
                    mfY2 = mfY
                End If
            End If

            MouseDown = (rnSelect <> enuSelect.enuSelectNone)
            ' Any button selects on a hit and deselects on a miss, and the setter redraws the
            ' handles only when this changes the state.
            Selected = rnSelect <> enuSelect.enuSelectNone
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Overrides Function MouseMove(nButton As enuMouseButtons, nShift As enuKeyMasks, fX As Single, fY As Single, fOri_X As Single, fOri_Y As Single, fWidth As Single, fHeight As Single) As Boolean
        Dim bMag As Boolean
        Dim fTmpX As Single, fTmpY As Single
        Dim sNativeInfo As String = String.Empty
        Try
            If Not mbMouseIn Then Exit Function
            If moPCD Is Nothing Or moDP Is Nothing Then Exit Function
            MouseMove = True
            ' The price magnet applies only to endpoint drags, never to moving the whole segment.
            bMag = moPCD.PriceMagnet And (mnSelect = enuSelect.enuSelectPoint1 Or mnSelect = enuSelect.enuSelectPoint2)
            moPCD.PointDevToUser(fX, fY, fTmpX, fTmpY, bMag, mlScale)
            moPCD.DrawScale = 0
            Select Case mnSelect
                Case enuSelect.enuSelectPoint1 : mfX1 = fTmpX : mfY1 = fTmpY
                Case enuSelect.enuSelectPoint2 : mfX2 = fTmpX : mfY2 = fTmpY
                Case enuSelect.enuSelectAll
                    ' Whole-line move adds the pointer delta since the last event; with mfX = 50
                    ' and a new X of 53, both X values grow by 3.
                    mfX1 = mfX1 + (fTmpX - mfX)
                    mfY1 = mfY1 + (fTmpY - mfY)
                    mfX2 = mfX2 + (fTmpX - mfX)
                    mfY2 = mfY2 + (fTmpY - mfY)
            End Select
            ' X2 is never left of X1: dragging point 2 to X 40 while X1 is 45 pins X2 at 45, and
            ' dragging point 1 past point 2 pulls X2 along.
            If mfX2 < mfX1 Then mfX2 = mfX1
            ' Stored after the update so the next delta is measured from this event.
            mfX = fTmpX
            mfY = fTmpY
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Overrides Function MouseUp(nButton As enuMouseButtons, nShift As enuKeyMasks, fX As Single, fY As Single, fOri_X As Single, fOri_Y As Single, fWidth As Single, fHeight As Single) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            If Not mbMouseIn Then Exit Function
            If moPCD Is Nothing Or moDP Is Nothing Then Exit Function
            ' Drawn while mbMouseIn is still True, so the XOR image paints over the last drag
            ' image and erases it.
            Draw(mfOri_X, mfOri_Y, mfWidth, mfHeight, 0, 0)
            mbMouseIn = False
            ' X snaps to whole values with Math.Round's round-half-to-even rule, so 12.4 gives 12,
            ' 12.5 gives 12, 12.6 gives 13 and 13.5 gives 14; prices are left as they are.
            mfX1 = CSng(Math.Round(mfX1))
            mfX2 = CSng(Math.Round(mfX2))
            ' Redrawn with the copy pen now that the drag has ended.
            Draw(mfOri_X, mfOri_Y, mfWidth, mfHeight, 0, 0)
            mnSelect = enuSelect.enuSelectNone
            ' Listeners are told only when some coordinate differs from the MouseDown snapshot, so
            ' a click without movement raises nothing.
            If mfX1Orig <> mfX1 Or mfX2Orig <> mfX2 _
                Or mfY1Orig <> mfY1 Or mfY2Orig <> mfY2 Then
                moPCD.GraphChange(Me)
            End If
            MouseUp = True
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Opens the trend line settings dialog modally on this alert, and returns the dialog's own
    ''' report of whether anything changed.
    ''' </summary>
    Public Overrides Function DoSettings(oParent As Object) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            Dim oFrm As frmTrendLineSet
            oFrm = New frmTrendLineSet
            oFrm.Initialize(Me, moPCD)
            oFrm.Text = TL("Alert Settings")
            oFrm.ShowDialog()
            DoSettings = oFrm.SettingsChanged
            oFrm.Dispose()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Overrides Function IsOutdated(oDP As COTDPBase, dMinX As Date, dMaxX As Date, fX1 As Single, fY1 As Single, fX2 As Single, fY2 As Single) As Boolean
        Dim dTmp As Date
        Dim bP1 As Boolean
        Dim bP2 As Boolean
        Dim ptP1 As ZenveLor.TypePoint
        Dim ptP2 As ZenveLor.TypePoint
        Dim ptL1 As ZenveLor.TypePoint
        Dim ptL2 As ZenveLor.TypePoint
        Dim ptL3 As ZenveLor.TypePoint
        Dim ptL4 As ZenveLor.TypePoint
        Dim sNativeInfo As String = String.Empty
        ' Swap min/max values if necessary
        '-----------------------------------
        Try
            ' After the swap dMinX is never later than dMaxX.
            If dMinX > dMaxX Then
                dTmp = dMinX
                dMinX = dMaxX
                dMaxX = dTmp
            End If
            ' Retrieve the bounds of the new line
            '----------------------------------------------
            With ptL1
                ' ptL1 and ptL2 become the lower and upper corners of the range given by the
                ' argument points, whatever their order.
                .dX = Math.Min(fX1, fX2)
                .dY = Math.Min(fY1, fY2)
            End With
            With ptL2
                .dX = Math.Max(fX1, fX2)
                .dY = Math.Max(fY1, fY2)
            End With
            ' Check if every line's point is within the DP boundaries
            '-----------------------------------------------------------
            With moSettings
                ' A stored date outside the date range, or a compression of zero or less, marks
                ' the alert outdated straight away.
                If .dX1 < dMinX Or .dX1 > dMaxX _
                    Or .dX2 < dMinX Or .dX2 > dMaxX Then
                    IsOutdated = True : Exit Function
                End If
                If .nCompression <= 0 Then
                    IsOutdated = True : Exit Function
                End If
                ' Retrieve original line coordinates from the DP
                '------------------------------------------------
                If .bShowAcrossTimeframes Then
                    ptL3.dX = oDP.ConvertDateToTBO(.dX1, oDP.Periodicity, oDP.Compression)
                    ptL3.dY = .fY1
                    ptL4.dX = oDP.ConvertDateToTBO(.dX2, oDP.Periodicity, oDP.Compression)
                    ptL4.dY = .fY2
                Else
                    ptL3.dX = oDP.ConvertDateToTBO(.dX1, .nPeriod, .nCompression)
                    ptL3.dY = .fY1
                    ptL4.dX = oDP.ConvertDateToTBO(.dX2, .nPeriod, .nCompression)
                    ptL4.dY = .fY2
                End If
                ' Check if new line contains the original one
                '-----------------------------------------------------------
                bP1 = modGraphUtils.PointInRect(ptL3, _
                                                ptL1, _
                                                ptL2, _
                                                True)
                bP2 = modGraphUtils.PointInRect(ptL4, _
                                                ptL1, _
                                                ptL2, _
                                                True)
                ' One stored endpoint inside the range is enough to keep the alert unchanged.
                If bP1 Or bP2 Then IsOutdated = False : Exit Function
            End With
            ' Recompute new top left & bottom right
            '-------------------------------------------------------
            If Not modGraphUtils.IntersectLineRect(ptL3, _
                                                   ptL4, _
                                                   ptL1, _
                                                   ptL2, _
                                                   ptP1, _
                                                   ptP2) Then
                ' When the segment misses the range, the alert is kept only if its stored
                ' timeframe differs from the provider's; in the same timeframe it is outdated.
                If moSettings.nPeriod <> oDP.Periodicity OrElse moSettings.nCompression <> oDP.Compression Then
                    IsOutdated = False : Exit Function
                Else
                    IsOutdated = True : Exit Function
                End If
            Else
                ' The stored dates and prices are replaced by the segment's clipped endpoints from
                ' IntersectLineRect; the live mfX/mfY values are not touched here.
                With moSettings
                    If .bShowAcrossTimeframes Then
                        ' CInt rounds half to even, so a clipped X of 12.5 converts as bar 12.
                        .dX1 = oDP.ConvertTBOToDate(CInt(ptP1.dX), oDP.Periodicity, oDP.Compression)
                        .dX2 = oDP.ConvertTBOToDate(CInt(ptP2.dX), oDP.Periodicity, oDP.Compression)
                    Else
                        .dX1 = oDP.ConvertTBOToDate(CInt(ptP1.dX), .nPeriod, .nCompression)
                        .dX2 = oDP.ConvertTBOToDate(CInt(ptP2.dX), .nPeriod, .nCompression)
                    End If
                    .fY1 = CSng(ptP1.dY)
                    .fY2 = CSng(ptP2.dY)
                End With
                IsOutdated = False
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ' Private member procedures
    '----------------------------------------

    Private Sub SetDefaultSettings(ByRef abySettings() As Byte)
        ' Purpose:  this routine loads default settings for a graph from an array of byte
        ' Inputs:   abySettings()= array of byte containing settings
        Dim oSettings As New CDrawSettingsAlert
        oSettings.LoadFromBinary(abySettings)
        ' Only colour, line style and line width are taken from the defaults; the rest of the
        ' loaded settings is dropped.
        With moSettings
            .lColor = oSettings.lColor
            .lLineStyle = oSettings.lLineStyle
            .lLineWidth = oSettings.lLineWidth
        End With
    End Sub


    ''' <summary>
    ''' Paints a figure spanning 3 device units on each side of both endpoints in a highlight of the
    ''' background colour, then restores line style, width and draw mode; callers depend on the XOR
    ''' pen so that a second call clears the handles.
    ''' </summary>
    Private Sub DrawSelection()
        Dim fX1 As Single, fX2 As Single, fY1 As Single, fY2 As Single
        Dim nMode As enuPCDDrawMode, nStyle As enuLineStyle, nWidth As Short
        Dim lScale As Object
        fX1 = moPCD.XUserToDev(mfX1, mlScale)
        fY1 = moPCD.YUserToDev(mfY1, mlScale)
        fX2 = moPCD.XUserToDev(mfX2, mlScale)
        fY2 = moPCD.YUserToDev(mfY2, mlScale)
        nMode = moPCD.DrawMode
        nStyle = moPCD.LineStyle
        nWidth = moPCD.LineWidth
        lScale = moPCD.DrawScale
        moPCD.DrawMode = CInt(IIf(mbMouseIn, enuPCDDrawMode.enuDrawXorPen, enuPCDDrawMode.enuDrawCopyPen))
        moPCD.LineStyle = enuLineStyle.enuLineStyleSolid
        moPCD.LineWidth = 1
        moPCD.ForeColor = moSettings.lColor
        ' Handle coordinates are already in device units, so scaling is turned off while they are
        ' drawn.
        moPCD.DrawScale = 0
        moPCD.Line(CShort(enuPCDDrawMode.enuDrawXorPen), fX1 - 3.0!, fY1 - 3.0!, fX1 + 3.0!, fY1 + 3.0!, HighLightColor(moPCD.BackColor))
        moPCD.Line(CShort(enuPCDDrawMode.enuDrawXorPen), fX2 - 3.0!, fY2 - 3.0!, fX2 + 3.0!, fY2 + 3.0!, HighLightColor(moPCD.BackColor))
        moPCD.LineStyle = nStyle
        moPCD.LineWidth = nWidth
        moPCD.DrawMode = nMode
        moPCD.DrawScale = 0
    End Sub

    ''' <summary>
    ''' Hit test in device units: an unplaced alert always answers Point2, the endpoint boxes win
    ''' over the segment, and a point inside the bounds but on neither returns the default None.
    ''' </summary>
    Private Function DoSelection(x As Single, y As Single, fOri_X As Single, fOri_Y As Single, fWidth As Single, fHeight As Single, Optional ByRef bBoxes As Boolean = True) As enuSelect
        Dim fX1 As Single, fX2 As Single, fY1 As Single, fY2 As Single
        Dim fL As Single, fT As Single, fR As Single, fB As Single

        If Not mbRealLine Then
            DoSelection = enuSelect.enuSelectPoint2
            Exit Function
        End If

        fX1 = moPCD.XUserToDev(mfX1, mlScale)
        fY1 = moPCD.YUserToDev(mfY1, mlScale)
        fX2 = moPCD.XUserToDev(mfX2, mlScale)
        fY2 = moPCD.YUserToDev(mfY2, mlScale)

        ' The bounds run from 3 units before point 1 to the viewport edge on the side of point 2;
        ' with X1 = 100 and X2 = 200, the left edge is 97 and the right edge is fOri_X + fWidth.
        fL = CSng(IIf(fX2 > fX1, fX1 - 3.0!, fOri_X))
        fR = CSng(IIf(fX2 > fX1, fOri_X + fWidth, fX1 + 3.0!))
        fT = CSng(IIf(fY2 > fY1, fY1 - 3.0!, fOri_Y))
        fB = CSng(IIf(fY2 > fY1, fOri_Y + fHeight, fY1 + 3.0!))

        If x < fL Or x > fR Or y < fT Or y > fB Then
            DoSelection = enuSelect.enuSelectNone
            Exit Function
        End If
        ' Each box is 3 device units on each side of its point; point 1 is tested first, so
        ' coinciding endpoints select Point1.
        If bBoxes And Math.Abs(x - fX1) <= 3.0! And Math.Abs(y - fY1) <= 3.0! Then
            DoSelection = enuSelect.enuSelectPoint1
        ElseIf bBoxes And Math.Abs(x - fX2) <= 3.0! And Math.Abs(y - fY2) <= 3.0! Then
            DoSelection = enuSelect.enuSelectPoint2
        ElseIf modGraphUtils.PointOnLine(x, y, fX1, fY1, fX2, fY2, 4.0!) Then
            DoSelection = enuSelect.enuSelectAll
        End If
    End Function


    Public Sub New()
        MyBase.New()
        ' Created before anything else because nearly every member dereferences moSettings without
        ' a Nothing check.
        moSettings = New CDrawSettingsAlert()
        ' InitTexture loads the alert texture while the handle is -1.
        mlAlertTexture = -1
    End Sub

End Class
